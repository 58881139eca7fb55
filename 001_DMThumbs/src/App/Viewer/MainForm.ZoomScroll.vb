' Shows the selected thumbnail entry in a preview picture box, lets the user zoom it from 0.25x to
' 3x in steps of 0.25, and lays out scroll bars when the image is larger than the preview panel.
' OpenImageClick reads the entry, either from a cache file derived from _filePath or from the
' already open _fileStream, stores it in Helpers.CurrentImage, resets _zoomFactor to 1 and calls
' ArrangeImageZoomed. The zoom handlers rebuild a scaled bitmap through ShowScaledImage, which
' also ends in ArrangeImageZoomed. The layout methods share _isScaled, which records whether the
' box is in the scrolled AutoSize layout or the centred fit layout, and they read the current bar
' visibility to carry the scroll position across a change. ShowErrorDialog and ResetViewer2 update
' the window title and refresh the library view; ResetViewer2 also turns off saving and printing.
Imports System.IO

Namespace App.Viewer
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Fields Etc"

    Friend WithEvents pagesTab As System.Windows.Forms.TabPage
    Friend WithEvents progressBar As GSProgressBar
    Friend WithEvents reportsLabel As System.Windows.Forms.Label
    Friend WithEvents ref1Label As System.Windows.Forms.Label
    Friend WithEvents filenameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ref2TextBox As System.Windows.Forms.TextBox
    Friend WithEvents ref1TextBox As System.Windows.Forms.TextBox

    ''' <summary>
    ''' OpenImageClick derives the cache file path from this by a string replacement. The dialog and
    ''' reset methods refresh the library view only when it differs from a decoded string.
    ''' </summary>
    Private _filePath As String

    ''' <summary>
    ''' _fromStream and _loadMode together pick the load path in OpenImageClick. With _fromStream
    ''' and ArchiveKind.Standard it reads _entries from the cache file, with _fromStream alone it
    ''' reads _secondaryEntries from _fileStream, and without _fromStream nothing is loaded.
    ''' </summary>
    Private _fromStream As Boolean

    Private _loadMode As ArchiveKind

    ''' <summary>
    ''' When True, ParseShortEntry is used instead of ParseDirectoryEntry to read the record that
    ''' follows the signature check.
    ''' </summary>
    Private _useAlternateDecoder As Boolean

    ''' <summary>
    ''' Indexed by Helpers.SelectedIndex on the cache path; an Offset of Integer.MaxValue marks an
    ''' entry with no record to read.
    ''' </summary>
    Private _entries() As EntryRecord

    Private _secondaryEntries() As ImageInfo

    ''' <summary>
    ''' The zoom handlers keep _zoomFactor between 0.25 and 3 in steps of 0.25, and OpenImageClick
    ''' sets it to 1 for every image it opens. The layout methods set _isScaled True when they
    ''' switch the box to AutoSize with bars, and False when they restore the fit layout; their
    ''' first-time branches key off it.
    ''' </summary>
    Private _zoomFactor As Double
    Private _isScaled As Boolean
    ''' <summary>
    ''' When True, OpenImageClick fills Helpers.ExportRecord, but only on the cache-file path.
    ''' </summary>
    Private _exportMetadata As Boolean

    Private _initialCount As Integer
    Private _isBusy As Boolean
    Private _previousCursor3 As Cursor
#End Region

#Region "Methods"

#Region "Thumb Methods"
    ''' <summary>
    ''' Enables the zoom buttons from _zoomFactor. Both are off with no image, zoom out is off at
    ''' 0.25 or below, zoom in is off at 3 or above, and both are on in between. For example, at
    ''' 2.75 both stay enabled, and one more zoom-in step reaches 3 and disables zoom in.
    ''' </summary>
    Private Sub UpdateZoomButtons2()
        If Helpers.CurrentImage Is Nothing Then
            zoomInButton.Enabled = False
            zoomOutButton.Enabled = False
            Exit Sub
        End If

        If _zoomFactor <= 0.25 Then
            zoomOutButton.Enabled = False
            zoomInButton.Enabled = True
        ElseIf _zoomFactor >= 3 Then
            zoomOutButton.Enabled = True
            zoomInButton.Enabled = False
        Else
            zoomOutButton.Enabled = True
            zoomInButton.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Builds a new bitmap of the source image scaled by _zoomFactor, shows it, and then lays it
    ''' out with ArrangeImageZoomed. It always scales from Helpers.CurrentImage and never from the
    ''' previous scaled bitmap, so repeated zooming does not stack resampling. With no image it only
    ''' refreshes the button states.
    ''' </summary>
    Private Sub ShowScaledImage()
        If Helpers.CurrentImage Is Nothing Then
            UpdateZoomButtons2()
            UpdateZoomButtons()
            Exit Sub
        End If

        Dim g As Graphics

        ' CInt rounds to the nearest integer, with halves going to even. A 333 px wide image at
        ' zoom 0.75 gives 249.75, so H is 250.
        Dim H As Integer = CInt(Helpers.CurrentImage.Width * _zoomFactor)

        Dim Q As Integer = CInt(Helpers.CurrentImage.Height * _zoomFactor)

        ' A scaled side exactly equal to the panel side is trimmed by one pixel. For example, a
        ' 400 x 300 image at 1.5 on a 600 px wide panel gives H = 600, stored as 599.
        ' ArrangeImageZoomed decides on the unrounded product, where 600 > 600 is False, so this
        ' trim never changes which bars appear.
        If H = previewPanel.Width Then H = previewPanel.Width - 1
        If Q = previewPanel.Height Then Q = previewPanel.Height - 1

        Dim l As Bitmap = New Bitmap(H, Q)

        g = Graphics.FromImage(l)

        g.DrawImage(Helpers.CurrentImage, 0, 0, l.Width, l.Height)
        g.Dispose()

        previewPictureBox.Image = l

        ArrangeImageZoomed()

        ' The hand cursor appears only when at least one bar is visible after layout, so this must
        ' run after ArrangeImageZoomed, which sets that visibility.
        If (Not horizontalScrollBar.Visible) And (Not verticalScrollBar.Visible) Then
            previewPictureBox.Cursor = Cursors.Default
        Else
            previewPictureBox.Cursor = Cursors.Hand
        End If
    End Sub
    ''' <summary>
    ''' Scales the same way as ShowScaledImage, but without the one-pixel trim, the layout or the
    ''' cursor update. A caller must arrange the picture box afterwards.
    ''' </summary>
    Private Sub BuildZoomedBitmap()
        If Helpers.CurrentImage Is Nothing Then
            UpdateZoomButtons2()
            UpdateZoomButtons()
            Exit Sub
        End If

        Dim g As Graphics

        Dim l As Bitmap = New Bitmap(CInt(Helpers.CurrentImage.Width * _zoomFactor), CInt(Helpers.CurrentImage.Height * _zoomFactor))

        g = Graphics.FromImage(l)

        g.DrawImage(Helpers.CurrentImage, 0, 0, l.Width, l.Height)
        g.Dispose()

        previewPictureBox.Image = l

    End Sub
    ''' <summary>
    ''' Brings the bar values back in line with the picture box position without resizing anything.
    ''' A bar's value is the negative of the box offset, so Top = -120 gives a vertical value of
    ''' 120. A positive offset counts as value 0, and in the both-bars case the box is also snapped
    ''' back to 0.
    ''' </summary>
    Private Sub UpdateScrollBars()

        Dim ShowV As Boolean
        Dim yChange As Integer = 0
        Dim xChange As Integer = 0

        If previewPictureBox.Image Is Nothing Then
            ResetPreviewLayout()
            Exit Sub
        End If

        If verticalScrollBar.Visible = True Then ShowV = True
        Dim ShowH As Boolean
        If horizontalScrollBar.Visible = True Then ShowH = True

        ' Each Maximum is the full image side, so every offset from 0 up to that side is a legal
        ' value.
        If ShowV = True And ShowH = True Then
            horizontalScrollBar.Maximum = previewPictureBox.Image.Width
            verticalScrollBar.Maximum = previewPictureBox.Image.Height
            If previewPictureBox.Top <= 0 Then
                verticalScrollBar.Value = 0 - previewPictureBox.Top
            Else
                previewPictureBox.Top = 0
                verticalScrollBar.Value = 0
            End If
            If previewPictureBox.Left <= 0 Then
                horizontalScrollBar.Value = 0 - previewPictureBox.Left
            Else
                previewPictureBox.Left = 0
                horizontalScrollBar.Value = 0
            End If
        ElseIf ShowV = True Then
            horizontalScrollBar.Maximum = previewPictureBox.Image.Width
            verticalScrollBar.Visible = False
            horizontalScrollBar.Visible = True
            horizontalScrollBar.LargeChange = previewPanel.Width
            If previewPictureBox.Left <= 0 Then
                horizontalScrollBar.Value = 0 - previewPictureBox.Left
            Else
                horizontalScrollBar.Value = 0
            End If
        ElseIf ShowH = True Then
            verticalScrollBar.Maximum = previewPictureBox.Image.Height
            verticalScrollBar.Visible = True
            horizontalScrollBar.Visible = False
            verticalScrollBar.LargeChange = previewPanel.Height
            If previewPictureBox.Top <= 0 Then
                verticalScrollBar.Value = 0 - previewPictureBox.Top
            Else
                verticalScrollBar.Value = 0
            End If
        Else
            ' No bar is visible, so the layout goes back to default through ResetPreviewLayout.
            ResetPreviewLayout()
        End If

    End Sub
    ''' <summary>
    ''' Lays out the picture box for the image it currently holds, choosing among four layouts by
    ''' whether that image is wider and/or taller than the panel. Here ShowV means wider and brings
    ''' the horizontal bar, and ShowH means taller and brings the vertical bar. When both bars show,
    ''' each is the panel side minus 18, leaving room for scrollCorner, and that reduced side is the
    ''' visible area in every offset formula.
    ''' </summary>
    Private Sub ArrangeImageFit()
        Dim ShowV As Boolean
        Dim yChange As Integer = 0
        Dim xChange As Integer = 0

        If previewPictureBox.Image Is Nothing Then
            ResetPreviewLayout()
            Exit Sub
        End If

        If previewPictureBox.Image.Width > previewPanel.Width Then ShowV = True
        Dim ShowH As Boolean
        If previewPictureBox.Image.Height > previewPanel.Height Then ShowH = True
        ' The transition branches below test the bars as they were before this layout shows or hides them.
        Dim blnWasH As Boolean = horizontalScrollBar.Visible
        Dim blnWasV As Boolean = verticalScrollBar.Visible

        If ShowV = True And ShowH = True Then

            horizontalScrollBar.Width = previewPanel.Width - 18
            verticalScrollBar.Height = previewPanel.Height - 18

            horizontalScrollBar.Visible = True
            verticalScrollBar.Visible = True
            scrollCorner.Visible = True

            horizontalScrollBar.Maximum = previewPictureBox.Image.Width
            verticalScrollBar.Maximum = previewPictureBox.Image.Height
            verticalScrollBar.LargeChange = previewPanel.Height - 18
            horizontalScrollBar.LargeChange = previewPanel.Width - 18


            ' With _isScaled False the box is coming from the centred fit layout, so there is no
            ' old position to keep: it switches to AutoSize and centres. Example: a 1000 px tall
            ' image in a 400 px panel has 382 px visible, so yChange = CInt((1000 - 382) / 2) =
            ' 309.
            If _isScaled = False Then
                _isScaled = True
                previewPictureBox.SizeMode = PictureBoxSizeMode.AutoSize
                horizontalScrollBar.Value = 0
                verticalScrollBar.Value = 0
                yChange = CInt((previewPictureBox.Image.Height - (previewPanel.Height - 18)) / 2) 'Centre
                xChange = CInt((previewPictureBox.Image.Width - (previewPanel.Width - 18)) / 2)
            ElseIf blnWasH = False And blnWasV = True Then

                ' Coming from the vertical-only layout, the box is pushed to the left edge. If the
                ' image bottom sits above the new horizontal bar, the box moves down by the gap
                ' yDiff to close it. The old vertical value, less that shift, is then mapped onto
                ' the new range; the maxima were already set to the new image size above, so the
                ' ratio is 1 and the value carries over less yDiff.
                previewPictureBox.Left = 0
                Dim yDiff As Integer = horizontalScrollBar.Top - (previewPictureBox.Top + previewPictureBox.Image.Height)
                If yDiff > 0 Then
                    previewPictureBox.Top = previewPictureBox.Top + yDiff
                Else
                    yDiff = 0
                End If
                yChange = CInt(((verticalScrollBar.Value - yDiff) * (previewPictureBox.Image.Height - (previewPanel.Height - 18))) / (verticalScrollBar.Maximum - (previewPanel.Height - 18)))
                xChange = CInt((previewPictureBox.Width - (previewPanel.Width - 18)) / 2)

                horizontalScrollBar.Value = 0
                verticalScrollBar.Value = 0
            ElseIf blnWasH = True And blnWasV = False Then

                ' This mirrors the branch above for a box that had only the horizontal bar: Top
                ' snaps to 0, any gap left of the vertical bar is closed, and the old horizontal
                ' value carries over less that shift.
                previewPictureBox.Top = 0
                Dim xDiff As Integer = verticalScrollBar.Left - (previewPictureBox.Left + previewPictureBox.Width)
                If xDiff > 0 Then
                    previewPictureBox.Left = previewPictureBox.Left + xDiff
                Else
                    xDiff = 0
                End If
                xChange = CInt(((horizontalScrollBar.Value - xDiff) * (previewPictureBox.Image.Width - (previewPanel.Width - 18))) / (horizontalScrollBar.Maximum - (previewPanel.Width - 18)))
                yChange = CInt((previewPictureBox.Image.Height - (previewPanel.Height - 18)) / 2)

                horizontalScrollBar.Value = 0
                verticalScrollBar.Value = 0
            Else
                ' The box was already in the both-bars layout, or was scaled with no bar showing.
                ' Any gap before either bar is closed and both positions are kept.
                Dim yDiff As Integer = horizontalScrollBar.Top - (previewPictureBox.Top + previewPictureBox.Height)
                If yDiff > 0 Then
                    previewPictureBox.Top = previewPictureBox.Top + yDiff
                Else
                    yDiff = 0
                End If
                Dim xDiff As Integer = verticalScrollBar.Left - (previewPictureBox.Left + previewPictureBox.Width)
                If xDiff > 0 Then
                    previewPictureBox.Left = previewPictureBox.Left + xDiff
                Else
                    xDiff = 0
                End If
                yChange = CInt(((verticalScrollBar.Value - yDiff) * (previewPictureBox.Image.Height - (previewPanel.Height - 18))) / (verticalScrollBar.Maximum - (previewPanel.Height - 18)))
                xChange = CInt(((horizontalScrollBar.Value - xDiff) * (previewPictureBox.Image.Width - (previewPanel.Width - 18))) / (horizontalScrollBar.Maximum - (previewPanel.Width - 18)))

                horizontalScrollBar.Value = 0
                verticalScrollBar.Value = 0
            End If

            ' The formulas give a negative offset when the image is not larger than the visible
            ' area on that side. Such a value is not applied, so the bar keeps the 0 written just
            ' above.
            If yChange >= 0 Then verticalScrollBar.Value = yChange
            If xChange >= 0 Then horizontalScrollBar.Value = xChange

        ElseIf ShowV = True Then
            horizontalScrollBar.Width = previewPanel.Width - 3

            horizontalScrollBar.Visible = True
            verticalScrollBar.Visible = False
            scrollCorner.Visible = False

            horizontalScrollBar.Maximum = previewPictureBox.Image.Width
            horizontalScrollBar.LargeChange = previewPanel.Width

            ' Wider than the panel only: one horizontal bar three pixels short of the panel width.
            ' Vertical centring uses the height above that bar: a 300 px tall image in a 400 px
            ' panel gives Top = CInt((382 - 300) / 2) = 41, and the horizontal value starts
            ' centred.
            If _isScaled = False Then
                _isScaled = True
                horizontalScrollBar.Value = 0
                previewPictureBox.SizeMode = PictureBoxSizeMode.AutoSize
                Dim nTest As Integer = (previewPanel.Height - 18) - previewPictureBox.Image.Height
                previewPictureBox.Top = CInt(nTest / 2)
                xChange = CInt((previewPictureBox.Width - previewPanel.Width) / 2)
            ElseIf blnWasH = True And blnWasV = True Then

                ' Going from both bars to the horizontal bar alone; yDiff here measures the gap at
                ' the right edge, not a vertical one. It is closed, the old horizontal value is
                ' rescaled, and the image is recentred vertically now that the vertical bar is
                ' gone.
                Dim yDiff As Integer = previewPanel.Width - (previewPictureBox.Left + previewPictureBox.Width)
                If yDiff > 0 Then
                    previewPictureBox.Left = previewPictureBox.Left + yDiff
                Else
                    yDiff = 0
                End If

                xChange = CInt(((horizontalScrollBar.Value - yDiff) * (previewPictureBox.Width - previewPanel.Width)) / (horizontalScrollBar.Maximum - (previewPanel.Width - 18)))
                horizontalScrollBar.Value = 0
                Dim nTest As Integer = (previewPanel.Height - 18) - previewPictureBox.Image.Height
                previewPictureBox.Top = CInt(nTest / 2)

            ElseIf blnWasH = False And blnWasV = True Then

                ' Coming from the vertical bar alone there is no horizontal position yet, so the
                ' value starts at half the horizontal overflow.
                horizontalScrollBar.Value = 0
                horizontalScrollBar.Visible = True
                Dim nTest As Integer = (previewPanel.Height - 18) - previewPictureBox.Image.Height
                previewPictureBox.Top = CInt(nTest / 2)
                nTest = previewPictureBox.Image.Width - previewPanel.Width
                xChange = CInt(nTest / 2)
            Else
                ' The horizontal bar was already alone, so only the vertical centring is redone
                ' and the horizontal value rescaled after closing any right-edge gap.
                Dim nTest As Integer = (previewPanel.Height - 18) - previewPictureBox.Image.Height
                previewPictureBox.Top = CInt(nTest / 2)
                Dim yDiff As Integer = previewPanel.Width - (previewPictureBox.Left + previewPictureBox.Width)
                If yDiff > 0 Then
                    previewPictureBox.Left = previewPictureBox.Left + yDiff
                Else
                    yDiff = 0
                End If

                xChange = CInt(((horizontalScrollBar.Value - yDiff) * (previewPictureBox.Width - previewPanel.Width)) / (horizontalScrollBar.Maximum - (previewPanel.Width)))
                horizontalScrollBar.Value = 0
            End If

            If xChange >= 0 Then horizontalScrollBar.Value = xChange
        ElseIf ShowH = True Then
            ' Taller than the panel only: the same four cases mirrored for the vertical bar, which
            ' is three pixels short of the panel height, with the image centred in the width left
            ' of that bar.
            horizontalScrollBar.Visible = False

            verticalScrollBar.Height = previewPanel.Height - 3

            verticalScrollBar.Visible = True
            scrollCorner.Visible = False

            verticalScrollBar.Maximum = previewPictureBox.Image.Height
            verticalScrollBar.LargeChange = previewPanel.Height

            If _isScaled = False Then
                _isScaled = True
                verticalScrollBar.Value = 0
                previewPictureBox.SizeMode = PictureBoxSizeMode.AutoSize
                ' Example: a 500 px wide image in a 700 px panel gives Left = CInt((682 - 500) /
                ' 2) = 91.
                Dim nTest As Integer = (previewPanel.Width - 18) - previewPictureBox.Image.Width
                previewPictureBox.Left = CInt(nTest / 2)
                nTest = previewPictureBox.Image.Height - previewPanel.Height
                yChange = CInt(nTest / 2)
            ElseIf (blnWasV = True And blnWasH = True) Then

                Dim yDiff As Integer = previewPanel.Height - (previewPictureBox.Top + previewPictureBox.Height)
                If yDiff > 0 Then
                    previewPictureBox.Top = previewPictureBox.Top + yDiff
                Else
                    yDiff = 0
                End If
                yChange = CInt(((verticalScrollBar.Value - yDiff) * (previewPictureBox.Height - previewPanel.Height)) / (verticalScrollBar.Maximum - (previewPanel.Height - 18)))
                verticalScrollBar.Value = 0
                Dim nTest As Integer = (previewPanel.Width - 18) - previewPictureBox.Width
                previewPictureBox.Left = CInt(nTest / 2)
            ElseIf blnWasV = False And blnWasH = True Then

                verticalScrollBar.Value = 0
                Dim nTest As Integer = (previewPanel.Width - 18) - previewPictureBox.Image.Width
                previewPictureBox.Left = CInt(nTest / 2)
                nTest = previewPictureBox.Height - previewPanel.Height
                yChange = CInt(nTest / 2)
            Else
                Dim nTest As Integer = (previewPanel.Width - 18) - previewPictureBox.Image.Width
                previewPictureBox.Left = CInt(nTest / 2)
                Dim yDiff As Integer = previewPanel.Height - (previewPictureBox.Top + previewPictureBox.Height)
                If yDiff > 0 Then
                    previewPictureBox.Top = previewPictureBox.Top + yDiff
                Else
                    yDiff = 0
                End If

                yChange = CInt(((verticalScrollBar.Value - yDiff) * (previewPictureBox.Height - previewPanel.Height)) / (verticalScrollBar.Maximum - (previewPanel.Height)))
                verticalScrollBar.Value = 0
            End If

            If yChange >= 0 Then verticalScrollBar.Value = yChange
        Else
            ' The image fits both ways. If the box is already in the fit layout nothing changes;
            ' otherwise it is stretched over the panel, CenterImage centres the image in it, and
            ' all bars and the corner are hidden.
            If _isScaled = False Then Exit Sub
            _isScaled = False
            previewPictureBox.Width = previewPanel.Width
            previewPictureBox.Height = previewPanel.Height
            previewPictureBox.Left = 0
            previewPictureBox.Top = 0
            previewPictureBox.SizeMode = PictureBoxSizeMode.CenterImage
            horizontalScrollBar.Visible = False
            verticalScrollBar.Visible = False
            scrollCorner.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Zoom-time counterpart of ArrangeImageFit. It chooses the layout from the source image size
    ''' times _zoomFactor rather than from the bitmap, and reads bar visibility live rather than
    ''' from a snapshot. Maximum and LargeChange are written only after the new values are computed,
    ''' so the rescaling formulas divide by the previous zoom level's range and keep the relative
    ''' scroll position across a zoom.
    ''' </summary>
    Private Sub ArrangeImageZoomed()
        Dim ShowV As Boolean
        Dim yChange As Integer = 0
        Dim xChange As Integer = 0

        ' The size test below reads Helpers.CurrentImage directly, so it must be set whenever the
        ' picture box holds an image.
        If previewPictureBox.Image Is Nothing Then

            ResetPreviewLayout()

            Exit Sub
        End If

        If (Helpers.CurrentImage.Width * _zoomFactor) > previewPanel.Width Then ShowV = True
        Dim ShowH As Boolean
        If (Helpers.CurrentImage.Height * _zoomFactor) > previewPanel.Height Then ShowH = True

        If ShowV = True And ShowH = True Then

            If _isScaled = False Then
                _isScaled = True
                previewPictureBox.SizeMode = PictureBoxSizeMode.AutoSize
                horizontalScrollBar.Width = previewPanel.Width - 18
                verticalScrollBar.Height = previewPanel.Height - 18
                horizontalScrollBar.Visible = True
                verticalScrollBar.Visible = True
                scrollCorner.Visible = True
                horizontalScrollBar.Value = 0
                verticalScrollBar.Value = 0
                ' AutoSize has just sized the box to the bitmap, so its Height and Width are the
                ' zoomed size.
                yChange = CInt((previewPictureBox.Height - (previewPanel.Height - 18)) / 2) 'Centre
                xChange = CInt((previewPictureBox.Width - (previewPanel.Width - 18)) / 2)
            ElseIf horizontalScrollBar.Visible = False And verticalScrollBar.Visible = True Then

                horizontalScrollBar.Width = previewPanel.Width - 18
                verticalScrollBar.Height = previewPanel.Height - 18
                horizontalScrollBar.Visible = True
                scrollCorner.Visible = True
                previewPictureBox.Left = 0
                ' From the vertical bar alone: the previous vertical position is rescaled and the
                ' horizontal one starts centred.
                yChange = CInt((verticalScrollBar.Value * (previewPictureBox.Height - (previewPanel.Height - 18))) / (verticalScrollBar.Maximum - (previewPanel.Height - 18)))
                xChange = CInt((previewPictureBox.Width - (previewPanel.Width - 18)) / 2)
                horizontalScrollBar.Value = 0
                verticalScrollBar.Value = 0
            ElseIf horizontalScrollBar.Visible = True And verticalScrollBar.Visible = False Then

                horizontalScrollBar.Width = previewPanel.Width - 18
                verticalScrollBar.Height = previewPanel.Height - 18
                verticalScrollBar.Visible = True
                scrollCorner.Visible = True
                previewPictureBox.Top = 0
                xChange = CInt((horizontalScrollBar.Value * (previewPictureBox.Width - (previewPanel.Width - 18))) / (horizontalScrollBar.Maximum - (previewPanel.Width - 18)))
                yChange = CInt((previewPictureBox.Height - (previewPanel.Height - 18)) / 2)
                horizontalScrollBar.Value = 0
                verticalScrollBar.Value = 0
            Else

                ' Example rescale: an old value of 300 on a maximum of 1000 with 382 px visible,
                ' zoomed so the box is 1500 px tall, gives CInt(300 * (1500 - 382) / (1000 - 382))
                ' = 543. That keeps about the same fraction of the scroll range.
                yChange = CInt((verticalScrollBar.Value * (previewPictureBox.Height - (previewPanel.Height - 18))) / (verticalScrollBar.Maximum - (previewPanel.Height - 18)))
                xChange = CInt((horizontalScrollBar.Value * (previewPictureBox.Width - (previewPanel.Width - 18))) / (horizontalScrollBar.Maximum - (previewPanel.Width - 18)))
                horizontalScrollBar.Value = 0
                verticalScrollBar.Value = 0
            End If
            ' Set only now, after the values above were derived from the old maxima. The values
            ' were zeroed first, so a smaller maximum is never set beneath a larger current value.
            horizontalScrollBar.Maximum = previewPictureBox.Image.Width
            verticalScrollBar.Maximum = previewPictureBox.Image.Height
            verticalScrollBar.LargeChange = previewPanel.Height - 18
            horizontalScrollBar.LargeChange = previewPanel.Width - 18
            If yChange >= 0 Then verticalScrollBar.Value = yChange
            If xChange >= 0 Then horizontalScrollBar.Value = xChange
        ElseIf ShowV = True Then
            If _isScaled = False Then
                _isScaled = True
                horizontalScrollBar.Width = previewPanel.Width - 3
                horizontalScrollBar.Visible = True
                horizontalScrollBar.Value = 0
                previewPictureBox.SizeMode = PictureBoxSizeMode.AutoSize
                Dim nTest As Integer = (previewPanel.Height - 18) - previewPictureBox.Height
                previewPictureBox.Top = CInt(nTest / 2)
                ' Centres against the full panel width, because only the horizontal bar is shown.
                xChange = CInt((previewPictureBox.Width - previewPanel.Width) / 2)
            ElseIf horizontalScrollBar.Visible = True And verticalScrollBar.Visible = True Then
                verticalScrollBar.Visible = False
                scrollCorner.Visible = False
                horizontalScrollBar.Width = previewPanel.Width - 3
                ' Going from both bars to the horizontal bar alone: the vertical bar and corner
                ' hide, and the old horizontal value is rescaled to the new width.
                xChange = CInt((horizontalScrollBar.Value * (previewPictureBox.Width - previewPanel.Width)) / (horizontalScrollBar.Maximum - (previewPanel.Width - 18)))
                horizontalScrollBar.Value = 0
                Dim nTest As Integer = (previewPanel.Height - 18) - previewPictureBox.Height
                previewPictureBox.Top = CInt(nTest / 2)
            ElseIf horizontalScrollBar.Visible = False And verticalScrollBar.Visible = True Then
                verticalScrollBar.Visible = False
                horizontalScrollBar.Width = previewPanel.Width - 3
                horizontalScrollBar.Value = 0
                horizontalScrollBar.Visible = True
                Dim nTest As Integer = (previewPanel.Height - 18) - previewPictureBox.Height
                previewPictureBox.Top = CInt(nTest / 2)
                nTest = previewPictureBox.Width - previewPanel.Width
                xChange = CInt(nTest / 2)
            Else
                Dim nTest As Integer = (previewPanel.Height - 18) - previewPictureBox.Height
                previewPictureBox.Top = CInt(nTest / 2)
                xChange = CInt((horizontalScrollBar.Value * (previewPictureBox.Width - previewPanel.Width)) / (horizontalScrollBar.Maximum - (previewPanel.Width)))
                horizontalScrollBar.Value = 0
            End If
            horizontalScrollBar.Maximum = previewPictureBox.Image.Width
            horizontalScrollBar.LargeChange = previewPanel.Width
            If xChange >= 0 Then horizontalScrollBar.Value = xChange
        ElseIf ShowH = True Then
            ' Taller only: the same four cases mirrored for the vertical bar, with the image
            ' centred in the panel width minus 18.
            If _isScaled = False Then
                _isScaled = True
                verticalScrollBar.Height = previewPanel.Height - 3
                verticalScrollBar.Value = 0
                verticalScrollBar.Visible = True
                previewPictureBox.SizeMode = PictureBoxSizeMode.AutoSize
                Dim nTest As Integer = (previewPanel.Width - 18) - previewPictureBox.Width
                previewPictureBox.Left = CInt(nTest / 2)
                nTest = previewPictureBox.Height - previewPanel.Height
                yChange = CInt(nTest / 2)
            ElseIf verticalScrollBar.Visible = True And horizontalScrollBar.Visible = True Then
                horizontalScrollBar.Visible = False
                scrollCorner.Visible = False
                verticalScrollBar.Height = previewPanel.Height - 3
                yChange = CInt((verticalScrollBar.Value * (previewPictureBox.Height - previewPanel.Height)) / (verticalScrollBar.Maximum - (previewPanel.Height - 18)))
                verticalScrollBar.Value = 0
                Dim nTest As Integer = (previewPanel.Width - 18) - previewPictureBox.Width
                previewPictureBox.Left = CInt(nTest / 2)
            ElseIf verticalScrollBar.Visible = False And horizontalScrollBar.Visible = True Then
                horizontalScrollBar.Visible = False
                verticalScrollBar.Height = previewPanel.Height - 3
                verticalScrollBar.Value = 0
                verticalScrollBar.Visible = True
                Dim nTest As Integer = (previewPanel.Width - 18) - previewPictureBox.Width
                previewPictureBox.Left = CInt(nTest / 2)
                nTest = previewPictureBox.Height - previewPanel.Height
                yChange = CInt(nTest / 2)
            Else
                Dim nTest As Integer = (previewPanel.Width - 18) - previewPictureBox.Width
                previewPictureBox.Left = CInt(nTest / 2)
                yChange = CInt((verticalScrollBar.Value * (previewPictureBox.Height - previewPanel.Height)) / (verticalScrollBar.Maximum - (previewPanel.Height)))
                verticalScrollBar.Value = 0
            End If
            verticalScrollBar.Maximum = previewPictureBox.Image.Height
            verticalScrollBar.LargeChange = previewPanel.Height
            If yChange >= 0 Then verticalScrollBar.Value = yChange
        Else
            ' Same fit-layout reset as in ArrangeImageFit.
            If _isScaled = False Then Exit Sub
            _isScaled = False
            previewPictureBox.Width = previewPanel.Width
            previewPictureBox.Height = previewPanel.Height
            previewPictureBox.Left = 0
            previewPictureBox.Top = 0
            previewPictureBox.SizeMode = PictureBoxSizeMode.CenterImage
            horizontalScrollBar.Visible = False
            verticalScrollBar.Visible = False
            scrollCorner.Visible = False
        End If
    End Sub

#End Region

#Region "Controls"
    ''' <summary>
    ''' Steps up by 0.25 until 3. At 3 the factor stays, but the image is still rebuilt at the same
    ''' size. Because 0.25 is exact in binary, repeated steps land exactly on 3 and 0.25, and the
    ''' bound checks hold.
    ''' </summary>
    Private Sub ZoomInClick(ByVal sender As Object, ByVal e As EventArgs)
        If _zoomFactor < 3 Then
            _zoomFactor += 0.25
        End If
        UpdateZoomButtons2()
        ShowScaledImage()
    End Sub
    ''' <summary>
    ''' Steps down by 0.25 to a floor of 0.25, so 0.5 becomes 0.25 and further clicks leave it
    ''' there.
    ''' </summary>
    Private Sub ZoomOutClick(ByVal sender As Object, ByVal e As EventArgs)
        If _zoomFactor > 0.25 Then
            _zoomFactor -= 0.25
        End If
        UpdateZoomButtons2()
        ShowScaledImage()
    End Sub
#End Region

    ''' <summary>
    ''' Loads the entry at Helpers.SelectedIndex into the preview. The old image is disposed first
    ''' whatever follows, and a new one is loaded only when previewCheckBox is checked. On a failure
    ''' it calls ResetViewer and returns with the picture box left hidden. On success it sets zoom
    ''' to 1 and fills detailsListBox, and on the cache path optionally Helpers.ExportRecord, then
    ''' lays out with ArrangeImageZoomed.
    ''' </summary>
    Private Sub OpenImageClick(ByVal sender As Object, ByVal e As EventArgs)

        Dim StrRep As String = Helpers.DecodeString("")
        Dim TempB() As Byte
        Dim TempT As ImageInfo
        Dim StrCacheDB As String
        Dim fs2 As FileStream
        Dim bRet2 As Boolean

        If Not Helpers.CurrentImage Is Nothing Then
            Helpers.CurrentImage.Dispose()
            Helpers.CurrentImage = Nothing
            previewPictureBox.Image = Nothing
            ' The byte buffer becomes a one-byte array rather than Nothing.
            Helpers.CurrentImageBytes = New Byte() {0}

        End If

        If previewCheckBox.Checked = True Then
            ' Hidden during the reset and load; only the code after the load paths shows it again.
            previewPictureBox.Visible = False
            ResetPreviewLayout()

            If _fromStream And _loadMode = ArchiveKind.Standard Then

                ' The cache file path comes from _filePath by a string replacement, and a missing
                ' file ends the load.
                StrCacheDB = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString("55"))
                If Not My.Computer.FileSystem.FileExists(StrCacheDB) Then
                    ResetViewer()
                    Exit Sub
                End If


                ' Opened read-only with FileShare.ReadWrite, so opening succeeds even while
                ' another handle has the file open for writing.
                fs2 = New FileStream(StrCacheDB, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                If fs2 Is Nothing Then
                    ResetViewer()
                    Exit Sub
                End If

                If _entries(Helpers.SelectedIndex).Offset <> Integer.MaxValue Then

                    ' A fixed 1024-byte block is read at the entry offset and passed to the
                    ' parser. The record must start with the four ASCII bytes C, M, M, M, or the
                    ' load stops.
                    ReDim TempB(1023)

                    fs2.Seek(_entries(Helpers.SelectedIndex).Offset, SeekOrigin.Begin)

                    fs2.Read(TempB, 0, 1024)

                    If TempB(0) = Asc("C") And TempB(1) = Asc("M") And TempB(2) = Asc("M") And TempB(3) = Asc("M") Then

                        If _useAlternateDecoder = False Then
                            ' Each parser takes the block, a start index of 0 and the file offset,
                            ' and fills TempT with the image offset and length, name, reference
                            ' and offset fields used below. A False return aborts the load.
                            bRet2 = ParseDirectoryEntry(TempB, 0, _entries(Helpers.SelectedIndex).Offset, TempT)
                        Else
                            bRet2 = ParseShortEntry(TempB, 0, _entries(Helpers.SelectedIndex).Offset, TempT)
                        End If

                        If bRet2 = False Then
                            fs2.Close()
                            ResetViewer()
                            Exit Sub
                        End If

                        'decode bitmap
                        Helpers.CurrentImage = LoadImageFromFile(StrCacheDB, TempT.ImageOffset, TempT.ImageLength, fs2)

                        ' Nothing from LoadImageFromFile, which reads TempT.ImageLength bytes at
                        ' TempT.ImageOffset through the still open fs2, means no image was
                        ' decoded. The status text is written only when it differs.
                        If Helpers.CurrentImage Is Nothing Then

                            If Me.statusLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                                Me.statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                            End If

                            Me.detailsListBox.Items.Clear()

                            fs2.Close()

                            ResetViewer()

                            Exit Sub
                        End If

                        Me.noPreviewLabel.Visible = False


                        ' The picture box shows the unscaled source at zoom 1; the zoom buttons
                        ' later replace it with scaled copies.
                        previewPictureBox.Image = Helpers.CurrentImage
                        _zoomFactor = 1

                        UpdateZoomButtons2()

                        UpdateZoomButtons()

                        If Me.statusLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                            Me.statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                        End If
                        Me.detailsListBox.Items.Clear()

                        ' Lists the entry id, file name, both offsets in hex, and the reference,
                        ' each after a label.
                        Me.detailsListBox.Items.Add(Helpers.DecodeString("Ptxr.XT1L3") & Hex(_entries(Helpers.SelectedIndex).Id))
                        Me.detailsListBox.Items.Add(Helpers.DecodeString("d-%$'-!-=)-1+B<B:0GbI") & TempT.FileName)
                        Me.detailsListBox.Items.Add(Helpers.DecodeString("]Nl%n?/J1") & Hex(TempT.IdOffset))
                        Me.detailsListBox.Items.Add(Helpers.DecodeString("]Nl%n@/J1") & Hex(TempT.HashOffset))
                        Me.detailsListBox.Items.Add(Helpers.DecodeString("Quys/bvx3N5") & TempT.Reference)

                        ' The stream is closed before ResolveSelectedPath runs; its result becomes
                        ' the export report text.
                        fs2.Close()


                        StrRep = ResolveSelectedPath(0, True)

                        If _exportMetadata = True Then
                            Helpers.ExportRecord.Target = Helpers.CurrentTarget.ThumbCache

                            ' High is scaled by 2^32, which is 256 four times. High = 1 with Low =
                            ' 0 gives 4294967296 intervals.
                            Dim lngTemp As Long = CLng(_entries(Helpers.SelectedIndex).Timestamp.Low) + CLng(_entries(Helpers.SelectedIndex).Timestamp.High) * 256L * 256L * 256L * 256L 'Actual time is held as 64bit int in file time format which is a number of 100ns intervals from the 1601 start date. Therefore we need to convert it back to something .net can handle.
                            Helpers.ExportRecord.TimestampUtc = Date.FromFileTime(lngTemp).ToUniversalTime
                            ' Stored both as a UTC date and as its OLE Automation double.
                            Helpers.ExportRecord.TimestampValue = Helpers.ExportRecord.TimestampUtc.ToOADate
                            Helpers.ExportRecord.EntryId = Hex(_entries(Helpers.SelectedIndex).Id)
                            If TempT.Reference <> Nothing Then Helpers.ExportRecord.Reference = TempT.Reference Else Helpers.ExportRecord.Reference = Helpers.DecodeString("")
                            If TempT.FileName <> Nothing Then Helpers.ExportRecord.FileName = TempT.FileName Else Helpers.ExportRecord.FileName = Helpers.DecodeString("")
                            If Helpers.CurrentImage Is Nothing Then
                                Helpers.ExportRecord.ImageWidth = 0
                                Helpers.ExportRecord.ImageHeight = 0

                            Else

                                ' CShort limits width and height to 32767; a larger value raises
                                ' an overflow.
                                Helpers.ExportRecord.ImageWidth = CShort(Helpers.CurrentImage.Width)
                                Helpers.ExportRecord.ImageHeight = CShort(Helpers.CurrentImage.Height)
                                Helpers.ExportRecord.ImageData = Helpers.CurrentImageBytes
                            End If
                            Helpers.ExportRecord.ImageLength = TempT.ImageLength
                            Helpers.ExportRecord.IdOffset = Hex(TempT.IdOffset)
                            Helpers.ExportRecord.HashOffset = Hex(TempT.HashOffset)
                            Helpers.ExportRecord.ReportText = StrRep
                        End If

                    Else 'Invalid CMMM flag so stop function

                        fs2.Close()
                        ResetViewer()
                        Exit Sub

                    End If

                Else 'Invalid stream offset so stop function

                    fs2.Close()
                    ResetViewer()
                    Exit Sub

                End If

                fs2.Close()

            ElseIf _fromStream Then

                ' This path takes the entry from _secondaryEntries and reads it through
                ' _fileStream, which this method leaves open. There is no signature check or
                ' parser here.
                Helpers.CurrentImage = LoadImageFromFile(Helpers.DecodeString(""), _secondaryEntries(Helpers.SelectedIndex).ImageOffset, _secondaryEntries(Helpers.SelectedIndex).ImageLength, _fileStream)

                If Helpers.CurrentImage Is Nothing Then
                    If Me.statusLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                        Me.statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                    End If
                    Me.detailsListBox.Items.Clear()
                    ResetViewer()
                    Exit Sub
                End If

                Me.noPreviewLabel.Visible = False

                previewPictureBox.Image = Helpers.CurrentImage
                _zoomFactor = 1

                UpdateZoomButtons2()

                UpdateZoomButtons()

                If Me.statusLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                    Me.statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                End If
                Me.detailsListBox.Items.Clear()

                ' Only the file name and the two offsets are listed for these entries.
                Me.detailsListBox.Items.Add(Helpers.DecodeString("d-%$'-!-=)-1+B<B:0GbI") & _secondaryEntries(Helpers.SelectedIndex).FileName)
                Me.detailsListBox.Items.Add(Helpers.DecodeString("]Nl%n?/J1") & Hex(_secondaryEntries(Helpers.SelectedIndex).IdOffset))
                Me.detailsListBox.Items.Add(Helpers.DecodeString("]Nl%n@/J1") & Hex(_secondaryEntries(Helpers.SelectedIndex).HashOffset))

                ' The path is resolved here too, but export metadata is filled only on the cache
                ' path.
                StrRep = ResolveSelectedPath(0, True)

            End If
            ' Reached after either successful load, and also when _fromStream is False, in which
            ' case nothing was loaded.
            ArrangeImageZoomed()
            previewPictureBox.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Shows a fixed error message, through Helpers.ShowStyledMessage when Helpers.UseStyledDialogs
    ''' is set and MsgBox otherwise. It then appends a suffix to the window title and refreshes the
    ''' library view when _filePath differs from a decoded string. The empty Catch drops any
    ''' exception, leaving whatever steps had already run.
    ''' </summary>
    Private Sub ShowErrorDialog()
        Try
            Dim DefMsgTitle As String = Helpers.DecodeString("f)$'1'*Ax)53/-A7>>Ls4=AKI=")
            Dim DefMsgText As String = Helpers.DecodeString("(2a;P^WM_hVPclWaWdkel^l``x_zpsqepjs'$r#s,&vt0"" vy(y!8z-$<9,01A57@E=1C3ADLFBO6QxJ>?V0OG@Lj" & vbCrLf & vbCrLf & "6SMJ]PgP]]dRUgojirmlcicxrge!yhfxo m)sq,&vx(1'*(w'!*9/%35,799P")
            If Helpers.UseStyledDialogs = True Then
                Dim mWin As Helpers.DialogOutcome
                mWin = Helpers.ShowStyledMessage(Me.Handle, Helpers.DecodeString("MW+`u(!r)"), DefMsgTitle, DefMsgText, Helpers.Icons.Exclaim, Helpers.Buttons.Okay)
            Else
                MsgBox(DefMsgText, MsgBoxStyle.Critical, DefMsgTitle)
            End If
            Me.Text = Me.Text & Helpers.DecodeString("-;/V(wx4i-%y*")
            If _filePath <> Helpers.DecodeString("") Then RefreshLibraryView()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Reads the state buffer through Helpers.ReadStateBuffer, changes bytes 73 to 76 when that
    ''' returns True, and writes the buffer back. It then resets the title, refreshes the library
    ''' view under the same _filePath test as ShowErrorDialog, resets the controls, and turns off
    ''' saving and printing. Any exception ends the sequence silently at the failing step.
    ''' </summary>
    Private Sub ResetViewer2()
        Try
            Dim TmpBuf(0) As Byte
            Dim blnFirstTime As Boolean = Helpers.ReadStateBuffer(TmpBuf)
            If blnFirstTime = True Then
                Dim i As Integer
                For i = 73 To 76
                    TmpBuf(i) = 88
                Next
            End If
            Helpers.WriteStateBuffer(TmpBuf)
            Me.Text = Helpers.DecodeString("_i=r,:3);DRFp;D0<:6N >9<F<?")
            If _filePath <> Helpers.DecodeString("") Then RefreshLibraryView()
            ResetControls()
            ' The toolbar's CanSave and CanPrint flags and its buttons' Enabled states are set
            ' separately, so all four are cleared.
            mainToolbar.CanSave = False
            mainToolbar.CanPrint = False
            mainToolbar.SaveButton.Enabled = False
            mainToolbar.PrintButton.Enabled = False
        Catch
        End Try
    End Sub

#End Region


End Class
End Namespace
