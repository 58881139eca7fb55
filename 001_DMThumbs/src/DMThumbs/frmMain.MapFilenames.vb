Namespace DMThumbs
    Partial Public Class frmMain
        Inherits System.Windows.Forms.Form

#Region " File menu "

#Region " File - Open directory "

        ''' <summary>
        ''' Maps the filenames listed in the document listing file to the
        ''' cached document images and records them in the cache database.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub MapFilenames() Handles TS1.Btn2MapFilenamesClick
            ' With the store marked unavailable the method does no work; it only makes sure the
            ' Map button and its separator are shown, with the button disabled.
            If ReportStoreAvailable = False Then
                'MENUS AND BUTTONS---------------------------------
                TS1.btn2Sep.Visible = True
                TS1.btn2Map.Visible = True
                ' Disabling rather than hiding keeps the button in the toolbar while stopping
                ' further clicks until ReportStoreAvailable is set again elsewhere.
                TS1.btn2Map.Enabled = False
                Exit Sub
            End If

            'One final check to see if there is a backgrounder importing
            '  to the cache DB
            '=====================================================================
            If ReportStoreBusy = True Then
                ' A busy store means another import may be writing to it, so the mapping is
                ' refused with an error rather than writing at the same time.
                AppGlobals.ShowError(AppGlobals.DecodeText("%:8OG;GGKNNWA?SACCVI`OZc\^TXYiQUZ`Zojf[Ym__*"), "DM Thumbs", Me.Handle, AppGlobals.DecodeText(""))
                Exit Sub
            End If

            ' When AppGlobals.vj is True the method returns here without touching the toolbar or
            ' the store.
            If AppGlobals.vj = True Then
                Exit Sub
            End If

            ' An empty CurrentFilePath means no cache file is open; the Else branch at the end
            ' only resets the Map button to visible but disabled.
            If Me.CurrentFilePath <> "" Then

                'IMPORTING TO THE CACHE DB---------------------------------------------------------------
                '#########################################################################################
                If FileKind = frmMain.OpenFileKind.ThumbsDb Or FileKind = frmMain.OpenFileKind.OtherSizeCache Then
                    ' For these two file kinds no mapping is built: the Map button and separator
                    ' are hidden and nothing else in the method runs for them.
                    TS1.btn2Map.Enabled = False
                    TS1.btn2Map.Visible = False
                    TS1.btn2Sep.Visible = False

                Else

                    ' Ayol holds the Boolean result of each store, copy and lookup call in turn;
                    ' each check reads it right after the call that set it.
                    Dim Ayol As Boolean = False

                    Dim reportsDb As ReportStore = New ReportStore
                    Dim FilenameOnly As String
                    ' The key is fetched in reversed form and reversed back before use; every
                    ' OpenStore and CreateStore call below uses the key after this same two-step
                    ' reversal.
                    Dim storeKey As String = GetReversedStoreKey()
                    storeKey = ReverseString(storeKey)

                    ' A failed open here is final: unlike the reopen further down, there is no
                    ' attempt to create the store, and the reports tab is cleared and the store
                    ' marked unavailable.
                    Ayol = reportsDb.OpenStore(storeKey)
                    If Ayol = False Then
                        AppGlobals.ShowGenericError()
                        ClearReportsTab()
                        ReportStoreAvailable = False
                        Exit Sub
                    End If

                    'GET THE 0 - TH RECORD FROM THE Generals table
                    Dim mapHeader As ReportStore.MappingHeader
                    ' Looks up an existing mapping header for the open file's hash; the 0 and True
                    ' arguments are passed as shown, and a hit fills mapHeader, which is later
                    ' reused for the new header.
                    Ayol = reportsDb.FindMappingHeader(CurrentFileHash, 0, True, mapHeader)
                    Dim szmsg, szTitle As String
                    Dim response As MsgBoxResult
                    Dim dialogAnswer As AppGlobals.DialogOutcome

                    ' An existing mapping is replaced only with the user's consent; the message
                    ' shows its EntryCount so the user sees how many mapped entries would be lost.
                    If Ayol = True Then
                        '=============================================================
                        'Format the message for this action and show the user
                        szTitle = AppGlobals.DecodeText("Quys/]r'(yy")
                        szmsg = AppGlobals.DecodeText("#8:EN:>B<SA;NW>JQEBF\_GKLVdWL\]SSkR`Wo]Wjs") + CStr(mapHeader.EntryCount) + AppGlobals.DecodeText(")oy%$wt(?") + vbCrLf + vbCrLf & _
                                AppGlobals.DecodeText("")

                        ' UseCustomDialogs selects between a plain MsgBox and the task dialog;
                        ' both paths ask the same Yes/No question and act on the answer the same
                        ' way.
                        If AppGlobals.UseCustomDialogs = False Then
                            response = MsgBox(szmsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, szTitle)   ' Define title.
                            ' Answering No returns before anything is deleted, so the old mapping
                            ' header stays as it was.
                            If response = MsgBoxResult.No Then    ' User chose No.
                                Exit Sub
                            End If
                        Else
                            dialogAnswer = AppGlobals.ShowTaskDialog(Me.Handle, "DM Thumbs", szTitle, szmsg, AppGlobals.DialogButtons.YesOrNo, AppGlobals.DialogIcon.Question)
                            ' A No from the task dialog leaves the existing mapping untouched, the
                            ' same as the MsgBox route.
                            If dialogAnswer = AppGlobals.DialogOutcome.No Then
                                Exit Sub
                            End If

                        End If
                        '=============================================================

                        'Update the record
                        Ayol = reportsDb.DeleteMappingHeader(mapHeader.HeaderId)
                    End If

                    ' The store is closed before the long copy and lookup; a new ReportStore
                    ' instance reopens it only once the mapping rows are ready to be written.
                    reportsDb.CloseStore()

                    ' The path starts with the first character of the Program Files folder path,
                    ' its drive letter, so for Program Files on drive C it becomes C followed by
                    ' text from AppGlobals.IndexedText(2).
                    FilenameOnly = My.Computer.FileSystem.SpecialDirectories.ProgramFiles.Substring(0, 1) + AppGlobals.IndexedText(2, "")
                    MapDatabasePath = FilenameOnly + AppGlobals.DecodeText("")

                    ' Three routes follow: the built path when UseSystemMapDatabase is set and the
                    ' file exists, a file picker when it is set but missing, and a file picker
                    ' when it is not set.
                    If UseSystemMapDatabase Then
                        ' Only an existing file is used from the built path; if it is missing the
                        ' Else branch asks the user to locate the index database instead.
                        If My.Computer.FileSystem.FileExists(MapDatabasePath) Then

                            Dim DeskewImportedFromDBTable As String
                            ' The working copy goes to a fixed name in the user's temp folder, so
                            ' each run overwrites the same temp file.
                            DeskewImportedFromDBTable = My.Computer.FileSystem.SpecialDirectories.Temp

                            ' The temp folder path may lack a trailing separator; adding one keeps
                            ' the file name from being joined onto the folder name.
                            If DeskewImportedFromDBTable.EndsWith("\") = False Then
                                DeskewImportedFromDBTable &= "\"
                            End If
                            DeskewImportedFromDBTable &= "gswedb.tmp"

                            ' A leftover temp file from an earlier interrupted run is removed so
                            ' the copy starts clean.
                            If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                            End If

                            ' This one dialog serves every stage that follows: copy, key
                            ' collection, lookup, free-space lookup and row writing, and its
                            ' CancelledOp flag is checked after each long step that can be
                            ' cancelled.
                            Dim DialogWithProgressBar2 As ProgressDialog = New ProgressDialog
                            DialogWithProgressBar2.Text = AppGlobals.DecodeText("^s()#)#8$(,&0$1*9")
                            DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("^02<-3-B?28/;DAX554N:>B<abc")
                            DialogWithProgressBar2.GeneralUse = True
                            DialogWithProgressBar2.StartPosition = FormStartPosition.CenterScreen
                            DialogWithProgressBar2.btnCancel.Text = AppGlobals.DecodeText(AppGlobals.CancelCaption)
                            DialogWithProgressBar2.btnCancel.Enabled = True
                            ' Show followed by Refresh paints the dialog before the blocking copy
                            ' starts, so it is visible while the first work runs.
                            DialogWithProgressBar2.Show()
                            DialogWithProgressBar2.Refresh()

                            ' The index database is read only through this temp copy, so
                            ' SearchIndexReader never opens the source file at MapDatabasePath.
                            Ayol = AppGlobals.CopyFileWithProgress(MapDatabasePath, DeskewImportedFromDBTable, DialogWithProgressBar2)
                            ' A failed copy, whether cancelled or not, deletes any partial temp
                            ' file, closes the dialog and ends the method; both branches do the
                            ' same cleanup.
                            If Ayol = False Then
                                If DialogWithProgressBar2.CancelledOp = True Then
                                    'delete the file here FYI
                                    If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                    End If
                                Else
                                    'delete the file here FYI
                                    If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                    End If
                                End If
                                ' Close is followed by Dispose on every exit that ends the
                                ' dialog's use, so the form's resources are released rather than
                                ' only hidden.
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()
                                Exit Sub
                            End If
                            '======================================================================================

                            DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("`)w &,&;b+/)@s,.<STU")
                            ' The bar is reset to 0 before key collection reuses it.
                            DialogWithProgressBar2.gspb.Value = 0

                            ' The reader is created here but opened on the temp copy only after
                            ' the entry keys have been collected.
                            Dim indexReader As SearchIndexReader = New SearchIndexReader

                            Dim objArray() As String   '  OF CLASS h
                            ' CacheIndex files get GetEntryHashes(True, ...) and every other kind
                            ' except the two rejected below gets GetEntryHashes(False, ...); the
                            ' result supplies the keys that every later array is indexed by.
                            If FileKind = OpenFileKind.CacheIndex Then
                                objArray = GetEntryHashes(True, DialogWithProgressBar2)

                            ElseIf FileKind = OpenFileKind.ThumbsDb Or FileKind = OpenFileKind.OtherSizeCache Then
                                ' This repeats the file-kind check made before the store was
                                ' opened; in this branch the toolbar is hidden and the temp file
                                ' removed before leaving.
                                TS1.btn2Map.Enabled = False
                                TS1.btn2Map.Visible = False
                                TS1.btn2Sep.Visible = False

                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()

                                If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                    My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                End If

                                Exit Sub
                            Else
                                objArray = GetEntryHashes(False, DialogWithProgressBar2)

                            End If

                            ' No key array means nothing can be looked up, so the dialog is closed
                            ' and the temp file removed before returning.
                            If objArray Is Nothing Then
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()

                                If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                    My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                End If
                                Exit Sub

                            End If

                            Dim ArrayResizeAmount As Integer = 20

                            Dim TempFilename() As String
                            ' TempFilename and DBFilename are sized to match objArray, so index i
                            ' in all three refers to the same entry; this alignment is what the
                            ' later loops depend on.
                            ReDim TempFilename(objArray.Length - 1)
                            Dim DBFilename() As String
                            ReDim DBFilename(objArray.Length - 1)

                            DialogWithProgressBar2.printLabel.Text = AppGlobals.IndexedText(4, "")
                            DialogWithProgressBar2.gspb.Value = 0

                            ' Opening the temp copy must come after the copy finished and before
                            ' GetData, which reads from it.
                            indexReader.Open(DeskewImportedFromDBTable)

                            ' TempFilename is seeded with the keys and handed to GetData with the
                            ' dialog; the loop after it reads each slot as the lookup result for
                            ' the key at the same index.
                            Array.Copy(objArray, 0, TempFilename, 0, objArray.Length)
                            indexReader.GetData(TempFilename, DialogWithProgressBar2)
                            ' A cancel during the lookup abandons the whole mapping; nothing has
                            ' been written to the store yet apart from any header deleted earlier.
                            If (DialogWithProgressBar2.CancelledOp = True) Then
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()

                                If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                    Try
                                        ' The reader is closed before the delete because the temp
                                        ' file is still open through it; any error from either
                                        ' step is ignored.
                                        indexReader.Close()
                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                    Catch ex As Exception

                                    End Try
                                End If

                                Exit Sub
                            End If

                            ' Slots left as Nothing or holding the marker \\NOENTRY are treated as
                            ' misses and stay Nothing in DBFilename; only real names are carried
                            ' over.
                            For i As Integer = 0 To TempFilename.Length - 1
                                If ((TempFilename(i) Is Nothing) Or (TempFilename(i) = "\\NOENTRY")) Then

                                Else
                                    DBFilename(i) = TempFilename(i)
                                End If
                            Next

                            'Try to reinsert the qpw file here - part of the retrieval process as well
                            If AppGlobals.SearchFreespace = True Then
                                ' The free-space pass runs only for keys the first lookup left
                                ' unresolved, collected into ArrayObj in objArray order.
                                Dim unnamedCount As Integer = 0
                                Dim ArrayObj() As String
                                ReDim ArrayObj(0)

                                ' Comparing a String with = Nothing in Visual Basic also matches
                                ' an empty string, so entries resolved to "" are retried as well.
                                For ex As Integer = 0 To DBFilename.Length - 1
                                    If DBFilename(ex) = Nothing Then
                                        unnamedCount = unnamedCount + 1
                                        ' ArrayObj starts with one slot, so the first miss fills
                                        ' slot 0 and each later miss grows it by one; with misses
                                        ' at indexes 1 and 2, ArrayObj ends as the keys
                                        ' objArray(1) and objArray(2).
                                        If unnamedCount > 1 Then
                                            ReDim Preserve ArrayObj(ArrayObj.Length)
                                            ArrayObj(ArrayObj.Length - 1) = objArray(ex)

                                        Else
                                            ArrayObj(0) = objArray(ex)
                                        End If
                                    End If
                                Next

                                ' With every key already resolved the second lookup is skipped and
                                ' the reader goes straight to Close.
                                If unnamedCount > 0 Then
                                    DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("")
                                    DialogWithProgressBar2.gspb.Value = 0

                                    ' A fresh array the size of ArrayObj receives the unresolved
                                    ' keys, so slot per of TempFilename and ArrayObj refer to the
                                    ' same key after the free-space lookup.
                                    TempFilename = New String(ArrayObj.Length - 1) {}
                                    Array.Copy(ArrayObj, 0, TempFilename, 0, ArrayObj.Length)

                                    ' Results come back in TempFilename in the same order as
                                    ' ArrayObj, using the same Nothing or \\NOENTRY misses as
                                    ' GetData.
                                    indexReader.GetDataFromFreeSpace(TempFilename, DialogWithProgressBar2)

                                    ' A cancel here closes the reader and deletes the temp file
                                    ' inside a Try that ignores errors, then leaves without
                                    ' writing anything.
                                    If (DialogWithProgressBar2.CancelledOp = True) Then
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()

                                        Try
                                            indexReader.Close()
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        Catch ex As Exception

                                        End Try

                                        Exit Sub
                                    End If

                                    'now look through the recall array and
                                    For per As Integer = 0 To TempFilename.Length - 1
                                        ' Misses from the free-space pass are skipped, so those
                                        ' keys keep Nothing in DBFilename and are dropped during
                                        ' compaction.
                                        If (TempFilename(per) Is Nothing) Or (TempFilename(per) = "\\NOENTRY") Then

                                        Else
                                            ' The position in objArray is found by a linear key
                                            ' search, and only the first matching index gets the
                                            ' name, so a key present twice in objArray fills only
                                            ' its first occurrence.
                                            For Ix As Integer = 0 To objArray.Length - 1
                                                If objArray(Ix) = ArrayObj(per) Then
                                                    DBFilename(Ix) = TempFilename(per)
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    Next
                                End If

                            End If
                            ' The reader must be closed before the temp file can be deleted just
                            ' below.
                            indexReader.Close()

                            'Now delete the temp working file so things work again the very next time
                            If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                ' Failure to delete the temp file is ignored; the next run deletes
                                ' any leftover file before copying.
                                Try
                                    My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                Catch ex As Exception
                                End Try
                            End If

                            ' StorageArray2 starts at full length and is filled from index 0 with
                            ' resolved pairs only, so indx ends as the count of mapped entries.
                            Dim StorageArray2(DBFilename.Length - 1) As ReportStore.MappingRow        'My storage array -- containing the relevant components
                            Dim indx As Integer = 0
                            ' For DBFilename holding a name, Nothing and another name, the first
                            ' and third entries land in StorageArray2(0) and StorageArray2(1) with
                            ' their keys, and indx ends at 2.
                            For hx As Integer = 0 To objArray.Length - 1
                                If DBFilename(hx) = Nothing Then
                                    'Shorten the list by not adding it
                                Else
                                    StorageArray2(indx).MappedFileName = DBFilename(hx)
                                    StorageArray2(indx).EntryKey = objArray(hx)

                                    'array value assignments
                                    indx = indx + 1

                                End If
                            Next

                            'shorten my arrays?
                            If indx > 0 Then
                                ' ReDim Preserve trims StorageArray2 to exactly indx pairs, which
                                ' is the array later passed to ApplyFileMappings.
                                ReDim Preserve StorageArray2(0 To indx - 1)
                                ' objArray and DBFilename are not read again after compaction, so
                                ' they are cut down to one slot.
                                ReDim objArray(0)
                                ReDim DBFilename(0)
                            Else
                                ' With no resolved pairs StorageArray2 keeps one empty element; it
                                ' is not read when indx is 0 because the row writing and report
                                ' update are skipped.
                                ReDim StorageArray2(0)
                            End If

                            'Open up the database for reading and writing
                            storeKey = GetReversedStoreKey()
                            ' The key is rebuilt with the same reversal as the first open before
                            ' reopening the store.
                            storeKey = ReverseString(storeKey)
                            ' A new ReportStore instance is used because the first one was closed
                            ' before the copy started.
                            reportsDb = New ReportStore

                            ' Unlike the first open, a NoStore status leads to creating the store
                            ' and opening it again; any other failure ends the method.
                            Ayol = reportsDb.OpenStore(storeKey)
                            If Ayol = False Then
                                'SEE FORM LOAD BEHAVIORS ON HOW WE GET HERE
                                If reportsDb.InternalError = ReportStore.StoreStatus.NoStore Then
                                    ' Each failure from here on shows the generic error, clears
                                    ' the reports tab, marks the store unavailable and closes the
                                    ' dialog before returning.
                                    Ayol = reportsDb.CreateStore(storeKey)
                                    If Ayol = False Then
                                        AppGlobals.ShowGenericError()
                                        ClearReportsTab()
                                        ReportStoreAvailable = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Exit Sub
                                    End If
                                    ' A freshly created store still has to be opened before
                                    ' headers and rows can be added.
                                    Ayol = reportsDb.OpenStore(storeKey)
                                    If Ayol = False Then
                                        AppGlobals.ShowGenericError()
                                        ClearReportsTab()
                                        ReportStoreAvailable = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Exit Sub
                                    End If
                                Else
                                    ' Any open failure other than NoStore cannot be recovered
                                    ' here.
                                    AppGlobals.ShowGenericError()
                                    ClearReportsTab()
                                    ReportStoreAvailable = False
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()
                                    Exit Sub
                                End If
                            End If

                            '#########################################################################################
                            Dim glast As Integer

                            ' A negative result is treated as failure; otherwise the new header id
                            ' is one above the last one.
                            glast = reportsDb.GetLastMappingHeaderId()
                            If glast < 0 Then
                                AppGlobals.ShowGenericError()
                                ClearReportsTab()
                                ReportStoreAvailable = False
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()
                                Try
                                    reportsDb.CloseStore()
                                Catch ex As Exception

                                End Try
                                Exit Sub
                            End If
                            ' With a last header id of 7 the new header gets id 8.
                            glast += 1

                            ' mapHeader is the variable filled by the earlier lookup; only the
                            ' date fields, id, count and hash are set here, so anything else it
                            ' held comes along unchanged.
                            mapHeader.MapDate = Now
                            ' The date is also stored as an OLE Automation double taken from the
                            ' same value, so both fields describe the same instant.
                            mapHeader.MapOADate = mapHeader.MapDate.ToOADate()
                            mapHeader.HeaderId = glast
                            ' EntryCount is the number of resolved pairs, and a header is written
                            ' even when that number is 0.
                            mapHeader.EntryCount = indx       'write the number of documents processed as an item count.
                            mapHeader.CacheFileHash = CurrentFileHash
                            ' The header must exist before the rows, because each row stores its
                            ' id as ParentHeaderId.
                            Ayol = reportsDb.AddMappingHeader(mapHeader)
                            If Ayol = False Then
                                AppGlobals.ShowGenericError()
                                ClearReportsTab()
                                ReportStoreAvailable = False
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()

                                Try
                                    reportsDb.CloseStore()
                                Catch ex As Exception

                                End Try
                                Exit Sub
                            End If

                            ' Rows, the report update and the grid refresh happen only when at
                            ' least one entry was resolved; the header alone is kept otherwise.
                            If indx > 0 Then
                                Dim mapRow As ReportStore.MappingRow

                                ' One mapRow variable is reused for every row; ParentHeaderId is
                                ' set once, and only RowId, MappedFileName and EntryKey change in
                                ' the loop.
                                mapRow.ParentHeaderId = mapHeader.HeaderId       'from the generals entry

                                ' Row ids carry on from the store's last row id; a negative value
                                ' is treated as failure.
                                glast = reportsDb.GetLastMappingRowId()
                                If glast < 0 Then
                                    AppGlobals.ShowGenericError()
                                    ClearReportsTab()
                                    ReportStoreAvailable = False
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()
                                    Try
                                        reportsDb.CloseStore()
                                    Catch ex As Exception

                                    End Try
                                    Exit Sub
                                End If

                                DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("i*zx1'-'<&$8&((;.STU")        'Processing files
                                ' The maximum is indx minus 1 because the loop sets Value from 0
                                ' to indx minus 1; with one row both are 0.
                                DialogWithProgressBar2.gspb.Maximum = indx - 1

                                DialogWithProgressBar2.Refresh()

                                Dim eu As Integer
                                For eu = 0 To indx - 1
                                    ' DoEvents lets the dialog repaint and the form handle
                                    ' messages while rows are written one at a time.
                                    My.Application.DoEvents()
                                    DialogWithProgressBar2.gspb.Value = eu
                                    DialogWithProgressBar2.BringToFront()
                                    ' Starting from a last row id of 41, three rows get ids 42, 43
                                    ' and 44.
                                    glast += 1
                                    mapRow.RowId = glast
                                    mapRow.MappedFileName = StorageArray2(eu).MappedFileName     'The DB filename
                                    mapRow.EntryKey = StorageArray2(eu).EntryKey

                                    ' Each row pairs one mapped file name with the entry key it
                                    ' was resolved for, under the header added above.
                                    Ayol = reportsDb.AddMappingRow(mapRow)
                                Next

                                '====================================================================
                                'Now Read the items back
                                Dim fileReport As ReportStore.ReportHeader

                                ' fileReport is cleared first so no earlier field values remain
                                ' when FindReport fills it.
                                ClearReportInfo(fileReport)
                                ' Finds the report stored for the same file hash, using the same 0
                                ' and True arguments as the header lookup.
                                Ayol = reportsDb.FindReport(CurrentFileHash, 0, True, fileReport)

                                If Ayol = True Then
                                    ' The new mappings go into the report by header id together
                                    ' with the compacted pairs.
                                    Ayol = reportsDb.ApplyFileMappings(fileReport, mapHeader.HeaderId, StorageArray2)
                                    ' The grid is reloaded only when the updated report is the one
                                    ' currently active, so another active report's grid is left as
                                    ' it is.
                                    If AppGlobals.ActiveReport.Id = fileReport.Id Then     'searching for the procedure.ini book type code.

                                        ' Rows are cleared first so FillReportGrid does not add to
                                        ' the old contents.
                                        dgv1.Rows.Clear()
                                        Ayol = reportsDb.FillReportGrid(fileReport.Id, False, dgv1)

                                    End If
                                End If

                                '====================================================================
                            End If
                            'Dialog box is gone
                            DialogWithProgressBar2.Close()
                            ' The dialog is disposed before the result message so it does not stay
                            ' on screen behind it.
                            DialogWithProgressBar2.Dispose()

                            ' The message includes indx, the number of entries mapped, between two
                            ' pieces of text from AppGlobals.IndexedText(8).
                            Dim resultMessage As String = AppGlobals.IndexedText(8, "") + vbCrLf + vbCrLf + CStr(indx) + AppGlobals.IndexedText(8, "")
                            If AppGlobals.UseCustomDialogs = False Then
                                MsgBox(resultMessage, MsgBoxStyle.Information, "DM Thumbs")
                            Else
                                Dim DoneAns As AppGlobals.DialogOutcome = AppGlobals.ShowTaskDialog(Me.Handle, "DM Thumbs", AppGlobals.IndexedText(8, ""), resultMessage, AppGlobals.DialogButtons.OkOnly, AppGlobals.DialogIcon.Information)
                            End If

                            ' The store opened for writing is closed only after the summary has
                            ' been shown.
                            reportsDb.CloseStore()

                            ' If thumbnails are selected they are all deselected and the list gets
                            ' focus; with no selection ShowFileInfo runs instead.
                            If lvwCacheThumbs.SelectedItems.Count > 0 Then
                                'clear the selected items list
                                For Each item2 As ListViewItem In lvwCacheThumbs.Items
                                    If item2.Selected Then
                                        item2.Selected = False
                                    End If
                                Next
                                ' Select gives focus to the list after its selection has been
                                ' cleared.
                                lvwCacheThumbs.Select()
                            Else
                                ShowFileInfo()
                            End If

                        Else

                            ' StartFolderMode 3 opens the picker at AppGlobals.LastFolder when
                            ' that folder still exists; every other case uses My Documents.
                            If AppGlobals.StartFolderMode = 3 Then
                                If My.Computer.FileSystem.DirectoryExists(AppGlobals.LastFolder) Then
                                    OFD1.InitialDirectory = AppGlobals.LastFolder
                                Else

                                    OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                                End If

                            Else
                                OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments

                            End If

                            ' The picker allows a single file; its title and filter come from
                            ' AppGlobals.DecodeText.
                            With OFD1
                                .Title = AppGlobals.DecodeText("")
                                .Filter = AppGlobals.DecodeText("v.4+7@=Fl nJq:>8GPY\a>>=`|chEED")
                                .FileName = ""
                                .Multiselect = False    'False - just one file is expected to be selected at a time.

                                ' Cancelling the picker skips all mapping work; only the selection
                                ' step after this block still runs.
                                If .ShowDialog() = DialogResult.OK Then

                                    ' DoEvents and Refresh repaint the form where the picker was
                                    ' before the blocking copy begins.
                                    My.Application.DoEvents()
                                    Me.Refresh()

                                    ' The chosen file replaces the built path in MapDatabasePath
                                    ' and is used as the source of the copy.
                                    MapDatabasePath = .FileName

                                    Dim DeskewImportedFromDBTable As String
                                    ' From here the steps match the system-database route above,
                                    ' starting with the same fixed temp file name.
                                    DeskewImportedFromDBTable = My.Computer.FileSystem.SpecialDirectories.Temp

                                    ' The trailing separator is added only when missing, as in the
                                    ' route above.
                                    If DeskewImportedFromDBTable.EndsWith("\") = False Then
                                        DeskewImportedFromDBTable &= "\"
                                    End If
                                    DeskewImportedFromDBTable &= "gswedb.tmp"

                                    ' A stale temp file is removed before the copy starts.
                                    If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                    End If

                                    ' The same progress dialog setup as above, except the Cancel
                                    ' caption comes from a fixed string instead of
                                    ' AppGlobals.CancelCaption.
                                    Dim DialogWithProgressBar2 As ProgressDialog = New ProgressDialog
                                    DialogWithProgressBar2.Text = AppGlobals.DecodeText("^s()#)#8$(,&0$1*9")
                                    DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("^02<-3-B?28/;DAX554N:>B<abc")
                                    DialogWithProgressBar2.GeneralUse = True
                                    DialogWithProgressBar2.StartPosition = FormStartPosition.CenterScreen
                                    DialogWithProgressBar2.btnCancel.Text = AppGlobals.DecodeText("Ihvlow")
                                    DialogWithProgressBar2.btnCancel.Enabled = True
                                    DialogWithProgressBar2.Show()

                                    ' The picked file is copied to the temp path, and all reads
                                    ' use the copy.
                                    Ayol = AppGlobals.CopyFileWithProgress(MapDatabasePath, DeskewImportedFromDBTable, DialogWithProgressBar2)
                                    ' A failed or cancelled copy removes any partial temp file and
                                    ' ends the method.
                                    If Ayol = False Then
                                        If DialogWithProgressBar2.CancelledOp = True Then
                                            'delete the file here FYI
                                            If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                                My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                            End If
                                        Else
                                            'delete the file here FYI
                                            If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                                My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                            End If
                                        End If
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Exit Sub
                                    End If
                                    '======================================================================================

                                    DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("`)w &,&;b+/)@s,.<STU")
                                    ' The bar is reset before key collection.
                                    DialogWithProgressBar2.gspb.Value = 0

                                    Dim indexReader As SearchIndexReader = New SearchIndexReader

                                    Dim objArray() As String   '  OF CLASS h
                                    ' The keys come from GetEntryHashes in the same way as above,
                                    ' chosen by FileKind.
                                    If FileKind = OpenFileKind.CacheIndex Then
                                        objArray = GetEntryHashes(True, DialogWithProgressBar2)

                                    ElseIf FileKind = OpenFileKind.ThumbsDb Or FileKind = OpenFileKind.OtherSizeCache Then
                                        ' The same repeated file-kind check as above: toolbar
                                        ' hidden, dialog closed, temp file removed.
                                        TS1.btn2Map.Enabled = False
                                        TS1.btn2Map.Visible = False
                                        TS1.btn2Sep.Visible = False

                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()

                                        If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        End If

                                        Exit Sub
                                    Else
                                        objArray = GetEntryHashes(False, DialogWithProgressBar2)

                                    End If

                                    ' Without keys there is nothing to map, so the method cleans
                                    ' up and returns.
                                    If objArray Is Nothing Then
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()

                                        If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        End If
                                        Exit Sub

                                    End If

                                    Dim ArrayResizeAmount As Integer = 20

                                    Dim TempFilename() As String
                                    ' Both arrays match objArray's length so each index refers to
                                    ' the same entry.
                                    ReDim TempFilename(objArray.Length - 1)
                                    Dim DBFilename() As String
                                    ReDim DBFilename(objArray.Length - 1)

                                    DialogWithProgressBar2.printLabel.Text = AppGlobals.IndexedText(4, "")
                                    DialogWithProgressBar2.gspb.Value = 0

                                    ' The reader is opened on the temp copy only after the keys
                                    ' are known.
                                    indexReader.Open(DeskewImportedFromDBTable)

                                    Array.Copy(objArray, 0, TempFilename, 0, objArray.Length)
                                    ' GetData receives the keys in TempFilename; the slots are
                                    ' then read as lookup results at the same indexes.
                                    indexReader.GetData(TempFilename, DialogWithProgressBar2)
                                    ' Cancelling the lookup closes the reader and deletes the temp
                                    ' file, ignoring errors, then returns.
                                    If (DialogWithProgressBar2.CancelledOp = True) Then
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()

                                        If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                            Try
                                                indexReader.Close()
                                                My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                            Catch ex As Exception

                                            End Try
                                        End If

                                        Exit Sub
                                    End If

                                    ' Only real names are copied into DBFilename; Nothing and
                                    ' \\NOENTRY stay as misses.
                                    For i As Integer = 0 To TempFilename.Length - 1
                                        If ((TempFilename(i) Is Nothing) Or (TempFilename(i) = "\\NOENTRY")) Then

                                        Else
                                            DBFilename(i) = TempFilename(i)
                                        End If
                                    Next

                                    'Try to reinsert the qpw file here - part of the retrieval process as well
                                    If AppGlobals.SearchFreespace = True Then
                                        ' Unresolved keys are gathered in objArray order for the
                                        ' free-space pass.
                                        Dim unnamedCount As Integer = 0
                                        Dim ArrayObj() As String
                                        ReDim ArrayObj(0)

                                        For ex As Integer = 0 To DBFilename.Length - 1
                                            ' = Nothing also matches empty strings, so those
                                            ' entries are retried too.
                                            If DBFilename(ex) = Nothing Then
                                                unnamedCount = unnamedCount + 1
                                                ' ArrayObj grows by one slot for each miss after the
                                                ' first, which fills the starting slot.
                                                If unnamedCount > 1 Then
                                                    ReDim Preserve ArrayObj(ArrayObj.Length)
                                                    ArrayObj(ArrayObj.Length - 1) = objArray(ex)

                                                Else
                                                    ArrayObj(0) = objArray(ex)
                                                End If
                                            End If
                                        Next

                                        ' The free-space lookup runs only if at least one key is
                                        ' still unresolved.
                                        If unnamedCount > 0 Then
                                            DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("")
                                            DialogWithProgressBar2.gspb.Value = 0

                                            ' A new array of the unresolved keys keeps slot per
                                            ' aligned with ArrayObj(per).
                                            TempFilename = New String(ArrayObj.Length - 1) {}
                                            Array.Copy(ArrayObj, 0, TempFilename, 0, ArrayObj.Length)

                                            ' Results come back in place, in ArrayObj order.
                                            indexReader.GetDataFromFreeSpace(TempFilename, DialogWithProgressBar2)

                                            ' Here the close and delete run only when the temp
                                            ' file exists; errors are ignored.
                                            If (DialogWithProgressBar2.CancelledOp = True) Then
                                                DialogWithProgressBar2.Close()
                                                DialogWithProgressBar2.Dispose()

                                                If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                                    Try
                                                        indexReader.Close()
                                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                                    Catch ex As Exception

                                                    End Try
                                                End If

                                                Exit Sub
                                            End If

                                            'now look through the recall array and
                                            For per As Integer = 0 To TempFilename.Length - 1
                                                ' Free-space misses leave the entry as Nothing so
                                                ' compaction drops it.
                                                If (TempFilename(per) Is Nothing) Or (TempFilename(per) = "\\NOENTRY") Then

                                                Else
                                                    ' The first index in objArray with the same key
                                                    ' receives the name.
                                                    For Ix As Integer = 0 To objArray.Length - 1
                                                        If objArray(Ix) = ArrayObj(per) Then
                                                            DBFilename(Ix) = TempFilename(per)
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        End If

                                    End If
                                    ' The reader is closed before the temp file is deleted.
                                    indexReader.Close()

                                    'Now delete the temp working file so things work again the very next time
                                    If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                        Try
                                            ' Delete errors are ignored; the next run removes any
                                            ' leftover file first.
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        Catch ex As Exception
                                        End Try
                                    End If

                                    Dim StorageArray2(DBFilename.Length - 1) As ReportStore.MappingRow        'My storage array -- containing the relevant components
                                    Dim indx As Integer = 0
                                    ' Only resolved pairs are packed from index 0, and indx counts
                                    ' them.
                                    For hx As Integer = 0 To objArray.Length - 1
                                        If DBFilename(hx) = Nothing Then
                                            'Shorten the list by not adding it
                                        Else
                                            StorageArray2(indx).MappedFileName = DBFilename(hx)
                                            StorageArray2(indx).EntryKey = objArray(hx)

                                            'array value assignments
                                            indx = indx + 1

                                        End If
                                    Next

                                    'shorten my arrays?
                                    If indx > 0 Then
                                        ' The storage array is trimmed to indx pairs, and the two
                                        ' arrays that are no longer needed are cut to one slot.
                                        ReDim Preserve StorageArray2(0 To indx - 1)
                                        ReDim objArray(0)
                                        ReDim DBFilename(0)
                                    Else
                                        ' With no pairs the single empty element is never read,
                                        ' because the writing below needs indx above 0.
                                        ReDim StorageArray2(0)
                                    End If

                                    'Open up the database for reading and writing
                                    storeKey = GetReversedStoreKey()
                                    ' The store key goes through the same reversal as before.
                                    storeKey = ReverseString(storeKey)
                                    reportsDb = New ReportStore

                                    ' NoStore leads to create then open; any other failure ends
                                    ' the method with the reports tab cleared.
                                    Ayol = reportsDb.OpenStore(storeKey)
                                    If Ayol = False Then
                                        'SEE FORM LOAD BEHAVIORS ON HOW WE GET HERE
                                        If reportsDb.InternalError = ReportStore.StoreStatus.NoStore Then
                                            Ayol = reportsDb.CreateStore(storeKey)
                                            If Ayol = False Then
                                                AppGlobals.ShowGenericError()
                                                ClearReportsTab()
                                                ReportStoreAvailable = False
                                                DialogWithProgressBar2.Close()
                                                DialogWithProgressBar2.Dispose()
                                                Exit Sub
                                            End If
                                            Ayol = reportsDb.OpenStore(storeKey)
                                            If Ayol = False Then
                                                AppGlobals.ShowGenericError()
                                                ClearReportsTab()
                                                ReportStoreAvailable = False
                                                DialogWithProgressBar2.Close()
                                                DialogWithProgressBar2.Dispose()
                                                Exit Sub
                                            End If
                                        Else
                                            AppGlobals.ShowGenericError()
                                            ClearReportsTab()
                                            ReportStoreAvailable = False
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()
                                            Exit Sub
                                        End If
                                    End If

                                    '#########################################################################################
                                    Dim glast As Integer

                                    ' The new header id is the last header id plus one; a negative
                                    ' result is failure.
                                    glast = reportsDb.GetLastMappingHeaderId()
                                    If glast < 0 Then
                                        AppGlobals.ShowGenericError()
                                        ClearReportsTab()
                                        ReportStoreAvailable = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Try
                                            reportsDb.CloseStore()
                                        Catch ex As Exception

                                        End Try
                                        Exit Sub
                                    End If
                                    glast += 1

                                    ' The same header fields are set as in the first route,
                                    ' reusing mapHeader.
                                    mapHeader.MapDate = Now
                                    mapHeader.MapOADate = mapHeader.MapDate.ToOADate()
                                    mapHeader.HeaderId = glast
                                    ' The count written is the number of resolved pairs, possibly
                                    ' 0.
                                    mapHeader.EntryCount = indx       'write the number of documents processed as an item count.
                                    mapHeader.CacheFileHash = CurrentFileHash
                                    ' The header is added before the rows that refer to its id.
                                    Ayol = reportsDb.AddMappingHeader(mapHeader)
                                    If Ayol = False Then
                                        AppGlobals.ShowGenericError()
                                        ClearReportsTab()
                                        ReportStoreAvailable = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()

                                        Try
                                            reportsDb.CloseStore()
                                        Catch ex As Exception

                                        End Try
                                        Exit Sub
                                    End If

                                    ' With zero pairs the header stays without rows and the report
                                    ' is not updated.
                                    If indx > 0 Then
                                        Dim mapRow As ReportStore.MappingRow

                                        mapRow.ParentHeaderId = mapHeader.HeaderId       'from the generals entry

                                        ' Row ids continue from the last row id in the store.
                                        glast = reportsDb.GetLastMappingRowId()
                                        If glast < 0 Then
                                            AppGlobals.ShowGenericError()
                                            ClearReportsTab()
                                            ReportStoreAvailable = False
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()
                                            Try
                                                reportsDb.CloseStore()
                                            Catch ex As Exception

                                            End Try
                                            Exit Sub
                                        End If

                                        DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("i*zx1'-'<&$8&((;.STU")        'Processing files
                                        ' The maximum matches the last loop index, indx minus 1.
                                        DialogWithProgressBar2.gspb.Maximum = indx - 1

                                        DialogWithProgressBar2.Refresh()

                                        Dim eu As Integer
                                        For eu = 0 To indx - 1
                                            ' DoEvents keeps the dialog painting while the rows
                                            ' are written.
                                            My.Application.DoEvents()
                                            DialogWithProgressBar2.gspb.Value = eu
                                            DialogWithProgressBar2.BringToFront()
                                            glast += 1
                                            ' Each row takes the next id after the last one.
                                            mapRow.RowId = glast
                                            mapRow.MappedFileName = StorageArray2(eu).MappedFileName     'The DB filename
                                            mapRow.EntryKey = StorageArray2(eu).EntryKey

                                            Ayol = reportsDb.AddMappingRow(mapRow)
                                        Next

                                        '====================================================================
                                        'Now Read the items back
                                        Dim fileReport As ReportStore.ReportHeader

                                        ClearReportInfo(fileReport)
                                        ' The report for the same file hash receives the new
                                        ' mappings.
                                        Ayol = reportsDb.FindReport(CurrentFileHash, 0, True, fileReport)

                                        If Ayol = True Then
                                            Ayol = reportsDb.ApplyFileMappings(fileReport, mapHeader.HeaderId, StorageArray2)
                                            ' The grid is reloaded only when the updated report is
                                            ' the active one.
                                            If AppGlobals.ActiveReport.Id = fileReport.Id Then     'searching for the procedure.ini book type code.

                                                dgv1.Rows.Clear()
                                                Ayol = reportsDb.FillReportGrid(fileReport.Id, False, dgv1)

                                            End If
                                        End If

                                        '====================================================================
                                    End If
                                    'Dialog box is gone
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()

                                    ' The summary shows how many entries were mapped.
                                    Dim resultMessage As String = AppGlobals.IndexedText(8, "") + vbCrLf + vbCrLf + CStr(indx) + AppGlobals.IndexedText(8, "")
                                    If AppGlobals.UseCustomDialogs = False Then
                                        MsgBox(resultMessage, MsgBoxStyle.Information, "DM Thumbs")
                                    Else
                                        Dim DoneAns As AppGlobals.DialogOutcome = AppGlobals.ShowTaskDialog(Me.Handle, "DM Thumbs", AppGlobals.IndexedText(8, ""), resultMessage, AppGlobals.DialogButtons.OkOnly, AppGlobals.DialogIcon.Information)
                                    End If

                                    ' The writing store is closed after the summary.
                                    reportsDb.CloseStore()

                                End If

                            End With
                        End If

                        ' This selection step runs after both the system-database route and the
                        ' picker route that is used when the built path is missing.
                        If lvwCacheThumbs.SelectedItems.Count > 0 Then
                            'clear the selected items list
                            For Each item2 As ListViewItem In lvwCacheThumbs.Items
                                If item2.Selected Then
                                    item2.Selected = False
                                End If
                            Next
                            lvwCacheThumbs.Select()
                        Else
                            ShowFileInfo()
                        End If

                    Else

                        ' With UseSystemMapDatabase off, the user always picks the index database;
                        ' the steps match the picker route above.
                        If AppGlobals.StartFolderMode = 3 Then
                            If My.Computer.FileSystem.DirectoryExists(AppGlobals.LastFolder) Then
                                OFD1.InitialDirectory = AppGlobals.LastFolder
                            Else

                                OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                            End If

                        Else
                            OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments

                        End If

                        ' A single-file picker, using the same title and filter as the other
                        ' picker.
                        With OFD1
                            .Title = AppGlobals.DecodeText("")
                            .Filter = AppGlobals.DecodeText("v.4+7@=Fl nJq:>8GPY\a>>=`|chEED")
                            .FileName = ""
                            .Multiselect = False    'False - just one file is expected to be selected at a time.

                            ' Cancelling the picker leads straight to the selection step at the
                            ' end.
                            If .ShowDialog() = DialogResult.OK Then

                                My.Application.DoEvents()
                                Me.Refresh()

                                ' The picked file becomes the copy source.
                                MapDatabasePath = .FileName

                                Dim DeskewImportedFromDBTable As String
                                DeskewImportedFromDBTable = My.Computer.FileSystem.SpecialDirectories.Temp

                                If DeskewImportedFromDBTable.EndsWith("\") = False Then
                                    DeskewImportedFromDBTable &= "\"
                                End If
                                ' The same fixed temp name is used in every route.
                                DeskewImportedFromDBTable &= "gswedb.tmp"

                                ' Any leftover temp file is deleted before copying.
                                If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                    My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                End If

                                Dim DialogWithProgressBar2 As ProgressDialog = New ProgressDialog
                                DialogWithProgressBar2.Text = AppGlobals.DecodeText("^s()#)#8$(,&0$1*9")
                                DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("^02<-3-B?28/;DAX554N:>B<abc")
                                DialogWithProgressBar2.GeneralUse = True
                                DialogWithProgressBar2.StartPosition = FormStartPosition.CenterScreen
                                DialogWithProgressBar2.btnCancel.Text = AppGlobals.DecodeText("Ihvlow")
                                DialogWithProgressBar2.btnCancel.Enabled = True
                                DialogWithProgressBar2.Show()

                                ' The copy goes to the temp file and all lookups read from it.
                                Ayol = AppGlobals.CopyFileWithProgress(MapDatabasePath, DeskewImportedFromDBTable, DialogWithProgressBar2)
                                ' On any copy failure the partial file is removed and the method
                                ' ends.
                                If Ayol = False Then
                                    If DialogWithProgressBar2.CancelledOp = True Then
                                        'delete the file here FYI
                                        If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        End If
                                    Else
                                        'delete the file here FYI
                                        If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        End If
                                    End If
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()
                                    Exit Sub
                                End If
                                '======================================================================================

                                DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("`)w &,&;b+/)@s,.<STU")
                                DialogWithProgressBar2.gspb.Value = 0

                                Dim indexReader As SearchIndexReader = New SearchIndexReader

                                Dim objArray() As String   '  OF CLASS h
                                ' The keys come from GetEntryHashes, chosen by file kind as in the
                                ' other routes.
                                If FileKind = OpenFileKind.CacheIndex Then
                                    objArray = GetEntryHashes(True, DialogWithProgressBar2)

                                ElseIf FileKind = OpenFileKind.ThumbsDb Or FileKind = OpenFileKind.OtherSizeCache Then
                                    ' The repeated kind check hides the toolbar entries and cleans
                                    ' up before leaving.
                                    TS1.btn2Map.Enabled = False
                                    TS1.btn2Map.Visible = False
                                    TS1.btn2Sep.Visible = False

                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()

                                    If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                    End If

                                    Exit Sub
                                Else
                                    objArray = GetEntryHashes(False, DialogWithProgressBar2)

                                End If

                                ' A missing key array ends the method after cleanup.
                                If objArray Is Nothing Then
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()

                                    If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                    End If
                                    Exit Sub

                                End If

                                Dim ArrayResizeAmount As Integer = 20

                                Dim TempFilename() As String
                                ' Both arrays are parallel to objArray.
                                ReDim TempFilename(objArray.Length - 1)
                                Dim DBFilename() As String
                                ReDim DBFilename(objArray.Length - 1)

                                DialogWithProgressBar2.printLabel.Text = AppGlobals.IndexedText(4, "")
                                DialogWithProgressBar2.gspb.Value = 0

                                indexReader.Open(DeskewImportedFromDBTable)

                                Array.Copy(objArray, 0, TempFilename, 0, objArray.Length)
                                ' GetData fills the key slots with lookup results in place.
                                indexReader.GetData(TempFilename, DialogWithProgressBar2)
                                ' Cancelling here discards all work; the reader is closed and the
                                ' temp file deleted, with errors ignored.
                                If (DialogWithProgressBar2.CancelledOp = True) Then
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()

                                    If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                        Try
                                            indexReader.Close()
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        Catch ex As Exception

                                        End Try
                                    End If

                                    Exit Sub
                                End If

                                ' Misses stay Nothing in DBFilename.
                                For i As Integer = 0 To TempFilename.Length - 1
                                    If ((TempFilename(i) Is Nothing) Or (TempFilename(i) = "\\NOENTRY")) Then

                                    Else
                                        DBFilename(i) = TempFilename(i)
                                    End If
                                Next

                                'Try to reinsert the qpw file here - part of the retrieval process as well
                                If AppGlobals.SearchFreespace = True Then
                                    ' Keys still unresolved are collected for the free-space
                                    ' lookup.
                                    Dim unnamedCount As Integer = 0
                                    Dim ArrayObj() As String
                                    ReDim ArrayObj(0)

                                    For ex As Integer = 0 To DBFilename.Length - 1
                                        ' Empty strings count as unresolved because of Visual
                                        ' Basic's = Nothing comparison.
                                        If DBFilename(ex) = Nothing Then
                                            unnamedCount = unnamedCount + 1
                                            If unnamedCount > 1 Then
                                                ReDim Preserve ArrayObj(ArrayObj.Length)
                                                ArrayObj(ArrayObj.Length - 1) = objArray(ex)

                                            Else
                                                ArrayObj(0) = objArray(ex)
                                            End If
                                        End If
                                    Next

                                    ' The second pass runs only when something is missing.
                                    If unnamedCount > 0 Then
                                        DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("")
                                        DialogWithProgressBar2.gspb.Value = 0

                                        TempFilename = New String(ArrayObj.Length - 1) {}
                                        Array.Copy(ArrayObj, 0, TempFilename, 0, ArrayObj.Length)

                                        ' Free-space results line up with ArrayObj by index.
                                        indexReader.GetDataFromFreeSpace(TempFilename, DialogWithProgressBar2)

                                        If (DialogWithProgressBar2.CancelledOp = True) Then
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()

                                            If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                                Try
                                                    indexReader.Close()
                                                    My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                                Catch ex As Exception

                                                End Try
                                            End If

                                            Exit Sub
                                        End If

                                        'now look through the recall array and
                                        For per As Integer = 0 To TempFilename.Length - 1
                                            ' Misses from the second pass stay Nothing.
                                            If (TempFilename(per) Is Nothing) Or (TempFilename(per) = "\\NOENTRY") Then

                                            Else
                                                For Ix As Integer = 0 To objArray.Length - 1
                                                    ' The name goes to the first objArray index holding
                                                    ' the same key.
                                                    If objArray(Ix) = ArrayObj(per) Then
                                                        DBFilename(Ix) = TempFilename(per)
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If

                                End If
                                ' The reader is closed before the temp file is deleted.
                                indexReader.Close()

                                'Now delete the temp working file so things work again the very next time
                                If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                    Try
                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                    Catch ex As Exception
                                    End Try
                                End If

                                Dim StorageArray2(DBFilename.Length - 1) As ReportStore.MappingRow        'My storage array -- containing the relevant components
                                Dim indx As Integer = 0
                                ' Resolved pairs are packed into StorageArray2, and indx counts
                                ' them.
                                For hx As Integer = 0 To objArray.Length - 1
                                    If DBFilename(hx) = Nothing Then
                                        'Shorten the list by not adding it
                                    Else
                                        StorageArray2(indx).MappedFileName = DBFilename(hx)
                                        StorageArray2(indx).EntryKey = objArray(hx)

                                        'array value assignments
                                        indx = indx + 1

                                    End If
                                Next

                                'shorten my arrays?
                                If indx > 0 Then
                                    ' The array is trimmed to indx pairs, and the arrays no longer
                                    ' needed are cut to one slot.
                                    ReDim Preserve StorageArray2(0 To indx - 1)
                                    ReDim objArray(0)
                                    ReDim DBFilename(0)
                                Else
                                    ReDim StorageArray2(0)
                                End If

                                'Open up the database for reading and writing
                                storeKey = GetReversedStoreKey()
                                storeKey = ReverseString(storeKey)
                                reportsDb = New ReportStore

                                ' If the store is missing it is created and opened again; other
                                ' open failures end the method.
                                Ayol = reportsDb.OpenStore(storeKey)
                                If Ayol = False Then
                                    'SEE FORM LOAD BEHAVIORS ON HOW WE GET HERE
                                    If reportsDb.InternalError = ReportStore.StoreStatus.NoStore Then
                                        Ayol = reportsDb.CreateStore(storeKey)
                                        If Ayol = False Then
                                            AppGlobals.ShowGenericError()
                                            ClearReportsTab()
                                            ReportStoreAvailable = False
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()
                                            Exit Sub
                                        End If
                                        Ayol = reportsDb.OpenStore(storeKey)
                                        If Ayol = False Then
                                            AppGlobals.ShowGenericError()
                                            ClearReportsTab()
                                            ReportStoreAvailable = False
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()
                                            Exit Sub
                                        End If
                                    Else
                                        AppGlobals.ShowGenericError()
                                        ClearReportsTab()
                                        ReportStoreAvailable = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Exit Sub
                                    End If
                                End If

                                '#########################################################################################
                                Dim glast As Integer

                                ' The new header id is one above the last; a negative result is
                                ' failure.
                                glast = reportsDb.GetLastMappingHeaderId()
                                If glast < 0 Then
                                    AppGlobals.ShowGenericError()
                                    ClearReportsTab()
                                    ReportStoreAvailable = False
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()
                                    Try
                                        reportsDb.CloseStore()
                                    Catch ex As Exception

                                    End Try
                                    Exit Sub
                                End If
                                glast += 1

                                mapHeader.MapDate = Now
                                mapHeader.MapOADate = mapHeader.MapDate.ToOADate()
                                mapHeader.HeaderId = glast
                                ' EntryCount is the number of resolved pairs written as rows
                                ' below.
                                mapHeader.EntryCount = indx       'write the number of documents processed as an item count.
                                mapHeader.CacheFileHash = CurrentFileHash
                                ' The header is added first so its id can be used as
                                ' ParentHeaderId.
                                Ayol = reportsDb.AddMappingHeader(mapHeader)
                                If Ayol = False Then
                                    AppGlobals.ShowGenericError()
                                    ClearReportsTab()
                                    ReportStoreAvailable = False
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()

                                    Try
                                        reportsDb.CloseStore()
                                    Catch ex As Exception

                                    End Try
                                    Exit Sub
                                End If

                                ' Rows are written only when at least one pair was resolved.
                                If indx > 0 Then
                                    Dim mapRow As ReportStore.MappingRow

                                    mapRow.ParentHeaderId = mapHeader.HeaderId       'from the generals entry

                                    ' Row ids continue from the store's last row id.
                                    glast = reportsDb.GetLastMappingRowId()
                                    If glast < 0 Then
                                        AppGlobals.ShowGenericError()
                                        ClearReportsTab()
                                        ReportStoreAvailable = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Try
                                            reportsDb.CloseStore()
                                        Catch ex As Exception

                                        End Try
                                        Exit Sub
                                    End If

                                    DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("i*zx1'-'<&$8&((;.STU")        'Processing files
                                    DialogWithProgressBar2.gspb.Maximum = indx - 1

                                    DialogWithProgressBar2.Refresh()

                                    Dim eu As Integer
                                    For eu = 0 To indx - 1
                                        ' DoEvents keeps the dialog responsive while rows are
                                        ' added.
                                        My.Application.DoEvents()
                                        DialogWithProgressBar2.gspb.Value = eu
                                        DialogWithProgressBar2.BringToFront()
                                        glast += 1
                                        mapRow.RowId = glast
                                        mapRow.MappedFileName = StorageArray2(eu).MappedFileName     'The DB filename
                                        mapRow.EntryKey = StorageArray2(eu).EntryKey

                                        Ayol = reportsDb.AddMappingRow(mapRow)
                                    Next

                                    '====================================================================
                                    'Now Read the items back
                                    Dim fileReport As ReportStore.ReportHeader

                                    ClearReportInfo(fileReport)
                                    ' The report for the same file hash is looked up to receive
                                    ' the mappings.
                                    Ayol = reportsDb.FindReport(CurrentFileHash, 0, True, fileReport)

                                    If Ayol = True Then
                                        Ayol = reportsDb.ApplyFileMappings(fileReport, mapHeader.HeaderId, StorageArray2)
                                        ' The grid is refreshed only when that report is the
                                        ' active one.
                                        If AppGlobals.ActiveReport.Id = fileReport.Id Then     'searching for the procedure.ini book type code.

                                            dgv1.Rows.Clear()
                                            Ayol = reportsDb.FillReportGrid(fileReport.Id, False, dgv1)

                                        End If
                                    End If

                                    '====================================================================
                                End If
                                'Dialog box is gone
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()

                                ' The result message includes the mapped count.
                                Dim resultMessage As String = AppGlobals.IndexedText(8, "") + vbCrLf + vbCrLf + CStr(indx) + AppGlobals.IndexedText(8, "")
                                If AppGlobals.UseCustomDialogs = False Then
                                    MsgBox(resultMessage, MsgBoxStyle.Information, "DM Thumbs")
                                Else
                                    Dim DoneAns As AppGlobals.DialogOutcome = AppGlobals.ShowTaskDialog(Me.Handle, "DM Thumbs", AppGlobals.IndexedText(8, ""), resultMessage, AppGlobals.DialogButtons.OkOnly, AppGlobals.DialogIcon.Information)
                                End If

                                ' The store is closed after the summary.
                                reportsDb.CloseStore()

                            End If

                        End With
                    End If

                    ' This final selection step runs for every kind other than the two rejected at
                    ' the start, whichever route was taken, including when a picker was cancelled.
                    If lvwCacheThumbs.SelectedItems.Count > 0 Then
                        'clear the selected items list
                        For Each item2 As ListViewItem In lvwCacheThumbs.Items
                            If item2.Selected Then
                                item2.Selected = False
                            End If
                        Next
                        lvwCacheThumbs.Select()
                    Else
                        ShowFileInfo()
                    End If

                End If

            Else
                ' With no file open the Map button stays visible but disabled.
                TS1.btn2Sep.Visible = True
                TS1.btn2Map.Visible = True
                TS1.btn2Map.Enabled = False
            End If
        End Sub

#End Region

#End Region

    End Class
End Namespace
