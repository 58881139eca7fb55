' Shows the thumbnail picked in the cache list views in the preview picture box, and fills the
' results list and the export metadata for it. Selecting a row, or checking the 96 size radio,
' finds the entry through the cache index arrays and opens either the matching size-specific side
' file or the shared CacheFS stream. It then checks a four-byte header signature and reads the
' image into g_Image. PictureArraysInit and PictureImageInit return the shared arrays, controls
' and selection index to an empty state, and every failed load falls back to them. The zoom and
' pan helpers scale g_Image into picThumb without changing the source image.
Option Strict On
Option Explicit On
Imports System.IO

Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Path of the image currently on show. PictureArraysInit empties it.
    ''' </summary>
    Private CurrentImagePath As String
    ''' <summary>
    ''' Date that PictureArraysInit resets whenever the cache state is reset.
    ''' </summary>
    Private SourceCacheShowDate As Date
    ''' <summary>
    ''' True while playback is running. In that state PictureImageInit refreshes the file info, and
    ''' clearing the thumbnail selection sets this back to False.
    ''' </summary>
    Private PlaybackActive As Boolean
    ''' <summary>
    ''' Held True only while the selection handler selects the matching row in lvwCacheDetails from
    ''' code.
    ''' </summary>
    Private IsSelectingItem As Boolean
    ''' <summary>
    ''' While True, the selection handler does not copy the thumbnail selection into
    ''' lvwCacheDetails.
    ''' </summary>
    Private IsPlaybackLoading As Boolean
    ''' <summary>
    ''' Re-entry guard. The selection handler sets it while it reselects a thumbnail itself, and
    ''' returns at once when it finds it set, so that selection made from code does not rerun the
    ''' whole load.
    ''' </summary>
    Private IsSelectingListView As Boolean

    ''' <summary>
    ''' Puts the preview into its no-image state. It disposes the current image, resets the byte
    ''' buffers, disables all four size radios and zoom, and resets the pan layout.
    ''' </summary>
    Private Sub PictureImageInit()
        If Not (g_Image Is Nothing) Then
            g_Image.Dispose()
            g_Image = Nothing
        End If
        ' The buffers become one-element arrays rather than Nothing, so code that reads them
        ' afterwards gets a length of 1, not a null reference.
        g_ImageBytes = New Byte(0) {}
        ListThumbs.g_LVT_ImageBytesHR = New Byte(0) {}
        ListThumbs.g_LVT_ImageBytesLRG = New Byte(0) {}
        picThumb.Image = Nothing
        lblPicThumb.Visible = True
        rad32.Enabled = False
        rad96.Enabled = False
        rad256.Enabled = False
        rad1024.Enabled = False
        ' Zoom goes back to 1 before SetZoomButtons runs. With g_Image now Nothing, both zoom
        ' buttons end up disabled.
        zoomValue = 1
        SetZoomButtons()
        ValidateFunctionButtons()
        PictureResetPanZoom()

        ' ShowFileInfo runs before the selection index is cleared below, so it still sees the
        ' index of the entry that was on show.
        If PlaybackActive Then
            ShowFileInfo()
        End If

        ' -1 means no selection. The selection handler treats -1 as "nothing shown yet" when it
        ' decides whether a multi-selection may replace the image.
        g_SelectedImageIndex = -1
        lblPicThumb.Text = g_staText_No_image_to_display
    End Sub

    ''' <summary>
    ''' Returns the picture box to the unpanned, unzoomed layout. Both scrollbars are hidden and set
    ''' to 0, the corner block is hidden, and picThumb fills picPanel from its origin with the image
    ''' centred.
    ''' </summary>
    Private Sub PictureResetPanZoom()
        hs1.Visible = False
        vs1.Visible = False
        hs1.Value = 0
        vs1.Value = 0
        picBlock.Visible = False
        scrollbarsNeeded = False
        picThumb.Width = picPanel.Width
        picThumb.Height = picPanel.Height
        picThumb.Left = 0
        picThumb.Top = 0
        picThumb.SizeMode = PictureBoxSizeMode.CenterImage
    End Sub

    ''' <summary>
    ''' Full reset. Every index, item, sector, directory and catalog array becomes a one-element
    ''' array, and the names and counters are cleared. Both list views and the results are emptied,
    ''' and the toolbar allows Open but not Close.
    ''' </summary>
    Private Sub PictureArraysInit()
        g_IndexBytes = New Byte(0) {}
        CacheFileIndex = New udtCacheFileIndex(0) {}
        CacheFileItems = New clsCacheFileItem(0) {}
        CacheFileItemsLoad = New clsCacheFileItemLoad(0) {}
        g_CacheView.ImageBytes = New Byte(0) {}
        ListThumbs.g_LVT_ImageBytesHR = New Byte(0) {}
        ListThumbs.g_LVT_ImageBytesLRG = New Byte(0) {}

        MasterSectorTable = New Integer(0) {}
        MiniSectorTable = New Integer(0) {}
        ExtMasterSectors = New Integer(0) {}

        DirectorySlots = New CompoundDirEntry(0) {}

        CatalogEntries = New CatalogRow(0) {}

        g_ImageBytes = New Byte(0) {}

        CacheFile = ""
        CurrentImagePath = ""
        CacheFileIndexLen = 0
        g_SelectedImageIndex = -1
        ' Both indices go to -1, so the next selection is treated as the first one.
        g_PrevSelectedItemIndex = -1

        EntriesNumberedInTens = False
        lvwCacheThumbs.Items.Clear()
        lvwCacheDetails.Items.Clear()

        TS1.Btn1OpenEnabled = True
        TS1.Btn1CloseEnabled = False

        lblResults.Text = g_staText_No_results_returned
        lstResults.Items.Clear()
        lblPage.Text = g_staText_Page + g_staText_of

        ' PictureImageInit runs after the arrays are cleared, so its ShowFileInfo call during
        ' playback works against the reset state.
        PictureImageInit()

        lblLoadIndex.Visible = False
        PB1.Visible = False

        btnZoomIn.Enabled = False
        btnZoomOut.Enabled = False
        btnSave.Enabled = False
        btnRotateRight.Enabled = False
        btnRotateLeft.Enabled = False
        btnNextPage.Enabled = False
        btnPreviousPage.Enabled = False

        ' The shared cache stream is closed with any exception swallowed and the reference
        ' dropped, so a stream that is already closed or broken cannot stop the reset.
        If Not (CacheFS Is Nothing) Then
            Try
                CacheFS.Close()
            Catch ex As Exception
            End Try
            CacheFS = Nothing
        End If

        ClearReportRecord(g_OpenFileReport)
        SourceCacheShowDate = CDate("01/01/1601")
    End Sub


    ''' <summary>
    ''' Moves the progress bar PB1 to one of three fixed positions chosen by the caller code 1, 2 or
    ''' 3. Any other value leaves the bar where it is.
    ''' </summary>
    Private Sub PB1Init(ByVal caller As Integer)
        If caller = 1 Then
            PB1.Left = 258
            PB1.Top = 18
        ElseIf caller = 2 Then
            PB1.Left = 258
            PB1.Top = 231
        ElseIf caller = 3 Then
            PB1.Left = 587
            PB1.Top = 351
        End If
    End Sub


    ''' <summary>
    ''' Runs when the 96 radio is both checked and unchecked. The current image is released either
    ''' way, but loading happens only when the radio becomes checked. In the slCacheFile state it
    ''' opens the 96 side file, reads the 1024-byte entry header at the index's Dat96Offset, checks
    ''' its signature and parses it for the thumb offset and size. In any other cache-file state it
    ''' reads from CacheFS using CacheFileItems. Any failure ends in PictureImageInit.
    ''' </summary>
    Private Sub rad96_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rad96.CheckedChanged

        Dim tmpImageBytesHR() As Byte
        Dim tmpImageBytesHRFound As Boolean
        Dim tmpCacheReader3 As FileStream
        Dim tmpImageDetail As clsCacheFileItem
        Dim strTest2 As String

        Dim strHashPrettyPrinted As String = ""

        ' This event gets fired when the Thumbsize cache file select changes

        If Not (g_Image Is Nothing) Then
            g_Image.Dispose()
            g_Image = Nothing
            g_ImageBytes = New Byte(0) {}
            picThumb.Image = Nothing
        End If


        If rad96.Checked Then
            ' The picture box is hidden while loading and shown again only at the end. Every early
            ' exit returns before that point, so the box stays hidden after a failed load.
            picThumb.Visible = False
            PictureResetPanZoom()

            If (p_IsCacheFile = True) And (SourceCacheLoadState = enuSourceCache.slCacheFile) Then

                ' The side-file name is the index file name with every "idx" replaced. For
                ' example, a name ending "cache_idx.db" becomes "cache_96.db".
                strTest2 = CacheFile.Replace("idx", "96")

                If My.Computer.FileSystem.FileExists(strTest2) = False Then
                    PictureImageInit()
                    Exit Sub
                End If


                ' The file is opened read-only with ReadWrite sharing, so it can be read while
                ' another process still has it open for writing.
                tmpCacheReader3 = New FileStream(strTest2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                If tmpCacheReader3 Is Nothing Then
                    PictureImageInit()
                    Exit Sub
                End If


                ' Integer.MaxValue in an offset field marks an entry with no thumbnail of that
                ' size. Such an entry exits through PictureImageInit.
                If CacheFileIndex(g_SelectedImageIndex).Dat96Offset <> Integer.MaxValue Then
                    ReDim tmpImageBytesHR(1023)
                    tmpCacheReader3.Seek(CacheFileIndex(g_SelectedImageIndex).Dat96Offset, SeekOrigin.Begin)
                    Call tmpCacheReader3.Read(tmpImageBytesHR, 0, 1024)
                    ' The first four header bytes must match the entry signature. Otherwise the
                    ' offset does not point at an entry and the load is abandoned.
                    If tmpImageBytesHR(0) = 67 And tmpImageBytesHR(1) = 77 And tmpImageBytesHR(2) = 77 And tmpImageBytesHR(3) = 77 Then
                        ' ReadThumbInfooff parses the buffer from position 0. It fills
                        ' tmpImageDetail with the thumb offset, size, type, checksums and
                        ' identifier used below.
                        tmpImageBytesHRFound = ReadThumbInfooff(tmpImageBytesHR, 0, CacheFileIndex(g_SelectedImageIndex).Dat96Offset, tmpImageDetail)
                        If (tmpImageBytesHRFound = False) Then
                            tmpCacheReader3.Close()
                            PictureImageInit()
                            Exit Sub
                        End If
                        ' The same open stream is passed to ThumbRead, so it is closed only after
                        ' the image has been read.
                        g_Image = ThumbRead(strTest2, tmpImageDetail.ThumbOffset, tmpImageDetail.ThumbSize, tmpCacheReader3)
                        If g_Image Is Nothing Then
                            If lblResults.Text <> g_staText_No_results_returned Then
                                lblResults.Text = g_staText_No_results_returned
                            End If
                            lstResults.Items.Clear()
                            tmpCacheReader3.Close()
                            PictureImageInit()
                            Exit Sub
                        Else
                            lblPicThumb.Visible = False
                            picThumb.Image = g_Image
                            zoomValue = 1
                            SetZoomButtons()
                            ValidateFunctionButtons()
                            If lblResults.Text <> g_staText_No_results_returned Then
                                lblResults.Text = g_staText_No_results_returned
                            End If

                            lstResults.Items.Clear()

                            ' The item index and both checksums are shown in hexadecimal. For
                            ' example, an index of 255 appears as FF.
                            lstResults.Items.Add(g_staText_Thmb_Index + Hex(CacheFileIndex(g_SelectedImageIndex).itemIndex))
                            ' filetype
                            lstResults.Items.Add(g_staText_Filetype + tmpImageDetail.Filetype)

                            lstResults.Items.Add(g_staText_PictureIndex + Hex(tmpImageDetail.EntryDataChecksum))
                            lstResults.Items.Add(g_staText_PictureIndex + Hex(tmpImageDetail.EntryHeaderChecksum))
                            ' parent path
                            lstResults.Items.Add(g_staText_Path + tmpImageDetail.EntryIdentifier)

                            tmpCacheReader3.Close()
                            strHashPrettyPrinted = ReadCacheFileName(0, True)

                            ' Export metadata is filled only when the report store is available.
                            ' The stream has already been closed by this point.
                            If ReportStoreAvailable Then
                                g_ExportMetadata.SourceFile = g_OpenFileReport.MetaSourceFileName
                                ' The two 32-bit halves of the Windows file time are joined as low
                                ' + high × 2^32. For example, low 16 and high 1 give 16 +
                                ' 4294967296 = 4294967312. Date.FromFileTime reads that as
                                ' 100-nanosecond ticks and returns local time.
                                Dim lngTmp As Long = CLng(CacheFileIndex(g_SelectedImageIndex).MSTimestamp.dwLowDateTime) + CLng(CacheFileIndex(g_SelectedImageIndex).MSTimestamp.dwHighDateTime) * 256L * 256L * 256L * 256L
                                ' Convert ticks to date
                                g_ExportMetadata.ImportDateLong = Date.FromFileTime(lngTmp)
                                ' The same moment is also stored as an OLE Automation date value.
                                g_ExportMetadata.ImportDateValue = g_ExportMetadata.ImportDateLong.ToOADate

                                g_ExportMetadata.ImportCacheFileIndex = Hex(CacheFileIndex(g_SelectedImageIndex).itemIndex)

                                If Not (tmpImageDetail.EntryIdentifier = Nothing) Then
                                    g_ExportMetadata.ImportPath = tmpImageDetail.EntryIdentifier
                                Else : g_ExportMetadata.ImportPath = ""
                                End If

                                If tmpImageDetail.Filetype = Nothing Then
                                    g_ExportMetadata.ImportFileType = ""
                                Else : g_ExportMetadata.ImportFileType = tmpImageDetail.Filetype
                                End If

                                ' The dimensions come from the loaded image. Without an image they
                                ' are stored as 0 and the chunk bytes are left as they were.
                                If (g_Image Is Nothing) Then
                                    g_ExportMetadata.ImportPictureChunkWidth = 0
                                    g_ExportMetadata.ImportPictureChunkHeight = 0
                                Else
                                    g_ExportMetadata.ImportPictureChunkWidth = CShort(g_Image.Width)
                                    g_ExportMetadata.ImportPictureChunkHeight = CShort(g_Image.Height)
                                    g_ExportMetadata.ImportPictureChunkBytes = g_ImageBytes
                                End If

                                g_ExportMetadata.ImportThumbOffset = tmpImageDetail.ThumbOffset

                                g_ExportMetadata.DataChecksum = Hex(tmpImageDetail.EntryDataChecksum)
                                g_ExportMetadata.HeaderChecksum = Hex(tmpImageDetail.EntryHeaderChecksum)
                                g_ExportMetadata.ThumbFileName = strHashPrettyPrinted
                            End If

                        End If
                    Else
                        ' The signature did not match, so the stream is closed before the reset.
                        tmpCacheReader3.Close()
                        PictureImageInit()
                        Exit Sub
                    End If
                Else
                    tmpCacheReader3.Close()
                    PictureImageInit()
                    Exit Sub
                End If
                ' Closes the stream after a successful load. The failure paths close it themselves
                ' before they exit.
                tmpCacheReader3.Close()
            ElseIf p_IsCacheFile = True Then
                ' Cache files outside the slCacheFile state keep their thumbnails in the CacheFS
                ' stream. ThumbRead therefore gets an empty name plus the item's own offset and
                ' size.
                g_Image = ThumbRead("", CacheFileItems(g_SelectedImageIndex).ThumbOffset, CacheFileItems(g_SelectedImageIndex).ThumbSize, CacheFS)
                If g_Image Is Nothing Then
                    If lblResults.Text <> g_staText_No_results_returned Then
                        lblResults.Text = g_staText_No_results_returned
                    End If
                    lstResults.Items.Clear()
                    PictureImageInit()
                    Exit Sub
                Else
                    lblPicThumb.Visible = False
                    picThumb.Image = g_Image
                    zoomValue = 1
                    SetZoomButtons()
                    ValidateFunctionButtons()
                    If lblResults.Text <> g_staText_No_results_returned Then
                        lblResults.Text = g_staText_No_results_returned
                    End If

                    lstResults.Items.Clear()
                    ' filetype
                    lstResults.Items.Add(g_staText_Filetype + CacheFileItems(g_SelectedImageIndex).Filetype)

                    lstResults.Items.Add(g_staText_PictureIndex + Hex(CacheFileItems(g_SelectedImageIndex).EntryDataChecksum))
                    lstResults.Items.Add(g_staText_PictureIndex + Hex(CacheFileItems(g_SelectedImageIndex).EntryHeaderChecksum))

                    strHashPrettyPrinted = ReadCacheFileName(0, True)
                End If
            End If
            ' The picture is repositioned for its current size before the box is made visible
            ' again.
            UpDateThumbPos()
            picThumb.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' With the Help cursor active, a click shows frmThumbStatus as a modal help message at the
    ''' click point. The screen position is found by adding the form, tab control and list view
    ''' offsets to e.X and e.Y. The thumbnail paragraph is added only when extraction is allowed,
    ''' and the internet paragraph only when internet access is off. Without that internet paragraph
    ''' the dialog is 30 pixels shorter, 190 instead of 220.
    ''' </summary>
    Private Sub lvwCacheThumbs_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwCacheThumbs.MouseDown

        If lvwCacheThumbs.Cursor = Cursors.Help Then
            Dim iMargin As Integer = 0
            With frmThumbStatus
                .TextLabel.Text = g_staText_Using_the_image_cache_file_slash + vbCrLf + vbCrLf + g_staText_No_thumb_sounds_available_for_this_image_slash
                If g_PrefsPreventExtraction = False Then
                    .TextLabel.Text += g_staText_Thumbnail_slash
                End If

                .TextLabel.Text += vbCrLf + vbCrLf + g_staText_Thumb_Cache_Missing_header + vbCrLf + vbCrLf + g_staText_Thumb_Cache_Missing

                If (g_PrefsInternet = False) Then
                    .TextLabel.Text += (vbCrLf & vbCrLf & g_staText_Internet_Access_Missing)
                Else
                    iMargin = -30
                End If

                .Left = Me.Left + TabC.Left + lvwCacheThumbs.Left + e.X
                .Top = Me.Top + TabC.Top + lvwCacheThumbs.Top + e.Y
                .Height = 220 + iMargin
                ' ShowDialog blocks until the message is closed, so the setup call must come
                ' before it.
                ShowThumbStatusMsgSetup()
                .ShowDialog()
            End With

        End If
    End Sub

    ''' <summary>
    ''' Releasing the right button shows the thumbnail context menu at the click point, but only
    ''' once a cache file is loaded. ThumbListContextMenu2 runs first to prepare the menu. Both
    ''' branches, for swapped and normal buttons, test MouseButtons.Right.
    ''' </summary>
    Private Sub lvwCacheThumbs_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwCacheThumbs.MouseUp

        If My.Computer.Mouse.ButtonsSwapped = False Then
            If e.Button = Windows.Forms.MouseButtons.Right Then
                If CacheFile <> "" Then
                    ThumbListContextMenu2()
                    thumbPopup.Show(lvwCacheThumbs, e.Location)
                End If
            End If
        Else
            If e.Button = Windows.Forms.MouseButtons.Right Then
                If CacheFile <> "" Then
                    ThumbListContextMenu2()
                    thumbPopup.Show(lvwCacheThumbs, e.Location)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads and describes the entry newly selected in lvwCacheThumbs. An empty selection clears
    ''' the preview and metadata and ends playback. Otherwise the handler takes the global index,
    ''' loads the image for non-cache sources and syncs the details list. It then fills the export
    ''' metadata from the loaded source: the size side files for slCacheFile, the file record for
    ''' slImageFiles, and CacheFileItems otherwise. Every exit restores the default cursor.
    ''' </summary>
    Private Sub lvwCacheThumbs_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvwCacheThumbs.SelectedIndexChanged

        Dim tmpMatch As Boolean
        Dim tmpSelectedItemIndex As Integer

        Dim tmpCacheReader3 As FileStream
        Dim strTest2 As String
        Dim tmpImageDetail As clsCacheFileItem

        ' This flag is set while the handler reselects a thumbnail itself further down. Returning
        ' here stops that selection made from code from reloading everything.
        If IsSelectingListView Then Exit Sub

        Me.Cursor = Cursors.WaitCursor

        ' With nothing selected, Timer1 is started and the preview, the export metadata and the
        ' thumbnail selection are all cleared.
        If lvwCacheThumbs.SelectedItems.Count = 0 Then
            PlaybackActive = False
            Timer1.Enabled = True
            PictureImageInit()
            If ReportStoreAvailable Then
                ClearImageDetail(g_ExportMetadata)
            End If
            ClearSelectedCacheThumbs()
        Else

            tmpSelectedItemIndex = getGlobalSelectedIndex()

            ' In a multi-selection, an index at or after the one already shown leaves the current
            ' image in place. For example, with entry 3 on show and getGlobalSelectedIndex
            ' returning 5, nothing changes. When nothing is shown yet (-1), the new index is
            ' always taken.
            If tmpSelectedItemIndex >= g_SelectedImageIndex And g_SelectedImageIndex <> -1 And lvwCacheThumbs.SelectedItems.Count > 1 Then
                Me.Cursor = Cursors.Default
                Exit Sub
            Else
                g_SelectedImageIndex = tmpSelectedItemIndex
            End If

            ShowCurrentCacheThumbProps()
            ' Only non-cache sources load the image here. A Tag of "NEED" marks an item whose
            ' image is still pending, so only the loading message is shown.
            If Not (p_IsCacheFile = True) Then
                If (CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "NEED") Then
                    lblPicThumb.Text = g_staText_Image_is_being_loaded
                Else
                    lblPicThumb.Text = g_staText_Thumb_not_selected
                    ' ThumbReadOther is given the zero-based selection index plus one.
                    g_Image = ThumbReadOther(g_SelectedImageIndex + 1)
                    If g_Image Is Nothing Then
                        If lblResults.Text <> g_staText_No_results_returned Then
                            lblResults.Text = g_staText_No_results_returned
                        End If
                        lstResults.Items.Clear()
                        PictureImageInit()
                        If ReportStoreAvailable Then
                            ClearImageDetail(g_ExportMetadata)
                        End If
                        Me.Cursor = Cursors.Default
                        Exit Sub
                    Else
                        lblPicThumb.Visible = False
                        picThumb.Image = g_Image
                        zoomValue = 1
                    End If
                End If
                SetZoomButtons()
                ValidateFunctionButtons()

                If lblResults.Text <> g_staText_No_results_returned Then
                    lblResults.Text = g_staText_No_results_returned
                End If

                lstResults.Items.Clear()

                ' Dates with a year of 1970 or earlier are treated as unset and left out. For
                ' example, a default Date, whose year is 1, is never listed.
                If (CacheFileItemsLoad(g_SelectedImageIndex).DateCreated.Year > 1970) Then
                    lstResults.Items.Add(g_staText_File_created + CacheFileItemsLoad(g_SelectedImageIndex).DateCreated.ToShortDateString + " " + CacheFileItemsLoad(g_SelectedImageIndex).DateCreated.ToShortTimeString)
                End If
                If (CacheFileItemsLoad(g_SelectedImageIndex).DateModified.Year > 1970) Then
                    lstResults.Items.Add(g_staText_Date_modified + CacheFileItemsLoad(g_SelectedImageIndex).DateModified.ToShortDateString + " " + CacheFileItemsLoad(g_SelectedImageIndex).DateModified.ToShortTimeString)
                End If
                If (Not (g_Image Is Nothing)) Then
                    lstResults.Items.Add(g_staText_Width + CStr(g_Image.Width))
                    lstResults.Items.Add(g_staText_Height + CStr(g_Image.Height))
                End If
            End If
            ' Unless playback is loading, the matching row in lvwCacheDetails is selected too.
            ' Selecting it moves the focus away, so the thumbnail's own index is captured first.
            ' That thumbnail is then reselected under IsSelectingListView, so this handler does
            ' not run again.
            If (IsPlaybackLoading = False) Then
                If lvwCacheDetails.Items(g_SelectedImageIndex).Selected = False Then
                    Dim SelectedListViewItemIndex As Integer = -1

                    SelectedListViewItemIndex = lvwCacheThumbs.SelectedItems(0).Index

                    IsSelectingItem = True
                    lvwCacheDetails.Items(g_SelectedImageIndex).Selected = True
                    lvwCacheDetails.Select()
                    IsSelectingItem = False
                    IsSelectingListView = True
                    lvwCacheThumbs.Items(SelectedListViewItemIndex).Selected = True
                    lvwCacheThumbs.Select()
                    IsSelectingListView = False
                End If
            End If


            If ReportStoreAvailable Then
                g_ExportMetadata.SourceFile = g_OpenFileReport.MetaSourceFileName

                ' For the index-file cache, the side file is chosen by the checked size radio if
                ' that size exists. Otherwise it is the first available size in the order 256, 96,
                ' 32, 1024. For example, with 96 checked, no 96 thumbnail and a 256 one present,
                ' the 256 file is used.
                If SourceCacheLoadState = enuSourceCache.slCacheFile Then
                    ' Buffer of 1024 bytes that receives the entry header read from the chosen
                    ' side file.
                    Dim tmpHeader As Byte() = New Byte(1023) {}
                    Dim lngTmp As Long = CLng(CacheFileIndex(g_SelectedImageIndex).MSTimestamp.dwLowDateTime) + CLng(CacheFileIndex(g_SelectedImageIndex).MSTimestamp.dwHighDateTime) * 256L * 256L * 256L * 256L

                    ' Convert ticks to date
                    g_ExportMetadata.ImportDateLong = Date.FromFileTime(lngTmp)
                    g_ExportMetadata.ImportDateValue = g_ExportMetadata.ImportDateLong.ToOADate

                    ' MS Cache Index Hex
                    g_ExportMetadata.ImportCacheFileIndex = Hex(CacheFileIndex(g_SelectedImageIndex).itemIndex)

                    ' Each branch builds the side-file name, returns if that file is missing, and
                    ' seeks to the entry's offset for that size.
                    If Me.rad96.Checked And CacheFileIndex(g_SelectedImageIndex).Dat96Offset <> Integer.MaxValue Then
                        strTest2 = CacheFile.Replace("idx", "96")

                        If My.Computer.FileSystem.FileExists(strTest2) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3 = New FileStream(strTest2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If tmpCacheReader3 Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3.Seek(CacheFileIndex(g_SelectedImageIndex).Dat96Offset, SeekOrigin.Begin)
                    ElseIf Me.rad256.Checked And CacheFileIndex(g_SelectedImageIndex).Dat256Offset <> Integer.MaxValue Then
                        strTest2 = CacheFile.Replace("idx", "256")

                        If My.Computer.FileSystem.FileExists(strTest2) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3 = New FileStream(strTest2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If tmpCacheReader3 Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3.Seek(CacheFileIndex(g_SelectedImageIndex).Dat256Offset, SeekOrigin.Begin)
                    ElseIf Me.rad32.Checked And CacheFileIndex(g_SelectedImageIndex).Dat32Offset <> Integer.MaxValue Then
                        strTest2 = CacheFile.Replace("idx", "32")

                        If My.Computer.FileSystem.FileExists(strTest2) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3 = New FileStream(strTest2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If tmpCacheReader3 Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3.Seek(CacheFileIndex(g_SelectedImageIndex).Dat32Offset, SeekOrigin.Begin)

                    ElseIf Me.rad1024.Checked And CacheFileIndex(g_SelectedImageIndex).Dat1024Offset <> Integer.MaxValue Then
                        strTest2 = CacheFile.Replace("idx", "1024")

                        If My.Computer.FileSystem.FileExists(strTest2) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3 = New FileStream(strTest2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If tmpCacheReader3 Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3.Seek(CacheFileIndex(g_SelectedImageIndex).Dat1024Offset, SeekOrigin.Begin)

                    ElseIf CacheFileIndex(g_SelectedImageIndex).Dat256Offset <> Integer.MaxValue Then
                        strTest2 = CacheFile.Replace("idx", "256")

                        If My.Computer.FileSystem.FileExists(strTest2) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3 = New FileStream(strTest2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If tmpCacheReader3 Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3.Seek(CacheFileIndex(g_SelectedImageIndex).Dat256Offset, SeekOrigin.Begin)
                    ElseIf CacheFileIndex(g_SelectedImageIndex).Dat96Offset <> Integer.MaxValue Then
                        strTest2 = CacheFile.Replace("idx", "96")

                        If My.Computer.FileSystem.FileExists(strTest2) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3 = New FileStream(strTest2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If tmpCacheReader3 Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3.Seek(CacheFileIndex(g_SelectedImageIndex).Dat96Offset, SeekOrigin.Begin)
                    ElseIf CacheFileIndex(g_SelectedImageIndex).Dat32Offset <> Integer.MaxValue Then
                        strTest2 = CacheFile.Replace("idx", "32")

                        If My.Computer.FileSystem.FileExists(strTest2) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3 = New FileStream(strTest2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If tmpCacheReader3 Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3.Seek(CacheFileIndex(g_SelectedImageIndex).Dat32Offset, SeekOrigin.Begin)
                    ElseIf CacheFileIndex(g_SelectedImageIndex).Dat1024Offset <> Integer.MaxValue Then
                        strTest2 = CacheFile.Replace("idx", "1024")

                        If My.Computer.FileSystem.FileExists(strTest2) = False Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3 = New FileStream(strTest2, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                        If tmpCacheReader3 Is Nothing Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If

                        tmpCacheReader3.Seek(CacheFileIndex(g_SelectedImageIndex).Dat1024Offset, SeekOrigin.Begin)
                    End If

                    ' When no size has an offset, no branch opens a file and no header is read.
                    If (tmpCacheReader3 Is Nothing = False) Then


                        Call tmpCacheReader3.Read(tmpHeader, 0, 1024)
                        ' This chain repeats the size choice made above, in the same order, so the
                        ' offset given to ReadThumbInfooff belongs to the file just read. Any
                        ' change to one chain must be made to the other as well.
                        If tmpHeader(0) = 67 And tmpHeader(1) = 77 And tmpHeader(2) = 77 And tmpHeader(3) = 77 Then
                            If Me.rad96.Checked And CacheFileIndex(g_SelectedImageIndex).Dat96Offset <> Integer.MaxValue Then
                                tmpMatch = ReadThumbInfooff(tmpHeader, 0, CacheFileIndex(g_SelectedImageIndex).Dat96Offset, tmpImageDetail)
                            ElseIf Me.rad256.Checked And CacheFileIndex(g_SelectedImageIndex).Dat256Offset <> Integer.MaxValue Then
                                tmpMatch = ReadThumbInfooff(tmpHeader, 0, CacheFileIndex(g_SelectedImageIndex).Dat256Offset, tmpImageDetail)
                            ElseIf Me.rad32.Checked And CacheFileIndex(g_SelectedImageIndex).Dat32Offset <> Integer.MaxValue Then
                                tmpMatch = ReadThumbInfooff(tmpHeader, 0, CacheFileIndex(g_SelectedImageIndex).Dat32Offset, tmpImageDetail)

                            ElseIf Me.rad1024.Checked And CacheFileIndex(g_SelectedImageIndex).Dat1024Offset <> Integer.MaxValue Then
                                tmpMatch = ReadThumbInfooff(tmpHeader, 0, CacheFileIndex(g_SelectedImageIndex).Dat1024Offset, tmpImageDetail)

                            ElseIf CacheFileIndex(g_SelectedImageIndex).Dat256Offset <> Integer.MaxValue Then
                                tmpMatch = ReadThumbInfooff(tmpHeader, 0, CacheFileIndex(g_SelectedImageIndex).Dat256Offset, tmpImageDetail)
                            ElseIf CacheFileIndex(g_SelectedImageIndex).Dat96Offset <> Integer.MaxValue Then
                                tmpMatch = ReadThumbInfooff(tmpHeader, 0, CacheFileIndex(g_SelectedImageIndex).Dat96Offset, tmpImageDetail)
                            ElseIf CacheFileIndex(g_SelectedImageIndex).Dat32Offset <> Integer.MaxValue Then
                                tmpMatch = ReadThumbInfooff(tmpHeader, 0, CacheFileIndex(g_SelectedImageIndex).Dat32Offset, tmpImageDetail)
                            ElseIf CacheFileIndex(g_SelectedImageIndex).Dat1024Offset <> Integer.MaxValue Then
                                tmpMatch = ReadThumbInfooff(tmpHeader, 0, CacheFileIndex(g_SelectedImageIndex).Dat1024Offset, tmpImageDetail)
                            End If
                            ' A header that lacks the signature or does not parse ends the handler
                            ' with the metadata only partly filled.
                            If (tmpMatch = False) Then
                                tmpCacheReader3.Close()
                                Me.Cursor = Cursors.Default
                                Exit Sub
                            End If
                        Else
                            tmpCacheReader3.Close()
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        tmpCacheReader3.Close()
                    End If

                    ' A missing identifier or file type is stored as an empty string.
                    If tmpImageDetail.EntryIdentifier <> Nothing Then
                        g_ExportMetadata.ImportPath = tmpImageDetail.EntryIdentifier
                    Else : g_ExportMetadata.ImportPath = ""
                    End If

                    If tmpImageDetail.Filetype = Nothing Then
                        g_ExportMetadata.ImportFileType = ""
                    Else : g_ExportMetadata.ImportFileType = tmpImageDetail.Filetype
                    End If

                    ' Without an image, the size is 0 and the bytes are a one-element array.
                    ' Otherwise the loaded image's size and g_ImageBytes are used.
                    If (g_Image Is Nothing) Then
                        g_ExportMetadata.ImportPictureChunkWidth = 0
                        g_ExportMetadata.ImportPictureChunkHeight = 0
                        g_ExportMetadata.ImportPictureChunkBytes = New Byte(0) {}
                    Else
                        g_ExportMetadata.ImportPictureChunkWidth = CShort(g_Image.Width)
                        g_ExportMetadata.ImportPictureChunkHeight = CShort(g_Image.Height)
                        g_ExportMetadata.ImportPictureChunkBytes = g_ImageBytes
                    End If

                    g_ExportMetadata.ImportThumbOffset = tmpImageDetail.ThumbOffset

                    g_ExportMetadata.DataChecksum = Hex(tmpImageDetail.EntryDataChecksum)
                    g_ExportMetadata.HeaderChecksum = Hex(tmpImageDetail.EntryHeaderChecksum)

                ElseIf SourceCacheLoadState = enuSourceCache.slImageFiles Then

                    ' For loose image files the metadata comes from the loaded file record. The
                    ' index is the plain decimal selection index, the checksums are empty and the
                    ' thumb offset is 0.
                    g_ExportMetadata.ImportDateLong = CacheFileItemsLoad(g_SelectedImageIndex).FileDate
                    g_ExportMetadata.ImportDateValue = g_ExportMetadata.ImportDateLong.ToOADate
                    g_ExportMetadata.ImportCacheFileIndex = CStr(g_SelectedImageIndex)
                    g_ExportMetadata.ImportPath = CacheFileItemsLoad(g_SelectedImageIndex).FileName
                    ' The type is the extension without its dot. For example, "photo.JPG" gives
                    ' ".JPG" and then "JPG", and a name with no extension gives an empty type.
                    g_ExportMetadata.ImportFileType = Path.GetExtension(g_ExportMetadata.ImportPath)
                    If g_ExportMetadata.ImportFileType.StartsWith(".") Then
                        g_ExportMetadata.ImportFileType = g_ExportMetadata.ImportFileType.Substring(1)
                    End If


                    If (g_Image Is Nothing) Then
                        g_ExportMetadata.ImportPictureChunkWidth = 0
                        g_ExportMetadata.ImportPictureChunkHeight = 0
                        g_ExportMetadata.ImportPictureChunkBytes = New Byte(0) {}
                    Else
                        g_ExportMetadata.ImportPictureChunkWidth = CShort(g_Image.Width)
                        g_ExportMetadata.ImportPictureChunkHeight = CShort(g_Image.Height)
                        g_ExportMetadata.ImportPictureChunkBytes = g_ImageBytes
                    End If

                    g_ExportMetadata.DataChecksum = ""
                    g_ExportMetadata.HeaderChecksum = ""
                    g_ExportMetadata.ImportThumbOffset = 0
                Else
                    ' Other sources carry no timestamp here, so the date fields are cleared and
                    ' the rest of the metadata comes from CacheFileItems.
                    g_ExportMetadata.ImportDateLong = Nothing
                    g_ExportMetadata.ImportDateValue = 0
                    g_ExportMetadata.ImportCacheFileIndex = Hex(CacheFileItems(g_SelectedImageIndex).itemIndex)
                    g_ExportMetadata.ImportPath = CacheFileItems(g_SelectedImageIndex).EntryIdentifier
                    g_ExportMetadata.ImportFileType = CacheFileItems(g_SelectedImageIndex).Filetype
                    g_ExportMetadata.ImportThumbOffset = CacheFileItems(g_SelectedImageIndex).ThumbOffset
                    g_ExportMetadata.DataChecksum = Hex(CacheFileItems(g_SelectedImageIndex).EntryDataChecksum)
                    g_ExportMetadata.HeaderChecksum = Hex(CacheFileItems(g_SelectedImageIndex).EntryHeaderChecksum)

                    If (g_Image Is Nothing) Then
                        g_ExportMetadata.ImportPictureChunkWidth = 0
                        g_ExportMetadata.ImportPictureChunkHeight = 0
                        g_ExportMetadata.ImportPictureChunkBytes = New Byte(0) {}
                    Else
                        g_ExportMetadata.ImportPictureChunkWidth = CShort(g_Image.Width)
                        g_ExportMetadata.ImportPictureChunkHeight = CShort(g_Image.Height)
                        g_ExportMetadata.ImportPictureChunkBytes = g_ImageBytes
                    End If

                    ' Only this branch of the handler sets ThumbFileName.
                    g_ExportMetadata.ThumbFileName = ReadCacheFileName(0, False)
                End If
            End If
        End If
        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Keeps zoom within 0.25 to 3. At or below 0.25 only zoom in is allowed, at or above 3 only
    ''' zoom out, and in between both are allowed. With no image both are off. For example,
    ''' zoomValue 0.25 disables zoom out.
    ''' </summary>
    Private Sub SetZoomButtons()
        If (g_Image Is Nothing) Then
            btnZoomIn.Enabled = False
            btnZoomOut.Enabled = False
            Return
        End If

        If zoomValue <= 0.25 Then
            btnZoomOut.Enabled = False
            btnZoomIn.Enabled = True
        ElseIf zoomValue >= 3 Then
            btnZoomOut.Enabled = True
            btnZoomIn.Enabled = False
        Else
            btnZoomOut.Enabled = True
            btnZoomIn.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Redraws g_Image scaled by zoomValue into a new bitmap shown in picThumb, then repositions it
    ''' through UpDateThumbPos. g_Image itself stays unscaled, so each zoom step scales from the
    ''' source rather than from the previous result.
    ''' </summary>
    Private Sub PictureTransformPan()
        If (g_Image Is Nothing) Then
            SetZoomButtons()
            ValidateFunctionButtons()
            Return
        End If

        ' adjust image in box according to the zoom level and the preset pan left, top values
        Dim gr As Graphics
        Dim imY As Integer
        ' The scaled size is rounded by CInt. For example, a 200×150 image at zoom 1.5 gives
        ' 300×225.
        Dim imX As Integer = CInt(g_Image.Width * zoomValue)
        imY = CInt(g_Image.Height * zoomValue)
        ' A scaled side that exactly equals the panel is reduced by one pixel. For example, 400 on
        ' a 400-wide panel becomes 399.
        If imX = picPanel.Width Then
            imX = picPanel.Width - 1
        End If
        If imY = picPanel.Height Then
            imY = picPanel.Height - 1
        End If
        Dim bm As New Bitmap(imX, imY)
        gr = Graphics.FromImage(bm)
        gr.DrawImage(g_Image, 0, 0, bm.Width, bm.Height)
        ' The Graphics object is released once the drawing is done, while the bitmap stays with
        ' picThumb.
        gr.Dispose()
        picThumb.Image = bm
        UpDateThumbPos()

        ' The hand cursor appears only when a scrollbar is visible, that is, when the image can be
        ' panned.
        If Not (hs1.Visible) And Not (vs1.Visible) Then
            picThumb.Cursor = Cursors.Default
        Else
            picThumb.Cursor = Cursors.Hand
        End If
    End Sub

End Class

End Namespace
