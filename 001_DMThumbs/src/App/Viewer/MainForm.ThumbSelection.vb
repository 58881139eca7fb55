' Drives the viewer side of the thumbnail browser: it previews and describes the item picked in
' the thumbnail list, and clears everything when a file is closed. OnItemSelectionChanged is the
' main entry point. It stores the new index in Helpers.SelectedIndex, loads a thumbnail via
' LoadThumbnail and fills _detailsListBox. It also keeps _entryListView in step and, when
' _exportMetadata is set, fills Helpers.CurrentRecord using the layout named by _loadMode.
' OpenSelectedFile instead loads a full image from a derived cache file or from the shared
' _fileStream. ClearState and ResetViewer undo this state, and Helpers.SelectedIndex = -1 is the
' shared marker for no selection.
Imports System.IO

Namespace App.Viewer
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills _imageList with three images under decoded keys. Only the first is scaled, to 64 by 64
    ''' through Helpers.ResizeImage with Color.White; the other two resources are added at their own
    ''' size.
    ''' </summary>
    Private Sub InitImageList()
        Dim tbitmap As Image = Helpers.ResizeImage(My.Resources.ImageW, 64, 64, Color.White)
        With Me._imageList
            .Images.Add(Helpers.DecodeString("!xvvp"), tbitmap)
            .Images.Add(Helpers.DecodeString("uwrwlsr"), My.Resources.ImageT)
            .Images.Add(Helpers.DecodeString("rjkk"), My.Resources.ImageS)
        End With
    End Sub

    ''' <summary>
    ''' Ceiling division of _entryCount by Helpers.PageSize into _pageCount. An exact multiple
    ''' divides evenly; otherwise the truncated quotient gets one extra page for the remainder. With
    ''' a page size of 10, 30 entries give 3 pages, 31 give Int(3.1) + 1 = 4, and zero entries give
    ''' 0 pages.
    ''' </summary>
    Private Sub UpdatePageCountK()
        If _entryCount Mod Helpers.PageSize = 0 Then
            _pageCount = CInt(_entryCount / Helpers.PageSize)
        Else
            _pageCount = CInt(Int(_entryCount / Helpers.PageSize)) + 1
        End If
    End Sub

    ''' <summary>
    ''' Same ceiling rule as UpdatePageCountK, applied to _secondaryEntryCount with the result
    ''' stored in _secondaryPageCount.
    ''' </summary>
    Private Sub UpdatePageCountM()
        If _secondaryEntryCount Mod Helpers.PageSize = 0 Then
            _secondaryPageCount = CInt(_secondaryEntryCount / Helpers.PageSize)
        Else
            _secondaryPageCount = CInt(Int(_secondaryEntryCount / Helpers.PageSize)) + 1
        End If
    End Sub

    ''' <summary>
    ''' Same ceiling rule again, for _singleEntryCount into _singlePageCount.
    ''' </summary>
    Private Sub UpdatePageCountO()
        If _singleEntryCount Mod Helpers.PageSize = 0 Then
            _singlePageCount = CInt(_singleEntryCount / Helpers.PageSize)
        Else
            _singlePageCount = CInt(Int(_singleEntryCount / Helpers.PageSize)) + 1
        End If
    End Sub

    ''' <summary>
    ''' Returns the preview area to its no-selection state without touching the loaded file's
    ''' tables. It frees the current image and decode buffers, disables the four cache radio
    ''' buttons, resets zoom and layout, and sets Helpers.SelectedIndex to -1, which
    ''' OnItemSelectionChanged treats as nothing selected.
    ''' </summary>
    Private Sub ResetViewer()
        ' Dispose releases the bitmap's native resources, and the reference is then cleared so
        ' later code cannot pick up a disposed image.
        If Not Helpers.CurrentImage Is Nothing Then
            Helpers.CurrentImage.Dispose()
            Helpers.CurrentImage = Nothing
        End If
        ' ReDim to (0) leaves a one-element array rather than Nothing, so code that later indexes
        ' or measures these buffers does not meet a null reference.
        ReDim Helpers.CurrentImageData(0)
        ReDim Buffers.DecodeBuffer(0)
        ReDim Buffers.OutputBuffer(0)
        Me._previewPictureBox.Image = Nothing
        Me._previewLabel.Visible = True
        Me._cacheRadioButton3.Enabled = False
        Me._cacheRadioButton1.Enabled = False
        Me._cacheRadioButton2.Enabled = False
        Me._cacheRadioButton4.Enabled = False
        ' Zoom goes back to 1.0 before both zoom-button updates run, so they see the unzoomed
        ' state.
        _zoomFactor = 1.0
        UpdateZoomButtons2()
        UpdateZoomButtons()
        ResetPreviewLayout()
        If _infoShown = True Then
            ShowItemInfo()
        End If
        Helpers.SelectedIndex = -1
        Me._previewLabel.Text = Helpers.DecodeString("k2?t.<5+8,59Is=298O)ERwBMKH>W")
    End Sub

    ''' <summary>
    ''' Undoes any zoom scrolling. Both scroll bars and the corner panel are hidden with positions
    ''' zeroed, _isScaled is cleared, and the picture box covers _previewPanel exactly from its
    ''' top-left corner with the image centred. OpenSelectedFile calls this before loading and
    ''' ArrangeImageZoomed after.
    ''' </summary>
    Private Sub ResetPreviewLayout()
        _hScrollBar.Visible = False
        _vScrollBar.Visible = False
        _hScrollBar.Value = 0
        _vScrollBar.Value = 0
        _scrollCornerPanel.Visible = False
        _isScaled = False
        Me._previewPictureBox.Width = _previewPanel.Width
        Me._previewPictureBox.Height = _previewPanel.Height
        Me._previewPictureBox.Left = 0
        Me._previewPictureBox.Top = 0
        Me._previewPictureBox.SizeMode = PictureBoxSizeMode.CenterImage
    End Sub

    ''' <summary>
    ''' Drops every trace of the loaded file. Entry and offset arrays shrink to one element, paths
    ''' and counts reset, both list views and the details list empty, export and save commands
    ''' disable, the shared file stream closes and the target is reset. ResetViewer runs partway
    ''' through, so the preview is cleared too.
    ''' </summary>
    Private Sub ClearState()

        ReDim Helpers.FileBuffer(0)
        ReDim _entries(0)
        ReDim _secondaryEntries(0)
        ReDim _entries2(0)
        ReDim Helpers.CurrentHeader.Data(0)
        ReDim Buffers.DecodeBuffer(0)
        ReDim Buffers.OutputBuffer(0)

        ReDim Helpers.EntryOffsets(0)
        ReDim Helpers.EntrySizes(0)
        ReDim Helpers.EntryIndexes(0)

        ReDim Helpers.ArchiveEntries(0)
        ReDim Helpers.NameEntries(0)

        ReDim Helpers.CurrentImageData(0)

        ' The value stored here is what ShowContextMenu compares _filePath against, so no context
        ' menu opens until a new path is set.
        _filePath = Helpers.DecodeString("")
        _secondaryPath = Helpers.DecodeString("")
        _entryCount = 0
        ' Both indices go to -1 so no selection from the old file carries into the next one.
        Helpers.SelectedIndex = -1
        Helpers.PreviousIndex = -1
        DecodeBitmaps = False
        _thumbListView.Items.Clear()
        _entryListView.Items.Clear()
        ' The pager returns to its first page with no further pages.
        _pager.AtFirstPage = True
        Me._pager.HasMorePages = False
        _statusLabel.Text = Helpers.DecodeString("dyw3Z#'!8]$4""+/7")
        _detailsListBox.Items.Clear()
        Me._summaryLabel.Text = Helpers.DecodeString("ew#""9T;j1>*.2,C59,022")

        ResetViewer()

        _overlayPanel.Visible = False
        _popupPanel.Visible = False

        Me._exportButton.Enabled = False
        Me._saveImageButton.Enabled = False
        Me._copyImageButton.Enabled = False
        Me._reportButton.Enabled = False
        Me._printButton.Enabled = False
        Me._exportAllMenuItem.Enabled = False
        Me._saveAllMenuItem.Enabled = False

        ' Closing is best effort: an exception from Close is swallowed and the field is cleared
        ' anyway, so a failing Close does not stop the rest of the reset.
        If Not _fileStream Is Nothing Then
            Try
                _fileStream.Close()
            Catch frr As Exception
            End Try
            _fileStream = Nothing
        End If

        ' ResetTarget receives the shared Helpers.CurrentTarget, the same object whose SourcePath
        ' OnItemSelectionChanged copies into export records.
        ResetTarget(Helpers.CurrentTarget)

        ' CDate parses the decoded text using current culture rules and throws if the text does
        ' not form a date.
        _loadedDate = CDate(Helpers.DecodeString(":<;=?>AGBD"))
    End Sub

    ''' <summary>
    ''' Moves _popupPanel to one of three fixed pixel positions. iPos 1 and 2 share the left edge
    ''' 258 and differ only in top (18 versus 231), iPos 3 goes to (587, 351), and any other value
    ''' leaves the panel where it is.
    ''' </summary>
    Private Sub PositionPopup(ByVal iPos As Integer)
        If iPos = 1 Then
            Me._popupPanel.Left = 258
            Me._popupPanel.Top = 18
        ElseIf iPos = 2 Then
            Me._popupPanel.Left = 258
            Me._popupPanel.Top = 231
        ElseIf iPos = 3 Then
            Me._popupPanel.Left = 587
            Me._popupPanel.Top = 351
        End If
    End Sub

    ''' <summary>
    ''' Loads the full-size image for the current selection into the preview, but only while
    ''' _cacheRadioButton1 is checked; otherwise it just releases the previous image. In standard
    ''' mode with _fromStream set, it reads a cache file derived from _filePath at the entry's
    ''' Offset1. With _fromStream set in any other mode, it reads from the open _fileStream using
    ''' _secondaryEntries. Every failure path calls ResetViewer, closing the local stream first when
    ''' one is open.
    ''' </summary>
    Private Sub OpenSelectedFile(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim s As String = Helpers.DecodeString("")

        ' The old image and its data are cleared before anything loads, so a failed load leaves
        ' the preview empty instead of showing the previous item.
        If Not Helpers.CurrentImage Is Nothing Then
            Helpers.CurrentImage.Dispose()
            Helpers.CurrentImage = Nothing
            ReDim Helpers.CurrentImageData(0)
            Me._previewPictureBox.Image = Nothing
        End If

        Dim bbuf() As Byte
        Dim flg As Boolean
        Dim fs As FileStream
        Dim t As ImageInfo
        Dim source As String

        If _cacheRadioButton1.Checked = True Then

            ' The picture box stays hidden while it is resized and filled, and is shown again only
            ' after ArrangeImageZoomed at the end.
            Me._previewPictureBox.Visible = False

            ResetPreviewLayout()

            If _fromStream = True And _loadMode = ArchiveKind.Standard Then
                ' The cache file path comes from replacing a decoded substring of _filePath with
                ' another. OnItemSelectionChanged uses the same pattern with a different
                ' replacement for each cache radio button.
                source = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString(";9"))

                If My.Computer.FileSystem.FileExists(source) = False Then
                    ResetViewer()
                    Exit Sub
                End If

                fs = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                If fs Is Nothing Then
                    ResetViewer()
                    Exit Sub
                End If

                ' An Offset1 of Integer.MaxValue is treated as no data for this entry, and the
                ' viewer is reset instead of seeking.
                If Not _entries(Helpers.SelectedIndex).Offset1 = Integer.MaxValue Then

                    ' Only the first 1024 bytes at the offset are read. The parsers work on this
                    ' buffer from index 0 and are also given the absolute offset.
                    ReDim bbuf(1024 - 1)
                    fs.Seek(_entries(Helpers.SelectedIndex).Offset1, SeekOrigin.Begin)
                    fs.Read(bbuf, 0, 1024)

                    ' The header must begin with the bytes 67, 77, 77, 77; any other start resets
                    ' the viewer.
                    If bbuf(0) = 67 And bbuf(1) = 77 And bbuf(2) = 77 And bbuf(3) = 77 Then

                        ' _useAlternateDecoder picks ParseDirectoryEntry or ParseShortEntry. Each
                        ' gets t and returns a success flag, and t's data offset, size, checksums,
                        ' name and extension are read below.
                        If _useAlternateDecoder = False Then
                            flg = ParseDirectoryEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset1, t)
                        Else
                            flg = ParseShortEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset1, t)
                        End If

                        If flg = False Then
                            fs.Close()
                            ResetViewer()
                            Exit Sub
                        End If

                        ' LoadImageFromFile receives both the path and the already open stream,
                        ' together with the data offset and size from the parsed header.
                        Helpers.CurrentImage = LoadImageFromFile(source, t.DataOffset, t.DataSize, fs)

                        If Helpers.CurrentImage Is Nothing Then
                            If Not _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                            _detailsListBox.Items.Clear()
                            fs.Close()
                            ResetViewer()
                            Exit Sub
                        Else
                            Me._previewLabel.Visible = False
                            Me._previewPictureBox.Image = Helpers.CurrentImage
                            _zoomFactor = 1.0
                            UpdateZoomButtons2()
                            UpdateZoomButtons()
                            If Not _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                            _detailsListBox.Items.Clear()

                            ' The details list shows the entry hash from _entries plus the
                            ' extension, both checksums and the name from the parsed header. Hex
                            ' writes the numbers in uppercase hexadecimal with no prefix.
                            _detailsListBox.Items.Add(Helpers.DecodeString("Ptxr.XT1L3") & Hex(_entries(Helpers.SelectedIndex).EntryHash))
                            _detailsListBox.Items.Add(Helpers.DecodeString("d-%$'-!-=)-1+B<B:0GbI") & t.Extension)
                            _detailsListBox.Items.Add(Helpers.DecodeString("]Nl%n?/J1") & Hex(t.DataChecksum))
                            _detailsListBox.Items.Add(Helpers.DecodeString("]Nl%n@/J1") & Hex(t.HeaderChecksum))
                            _detailsListBox.Items.Add(Helpers.DecodeString("Quys/bvx3N5") & t.Name)

                            fs.Close()

                            ' ResolveSelectedPath(0, True) runs after the stream is closed, and
                            ' its result is kept in s for the export record.
                            s = ResolveSelectedPath(0, True)

                            If _exportMetadata = True Then

                                Helpers.CurrentRecord.SourceFile = Helpers.CurrentTarget.SourcePath

                                ' The last-write time is rebuilt as one 64-bit value: High is
                                ' multiplied by &H100 four times (2^32 = 4294967296) and Low is
                                ' added. For example, High = 1 and Low = 5 give 4294967301.
                                Dim lnval As Long = CLng(_entries(Helpers.SelectedIndex).LastWriteTime.Low) + CLng(_entries(Helpers.SelectedIndex).LastWriteTime.High) * &H100 * &H100 * &H100 * &H100

                                ' Date.FromFileTime reads the value as 100-nanosecond intervals
                                ' since 1601 UTC and returns local time. ToUniversalTime turns it
                                ' back into UTC, and the OA date below is derived from that UTC
                                ' value.
                                Helpers.CurrentRecord.Timestamp = Date.FromFileTime(lnval).ToUniversalTime

                                Helpers.CurrentRecord.TimestampOADate = Helpers.CurrentRecord.Timestamp.ToOADate
                                Helpers.CurrentRecord.EntryId = Hex(_entries(Helpers.SelectedIndex).EntryHash)

                                ' In VB string comparison an empty string equals Nothing, so an
                                ' empty name and a missing one both take the default.
                                If Not t.Name = Nothing Then
                                    Helpers.CurrentRecord.EntryName = t.Name
                                Else
                                    Helpers.CurrentRecord.EntryName = Helpers.DecodeString("")
                                End If

                                If Not t.Extension = Nothing Then
                                    Helpers.CurrentRecord.Extension = t.Extension
                                Else
                                    Helpers.CurrentRecord.Extension = Helpers.DecodeString("")
                                End If

                                ' Width and height are narrowed with CShort, which throws
                                ' OverflowException for dimensions above 32767.
                                If Helpers.CurrentImage Is Nothing Then
                                    Helpers.CurrentRecord.Width = 0
                                    Helpers.CurrentRecord.Height = 0
                                Else
                                    Helpers.CurrentRecord.Width = CShort(Helpers.CurrentImage.Width)
                                    Helpers.CurrentRecord.Height = CShort(Helpers.CurrentImage.Height)
                                    ' Arrays are reference types, so the record refers to the same
                                    ' array. A later ReDim of Helpers.CurrentImageData creates a
                                    ' new array and leaves the record's one as it was.
                                    Helpers.CurrentRecord.ImageData = Helpers.CurrentImageData
                                End If

                                Helpers.CurrentRecord.DataSize = t.DataSize
                                Helpers.CurrentRecord.DataChecksum = Hex(t.DataChecksum)
                                Helpers.CurrentRecord.HeaderChecksum = Hex(t.HeaderChecksum)

                                Helpers.CurrentRecord.ResolvedPath = s

                            End If
                        End If
                    Else
                        fs.Close()
                        ResetViewer()
                        Exit Sub
                    End If
                Else
                    fs.Close()
                    ResetViewer()
                    Exit Sub
                End If

                fs.Close()
            Else
                ' Here the image comes from the shared _fileStream, which this method leaves open.
                ' Entry data comes from _secondaryEntries at the same index.
                If _fromStream = True Then

                    Helpers.CurrentImage = LoadImageFromFile(Helpers.DecodeString(""), _secondaryEntries(Helpers.SelectedIndex).DataOffset, _secondaryEntries(Helpers.SelectedIndex).DataSize, _fileStream)

                    If Helpers.CurrentImage Is Nothing Then
                        If Not _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                        _detailsListBox.Items.Clear()
                        ResetViewer()
                        Exit Sub
                    Else
                        Me._previewLabel.Visible = False
                        Me._previewPictureBox.Image = Helpers.CurrentImage
                        _zoomFactor = 1.0
                        UpdateZoomButtons2()
                        UpdateZoomButtons()
                        If Not _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                        _detailsListBox.Items.Clear()

                        ' This path lists only the extension and the two checksums, with no hash
                        ' or name.
                        _detailsListBox.Items.Add(Helpers.DecodeString("d-%$'-!-=)-1+B<B:0GbI") & _secondaryEntries(Helpers.SelectedIndex).Extension)
                        _detailsListBox.Items.Add(Helpers.DecodeString("]Nl%n?/J1") & Hex(_secondaryEntries(Helpers.SelectedIndex).DataChecksum))
                        _detailsListBox.Items.Add(Helpers.DecodeString("]Nl%n@/J1") & Hex(_secondaryEntries(Helpers.SelectedIndex).HeaderChecksum))

                        s = ResolveSelectedPath(0, True)
                    End If

                End If
            End If
            ' Reached after a successful load on either path. It is also reached when neither
            ' _fromStream branch applies, in which case nothing new was loaded.
            ArrangeImageZoomed()
            Me._previewPictureBox.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the help window at the mouse position, but only while the thumbnail list has the Help
    ''' cursor. The message is built from decoded fragments. One paragraph is included only when
    ''' Helpers.HideExtendedHelp is False, and Helpers.FooterText is appended unless
    ''' Helpers.HideFooter is set.
    ''' </summary>
    Private Sub ShowHelpTooltip(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If _thumbListView.Cursor = System.Windows.Forms.Cursors.Help Then

            Dim ofst As Integer = 0

            With My.Forms.HelpPopupForm

                .MessageLabel.Text = Helpers.DecodeString("4IG^8M[TJWKTX`i3Ydb_Unqj`hqnw.3ztiwpfsgpt!* q$.$qxw3z)-71&$;-1$(**B+*-31V" & vbCrLf & vbCrLf & ");9CQ8FT?IPOWZDPGV_SU[cLYY`NW]kR`n]bW^]t[v#KmzIncji,&ti up#-w'0u +)&w5""""H")
                If Not Helpers.HideExtendedHelp Then .MessageLabel.Text &= Helpers.DecodeString("WyY%RFG^8WOHTdaTXYiP\danX^igdZsv#Kcdd!Nlgjtjm0*xm$yt')@")
                .MessageLabel.Text &= Helpers.DecodeString(vbCrLf & vbCrLf & "71HOV?>LZMPXH_KXVUdZLSRic_lbT[ZqYqtonekeztig#pjl (jxo,$wvx*2t+,*309.2<$<?:9060E?42I#8F?5B6?CKTG@JRg" & vbCrLf & vbCrLf & "&PNIRcXXfMhbWe^TaU^brlhunaicbt!kw$ftk(%y""w-*x)y2!-C6k%#:#045)8666-393H3=DCKN=CQK@>UzAQ?HLT]:MSJV_dKM[cSjgZ^_oW[rk^f`_qcc.")
                If Not Helpers.HideFooter Then
                    .MessageLabel.Text = .MessageLabel.Text & Helpers.DecodeString(vbCrLf & vbCrLf) & Helpers.FooterText

                Else
                    ' Without the footer the window is 30 pixels shorter: 220 - 30 = 190.
                    ofst = -30
                End If
                ' The position sums the form, container and list offsets with the mouse point
                ' inside the list, placing the window near the click.
                .Left = Me.Left + _listContainer.Left + _thumbListView.Left + e.X
                .Top = Me.Top + _listContainer.Top + _thumbListView.Top + e.Y
                .Height = 220 + ofst

                ' PrepareHelpPopup runs after text, position and height are set and before the
                ' window is shown.
                PrepareHelpPopup()


                ' ShowDialog is modal, so this handler does not return until the help window
                ' closes.
                .ShowDialog()
            End With

        End If

    End Sub

    ''' <summary>
    ''' Opens _itemContextMenu at the click point for a right click on the thumbnail list.
    ''' UpdateActionButtons is called first.
    ''' </summary>
    Private Sub ShowContextMenu(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' e.Button already names the logical button, so the menu opens on the right (secondary)
        ' button whether or not the buttons are swapped.
        If My.Computer.Mouse.ButtonsSwapped = False Then
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' If _filePath still holds the value ClearState assigns, no file is loaded and no
                ' menu is shown.
                If Not _filePath = Helpers.DecodeString("") Then
                    UpdateActionButtons()
                    Me._itemContextMenu.Show(CType(Me._thumbListView, System.Windows.Forms.Control), e.Location)
                End If
            End If
        Else
            If e.Button = Windows.Forms.MouseButtons.Right Then
                If Not _filePath = Helpers.DecodeString("") Then
                    UpdateActionButtons()
                    Me._itemContextMenu.Show(CType(Me._thumbListView, System.Windows.Forms.Control), e.Location)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles a change of selection in the thumbnail list. It updates Helpers.SelectedIndex, shows
    ''' the thumbnail with its dates and size, and mirrors the selection into _entryListView. When
    ''' exporting, it also fills Helpers.CurrentRecord for the new item. After the wait cursor is
    ''' set, each exit restores the default cursor.
    ''' </summary>
    Private Sub OnItemSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        ' _isSelecting is raised while this handler reselects a thumbnail item further down, so
        ' the nested event returns here at once.
        If _isSelecting = True Then Exit Sub

        Me.Cursor = Cursors.WaitCursor

        ' With nothing selected the preview is cleared. When exporting, SaveRecord receives
        ' Helpers.CurrentRecord as last filled for the previous item, since this path does not
        ' refill it.
        If _thumbListView.SelectedItems.Count = 0 Then
            _infoShown = False
            Me._openButton.Enabled = True

            ResetViewer()

            If _exportMetadata = True Then
                SaveRecord(Helpers.CurrentRecord)
            End If

            ClearListSelections()

        Else
            Dim iSelection As Integer = GetSelectedIndex()
            ' With several items selected, the preview changes only when the new index is lower
            ' than the current one. For example, with item 5 shown, a GetSelectedIndex result of 7
            ' stops here, while 3 goes on. A current index of -1 always lets the new one through.
            If iSelection >= Helpers.SelectedIndex And Not Helpers.SelectedIndex = -1 And _thumbListView.SelectedItems.Count > 1 Then
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
            Helpers.SelectedIndex = iSelection
            RefreshSelectionDetails()

            ' Thumbnails are loaded only when _fromStream is False. Otherwise the preview is left
            ' as it is, and only list syncing and export run.
            If _fromStream = False Then
                ' Items whose Tag equals this decoded marker get a different label text and no
                ' thumbnail load.
                If CType(_thumbListView.SelectedItems.Item(0).Tag, String) = Helpers.DecodeString("RJKK") Then
                    Me._previewLabel.Text = Helpers.DecodeString("i0=r,:3)6*37GbIx566N >9<F<?")
                Else
                    Me._previewLabel.Text = Helpers.DecodeString("k2?t.<5+8,59Is=298O)ERwBMKH>W")

                    ' LoadThumbnail takes a one-based number, hence SelectedIndex + 1.
                    Helpers.CurrentImage = LoadThumbnail(Helpers.SelectedIndex + 1)

                    ' A failed load resets the viewer, which sets Helpers.SelectedIndex back to
                    ' -1. The pending export record is still saved before leaving.
                    If Helpers.CurrentImage Is Nothing Then
                        If Not _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                        _detailsListBox.Items.Clear()
                        ResetViewer()
                        If _exportMetadata = True Then
                            SaveRecord(Helpers.CurrentRecord)
                        End If
                        Me.Cursor = Cursors.Default
                        Exit Sub
                    Else
                        Me._previewLabel.Visible = False
                        Me._previewPictureBox.Image = Helpers.CurrentImage
                        _zoomFactor = 1.0
                    End If

                End If
                UpdateZoomButtons2()
                UpdateZoomButtons()
                If Not _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then _statusLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                _detailsListBox.Items.Clear()
                ' Dates in or before 1970, including an unset Date, are left out of the list.
                If _entries2(Helpers.SelectedIndex).CreatedDate.Year > 1970 Then
                    _detailsListBox.Items.Add(Helpers.DecodeString("k$#04'))A*:.+?5<<J42F8OjQ") & _entries2(Helpers.SelectedIndex).CreatedDate.ToShortDateString() & Helpers.DecodeString("!") & _entries2(Helpers.SelectedIndex).CreatedDate.ToShortTimeString())
                End If

                If _entries2(Helpers.SelectedIndex).ModifiedDate.Year > 1970 Then
                    _detailsListBox.Items.Add(Helpers.DecodeString("o('48+--E8;175943G=DDR<:N@WrY") & _entries2(Helpers.SelectedIndex).ModifiedDate.ToShortDateString() & Helpers.DecodeString("!") & _entries2(Helpers.SelectedIndex).ModifiedDate.ToShortTimeString())
                End If

                If Not Helpers.CurrentImage Is Nothing Then
                    _detailsListBox.Items.Add(Helpers.DecodeString("f .'x*y'+;8+'8-A\C") & CType(Helpers.CurrentImage.Width, String))
                    _detailsListBox.Items.Add(Helpers.DecodeString("g!/(y+z(,<*(-,.;C^E") & CType(Helpers.CurrentImage.Height, String))
                End If

            End If
            ' Unless _suppressListSync is set, the matching row in _entryListView is selected so
            ' both lists agree.
            If _suppressListSync = False Then
                If _entryListView.Items.Item(Helpers.SelectedIndex).Selected = False Then
                    ' The thumbnail index is captured first so the same thumbnail can be
                    ' reselected after the entry list takes selection and focus. _isLoading is
                    ' True only around the entry list change, and _isSelecting only around the
                    ' thumbnail reselect.
                    Dim i As Integer = -1
                    i = _thumbListView.SelectedItems(0).Index
                    _isLoading = True
                    _entryListView.Items(Helpers.SelectedIndex).Selected = True
                    _entryListView.Select()
                    _isLoading = False
                    _isSelecting = True
                    _thumbListView.Items(i).Selected = True
                    _thumbListView.Select()
                    _isSelecting = False
                End If
            End If

            ' Builds the export record for the new item, drawing on a different source for each
            ' _loadMode. Standard reads a cache file header, Protected uses _entries2, and any
            ' other mode uses _secondaryEntries.
            If _exportMetadata = True Then

                Helpers.CurrentRecord.SourceFile = Helpers.CurrentTarget.SourcePath

                If _loadMode = ArchiveKind.Standard Then

                    Dim bbuf() As Byte
                    Dim t As ImageInfo
                    Dim fs As FileStream

                    ReDim bbuf(1024 - 1)

                    Dim source As String

                    ' Same 64-bit file time rebuild as in OpenSelectedFile: High times 2^32 plus
                    ' Low.
                    Dim lnval As Long = CLng(_entries(Helpers.SelectedIndex).LastWriteTime.Low) + CLng(_entries(Helpers.SelectedIndex).LastWriteTime.High) * &H100 * &H100 * &H100 * &H100

                    Helpers.CurrentRecord.Timestamp = Date.FromFileTime(lnval).ToUniversalTime
                    Helpers.CurrentRecord.TimestampOADate = Helpers.CurrentRecord.Timestamp.ToOADate
                    Helpers.CurrentRecord.EntryId = Hex(_entries(Helpers.SelectedIndex).EntryHash)

                    ' The checked radio button picks the cache file if the entry has data at the
                    ' matching offset. Otherwise the first offset not equal to Integer.MaxValue
                    ' wins, in the order Offset2, Offset1, Offset3, Offset4. Each choice opens its
                    ' own derived file and seeks to that offset. If no offset has data, fs stays
                    ' Nothing and no header is read.
                    If _cacheRadioButton1.Checked = True And Not (_entries(Helpers.SelectedIndex).Offset1 = Integer.MaxValue) Then

                        source = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString(";9"))
                        If My.Computer.FileSystem.FileExists(source) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        fs = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If fs Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        fs.Seek(_entries(Helpers.SelectedIndex).Offset1, SeekOrigin.Begin)

                    ElseIf _cacheRadioButton2.Checked = True And Not (_entries(Helpers.SelectedIndex).Offset2 = Integer.MaxValue) Then

                        source = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString("59;"))
                        If My.Computer.FileSystem.FileExists(source) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        fs = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If fs Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        fs.Seek(_entries(Helpers.SelectedIndex).Offset2, SeekOrigin.Begin)

                    ElseIf _cacheRadioButton3.Checked = True And Not (_entries(Helpers.SelectedIndex).Offset3 = Integer.MaxValue) Then

                        source = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString("55"))
                        If My.Computer.FileSystem.FileExists(source) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        fs = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If fs Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        fs.Seek(_entries(Helpers.SelectedIndex).Offset3, SeekOrigin.Begin)

                    ElseIf _cacheRadioButton4.Checked = True And Not (_entries(Helpers.SelectedIndex).Offset4 = Integer.MaxValue) Then

                        source = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString("558;"))
                        If My.Computer.FileSystem.FileExists(source) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        fs = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If fs Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        fs.Seek(_entries(Helpers.SelectedIndex).Offset4, SeekOrigin.Begin)

                    ElseIf Not (_entries(Helpers.SelectedIndex).Offset2 = Integer.MaxValue) Then
                        source = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString("59;"))
                        If My.Computer.FileSystem.FileExists(source) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        fs = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If fs Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        fs.Seek(_entries(Helpers.SelectedIndex).Offset2, SeekOrigin.Begin)
                    ElseIf Not (_entries(Helpers.SelectedIndex).Offset1 = Integer.MaxValue) Then
                        source = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString(";9"))
                        If My.Computer.FileSystem.FileExists(source) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        fs = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If fs Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        fs.Seek(_entries(Helpers.SelectedIndex).Offset1, SeekOrigin.Begin)
                    ElseIf Not (_entries(Helpers.SelectedIndex).Offset3 = Integer.MaxValue) Then
                        source = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString("55"))
                        If My.Computer.FileSystem.FileExists(source) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        fs = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If fs Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        fs.Seek(_entries(Helpers.SelectedIndex).Offset3, SeekOrigin.Begin)
                    ElseIf Not (_entries(Helpers.SelectedIndex).Offset4 = Integer.MaxValue) Then
                        source = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString("558;"))
                        If My.Computer.FileSystem.FileExists(source) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        fs = New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If fs Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        fs.Seek(_entries(Helpers.SelectedIndex).Offset4, SeekOrigin.Begin)
                    End If

                    ' The parse below tests the same conditions in the same order as the file
                    ' choice above, so the offset given to the parser belongs to the stream that
                    ' was opened.
                    Dim flg As Boolean

                    If Not fs Is Nothing Then
                        fs.Read(bbuf, 0, 1024)

                        ' Same four-byte header check as in OpenSelectedFile. A mismatch or failed
                        ' parse ends the handler after timestamp and id are stored but before
                        ' name, size and checksums are.
                        If bbuf(0) = 67 And bbuf(1) = 77 And bbuf(2) = 77 And bbuf(3) = 77 Then

                            If _cacheRadioButton1.Checked = True And Not (_entries(Helpers.SelectedIndex).Offset1 = Integer.MaxValue) Then

                                If _useAlternateDecoder = False Then
                                    flg = ParseDirectoryEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset1, t)
                                Else
                                    flg = ParseShortEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset1, t)
                                End If
                            ElseIf _cacheRadioButton2.Checked = True And Not (_entries(Helpers.SelectedIndex).Offset2 = Integer.MaxValue) Then
                                If _useAlternateDecoder = False Then
                                    flg = ParseDirectoryEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset2, t)
                                Else
                                    flg = ParseShortEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset2, t)
                                End If
                            ElseIf _cacheRadioButton3.Checked = True And Not (_entries(Helpers.SelectedIndex).Offset3 = Integer.MaxValue) Then
                                If _useAlternateDecoder = False Then
                                    flg = ParseDirectoryEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset3, t)
                                Else
                                    flg = ParseShortEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset3, t)
                                End If
                            ElseIf _cacheRadioButton4.Checked = True And Not (_entries(Helpers.SelectedIndex).Offset4 = Integer.MaxValue) Then
                                If _useAlternateDecoder = False Then
                                    flg = ParseDirectoryEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset4, t)
                                Else
                                    flg = ParseShortEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset4, t)
                                End If
                            Else
                                If Not (_entries(Helpers.SelectedIndex).Offset2 = Integer.MaxValue) Then
                                    If _useAlternateDecoder = False Then
                                        flg = ParseDirectoryEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset2, t)
                                    Else
                                        flg = ParseShortEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset2, t)
                                    End If
                                ElseIf Not (_entries(Helpers.SelectedIndex).Offset1 = Integer.MaxValue) Then
                                    If _useAlternateDecoder = False Then
                                        flg = ParseDirectoryEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset1, t)
                                    Else
                                        flg = ParseShortEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset1, t)
                                    End If
                                ElseIf Not (_entries(Helpers.SelectedIndex).Offset3 = Integer.MaxValue) Then
                                    If _useAlternateDecoder = False Then
                                        flg = ParseDirectoryEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset3, t)
                                    Else
                                        flg = ParseShortEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset3, t)
                                    End If
                                ElseIf Not (_entries(Helpers.SelectedIndex).Offset4 = Integer.MaxValue) Then
                                    If _useAlternateDecoder = False Then
                                        flg = ParseDirectoryEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset4, t)
                                    Else
                                        flg = ParseShortEntry(CType(bbuf, Byte()), 0, _entries(Helpers.SelectedIndex).Offset4, t)
                                    End If
                                End If
                            End If

                            If flg = False Then
                                fs.Close()
                                Me.Cursor = Cursors.Default
                                Exit Sub
                            End If

                        Else
                            fs.Close()
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        fs.Close()
                    End If

                    ' When no header was parsed, t keeps its default field values, and these
                    ' checks take their else branches.
                    If Not t.Name = Nothing Then
                        Helpers.CurrentRecord.EntryName = t.Name
                    Else
                        Helpers.CurrentRecord.EntryName = Helpers.DecodeString("")
                    End If

                    If Not t.Extension = Nothing Then
                        Helpers.CurrentRecord.Extension = t.Extension
                    Else
                        Helpers.CurrentRecord.Extension = Helpers.DecodeString("")
                    End If

                    If Helpers.CurrentImage Is Nothing Then
                        Helpers.CurrentRecord.Width = 0
                        Helpers.CurrentRecord.Height = 0
                        ' With no image, ImageData becomes a one-element array instead of keeping
                        ' data from an earlier item.
                        ReDim Helpers.CurrentRecord.ImageData(0)
                    Else
                        Helpers.CurrentRecord.Width = CShort(Helpers.CurrentImage.Width)
                        Helpers.CurrentRecord.Height = CShort(Helpers.CurrentImage.Height)
                        Helpers.CurrentRecord.ImageData = Helpers.CurrentImageData
                    End If

                    Helpers.CurrentRecord.DataSize = t.DataSize
                    Helpers.CurrentRecord.DataChecksum = Hex(t.DataChecksum)
                    Helpers.CurrentRecord.HeaderChecksum = Hex(t.HeaderChecksum)

                ElseIf _loadMode = ArchiveKind.Protected Then

                    ' Protected entries supply their own timestamp, converted to Date by CType.
                    ' The id is just the selected index as text, for example "12" for index 12.
                    Helpers.CurrentRecord.Timestamp = CType(_entries2(Helpers.SelectedIndex).Timestamp, Date)
                    Helpers.CurrentRecord.TimestampOADate = Helpers.CurrentRecord.Timestamp.ToOADate()
                    Helpers.CurrentRecord.EntryId = CType(Helpers.SelectedIndex, String)
                    Helpers.CurrentRecord.EntryName = _entries2(Helpers.SelectedIndex).Name

                    Try
                        ' Path.GetExtension can throw for some names. The fallback then cuts the
                        ' name from the last occurrence of a decoded separator.
                        Helpers.CurrentRecord.Extension = System.IO.Path.GetExtension(Helpers.CurrentRecord.EntryName)
                    Catch frr As Exception
                        Helpers.CurrentRecord.Extension = Helpers.CurrentRecord.EntryName.Substring(Helpers.CurrentRecord.EntryName.LastIndexOf(Helpers.DecodeString("/")))
                    End Try

                    ' If the extension begins with that same decoded string, its first character
                    ' is removed.
                    If Helpers.CurrentRecord.Extension.StartsWith(Helpers.DecodeString("/")) Then Helpers.CurrentRecord.Extension = Helpers.CurrentRecord.Extension.Substring(1)

                    If Helpers.CurrentImage Is Nothing Then
                        Helpers.CurrentRecord.Width = 0
                        Helpers.CurrentRecord.Height = 0
                        ReDim Helpers.CurrentRecord.ImageData(0)
                    Else
                        Helpers.CurrentRecord.Width = CShort(Helpers.CurrentImage.Width)
                        Helpers.CurrentRecord.Height = CShort(Helpers.CurrentImage.Height)
                        Helpers.CurrentRecord.ImageData = Helpers.CurrentImageData
                    End If
                    ' No checksums or size are taken for protected entries, so the checksums are
                    ' set to the decoded default and DataSize to 0.
                    Helpers.CurrentRecord.DataChecksum = Helpers.DecodeString("")
                    Helpers.CurrentRecord.HeaderChecksum = Helpers.DecodeString("")
                    Helpers.CurrentRecord.DataSize = 0

                Else
                    ' Other modes have no timestamp: Nothing gives Date.MinValue, and the OA date
                    ' is set to 0.0 directly.
                    Helpers.CurrentRecord.Timestamp = Nothing
                    Helpers.CurrentRecord.TimestampOADate = 0.0
                    Helpers.CurrentRecord.EntryId = Hex(_secondaryEntries(Helpers.SelectedIndex).EntryHash)
                    Helpers.CurrentRecord.EntryName = _secondaryEntries(Helpers.SelectedIndex).Name
                    Helpers.CurrentRecord.Extension = _secondaryEntries(Helpers.SelectedIndex).Extension
                    Helpers.CurrentRecord.DataSize = _secondaryEntries(Helpers.SelectedIndex).DataSize
                    Helpers.CurrentRecord.DataChecksum = Hex(_secondaryEntries(Helpers.SelectedIndex).DataChecksum)
                    Helpers.CurrentRecord.HeaderChecksum = Hex(_secondaryEntries(Helpers.SelectedIndex).HeaderChecksum)

                    If Helpers.CurrentImage Is Nothing Then
                        Helpers.CurrentRecord.Width = 0
                        Helpers.CurrentRecord.Height = 0
                        ReDim Helpers.CurrentRecord.ImageData(0)
                    Else
                        Helpers.CurrentRecord.Width = CShort(Helpers.CurrentImage.Width)
                        Helpers.CurrentRecord.Height = CShort(Helpers.CurrentImage.Height)
                        Helpers.CurrentRecord.ImageData = Helpers.CurrentImageData
                    End If

                    ' ResolveSelectedPath is called with False here, unlike the True passed in
                    ' OpenSelectedFile.
                    Helpers.CurrentRecord.ResolvedPath = ResolveSelectedPath(0, False)

                End If

            End If

        End If

        ' Restores the default cursor on the normal exit.
        Me.Cursor = Cursors.Default
    End Sub

End Class
End Namespace
