' Adds selected thumbnails from the open thumbnail source to the selected report, shows each added
' item as a row in the report grid, and loads and saves user preferences in the registry. The menu
' handler opens the report database and walks the selected list items. For each one it builds a
' cDirectoryInfo.sThumbInfo, stores it with AddFileToReport, then displays the same record with
' funclist_addGridRow. The first clean item reuses selectedFile; later ones are built by
' funclist_getSelectedFile. Records come from one of three lists depending on OpenListSource:
' listOfIDXEntries with size-specific companion files, listOfThumbsDBEntries, or listOfDBEntries
' read through the shared stream fs. Preferences move between form controls, Pref fields and one
' current-user registry key through LoadSettings and SaveSettings.
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form





    ''' <summary>
    ''' Adds every selected thumbnail in lvwCacheThumbs to the report whose ID is
    ''' selectedReport.ReportID, paints each added list item red and appends a grid row for it. Any
    ''' failed precondition or failed add disables the menu item and ends the handler. Once the
    ''' database is open, every exit path closes it before returning.
    ''' </summary>
    Private Sub mnuAddToReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAddToReport.Click

        Dim jj As Integer
        ' Started_Copy is used here only as a "selected report was found in lvwReports" flag and
        ' is reset straight after the check.
        Dim Started_Copy As Boolean

        Dim DirInfo As New cDirectoryInfo

        Dim ok2add As Boolean
        Dim thumbTMP As cDirectoryInfo.sThumbInfo
        ' Stays True only until the first item is added or skipped, and decides whether the
        ' prebuilt selectedFile record is used or the record is rebuilt from the source list.
        Dim cleanFilename As Boolean ' Works for the here selected Files

        Dim li As ListViewItem

        Started_Copy = False

        ' Counts items added in this run and is passed to funclist_getSelectedFile as the copy
        ' number, so the first rebuilt item gets 1 when one item was added before it.
        jj = 0
        ' Without a report store or any listed report there is nothing to add to, so the menu item
        ' is disabled to stop repeated attempts.
        If ReportStoreAvailable = False Then
            mnuAddToReport.Enabled = False
            Exit Sub
        End If
        If lvwReports.Items.Count = 0 Then
            mnuAddToReport.Enabled = False
            Exit Sub
        End If
        ' Finds the selected report by comparing each row's Tag, converted to Integer, with
        ' ReportID; the matching row is selected and the list focused.
        For Each li In lvwReports.Items
            If selectedReport.ReportID = CInt(li.Tag) Then
                li.Selected = True
                lvwReports.Select()
                Started_Copy = True
                Exit For
            End If
        Next li
        ' A selected report that is no longer listed makes the store count as unavailable: the
        ' report list is redrawn and the cache thumb selection cleared.
        If Not Started_Copy Then
            mnuAddToReport.Enabled = False
            ReportStoreAvailable = False
            ReportListDisplay()
            ClearSelectedCacheThumbs()
            Exit Sub
        Else
            Started_Copy = False
        End If
        ' A busy store only shows a message and leaves the menu enabled, so the user can retry
        ' later.
        If ReportStoreBusy Or ReportStoreBusy Then
            ShowMessage(getResourceString("%:8OG;GGKNNWA?SACCVI`OZc\^TXYiQUZ`Zojf[Ym__*"), _
                            "RENRITIA Thumbs", Handle, getResourceString(""))
            Exit Sub
        End If

        ' A report without a source name or source hash cannot receive entries.
        If selectedReport.ReportSourceName = "" Or selectedReport.ReportSourceHash = "" Then
            ShowMessage()
            mnuAddToReport.Enabled = False
            Exit Sub
        End If

        Dim repDir As String

        ' The store location is fetched in reversed form and reversed back before OpenDatabase; a
        ' failed open is handled like a missing report.
        repDir = GetReversedStoreKey()

        repDir = ReverseString(repDir)
        ok2add = DirInfo.OpenDatabase(repDir)
        If Not ok2add Then
            ReportStoreAvailable = False
            ReportListDisplay()
            ClearSelectedCacheThumbs()
            Exit Sub
        End If

        cleanFilename = True

        Dim pageStartIndex As Integer
        ' The thumbnail view shows 15 items per page, so a list item's Index is page-relative;
        ' page 3, item 4 gives (3-1)*15+4 = 34 in the source list.
        pageStartIndex = (PageNumber - 1) * 15

        For Each li In lvwCacheThumbs.SelectedItems
            ' Items still in the default text colour have not been added yet; added items are
            ' painted red further down, which keeps them out of this branch.
            If li.ForeColor.Name = "WindowText" Or li.ForeColor = Color.Black Then
                ' The first clean item uses selectedFile, already built for the current selection;
                ' every later item is rebuilt from the source list at its absolute index.
                If cleanFilename Then
                    ok2add = DirInfo.AddFileToReport(selectedFile)
                Else
                    ' A False result here (missing companion file or bad entry header) flows into
                    ' the failed-add handling below, which ends the whole run.
                    ok2add = funclist_getSelectedFile(pageStartIndex + li.Index, jj, thumbTMP)
                    If ok2add Then
                        ok2add = DirInfo.AddFileToReport(thumbTMP)
                    End If
                End If
            ElseIf Me.OpenListSource = ListSource.ThumbCache And Me.lvwCacheThumbs.SelectedItems.Count = 1 Then
                ok2add = DirInfo.AddFileToReport(selectedFile)
            Else
                ' Other already-added items are skipped; clearing cleanFilename makes any later
                ' item be rebuilt instead of reusing selectedFile.
                cleanFilename = False
                Continue For
            End If
            ' Three outcomes by DirInfo.InternalError: the clean-directory value ends silently,
            ' the critical value shows the stored exception, anything else shows a generic
            ' message.
            If Not ok2add Then
                If DirInfo.InternalError = cDirectoryInfo.ErrorNumbers.ERR_NUM_CLEAN_DIR_VAL Then
                    mnuAddToReport.Enabled = False
                    DirInfo.CloseDatabase()
                    Exit Sub
                ElseIf DirInfo.InternalError = cDirectoryInfo.ErrorNumbers.ERR_NUM_CLEAN_DIR_CRITICAL_VAL Then
                    ShowException(DirInfo.InternalException, Handle, getResourceString(""))
                    mnuAddToReport.Enabled = False
                    DirInfo.CloseDatabase()
                    Exit Sub
                Else
                    ShowMessage(getResourceString("6KIWKb_J]fM[iTbcaeoVZ[agavpegr fpwv#& w)#sq-%t%%),,5zx1z!!4'L"), _
                                getResourceString(""), Handle, _
                                getResourceString(""))

                    DirInfo.CloseDatabase()
                    mnuAddToReport.Enabled = False
                    Exit Sub
                End If

            End If

            ' The red colour is what later runs check to treat this item as already in the report.
            li.ForeColor = Color.Red
            ' The grid row is built from the same record that was stored, so the grid matches the
            ' report contents.
            If cleanFilename Then
                funclist_addGridRow(selectedFile)
            Else
                funclist_addGridRow(thumbTMP)
            End If
            ' After the first processed item every later item is rebuilt from the list, regardless
            ' of which branch handled the first.
            cleanFilename = False
            jj = jj + 1
        Next

        ' The database stays open across the whole loop and is closed once at the end.
        DirInfo.CloseDatabase()
        DirInfo = Nothing

        ' The short pause followed by DoEvents lets pending window messages, such as repainting
        ' the red items and new grid rows, be processed before the handler returns.
        Thread.Sleep(200)
        My.Application.DoEvents()

    End Sub

    'gibt false zurueck, wenn Thumb-Infos ungueltig sind
    Private Function funclist_getSelectedFile(ByVal actualThumbNumberInList As Integer,
                                                 ByVal actualThumbCopy As Integer,
                                                 ByRef actualThumbInfos As cDirectoryInfo.sThumbInfo) As Boolean
        ' Fills actualThumbInfos for the item at actualThumbNumberInList, an absolute index into
        ' the list that matches OpenListSource. It returns False only in the thumbnail-cache
        ' branch, when the companion file is missing or its entry header is rejected. A missing
        ' picture still returns True, with one-byte pData.
        actualThumbInfos.ParentReportID = selectedReport.ReportID

        If Me.OpenListSource = ListSource.ThumbCache Then


            Dim lastwroteFltTime As Long
            Dim imgBuffer() As Byte
            Dim fsRead As FileStream
            Dim currthumbsDBEntry2 As DBEntry

            Dim presentImg As System.Drawing.Image

            Dim part1 As Long
            Dim part2 As Long
            Dim foundantin As Boolean
            Dim ftdmodFulls As String


            ' Holds the 1024 bytes read at the entry offset, which ReadEntry parses as the entry
            ' header.
            ReDim imgBuffer(1023)
            ' The timestamp is a FILETIME split into two 32-bit halves joined as high*2^32+low;
            ' high 1 and low 5 give 4294967301, which FromFileTime converts to local time.
            part1 = listOfIDXEntries(actualThumbNumberInList).lastModified.lastModifiedLow
            part2 = (listOfIDXEntries(actualThumbNumberInList).lastModified.lastModifiedHigh) * 256 * 256 * 256 * 256
            lastwroteFltTime = part1 + part2
            actualThumbInfos.LastModified = DateTime.FromFileTime(lastwroteFltTime)
            ' LastModifiedFlt holds the same moment as an OLE Automation date number.
            actualThumbInfos.LastModifiedFlt = actualThumbInfos.LastModified.ToOADate
            ' The path hash is shown as uppercase hexadecimal without a prefix, e.g. 255 becomes
            ' "FF".
            actualThumbInfos.sEntryKeyHex = Hex(listOfIDXEntries(actualThumbNumberInList).thumbFilePathHashVal)



            ' An offset equal to Int32.MaxValue means that size is absent. The largest present
            ' size wins, in the order 1024, 256, 96, 32. Its file path comes from dbPath with
            ' every "idx" replaced by the size text.
            If listOfIDXEntries(actualThumbNumberInList).thumbs1024offset <> Int32.MaxValue Then
                ftdmodFulls = dbPath.Replace("idx", "1024")

                If Not My.Computer.FileSystem.FileExists(ftdmodFulls) Then
                    Return False
                End If

                ' FileShare.ReadWrite lets the file be opened while another process holds it for
                ' reading or writing.
                fsRead = New FileStream(ftdmodFulls, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If fsRead Is Nothing Then
                    Return False
                End If
                fsRead.Seek(listOfIDXEntries(actualThumbNumberInList).thumbs1024offset, SeekOrigin.Begin)

            ElseIf listOfIDXEntries(actualThumbNumberInList).thumbs256offset <> Int32.MaxValue Then
                ftdmodFulls = dbPath.Replace("idx", "256")
                If Not My.Computer.FileSystem.FileExists(ftdmodFulls) Then
                    Return False
                End If

                fsRead = New FileStream(ftdmodFulls, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                If fsRead Is Nothing Then
                    Return False
                End If
                fsRead.Seek(listOfIDXEntries(actualThumbNumberInList).thumbs256offset, SeekOrigin.Begin)

            ElseIf listOfIDXEntries(actualThumbNumberInList).thumbs96offset <> Int32.MaxValue Then
                ftdmodFulls = dbPath.Replace("idx", "96")
                If Not My.Computer.FileSystem.FileExists(ftdmodFulls) Then
                    Return False
                End If

                fsRead = New FileStream(ftdmodFulls, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If fsRead Is Nothing Then
                    Return False
                End If
                fsRead.Seek(listOfIDXEntries(actualThumbNumberInList).thumbs96offset, SeekOrigin.Begin)

            ElseIf listOfIDXEntries(actualThumbNumberInList).thumbs32offset <> Int32.MaxValue Then
                ftdmodFulls = dbPath.Replace("idx", "32")
                If Not My.Computer.FileSystem.FileExists(ftdmodFulls) Then
                    Return False
                End If
                fsRead = New FileStream(ftdmodFulls, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If fsRead Is Nothing Then
                    Return False
                End If
                fsRead.Seek(listOfIDXEntries(actualThumbNumberInList).thumbs32offset, SeekOrigin.Begin)
            Else
                ' No size present at all means there is no entry to read, so the record is
                ' rejected.
                Return False
            End If


            If Not fsRead Is Nothing Then

                fsRead.Read(imgBuffer, 0, 1024)
                ' The first four bytes must equal the fixed signature tested here; any other data
                ' closes the stream and rejects the record.
                If imgBuffer(0) = 67 And imgBuffer(1) = 77 And imgBuffer(2) = 77 And imgBuffer(3) = 77 Then
                    ' Repeats the same size preference so ReadEntry receives the offset the stream
                    ' was positioned at.
                    If listOfIDXEntries(actualThumbNumberInList).thumbs1024offset <> Int32.MaxValue Then
                        foundantin = ReadEntry(imgBuffer, 0, listOfIDXEntries(actualThumbNumberInList).thumbs1024offset, currthumbsDBEntry2)
                    ElseIf listOfIDXEntries(actualThumbNumberInList).thumbs256offset <> Int32.MaxValue Then
                        foundantin = ReadEntry(imgBuffer, 0, listOfIDXEntries(actualThumbNumberInList).thumbs256offset, currthumbsDBEntry2)
                    ElseIf listOfIDXEntries(actualThumbNumberInList).thumbs96offset <> Int32.MaxValue Then
                        foundantin = ReadEntry(imgBuffer, 0, listOfIDXEntries(actualThumbNumberInList).thumbs96offset, currthumbsDBEntry2)
                    ElseIf listOfIDXEntries(actualThumbNumberInList).thumbs32offset <> Int32.MaxValue Then
                        foundantin = ReadEntry(imgBuffer, 0, listOfIDXEntries(actualThumbNumberInList).thumbs32offset, currthumbsDBEntry2)
                    End If
                    If Not foundantin Then
                        fsRead.Close()
                        Return False
                    End If
                Else
                    fsRead.Close()
                    Return False
                End If
                fsRead.Close()
            End If

            ' A missing name or extension is stored as an empty string, which the grid replaces
            ' with placeholder text.
            If currthumbsDBEntry2.aFileName <> Nothing Then
                actualThumbInfos.LastEntryName = currthumbsDBEntry2.aFileName
            Else
                actualThumbInfos.LastEntryName = ""
            End If

            If currthumbsDBEntry2.aExtension <> Nothing Then
                actualThumbInfos.LastEntryExt = currthumbsDBEntry2.aExtension
            Else
                actualThumbInfos.LastEntryExt = ""
            End If


            'here we will get the thumbs db entry for that pic thumb
            'each thumbsdb could cover more than 1, but actually only the first entry will be taken
            'first we have to set the pointer to the right adress. if thumbs1024 was there we will use this file, else thumbs256 and so on..

            Dim jpegFileData() As Byte
            ReDim jpegFileData(0)
            ' Reads the picture from the chosen size file at the entry's offsetofFile, passing the
            ' path and Nothing; the listOfDBEntries branch passes an empty path and fs instead.
            ' jpegFileData receives the raw image bytes.
            presentImg = ReadCacheEntryImage(ftdmodFulls,
                                                 currthumbsDBEntry2.Filesize,
                                                 currthumbsDBEntry2.offsetofFile,
                                                 jpegFileData,
                                                 Nothing)
            ' When gbIsRegistered is False, items past index pnPadding get no picture, while their
            ' metadata is still filled in.
            If Not gbIsRegistered And actualThumbNumberInList > pnPadding Then presentImg = Nothing

            ' One-byte pData is the "no picture" form that funclist_addGridRow turns into the
            ' noimagew resource.
            If presentImg Is Nothing Then
                actualThumbInfos.pWidth = 0
                actualThumbInfos.pHeight = 0
                actualThumbInfos.pData = New Byte(0) {}
            Else
                ' Width and height are narrowed to Short, so a dimension above 32767 makes CType
                ' throw OverflowException.
                actualThumbInfos.pWidth = CType(presentImg.Width, Short)
                actualThumbInfos.pHeight = CType(presentImg.Height, Short)
                ' The byte array is handed to the record and the local reference is pointed at a
                ' fresh one-byte array.
                actualThumbInfos.pData = jpegFileData
                jpegFileData = New Byte(0) {}
            End If

            actualThumbInfos.fileSize = currthumbsDBEntry2.Filesize

            ' Both checksums are stored as uppercase hexadecimal text without a prefix.
            actualThumbInfos.AsWIDstring = Hex(currthumbsDBEntry2.aDataChecksum)
            actualThumbInfos.sHeaderChecksumHex = Hex(currthumbsDBEntry2.aHeaderChecksum)

            ' The copy number text comes from the count of items already added in the current run.
            actualThumbInfos.ThumbCopynumberInReport = GetCopyNumberString(actualThumbCopy, False)


        ElseIf Me.OpenListSource = ListSource.ThumbsDB Then
            ' Entries here carry only a date and a name; the entry key is the list index as
            ' decimal text, e.g. index 7 gives "7".
            actualThumbInfos.LastModified = listOfThumbsDBEntries(actualThumbNumberInList).ThumbDateTime
            actualThumbInfos.LastModifiedFlt = actualThumbInfos.LastModified.ToOADate
            actualThumbInfos.sEntryKeyHex = CStr(actualThumbNumberInList)

            actualThumbInfos.LastEntryName = listOfThumbsDBEntries(actualThumbNumberInList).ThumbName
            ' GetExtension keeps the dot, so it is stripped: "photo.jpg" gives "jpg", and a name
            ' without an extension gives "".
            actualThumbInfos.LastEntryExt = System.IO.Path.GetExtension(actualThumbInfos.LastEntryName)
            If actualThumbInfos.LastEntryExt.StartsWith(".") Then
                actualThumbInfos.LastEntryExt = actualThumbInfos.LastEntryExt.Substring(1)
            End If


            Dim jpegFileData() As Byte
            ReDim jpegFileData(0)
            ' GetImagefromThumbsDB is called with the list index plus one, so index 0 asks for
            ' entry 1.
            Dim presentImg As Image = GetImagefromThumbsDB(actualThumbNumberInList + 1, _
                                                           jpegFileData)
            If presentImg Is Nothing Then
                actualThumbInfos.pWidth = 0
                actualThumbInfos.pHeight = 0
                actualThumbInfos.pData = New Byte(0) {}
            Else
                actualThumbInfos.pWidth = CType(presentImg.Width, Short)
                actualThumbInfos.pHeight = CType(presentImg.Height, Short)
                actualThumbInfos.pData = jpegFileData
            End If

            ' These entries have no checksums or size; empty strings and 0 make the grid show
            ' placeholder text.
            actualThumbInfos.AsWIDstring = ""
            actualThumbInfos.sHeaderChecksumHex = ""


            actualThumbInfos.fileSize = 0

        Else
            ' No timestamp exists for these entries; Nothing yields the DateTime default value,
            ' which the grid treats as absent.
            actualThumbInfos.LastModified = Nothing
            actualThumbInfos.LastModifiedFlt = 0
            actualThumbInfos.sEntryKeyHex = Hex(listOfDBEntries(actualThumbNumberInList).PathHashKey)

            actualThumbInfos.LastEntryName = (listOfDBEntries(actualThumbNumberInList).aFileName)
            actualThumbInfos.LastEntryExt = (listOfDBEntries(actualThumbNumberInList).aExtension)
            actualThumbInfos.fileSize = listOfDBEntries(actualThumbNumberInList).Filesize

            actualThumbInfos.AsWIDstring = Hex(listOfDBEntries(actualThumbNumberInList).aDataChecksum)
            actualThumbInfos.sHeaderChecksumHex = Hex(listOfDBEntries(actualThumbNumberInList).aHeaderChecksum)

            Dim jpegFileData() As Byte
            ReDim jpegFileData(0)

            Dim presentImg As Image
            ' The picture is read through the shared stream fs at the entry's offsetofFile, with
            ' an empty path.
            presentImg = ReadCacheEntryImage("", listOfDBEntries(actualThumbNumberInList).Filesize, _
                                                 listOfDBEntries(actualThumbNumberInList).offsetofFile, jpegFileData, _
                                                 fs)
            ' Same cut-off as the cache branch, here controlled by gRegistered and _ntNoThumb.
            If Not (gRegistered) And actualThumbNumberInList > _ntNoThumb Then presentImg = Nothing
            If presentImg Is Nothing Then
                actualThumbInfos.pWidth = 0
                actualThumbInfos.pHeight = 0
                actualThumbInfos.pData = New Byte(0) {}
            Else
                actualThumbInfos.pWidth = CType(presentImg.Width, Short)
                actualThumbInfos.pHeight = CType(presentImg.Height, Short)
                actualThumbInfos.pData = jpegFileData
            End If

            actualThumbInfos.ThumbCopynumberInReport = GetCopyNumberString(actualThumbCopy, False)

        End If
        ' Reached in all three branches once no early rejection happened, even when no picture was
        ' found.
        Return True
    End Function

    Private Function funclist_getSelectedFileForPages(ByVal actualThumbNumberInList As Integer, _
                                                 ByVal actualThumbSize As Integer, _
                                                 ByRef actualThumbInfos As cDirectoryInfo.sThumbInfo) As Boolean

        ' Builds the same record as funclist_getSelectedFile, but the cache branch reads only the
        ' size given in actualThumbSize (1024, 256, 96 or 32). An absent size or any other value
        ' returns False. No registration cut-off is applied, and no copy number is set.
        actualThumbInfos.ParentReportID = selectedReport.ReportID


        If Me.OpenListSource = ListSource.ThumbCache Then


            Dim lastwroteFltTime As Long
            Dim imgBuffer() As Byte
            Dim fsRead As FileStream
            Dim currthumbsDBEntry2 As DBEntry

            Dim presentImg As System.Drawing.Image

            Dim part1 As Long
            Dim part2 As Long
            Dim foundantin As Boolean
            Dim ftdmodFulls As String


            ReDim imgBuffer(1023)
            part1 = listOfIDXEntries(actualThumbNumberInList).lastModified.lastModifiedLow
            part2 = (listOfIDXEntries(actualThumbNumberInList).lastModified.lastModifiedHigh) * 256 * 256 * 256 * 256
            lastwroteFltTime = part1 + part2
            actualThumbInfos.LastModified = DateTime.FromFileTime(lastwroteFltTime)
            actualThumbInfos.LastModifiedFlt = actualThumbInfos.LastModified.ToOADate

            actualThumbInfos.sEntryKeyHex = Hex(listOfIDXEntries(actualThumbNumberInList).thumbFilePathHashVal)

            ' Each branch needs both the size to be present and to match the request; size 96 with
            ' only a 256 entry present falls through to the final False.
            If (listOfIDXEntries(actualThumbNumberInList).thumbs1024offset <> Int32.MaxValue) And (actualThumbSize = 1024) Then
                ftdmodFulls = dbPath.Replace("idx", "1024")

                If Not My.Computer.FileSystem.FileExists(ftdmodFulls) Then
                    Return False
                End If

                fsRead = New FileStream(ftdmodFulls, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If fsRead Is Nothing Then
                    Return False
                End If
                fsRead.Seek(listOfIDXEntries(actualThumbNumberInList).thumbs1024offset, SeekOrigin.Begin)

            ElseIf (listOfIDXEntries(actualThumbNumberInList).thumbs256offset <> Int32.MaxValue) And (actualThumbSize = 256) Then
                ftdmodFulls = dbPath.Replace("idx", "256")
                If Not My.Computer.FileSystem.FileExists(ftdmodFulls) Then
                    Return False
                End If

                fsRead = New FileStream(ftdmodFulls, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                If fsRead Is Nothing Then
                    Return False
                End If
                fsRead.Seek(listOfIDXEntries(actualThumbNumberInList).thumbs256offset, SeekOrigin.Begin)

            ElseIf (listOfIDXEntries(actualThumbNumberInList).thumbs96offset <> Int32.MaxValue) And (actualThumbSize = 96) Then
                ftdmodFulls = dbPath.Replace("idx", "96")
                If Not My.Computer.FileSystem.FileExists(ftdmodFulls) Then
                    Return False
                End If

                fsRead = New FileStream(ftdmodFulls, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If fsRead Is Nothing Then
                    Return False
                End If
                fsRead.Seek(listOfIDXEntries(actualThumbNumberInList).thumbs96offset, SeekOrigin.Begin)

            ElseIf (listOfIDXEntries(actualThumbNumberInList).thumbs32offset <> Int32.MaxValue) And (actualThumbSize = 32) Then
                ftdmodFulls = dbPath.Replace("idx", "32")
                If Not My.Computer.FileSystem.FileExists(ftdmodFulls) Then
                    Return False
                End If
                fsRead = New FileStream(ftdmodFulls, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If fsRead Is Nothing Then
                    Return False
                End If
                fsRead.Seek(listOfIDXEntries(actualThumbNumberInList).thumbs32offset, SeekOrigin.Begin)
            Else
                Return False
            End If


            If Not fsRead Is Nothing Then

                fsRead.Read(imgBuffer, 0, 1024)
                If imgBuffer(0) = 67 And imgBuffer(1) = 77 And imgBuffer(2) = 77 And imgBuffer(3) = 77 Then

                    ' The header is parsed with the same conditions as the seek, so the offset
                    ' given to ReadEntry is the one the stream was positioned at.
                    If (listOfIDXEntries(actualThumbNumberInList).thumbs1024offset <> Int32.MaxValue) And (actualThumbSize = 1024) Then
                        foundantin = ReadEntry(imgBuffer, 0, listOfIDXEntries(actualThumbNumberInList).thumbs1024offset, currthumbsDBEntry2)
                    ElseIf (listOfIDXEntries(actualThumbNumberInList).thumbs256offset <> Int32.MaxValue) And (actualThumbSize = 256) Then
                        foundantin = ReadEntry(imgBuffer, 0, listOfIDXEntries(actualThumbNumberInList).thumbs256offset, currthumbsDBEntry2)
                    ElseIf (listOfIDXEntries(actualThumbNumberInList).thumbs96offset <> Int32.MaxValue) And (actualThumbSize = 96) Then
                        foundantin = ReadEntry(imgBuffer, 0, listOfIDXEntries(actualThumbNumberInList).thumbs96offset, currthumbsDBEntry2)
                    ElseIf (listOfIDXEntries(actualThumbNumberInList).thumbs32offset <> Int32.MaxValue) And (actualThumbSize = 32) Then
                        foundantin = ReadEntry(imgBuffer, 0, listOfIDXEntries(actualThumbNumberInList).thumbs32offset, currthumbsDBEntry2)
                    End If
                    If Not foundantin Then
                        fsRead.Close()
                        Return False
                    End If
                Else
                    fsRead.Close()
                    Return False
                End If
                fsRead.Close()
            End If

            If currthumbsDBEntry2.aFileName <> Nothing Then
                actualThumbInfos.LastEntryName = currthumbsDBEntry2.aFileName
            Else
                actualThumbInfos.LastEntryName = ""
            End If

            If currthumbsDBEntry2.aExtension <> Nothing Then
                actualThumbInfos.LastEntryExt = currthumbsDBEntry2.aExtension
            Else
                actualThumbInfos.LastEntryExt = ""
            End If


            'here we will get the thumbs db entry for that pic thumb
            'each thumbsdb could cover more than 1, but actually only the first entry will be taken
            'first we have to set the pointer to the right adress. if thumbs1024 was there we will use this file, else thumbs256 and so on..

            Dim jpegFileData() As Byte
            ReDim jpegFileData(0)
            ' The picture comes from the file of the requested size only.
            presentImg = ReadCacheEntryImage(ftdmodFulls, _
                                                 currthumbsDBEntry2.Filesize, _
                                                 currthumbsDBEntry2.offsetofFile, jpegFileData, _
                                                 Nothing)


            If presentImg Is Nothing Then
                actualThumbInfos.pWidth = 0
                actualThumbInfos.pHeight = 0
                actualThumbInfos.pData = New Byte(0) {}
            Else
                actualThumbInfos.pWidth = CType(presentImg.Width, Short)
                actualThumbInfos.pHeight = CType(presentImg.Height, Short)
                actualThumbInfos.pData = jpegFileData
                jpegFileData = New Byte(0) {}
            End If

            actualThumbInfos.fileSize = currthumbsDBEntry2.Filesize

            actualThumbInfos.AsWIDstring = Hex(currthumbsDBEntry2.aDataChecksum)
            actualThumbInfos.sHeaderChecksumHex = Hex(currthumbsDBEntry2.aHeaderChecksum)

        ElseIf Me.OpenListSource = ListSource.ThumbsDB Then

            ' The thumbs database branch matches funclist_getSelectedFile: index as key, extension
            ' without the dot, and picture number index plus one.
            actualThumbInfos.LastModified = listOfThumbsDBEntries(actualThumbNumberInList).ThumbDateTime
            actualThumbInfos.LastModifiedFlt = actualThumbInfos.LastModified.ToOADate
            actualThumbInfos.sEntryKeyHex = CStr(actualThumbNumberInList)

            actualThumbInfos.LastEntryName = listOfThumbsDBEntries(actualThumbNumberInList).ThumbName
            actualThumbInfos.LastEntryExt = System.IO.Path.GetExtension(actualThumbInfos.LastEntryName)
            If actualThumbInfos.LastEntryExt.StartsWith(".") Then
                actualThumbInfos.LastEntryExt = actualThumbInfos.LastEntryExt.Substring(1)
            End If


            Dim jpegFileData() As Byte
            ReDim jpegFileData(0)
            Dim presentImg As Image = GetImagefromThumbsDB(actualThumbNumberInList + 1, _
                                                            jpegFileData)
            If presentImg Is Nothing Then
                actualThumbInfos.pWidth = 0
                actualThumbInfos.pHeight = 0
                actualThumbInfos.pData = New Byte(0) {}
            Else
                actualThumbInfos.pWidth = CType(presentImg.Width, Short)
                actualThumbInfos.pHeight = CType(presentImg.Height, Short)
                actualThumbInfos.pData = jpegFileData

            End If

            actualThumbInfos.AsWIDstring = ""
            actualThumbInfos.sHeaderChecksumHex = ""

            actualThumbInfos.fileSize = 0

        Else

            ' The listOfDBEntries branch matches funclist_getSelectedFile except that no
            ' registration cut-off is applied and no copy number is set.
            actualThumbInfos.LastModified = Nothing
            actualThumbInfos.LastModifiedFlt = 0
            actualThumbInfos.sEntryKeyHex = Hex(listOfDBEntries(actualThumbNumberInList).PathHashKey)

            actualThumbInfos.LastEntryName = (listOfDBEntries(actualThumbNumberInList).aFileName)
            actualThumbInfos.LastEntryExt = (listOfDBEntries(actualThumbNumberInList).aExtension)
            actualThumbInfos.fileSize = listOfDBEntries(actualThumbNumberInList).Filesize

            actualThumbInfos.AsWIDstring = Hex(listOfDBEntries(actualThumbNumberInList).aDataChecksum)
            actualThumbInfos.sHeaderChecksumHex = Hex(listOfDBEntries(actualThumbNumberInList).aHeaderChecksum)


            Dim jpegFileData() As Byte
            ReDim jpegFileData(0)

            Dim presentImg As Image
            presentImg = ReadCacheEntryImage("", listOfDBEntries(actualThumbNumberInList).Filesize, _
                                                 listOfDBEntries(actualThumbNumberInList).offsetofFile, jpegFileData, _
                                                 fs)
            If presentImg Is Nothing Then
                actualThumbInfos.pWidth = 0
                actualThumbInfos.pHeight = 0
                actualThumbInfos.pData = New Byte(0) {}
            Else
                actualThumbInfos.pWidth = CType(presentImg.Width, Short)
                actualThumbInfos.pHeight = CType(presentImg.Height, Short)
                actualThumbInfos.pData = jpegFileData

            End If

        End If
        Return True
    End Function

    Private Sub funclist_addGridRow(ByVal actualThumbInfos As cDirectoryInfo.sThumbInfo)

        ' Appends one row to dgv1, with the thumbnail in column 0 and text in columns 1 to 8 and
        ' 10. Empty strings, zero sizes, zero dimensions and a default date show the placeholder
        ' resource text instead.
        dgv1.Rows.Add()

        Dim rownum As Integer = dgv1.Rows.Count - 1

        ' A fixed height of 76 leaves room for thumbnails scaled to at most 64 pixels.
        dgv1.Rows(rownum).Height = 76

        ' Both Nothing and one-byte pData mean no picture and show the noimagew resource.
        If actualThumbInfos.pData Is Nothing Then
            dgv1.Item(0, rownum).Value = My.Resources.noimagew
        Else

            If actualThumbInfos.pData.Length = 1 Then

                dgv1.Item(0, rownum).Value = My.Resources.noimagew

            ElseIf actualThumbInfos.pData.Length = 4 Then
                If Chr(actualThumbInfos.pData(0)) = "n" And Chr(actualThumbInfos.pData(1)) = "e" And Chr(actualThumbInfos.pData(2)) = "e" And Chr(actualThumbInfos.pData(3)) = "d" Then
                    dgv1.Item(0, rownum).Value = My.Resources.need
                End If
            Else

                Dim tmpImg As System.Drawing.Image
                ' All other data is decoded as an image; bytes that are not a valid image make
                ' Image.FromStream throw, and nothing here catches it.
                Dim tmpMem As New System.IO.MemoryStream(actualThumbInfos.pData)
                tmpImg = Drawing.Image.FromStream(tmpMem)
                ' Larger images are scaled on white so the longer side becomes 64 with the aspect
                ' ratio kept: 128x96 gives 64x48 and 50x100 gives 32x64. The unscaled original is
                ' disposed afterwards.
                If tmpImg.Width > 64 Or tmpImg.Height > 64 Then
                    Dim tmpSrc As System.Drawing.Image = tmpImg
                    If tmpImg.Width > tmpImg.Height Then
                        tmpImg = ResizeImage(tmpImg, 64, CInt(tmpImg.Height / tmpImg.Width * 64), Color.White)
                    Else
                        tmpImg = ResizeImage(tmpImg, CInt(tmpImg.Width / tmpImg.Height * 64), 64, Color.White)
                    End If
                    tmpSrc.Dispose()

                End If
                If Not tmpImg Is Nothing Then
                    dgv1.Item(0, rownum).Value = tmpImg
                Else
                    dgv1.Item(0, rownum).Value = My.Resources.noimagew
                End If

            End If

        End If

        ' The row Tag carries ReportEntryID so the row can be tied back to its report entry.
        dgv1.Rows(rownum).Tag = actualThumbInfos.ReportEntryID
        dgv1.Item(1, rownum).Value = actualThumbInfos.sEntryKeyHex
        dgv1.Item(2, rownum).Value = actualThumbInfos.LastEntryName
        ' Comparing with Nothing tests for the DateTime default value set by branches that have no
        ' timestamp.
        If actualThumbInfos.LastModified <> Nothing Then
            dgv1.Item(3, rownum).Value = actualThumbInfos.LastModified
        Else
            dgv1.Item(3, rownum).Value = getResourceString("q3f")
        End If
        If actualThumbInfos.LastEntryExt <> "" Then
            dgv1.Item(4, rownum).Value = (actualThumbInfos.LastEntryExt)
        Else
            dgv1.Item(4, rownum).Value = getResourceString("q3f")
        End If
        If actualThumbInfos.pWidth = 0 Or actualThumbInfos.pHeight = 0 Then
            dgv1.Item(5, rownum).Value = getResourceString("q3f")
        Else
            dgv1.Item(5, rownum).Value = CStr(actualThumbInfos.pWidth) & " x " & CStr(actualThumbInfos.pHeight)
        End If
        ' The size is shown in hexadecimal with a 0x prefix, e.g. 4096 gives "0x1000".
        If actualThumbInfos.fileSize > 0 Then
            dgv1.Item(6, rownum).Value = "0x" & Hex(actualThumbInfos.fileSize)
        Else
            dgv1.Item(6, rownum).Value = getResourceString("q3f")
        End If

        If actualThumbInfos.AsWIDstring <> "" Then
            dgv1.Item(7, rownum).Value = (actualThumbInfos.AsWIDstring)
        Else
            dgv1.Item(7, rownum).Value = getResourceString("q3f")
        End If
        If actualThumbInfos.sHeaderChecksumHex <> "" Then
            dgv1.Item(8, rownum).Value = (actualThumbInfos.sHeaderChecksumHex)
        Else
            dgv1.Item(8, rownum).Value = getResourceString("q3f")
        End If

        If actualThumbInfos.ThumbCopynumberInReport <> "" Then
            dgv1.Item(10, rownum).Value = actualThumbInfos.ThumbCopynumberInReport
        Else
            dgv1.Item(10, rownum).Value = getResourceString("q3f")
        End If

    End Sub

    Private Sub LoadSettings()
        Dim regKey As RegistryKey
        ' Reads each preference from a writable current-user subkey, creating the subkey first
        ' when it is missing, and copies the value into its Pref field and form control. Absent
        ' values fall back to the defaults given to GetValue. Any exception, such as an
        ' unconvertible stored value, silently ends loading: later settings keep their previous
        ' values and the key is not closed.
        Dim currentUserKey As RegistryKey = My.Computer.Registry.CurrentUser
        regKey = currentUserKey.OpenSubKey(getResourceString("s5-<@+=1)pA56@FDDJ3w&U/DRKAS=olr"), True)
        If regKey Is Nothing Then
            ' CreateSubKey's result is closed at once and the key is reopened writable, so the
            ' rest of the method works on the same kind of handle as when it already existed.
            My.Computer.Registry.CurrentUser.CreateSubKey(getResourceString("s5-<@+=1)pA56@FDDJ3w&U/DRKAS=olr")).Close()
            regKey = currentUserKey.OpenSubKey(getResourceString("s5-<@+=1)pA56@FDDJ3w&U/DRKAS=olr"), True)
        End If
        Try
            PrefRef1 = CStr(regKey.GetValue(getResourceString("Oqso)!*dxzF"), getResourceString("")))
            txtPrefRef1.Text = PrefRef1
            PrefRef2 = CStr(regKey.GetValue(getResourceString("Oqso)!*dxzG"), getResourceString("")))
            txtPrefRef2.Text = PrefRef2
            PrefPreparedBy = CStr(regKey.GetValue(getResourceString("Oqso)!*b*y*"), My.User.Name.Substring(My.User.Name.LastIndexOf("\") + 1)))
            txtPrefPreparedBy.Text = PrefPreparedBy
            PrefSubject = CStr(regKey.GetValue(getResourceString("Oqso)!*e-v$"), ""))
            txtPrefSubject.Text = PrefSubject
            PrefShowZoom = CBool(regKey.GetValue(getResourceString("[qy'f!""!"), True))
            ' The zoom control is only enabled while zoom display is on.
            UDPres.Enabled = PrefShowZoom
            chkShowZoom.Checked = PrefShowZoom
            PrefZoomFactor = CDbl(regKey.GetValue(getResourceString("^tut"), 2.5))
            UDPres.Value = CDec(PrefZoomFactor)
            PrefShowScrolls = CBool(regKey.GetValue(getResourceString("^t!*bs(&$%-"), False))
            chkShowScrolls.Checked = PrefShowScrolls
            PrefShowTData = CBool(regKey.GetValue(getResourceString("ShowTData"), True))
            chkShowTData.Checked = PrefShowTData
            PrefShowComments = CBool(regKey.GetValue(getResourceString("ShowComments"), True))
            chkShowComments.Checked = PrefShowComments
            PrefLastPath = CStr(regKey.GetValue(getResourceString("LastPath"), ""))
            txtLastPath.Text = PrefLastPath
            ' Stored values 1, 2 and 3 select cache, documents or last path, and only 3 enables
            ' the path box; any other value is reset to 1.
            PrefOpenLocation = CInt(regKey.GetValue(getResourceString("InitialPath"), 1))
            If PrefOpenLocation = 1 Then
                radCache.Checked = True
                txtLastPath.Enabled = False
            ElseIf PrefOpenLocation = 2 Then
                radMyDocs.Checked = True
                txtLastPath.Enabled = False
            ElseIf PrefOpenLocation = 3 Then
                radLastPath.Checked = True
                txtLastPath.Enabled = True
            Else
                PrefOpenLocation = 1
                radCache.Checked = True
                txtLastPath.Enabled = False
            End If
            ' 1 and 2 select their radio buttons; every other value, including the default 3,
            ' becomes 3 with the ask option selected.
            PrefThumbsMode = CInt(regKey.GetValue(getResourceString("Zo""vl#"), 3))
            If PrefThumbsMode = 1 Then
                radThumbsStore.Checked = True
            ElseIf PrefThumbsMode = 2 Then
                radThumbsSeparate.Checked = True
            Else
                PrefThumbsMode = 3
                radThumbsAsk.Checked = True
            End If
            PrefLastSavePath = CStr(regKey.GetValue(getResourceString("Xn&(cr-xdv/$"), ""))
            txtLastSavePath.Text = PrefLastSavePath
            ' Uses the same 1/2/3 scheme as the open location, with any other value reset to 1.
            PrefSaveLocation = CInt(regKey.GetValue(getResourceString("SavePath"), 1))
            If PrefSaveLocation = 1 Then
                radSaveMyPictures.Checked = True
                txtLastSavePath.Enabled = False
            ElseIf PrefSaveLocation = 2 Then
                radSaveMyDocs.Checked = True
                txtLastSavePath.Enabled = False
            ElseIf PrefSaveLocation = 3 Then
                radLastSavePath.Checked = True
                txtLastSavePath.Enabled = True
            Else
                PrefSaveLocation = 1
                radSaveMyPictures.Checked = True
                txtLastSavePath.Enabled = False
            End If
            PrefAutoClose = CBool(regKey.GetValue(getResourceString("AutoClose"), False))
            chkAutoClose.Checked = PrefAutoClose
            PrefSearchFreespace = CBool(regKey.GetValue(getResourceString("bur)v![-!""1/!$'"), False))
            chkSearchFreespace.Checked = PrefSearchFreespace
            ' Closing happens only when every value was read without an exception.
            regKey.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SaveSettings()
        Dim regKey As RegistryKey
        ' Writes every Pref field plus LastRunInfo under the same subkey. When the subkey is
        ' missing it is created, and CreateSubKey returns a writable key. An exception stops
        ' writing at the failing value and is swallowed, leaving the key open.
        Dim currentUserKey As RegistryKey = My.Computer.Registry.CurrentUser
        regKey = currentUserKey.OpenSubKey(getResourceString("s5-<@+=1)pA56@FDDJ3w&U/DRKAS=olr"), True)
        If regKey Is Nothing Then
            regKey = My.Computer.Registry.CurrentUser.CreateSubKey(getResourceString("s5-<@+=1)pA56@FDDJ3w&U/DRKAS=olr"))
        End If
        Try
            ' A blank or whitespace-only reference is replaced by the resource default before
            ' storing.
            If Trim(PrefRef1) = "" Then
                PrefRef1 = getResourceString("")
            End If
            regKey.SetValue(getResourceString("Oqso)!*dxzF"), PrefRef1)
            If Trim(PrefRef2) = "" Then
                PrefRef2 = getResourceString("")
            End If
            regKey.SetValue(getResourceString("Oqso)!*dxzG"), PrefRef2)
            regKey.SetValue(getResourceString("Oqso)!*b*y*"), PrefPreparedBy)
            regKey.SetValue(getResourceString("Oqso)!*e-v$"), PrefSubject)
            ' SetValue stores Integer values as DWORD and Boolean or Double values as their string
            ' text; LoadSettings converts them back with CBool, CDbl and CInt.
            regKey.SetValue(getResourceString("[qy'f!""!"), PrefShowZoom)
            regKey.SetValue(getResourceString("^tut"), PrefZoomFactor)
            regKey.SetValue(getResourceString("^t!*bs(&$%-"), PrefShowScrolls)
            regKey.SetValue(getResourceString("ShowTData"), PrefShowTData)
            regKey.SetValue(getResourceString("ShowComments"), PrefShowComments)
            regKey.SetValue(getResourceString("LastPath"), PrefLastPath)
            regKey.SetValue(getResourceString("InitialPath"), PrefOpenLocation)
            regKey.SetValue(getResourceString("Zo""vl#"), PrefThumbsMode)
            regKey.SetValue(getResourceString("Xn&(cr-xdv/$"), PrefLastSavePath)
            regKey.SetValue(getResourceString("SavePath"), PrefSaveLocation)
            regKey.SetValue(getResourceString("AutoClose"), PrefAutoClose)
            regKey.SetValue(getResourceString("bur)v![-!""1/!$'"), PrefSearchFreespace)
            ' LastRunInfo is written here but is not among the values LoadSettings reads.
            regKey.SetValue(getResourceString("HxyNl%n"), LastRunInfo)
            regKey.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
