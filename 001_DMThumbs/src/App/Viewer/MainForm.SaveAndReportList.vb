' Event handlers for the image viewer and the record list. Mouse handlers pan the picture box, and
' the rotate handlers turn CurrentBitmap while keeping the same region in view; both depend on
' which scroll bars are visible to know how much of _picturePanel is shown. Two save paths share
' _saveFileDialog, _untitledCounter and LastSaveFolder: one writes ImageBytes unchanged and the
' other re-encodes the displayed image. Selecting in _itemListView maps an item to a page and a
' thumbnail. Selecting in _reportListView runs LoadSelectedItem, which checks a key, loads one
' entry through an ArchiveReader into the detail controls and then releases the reader.
Imports System.IO


Namespace App.Viewer
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' The hand cursor is shown only when a scroll bar is visible, which means the image is larger
    ''' than the panel and can be dragged; the Help cursor is never replaced.
    ''' </summary>
    Private Sub ShowHandCursorOnHover(ByVal sender As Object, ByVal e As System.EventArgs)

        If _pictureBox.Cursor <> Cursors.Help Then
            If _hScrollBar.Visible = True Or _vScrollBar.Visible = True Then
                _pictureBox.Cursor = Cursors.Hand
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only the hand cursor set by the hover and move handlers is reset, so a Help cursor survives
    ''' leaving the box.
    ''' </summary>
    Private Sub ResetCursorOnLeave(ByVal sender As Object, ByVal e As System.EventArgs)

        If _pictureBox.Cursor = Cursors.Hand Then
            _pictureBox.Cursor = Cursors.Default
        End If

    End Sub

    Private Sub PanImageOnMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim X, Y, NewLeft, NewTop, H, W As Integer

        ' For some reason, the picture box likes to take over the cursor.
        ' This overrides that setting.

        If _pictureBox.Cursor <> Cursors.Hand And _pictureBox.Cursor <> Cursors.Help Then
            If _hScrollBar.Visible = True Or _vScrollBar.Visible = True Then
                _pictureBox.Cursor = Cursors.Hand
            End If
        End If

        If _isDraggingX = True Then

            ' _dragStartX is not updated here, so X is the offset of the pointer from the stored
            ' start point; a positive X means the pointer moved left and the view scrolls right.
            X = _dragStartX - e.Location.X


            If _vScrollBar.Visible = True Then
                ' The 18 pixels taken off are the room given to the vertical scroll bar, so W is
                ' the visible width of the panel.
                W = _picturePanel.Width - 18
            Else
                W = _picturePanel.Width
            End If

            ' The image can scroll right only while its left edge is still beyond -(Width - W).
            ' For example, an image 1000 wide with W = 400 can go as far as Left = -600.
            If X > 0 And _pictureBox.Left > -(_pictureBox.Width - W) Then
                ' The new position is applied only through the scroll bar's Value, which is the
                ' negated Left; the picture box is not moved directly in this method.
                NewLeft = _pictureBox.Left - X

                ' The result is clamped to the last position. With Left = -550 and X = 80, NewLeft
                ' is -630, which is past -600, so Value becomes 600.
                If NewLeft < -(_pictureBox.Width - W) Then
                    _hScrollBar.Value = _pictureBox.Width - W
                Else
                    _hScrollBar.Value = -NewLeft

                End If
            ElseIf X < 0 And _pictureBox.Left < 0 Then
                NewLeft = _pictureBox.Left - X

                If NewLeft >= 0 Then
                    _hScrollBar.Value = 0
                Else
                    _hScrollBar.Value = -NewLeft

                End If
            End If

        End If


        If _isDraggingY = True Then

            ' The vertical pan mirrors the horizontal one: a positive Y moves the view down, and
            ' the scroll range is reduced by 18 pixels when the horizontal bar takes space.
            Y = _dragStartY - e.Location.Y

            If _hScrollBar.Visible = True Then
                H = _picturePanel.Height - 18
            Else
                H = _picturePanel.Height
            End If

            If Y > 0 And _pictureBox.Top > -(_pictureBox.Height - H) Then
                NewTop = _pictureBox.Top - Y

                If NewTop < -(_pictureBox.Height - H) Then
                    _vScrollBar.Value = _pictureBox.Height - H
                Else
                    _vScrollBar.Value = -NewTop

                End If
            ElseIf Y < 0 And _pictureBox.Top < 0 Then
                NewTop = _pictureBox.Top - Y

                If NewTop >= 0 Then
                    _vScrollBar.Value = 0
                Else
                    _vScrollBar.Value = -NewTop

                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' The left/right tests read e.Button in both branches, so the handling is the same whether or
    ''' not the system swaps the buttons.
    ''' </summary>
    Private Sub HandleMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If Not My.Computer.Mouse.ButtonsSwapped Then
            ' Releasing the left button ends dragging on both axes at once.
            If e.Button = Windows.Forms.MouseButtons.Left Then
                _isDraggingX = False
                _isDraggingY = False

            ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                ' The image menu opens only when an image is loaded, and the navigation button
                ' states are refreshed first so its items match the current position.
                If _pictureBox.Image IsNot Nothing Then
                    UpdateNavButtonStates()
                    _imageMenu.Show(_pictureBox, e.Location)
                End If

            End If

        Else
            If e.Button = Windows.Forms.MouseButtons.Left Then
                _isDraggingX = False
                _isDraggingY = False

            ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                If _pictureBox.Image IsNot Nothing Then
                    UpdateNavButtonStates()
                    _imageMenu.Show(_pictureBox, e.Location)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Rotates CurrentBitmap a quarter turn counterclockwise and puts it back into the picture box;
    ''' without an image it disables both rotate buttons instead.
    ''' </summary>
    Private Sub RotateImageLeft(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim TopStored As Integer
        Dim WidthStored As Integer

        If _pictureBox.Image Is Nothing Then
            _rotateLeftButton.Enabled = False
            _rotateRightButton.Enabled = False
            Exit Sub

        End If

        If _isScaled = False Then

            ' RotateFlip changes CurrentBitmap in place, so every later use of CurrentBitmap sees
            ' the rotated image.
            CurrentBitmap.RotateFlip(RotateFlipType.Rotate270FlipNone)

            ' The picture box is hidden while the image and zoom change and shown again at the
            ' end, so the intermediate states are not painted.
            _pictureBox.Visible = False

            _pictureBox.Image = CurrentBitmap

            ' The zoomed view is rebuilt from the rotated bitmap only when the zoom differs from
            ' 1.
            If _zoomFactor <> 1 Then
                BuildZoomedBitmap()
            End If

            _pictureBox.Visible = True

        Else

            ' Both values are read before rotating. WidthStored is how far the image reaches past
            ' the right edge of the visible area. For example, width 1000, Left -200 and a visible
            ' width of 600 give 200.
            TopStored = _pictureBox.Top

            If _vScrollBar.Visible = True Then
                WidthStored = _pictureBox.Image.Width + _pictureBox.Left - (_picturePanel.Width - 18)
            Else
                WidthStored = _pictureBox.Image.Width + _pictureBox.Left - _picturePanel.Width
            End If

            CurrentBitmap.RotateFlip(RotateFlipType.Rotate270FlipNone)

            _pictureBox.Visible = False

            _pictureBox.Image = CurrentBitmap

            If _zoomFactor <> 1 Then
                BuildZoomedBitmap()
            End If

            ' After a counterclockwise turn the old top offset becomes the left offset, and the
            ' old right overhang becomes the part above the view, so Top = -200 keeps the same
            ' region visible.
            _pictureBox.Left = TopStored
            _pictureBox.Top = -WidthStored
            ' The scroll bars are refreshed after the position is set, because the image's width
            ' and height have swapped.
            UpdateScrollBars()

            _pictureBox.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Mirrors RotateImageLeft with a clockwise turn: the old left offset becomes the top offset,
    ''' and the part hanging below the view becomes the part to the left.
    ''' </summary>
    Private Sub RotateImageRight(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim LeftStored As Integer
        Dim HeightStored As Integer

        If _pictureBox.Image Is Nothing Then
            _rotateLeftButton.Enabled = False
            _rotateRightButton.Enabled = False
            Exit Sub

        End If

        If _isScaled = False Then

            CurrentBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)

            _pictureBox.Visible = False

            _pictureBox.Image = CurrentBitmap

            If _zoomFactor <> 1 Then
                BuildZoomedBitmap()
            End If

            _pictureBox.Visible = True

        Else

            LeftStored = _pictureBox.Left

            If _hScrollBar.Visible = True Then
                ' HeightStored is how far the image reaches below the visible area, measured
                ' before the turn and with the horizontal bar's 18 pixels removed when that bar is
                ' visible.
                HeightStored = _pictureBox.Image.Height + _pictureBox.Top - (_picturePanel.Height - 18)
            Else
                HeightStored = _pictureBox.Image.Height + _pictureBox.Top - _picturePanel.Height
            End If

            CurrentBitmap.RotateFlip(RotateFlipType.Rotate90FlipNone)

            _pictureBox.Visible = False

            _pictureBox.Image = CurrentBitmap

            If _zoomFactor <> 1 Then
                BuildZoomedBitmap()
            End If

            ' For example, height 800, Top -100 and a visible height of 500 give 200, so the new
            ' Left is -200.
            _pictureBox.Left = -HeightStored
            _pictureBox.Top = LeftStored
            UpdateScrollBars()

            _pictureBox.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' These handlers only forward to the zoom and rotate routines, so menu items and buttons share
    ''' one implementation.
    ''' </summary>
    Private Sub ForwardToVk(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ZoomInClick(sender, e)

    End Sub

    Private Sub ForwardToVl(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ZoomOutClick(sender, e)

    End Sub

    Private Sub OnRotateLeftClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        RotateImageLeft(sender, e)

    End Sub

    Private Sub OnRotateRightClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        RotateImageRight(sender, e)

    End Sub


    Private Sub OnPlaceholderClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Writes ImageBytes to disk byte for byte, without re-encoding. The name comes from the first
    ''' selected thumbnail, so at least one thumbnail must be selected, or Item(0) fails.
    ''' </summary>
    Private Sub SaveOriginalFile(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim fsMem As FileStream
        Dim I As Integer
        Dim sMyFilter As String
        Dim sTemp As String

        ' The name is the item text after the last occurrence of a decoded marker, or the whole
        ' text if the marker is absent. When the text equals the decoded constant, a name is built
        ' with a counter that grows on each such save.
        If _thumbnailListView.SelectedItems.Item(0).Text <> DecodeText("") Then
            I = _thumbnailListView.SelectedItems.Item(0).Text.LastIndexOf(DecodeText("]"))
            If I >= 0 Then
                sTemp = _thumbnailListView.SelectedItems.Item(0).Text.Substring(I + 1)
            Else
                sTemp = _thumbnailListView.SelectedItems.Item(0).Text
            End If
        Else
            _untitledCounter = _untitledCounter + 1
            sTemp = DecodeText("Sru yyj$2+!.""+/#") & _untitledCounter
        End If

        ' The first two bytes choose the file-type filter. FF D8 starts JPEG, "BM" starts BMP,
        ' 0x89 'P' starts PNG and "GI" starts GIF; any other pair gets the generic filter.
        ' ImageBytes must hold at least two bytes, and this check runs outside the Try.
        If ImageBytes(0) = 255 And ImageBytes(1) = 216 Then
            sMyFilter = DecodeText("c/'<m,'9;9-DMPU7>6T|W\>E=")
        ElseIf ImageBytes(0) = 66 And ImageBytes(1) = 77 Then
            sMyFilter = DecodeText("^+71&6Bs2-?A?3JSV[5AEZ|]b<HL")
            ' For the bitmap filter, a name that lacks the decoded ending is cut at the last
            ' decoded marker, but only when that marker sits past position 0, and then a new
            ' suffix is appended.
            If sTemp.EndsWith(DecodeText("equ")) = False Then
                If sTemp.LastIndexOf(DecodeText("/")) > 0 Then
                    sTemp = sTemp.Substring(0, sTemp.LastIndexOf(DecodeText("/")))
                    sTemp = sTemp & DecodeText("2gsw")
                End If
            End If
        ElseIf ImageBytes(0) = 137 And ImageBytes(1) = 80 Then
            sMyFilter = DecodeText("g+%:d.#*)@ILQ982P|SX@?9")
        ElseIf ImageBytes(0) = 215 And ImageBytes(1) = 205 Then
            sMyFilter = DecodeText("n*$:d.#*)@ILQ@71P|SXG>8")
        ElseIf ImageBytes(0) = 71 And ImageBytes(1) = 73 Then
            sMyFilter = DecodeText("^&$:d.#*)@ILQ031P|SX7:8")
        Else
            sMyFilter = DecodeText("T%&6]&*$3<EHMJJ|MRO")
        End If

        With _saveFileDialog
            .Title = DecodeText("gv1!8\ #)''?i3(/.Eg?")
            .FileName = sTemp
            .Filter = sMyFilter

            ' SaveFolderMode 1 starts in My Pictures and 2 in My Documents. Mode 3 starts in the
            ' last folder used, or in My Pictures if that folder no longer exists. Any other value
            ' leaves whatever directory the shared dialog already holds.
            If SaveFolderMode = 1 Then
                .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
            ElseIf SaveFolderMode = 2 Then
                .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            ElseIf SaveFolderMode = 3 Then
                If My.Computer.FileSystem.DirectoryExists(LastSaveFolder) = True Then
                    .InitialDirectory = LastSaveFolder
                Else
                    .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                End If
            End If


            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' The folder is remembered and shown as soon as the dialog is confirmed, even if
                ' the write below fails.
                LastSaveFolder = Path.GetDirectoryName(.FileName)
                _folderTextBox.Text = LastSaveFolder
                sTemp = .FileName

                Try
                    ' FileMode.Create replaces an existing file. If the constructor throws, fsMem
                    ' is still Nothing, which is why the Catch tests it before closing.
                    fsMem = New FileStream(sTemp, FileMode.Create)
                    fsMem.Write(ImageBytes, 0, ImageBytes.Length)
                    fsMem.Close()
                Catch
                    If fsMem IsNot Nothing Then fsMem.Close()
                    ShowMessage(DecodeText("z42@4KH3FO6DR=KLJNXQ@VJPJ_YUb\QOfRVZTy"), DecodeText("MW+`u(!r)"), Me.Handle, DecodeText("Uy""w3gv1!8^1204"))
                End Try

            End If
        End With

    End Sub

    ''' <summary>
    ''' Saves the image currently shown in the picture box, including any rotation applied to it,
    ''' re-encoded by ImageToJpegStream. It reuses the filter and suffix constants of the bitmap
    ''' branch in SaveOriginalFile.
    ''' </summary>
    Private Sub SaveImageCopy(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim fsMem As FileStream
        Dim I As Integer
        Dim bTemp() As Byte
        Dim msTemp As MemoryStream
        Dim sMyFilter As String
        Dim sTemp As String

        If _thumbnailListView.SelectedItems.Item(0).Text <> DecodeText("") Then
            I = _thumbnailListView.SelectedItems.Item(0).Text.LastIndexOf(DecodeText("]"))
            If I >= 0 Then
                sTemp = _thumbnailListView.SelectedItems.Item(0).Text.Substring(I + 1)
            Else
                sTemp = _thumbnailListView.SelectedItems.Item(0).Text
            End If

            ' The name is cut at the last decoded marker only when that marker is past position 0,
            ' and the suffix is then appended unconditionally.
            If sTemp.LastIndexOf(DecodeText("/")) > 0 Then
                sTemp = sTemp.Substring(0, sTemp.LastIndexOf(DecodeText("/")))
            End If
        Else
            _untitledCounter = _untitledCounter + 1
            sTemp = DecodeText("_t' qY#szyt") & _untitledCounter
        End If

        sTemp = sTemp & DecodeText("2gsw")
        sMyFilter = DecodeText("^+71&6Bs2-?A?3JSV[5AEZ|]b<HL")

        With _saveFileDialog
            .Title = DecodeText("p$:*Ae=;<0:AI%96INC;Q E:A@WyQ")
            .FileName = sTemp
            .Filter = sMyFilter

            If SaveFolderMode = 1 Then
                .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
            ElseIf SaveFolderMode = 2 Then
                .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            ElseIf SaveFolderMode = 3 Then
                If My.Computer.FileSystem.DirectoryExists(LastSaveFolder) = True Then
                    .InitialDirectory = LastSaveFolder
                Else
                    .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                End If
            End If


            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                LastSaveFolder = Path.GetDirectoryName(.FileName)
                _folderTextBox.Text = LastSaveFolder
                sTemp = .FileName

                Try
                    msTemp = ImageToJpegStream(_pictureBox.Image)

                    ' A Nothing stream from the encoder shows the same error message as an
                    ' exception, and no file is created in that case.
                    If msTemp IsNot Nothing Then
                        fsMem = New FileStream(sTemp, FileMode.Create)

                        ' The buffer holds exactly msTemp.Length bytes, because ReDim takes the
                        ' upper bound.
                        ReDim bTemp(msTemp.Length - 1)

                        ' The stream is rewound first, because its position may be at the end
                        ' after encoding, and a Read from there would copy nothing.
                        msTemp.Seek(0, SeekOrigin.Begin)
                        msTemp.Read(bTemp, 0, msTemp.Length)

                        fsMem.Seek(0, SeekOrigin.Begin)
                        fsMem.Write(bTemp, 0, msTemp.Length)

                        msTemp.Close()
                        fsMem.Close()
                        msTemp.Dispose()
                    Else
                        ShowMessage(DecodeText("z42@4KH3FO6DR=KLJNXQ@VJPJ_YUb\QOfRVZTy"), DecodeText("MW+`u(!r)"), Me.Handle, DecodeText("Uy""w3gv1!8^1204"))
                    End If

                Catch
                    ' Either stream may still be Nothing, depending on where the failure happened,
                    ' so each one is tested before it is closed.
                    If fsMem IsNot Nothing Then fsMem.Close()
                    If msTemp IsNot Nothing Then msTemp.Close()
                    ShowMessage(DecodeText("z42@4KH3FO6DR=KLJNXQ@VJPJ_YUb\QOfRVZTy"), DecodeText("MW+`u(!r)"), Me.Handle, DecodeText("Uy""w3gv1!8^1204"))
                End Try

            End If
        End With

    End Sub

    Private Sub OnExportClick(ByVal sender As Object, ByVal e As System.EventArgs)

        SaveImageCopy(sender, e)

    End Sub

    ''' <summary>
    ''' The page limit depends on the source. Stream loads in Standard mode use _pageCount, other
    ''' stream loads use _searchPageCount, and non-stream loads use _totalPageCount. At or past the
    ''' limit the Next button is disabled instead of moving.
    ''' </summary>
    Private Sub GoToNextPage(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If _fromStream = True Then

            If _loadMode = ArchiveKind.Standard Then
                If CurrentPage < _pageCount Then
                    ShowPage(CurrentPage + 1)
                Else
                    _nextPageButton.Enabled = False
                End If
            Else
                If CurrentPage < _searchPageCount Then
                    ShowPage(CurrentPage + 1)
                Else
                    _nextPageButton.Enabled = False
                End If
            End If

        Else
            If CurrentPage < _totalPageCount Then
                ShowPage(CurrentPage + 1)
            Else
                _nextPageButton.Enabled = False
            End If

        End If

    End Sub


    Private Sub GoToPreviousPage(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Pages are numbered from 1, so on page 1 the Previous button is disabled instead of
        ' moving.
        If CurrentPage > 1 Then
            ShowPage(CurrentPage - 1)
        Else
            _previousPageButton.Enabled = False
        End If

    End Sub

    Private Sub ShowItemHelp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' The help tip appears only while the list shows the Help cursor. Clicks made in any other
        ' state fall through and do nothing.
        If _itemListView.Cursor = Cursors.Help Then
            Dim Indent As Integer = 0

            With My.Forms.HelpTipForm
                .TipLabel.Text = DecodeText("Mzz&s"")1Vx-v$(092(096?)';)D0:>H3039MG<JC9S>HONVYEOVPG_\O[PRXfMhQPSYW!" & vbNewLine & vbNewLine & _
                        "Lacnwa_sa!od""%ouku$oq-'wu1vt-z6x+"":4*/(?4,B-7>=52AJ9?MG<:Q:9<B@W>LC[GKOISGTM\s" & vbNewLine & vbNewLine & _
                        "EYdfToi^le[]\_ecziofh!jy'$rvw,%v#,1. ""x#70'9%4=2*@:/=6,9-6:J82H8O7;<FT=<?ECC[BPG_\NLZNeTZhbWUZdnWVY_]luodbycauc#mx&z!x!pp;" & vbNewLine & vbNewLine & _
                        "ex%zy0&,&;""0>-9+4C28F42@4KH;?@PI<D>=OWQFD[DQUVJYWWWNTZTiX]RYXo^drla_vpeslboclp%jp yvl*-pt!%.A")
                ' Unregistered copies add RegistrationNotice to the text. Registered copies have
                ' no notice, so the tip is made 30 pixels shorter (170 instead of 200).
                If Not IsRegistered Then
                    .TipLabel.Text = .TipLabel.Text & DecodeText(vbNewLine & vbNewLine) & RegistrationNotice
                Else
                    Indent = -30
                End If
                ' The e coordinates are relative to _itemListView, so the offsets of the list, the
                ' main panel and the form are added to place the tip near the pointer.
                .Left = e.X + _itemListView.Left + Me.Left + _mainPanel.Left
                .Top = e.Y + _itemListView.Top + Me.Top + _mainPanel.Top
                .Height = 200 + Indent
                PrepareHelpTip()
                ' ShowDialog is modal, so this handler does not return until the tip is closed.
                .ShowDialog()
            End With

        End If

    End Sub


    ''' <summary>
    ''' Maps the selected item to its page and to its slot on that page, keeping the thumbnail list
    ''' in step with the item list.
    ''' </summary>
    Private Sub OnPageSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        If _itemListView.SelectedItems.Count > 0 Then

            Dim ItemNum As Integer
            Dim NewPageNum As Integer

            ItemNum = _itemListView.SelectedIndices.Item(0)

            ' The division is floating-point, and Int drops the fraction. With ItemsPerPage 20,
            ' item 45 gives 2.25, then 2, so page 3. ItemsPerPage must be positive.
            NewPageNum = Int(ItemNum / ItemsPerPage) + 1

            SelectedItemIndex = ItemNum

            If CurrentPage <> NewPageNum Then
                ' A different page is shown through ShowPage; on the same page only the matching
                ' thumbnail is selected below.
                ShowPage(NewPageNum)
            Else
                Dim T1, T2 As Integer
                ' The index within the page is the item index minus the first index of the page.
                ' Item 45 on page 3 gives 45 - 40 = 5.
                T1 = (NewPageNum - 1) * ItemsPerPage
                T2 = SelectedItemIndex - T1

                If T2 < ItemsPerPage Then
                    If _isLoading = False Then
                        If _thumbnailListView.Items(T2).Selected = False Then
                            ' _syncingSelection is raised only while the thumbnail is being
                            ' selected in code, and it is cleared right after.
                            _syncingSelection = True
                            _thumbnailListView.Items(T2).Selected = True
                            _thumbnailListView.Select()
                            _syncingSelection = False
                        End If
                    End If
                End If
            End If

            ' During loading the list is only scrolled to the item. Otherwise focus goes back to
            ' _itemListView, because the thumbnail list took it above.
            If _isLoading = True Then
                _itemListView.Items.Item(SelectedItemIndex).EnsureVisible()
            Else
                _itemListView.Select()
            End If
        Else
            ' An empty selection outside of loading clears the viewer and both list selections,
            ' and allows opening again.
            If _isLoading = False Then
                _imageLoaded = False
                _openButton.Enabled = True
                ResetViewer()
                ClearListSelections()
            End If
        End If

    End Sub


    Private Sub RefreshLibraryView()

        ' State is cleared before the Refresh button is disabled and the menus are updated, so the
        ' menu state reflects the emptied view.
        ClearState()
        _libraryToolbar.RefreshButton.Enabled = False
        UpdateMenuState()

    End Sub


    Private Sub ExitApplication()

        ClearState()
        Me.Close()

    End Sub


    ''' <summary>
    ''' Each character is put in front of the result in turn. For "abc" with a starting value S,
    ''' this gives "aS", then "baS", then "cbaS", so the reversed input comes before the starting
    ''' value.
    ''' </summary>
    Friend Function ReverseString(ByVal inString As String) As String

        Dim I As Integer
        Dim RetVal As String

        RetVal = DecodeText("")
        If inString.Length > 0 Then
            For I = 0 To inString.Length - 1
                RetVal = inString.Substring(I, 1) & RetVal
            Next
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Sets up the shared context-menu items for one of two lists. True configures them for
    ''' _reportListView, and False configures them for _attachmentsGrid.
    ''' </summary>
    Private Sub SetReportMode(ByVal fReport As Boolean)

        Dim sImage As String
        Dim sReport As String

        sReport = DecodeText("Qs u*w3fz++/2")
        sImage = DecodeText("Przt)v2X'.-5")


        If fReport Then
            _viewModeMenuItem.Text = sReport

            ' In report mode the attachment items and their separator are both hidden and
            ' disabled.
            _openAttachmentMenuItem.Enabled = False
            _openAttachmentMenuItem.Visible = False
            _attachmentMenuItem.Enabled = False
            _attachmentMenuItem.Visible = False
            _attachmentSeparator.Visible = False

            ' The view-mode item is enabled only when the report list has items and at least one
            ' of them is selected.
            If _reportListView.Items.Count = 0 Then
                _viewModeMenuItem.Enabled = False

            ElseIf _reportListView.SelectedItems.Count = 0 Then
                _viewModeMenuItem.Enabled = False

            Else
                _viewModeMenuItem.Enabled = True

            End If

        Else
            _viewModeMenuItem.Text = sImage

            ' The attachment items are made visible here, but whether they are enabled depends on
            ' the grid state below.
            _openAttachmentMenuItem.Visible = True

            _attachmentMenuItem.Visible = True
            _attachmentMenuItem.Text = DecodeText("Lpq.R$#$x'.")

            _attachmentSeparator.Visible = True

            ' With no rows, or no selected row, all three items are disabled.
            If _attachmentsGrid.Rows.Count = 0 Then
                _viewModeMenuItem.Enabled = False
                _openAttachmentMenuItem.Enabled = False
                _attachmentMenuItem.Enabled = False

            ElseIf _attachmentsGrid.SelectedRows.Count = 0 Then
                _viewModeMenuItem.Enabled = False
                _openAttachmentMenuItem.Enabled = False
                _attachmentMenuItem.Enabled = False

            Else
                _viewModeMenuItem.Enabled = True

                ' The tenth cell (index 9) of the first selected row decides the rest. If it
                ' equals the decoded constant, opening is disabled and the item keeps its default
                ' text. Otherwise the item gets the alternative text and both items are enabled.
                If CType(_attachmentsGrid.SelectedRows.Item(0).Cells(9).Value, String) = DecodeText("") Then
                    _openAttachmentMenuItem.Enabled = False
                    _attachmentMenuItem.Enabled = True
                Else
                    _attachmentMenuItem.Text = DecodeText("Qqw(0T&%&z)0")
                    _attachmentMenuItem.Enabled = True
                    _openAttachmentMenuItem.Enabled = True
                End If

            End If

        End If

    End Sub


    ''' <summary>
    ''' Works the same way as ShowItemHelp, but for _reportListView, with a taller tip (240 pixels,
    ''' or 210 when registered).
    ''' </summary>
    Private Sub ShowListHelp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If _reportListView.Cursor = Cursors.Help Then
            Dim Indent As Integer = 0

            With My.Forms.HelpTipForm
                .TipLabel.Text = DecodeText("]$ $ss0cw((,//8""(31.$=8A(C53>@H=5K2>?OG;GGKNNWVMT[ICYI`IYMJ^PPv" & vbNewLine & vbNewLine & _
                        "KbipYXft]ma^rd b""uiuuy!)pz#-o"".1utw"" 74&$.<+7?.9B48+/11I?B@H<8::RLA;OW>YQEQQUX`JVM\eY[aiP\cWTXnq\pbmowcmq ujdx%ihkqo9" & vbNewLine & vbNewLine & _
                        "_$ux4v6.""..25=+%8A)-.8F/?30D66NMDKR9=>VPESLBOCLPXa[Wd^SQh`T``dgoWorjbacpxakidmlrl& pn*tynut0%%3-"" 7l&4-#0$-19Bg2=;8.GJ1?6N7=EFKBHBW_zCD\VR_7KWW[^mu" & vbNewLine & vbNewLine & _
                        "?AG9p0r>hlvRfqsa!edgmkz(""rp,&v)""s%t""&6x!""$$<62?9.,C;/;;?BJG:>?O7;RLA;OWPGYE\YKMHNbQ\eNa_`T^e^loh[c]\n``xgm ujh$Uxl#ro',dw""t%.A")
                If Not IsRegistered Then
                    .TipLabel.Text = .TipLabel.Text & DecodeText(vbNewLine & vbNewLine) & RegistrationNotice
                Else
                    Indent = -30
                End If
                .Left = Me.Left + _mainPanel.Left + _reportListView.Left + e.X
                .Top = Me.Top + _mainPanel.Top + _reportListView.Top + e.Y
                .Height = 240 + Indent
                PrepareHelpTip()
                .ShowDialog()
            End With

        End If

    End Sub


    ''' <summary>
    ''' The right-click test is the same in both branches, so a swapped button setup does not change
    ''' the behaviour.
    ''' </summary>
    Private Sub ShowListContextMenu(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If Not My.Computer.Mouse.ButtonsSwapped Then
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' The menu is set to report mode before it opens, so its items match the list's
                ' current contents and selection.
                SetReportMode(True)
                _reportMenu.Show(_reportListView, e.Location)
            End If

        Else
            If e.Button = Windows.Forms.MouseButtons.Right Then
                SetReportMode(True)
                _reportMenu.Show(_reportListView, e.Location)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Loads the selected report entry into the detail controls. Painting of the list is suspended
    ''' and _inSelectionChange is raised for the whole method, and every exit path clears both.
    ''' </summary>
    Private Sub LoadSelectedItem(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim fWarn As Boolean
        Dim fChanged As Boolean
        Dim ItemNo As Integer
        Dim LocalDelta As New ArchiveReader
        Dim OldMRD As String
        Dim sTemp As String

        LockWindowUpdate(_reportListView.Handle.ToInt32)

        _inSelectionChange = True

        If _reportListView.SelectedItems.Count > 0 Then

            ' Unsaved edits are offered for saving before anything else, using either a message
            ' box or the custom dialog depending on UseCustomDialogs. Only a Yes answer calls
            ' SaveProperties.
            If _isDirty = True Then
                _savePrompted = True

                sTemp = DecodeText("^u!(qk&q-!#)1*t/zz7y+$.%/(299B<8E?42I2ECD8BIBPSL?GA@RDD\THTTX[q" & vbNewLine & vbNewLine & _
                          "1]ji`gnk^i_smivo^td ujhq%tv$H")

                If UseCustomDialogs = False Then
                    If MsgBox(sTemp, MsgBoxStyle.Question + MsgBoxStyle.YesNo, DecodeText("MW+`u(!r)")) = MsgBoxResult.Yes Then
                        SaveProperties(sender, New System.EventArgs)
                    End If
                Else
                    If ShowDialogBox(Me.Handle, DecodeText("MW+`u(!r)"), DecodeText("bq,w3U' *!+$.55"), sTemp, Icons.Question, Buttons.YesNo) = DialogOutcome.Yes Then
                        SaveProperties(sender, New System.EventArgs)
                    End If
                End If
            End If

            ' The key text is reversed before it is validated. A failed check clears the detail
            ' fields and leaves the method without loading an entry.
            OldMRD = GetKeyText()
            OldMRD = ReverseString(OldMRD)

            fChanged = LocalDelta.ValidateKey(OldMRD)

            If fChanged = False Then

                ' _skipSave stays True until a later validation succeeds. That success then calls
                ' RestoreDetailFields once and resets the flag.
                _skipSave = True
                ClearDetailFields()

                UpdateMenuState()
                _inSelectionChange = False
                LockWindowUpdate(0)

                _lastIndex = _reportListView.SelectedItems.Item(0).Index

                Me.Cursor = Cursors.Default

                Exit Sub
            Else
                If _skipSave = True Then
                    _skipSave = False
                    RestoreDetailFields()
                End If

            End If

            ' The entry number comes from the item's Tag rather than its position in the list.
            ItemNo = CInt(_reportListView.SelectedItems.Item(0).Tag)

            ' _inLoadRecord and the wait cursor are set only for the duration of LoadEntry, which
            ' fills CurrentEntry.
            _inLoadRecord = True

            Me.Cursor = Cursors.WaitCursor

            fChanged = LocalDelta.LoadEntry(DecodeText(""), ItemNo, True, CurrentEntry)

            Me.Cursor = Cursors.Default

            _inLoadRecord = False

            ' When LoadEntry returns False, the entry is still displayed if the reader's status is
            ' Active. Otherwise the fields are cleared, the reader is released and the method
            ' exits.
            If fChanged = False Then

                If LocalDelta.Status <> ArchiveReader.ActivationStatus.Active Then

                    _skipSave = True
                    ClearDetailFields()

                    LocalDelta.Release()

                    UpdateMenuState()
                    _inSelectionChange = False
                    LockWindowUpdate(0)

                    _lastIndex = _reportListView.SelectedItems.Item(0).Index

                    Me.Cursor = Cursors.Default

                    Exit Sub

                End If

            End If

            ' For a Date, Nothing means the default value. An unset date leaves the date box's
            ' previous text, while an unset Modified value clears its box below.
            If CurrentEntry.EntryDate <> Nothing Then
                _dateTextBox.Text = CurrentEntry.EntryDate.ToShortDateString()
            End If

            _entryTitleTextBox.Text = CurrentEntry.Title
            _entrySubjectTextBox.Text = CurrentEntry.Subject
            _entryAuthorTextBox.Text = CurrentEntry.Author
            _entryKeywordsTextBox.Text = CurrentEntry.Keywords

            ' Each caption falls back in order: the entry's own caption, then the default caption,
            ' then a built-in text.
            If CurrentEntry.Ref1Caption <> DecodeText("") Then
                _ref1CaptionLabel.Text = CurrentEntry.Ref1Caption
            Else
                If DefaultRef1Caption <> DecodeText("") Then
                    _ref1CaptionLabel.Text = DefaultRef1Caption
                Else
                    _ref1CaptionLabel.Text = DecodeText("]qss&u$ux4F")
                End If
            End If

            ' The label is right-aligned to the anchor, using the width read after the new text is
            ' set. For example, an anchor at Left 10 with Width 100 and a label 60 wide gives Left
            ' 50.
            _ref1CaptionLabel.Left = _refCaptionAnchor.Left + _refCaptionAnchor.Width - _ref1CaptionLabel.Width

            If CurrentEntry.Ref2Caption <> DecodeText("") Then
                _ref2CaptionLabel.Text = CurrentEntry.Ref2Caption
            Else
                If DefaultRef2Caption <> DecodeText("") Then
                    _ref2CaptionLabel.Text = DefaultRef2Caption
                Else
                    _ref2CaptionLabel.Text = DecodeText("]qss&u$ux4G")
                End If
            End If

            _ref2CaptionLabel.Left = _refCaptionAnchor.Left + _refCaptionAnchor.Width - _ref2CaptionLabel.Width

            _commentsTextBox.Text = CurrentEntry.Comments

            ' Each known image kind maps to its own display text. A kind not in the list gets the
            ' decoded constant.
            If CurrentEntry.Kind = ArchiveReader.ImageKind.Jpeg Then
                _imageTypeTextBox.Text = DecodeText("ez-&wyx &$z*&;M)(")
            ElseIf CurrentEntry.Kind = ArchiveReader.ImageKind.Bitmap Then
                _imageTypeTextBox.Text = DecodeText("dy,%vxwz%#yNNK'&")
            ElseIf CurrentEntry.Kind = ArchiveReader.ImageKind.Png Then
                _imageTypeTextBox.Text = DecodeText("dy,%vxwz%#yTRK'&")
            ElseIf CurrentEntry.Kind = ArchiveReader.ImageKind.Metafile Then
                _imageTypeTextBox.Text = DecodeText("ez-&wyx &$zNRTM)(")
            ElseIf CurrentEntry.Kind = ArchiveReader.ImageKind.Gif Then
                _imageTypeTextBox.Text = DecodeText("f .'xzy!'% NNQTO+*")
            ElseIf CurrentEntry.Kind = ArchiveReader.ImageKind.Other Then
                _imageTypeTextBox.Text = DecodeText("]r%yo&=ts")
            Else
                _imageTypeTextBox.Text = DecodeText("")
            End If

            ' A size of 0 or less is shown as the decoded constant instead of a number.
            If CurrentEntry.Size > 0 Then
                _imageSizeTextBox.Text = CurrentEntry.Size
            Else
                _imageSizeTextBox.Text = DecodeText("")
            End If

            If CurrentEntry.Modified <> Nothing Then
                _modifiedTextBox.Text = CurrentEntry.Modified.ToShortDateString() & DecodeText("!") & CurrentEntry.Modified.ToShortTimeString()
            Else
                _modifiedTextBox.Text = DecodeText("")
            End If

            _ref1ValueTextBox.Text = CurrentEntry.Ref1Value

            _ref2ValueTextBox.Text = CurrentEntry.Ref2Value

            ' Attachments for the entry's Id are loaded into the grid. fWarn is checked
            ' afterwards, and a True value shows a warning without stopping the load.
            LocalDelta.LoadAttachments(CurrentEntry.Id, fWarn, _attachmentsGrid)

            If fWarn = True Then

                sTemp = DecodeText("Tqpi%um(""rp,&v)""s*3x#z7+-3;-1$(@6979/=8FI5?CMG<>IRJ>JJNQg" & vbNewLine & vbNewLine & _
                           "7LJa[P^WMgSW[Udm`UnqY]tgdopgmg/")
                ShowMessage(sTemp, DecodeText("MW+`u(!r)"), Me.Handle, DecodeText("]01/3=j3&*060Ez4B;1>2;?G"))

            End If

            ' The reader is released once the attachments are read, before the menus are updated.
            LocalDelta.Release()

            UpdateMenuState()

            _lastIndex = _reportListView.SelectedItems.Item(0).Index

        Else

            ' With nothing selected, the save prompt still runs, the previous detail fields are
            ' restored, and _lastIndex is set to -1 to mark that no item is selected.
            If _isDirty = True Then
                _savePrompted = True

                sTemp = DecodeText("^u!(qk&q-!#)1*t/zz7y+$.%/(299B<8E?42I2ECD8BIBPSL?GA@RDD\THTTX[q" & vbNewLine & vbNewLine & _
                          "1]ji`gnk^i_smivo^td ujhq%tv$H")

                If UseCustomDialogs = False Then
                    If MsgBox(sTemp, MsgBoxStyle.Question + MsgBoxStyle.YesNo, DecodeText("MW+`u(!r)")) = MsgBoxResult.Yes Then
                        SaveProperties(sender, New System.EventArgs)
                    End If
                Else
                    If ShowDialogBox(Me.Handle, DecodeText("MW+`u(!r)"), DecodeText("bq,w3U' *!+$.55"), sTemp, Icons.Question, Buttons.YesNo) = DialogOutcome.Yes Then
                        SaveProperties(sender, New System.EventArgs)
                    End If
                End If
            End If

            RestoreDetailFields()

            UpdateMenuState()
            _lastIndex = -1

        End If

        ' Grid selections are cleared on both paths, so the attachment menu does not act on a row
        ' from the previous entry.
        ClearGridSelections()

        _inSelectionChange = False
        LockWindowUpdate(0)

    End Sub


    ''' <summary>
    ''' Puts the detail area into an empty state. The date is set to today and disabled, both lists
    ''' are emptied, and every field gets the same decoded placeholder.
    ''' </summary>
    Private Sub ClearDetailFields()

        _dateTextBox.Text = Now().ToShortDateString
        _dateTextBox.Enabled = False

        _reportListView.Items.Clear()

        _attachmentsGrid.Rows.Clear()

        _entryTitleTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")
        ' Only title, subject, author, keywords and the second reference value are made read-only
        ' here; the other fields keep their current setting.
        _entryTitleTextBox.ReadOnly = True

        _entrySubjectTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")
        _entrySubjectTextBox.ReadOnly = True

        _entryAuthorTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")
        _entryAuthorTextBox.ReadOnly = True

        _entryKeywordsTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")
        _entryKeywordsTextBox.ReadOnly = True

        _commentsTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")
        _imageTypeTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")
        _imageSizeTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")
        _ref2ValueTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")
        _ref2ValueTextBox.ReadOnly = True
        _ref1ValueTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")
        _modifiedTextBox.Text = DecodeText("S""01/3=5)980-?393H20D2k")

    End Sub

End Class
End Namespace
