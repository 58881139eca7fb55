' Loads the two thumbnail-store formats the form can open into the shared list view and detail
' panel. LoadThumbsDbFile reads the structured-storage file through the AppGlobals readers. It
' turns each stream entry into a ThumbsDbRow, using FindEntryIndex, RenumberEntries and
' FindCatalogEntryIndex to match entries to catalog items by position. LoadIndexFile parses a
' fixed 40-byte record table into IndexRecords. Both loaders reset the shared counters, grow their
' arrays in blocks of 64, then call paging, ShowPage(1) and ShowFileInfo, which fills lstResults
' from the fields they leave behind.
Imports System.Math
Imports System.IO
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.FileIO
Imports System.Net.Sockets

Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Absolute file offset of the next 40-byte index record; LoadIndexFile advances it in step
    ''' with pos, the offset inside AppGlobals.ReadBuffer.
    ''' </summary>
    Private IndexReadPosition As Integer
    ''' <summary>
    ''' Parsed index records, grown 64 at a time while reading and trimmed to exactly the number of
    ''' non-zero records at the end.
    ''' </summary>
    Private IndexRecords() As IndexRecord
    ''' <summary>
    ''' Starts as the count stated in the index header; after the user accepts a mismatch it is
    ''' replaced by the number of records actually read.
    ''' </summary>
    Private IndexEntryCount As Integer
    ''' <summary>
    ''' One row per listed stream entry, indexed by display position minus one.
    ''' </summary>
    Private ThumbsDbRows() As ThumbsDbRow
    ''' <summary>
    ''' Begins as AppGlobals.DirectoryEntryCount and is corrected to the number of rows actually
    ''' listed once the loop ends.
    ''' </summary>
    Private ThumbsDbEntryCount As Integer
    ''' <summary>
    ''' Set by checking whether a sibling file exists, derived from CurrentFilePath by a text
    ''' substitution; the next three flags are set the same way with different replacement text.
    ''' </summary>
    Private HasThumbs32File As Boolean
    Private HasThumbs96File As Boolean
    Private HasThumbs256File As Boolean
    Private HasThumbs1024File As Boolean
    ''' <summary>
    ''' Set by RenumberEntries when every numbered entry name is a multiple of 10; ShowFileInfo then
    ''' adds an extra line for it.
    ''' </summary>
    Friend EntriesNumberedInTens As Boolean
    ''' <summary>
    ''' Once True, LoadThumbsDbFile stops checking that entry names match list positions, because
    ''' the names have already been rewritten.
    ''' </summary>
    Private EntriesRenumbered As Boolean
    ''' <summary>
    ''' Modified time of the type-5 directory entry, shown by ShowFileInfo only when its year is
    ''' after 1970.
    ''' </summary>
    Private RootModifiedTime As Date
    ''' <summary>
    ''' When True, ShowFileInfo skips opening the ReportStore and looking up the mapping header.
    ''' </summary>
    Private bgc As Boolean
    ''' <summary>
    ''' Set when the user refuses to continue after an index count mismatch, just before ClearState
    ''' runs.
    ''' </summary>
    Private IndexLoadDeclined As Boolean
    ''' <summary>
    ''' Reset at the start of each load; LoadIndexFile increments it for every record whose Flags
    ''' value is 0.
    ''' </summary>
    Private bgt As Integer

#Region "Index"
    ''' <summary>
    ''' Reads the structured-storage file in a fixed order: header, allocation table, extended
    ''' table, mini allocation table, directory entries and catalog. It then lists every non-root,
    ''' used stream entry. Any failing step shows an error, calls ClearState and stops, so later
    ''' steps never see partly read tables.
    ''' </summary>
    Private Sub LoadThumbsDbFile()

        bgt = 0
        bgu = 0

        Dim ok As Boolean
        Dim headerOk As Boolean
        ' Shared tables are emptied first so a failed load cannot leave entries from a previously
        ' opened file in AppGlobals.
        AppGlobals.DirectoryEntryCount = 0
        AppGlobals.CatalogEntryCount = 0
        ReDim AppGlobals.SectorTable(0)
        ReDim AppGlobals.CatalogEntries(0)
        ReDim AppGlobals.DirectoryEntries(0)

        Dim showProgress As Boolean
        ' Only files of at least 512000 bytes get the label and progress bar; smaller ones load
        ' without UI refreshes.
        If CurrentFileStream.Length >= 512000 Then
            showProgress = True
            lblLoadIndex.Text = AppGlobals.DecodeText("")
            lblLoadIndex.Left = 178
            lblLoadIndex.Top = 18
            lblLoadIndex.Visible = True
            Me.PlaceProgressBar(1)
            PB1.Value = 0
            PB1.Visible = True
            lblLoadIndex.Refresh()
            PB1.Refresh()
        End If

        ok = AppGlobals.ReadHeader(CurrentFileStream)
        If ok = False Then
            AppGlobals.ShowError(AppGlobals.DecodeText(".CAOCZWBU^ESaLZ[Y]gY]PTZ`ZoYWkYt`mkjyshf""imqk'pnkoq$<"), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
            Me.ClearState()
            Exit Sub
        End If

        headerOk = AppGlobals.ReadAllocationTable(CurrentFileStream)
        If headerOk = False Then
            AppGlobals.ShowError(AppGlobals.DecodeText(""), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
            Me.ClearState()
            Exit Sub
        End If

        If showProgress = True Then
            PB1.Value = 8
            PB1.Refresh()
        End If

        ' The extended table and catalog reads return no status here, so a problem in them does
        ' not stop the load.
        AppGlobals.ReadExtendedTable(CurrentFileStream)

        If showProgress = True Then
            PB1.Value = 15
            PB1.Refresh()
        End If

        ok = AppGlobals.ReadMiniAllocationTable(CurrentFileStream)
        If ok = False Then
            AppGlobals.ShowError(AppGlobals.DecodeText("6KIWKb_J]fM[iTbcaeoaeX\bhbwqfd Tjrvy&Zml#z#-O !%ut-#**8m ""-'L"), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
            Me.ClearState()
            Exit Sub
        End If

        If showProgress = True Then
            PB1.Value = 20
            PB1.Refresh()
        End If

        ok = AppGlobals.ReadDirectoryEntries(CurrentFileStream)
        If ok = False Then
            AppGlobals.ShowError(AppGlobals.DecodeText(",A?MAXU@S\CQ_JXYW[eW[NRX^Xmg\Zq;ak_^plpx tvuyhz!zn8"), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
            Me.ClearState()
            Exit Sub
        End If

        If showProgress = True Then
            PB1.Value = 25
            PB1.Refresh()
        End If

        AppGlobals.ReadCatalog(CurrentFileStream)

        If showProgress = True Then
            PB1.Value = 30
            PB1.Refresh()
        End If

        ' Preliminary count; the directory may hold root and unused entries that are not listed,
        ' so it is corrected after the loop.
        ThumbsDbEntryCount = AppGlobals.DirectoryEntryCount
        ReDim ThumbsDbRows(63)
        lvwCacheDetails.BeginUpdate()

        Dim index, foundIndex, savedIndex, percent As Integer

        Dim item As ListViewItem
        Dim ids() As String
        Dim count As Integer = 0
        Dim entries() As Integer = Nothing

        ' Original entry names are copied before the loop because FindEntryIndex may trigger
        ' RenumberEntries, which overwrites EntryName. Rows without a catalog match therefore
        ' still show the name as stored in the file.
        ReDim ids(UBound(AppGlobals.DirectoryEntries))
        For index = 0 To UBound(ids)
            ids(index) = AppGlobals.DirectoryEntries(index).EntryName
        Next

        ' count is the display position of the next row, while index walks every directory entry.
        ' The two diverge as soon as a root or unused entry is skipped.
        For index = 0 To AppGlobals.DirectoryEntries.Length - 1

            ' Grows the row array by 64 slots whenever count reaches its length, so the array is
            ' not resized on every row.
            If count > ThumbsDbRows.Length - 1 Then
                ReDim Preserve ThumbsDbRows(ThumbsDbRows.Length - 1 + 64)
            End If

            If showProgress = True Then
                ' Progress runs from 30 upward in proportion to entries seen. With 200 entries and
                ' index 99 it is 30 + 100*100/200 = 80. Values past PB1.Maximum are clamped, and
                ' DoEvents runs only when the whole-number percent rises.
                If Int(30 + ((index + 1) * 100) / AppGlobals.DirectoryEntries.Length) > percent Then
                    percent = CInt(30 + ((index + 1) * 100) / AppGlobals.DirectoryEntries.Length)
                    If percent < PB1.Maximum Then
                        PB1.Value = percent
                    Else
                        PB1.Value = PB1.Maximum
                    End If
                    My.Application.DoEvents()
                End If
            End If

            ' Type 5 entries and unused entries are never listed; type 5 only supplies
            ' RootModifiedTime in the ElseIf branch.
            If AppGlobals.DirectoryEntries(index).EntryType <> 5 And Not AppGlobals.DirectoryEntries(index).IsUnused Then
                ThumbsDbRows(count).StreamStart = AppGlobals.DirectoryEntries(index).StartSector
                ThumbsDbRows(count).StreamLength = AppGlobals.DirectoryEntries(index).StreamSize
                ThumbsDbRows(count).CreatedDate = AppGlobals.DirectoryEntries(index).CreatedTime
                ThumbsDbRows(count).ModifiedDate = AppGlobals.DirectoryEntries(index).ModifiedTime

                ' For the first 100 rows, the entry whose numeric name equals the display position
                ' must be this same directory entry. A missing name or a different index aborts
                ' the load. Checking stops once renumbering has happened.
                If Not EntriesRenumbered And count < 100 Then
                    foundIndex = FindEntryIndex(count + 1)
                    If foundIndex = -1 Then
                        AppGlobals.ShowError(AppGlobals.DecodeText(""), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
                        Me.ClearState()
                        Exit Sub
                    ElseIf foundIndex <> index Then
                        AppGlobals.ShowError(AppGlobals.DecodeText(""), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
                        Me.ClearState()
                        Exit Sub
                    End If
                End If

                ' A catalog item with the same number supplies the display name and time.
                ' Otherwise the saved original entry name is used.
                savedIndex = FindCatalogEntryIndex(count + 1)
                If savedIndex <> -1 Then
                    ThumbsDbRows(count).ItemName = AppGlobals.CatalogEntries(savedIndex).ItemFileName
                    ThumbsDbRows(count).CatalogTime = AppGlobals.CatalogEntries(savedIndex).ItemTime
                Else
                    ThumbsDbRows(count).ItemName = ids(index)
                    ' Only names containing an underscore are probed for an embedded time, and
                    ' only when GetSectorChain returns a non-empty chain for the start sector.
                    If ids(index).Contains("_") Then
                        AppGlobals.GetSectorChain(AppGlobals.DirectoryEntries(index).StartSector, False, entries)
                        If Not entries Is Nothing Then
                            If entries.Length > 0 Then
                                Dim offset As Integer
                                ' Byte offset of the start sector, taking the 512-byte header into
                                ' account. With 512-byte sectors and StartSector 3 this is 512*3 +
                                ' 512 = 2048.
                                offset = (AppGlobals.CompoundFileHeader.SectorSize * AppGlobals.DirectoryEntries(index).StartSector) + 512

                                Dim buffer(25) As Byte
                                Dim fileDate As Date
                                Try
                                    CurrentFileStream.Seek(offset, SeekOrigin.Begin)
                                    CurrentFileStream.Read(buffer, 0, 25)
                                    ' If the first byte read is 24, bytes 16 to 23 are taken as a
                                    ' Windows FILETIME. Read errors are swallowed, so the row
                                    ' simply keeps no catalog time.
                                    If buffer(0) = 24 Then
                                        Dim fileTime As Long = BitConverter.ToInt64(buffer, 16)
                                        fileDate = Date.FromFileTime(fileTime)
                                        ' Dates from 1970 or earlier are ignored, which also
                                        ' filters out zero or garbage timestamps.
                                        If fileDate.Year > 1970 Then
                                            Try
                                                ThumbsDbRows(count).CatalogTime = fileDate
                                            Catch
                                            End Try
                                        End If
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End If

                item = New ListViewItem
                item.Text = CStr(count + 1)
                item.SubItems.Add(ThumbsDbRows(count).ItemName)

                ' Rows without a usable time show "-" instead of a date, using the same 1970
                ' cut-off as above.
                If ThumbsDbRows(count).CatalogTime.Year > 1970 Then
                    item.SubItems.Add(ThumbsDbRows(count).CatalogTime.ToShortDateString & Chr(32) & ThumbsDbRows(count).CatalogTime.ToShortTimeString)
                Else
                    item.SubItems.Add("-")
                End If

                ' Stream length is formatted with digit grouping and no decimals, followed by a
                ' suffix text and a trailing space.
                item.SubItems.Add(FormatNumber(ThumbsDbRows(count).StreamLength, 0, TriState.False, TriState.False, TriState.True) & Chr(32) & AppGlobals.DecodeText("") & Chr(32))
                lvwCacheDetails.Items.Add(item)
                count = count + 1
            ElseIf AppGlobals.DirectoryEntries(index).EntryType = 5 Then
                RootModifiedTime = AppGlobals.DirectoryEntries(index).ModifiedTime
            End If
        Next

        ' Keeps the entry count equal to the rows actually listed, which paging and ShowFileInfo
        ' rely on.
        If ThumbsDbEntryCount <> count Then
            ThumbsDbEntryCount = count
        End If

        ' Trims the growth slack. The upper bound becomes count, so the array ends with one unused
        ' slot after the last row.
        ReDim Preserve ThumbsDbRows(count)

        CountThumbsDbPages()
        AppGlobals.SelectedItemIndex = -1
        ShowPage(1)

        lvwCacheDetails.EndUpdate()
        ZoomFactor = 1
        EnableZoomButtons()
        UpdateImageButtons()
        ShowFileInfo()

        ' The catalog and name copies are no longer needed once each row holds its own name and
        ' time.
        ReDim AppGlobals.CatalogEntries(0)
        ReDim ids(0)

        If showProgress = True Then
            lblLoadIndex.Visible = False
            PB1.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Returns the directory index whose name parses with Val to thumbPos, or -1. When nothing
    ''' matches it renumbers and scans again. RenumberEntries can run twice before -1 is returned,
    ''' and either run rewrites the shared names.
    ''' </summary>
    Private Function FindEntryIndex(ByVal thumbPos As Integer) As Integer
        If thumbPos = -1 Then Return -1
        Dim retried As Boolean
        Dim index As Integer
        Dim upper As Integer = UBound(AppGlobals.DirectoryEntries)

        ' The loop runs at most two scans: after the first miss retried becomes True, and after
        ' the second miss it exits.
        Do
            For index = 0 To upper
                If Val(AppGlobals.DirectoryEntries(index).EntryName) = thumbPos Then
                    Return index
                End If
            Next

            RenumberEntries()

            If retried = True Then Exit Do
            retried = True
        Loop

        Return -1
    End Function

    ''' <summary>
    ''' Normalises entry names so that numbered entries read 1, 2, 3 and so on in directory order.
    ''' Names where Val gives 0, such as non-numeric ones, are left as they are and skipped by every
    ''' pass.
    ''' </summary>
    Private Sub RenumberEntries()
        Dim sequential, allTens As Boolean
        Dim index, previous, current As Integer
        Dim upper As Integer = UBound(AppGlobals.DirectoryEntries)

        allTens = True

        ' The multiple-of-10 test stops at the first numbered name that fails it. For example,
        ' names 10, 20, 25 leave allTens False.
        For index = 0 To upper
            If Val(AppGlobals.DirectoryEntries(index).EntryName) > 0 Then
                If Val(AppGlobals.DirectoryEntries(index).EntryName) Mod 10 <> 0 Then
                    allTens = False
                    Exit For
                End If
            End If
        Next

        ' When all numbered names are tens, each is divided by 10. If the result already counts up
        ' from 1 in directory order (10, 20, 30 becomes 1, 2, 3), renumbering ends there.
        If allTens = True Then
            EntriesNumberedInTens = True

            For index = 0 To upper
                If Val(AppGlobals.DirectoryEntries(index).EntryName) > 0 Then
                    AppGlobals.DirectoryEntries(index).EntryName = CStr(Val(AppGlobals.DirectoryEntries(index).EntryName) / 10)
                End If
            Next

            ' previous starts at 0, so the first numbered name must be 1. For example, 2, 3 fails
            ' here and falls through to full renumbering.
            sequential = True
            For index = 0 To upper
                If Val(AppGlobals.DirectoryEntries(index).EntryName) > 0 Then
                    current = CInt(Val(AppGlobals.DirectoryEntries(index).EntryName))

                    If current <> previous + 1 Then
                        sequential = False
                        Exit For
                    End If
                    previous = current
                End If
            Next
            If sequential = True Then
                EntriesRenumbered = True
                Exit Sub
            End If

        End If

        ' Fallback for names that were not all tens, or not sequential after dividing: numbered
        ' entries are overwritten with 1, 2, 3 in array order. For example, 10, 30, 20 ends as 1,
        ' 2, 3.
        previous = 1
        For index = 0 To upper
            If Val(AppGlobals.DirectoryEntries(index).EntryName) > 0 Then
                AppGlobals.DirectoryEntries(index).EntryName = CStr(previous)
                previous = previous + 1
            End If
        Next

        EntriesRenumbered = True

    End Sub

    ''' <summary>
    ''' Linear search of the catalog for the item whose number parses to thumbPos. It returns -1
    ''' when the catalog is empty or has no match.
    ''' </summary>
    Public Function FindCatalogEntryIndex(ByVal thumbPos As Integer) As Integer
        If AppGlobals.CatalogEntryCount = 0 Then Return -1
        Dim index As Integer

        For index = 0 To UBound(AppGlobals.CatalogEntries)
            If Val(AppGlobals.CatalogEntries(index).ItemNumber) = thumbPos Then
                Return index
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Parses the index file from a 4096-byte sliding buffer: a signature check, a header giving
    ''' its own size and an entry count, then 40-byte records until fewer than 40 bytes remain.
    ''' Records with id 0 are skipped. A count mismatch with the header is settled by asking the
    ''' user.
    ''' </summary>
    Private Sub LoadIndexFile()
        Dim showProgress As Boolean = False
        Dim pos, readSize, headerSize As Integer
        Dim count As Integer
        Dim entryDate As Date

        bgt = 0
        bgu = 0

        IndexReadPosition = 0

        ' Any file whose first four bytes are not 73, 77, 77, 77 is rejected silently through
        ' ClearState.
        CurrentFileStream.Seek(IndexReadPosition, SeekOrigin.Begin)
        ReDim AppGlobals.ReadBuffer(4095)
        CurrentFileStream.Read(AppGlobals.ReadBuffer, 0, 4096)
        If AppGlobals.ReadBuffer(0) <> 73 Or AppGlobals.ReadBuffer(1) <> 77 Or AppGlobals.ReadBuffer(2) <> 77 Or AppGlobals.ReadBuffer(3) <> 77 Then
            Me.ClearState()
            Exit Sub
        End If
        IndexReadPosition = IndexReadPosition + 4
        pos = 4

        ' Header size is read little-endian from bytes 4 to 7, with the top bit masked so the
        ' Integer stays non-negative. Bytes 24, 1, 0, 0 give 24 + 256 = 280.
        headerSize = AppGlobals.ReadBuffer(IndexReadPosition) + (AppGlobals.ReadBuffer(IndexReadPosition + 1) * 256) + (AppGlobals.ReadBuffer(IndexReadPosition + 2) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(IndexReadPosition + 3)) And 127) * 256 * 256 * 256)

        ' The entry count is the little-endian value at bytes 12 to 15 of the file, again with the
        ' top bit masked.
        IndexEntryCount = AppGlobals.ReadBuffer(IndexReadPosition + 8) + AppGlobals.ReadBuffer(IndexReadPosition + 9) * 256 + (AppGlobals.ReadBuffer(IndexReadPosition + 10) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(IndexReadPosition + 11)) And 127) * 256 * 256 * 256)

        ' Records start right after the header. pos is moved the same amount, which assumes the
        ' header ends inside the first 4096-byte buffer.
        IndexReadPosition = IndexReadPosition + headerSize
        pos = pos + headerSize

        ' A header count of zero ends the load before any list or page setup is done.
        If IndexEntryCount = 0 Then Exit Sub

        ' The progress bar is shown only for 200 or more stated entries.
        If IndexEntryCount >= 200 Then
            showProgress = True
            lblLoadIndex.Text = AppGlobals.DecodeText("")
            lblLoadIndex.Left = 178
            lblLoadIndex.Top = 18
            lblLoadIndex.Visible = True
            Me.PlaceProgressBar(1)
            PB1.Value = 0
            PB1.Visible = True
        End If

        ReDim IndexRecords(63)

        lvwCacheDetails.BeginUpdate()

        ' When AppGlobals.vj is set, loading stops right after the header with an empty list, and
        ' any progress UI is hidden again.
        If AppGlobals.vj Then
            lvwCacheDetails.EndUpdate()
            If showProgress = True Then lblLoadIndex.Visible = False : PB1.Visible = False
            Exit Sub
        End If

        Dim percent As Integer
        Dim item As ListViewItem

        ' The loop runs only while a full 40-byte record remains in the file.
        While IndexReadPosition <= CurrentFileStream.Length - 40
            ' Bytes 0 to 7 of a record form the little-endian 64-bit id. Each byte is widened to
            ' ULong before shifting so the high bytes are not lost.
            Dim entryId As ULong = AppGlobals.ReadBuffer(pos) + (CULng(AppGlobals.ReadBuffer(pos + 1)) << 8) + (CULng(AppGlobals.ReadBuffer(pos + 2)) << 16) + (CULng(AppGlobals.ReadBuffer(pos + 3)) << 24) + _
                (CULng(AppGlobals.ReadBuffer(pos + 4)) << 32) + (CULng(AppGlobals.ReadBuffer(pos + 5)) << 40) + (CULng(AppGlobals.ReadBuffer(pos + 6)) << 48) + (CULng(AppGlobals.ReadBuffer(pos + 7)) << 56)

            ' An id of 0 marks an empty slot. It is not stored or listed, but the read position
            ' still moves past it.
            If entryId > 0 Then
                If count > IndexRecords.Length - 1 Then
                    ReDim Preserve IndexRecords(IndexRecords.Length - 1 + 64)
                End If

                IndexRecords(count).PathHash = entryId

                item = New ListViewItem
                item.Text = Hex(entryId)
                lvwCacheDetails.Items.Add(item)

                ' Bytes 16 to 19 hold Flags. A value of 0 shows "Yes" and counts toward bgt.
                IndexRecords(count).Flags = AppGlobals.ReadBuffer(pos + 16) + (AppGlobals.ReadBuffer(pos + 17) * 256) + (AppGlobals.ReadBuffer(pos + 18) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 19)) And 127) * 256 * 256 * 256)
                If IndexRecords(count).Flags = 0 Then
                    item.SubItems.Add("Yes")
                    bgt = bgt + 1
                Else
                    item.SubItems.Add("No")
                End If

                ' Unless AppGlobals.vc is set, bgu records the record count at the moment bgt
                ' first reaches 5, and is not changed after that.
                If Not AppGlobals.vc Then
                    If bgu = 0 Then
                        If bgt >= 5 Then
                            bgu = count
                        End If
                    End If
                End If

                ' Bytes 8 to 15 are also kept as unsigned low and high 32-bit halves. Any
                ' exception there is ignored so the record is still listed.
                Try
                    IndexRecords(count).WriteTime.LowPart = AppGlobals.ReadBuffer(pos + 8) + AppGlobals.ReadBuffer(pos + 9) * 256UI + AppGlobals.ReadBuffer(pos + 10) * 256UI * 256UI + AppGlobals.ReadBuffer(pos + 11) * 256UI * 256UI * 256UI
                    IndexRecords(count).WriteTime.HighPart = AppGlobals.ReadBuffer(pos + 12) + AppGlobals.ReadBuffer(pos + 13) * 256UI + AppGlobals.ReadBuffer(pos + 14) * 256UI * 256UI + AppGlobals.ReadBuffer(pos + 15) * 256UI * 256UI * 256UI
                Catch ex As Exception
                End Try

                ' The same eight bytes are combined into a signed FILETIME. The top bit of byte 15
                ' is masked so the Long cannot go negative.
                Dim fileTime As Long = CLng(AppGlobals.ReadBuffer(pos + 8)) + AppGlobals.ReadBuffer(pos + 9) * 256 + (AppGlobals.ReadBuffer(pos + 10) * 256 * 256) + (AppGlobals.ReadBuffer(pos + 11) * 256 * 65536L) + _
                    (CLng(AppGlobals.ReadBuffer(pos + 12)) * 65536L * 65536L) + (AppGlobals.ReadBuffer(pos + 13) * 256 * 65536L * 65536L) + _
                    (CLng(AppGlobals.ReadBuffer(pos + 14)) * 65536L * 65536L * 65536L) + ((CInt(AppGlobals.ReadBuffer(pos + 15)) And 127) * 256 * 65536L * 65536L * 65536L)

                ' A zero time gets a placeholder in both the date and time columns. A value
                ' FromFileTime rejects becomes Nothing, which prints as the minimum date.
                If fileTime = 0 Then
                    item.SubItems.Add(AppGlobals.DecodeText("q3f"))
                    item.SubItems.Add(AppGlobals.DecodeText("q3f"))
                Else
                    Try
                        entryDate = Date.FromFileTime(fileTime)
                    Catch
                        entryDate = Nothing
                    End Try
                    item.SubItems.Add(entryDate.ToShortDateString)
                    item.SubItems.Add(entryDate.ToLongTimeString)
                End If

                ' Bytes 20 to 35 hold four offsets into the 32, 96, 256 and 1024 size files.
                ' Because the top bit is masked, a stored FF FF FF FF reads as Integer.MaxValue
                ' and is shown as "-".
                IndexRecords(count).Offset32 = AppGlobals.ReadBuffer(pos + 20) + (AppGlobals.ReadBuffer(pos + 21) * 256) + (AppGlobals.ReadBuffer(pos + 22) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 23)) And 127) * 256 * 256 * 256)

                If IndexRecords(count).Offset32 = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(IndexRecords(count).Offset32))
                End If

                IndexRecords(count).Offset96 = AppGlobals.ReadBuffer(pos + 24) + (AppGlobals.ReadBuffer(pos + 25) * 256) + (AppGlobals.ReadBuffer(pos + 26) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 27)) And 127) * 256 * 256 * 256)

                If IndexRecords(count).Offset96 = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(IndexRecords(count).Offset96))
                End If

                IndexRecords(count).Offset256 = AppGlobals.ReadBuffer(pos + 28) + (AppGlobals.ReadBuffer(pos + 29) * 256) + (AppGlobals.ReadBuffer(pos + 30) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 31)) And 127) * 256 * 256 * 256)

                If IndexRecords(count).Offset256 = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(IndexRecords(count).Offset256))
                End If

                IndexRecords(count).Offset1024 = AppGlobals.ReadBuffer(pos + 32) + (AppGlobals.ReadBuffer(pos + 33) * 256) + (AppGlobals.ReadBuffer(pos + 34) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 35)) And 127) * 256 * 256 * 256)

                If IndexRecords(count).Offset1024 = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(IndexRecords(count).Offset1024))
                End If

                count = count + 1

            End If

            ' The file position and buffer offset move together, whether or not the record was
            ' kept.
            IndexReadPosition = IndexReadPosition + 40
            pos = pos + 40

            ' Progress is based on bytes consumed out of the file length. CLng keeps position*100
            ' from overflowing Integer on large files.
            If showProgress Then
                If Int(CLng(IndexReadPosition) * 100 / CurrentFileStream.Length) > percent Then
                    percent = CInt(Int(CLng(IndexReadPosition) * 100 / CurrentFileStream.Length))
                    PB1.Value = percent
                End If
            End If

            ' Refills when the next record would not fit in the buffer. For example, pos 4080
            ' gives 4119, which is past 4095, so the buffer is reloaded from IndexReadPosition and
            ' pos goes back to 0.
            If pos + 39 > AppGlobals.ReadBuffer.Length - 1 Then
                pos = 0
                ' The refill is limited to what is left in the file. With 100 bytes left, readSize
                ' is 99 and the buffer holds 100 bytes.
                If CurrentFileStream.Length - IndexReadPosition < 4096 Then
                    readSize = CInt(CurrentFileStream.Length - IndexReadPosition - 1)
                Else
                    readSize = 4095
                End If
                ReDim AppGlobals.ReadBuffer(readSize)
                CurrentFileStream.Seek(IndexReadPosition, SeekOrigin.Begin)
                CurrentFileStream.Read(AppGlobals.ReadBuffer, 0, readSize + 1)
            End If

        End While
        lvwCacheDetails.EndUpdate()

        Dim answer As Integer
        Dim message As String
        Dim title As String = AppGlobals.DecodeText("")

        ' The header count and the number of non-zero records found disagree. Both directions ask
        ' the user; declining sets IndexLoadDeclined and clears state, and accepting adopts the
        ' counted number.
        If IndexEntryCount > count Then
            If AppGlobals.UseCustomDialogs Then
                Dim buttons(1) As String
                buttons(0) = AppGlobals.DecodeText("")
                buttons(1) = AppGlobals.DecodeText("")

                message = AppGlobals.DecodeText("CXVm\bY[os_cgaxwnu!cui%zy&rxr,&""/$&w&4'w58#(4)'5?'+B17-:9=:4D6MBFP9FJKOKPf") & vbCrLf & vbCrLf & _
                    AppGlobals.DecodeText("") & IndexEntryCount & vbCrLf & _
                    AppGlobals.DecodeText("") & count & vbCrLf & vbCrLf & _
                    AppGlobals.DecodeText("")

                answer = AppGlobals.ShowChoiceDialog(Me.Handle, title, title, message, _
                             "", buttons, AppGlobals.DecodeText(""), Me.CurrentFilePath, AppGlobals.DialogIcon.Question, Nothing)
                ' The custom dialog continues only when answer is 1, so closing it any other way
                ' also declines.
                If answer <> 1 Then
                    IndexLoadDeclined = True
                    Me.ClearState()
                    Exit Sub
                End If

                IndexEntryCount = count
            Else
                message = AppGlobals.DecodeText("CXVm\bY[os_cgaxwnu!cui%zy&rxr,&""/$&w&4'w58#(4)'5?'+B17-:9=:4D6MBFP9FJKOKPf") & vbCrLf & vbCrLf & _
                    AppGlobals.DecodeText("") & IndexEntryCount & vbCrLf & _
                    AppGlobals.DecodeText("") & count & vbCrLf & vbCrLf & _
                    AppGlobals.DecodeText("Dpxk`y!dh$uuz rlwq-'#0-&*$52%1&:!<%267;7<D9=G6<2?>B?9I;R>BF@eX""N[ZQX_\OZPd^ZgP]]dZ`hY4")

                ' The standard message box stops only on No. Yes continues with the counted
                ' records.
                answer = MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "RENRITIA Thumbs")
                If answer = MsgBoxResult.No Then
                    IndexLoadDeclined = True
                    Me.ClearState()
                    Exit Sub
                End If
                IndexEntryCount = count
            End If
        ElseIf IndexEntryCount < count Then
            If AppGlobals.UseCustomDialogs Then
                Dim buttons(1) As String
                buttons(0) = AppGlobals.DecodeText("")
                buttons(1) = AppGlobals.DecodeText("")

                answer = AppGlobals.ShowChoiceDialog(Me.Handle, title, title, AppGlobals.DecodeText("v0.E4:13GK7;?9POFMT;MAXRQYJPJ_YUbWYOYgZOhkSWnWdhimin)wFrzmb #fj&ww!""tnys/)%2/(,&74'3(<#>'489=9>F26:4YL);5IQ;GTSJQXUHSI]WS`JV'"), "", buttons, _
                             AppGlobals.DecodeText(""), Me.CurrentFilePath, AppGlobals.DialogIcon.Question, Nothing)
                If answer <> 1 Then
                    IndexLoadDeclined = True
                    Me.ClearState()
                    Exit Sub
                End If

                IndexEntryCount = count
            Else
                message = AppGlobals.DecodeText("s-/:C28/1EI59=7NA6OR:>U>KOPTPUk") & vbCrLf & vbCrLf & _
                               AppGlobals.DecodeText("n?LKBIPM@KAUOKXANNUKQYJaVXNXTZTicXZenZ^b\7")

                answer = MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "RENRITIA Thumbs")
                If answer = MsgBoxResult.No Then
                    IndexLoadDeclined = True
                    Me.ClearState()
                    Exit Sub
                End If
                IndexEntryCount = count
            End If
        End If

        ' Trims to exactly count records. With count 0 the bound -1 leaves an empty array.
        ReDim Preserve IndexRecords(count - 1)

        ' Each sibling file name is made by replacing one text fragment of CurrentFilePath, and
        ' its existence is recorded in the matching Has flag.
        Dim filePath As String = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("55"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            HasThumbs32File = True
        Else
            HasThumbs32File = False
        End If

        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText(";9"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            HasThumbs96File = True
        Else
            HasThumbs96File = False
        End If

        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("59;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            HasThumbs256File = True
        Else
            HasThumbs256File = False
        End If

        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("558;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            HasThumbs1024File = True
        Else
            HasThumbs1024File = False
        End If

        ' Paging and display run only after IndexRecords and IndexEntryCount are final.
        CountIndexPages()
        AppGlobals.SelectedItemIndex = -1
        ShowPage(1)
        ShowFileInfo()
        ZoomFactor = 1
        EnableZoomButtons()
        UpdateImageButtons()

        If showProgress = True Then
            lblLoadIndex.Visible = False
            PB1.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the lstResults summary for the open file. Thumbs database files and size caches
    ''' other than the index return early. Only an index cache reaches the sibling-file listing and
    ''' the mapping lookup at the end.
    ''' </summary>
    Private Sub ShowFileInfo()
        Dim prefix As String = AppGlobals.DecodeText("")

        lblResults.Text = AppGlobals.DecodeText("")
        lstResults.Items.Clear()
        ' With no open file, a single message line is shown and nothing else is done.
        If CurrentFilePath = "" Then
            lstResults.Items.Add(AppGlobals.DecodeText("\#0w $y5'+y""$$"))
            Exit Sub
        End If

        ' Cache index files fall through past this block. A size cache shows its entry count and
        ' then may look up its mapping header.
        If IsThumbCacheFile Then
            If FileKind = OpenFileKind.CacheIndex Then
                lstResults.Items.Add(AppGlobals.DecodeText("") & IndexEntryCount)
            Else
                lstResults.Items.Add(prefix & SizeCacheEntryCount)
                ' The ReportStore is opened from a key built by reversing GetReversedStoreKey. It
                ' is searched for CurrentFileHash, and closed afterward only if it was opened.
                If bgc Then Exit Sub
                Dim ok As Boolean
                Dim cacheDb As New ReportStore
                Dim info As ReportStore.MappingHeader = Nothing
                ok = False

                Dim source As String = GetReversedStoreKey()
                source = ReverseString(source)
                ok = cacheDb.OpenStore(source)
                If ok = True Then
                    ok = cacheDb.FindMappingHeader(CurrentFileHash, 0, True, info)
                    If ok = True Then
                        lstResults.Items.Add(AppGlobals.DecodeText("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & info.EntryCount & AppGlobals.DecodeText(")oy%$wt(?"))
                    Else
                        lstResults.Items.Add(AppGlobals.DecodeText("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                    End If
                End If

                If cacheDb.IsOpen Then
                    cacheDb.CloseStore()
                End If

                Exit Sub
            End If
        Else
            ' Thumbs database branch: shows the row count, a note when names were numbered in
            ' tens, and the root entry time when its year is after 1970.
            lstResults.Items.Add(prefix & ThumbsDbEntryCount)
            If Me.EntriesNumberedInTens Then
                lstResults.Items.Add(AppGlobals.DecodeText(""))
            End If

            If RootModifiedTime.Year > 1970 Then
                lstResults.Items.Add(AppGlobals.DecodeText("") & RootModifiedTime.ToShortDateString & Chr(32) & RootModifiedTime.ToShortTimeString)
            End If

            Exit Sub
        End If

        ' The sibling existence checks are repeated here, so the flags match the disk even when
        ' this runs apart from LoadIndexFile.
        Dim filePath As String = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("55"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            HasThumbs32File = True
        Else
            HasThumbs32File = False
        End If

        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText(";9"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            HasThumbs96File = True
        Else
            HasThumbs96File = False
        End If

        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("59;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            HasThumbs256File = True
        Else
            HasThumbs256File = False
        End If

        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("558;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            HasThumbs1024File = True
        Else
            HasThumbs1024File = False
        End If

        ' Each of the four sibling names gets a tab-indented line, with the wording chosen by
        ' whether that file exists.
        lstResults.Items.Add(AppGlobals.DecodeText("\'wu(2y""& /8S"))
        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("55"))
        If HasThumbs32File Then
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        End If
        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText(";9"))
        If HasThumbs96File Then
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        End If
        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("59;"))
        If HasThumbs256File Then
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        End If
        filePath = CurrentFilePath.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("558;"))
        If HasThumbs1024File Then
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        End If

        ' Only index caches reach this point, so the FileKind test always passes here, and the
        ' lookup runs unless bgc is set.
        If Not bgc Then
            If Not (FileKind = OpenFileKind.ThumbsDb) And Not (FileKind = OpenFileKind.OtherSizeCache) Then
                Dim ok As Boolean
                Dim cacheDb As New ReportStore
                Dim info As ReportStore.MappingHeader = Nothing
                ok = False

                Dim source As String = GetReversedStoreKey()
                source = ReverseString(source)
                ok = cacheDb.OpenStore(source)
                If ok = True Then
                    ok = cacheDb.FindMappingHeader(CurrentFileHash, 0, True, info)
                    If ok = True Then
                        lstResults.Items.Add(AppGlobals.DecodeText("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & info.EntryCount & AppGlobals.DecodeText(")oy%$wt(?"))
                    Else
                        lstResults.Items.Add(AppGlobals.DecodeText("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                    End If
                End If

                If cacheDb.IsOpen Then
                    cacheDb.CloseStore()
                End If
            End If
        End If

        lstResults.Refresh()

    End Sub
#End Region

End Class
End Namespace
