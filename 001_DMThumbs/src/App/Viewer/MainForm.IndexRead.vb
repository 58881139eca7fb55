' Loads two kinds of archive into the form's entries list and marks matching result rows.
' PopulateFileList runs Helpers' readers in a fixed order: header, allocation table, extended
' table, directory, short table, then catalog. It then turns each used directory entry into a row
' in _entries2, using FindEntryIndex, RenumberEntries and FindSlotIndex to match numeric entry
' names with Helpers.NameEntries. ReadFileTable instead parses a flat index of 40-byte records
' from _fileStream into _entries, refilling Helpers.ReadBuffer in blocks of up to 4096 bytes. Both
' loaders share _fileStream, the progress bar, the status label and page/zoom state, and call
' ClearState when they give up.
Imports System.Text
Imports System.IO


Namespace App.Viewer
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
#Region "Methods"
    ''' <summary>
    ''' Colours rows of _resultsListView red when ArchiveReader.FindRecord finds them in the
    ''' database named by the reversed key text. The lookup key depends on _loadMode: the row index
    ''' as text for Protected, the hex EntryHash from _entries for Standard, and from
    ''' _secondaryEntries otherwise. Those arrays therefore need at least as many elements as there
    ''' are result rows. Rows are only checked while _scanButton is disabled, and the test runs per
    ''' row, so enabling the button partway through leaves the remaining rows unchecked.
    ''' </summary>
    Private Sub ColorizeListItems()
        Dim I As Integer
        Dim intRetVal As Integer
        Dim blnRetVal As Boolean
        Dim p As ArchiveReader
        Dim thTemp As ArchiveReader.ActivationInfo
        If _loadMode = ArchiveKind.[Protected] Then
            If _resultsListView.Items.Count > 0 Then
                For I = 0 To _resultsListView.Items.Count - 1
                    If _scanButton.Enabled = False Then
                        p = New ArchiveReader
                        thTemp = Nothing
                        Dim strDB As String = GetKeyText()
                        ' The text from GetKeyText is reversed before it is used as the database
                        ' path; a new reader is opened for every row.
                        strDB = ReverseString(strDB)
                        blnRetVal = p.OpenDatabase(strDB)
                        ' FindRecord only runs when the open succeeded, and its result alone
                        ' decides the colour.
                        If blnRetVal = True Then blnRetVal = p.FindRecord(CStr(I), 0, Helpers.CurrentTarget.Primary, intRetVal, 0, thTemp)
                        If blnRetVal = True Then _resultsListView.Items.Item(I).ForeColor = System.Drawing.Color.Red
                        ' Closed on every row, found or not, so each iteration starts with a fresh
                        ' reader.
                        p.CloseDatabase()
                    End If
                Next
            End If
        ElseIf _loadMode = ArchiveKind.Standard Then
            If _resultsListView.Items.Count > 0 Then
                For I = 0 To _resultsListView.Items.Count - 1
                    If _scanButton.Enabled = False Then
                        Dim p2 As ArchiveReader = New ArchiveReader
                        Dim thTemp2 As ArchiveReader.ActivationInfo = Nothing
                        Dim strDB As String = GetKeyText()
                        strDB = ReverseString(strDB)
                        blnRetVal = p2.OpenDatabase(strDB)
                        ' Standard mode keys on the 64-bit entry hash as Hex renders it: uppercase
                        ' with no leading zeros, e.g. 255 gives FF.
                        If blnRetVal = True Then blnRetVal = p2.FindRecord(Hex(_entries(I).EntryHash), 0, Helpers.CurrentTarget.Primary, intRetVal, 0, thTemp2)
                        If blnRetVal = True Then _resultsListView.Items.Item(I).ForeColor = System.Drawing.Color.Red
                        p2.CloseDatabase()
                    End If
                Next
            End If
        Else
            If _resultsListView.Items.Count > 0 Then
                For I = 0 To _resultsListView.Items.Count - 1
                    If _scanButton.Enabled = False Then
                        Dim p2 As ArchiveReader = New ArchiveReader
                        Dim thTemp2 As ArchiveReader.ActivationInfo = Nothing
                        Dim strDB As String = GetKeyText()
                        strDB = ReverseString(strDB)
                        blnRetVal = p2.OpenDatabase(strDB)
                        ' Same lookup as the Standard branch, but keyed on the hashes in
                        ' _secondaryEntries.
                        If blnRetVal = True Then blnRetVal = p2.FindRecord(Hex(_secondaryEntries(I).EntryHash), 0, Helpers.CurrentTarget.Primary, intRetVal, 0, thTemp2)
                        If blnRetVal = True Then _resultsListView.Items.Item(I).ForeColor = System.Drawing.Color.Red
                        p2.CloseDatabase()
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Formats each byte with the format string from Helpers.DecryptString, joins the results and
    ''' lower-cases the whole string. An empty array yields an empty string.
    ''' </summary>
    Private Function BytesToHex(ByVal arrInput() As Byte) As String
        Dim sOutput As New StringBuilder(arrInput.Length)
        Dim I As Integer
        For I = 0 To arrInput.Length - 1
            sOutput.Append(arrInput(I).ToString(Helpers.DecryptString("Z5")))
        Next
        Return sOutput.ToString().ToLower
    End Function
    ''' <summary>
    ''' Converts text to bytes using each character's Asc code. With fUnicode each character takes
    ''' two bytes, the code in the even byte and zero in the odd one, so "AB" gives 65, 0, 66, 0.
    ''' Otherwise each character takes one byte. An empty string returns Nothing rather than an
    ''' empty array, so callers must test for it.
    ''' </summary>
    Private Function StringToBytes(ByVal szString As String, ByVal fUnicode As Boolean) As Byte()
        Dim szResult() As Byte
        Dim I As Integer
        If szString.Length = 0 Then Return Nothing
        If fUnicode = True Then
            ReDim szResult((szString.Length * 2) - 1)
            For I = 0 To szResult.Length - 1
                If I Mod 2 = 0 Then
                    ' Odd indices are never assigned and keep the zero that a new Byte array
                    ' starts with.
                    szResult(I) = CByte(Asc(szString.Substring(I \ 2, 1)))
                End If
            Next
        Else
            ReDim szResult(szString.Length - 1)
            For I = 0 To szResult.Length - 1
                szResult(I) = CByte(Asc(szString.Substring(I, 1)))
            Next
        End If
        Return szResult
    End Function
    ''' <summary>
    ''' Reads the archive behind _fileStream into _entries2 and _entriesListView, one row per used
    ''' directory entry, then shows the first page. Any failed structural read or inconsistent
    ''' numbering shows an error, calls ClearState and abandons the load.
    ''' </summary>
    Private Sub PopulateFileList()
        Dim blnRetVal As Boolean
        ' Counters and shared Helpers tables are reset first, so data from a previously loaded
        ' file cannot mix into this load.
        _emptySlotCount = 0
        _firstLoadedIndex = 0
        Helpers.DirectoryEntryCount = 0
        Helpers.NameEntryCount = 0
        ReDim Helpers.SectorTable(0)
        ReDim Helpers.NameEntries(0)
        ReDim Helpers.ArchiveEntries(0)
        Dim blnBar As Boolean
        ' The status label and progress bar are shown only for files of at least 512000 bytes;
        ' blnBar gates every later progress update.
        If _fileStream.Length >= 512000 Then
            blnBar = True
            _statusLabel.Text = Helpers.DecryptString("Y""ptz%z4Xwz%#")
            _statusLabel.Left = 178
            _statusLabel.Top = 18
            _statusLabel.Visible = True
            PositionPopup(1)
            _loadProgressBar.Value = 0
            _loadProgressBar.Visible = True
            _statusLabel.Refresh()
            _loadProgressBar.Refresh()
        End If
        ' Each reader works on what the earlier ones stored in Helpers, so the order matters.
        ' Failed header, allocation table, directory or short table reads end the load. The
        ' results of ReadExtendedTable and ReadCatalog are not checked.
        blnRetVal = Helpers.ReadHeader(_fileStream)
        If blnRetVal = False Then Helpers.ShowMessage(Helpers.DecryptString(".CAOCZWBU^ESaLZ[Y]gY]PTZ`ZoYWkYt`mkjyshf""imqk'pnkoq$<"), Helpers.DecryptString("S]1f .'x/8^1204"), Me.Handle, Helpers.DecryptString("Ptxr.T'(&*")) : ClearState() : Exit Sub
        blnRetVal = Helpers.ReadAllocationTable(_fileStream)
        If blnRetVal = False Then Helpers.ShowMessage(Helpers.DecryptString("7LJXLc`K^gN\jUcdbfpbfY]cicxrge!Odwyky(\on%!%/Q""#'wv/%,,:o""$/)N"), Helpers.DecryptString("S]1f .'x/8^1204"), Me.Handle, Helpers.DecryptString("Ptxr.T'(&*")) : ClearState() : Exit Sub
        If blnBar = True Then _loadProgressBar.Value = 8 : _loadProgressBar.Refresh()
        Helpers.ReadExtendedTable(_fileStream)
        If blnBar = True Then _loadProgressBar.Value = 15 : _loadProgressBar.Refresh()
        blnRetVal = Helpers.ReadDirectory(_fileStream)
        If blnRetVal = False Then Helpers.ShowMessage(Helpers.DecryptString("6KIWKb_J]fM[iTbcaeoaeX\bhbwqfd Tjrvy&Zml#z#-O !%ut-#**8m ""-'L"), Helpers.DecryptString("S]1f .'x/8^1204"), Me.Handle, Helpers.DecryptString("Ptxr.T'(&*")) : ClearState() : Exit Sub
        If blnBar = True Then _loadProgressBar.Value = 20 : _loadProgressBar.Refresh()
        blnRetVal = Helpers.ReadShortTable(_fileStream)
        If blnRetVal = False Then Helpers.ShowMessage(Helpers.DecryptString(",A?MAXU@S\CQ_JXYW[eW[NRX^Xmg\Zq;ak_^plpx tvuyhz!zn8"), Helpers.DecryptString("S]1f .'x/8^1204"), Me.Handle, Helpers.DecryptString("Ptxr.T'(&*")) : ClearState() : Exit Sub
        If blnBar = True Then _loadProgressBar.Value = 25 : _loadProgressBar.Refresh()
        Helpers.ReadCatalog(_fileStream)
        If blnBar = True Then _loadProgressBar.Value = 30 : _loadProgressBar.Refresh()
        ' Starts from the directory count but is replaced by the number of rows actually added
        ' once the loop ends.
        _singleEntryCount = Helpers.DirectoryEntryCount
        ' _entries2 grows in steps of 64 slots as rows are added and is trimmed after the loop.
        ReDim _entries2(63)
        _entriesListView.BeginUpdate()
        Dim lngOffset As Integer
        Dim I As Integer
        Dim intSize As Integer
        Dim intLastPercent As Integer
        Dim lstItem As System.Windows.Forms.ListViewItem
        Dim intCounter As Integer = 0
        ' Snapshot of the directory names, taken before RenumberEntries can rewrite the names in
        ' Helpers.ArchiveEntries, so fallback names shown below are the originals.
        Dim strItems(UBound(Helpers.ArchiveEntries)) As String
        For I = 0 To UBound(strItems)
            strItems(I) = Helpers.ArchiveEntries(I).Name
        Next
        For I = 0 To Helpers.ArchiveEntries.Length - 1
            If intCounter > _entries2.Length - 1 Then ReDim Preserve _entries2(_entries2.Length - 1 + 64)
            ' Progress is 30 plus the share of entries processed, which passes 100 near the end.
            ' For example, with 10 entries the fifth gives 30 + 5*100/10 = 80. Values at or above
            ' Maximum are clamped, and DoEvents lets the bar repaint during long loads.
            If blnBar = True AndAlso Int(30 + (I + 1) * 100 / Helpers.ArchiveEntries.Length) > intLastPercent Then
                intLastPercent = CInt(30 + (I + 1) * 100 / Helpers.ArchiveEntries.Length)
                If intLastPercent < _loadProgressBar.Maximum Then
                    _loadProgressBar.Value = intLastPercent
                Else
                    _loadProgressBar.Value = _loadProgressBar.Maximum
                End If
                My.Application.DoEvents()
            End If
            ' Only used entries whose type is not 5 become rows; a type-5 entry only supplies
            ' _rootModified.
            If Helpers.ArchiveEntries(I).EntryType <> 5 And Helpers.ArchiveEntries(I).IsUnused = False Then
                _entries2(intCounter).StartSector = Helpers.ArchiveEntries(I).StartSector
                _entries2(intCounter).Size = Helpers.ArchiveEntries(I).Size
                _entries2(intCounter).Created = Helpers.ArchiveEntries(I).Created
                _entries2(intCounter).Modified = Helpers.ArchiveEntries(I).Modified
                ' Until renumbering has happened, and only for the first 100 rows, the entry whose
                ' numeric name equals the 1-based row number must be the entry at index I. A
                ' missing or out-of-place entry aborts the load. Once RenumberEntries has run,
                ' _renumbered is True and the check is skipped for the rest of the loop.
                If _renumbered = False And intCounter < 100 Then
                    lngOffset = FindEntryIndex(intCounter + 1)
                    If lngOffset = -1 Then Helpers.ShowMessage(Helpers.DecryptString("-B@NBYVAT]DR`KYZX\fX\OSY_YnH]kdZl(_^xbhrfewsw$'lj#l:"), Helpers.DecryptString("S]1f .'x/8^1204"), Me.Handle, Helpers.DecryptString("Ptxr.T'(&*")) : ClearState() : Exit Sub
                    If lngOffset <> I Then Helpers.ShowMessage(Helpers.DecryptString("-B@NBYVAT]DR`KYZX\fX\OSY_YnH]kdZl(_^xbhrfewsw$'lj#l:"), Helpers.DecryptString("S]1f .'x/8^1204"), Me.Handle, Helpers.DecryptString("Ptxr.T'(&*")) : ClearState() : Exit Sub
                End If
                ' Looks for a name entry whose Position matches the row number; on a hit, its name
                ' and timestamp replace the directory name.
                intSize = FindSlotIndex(intCounter + 1)
                If intSize <> -1 Then
                    _entries2(intCounter).Name = Helpers.NameEntries(intSize).Name
                    _entries2(intCounter).Timestamp = Helpers.NameEntries(intSize).Timestamp
                Else
                    ' Without a name entry the original directory name is shown, and names
                    ' containing the marker text get their timestamp read from the entry's own
                    ' data.
                    _entries2(intCounter).Name = strItems(I)
                    If strItems(I).Contains(Helpers.DecryptString("`")) = True Then
                        Dim lngOffsets() As Integer
                        Helpers.GetSectorChain(Helpers.ArchiveEntries(I).StartSector, False, lngOffsets)
                        If lngOffsets IsNot Nothing Then
                            If lngOffsets.Length > 0 Then
                                ' Byte offset of the entry's first sector is sector size times
                                ' start sector plus 512, e.g. 512-byte sectors and start sector 3
                                ' give 2048.
                                Dim intOffset As Integer = (Helpers.Header.SectorSize * Helpers.ArchiveEntries(I).StartSector) + 512
                                Dim tmpArray(25) As Byte
                                Try
                                    _fileStream.Seek(intOffset, SeekOrigin.Begin)
                                    _fileStream.Read(tmpArray, 0, 25)
                                    ' Only a block whose first byte is 24 is used. Bytes 16 to 23
                                    ' are read as a FILETIME, converted to UTC and kept only if
                                    ' the year is after 1970. Any read or conversion failure
                                    ' leaves the timestamp unset.
                                    If tmpArray(0) = 24 Then
                                        Dim y As Long = BitConverter.ToInt64(tmpArray, 16)
                                        Dim dateTemp As Date = DateTime.FromFileTime(y).ToUniversalTime
                                        If dateTemp.Year > 1970 Then
                                            Try
                                                _entries2(intCounter).Timestamp = dateTemp
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End If
                lstItem = New System.Windows.Forms.ListViewItem
                lstItem.Text = intCounter + 1
                lstItem.SubItems.Add(_entries2(intCounter).Name)
                ' Timestamps in 1970 or earlier, including the default Date, show a placeholder
                ' instead.
                If _entries2(intCounter).Timestamp.Year > 1970 Then
                    lstItem.SubItems.Add(_entries2(intCounter).Timestamp.ToShortDateString & Helpers.DecryptString("!") & _entries2(intCounter).Timestamp.ToShortTimeString)
                Else
                    lstItem.SubItems.Add(Helpers.DecryptString("."))
                End If
                ' Size is shown with digit grouping, no decimals and a fixed suffix.
                lstItem.SubItems.Add(FormatNumber(_entries2(intCounter).Size, 0, TriState.False, TriState.False, TriState.True) & Helpers.DecryptString("'j'#p$-"))
                _entriesListView.Items.Add(lstItem)
                intCounter += 1
            ElseIf Helpers.ArchiveEntries(I).EntryType = 5 Then
                _rootModified = Helpers.ArchiveEntries(I).Modified
            End If
        Next
        If _singleEntryCount <> intCounter Then _singleEntryCount = intCounter
        ' _entries2 is cut back to upper bound intCounter, one element past the last filled row.
        ReDim Preserve _entries2(intCounter)
        UpdatePageCountO()
        Helpers.SelectedIndex = -1
        ShowPage(1)
        _entriesListView.EndUpdate()
        _zoomFactor = 1
        UpdateZoomButtons2()
        UpdateZoomButtons()
        ShowItemInfo()
        ' NameEntries and the name snapshot are only needed during the load and are released here.
        ReDim Helpers.NameEntries(0)
        ReDim strItems(0)
        If blnBar = True Then _statusLabel.Visible = False : _loadProgressBar.Visible = False
    End Sub
    ''' <summary>
    ''' Returns the index of the first directory entry whose name's Val equals ThumbPos, or -1. When
    ''' the first scan misses, RenumberEntries rewrites the names and the scan is repeated once via
    ''' label 1; blnStarted prevents further retries. On a second miss RenumberEntries runs again
    ''' before -1 is returned. A ThumbPos of -1 returns at once without renumbering.
    ''' </summary>
    Private Function FindEntryIndex(ByVal ThumbPos As Integer) As Integer
        Dim I As Integer
        Dim blnStarted As Boolean
        If ThumbPos = -1 Then Return -1
1:      For I = 0 To UBound(Helpers.ArchiveEntries)
            If Val(Helpers.ArchiveEntries(I).Name) = ThumbPos Then Return I
        Next
        RenumberEntries()
        If blnStarted = False Then blnStarted = True : GoTo 1
        Return -1
    End Function
    ''' <summary>
    ''' Rewrites positive numeric entry names so they count 1, 2, 3 in array order. If every
    ''' positive name is a multiple of 10, all are divided by 10 and DecodeBitmaps is set; when the
    ''' result already counts up from 1 without gaps, e.g. 10, 20, 30 becoming 1, 2, 3, it stops
    ''' there. Otherwise, e.g. 10, 20, 40 giving 1, 2, 4, or names 1 and 3, positive names are
    ''' reassigned in array order. Names whose Val is not positive are left alone, and _renumbered
    ''' ends True either way.
    ''' </summary>
    Private Sub RenumberEntries()
        Dim I As Integer
        Dim blnRetVal As Boolean
        Dim intStartsWith As Integer
        Dim intCurVal As Integer
        Dim intMax As Integer = UBound(Helpers.ArchiveEntries)
        blnRetVal = True
        For I = 0 To intMax
            ' Any positive value that is not a multiple of 10 rules out the divide-by-ten case.
            If Val(Helpers.ArchiveEntries(I).Name) > 0 AndAlso Val(Helpers.ArchiveEntries(I).Name) Mod 10 <> 0 Then blnRetVal = False : Exit For
        Next
        If blnRetVal = True Then
            DecodeBitmaps = True
            For I = 0 To intMax
                If Val(Helpers.ArchiveEntries(I).Name) > 0 Then Helpers.ArchiveEntries(I).Name = Val(Helpers.ArchiveEntries(I).Name) / 10
            Next
            blnRetVal = True
            For I = 0 To intMax
                If Val(Helpers.ArchiveEntries(I).Name) > 0 Then
                    intCurVal = CInt(Val(Helpers.ArchiveEntries(I).Name))
                    ' Each positive value must be exactly one more than the previous one;
                    ' intStartsWith begins at 0, so the sequence must start at 1.
                    If intCurVal <> intStartsWith + 1 Then blnRetVal = False : Exit For
                    intStartsWith = intCurVal
                End If
            Next
            If blnRetVal = True Then _renumbered = True : Exit Sub
        End If
        intStartsWith = 1
        For I = 0 To intMax
            If Val(Helpers.ArchiveEntries(I).Name) > 0 Then Helpers.ArchiveEntries(I).Name = intStartsWith : intStartsWith += 1
        Next
        _renumbered = True
    End Sub
    ''' <summary>
    ''' Linear search of Helpers.NameEntries for the first entry whose Position has numeric value
    ''' ThumbPos. Returns -1 when there are no name entries or none match. PopulateFileList calls it
    ''' before NameEntries is released at the end of the load.
    ''' </summary>
    Public Function FindSlotIndex(ThumbPos As Integer) As Integer
        If Helpers.NameEntryCount = 0 Then Return -1
        Dim I As Integer
        For I = 0 To UBound(Helpers.NameEntries)
            If Val(Helpers.NameEntries(I).Position) = ThumbPos Then Return I
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Parses the flat index format: a signature, a header giving its own length and an entry
    ''' count, then 40-byte records read until fewer than 40 bytes remain. Records with a zero hash
    ''' are skipped, and each other record fills _entries and one list row. Afterwards the header
    ''' count is compared with the rows found, and the user may accept the counted number or abandon
    ''' the load.
    ''' </summary>
    Private Sub ReadFileTable()
        Dim lngOffset As Integer
        Dim intSize As Integer
        Dim intLastPercent As Integer
        Dim blnBar As Boolean
        _emptySlotCount = 0
        _firstLoadedIndex = 0
        _readPosition = 0
        _fileStream.Seek(_readPosition, SeekOrigin.Begin)
        ReDim Helpers.ReadBuffer(4095)
        _fileStream.Read(Helpers.ReadBuffer, 0, 4096)
        ' The first four bytes must match the expected signature, or the load stops with
        ' ClearState.
        If Helpers.ReadBuffer(0) <> 73 Or Helpers.ReadBuffer(1) <> 77 Or Helpers.ReadBuffer(2) <> 77 Or Helpers.ReadBuffer(3) <> 77 Then ClearState() : Exit Sub
        _readPosition += 4
        lngOffset = 4
        ' Little-endian 32-bit values are assembled byte by byte with the top bit masked off,
        ' keeping the result within Integer range; e.g. bytes 20 00 00 00 give 32. This one is the
        ' header length counted from offset 4.
        intSize = Helpers.ReadBuffer(_readPosition) _
            + (Helpers.ReadBuffer(_readPosition + 1) * 256) _
            + (Helpers.ReadBuffer(_readPosition + 2) * 256 * 256) _
            + ((Helpers.ReadBuffer(_readPosition + 3) And &H7FI) * 256 * 256 * 256)
        ' Entry count is the 32-bit value at file offset 12.
        _entryCount = Helpers.ReadBuffer(_readPosition + 8) _
            + (Helpers.ReadBuffer(_readPosition + 9) * 256) _
            + (Helpers.ReadBuffer(_readPosition + 10) * 256 * 256) _
            + ((Helpers.ReadBuffer(_readPosition + 11) And &H7FI) * 256 * 256 * 256)
        If intSize > _fileStream.Length Then ClearState() : Exit Sub
        _readPosition += intSize
        lngOffset += intSize
        ' After skipping the header, the buffer is reloaded from _readPosition if the next 40-byte
        ' record would not fit in it, as long as one more full record exists in the file.
        If lngOffset + 39 > Helpers.ReadBuffer.Length - 1 AndAlso _readPosition <= _fileStream.Length - 40 Then
            lngOffset = 0
            ReDim Helpers.ReadBuffer(4095)
            _fileStream.Seek(_readPosition, SeekOrigin.Begin)
            _fileStream.Read(Helpers.ReadBuffer, 0, 4096)
        End If
        If _entryCount = 0 Then Exit Sub
        ' Progress is shown only when the header declares 200 or more entries.
        If _entryCount >= 200 Then
            blnBar = True
            _statusLabel.Text = Helpers.DecryptString("Y""ptz%z4^) ""6")
            _statusLabel.Left = 178
            _statusLabel.Top = 18
            _statusLabel.Visible = True
            PositionPopup(1)
            _loadProgressBar.Value = 0
            _loadProgressBar.Visible = True
        End If
        ReDim _entries(63)
        _entriesListView.BeginUpdate()
        Dim intCounter As Integer
        ' A pending cancel is only checked once, before any record is read.
        If Helpers.CancelRequested = True Then
            _entriesListView.EndUpdate()
            If blnBar = True Then _statusLabel.Visible = False : _loadProgressBar.Visible = False
            Exit Sub
        End If
        ' Each record holds a 64-bit hash in bytes 0 to 7, a FILETIME in 8 to 15, flags in 16 to
        ' 19, and four 32-bit offsets at 20, 24, 28 and 32.
        Do Until _readPosition > _fileStream.Length - 40
            Dim uintOff As UInt64 _
                = Helpers.ReadBuffer(lngOffset) _
                + (CULng(Helpers.ReadBuffer(lngOffset + 1)) << 8) _
                + (CULng(Helpers.ReadBuffer(lngOffset + 2)) << 16) _
                + (CULng(Helpers.ReadBuffer(lngOffset + 3)) << 24) _
                + (CULng(Helpers.ReadBuffer(lngOffset + 4)) << 32) _
                + (CULng(Helpers.ReadBuffer(lngOffset + 5)) << 40) _
                + (CULng(Helpers.ReadBuffer(lngOffset + 6)) << 48) _
                + (CULng(Helpers.ReadBuffer(lngOffset + 7)) << 56)
            ' A zero hash marks an unused record: it is neither counted nor listed, but the
            ' position still advances.
            If uintOff > 0 Then
                If intCounter > _entries.Length - 1 Then ReDim Preserve _entries(_entries.Length - 1 + 64)
                _entries(intCounter).EntryHash = uintOff
                Dim lstItem As New System.Windows.Forms.ListViewItem
                lstItem.Text = Hex(uintOff)
                _entriesListView.Items.Add(lstItem)
                _entries(intCounter).Flags = Helpers.ReadBuffer(lngOffset + 16) _
                    + (Helpers.ReadBuffer(lngOffset + 17) * 256) _
                    + (Helpers.ReadBuffer(lngOffset + 18) * 256 * 256) _
                    + ((Helpers.ReadBuffer(lngOffset + 19) And &H7FI) * 256 * 256 * 256)
                ' Flags of 0 count as an empty slot.
                If _entries(intCounter).Flags = 0 Then
                    lstItem.SubItems.Add(Helpers.DecryptString("\ix"))
                    _emptySlotCount += 1
                Else
                    lstItem.SubItems.Add(Helpers.DecryptString("Pr"))
                End If
                ' Unless KeepAllEntries is set, _firstLoadedIndex records the row index at which
                ' the empty-slot count reaches _initialCount; once set to a nonzero index it no
                ' longer changes.
                If Helpers.KeepAllEntries = False AndAlso _firstLoadedIndex = 0 AndAlso _emptySlotCount >= _initialCount Then
                    _firstLoadedIndex = intCounter
                End If
                Try
                    ' The FILETIME is also kept as two unsigned 32-bit halves; any exception here
                    ' is ignored and the halves may stay unset.
                    _entries(intCounter).FileTime.LowPart = Helpers.ReadBuffer(lngOffset + 8) _
                        + (Helpers.ReadBuffer(lngOffset + 9) * &H100UI) _
                        + (Helpers.ReadBuffer(lngOffset + 10) * &H10000UI) _
                        + (Helpers.ReadBuffer(lngOffset + 11) * &H1000000UI)
                    _entries(intCounter).FileTime.HighPart = Helpers.ReadBuffer(lngOffset + 12) _
                        + (Helpers.ReadBuffer(lngOffset + 13) * &H100UI) _
                        + (Helpers.ReadBuffer(lngOffset + 14) * &H10000UI) _
                        + (Helpers.ReadBuffer(lngOffset + 15) * &H1000000UI)
                Catch ex As Exception
                End Try
                ' The signed form masks the top bit of the last byte so the Long stays
                ' non-negative for DateTime.FromFileTime.
                Dim lngDate As Long = Helpers.ReadBuffer(lngOffset + 8) _
                    + (Helpers.ReadBuffer(lngOffset + 9) * &H100) _
                    + (Helpers.ReadBuffer(lngOffset + 10) * &H10000) _
                    + (Helpers.ReadBuffer(lngOffset + 11) * &H1000000L) _
                    + (Helpers.ReadBuffer(lngOffset + 12) * &H100000000) _
                    + (Helpers.ReadBuffer(lngOffset + 13) * &H10000000000) _
                    + (Helpers.ReadBuffer(lngOffset + 14) * &H1000000000000) _
                    + ((Helpers.ReadBuffer(lngOffset + 15) And &H7F) * &H100000000000000)
                ' A zero time shows placeholder text in both the date and time columns. A value
                ' FromFileTime rejects falls back to the default Date.
                If lngDate = 0 Then
                    lstItem.SubItems.Add(Helpers.DecryptString("q3f"))
                    lstItem.SubItems.Add(Helpers.DecryptString("q3f"))
                Else
                    Dim dateTemp As Date
                    Try
                        dateTemp = DateTime.FromFileTime(lngDate).ToUniversalTime
                    Catch ex As Exception
                        dateTemp = Nothing
                    End Try
                    lstItem.SubItems.Add(dateTemp.ToShortDateString)
                    lstItem.SubItems.Add(dateTemp.ToLongTimeString)
                End If
                _entries(intCounter).SmallOffset = Helpers.ReadBuffer(lngOffset + 20) _
                    + (Helpers.ReadBuffer(lngOffset + 21) * 256) _
                    + (Helpers.ReadBuffer(lngOffset + 22) * 256 * 256) _
                    + ((Helpers.ReadBuffer(lngOffset + 23) And &H7FI) * 256 * 256 * 256)
                ' &H7FFFFFFF marks an absent offset and shows a placeholder; other offsets are
                ' shown in hex after a prefix. The medium, large and extra-large offsets below
                ' follow the same rule.
                If _entries(intCounter).SmallOffset = &H7FFFFFFF Then
                    lstItem.SubItems.Add(Helpers.DecryptString("."))
                Else
                    lstItem.SubItems.Add(Helpers.DecryptString("2 ") & Hex(_entries(intCounter).SmallOffset))
                End If
                _entries(intCounter).MediumOffset = Helpers.ReadBuffer(lngOffset + 24) _
                    + (Helpers.ReadBuffer(lngOffset + 25) * 256) _
                    + (Helpers.ReadBuffer(lngOffset + 26) * 256 * 256) _
                    + ((Helpers.ReadBuffer(lngOffset + 27) And &H7FI) * 256 * 256 * 256)
                If _entries(intCounter).MediumOffset = &H7FFFFFFF Then
                    lstItem.SubItems.Add(Helpers.DecryptString("."))
                Else
                    lstItem.SubItems.Add(Helpers.DecryptString("2 ") & Hex(_entries(intCounter).MediumOffset))
                End If
                _entries(intCounter).LargeOffset = Helpers.ReadBuffer(lngOffset + 28) _
                    + (Helpers.ReadBuffer(lngOffset + 29) * 256) _
                    + (Helpers.ReadBuffer(lngOffset + 30) * 256 * 256) _
                    + ((Helpers.ReadBuffer(lngOffset + 31) And &H7FI) * 256 * 256 * 256)
                If _entries(intCounter).LargeOffset = &H7FFFFFFF Then
                    lstItem.SubItems.Add(Helpers.DecryptString("."))
                Else
                    lstItem.SubItems.Add(Helpers.DecryptString("2 ") & Hex(_entries(intCounter).LargeOffset))
                End If
                _entries(intCounter).ExtraLargeOffset = Helpers.ReadBuffer(lngOffset + 32) _
                    + (Helpers.ReadBuffer(lngOffset + 33) * 256) _
                    + (Helpers.ReadBuffer(lngOffset + 34) * 256 * 256) _
                    + ((Helpers.ReadBuffer(lngOffset + 35) And &H7FI) * 256 * 256 * 256)
                If _entries(intCounter).ExtraLargeOffset = &H7FFFFFFF Then
                    lstItem.SubItems.Add(Helpers.DecryptString("."))
                Else
                    lstItem.SubItems.Add(Helpers.DecryptString("2 ") & Hex(_entries(intCounter).ExtraLargeOffset))
                End If
                intCounter += 1
            End If
            ' Position and buffer offset advance by one record even for skipped records, keeping
            ' file and buffer in step.
            _readPosition += 40
            lngOffset += 40
            ' Progress is the share of the file read so far, e.g. position 5000 of 20000 bytes
            ' gives 25.
            If blnBar = True AndAlso Int(_readPosition * 100 / _fileStream.Length) > intLastPercent Then
                intLastPercent = Int(_readPosition * 100 / _fileStream.Length)
                _loadProgressBar.Value = intLastPercent
            End If
            ' When the next record would cross the buffer's end, the buffer is refilled from
            ' _readPosition with 4096 bytes, or only the bytes left near the file's end. For
            ' example, 120 bytes left gives a 120-byte buffer, so a record never spans two reads.
            If lngOffset + 39 > Helpers.ReadBuffer.Length - 1 Then
                lngOffset = 0
                Dim lngToEnd As Long = _fileStream.Length - _readPosition
                Dim lngToGet As Integer
                If lngToEnd < 4096 Then
                    lngToGet = lngToEnd - 1
                Else
                    lngToGet = 4095
                End If
                ReDim Helpers.ReadBuffer(lngToGet)
                _fileStream.Seek(_readPosition, SeekOrigin.Begin)
                _fileStream.Read(Helpers.ReadBuffer, 0, lngToGet + 1)
            End If
        Loop
        _entriesListView.EndUpdate()
        Dim strThumbPath As String = Helpers.DecryptString("O!%&*&+3Z#'!")
        Dim intMsgBoxRetVal As Integer
        ' A header count above the counted rows asks whether to continue, using
        ' Helpers.ShowChoiceDialog when UseCustomDialogs is set and MsgBox otherwise. Declining
        ' sets _loadAborted and clears state; accepting replaces _entryCount with the counted
        ' value. The branch for a lower header count works the same way.
        If _entryCount > intCounter Then
            If Helpers.UseCustomDialogs = True Then
                intMsgBoxRetVal = Helpers.ShowChoiceDialog(Me.Handle, strThumbPath, strThumbPath, Helpers.DecryptString(">SQhW]TVjnZ^b\sripw^pd ut!msm'!x*z!r!/""r03y#/$""0:""&=,2(5485/?1H=AK4AEFJFKaT#OWJ?X[CG^TTYZQKVPga]jg`d^ol_k`t[v_lpquqv#sw&pvlyx!ys(u1x!%zD7o& 4<&2?>5<C@3>4HB>K5Am"), Helpers.DecryptString(""), New String() {Helpers.DecryptString("i-58z-$<13)3A;0.E1593"), Helpers.DecryptString("h/+-9.0&0,2,A;0.E1593")}, Helpers.DecryptString("dz'05!%)#:$&6$-19"), _filePath, Helpers.Buttons.Custom, Nothing)
                If intMsgBoxRetVal <> 1 Then _loadAborted = True : ClearState() : Exit Sub
                _entryCount = intCounter
            Else
                Dim strMsg As String = Helpers.DecryptString("]rt$-w""tv/3z#'!8+ 9<028@(,C,98<93C5LAEOB7PS;?V?LPQUQVl" & vbCrLf & vbCrLf & ",Xed[bifYdZnhdqZggndjrczoqgqmsm'!qs#,sw uP")
                intMsgBoxRetVal = MsgBox(strMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Helpers.DecryptString("MW+`u(!r)"))
                If intMsgBoxRetVal = MsgBoxResult.No Then _loadAborted = True : ClearState() : Exit Sub
                _entryCount = intCounter
            End If
        ElseIf _entryCount < intCounter Then
            If Helpers.UseCustomDialogs = True Then
                intMsgBoxRetVal = Helpers.ShowChoiceDialog(Me.Handle, strThumbPath, strThumbPath, Helpers.DecryptString("\qo+u rt-1x!%z65,3:!3'>87?060E?;H=?5?M@5NQ<AMB@NX@D[JPFSRVSM]Of[_iR_cdhdi$" & vbCrLf & vbCrLf & "@jqphet""siw&omjnp#-H/") & _entryCount & Helpers.DecryptString(vbCrLf & "Y(/.&#2;'182)A\C") & intCounter & Helpers.DecryptString(vbCrLf & vbCrLf & "Kw$rg%(ko+!!&'ys#x4.*74-1+<9,8-A(C,9=>B>CK@DN=C9FEIF@PBYEIMGl_<NH\dNZgf]dkh[f\pjfs]i:"), Helpers.DecryptString(""), New String() {Helpers.DecryptString("i-58z-$<13)3A;0.E1593"), Helpers.DecryptString("h/+-9.0&0,2,A;0.E1593")}, Helpers.DecryptString("dz'05!%)#:$&6$-19"), _filePath, Helpers.Buttons.Custom, Nothing)
                If intMsgBoxRetVal <> 1 Then _loadAborted = True : ClearState() : Exit Sub
                _entryCount = intCounter
            Else
                Dim strMsg As String = Helpers.DecryptString("F[]hq`f]_swcgke!od""%hl(ly""#'#(>" & vbCrLf & vbCrLf & "Y*76-4;8+6,@:6C,99@6<D5LAC9C?E?TNCEPYEIMG""")
                intMsgBoxRetVal = MsgBox(strMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Helpers.DecryptString("MW+`u(!r)"))
                If intMsgBoxRetVal = MsgBoxResult.No Then _loadAborted = True : ClearState() : Exit Sub
                _entryCount = intCounter
            End If
        End If
        ' Trims _entries to exactly the counted rows; with no rows it becomes an empty array.
        ReDim Preserve _entries(intCounter - 1)
        ' Probes for four sibling files, each named by replacing the same part of _filePath with a
        ' different text, and records in the four flags which of them exist.
        Dim thumbDB As String = _filePath.Replace(Helpers.DecryptString("lh"""), Helpers.DecryptString("55"))
        If My.Computer.FileSystem.FileExists(thumbDB) = True Then
            _hasPrimaryFile = True
        Else
            _hasPrimaryFile = False
        End If
        thumbDB = _filePath.Replace(Helpers.DecryptString("lh"""), Helpers.DecryptString(";9"))
        If My.Computer.FileSystem.FileExists(thumbDB) = True Then
            _hasSecondaryFile = True
        Else
            _hasSecondaryFile = False
        End If
        thumbDB = _filePath.Replace(Helpers.DecryptString("lh"""), Helpers.DecryptString("59;"))
        If My.Computer.FileSystem.FileExists(thumbDB) = True Then
            _hasTertiaryFile = True
        Else
            _hasTertiaryFile = False
        End If
        thumbDB = _filePath.Replace(Helpers.DecryptString("lh"""), Helpers.DecryptString("558;"))
        If My.Computer.FileSystem.FileExists(thumbDB) = True Then
            _hasQuaternaryFile = True
        Else
            _hasQuaternaryFile = False
        End If
        ' Display restarts on the first page with no selection and zoom reset to 1, as in
        ' PopulateFileList.
        UpdatePageCountK()
        Helpers.SelectedIndex = -1
        ShowPage(1)
        ShowItemInfo()
        _zoomFactor = 1
        UpdateZoomButtons2()
        UpdateZoomButtons()
        If blnBar = True Then _statusLabel.Visible = False : _loadProgressBar.Visible = False
    End Sub
#End Region
End Class
End Namespace
