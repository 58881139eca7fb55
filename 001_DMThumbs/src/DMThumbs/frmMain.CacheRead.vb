' Reads the header and entry index of the open cache stream into _SizeCacheEntries, lists the
' entries in the details view, and builds pages of 64x64 thumbnails from either those entries or
' the thumbs-database rows. RdCacheInf is the entry point: it walks the file through
' TransferArray, a buffer of at most 64 KiB whose first byte sits at file offset
' _NextSearchByteLoc, and then sizes the pages and shows page 1. The two page builders share IL1
' and lvwCacheThumbs, clearing both before they fill them. When gRegistered is false, both
' builders use _ntNoThumb as the last row index that gets a real image, and later rows get a
' placeholder item.
Option Strict On
Option Explicit On

Imports System.IO

Namespace DMThumbs
Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' File offset of TransferArray(0), so the absolute position of an entry is _NextSearchByteLoc
    ''' + nxtAdd.
    ''' </summary>
    Dim _NextSearchByteLoc As Integer
    ''' <summary>
    ''' Parsed index entries in file order; grown in chunks of 64 while reading and trimmed
    ''' afterwards.
    ''' </summary>
    Dim _SizeCacheEntries() As stuCacheDirs
    ''' <summary>
    ''' Starts as the count stored in the header, then is replaced by the number of entries actually
    ''' parsed.
    ''' </summary>
    Dim _nSizeCacheEntries As Integer

    ''' <summary>
    ''' Number of parsed entries whose DataLength is positive, meaning they carry image data.
    ''' </summary>
    Dim _ntFoundSubDirs As Integer
    ''' <summary>
    ''' Last row index allowed a real thumbnail when gRegistered is false; 0 means no limit has been
    ''' found yet.
    ''' </summary>
    Dim _ntNoThumb As Integer


    Private Sub ClearSelectedCacheThumbs()
        'clear highlight of selected thumbnails
        Dim Lvi As ListViewItem
        For Each Lvi In lvwCacheThumbs.SelectedItems
            Lvi.Selected = False
        Next
        For Each Lvi In lvwCacheDetails.SelectedItems
            Lvi.Selected = False
        Next Lvi
    End Sub


    Private Sub ClearSelectedReportRows()
        'clear highlight from any selected exifs
        Dim dgvRow As DataGridViewRow

        For Each dgvRow In dgv1.Rows
            dgvRow.Selected = False
        Next
    End Sub

    Private Sub ClearSelectedReports()
        'clear highlight of selected report thumbs
        Dim lvi As ListViewItem
        For Each lvi In lvwReports.SelectedItems
            If lvi.Selected Then
                lvi.Selected = False
            End If
        Next lvi
    End Sub

    Private Sub ClrThumbLV()
        lvwCacheThumbs.Items.Clear()
        lvwCacheThumbs.LargeImageList = Nothing
        IL1.Images.Clear()
        ' Reading Handle creates the native image list before any image is added.
        Dim copyOnAdd As IntPtr = IL1.Handle ' the page builders dispose each image after adding it
        PopulateImagelist()
    End Sub

    ''' <summary>
    ''' Lays out the eight-column details view used for the cache index; RdCacheInf fills the first
    ''' four columns.
    ''' </summary>
    Private Sub ClrDetailLV()
        Dim mColl As ListView.ColumnHeaderCollection
        mColl = lvwCacheDetails.Columns
        mColl.Clear()
        mColl.Add(DecodeText("Mquo+UQ"), 120, HorizontalAlignment.Left)
        mColl.Add(DecodeText(""), 74, HorizontalAlignment.Center)
        mColl.Add(DecodeText("Hfzl"), 76, HorizontalAlignment.Center)
        mColl.Add(DecodeText("Xnsl"), 60, HorizontalAlignment.Center)
        mColl.Add(DecodeText(""), 64, HorizontalAlignment.Right)
        mColl.Add(DecodeText(""), 64, HorizontalAlignment.Right)
        mColl.Add(DecodeText("]r%yo.AEG"), 70, HorizontalAlignment.Right)
        mColl.Add(DecodeText("^s&zp/AADG"), 74, HorizontalAlignment.Right)
        mColl = Nothing
    End Sub

    ''' <summary>
    ''' Four-column details layout, with different widths from ClrDetailLV.
    ''' </summary>
    Private Sub ClrDetailLIM3LV()
        Dim mColl As ListView.ColumnHeaderCollection
        mColl = lvwCacheDetails.Columns
        mColl.Clear()
        mColl.Add(DecodeText("Mquo+UQ"), 140, HorizontalAlignment.Left)
        mColl.Add(DecodeText(""), 80, HorizontalAlignment.Center)
        mColl.Add(DecodeText(""), 180, HorizontalAlignment.Left)
        mColl.Add(DecodeText("`u(!r1ayz- 0"), 100, HorizontalAlignment.Right)
        mColl = Nothing
    End Sub

    ''' <summary>
    ''' Four-column details layout with a left-aligned first column.
    ''' </summary>
    Private Sub ClrDirLV()
        Dim mColl As ListView.ColumnHeaderCollection
        mColl = lvwCacheDetails.Columns
        mColl.Clear()
        mColl.Add(DecodeText(""), 60, HorizontalAlignment.Left)
        mColl.Add(DecodeText(""), 190, HorizontalAlignment.Left)
        mColl.Add(DecodeText(""), 160, HorizontalAlignment.Left)
        mColl.Add(DecodeText(""), 110, HorizontalAlignment.Right)
        mColl = Nothing
    End Sub

    ''' <summary>
    ''' Any failed signature or size check calls FileReadError and returns before the list or paging
    ''' is touched.
    ''' </summary>
    Private Sub RdCacheInf()
        ' get basic info from cache file: number of thumbs, number of dirs, etc
        Dim blRepeatRead As Boolean
        Dim blIsBigTable As Boolean
        Dim blReadOk As Boolean
        Dim ntTransferArraySize As Integer
        Dim ntHdrLen As Integer
        Dim ntThisIndexLen As Integer
        Dim nxtAdd As Integer
        Dim nPctDone As Integer

        _ntFoundSubDirs = 0
        _ntNoThumb = 0
        _NextSearchByteLoc = 0
        _StreamCacheFile.Seek(_NextSearchByteLoc, SeekOrigin.Begin)
        ' Loads the first 64 KiB, or the whole file if it is shorter, and shrinks the buffer to
        ' the bytes actually read.
        ReDim TransferArray(65535)
        ntTransferArraySize = _StreamCacheFile.Read(TransferArray, 0, 65536)
        If ntTransferArraySize < 65536 Then
            ReDim Preserve TransferArray(ntTransferArraySize - 1)
        End If
        ' The header fields read below reach byte 23, so a buffer of fewer than 24 bytes cannot
        ' hold them.
        If ntTransferArraySize < 24 Then FileReadError() : Exit Sub
        If (TransferArray(0) <> 67 Or TransferArray(1) <> 77 Or _
            TransferArray(2) <> 77 Or TransferArray(3) <> 77) _
            Then
            'doesn't start with header, bag out
            FileReadError()
            Exit Sub
        End If
        ' Byte 8 selects the thumbnail size, and any value above 3 maps to NoThumbType.
        If TransferArray(8) = 0 Then
            _CacheThumbType = enuDbThumbType.DbThumb32X32
        ElseIf TransferArray(8) = 1 Then
            _CacheThumbType = enuDbThumbType.DbThumb96X96
        ElseIf TransferArray(8) = 2 Then
            _CacheThumbType = enuDbThumbType.DbThumb256X256
        ElseIf TransferArray(8) = 3 Then
            _CacheThumbType = enuDbThumbType.DbThumb1024X1024
        Else
            _CacheThumbType = enuDbThumbType.NoThumbType
        End If

        nxtAdd = 4
        ' Little-endian 32-bit value with the top bit masked off, so it always fits a positive
        ' Integer; for example, bytes 18 00 00 00 give 24.
        ntHdrLen = TransferArray(nxtAdd) + TransferArray(nxtAdd + 1) * 256 +
            TransferArray(nxtAdd + 2) * 256 * 256 +
            (TransferArray(nxtAdd + 3) And &H7F) * 256 * 256 * 256
        ' The entry count is stored at offset 20 with the same encoding.
        _nSizeCacheEntries = TransferArray(nxtAdd + 16) + TransferArray(nxtAdd + 17) * 256 +
            TransferArray(nxtAdd + 18) * 256 * 256 +
            (TransferArray(nxtAdd + 19) And &H7F) * 256 * 256 * 256
        ' Skips the header, so nxtAdd now points at the first index entry.
        nxtAdd = nxtAdd + ntHdrLen
        If _nSizeCacheEntries = 0 Then Exit Sub
        ' Large tables of 200 or more entries show a progress label and bar while loading.
        If _nSizeCacheEntries >= 200 Then
            blIsBigTable = True
            lblLoadIndex.Text = DecodeText("")
            lblLoadIndex.Left = 178
            lblLoadIndex.Top = 18
            lblLoadIndex.Visible = True
            PB1Init(1)
            PB1.Value = 0
            PB1.Visible = True
        End If
        ReDim _SizeCacheEntries(63)
        lvwCacheDetails.BeginUpdate()
        Dim lvi As ListViewItem
        Dim ntArraySizeOld As Integer
        Dim nextAddRebased As Integer
        nextAddRebased = 0
        nPctDone = 0
        ' Continues while at least 56 bytes remain in the file beyond the current entry's absolute
        ' position.
        Do While (_NextSearchByteLoc + nxtAdd < (_StreamCacheFile.Length - 56))
            If TransferArray(nxtAdd) <> 67 Or TransferArray(nxtAdd + 1) <> 77 Or _
            TransferArray(nxtAdd + 2) <> 77 Or TransferArray(nxtAdd + 3) _
            <> 77 Then
                ' A bad signature after at least one parsed entry is treated as the end of the
                ' index; on the first entry it is a file error.
                If nextAddRebased <> 0 Then
                    Exit Do
                End If
                FileReadError()
                Exit Sub
            End If
            ' Length of this entry, which is used to advance nxtAdd to the next entry.
            ntThisIndexLen = TransferArray(nxtAdd + 4) + TransferArray(nxtAdd + 5) * 256 +
                TransferArray(nxtAdd + 6) * 256 * 256 +
                (TransferArray(nxtAdd + 7) And &H7F) * 256 * 256 * 256
            If nextAddRebased > _SizeCacheEntries.Length - 1 Then
                ReDim Preserve _SizeCacheEntries(_SizeCacheEntries.Length - 1 + 64)
            End If
            blRepeatRead = False
            ' If parsing fails at the current offset, the buffer is reloaded so this entry starts
            ' at offset 0 and parsing is tried once more; a second failure, or reaching the end of
            ' the file, stops the scan.
            Do
                blReadOk = RdCacheDirInf(TransferArray, nxtAdd, _NextSearchByteLoc, _SizeCacheEntries(nextAddRebased))
                If blReadOk Then
                    Exit Do
                End If
                If blRepeatRead Then
                    Exit Do
                End If
                _NextSearchByteLoc = _NextSearchByteLoc + nxtAdd
                If _NextSearchByteLoc >= (_StreamCacheFile.Length - 1) Then
                    Exit Do
                End If
                If (_StreamCacheFile.Length - _NextSearchByteLoc) < 65536 Then
                    ' The value is an upper bound index, so ReDim gives one more element than the
                    ' number; for example, 1000 bytes remaining gives index 999, which reads
                    ' exactly 1000 bytes.
                    ntArraySizeOld = CInt((_StreamCacheFile.Length - _NextSearchByteLoc - 1))
                Else
                    ntArraySizeOld = 65535
                End If
                nxtAdd = 0
                ReDim TransferArray(ntArraySizeOld)
                _StreamCacheFile.Seek(_NextSearchByteLoc, SeekOrigin.Begin)
                _StreamCacheFile.Read(TransferArray, 0, ntArraySizeOld + 1)
                blRepeatRead = True
            Loop
            If Not blReadOk Then
                Exit Do
            End If

            lvi = New ListViewItem
            ' A zero hash is shown as sixteen zeros rather than the single "0" that Hex returns.
            If _SizeCacheEntries(nextAddRebased).Hash <> 0 Then
                lvi = lvwCacheDetails.Items.Add(Hex(_SizeCacheEntries(nextAddRebased).Hash), _
                    "K" & nextAddRebased)
            Else
                lvi = lvwCacheDetails.Items.Add("0000000000000000", _
                    "K" & nextAddRebased)
            End If
            ' Entries with data are counted in _ntFoundSubDirs, which drives the limit below.
            If _SizeCacheEntries(nextAddRebased).DataLength > 0 Then
                lvi.SubItems.Add(DecodeText("\ix"))
                _ntFoundSubDirs = _ntFoundSubDirs + 1
            Else
                lvi.SubItems.Add(DecodeText("Pr"))
            End If
            ' When gRegistered is false, the limit is fixed at the index of the fifth entry with
            ' data; for example, if data is found at indices 0, 2, 3, 5 and 6, then _ntNoThumb
            ' becomes 6.
            If Not (gRegistered) Then
                If _ntNoThumb = 0 Then
                    If _ntFoundSubDirs >= (5) Then
                        _ntNoThumb = nextAddRebased
                    End If
                End If
            End If
            If _SizeCacheEntries(nextAddRebased).Identifier <> "" Then
                lvi.SubItems.Add(_SizeCacheEntries(nextAddRebased).Identifier)
            Else
                lvi.SubItems.Add("-")
            End If
            If _SizeCacheEntries(nextAddRebased).DataStart > 0 Then
                lvi.SubItems.Add("0x" & Hex(_SizeCacheEntries(nextAddRebased).DataStart))
            Else
                lvi.SubItems.Add(DecodeText("q3f"))
            End If
            nextAddRebased = nextAddRebased + 1
            ' Advances past this entry; the absolute position stays _NextSearchByteLoc + nxtAdd.
            nxtAdd = nxtAdd + ntThisIndexLen
            If blIsBigTable Then
                ' The position is multiplied in Long so that *100 cannot overflow; for example,
                ' 3,000,000 of 10,000,000 bytes gives 30, and the bar only moves when the
                ' percentage rises.
                If (Int(CLng(_NextSearchByteLoc + nxtAdd) * 100 / _StreamCacheFile.Length) > nPctDone) Then
                    nPctDone = CInt(Int(CLng(_NextSearchByteLoc + nxtAdd) * 100 / _StreamCacheFile.Length))
                    If nPctDone < PB1.Maximum Then
                        PB1.Value = nPctDone
                    Else
                        PB1.Value = PB1.Maximum
                    End If
                End If
            End If

            ' If the next entry may not have 56 bytes left in the buffer, the buffer is rebased so
            ' that the next entry starts at offset 0.
            If (nxtAdd + 56) > (TransferArray.Length - 1) Then
                _NextSearchByteLoc = _NextSearchByteLoc + nxtAdd
                If _NextSearchByteLoc >= (_StreamCacheFile.Length - 1) Then
                    Exit Do
                End If
                If (_StreamCacheFile.Length - _NextSearchByteLoc) < 65536 Then
                    ntArraySizeOld = CInt((_StreamCacheFile.Length - _NextSearchByteLoc - 1))
                Else
                    ntArraySizeOld = 65535
                End If
                nxtAdd = 0
                ReDim TransferArray(ntArraySizeOld)
                _StreamCacheFile.Seek(_NextSearchByteLoc, SeekOrigin.Begin)
                _StreamCacheFile.Read(TransferArray, 0, ntArraySizeOld + 1)
            End If
        Loop

        lvwCacheDetails.EndUpdate()
        ' Paging uses the parsed count, so a header count that disagrees with the actual data is
        ' overridden.
        If _nSizeCacheEntries <> nextAddRebased Then _nSizeCacheEntries = nextAddRebased
        ReDim Preserve _SizeCacheEntries(nextAddRebased)
        ' Paging, selection reset, page 1 display, zoom reset and stats all run only after the
        ' whole index has been read.
        CalculatePageCount2()
        LastSelectedIndex = -1
        ShowPage(1)
        zoomValue = 1
        SetZoomButtons()
        CkCmds()
        ShowCacheStats()

        If blIsBigTable Then
            lblLoadIndex.Visible = False
            PB1.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Fills lvwCacheThumbs with one page of the cache index and returns False without changing the
    ''' view when entry 0 has a zero hash.
    ''' </summary>
    Private Function RdCacheThumbInfo(ByVal pageNo As Integer) As Boolean
        Dim ntSelectedIndex As Integer
        Dim iRowCtr As Integer

        If _SizeCacheEntries(0).Hash = 0 Then
            Return False
        End If
        ClrThumbLV()
        lvwCacheThumbs.LargeImageList = IL1


        ' Page numbers past the last page are clamped to the last page.
        If pageNo > _MaxThumbsPageNumber Then pageNo = _MaxThumbsPageNumber
        Dim IndexFrom As Integer
        Dim IndexTo As Integer
        ' The row range is zero-based; for example, with 20 per page, page 3 covers 40 to 59, and
        ' with 45 entries the last page is shortened to 45 mod 20 = 5 rows, 40 to 44.
        IndexFrom = ((pageNo - 1) * ThumbsPerPage)
        IndexTo = IndexFrom + ThumbsPerPage - 1
        If pageNo = _MaxThumbsPageNumber Then
            If _nSizeCacheEntries Mod ThumbsPerPage <> 0 Then IndexTo = IndexFrom + _nSizeCacheEntries Mod ThumbsPerPage - 1
        End If

        Dim Img As Image
        Dim Img32 As Image
        Dim lvi As ListViewItem
        Dim nTempnum As Integer
        If Not (gRegistered) Then
            ' When no fifth data entry was found, the limit defaults to index 4.
            If _ntNoThumb = 0 Then _ntNoThumb = 4
        End If
        For iRowCtr = IndexFrom To IndexTo
            ' Rows past the limit get the "need" image key and Tag "NEED" instead of loading their
            ' data.
            If (Not (gRegistered) And iRowCtr > _ntNoThumb) Then
                lvi = New ListViewItem
                lvi.Text = _SizeCacheEntries(iRowCtr).Identifier
                lvi.ImageKey = "need"
                lvi.Tag = "NEED"
                lvwCacheThumbs.Items.Add(lvi)
                lvi = Nothing
            ElseIf _SizeCacheEntries(iRowCtr).DataLength > 0 Then
                Img = RdCacheDirImg("", _SizeCacheEntries(iRowCtr).DataStart,
                                                  _SizeCacheEntries(iRowCtr).DataLength,
                                                  _StreamCacheFile)
                ' The image is scaled to 64x64 on white and stored under the same "th" & index key
                ' that the list item uses as its image key.
                Img32 = ResizeImage(Img, 64, 64, Color.White)
                IL1.Images.Add("th" & iRowCtr, Img32)
                Img32.Dispose()

                'Add a New Item to The ListView
                lvi = lvwCacheThumbs.Items.Add("th" & iRowCtr,
                    _SizeCacheEntries(iRowCtr).Identifier, ("th" & iRowCtr))

                If _CacheThumbType = enuDbThumbType.DbThumb32X32 Then
                    lvi.Tag = "32"
                ElseIf _CacheThumbType = enuDbThumbType.DbThumb96X96 Then
                    lvi.Tag = "96"
                ElseIf _CacheThumbType = enuDbThumbType.DbThumb256X256 Then
                    lvi.Tag = "256"
                ElseIf _CacheThumbType = enuDbThumbType.DbThumb1024X1024 Then
                    lvi.Tag = "1024"
                End If

                ' While a report source file is set and the create-report button is disabled, each
                ' thumbnail opens the database and is drawn red if its hash is found in the
                ' matching report.
                If gFileReport.LibSourceFileName <> "" Then
                    If Not (btnCreateReport.Enabled) Then
                        Dim bTemp As Boolean
                        Dim store As New clsDatabase
                        Dim sTestPath As String
                        Dim thumbLookup As clsDatabase.ThumbLookupResult = Nothing

                        ' The database path is the reverse of the string that GetReversedStoreKey
                        ' returns.
                        sTestPath = GetReversedStoreKey()
                        sTestPath = ReverseString(sTestPath)

                        bTemp = store.bOpenMDBconnect(sTestPath)
                        If bTemp Then
                            bTemp = store.FindThumbInReport(Hex(_SizeCacheEntries(iRowCtr).Hash), 0, gFileReport.MatchReportId, nTempnum, False, thumbLookup)
                            If bTemp Then
                                lvi.ForeColor = Color.Red
                            End If
                        End If
                        store.CloseMDBFile()
                    End If
                End If
                Img.Dispose()
                lvi = Nothing

            Else
                ' Entries with no data get Tag "NO" and no image is read.
                lvi = New ListViewItem
                lvi.Text = _SizeCacheEntries(iRowCtr).Identifier
                lvi.ImageKey = DecodeText("")
                lvi.Tag = "NO"
                lvwCacheThumbs.Items.Add(lvi)
                lvi = Nothing

            End If
        Next iRowCtr
        ' Reselects the remembered item only if its index exists on this page.
        If LastSelectedIndex <> -1 Then
            ntSelectedIndex = getCacheSelectedIndex()
            If (Not (ntSelectedIndex = -1) And ntSelectedIndex < lvwCacheThumbs.Items.Count) Then
                lvwCacheThumbs.Items(ntSelectedIndex).Selected = True
                lvwCacheThumbs.Select()
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same paging as RdCacheThumbInfo, but over _AllThumbsDbRows, m_CachePageCount and
    ''' ThumbsDbEntryCount, with images built by CreateThumbnail.
    ''' </summary>
    Private Function FillThumbsDbPage(ByVal pageNo As Integer) As Boolean
        Dim ntSelectedIndex As Integer
        Dim iRowCtr As Integer

        ClrThumbLV()
        lvwCacheThumbs.LargeImageList = IL1


        If pageNo > m_CachePageCount Then pageNo = m_CachePageCount
        Dim IndexFrom As Integer
        Dim IndexTo As Integer
        IndexFrom = ((pageNo - 1) * ThumbsPerPage)
        IndexTo = IndexFrom + ThumbsPerPage - 1
        If pageNo = m_CachePageCount Then
            If ThumbsDbEntryCount Mod ThumbsPerPage <> 0 Then IndexTo = IndexFrom + ThumbsDbEntryCount Mod ThumbsPerPage - 1
        End If

        Dim Img As Image
        Dim Img32 As Image
        Dim lvi As ListViewItem
        Dim nTempnum As Integer
        ' The limit starts at 5 and rises by one for each empty row when gRegistered is false, so
        ' empty rows do not use up the allowed images; only page 1 can show real images in that
        ' case.
        _ntNoThumb = 5
        For iRowCtr = IndexFrom To IndexTo
            If _AllThumbsDbRows(iRowCtr).DataSize > 0 Then
                If Not (gRegistered) And (pageNo > 1 Or iRowCtr > _ntNoThumb) Then
                    lvi = New ListViewItem
                    lvi.Text = _AllThumbsDbRows(iRowCtr).sNameInTag
                    lvi.ImageKey = DecodeText("rjkk")
                    lvi.Tag = DecodeText("RJKK")
                    lvwCacheThumbs.Items.Add(lvi)
                    lvi = Nothing
                Else
                    ' CreateThumbnail takes a one-based row number, hence iRowCtr + 1.
                    Img = CreateThumbnail(iRowCtr + 1)
                    If Img Is Nothing Then
                        ' If no image can be built, the item gets Tag "XX" and no IL1 entry.
                        lvi = lvwCacheThumbs.Items.Add("th" & iRowCtr,
                            _AllThumbsDbRows(iRowCtr).sNameInTag, DecodeText(""))
                        lvi.Tag = "XX"
                    Else
                        Img32 = ResizeImage(Img, 64, 64, Color.White)
                        IL1.Images.Add("th" & iRowCtr, Img32)

                        'Add a New Item to The ListView
                        lvi = lvwCacheThumbs.Items.Add("th" & iRowCtr,
                            _AllThumbsDbRows(iRowCtr).sNameInTag, ("th" & iRowCtr))

                        If gFileReport.LibSourceFileName <> "" Then
                            If Not (btnCreateReport.Enabled) Then
                                Dim bTemp As Boolean
                                Dim store As New clsDatabase
                                Dim sTestPath As String
                                Dim thumbLookup As clsDatabase.ThumbLookupResult = Nothing

                                sTestPath = GetReversedStoreKey()
                                sTestPath = ReverseString(sTestPath)

                                bTemp = store.bOpenMDBconnect(sTestPath)
                                If bTemp Then
                                    ' Rows here are looked up in the report by their row index as
                                    ' text rather than by a hash.
                                    bTemp = store.FindThumbInReport(CStr(iRowCtr), 0, gFileReport.MatchReportId, nTempnum, False, thumbLookup)
                                    If bTemp Then
                                        lvi.ForeColor = Color.Red
                                    End If
                                End If
                                store.CloseMDBFile()
                            End If
                        End If
                        Img.Dispose()
                        Img32.Dispose()
                    End If
                End If
            Else
                lvi = New ListViewItem
                lvi.Text = _AllThumbsDbRows(iRowCtr).sNameInTag
                lvi.ImageKey = DecodeText("")
                lvi.Tag = "NO"
                lvwCacheThumbs.Items.Add(lvi)
                lvi = Nothing
                If Not (gRegistered) Then
                    _ntNoThumb = _ntNoThumb + 1
                End If
            End If
            ' For streams over 7 MiB (7 x 1,048,576 bytes), the view is repainted after each row
            ' that can show an image, so the page appears while it builds.
            If _StreamCacheFile.Length > 7340032 AndAlso (gRegistered Or Not (gRegistered) And pageNo = 1 And iRowCtr <= _ntNoThumb) Then
                lvwCacheThumbs.Refresh()
            End If
        Next iRowCtr
        ' Restores the remembered selection in the same way as RdCacheThumbInfo.
        If LastSelectedIndex <> -1 Then
            ntSelectedIndex = getCacheSelectedIndex()
            If (Not (ntSelectedIndex = -1) And ntSelectedIndex < lvwCacheThumbs.Items.Count) Then
                lvwCacheThumbs.Items(ntSelectedIndex).Selected = True
                lvwCacheThumbs.Select()
            End If
        End If
        Return True
    End Function

End Class
End Namespace
