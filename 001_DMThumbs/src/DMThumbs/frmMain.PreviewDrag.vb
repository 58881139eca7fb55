' Drives the thumbnail preview pane of the main form. The two size radio handlers load a 256 or
' 1024 thumbnail for the selected cache entry into picThumb, list its header fields in lstResults
' and, while a case is open, fill the shared modGlobals.udtReportEntry. SetReportMenuState later
' reads that entry to decide whether the selection can be added to or removed from the case
' report. Dragging an enlarged picture with the left button writes the hs1 and vs1 scrollbar
' values, and their ValueChanged handlers do the actual repositioning. A right click shows the
' popup menu after its items are synced with the toolbar buttons, and rotating left keeps the
' scrolled view on the same part of the picture.
Imports System.IO
Imports IWshRuntimeLibrary
Imports ADODB
Imports ADOX
''' <summary>
''' RENRITIA Thumbs - The Thumbnail Extractor
''' </summary>
Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Variables "

    Private bolMouseDownH As Boolean                  ' flag for horiz scrollbar drag
    Private bolMouseDownV As Boolean                  ' flag for vert scrollbar drag
    Private curXh As Integer                          ' X coordinate of the mouse when pressed
    Private curYv As Integer                          ' Y coordinate of the mouse when pressed
    ''' <summary>
    ''' When True, SetReportMenuState disables all three report menu items, just as it does when no
    ''' case is open.
    ''' </summary>
    Private bolIsViewing As Boolean

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Runs both when rad256 becomes checked and when it becomes unchecked. The first block frees
    ''' the previous bitmap in either case, so only the handler of the newly checked size loads
    ''' anything.
    ''' </summary>
    Private Sub rad256_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rad256.CheckedChanged

        Dim subThumb As IO.FileStream
        Dim udtThumbHead As udtCacheThumbInfo
        Dim bolResult As Boolean
        Dim chrSize As String = ""

        ' Releases the shown bitmap and shrinks the shared raw buffer to one element before
        ' anything reads them, so a failed load below leaves no stale image or bytes behind.
        If modGlobals.bmpThumb IsNot Nothing Then
            modGlobals.bmpThumb.Dispose()
            modGlobals.bmpThumb = Nothing
            Me.picThumb.Image = Nothing
            ReDim modGlobals.bytThumbData(0)
        End If

        ' On the unchecking event nothing more is done after the cleanup above.
        If Me.rad256.Checked Then

            ' Hidden while the image is replaced. It is shown again only at the end, and the
            ' failure paths inside the two cache branches leave early through ClearThumb.
            Me.picThumb.Visible = False

            ' Reset zoom variables
            SetInternalZoomFalse()

            ' Details mode reads from a separate size file next to the open index file, using
            ' offsets from arrCacheList. Other cache modes take the ElseIf branch, which reads
            ' from the already open subThumbDb stream.
            If Me.p_IsCacheFile = True And Me.udtReadingMode = enuReadingMode.Details Then

                ' Fixed 1024 byte window read at the entry offset. The header parser gets this
                ' buffer together with the entry offset, and the image data itself is read
                ' afterwards by GetThumbnailFromCache.
                Dim byt(1023) As Byte

                ' Determine if the current selected cache file has a thumb at this size and where
                Dim chrThumbFile As String
                ' Derives the size file by replacing each occurrence of idx in the path. For
                ' example, ...\cache_idx.db becomes ...\cache_256.db.
                chrThumbFile = Me.strCacheFilePath.Replace("idx", "256")

                If My.Computer.FileSystem.FileExists(chrThumbFile) = False Then
                    ClearThumb()
                    Exit Sub
                End If

                ' Opened with FileShare.ReadWrite so the file can still be read while another
                ' process holds it open for writing.
                subThumb = New IO.FileStream(chrThumbFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                If subThumb Is Nothing Then
                    ClearThumb()
                    Exit Sub
                End If

                ' Integer.MaxValue marks an entry with no thumbnail stored at this size. Such an
                ' entry clears the preview instead of seeking.
                If arrCacheList(modGlobals.intSelectedIndex).intCache256Offset <> Integer.MaxValue Then

                    subThumb.Seek(arrCacheList(modGlobals.intSelectedIndex).intCache256Offset, IO.SeekOrigin.Begin)
                    subThumb.Read(byt, 0, 1024)

                    ' Only a buffer whose first four bytes match the fixed entry signature is
                    ' parsed. Any other data at the offset clears the preview.
                    If byt(0) = 67 And byt(1) = 77 And byt(2) = 77 And byt(3) = 77 Then

                        ' Read Thumbnail Header
                        bolResult = GetCacheThumbInfo(byt, 0, arrCacheList(modGlobals.intSelectedIndex).intCache256Offset, udtThumbHead)

                        ' When the header parse fails, udtThumbHead is not used: the stream is
                        ' closed and the preview cleared.
                        If bolResult = False Then
                            subThumb.Close()
                            ClearThumb()
                            Exit Sub
                        End If

                        ' Read thumbnail to picturebox
                        modGlobals.bmpThumb = GetThumbnailFromCache(chrThumbFile, udtThumbHead.intDataSize, udtThumbHead.intDataOffset, subThumb)

                        ' A Nothing result means no image could be built. The details list is
                        ' emptied under its heading before the preview is cleared.
                        If modGlobals.bmpThumb Is Nothing Then
                            If Me.lblResults.Text <> modGlobals.Translate("Image Details") Then
                                Me.lblResults.Text = modGlobals.Translate("Image Details")
                            End If
                            Me.lstResults.Items.Clear()
                            subThumb.Close()
                            ClearThumb()
                            Exit Sub
                        End If

                        ' Show results 
                        Me.lblPicThumb.Visible = False
                        Me.picThumb.Image = modGlobals.bmpThumb
                        ' Zoom restarts at 1 for each loaded image, and the zoom and function
                        ' buttons are then re-evaluated for the new picture.
                        dblZoom = 1

                        SetZoomButtons()
                        ValidateFunctionButtons()
                        If Me.lblResults.Text <> modGlobals.Translate("Image Details") Then
                            Me.lblResults.Text = modGlobals.Translate("Image Details")
                        End If
                        Me.lstResults.Items.Clear()
                        ' Each value line carries its translated label, and numeric header fields
                        ' are rendered in hexadecimal through Hex.
                        Me.lstResults.Items.Add(modGlobals.Translate("Size: ") & Hex(arrCacheList(modGlobals.intSelectedIndex).intPathHash))     ' Total size of original thumb data
                        Me.lstResults.Items.Add(modGlobals.Translate("Type: ") & udtThumbHead.chrDataType)                                          ' Data Type
                        Me.lstResults.Items.Add(modGlobals.Translate("Width: ") & Hex(udtThumbHead.intDataChecksum))                                       ' Width
                        Me.lstResults.Items.Add(modGlobals.Translate("Height: ") & Hex(udtThumbHead.intHeaderChecksum))                                     ' Height
                        Me.lstResults.Items.Add(modGlobals.Translate("Data Length: ") & udtThumbHead.chrIdentifier)                                 ' Image Data Length

                        subThumb.Close()

                        ' The stream is already closed here. ReadCacheFileName opens the case
                        ' database on its own and appends the original file name lines to
                        ' lstResults.
                        chrSize = ReadCacheFileName(0, True)

                        ' The report entry is filled only while a case is open. It is a shared
                        ' global, and SetReportMenuState passes its EntryHash and shtThumbWidth to
                        ' FindReportEntry.
                        If Me.bolCaseOpen = True Then
                            ' Populate the report details
                            modGlobals.udtReportEntry.intCaseId = modGlobals.udtCurrentCase.intCaseId
                            ' Joins the two 32 bit FILETIME halves as low + high * 2^32. For
                            ' example, high 1 and low 5 give 4294967301 ticks of 100 ns since
                            ' 1601, which FromFileTime converts to local time.
                            Dim lngFileTime As Long = CLng(arrCacheList(modGlobals.intSelectedIndex).udtFileWriteTime.dwLowDateTime) + CLng(arrCacheList(modGlobals.intSelectedIndex).udtFileWriteTime.dwHighDateTime) * 256 * 256 * 256 * 256
                            modGlobals.udtReportEntry.dtFileWriteTime = Date.FromFileTime(lngFileTime)
                            modGlobals.udtReportEntry.dblFileWriteTime = modGlobals.udtReportEntry.dtFileWriteTime.ToOADate()
                            modGlobals.udtReportEntry.EntryHash = Hex(arrCacheList(modGlobals.intSelectedIndex).intPathHash)

                            ' In VB a String compared with Nothing also matches an empty string,
                            ' so both a null and an empty identifier are stored as an empty
                            ' string.
                            If udtThumbHead.chrIdentifier <> Nothing Then
                                modGlobals.udtReportEntry.FileName = udtThumbHead.chrIdentifier
                            Else
                                modGlobals.udtReportEntry.FileName = ""
                            End If

                            If udtThumbHead.chrDataType <> Nothing Then
                                modGlobals.udtReportEntry.chrThumbType = udtThumbHead.chrDataType
                            Else
                                modGlobals.udtReportEntry.chrThumbType = ""
                            End If

                            If modGlobals.bmpThumb Is Nothing Then
                                modGlobals.udtReportEntry.shtThumbWidth = 0
                                modGlobals.udtReportEntry.shtThumbHeight = 0
                            Else
                                ' CShort throws OverflowException for a dimension above 32767.
                                ' Assigning the array stores a reference to the current
                                ' modGlobals.bytThumbData, not a copy.
                                modGlobals.udtReportEntry.shtThumbWidth = CShort(modGlobals.bmpThumb.Width)
                                modGlobals.udtReportEntry.shtThumbHeight = CShort(modGlobals.bmpThumb.Height)
                                modGlobals.udtReportEntry.bytThumbData = modGlobals.bytThumbData
                            End If

                            modGlobals.udtReportEntry.intThumbDataSize = udtThumbHead.intDataSize
                            modGlobals.udtReportEntry.DataChecksum = Hex(udtThumbHead.intDataChecksum)
                            modGlobals.udtReportEntry.HeaderChecksum = Hex(udtThumbHead.intHeaderChecksum)
                            modGlobals.udtReportEntry.ThumbFileName = chrSize
                        End If

                    Else
                        subThumb.Close()
                        ClearThumb()
                        Exit Sub
                    End If

                Else
                    subThumb.Close()
                    ClearThumb()
                    Exit Sub
                End If

                ' For added safety just in case something hangs up during processing
                subThumb.Close()

            ElseIf Me.p_IsCacheFile = True Then

                ' Non-Details cache formats pass an empty path and the form's open subThumbDb
                ' stream. Size and offset come from arrSizeCacheEntries at the same selected
                ' index.
                modGlobals.bmpThumb = GetThumbnailFromCache(String.Empty, arrSizeCacheEntries(modGlobals.intSelectedIndex).intDataSize, arrSizeCacheEntries(modGlobals.intSelectedIndex).intDataOffset, Me.subThumbDb)

                If modGlobals.bmpThumb Is Nothing Then
                    If Me.lblResults.Text <> modGlobals.Translate("Image Details") Then
                        Me.lblResults.Text = modGlobals.Translate("Image Details")
                    End If
                    Me.lstResults.Items.Clear()
                    ClearThumb()
                    Exit Sub
                End If

                ' Show results 
                Me.lblPicThumb.Visible = False
                Me.picThumb.Image = modGlobals.bmpThumb
                dblZoom = 1
                SetZoomButtons()
                ValidateFunctionButtons()
                If Me.lblResults.Text <> modGlobals.Translate("Image Details") Then
                    Me.lblResults.Text = modGlobals.Translate("Image Details")
                End If

                Me.lstResults.Items.Clear()
                ' This mode lists only three header fields. ReadCacheFileName is called for its
                ' list output, and no report entry is built.
                Me.lstResults.Items.Add(modGlobals.Translate("Size: ") & arrSizeCacheEntries(modGlobals.intSelectedIndex).chrDataType)                 ' Size
                Me.lstResults.Items.Add(modGlobals.Translate("Width: ") & Hex(arrSizeCacheEntries(modGlobals.intSelectedIndex).intDataChecksum))              ' Width
                Me.lstResults.Items.Add(modGlobals.Translate("Height: ") & Hex(arrSizeCacheEntries(modGlobals.intSelectedIndex).intHeaderChecksum))            ' Height

                chrSize = ReadCacheFileName(0, True)

            End If

            ' Reached after a successful load, or directly when p_IsCacheFile is False.
            ShowContent()
            Me.picThumb.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as rad256_CheckedChanged, but the sibling file has 1024 in place of idx and the
    ''' entry's intCache1024Offset is used.
    ''' </summary>
    Private Sub rad1024_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rad1024.CheckedChanged

        Dim subThumb As IO.FileStream
        Dim udtThumbHead As udtCacheThumbInfo
        Dim bolResult As Boolean
        Dim chrSize As String = ""

        If modGlobals.bmpThumb IsNot Nothing Then
            modGlobals.bmpThumb.Dispose()
            modGlobals.bmpThumb = Nothing
            Me.picThumb.Image = Nothing
            ReDim modGlobals.bytThumbData(0)
        End If

        If Me.rad1024.Checked Then

            Me.picThumb.Visible = False

            ' Reset zoom variables
            SetInternalZoomFalse()

            ' Details mode reads the 1024 size file. Other cache modes reuse subThumbDb with the
            ' arrSizeCacheEntries values.
            If Me.p_IsCacheFile = True And Me.udtReadingMode = enuReadingMode.Details Then

                Dim byt(1023) As Byte

                ' Determine if the current selected cache file has a thumb at this size and where
                Dim chrThumbFile As String
                chrThumbFile = Me.strCacheFilePath.Replace("idx", "1024")

                If My.Computer.FileSystem.FileExists(chrThumbFile) = False Then
                    ClearThumb()
                    Exit Sub
                End If

                subThumb = New IO.FileStream(chrThumbFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                If subThumb Is Nothing Then
                    ClearThumb()
                    Exit Sub
                End If

                ' Integer.MaxValue again means no thumbnail at this size for the entry.
                If arrCacheList(modGlobals.intSelectedIndex).intCache1024Offset <> Integer.MaxValue Then

                    subThumb.Seek(arrCacheList(modGlobals.intSelectedIndex).intCache1024Offset, IO.SeekOrigin.Begin)
                    subThumb.Read(byt, 0, 1024)

                    If byt(0) = 67 And byt(1) = 77 And byt(2) = 77 And byt(3) = 77 Then

                        ' Read Thumbnail Header
                        bolResult = GetCacheThumbInfo(byt, 0, arrCacheList(modGlobals.intSelectedIndex).intCache1024Offset, udtThumbHead)

                        If bolResult = False Then
                            subThumb.Close()
                            ClearThumb()
                            Exit Sub
                        End If

                        ' Read thumbnail to picturebox
                        modGlobals.bmpThumb = GetThumbnailFromCache(chrThumbFile, udtThumbHead.intDataSize, udtThumbHead.intDataOffset, subThumb)

                        ' Unlike the 256 handler, a failed decode here does not exit. The list is
                        ' cleared and the preview reset, but the code still looks up the file name
                        ' and, with a case open, fills the report entry with zero width and
                        ' height.
                        If modGlobals.bmpThumb Is Nothing Then
                            If Me.lblResults.Text <> modGlobals.Translate("Image Details") Then
                                Me.lblResults.Text = modGlobals.Translate("Image Details")
                            End If
                            Me.lstResults.Items.Clear()
                            subThumb.Close()
                            ClearThumb()
                        Else
                            ' Show results 
                            Me.lblPicThumb.Visible = False
                            Me.picThumb.Image = modGlobals.bmpThumb
                            dblZoom = 1

                            SetZoomButtons()
                            ValidateFunctionButtons()
                            If Me.lblResults.Text <> modGlobals.Translate("Image Details") Then
                                Me.lblResults.Text = modGlobals.Translate("Image Details")
                            End If
                            Me.lstResults.Items.Clear()
                            Me.lstResults.Items.Add(modGlobals.Translate("Size: ") & Hex(arrCacheList(modGlobals.intSelectedIndex).intPathHash))     ' Total size of original thumb data
                            Me.lstResults.Items.Add(modGlobals.Translate("Type: ") & udtThumbHead.chrDataType)                                          ' Data Type
                            Me.lstResults.Items.Add(modGlobals.Translate("Width: ") & Hex(udtThumbHead.intDataChecksum))                                       ' Width
                            Me.lstResults.Items.Add(modGlobals.Translate("Height: ") & Hex(udtThumbHead.intHeaderChecksum))                                     ' Height
                            Me.lstResults.Items.Add(modGlobals.Translate("Data Length: ") & udtThumbHead.chrIdentifier)                                 ' Image Data Length

                            subThumb.Close()
                        End If

                        ' Runs after both outcomes of the decode above, so the name lines are
                        ' appended even after a failure has cleared the list.
                        chrSize = ReadCacheFileName(0, True)

                        If Me.bolCaseOpen = True Then
                            ' Populate the report details
                            modGlobals.udtReportEntry.intCaseId = modGlobals.udtCurrentCase.intCaseId
                            Dim lngFileTime As Long = CLng(arrCacheList(modGlobals.intSelectedIndex).udtFileWriteTime.dwLowDateTime) + CLng(arrCacheList(modGlobals.intSelectedIndex).udtFileWriteTime.dwHighDateTime) * 256 * 256 * 256 * 256
                            modGlobals.udtReportEntry.dtFileWriteTime = Date.FromFileTime(lngFileTime)
                            modGlobals.udtReportEntry.dblFileWriteTime = modGlobals.udtReportEntry.dtFileWriteTime.ToOADate()
                            modGlobals.udtReportEntry.EntryHash = Hex(arrCacheList(modGlobals.intSelectedIndex).intPathHash)

                            If udtThumbHead.chrIdentifier <> Nothing Then
                                modGlobals.udtReportEntry.FileName = udtThumbHead.chrIdentifier
                            Else
                                modGlobals.udtReportEntry.FileName = ""
                            End If

                            If udtThumbHead.chrDataType <> Nothing Then
                                modGlobals.udtReportEntry.chrThumbType = udtThumbHead.chrDataType
                            Else
                                modGlobals.udtReportEntry.chrThumbType = ""
                            End If

                            If modGlobals.bmpThumb Is Nothing Then
                                modGlobals.udtReportEntry.shtThumbWidth = 0
                                modGlobals.udtReportEntry.shtThumbHeight = 0
                            Else
                                modGlobals.udtReportEntry.shtThumbWidth = CShort(modGlobals.bmpThumb.Width)
                                modGlobals.udtReportEntry.shtThumbHeight = CShort(modGlobals.bmpThumb.Height)
                                modGlobals.udtReportEntry.bytThumbData = modGlobals.bytThumbData
                            End If

                            modGlobals.udtReportEntry.intThumbDataSize = udtThumbHead.intDataSize
                            modGlobals.udtReportEntry.DataChecksum = Hex(udtThumbHead.intDataChecksum)
                            modGlobals.udtReportEntry.HeaderChecksum = Hex(udtThumbHead.intHeaderChecksum)
                            modGlobals.udtReportEntry.ThumbFileName = chrSize
                        End If

                    Else
                        subThumb.Close()
                        ClearThumb()
                        Exit Sub
                    End If

                Else
                    subThumb.Close()
                    ClearThumb()
                    Exit Sub
                End If

                ' For added safety just in case something hangs up during processing
                subThumb.Close()

            ElseIf Me.p_IsCacheFile = True Then

                ' Same stream based read as the 256 handler's non-Details branch. The selected
                ' index picks the entry.
                modGlobals.bmpThumb = GetThumbnailFromCache(String.Empty, arrSizeCacheEntries(modGlobals.intSelectedIndex).intDataSize, arrSizeCacheEntries(modGlobals.intSelectedIndex).intDataOffset, Me.subThumbDb)

                If modGlobals.bmpThumb Is Nothing Then
                    If Me.lblResults.Text <> modGlobals.Translate("Image Details") Then
                        Me.lblResults.Text = modGlobals.Translate("Image Details")
                    End If
                    Me.lstResults.Items.Clear()
                    ClearThumb()
                    Exit Sub
                End If

                ' Show results 
                Me.lblPicThumb.Visible = False
                Me.picThumb.Image = modGlobals.bmpThumb
                dblZoom = 1
                SetZoomButtons()
                ValidateFunctionButtons()
                If Me.lblResults.Text <> modGlobals.Translate("Image Details") Then
                    Me.lblResults.Text = modGlobals.Translate("Image Details")
                End If

                Me.lstResults.Items.Clear()
                Me.lstResults.Items.Add(modGlobals.Translate("Size: ") & arrSizeCacheEntries(modGlobals.intSelectedIndex).chrDataType)                 ' Size
                Me.lstResults.Items.Add(modGlobals.Translate("Width: ") & Hex(arrSizeCacheEntries(modGlobals.intSelectedIndex).intDataChecksum))              ' Width
                Me.lstResults.Items.Add(modGlobals.Translate("Height: ") & Hex(arrSizeCacheEntries(modGlobals.intSelectedIndex).intHeaderChecksum))            ' Height

                chrSize = ReadCacheFileName(0, True)

            End If

            ShowContent()
            Me.picThumb.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Looks up the original file name recorded in the case database for a selected list item. When
    ''' bolShowResults is True it also appends that name to lstResults as separate name and folder
    ''' lines. Thumbnail and Recovered modes skip the lookup, and they and every failed lookup
    ''' return an empty string.
    ''' </summary>
    Private Function ReadCacheFileName(ByVal intItem As Integer, ByVal bolShowResults As Boolean) As String

        Dim chrFileName As String = ""

        If Not (Me.udtReadingMode = enuReadingMode.Thumbnail) And Not (Me.udtReadingMode = enuReadingMode.Recovered) Then
            Dim bolResult As Boolean
            Dim udtCacheInfo As clsDatabase.udtCacheFileInfo = Nothing
            Dim dbCase As New clsDatabase()
            ' The value from GetReversedStoreKey is passed through ReverseString before it is used
            ' as the database path.
            Dim chrDbPath As String = GetReversedStoreKey()
            chrDbPath = ReverseString(chrDbPath)
            bolResult = dbCase.OpenDatabase(chrDbPath)

            If bolResult Then
                ' The cache file record is found by the MD5 hash of the open cache file. Its id
                ' and the text of the selected item then key the thumb name lookup.
                bolResult = dbCase.GetCacheFileInfo(Me.p_MD5HashStr, 0, True, udtCacheInfo)

                If bolResult Then
                    ' intItem indexes SelectedItems, so an index past the selection count throws.
                    ' The calls here all pass 0.
                    bolResult = dbCase.GetThumbFileName(udtCacheInfo.intCacheFileId, Me.lvwCacheThumbs.SelectedItems(intItem).Text, chrFileName)

                    ' A failed lookup and a successful lookup that returns Nothing both become an
                    ' empty string.
                    If bolResult = False Then
                        chrFileName = ""
                    ElseIf chrFileName Is Nothing Then
                        chrFileName = ""
                    End If

                    If bolShowResults Then
                        If chrFileName <> "" Then
                            ' A name containing a backslash is split into file name and folder
                            ' lines, each under its own label line. For example, C:\a\b.jpg gives
                            ' b.jpg and C:\a. A bare name gets a placeholder folder line.
                            If chrFileName.Contains("\") Then
                                Me.lstResults.Items.Add(modGlobals.Translate(""))
                                Me.lstResults.Items.Add("  " & Path.GetFileName(chrFileName))
                                Me.lstResults.Items.Add(modGlobals.Translate(""))
                                Me.lstResults.Items.Add("  " & Path.GetDirectoryName(chrFileName))
                            Else
                                Me.lstResults.Items.Add(modGlobals.Translate(""))
                                Me.lstResults.Items.Add("  " & chrFileName)
                                Me.lstResults.Items.Add(modGlobals.Translate(""))
                                Me.lstResults.Items.Add("  " & modGlobals.Translate(""))
                            End If
                        Else
                            ' Record found but no name stored: a single placeholder line is added.
                            Me.lstResults.Items.Add(modGlobals.Translate(""))
                        End If
                    End If
                Else
                    ' No cache file record: the name is empty, and one placeholder line is added
                    ' when results are requested.
                    chrFileName = ""
                    If bolShowResults Then
                        Me.lstResults.Items.Add(modGlobals.Translate(""))
                    End If
                End If
            End If

            ' Closed whenever it is open, including after a failed info or name lookup, so each
            ' call closes the database it opened.
            If dbCase.IsOpen Then
                dbCase.CloseDatabase()
            End If
        End If

        Return chrFileName

    End Function

    ''' <summary>
    ''' The scroll value is the number of pixels the picture is shifted left, so a value of 120 puts
    ''' picThumb.Left at -120. The drag code sets this value rather than Left, so this handler
    ''' performs the move.
    ''' </summary>
    Private Sub hs1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles hs1.ValueChanged
        Me.picThumb.Left = -Me.hs1.Value
    End Sub

    ''' <summary>
    ''' Same mapping vertically: a vs1 value of 50 puts picThumb.Top at -50.
    ''' </summary>
    Private Sub vs1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles vs1.ValueChanged
        Me.picThumb.Top = -Me.vs1.Value
    End Sub

    ''' <summary>
    ''' Copies each toolbar button's Enabled state to the matching popup item, so the menu offers
    ''' exactly what the buttons allow. Called just before the popup is shown.
    ''' </summary>
    Private Sub SetPopupMenuState()
        Me.mnuZoomIn.Enabled = Me.btnZoomIn.Enabled
        Me.mnuZoomOut.Enabled = Me.btnZoomOut.Enabled
        Me.mnuSaveThumb.Enabled = Me.btnSave.Enabled
        Me.mnuRotateLeft.Enabled = Me.btnRotateLeft.Enabled
        Me.mnuRotateRight.Enabled = Me.btnRotateRight.Enabled
    End Sub

    ''' <summary>
    ''' Sets the add, remove and create report popup items for the current selection. With several
    ''' items selected it decides from item colours alone. With one, it asks the case database
    ''' whether modGlobals.udtReportEntry is already reported and, in Details mode, sets a size
    ''' specific caption.
    ''' </summary>
    Private Sub SetReportMenuState()

        ' With no open case, or while bolIsViewing is set, all three items are disabled without
        ' touching the database.
        If Not Me.bolCaseOpen Or Me.bolIsViewing Then
            Me.mnuAddToReport.Enabled = False
            Me.mnuRemoveFromReport.Enabled = False
            Me.mnuCreateReport.Enabled = False
            Exit Sub
        End If

        Dim bolResult As Boolean
        Dim chrDbPath As String = GetReversedStoreKey()
        chrDbPath = ReverseString(chrDbPath)

        ' Captions are reset first so a size specific caption from an earlier call does not carry
        ' over.
        Me.mnuAddToReport.Text = modGlobals.Translate("")
        Me.mnuRemoveFromReport.Text = modGlobals.Translate("")
        Me.mnuCreateReport.Enabled = Me.btnCreateReport.Enabled

        Dim dbCase As clsDatabase
        Dim udtRecord As clsDatabase.udtReportRecord
        Dim bolHasUnreported, bolHasReported As Boolean
        Dim lviItem As ListViewItem

        ' When creating a report is possible, add and remove are both withheld and no lookup is
        ' made. With no selection (index -1) both are withheld as well.
        If Me.mnuCreateReport.Enabled Then
            Me.mnuAddToReport.Enabled = False
            Me.mnuRemoveFromReport.Enabled = False
        ElseIf modGlobals.intSelectedIndex = -1 Then
            Me.mnuAddToReport.Enabled = False
            Me.mnuRemoveFromReport.Enabled = False
        Else
            ' Multi-select: black or WindowText items count as unreported, red items as reported,
            ' and other colours as neither. Add alone is offered when only unreported items exist,
            ' and remove alone when only reported ones do. Both are enabled for a mix, or when no
            ' item has either colour.
            If Me.lvwCacheThumbs.SelectedItems.Count > 1 Then
                bolHasReported = False
                bolHasUnreported = False

                For Each lviItem In Me.lvwCacheThumbs.SelectedItems
                    If lviItem.ForeColor.Name = "WindowText" Or lviItem.ForeColor = Color.Black Then
                        bolHasUnreported = True
                    ElseIf lviItem.ForeColor = Color.Red Then
                        bolHasReported = True
                    End If
                Next

                If bolHasUnreported And Not bolHasReported Then
                    Me.mnuAddToReport.Enabled = True
                    Me.mnuRemoveFromReport.Enabled = False
                    Exit Sub
                End If

                If Not bolHasUnreported And bolHasReported Then
                    Me.mnuAddToReport.Enabled = False
                    Me.mnuRemoveFromReport.Enabled = True
                    Exit Sub
                End If

                Me.mnuAddToReport.Enabled = True
                Me.mnuRemoveFromReport.Enabled = True
                Exit Sub
            End If

            dbCase = New clsDatabase()
            udtRecord = Nothing
            ' A failed open marks the case closed and refreshes the case controls. An exception is
            ' shown with its details, an AlreadyOpen error lets the lookup continue, and any other
            ' error shows the generic database message.
            bolResult = dbCase.OpenDatabase(chrDbPath)

            If Not bolResult Then
                Me.bolCaseOpen = False
                UpdateCaseControls()

                If dbCase.InternalError = clsDatabase.enuDbError.ExceptionThrown Then
                    modGlobals.ShowException(dbCase.InternalException, Me.Handle, modGlobals.Translate(""))
                    Me.mnuAddToReport.Enabled = False
                    Me.mnuRemoveFromReport.Enabled = False
                    dbCase = Nothing
                    Exit Sub
                End If

                If dbCase.InternalError <> clsDatabase.enuDbError.AlreadyOpen Then
                    modGlobals.ShowDatabaseError()
                    Me.mnuAddToReport.Enabled = False
                    Me.mnuRemoveFromReport.Enabled = False
                    Exit Sub
                End If
            End If

            ' Recovered items are never offered for the report. The database is closed before
            ' leaving.
            If Me.udtReadingMode = enuReadingMode.Recovered Then
                Me.mnuAddToReport.Enabled = False
                Me.mnuRemoveFromReport.Enabled = False
                If dbCase.IsOpen Then
                    dbCase.CloseDatabase()
                End If
                dbCase = Nothing
                Exit Sub
            End If

            ' Looks up the entry hash and thumb width that the size handlers stored in the shared
            ' report entry, plus the current case id. A hit offers removal, RecordNotFound offers
            ' adding, and any other error disables both.
            bolResult = dbCase.FindReportEntry(modGlobals.udtReportEntry.EntryHash, modGlobals.udtReportEntry.shtThumbWidth, modGlobals.udtCurrentCase.intCaseId, modGlobals.udtReportEntry.ReportThumbId, False, udtRecord)

            If bolResult Then
                Me.mnuAddToReport.Enabled = False
                Me.mnuRemoveFromReport.Enabled = True
                ' Size specific captions are set only in Details mode, from whichever size radio
                ' is checked. Other modes keep the translated text set above.
                If Me.udtReadingMode = enuReadingMode.Details Then
                    If Me.rad32.Checked Then
                        Me.mnuRemoveFromReport.Text = "Remove Size 32 Thumb from Report"
                    ElseIf Me.rad96.Checked Then
                        Me.mnuRemoveFromReport.Text = "Remove Size 96 Thumb from Report"
                    ElseIf Me.rad256.Checked Then
                        Me.mnuRemoveFromReport.Text = "Remove Size 256 Thumb from Report"
                    ElseIf Me.rad1024.Checked Then
                        Me.mnuRemoveFromReport.Text = "Remove Size 1024 Thumb from Report"
                    End If
                End If
            ElseIf dbCase.InternalError = clsDatabase.enuDbError.RecordNotFound Then
                Me.mnuAddToReport.Enabled = True
                Me.mnuRemoveFromReport.Enabled = False
                If Me.udtReadingMode = enuReadingMode.Details Then
                    If Me.rad32.Checked Then
                        Me.mnuAddToReport.Text = "Add Size 32 Thumb to Report"
                    ElseIf Me.rad96.Checked Then
                        Me.mnuAddToReport.Text = "Add Size 96 Thumb to Report"
                    ElseIf Me.rad256.Checked Then
                        Me.mnuAddToReport.Text = "Add Size 256 Thumb to Report"
                    ElseIf Me.rad1024.Checked Then
                        Me.mnuAddToReport.Text = "Add Size 1024 Thumb to Report"
                    End If
                End If
            Else
                modGlobals.ShowDatabaseError()
                Me.mnuAddToReport.Enabled = False
                Me.mnuRemoveFromReport.Enabled = False
                If dbCase.IsOpen Then
                    dbCase.CloseDatabase()
                End If
                dbCase = Nothing
                Exit Sub
            End If

            If dbCase.IsOpen Then
                dbCase.CloseDatabase()
            End If
            dbCase = Nothing
        End If

    End Sub

    ''' <summary>
    ''' A click in help cursor mode opens a help box instead of starting a drag. Otherwise a left
    ''' press records the anchor point for each visible scrollbar axis and starts the drag. The same
    ''' left button test applies whether or not the system mouse buttons are swapped.
    ''' </summary>
    Private Sub picThumb_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picThumb.MouseDown

        If Me.picThumb.Cursor = Cursors.Help Then
            Dim intHeightAdjust As Integer = 0
            Dim frmHelpBox As frmHelp = My.Forms.frmHelp

            frmHelpBox.TextLabel.Text = modGlobals.Translate("") & vbCrLf & vbCrLf & modGlobals.Translate("") & vbCrLf & vbCrLf & modGlobals.Translate("") & vbCrLf & vbCrLf & modGlobals.Translate("")

            If Not modGlobals.bolRegistered Then
                frmHelpBox.TextLabel.Text = frmHelpBox.TextLabel.Text & vbCrLf & vbCrLf & modGlobals.strRegistrationNotice
            Else
                intHeightAdjust = -30
            End If

            ' With scrollbars showing, the help box sits at a fixed 20 pixel inset from the panel.
            ' Otherwise it opens at the click point, offset by the form, tab control and panel
            ' positions.
            If Me.hs1.Visible Or Me.vs1.Visible Then
                frmHelpBox.Left = Me.Left + Me.TabC.Left + Me.picPanel.Left + 20
                frmHelpBox.Top = Me.Top + Me.TabC.Top + Me.picPanel.Top + 20
            Else
                frmHelpBox.Left = Me.Left + Me.TabC.Left + Me.picPanel.Left + e.X
                frmHelpBox.Top = Me.Top + Me.TabC.Top + Me.picPanel.Top + e.Y
            End If

            ' Registered users get a 150 pixel box instead of 180, since no registration notice is
            ' appended for them.
            frmHelpBox.Height = 180 + intHeightAdjust
            PrepareHelpForm()
            ' Shown modally, and the handler then returns without starting a drag.
            frmHelpBox.ShowDialog()
            frmHelpBox = Nothing
            Exit Sub
        End If

        If Not My.Computer.Mouse.ButtonsSwapped Then
            If e.Button = MouseButtons.Left Then
                If Me.hs1.Visible Then
                    bolMouseDownH = True
                    curXh = e.Location.X
                End If
                If Me.vs1.Visible Then
                    bolMouseDownV = True
                    curYv = e.Location.Y
                End If
            End If
        ElseIf e.Button = MouseButtons.Left Then
            If Me.hs1.Visible Then
                bolMouseDownH = True
                curXh = e.Location.X
            End If
            If Me.vs1.Visible Then
                bolMouseDownV = True
                curYv = e.Location.Y
            End If
        End If

    End Sub

    ''' <summary>
    ''' The hand cursor signals that dragging is possible, so it is set only when a scrollbar is
    ''' visible and help mode is not active.
    ''' </summary>
    Private Sub picThumb_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picThumb.MouseEnter
        If Me.picThumb.Cursor <> Cursors.Help AndAlso (Me.hs1.Visible Or Me.vs1.Visible) Then
            Me.picThumb.Cursor = Cursors.Hand
        End If
    End Sub

    ''' <summary>
    ''' Only the hand cursor is reset, so a help cursor stays after leaving the picture.
    ''' </summary>
    Private Sub picThumb_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picThumb.MouseLeave
        If Me.picThumb.Cursor = Cursors.Hand Then
            Me.picThumb.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Drag scrolling. e.Location is relative to picThumb, which moves with each scroll, so the
    ''' anchor recorded on mouse down stays under the cursor and every move is measured against it.
    ''' </summary>
    Private Sub picThumb_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picThumb.MouseMove

        If (Me.hs1.Visible Or Me.vs1.Visible) And Me.picThumb.Cursor <> Cursors.Hand And Me.picThumb.Cursor <> Cursors.Help Then
            Me.picThumb.Cursor = Cursors.Hand
        End If

        Dim intDeltaX, intNewLeft, intViewH As Integer

        If bolMouseDownH Then
            ' A positive delta means the mouse moved left, so the picture shifts left. Left is
            ' kept between -(Width - view) and 0.
            intDeltaX = curXh - e.Location.X

            ' 18 pixels are taken from the visible width when the vertical scrollbar occupies the
            ' right edge.
            If Me.vs1.Visible Then
                intViewH = Me.picPanel.Width - 18
            Else
                intViewH = Me.picPanel.Width
            End If

            ' Example: a panel 300 wide with vs1 visible gives a view of 282, so a 500 wide
            ' picture can reach Left -218. At Left -200 with delta 30, the new Left of -230 is
            ' past that limit, so hs1 is set to 218.
            If intDeltaX > 0 And Me.picThumb.Left > -(Me.picThumb.Width - intViewH) Then
                intNewLeft = Me.picThumb.Left - intDeltaX
                If intNewLeft < -(Me.picThumb.Width - intViewH) Then
                    Me.hs1.Value = Me.picThumb.Width - intViewH
                Else
                    Me.hs1.Value = -intNewLeft
                End If
            ElseIf intDeltaX < 0 And Me.picThumb.Left < 0 Then
                intNewLeft = Me.picThumb.Left - intDeltaX
                ' Dragging right is clamped at Left 0, so the picture's left edge never moves
                ' inside the panel.
                If intNewLeft >= 0 Then
                    Me.hs1.Value = 0
                Else
                    Me.hs1.Value = -intNewLeft
                End If
            End If
        End If

        Dim intDeltaY, intNewTop, intViewV As Integer

        ' The vertical drag mirrors the horizontal one, with 18 pixels reserved when hs1 runs
        ' along the bottom edge.
        If bolMouseDownV Then
            intDeltaY = curYv - e.Location.Y

            If Me.hs1.Visible Then
                intViewV = Me.picPanel.Height - 18
            Else
                intViewV = Me.picPanel.Height
            End If

            If intDeltaY > 0 And Me.picThumb.Top > -(Me.picThumb.Height - intViewV) Then
                intNewTop = Me.picThumb.Top - intDeltaY
                If intNewTop < -(Me.picThumb.Height - intViewV) Then
                    Me.vs1.Value = Me.picThumb.Height - intViewV
                Else
                    Me.vs1.Value = -intNewTop
                End If
            ElseIf intDeltaY < 0 And Me.picThumb.Top < 0 Then
                intNewTop = Me.picThumb.Top - intDeltaY
                If intNewTop >= 0 Then
                    Me.vs1.Value = 0
                Else
                    Me.vs1.Value = -intNewTop
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Releasing the left button ends both drag axes. Releasing the right button opens the popup at
    ''' the click point, but only when an image is shown and after the menu items are synced.
    ''' </summary>
    Private Sub picThumb_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picThumb.MouseUp

        If Not My.Computer.Mouse.ButtonsSwapped Then
            If e.Button = MouseButtons.Left Then
                bolMouseDownH = False
                bolMouseDownV = False
            ElseIf e.Button = MouseButtons.Right Then
                If Me.picThumb.Image IsNot Nothing Then
                    SetPopupMenuState()
                    Me.picPopup.Show(Me.picThumb, e.Location)
                End If
            End If
        ElseIf e.Button = MouseButtons.Left Then
            bolMouseDownH = False
            bolMouseDownV = False
        ElseIf e.Button = MouseButtons.Right Then
            If Me.picThumb.Image IsNot Nothing Then
                SetPopupMenuState()
                Me.picPopup.Show(Me.picThumb, e.Location)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rotates the shared bitmap 90 degrees counterclockwise in place. Without scrollbars the image
    ''' is simply shown again, and DrawZoomedBitmap redraws it when zoom is not 1.
    ''' </summary>
    Private Sub btnRotateLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRotateLeft.Click

        ' With no image there is nothing to rotate, so both rotate buttons are disabled.
        If Me.picThumb.Image Is Nothing Then
            Me.btnRotateLeft.Enabled = False
            Me.btnRotateRight.Enabled = False
            Exit Sub
        End If

        If Not scrollbarsNeeded Then
            modGlobals.bmpThumb.RotateFlip(RotateFlipType.Rotate270FlipNone)
            Me.picThumb.Visible = False
            Me.picThumb.Image = modGlobals.bmpThumb
            If dblZoom <> 1 Then
                DrawZoomedBitmap()
            End If
            Me.picThumb.Visible = True
        Else
            ' With scrollbars, the view stays on the same part of the picture. After a left turn
            ' the old Top becomes the new Left, and the width hidden to the right of the view
            ' becomes the new top offset. Both are measured before RotateFlip changes the image
            ' width.
            Dim intNewTop As Integer
            Dim intNewLeft As Integer = Me.picThumb.Top

            If Me.vs1.Visible Then
                ' Example: image width 500, Left -100, panel 300 wide and no vs1. The hidden right
                ' part is 500 - 100 - 300 = 100, so Top becomes -100 after the turn.
                intNewTop = Me.picThumb.Image.Width + Me.picThumb.Left - (Me.picPanel.Width - 18)
            Else
                intNewTop = Me.picThumb.Image.Width + Me.picThumb.Left - Me.picPanel.Width
            End If

            modGlobals.bmpThumb.RotateFlip(RotateFlipType.Rotate270FlipNone)
            Me.picThumb.Visible = False
            Me.picThumb.Image = modGlobals.bmpThumb
            If dblZoom <> 1 Then
                DrawZoomedBitmap()
            End If
            Me.picThumb.Left = intNewLeft
            Me.picThumb.Top = -intNewTop
            ' SetScrollBars runs after the new position is set, so the scrollbars are rebuilt for
            ' the rotated size.
            SetScrollBars()
            Me.picThumb.Visible = True
        End If

    End Sub

#End Region

End Class
End Namespace
