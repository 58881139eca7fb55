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
        Private Sub vw() Handles TS1.Btn2MapFilenamesClick
            If bgo = False Then
                'MENUS AND BUTTONS---------------------------------
                TS1.btn2Sep.Visible = True
                TS1.btn2Map.Visible = True
                TS1.btn2Map.Enabled = False
                Exit Sub
            End If

            'One final check to see if there is a backgrounder importing
            '  to the cache DB
            '=====================================================================
            If bgd = True Then
                AppGlobals.ShowError(AppGlobals.DecodeText("%:8OG;GGKNNWA?SACCVI`OZc\^TXYiQUZ`Zojf[Ym__*"), "DM Thumbs", Me.Handle, AppGlobals.DecodeText(""))
                Exit Sub
            End If

            If AppGlobals.vj = True Then
                Exit Sub
            End If

            If Me.p <> "" Then

                'IMPORTING TO THE CACHE DB---------------------------------------------------------------
                '#########################################################################################
                If bfb = frmMain.x.lp Or bfb = frmMain.x.lq Then
                    TS1.btn2Map.Enabled = False
                    TS1.btn2Map.Visible = False
                    TS1.btn2Sep.Visible = False

                Else

                    Dim Ayol As Boolean = False

                    Dim mgr As cq = New cq
                    Dim FilenameOnly As String
                    Dim dbn As String = om()
                    dbn = sa(dbn)

                    Ayol = mgr.arl(dbn)
                    If Ayol = False Then
                        AppGlobals.ShowGenericError()
                        ol()
                        bgo = False
                        Exit Sub
                    End If

                    'GET THE 0 - TH RECORD FROM THE Generals table
                    Dim structG As cq.cu
                    Ayol = mgr.arb(bez, 0, True, structG)
                    Dim szmsg, szmsg1 As String
                    Dim response As MsgBoxResult
                    Dim Ans As AppGlobals.DialogOutcome

                    If Ayol = True Then
                        '=============================================================
                        'Format the message for this action and show the user
                        szmsg1 = AppGlobals.DecodeText("Quys/]r'(yy")
                        szmsg = AppGlobals.DecodeText("#8:EN:>B<SA;NW>JQEBF\_GKLVdWL\]SSkR`Wo]Wjs") + CStr(structG.ajt) + AppGlobals.DecodeText(")oy%$wt(?") + vbCrLf + vbCrLf & _
                                AppGlobals.DecodeText("")

                        If AppGlobals.UseCustomDialogs = False Then
                            response = MsgBox(szmsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, szmsg1)   ' Define title.
                            If response = MsgBoxResult.No Then    ' User chose No.
                                Exit Sub
                            End If
                        Else
                            Ans = AppGlobals.ShowTaskDialog(Me.Handle, "DM Thumbs", szmsg1, szmsg, AppGlobals.DialogButtons.YesOrNo, AppGlobals.DialogIcon.Question)
                            If Ans = AppGlobals.DialogOutcome.No Then
                                Exit Sub
                            End If

                        End If
                        '=============================================================

                        'Update the record
                        Ayol = mgr.are(structG.ajq)
                    End If

                    mgr.arn()

                    FilenameOnly = My.Computer.FileSystem.SpecialDirectories.ProgramFiles.Substring(0, 1) + AppGlobals.IndexedText(2, "")
                    bgz = FilenameOnly + AppGlobals.DecodeText("")

                    If bgy Then
                        If My.Computer.FileSystem.FileExists(bgz) Then

                            Dim DeskewImportedFromDBTable As String
                            DeskewImportedFromDBTable = My.Computer.FileSystem.SpecialDirectories.Temp

                            If DeskewImportedFromDBTable.EndsWith("\") = False Then
                                DeskewImportedFromDBTable &= "\"
                            End If
                            DeskewImportedFromDBTable &= "gswedb.tmp"

                            If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                            End If

                            Dim DialogWithProgressBar2 As ProgressDialog = New ProgressDialog
                            DialogWithProgressBar2.Text = AppGlobals.DecodeText("^s()#)#8$(,&0$1*9")
                            DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("^02<-3-B?28/;DAX554N:>B<abc")
                            DialogWithProgressBar2.GeneralUse = True
                            DialogWithProgressBar2.StartPosition = FormStartPosition.CenterScreen
                            DialogWithProgressBar2.btnCancel.Text = AppGlobals.DecodeText(AppGlobals.CancelCaption)
                            DialogWithProgressBar2.btnCancel.Enabled = True
                            DialogWithProgressBar2.Show()
                            DialogWithProgressBar2.Refresh()

                            Ayol = AppGlobals.CopyFileWithProgress(bgz, DeskewImportedFromDBTable, DialogWithProgressBar2)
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

                            Dim gfrm As SearchIndexReader = New SearchIndexReader

                            Dim objArray() As String   '  OF CLASS h
                            If bfb = x.lk Then
                                objArray = vx(True, DialogWithProgressBar2)

                            ElseIf bfb = x.lp Or bfb = x.lq Then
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
                                objArray = vx(False, DialogWithProgressBar2)

                            End If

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
                            ReDim TempFilename(objArray.Length - 1)
                            Dim DBFilename() As String
                            ReDim DBFilename(objArray.Length - 1)

                            DialogWithProgressBar2.printLabel.Text = AppGlobals.IndexedText(4, "")
                            DialogWithProgressBar2.gspb.Value = 0

                            gfrm.Open(DeskewImportedFromDBTable)

                            Array.Copy(objArray, 0, TempFilename, 0, objArray.Length)
                            gfrm.GetData(TempFilename, DialogWithProgressBar2)
                            If (DialogWithProgressBar2.CancelledOp = True) Then
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()

                                If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                    Try
                                        gfrm.Close()
                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                    Catch ex As Exception

                                    End Try
                                End If

                                Exit Sub
                            End If

                            For i As Integer = 0 To TempFilename.Length - 1
                                If ((TempFilename(i) Is Nothing) Or (TempFilename(i) = "\\NOENTRY")) Then

                                Else
                                    DBFilename(i) = TempFilename(i)
                                End If
                            Next

                            'Try to reinsert the qpw file here - part of the retrieval process as well
                            If AppGlobals.SearchFreespace = True Then
                                Dim EF As Integer = 0
                                Dim ArrayObj() As String
                                ReDim ArrayObj(0)

                                For ex As Integer = 0 To DBFilename.Length - 1
                                    If DBFilename(ex) = Nothing Then
                                        EF = EF + 1
                                        If EF > 1 Then
                                            ReDim Preserve ArrayObj(ArrayObj.Length)
                                            ArrayObj(ArrayObj.Length - 1) = objArray(ex)

                                        Else
                                            ArrayObj(0) = objArray(ex)
                                        End If
                                    End If
                                Next

                                If EF > 0 Then
                                    DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("")
                                    DialogWithProgressBar2.gspb.Value = 0

                                    TempFilename = New String(ArrayObj.Length - 1) {}
                                    Array.Copy(ArrayObj, 0, TempFilename, 0, ArrayObj.Length)

                                    gfrm.GetDataFromFreeSpace(TempFilename, DialogWithProgressBar2)

                                    If (DialogWithProgressBar2.CancelledOp = True) Then
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()

                                        Try
                                            gfrm.Close()
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        Catch ex As Exception

                                        End Try

                                        Exit Sub
                                    End If

                                    'now look through the recall array and
                                    For per As Integer = 0 To TempFilename.Length - 1
                                        If (TempFilename(per) Is Nothing) Or (TempFilename(per) = "\\NOENTRY") Then

                                        Else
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
                            gfrm.Close()

                            'Now delete the temp working file so things work again the very next time
                            If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                Try
                                    My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                Catch ex As Exception
                                End Try
                            End If

                            Dim StorageArray2(DBFilename.Length - 1) As cq.cv        'My storage array -- containing the relevant components
                            Dim indx As Integer = 0
                            For hx As Integer = 0 To objArray.Length - 1
                                If DBFilename(hx) = Nothing Then
                                    'Shorten the list by not adding it
                                Else
                                    StorageArray2(indx).ajh = DBFilename(hx)
                                    StorageArray2(indx).ajv = objArray(hx)

                                    'array value assignments
                                    indx = indx + 1

                                End If
                            Next

                            'shorten my arrays?
                            If indx > 0 Then
                                ReDim Preserve StorageArray2(0 To indx - 1)
                                ReDim objArray(0)
                                ReDim DBFilename(0)
                            Else
                                ReDim StorageArray2(0)
                            End If

                            'Open up the database for reading and writing
                            dbn = om()
                            dbn = sa(dbn)
                            mgr = New cq

                            Ayol = mgr.arl(dbn)
                            If Ayol = False Then
                                'SEE FORM LOAD BEHAVIORS ON HOW WE GET HERE
                                If mgr.InternalError = cq.cs.ais Then
                                    Ayol = mgr.aqk(dbn)
                                    If Ayol = False Then
                                        AppGlobals.ShowGenericError()
                                        ol()
                                        bgo = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Exit Sub
                                    End If
                                    Ayol = mgr.arl(dbn)
                                    If Ayol = False Then
                                        AppGlobals.ShowGenericError()
                                        ol()
                                        bgo = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Exit Sub
                                    End If
                                Else
                                    AppGlobals.ShowGenericError()
                                    ol()
                                    bgo = False
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()
                                    Exit Sub
                                End If
                            End If

                            '#########################################################################################
                            Dim glast As Integer

                            glast = mgr.aqp()
                            If glast < 0 Then
                                AppGlobals.ShowGenericError()
                                ol()
                                bgo = False
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()
                                Try
                                    mgr.arn()
                                Catch ex As Exception

                                End Try
                                Exit Sub
                            End If
                            glast += 1

                            structG.ajr = Now
                            structG.ajs = structG.ajr.ToOADate()
                            structG.ajq = glast
                            structG.ajt = indx       'write the number of documents processed as an item count.
                            structG.aji = bez
                            Ayol = mgr.ark(structG)
                            If Ayol = False Then
                                AppGlobals.ShowGenericError()
                                ol()
                                bgo = False
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()

                                Try
                                    mgr.arn()
                                Catch ex As Exception

                                End Try
                                Exit Sub
                            End If

                            If indx > 0 Then
                                Dim gene As cq.cv

                                gene.ajq = structG.ajq       'from the generals entry

                                glast = mgr.aqr()
                                If glast < 0 Then
                                    AppGlobals.ShowGenericError()
                                    ol()
                                    bgo = False
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()
                                    Try
                                        mgr.arn()
                                    Catch ex As Exception

                                    End Try
                                    Exit Sub
                                End If

                                DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("i*zx1'-'<&$8&((;.STU")        'Processing files
                                DialogWithProgressBar2.gspb.Maximum = indx - 1

                                DialogWithProgressBar2.Refresh()

                                Dim eu As Integer
                                For eu = 0 To indx - 1
                                    My.Application.DoEvents()
                                    DialogWithProgressBar2.gspb.Value = eu
                                    DialogWithProgressBar2.BringToFront()
                                    glast += 1
                                    gene.aju = glast
                                    gene.ajh = StorageArray2(eu).ajh     'The DB filename
                                    gene.ajv = StorageArray2(eu).ajv

                                    Ayol = mgr.arj(gene)
                                Next

                                '====================================================================
                                'Now Read the items back
                                Dim Bookrec As cq.ct

                                sh(Bookrec)
                                Ayol = mgr.ara(bez, 0, True, Bookrec)

                                If Ayol = True Then
                                    Ayol = mgr.arp(Bookrec, structG.ajq, StorageArray2)
                                    If AppGlobals.ActiveReport.aiy = Bookrec.aiy Then     'searching for the procedure.ini book type code.

                                        dgv1.Rows.Clear()
                                        Ayol = mgr.aqv(Bookrec.aiy, False, dgv1)

                                    End If
                                End If

                                '====================================================================
                            End If
                            'Dialog box is gone
                            DialogWithProgressBar2.Close()
                            DialogWithProgressBar2.Dispose()

                            Dim msgx As String = AppGlobals.IndexedText(8, "") + vbCrLf + vbCrLf + CStr(indx) + AppGlobals.IndexedText(8, "")
                            If AppGlobals.UseCustomDialogs = False Then
                                MsgBox(msgx, MsgBoxStyle.Information, "DM Thumbs")
                            Else
                                Dim DoneAns As AppGlobals.DialogOutcome = AppGlobals.ShowTaskDialog(Me.Handle, "DM Thumbs", AppGlobals.IndexedText(8, ""), msgx, AppGlobals.DialogButtons.OkOnly, AppGlobals.DialogIcon.Information)
                            End If

                            mgr.arn()

                            If lvwCacheThumbs.SelectedItems.Count > 0 Then
                                'clear the selected items list
                                For Each item2 As ListViewItem In lvwCacheThumbs.Items
                                    If item2.Selected Then
                                        item2.Selected = False
                                    End If
                                Next
                                lvwCacheThumbs.Select()
                            Else
                                pd()
                            End If

                        Else

                            If AppGlobals.StartFolderMode = 3 Then
                                If My.Computer.FileSystem.DirectoryExists(AppGlobals.LastFolder) Then
                                    OFD1.InitialDirectory = AppGlobals.LastFolder
                                Else

                                    OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                                End If

                            Else
                                OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments

                            End If

                            With OFD1
                                .Title = AppGlobals.DecodeText("")
                                .Filter = AppGlobals.DecodeText("v.4+7@=Fl nJq:>8GPY\a>>=`|chEED")
                                .FileName = ""
                                .Multiselect = False    'False - just one file is expected to be selected at a time.

                                If .ShowDialog() = DialogResult.OK Then

                                    My.Application.DoEvents()
                                    Me.Refresh()

                                    bgz = .FileName

                                    Dim DeskewImportedFromDBTable As String
                                    DeskewImportedFromDBTable = My.Computer.FileSystem.SpecialDirectories.Temp

                                    If DeskewImportedFromDBTable.EndsWith("\") = False Then
                                        DeskewImportedFromDBTable &= "\"
                                    End If
                                    DeskewImportedFromDBTable &= "gswedb.tmp"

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

                                    Ayol = AppGlobals.CopyFileWithProgress(bgz, DeskewImportedFromDBTable, DialogWithProgressBar2)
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

                                    Dim gfrm As SearchIndexReader = New SearchIndexReader

                                    Dim objArray() As String   '  OF CLASS h
                                    If bfb = x.lk Then
                                        objArray = vx(True, DialogWithProgressBar2)

                                    ElseIf bfb = x.lp Or bfb = x.lq Then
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
                                        objArray = vx(False, DialogWithProgressBar2)

                                    End If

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
                                    ReDim TempFilename(objArray.Length - 1)
                                    Dim DBFilename() As String
                                    ReDim DBFilename(objArray.Length - 1)

                                    DialogWithProgressBar2.printLabel.Text = AppGlobals.IndexedText(4, "")
                                    DialogWithProgressBar2.gspb.Value = 0

                                    gfrm.Open(DeskewImportedFromDBTable)

                                    Array.Copy(objArray, 0, TempFilename, 0, objArray.Length)
                                    gfrm.GetData(TempFilename, DialogWithProgressBar2)
                                    If (DialogWithProgressBar2.CancelledOp = True) Then
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()

                                        If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                            Try
                                                gfrm.Close()
                                                My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                            Catch ex As Exception

                                            End Try
                                        End If

                                        Exit Sub
                                    End If

                                    For i As Integer = 0 To TempFilename.Length - 1
                                        If ((TempFilename(i) Is Nothing) Or (TempFilename(i) = "\\NOENTRY")) Then

                                        Else
                                            DBFilename(i) = TempFilename(i)
                                        End If
                                    Next

                                    'Try to reinsert the qpw file here - part of the retrieval process as well
                                    If AppGlobals.SearchFreespace = True Then
                                        Dim EF As Integer = 0
                                        Dim ArrayObj() As String
                                        ReDim ArrayObj(0)

                                        For ex As Integer = 0 To DBFilename.Length - 1
                                            If DBFilename(ex) = Nothing Then
                                                EF = EF + 1
                                                If EF > 1 Then
                                                    ReDim Preserve ArrayObj(ArrayObj.Length)
                                                    ArrayObj(ArrayObj.Length - 1) = objArray(ex)

                                                Else
                                                    ArrayObj(0) = objArray(ex)
                                                End If
                                            End If
                                        Next

                                        If EF > 0 Then
                                            DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("")
                                            DialogWithProgressBar2.gspb.Value = 0

                                            TempFilename = New String(ArrayObj.Length - 1) {}
                                            Array.Copy(ArrayObj, 0, TempFilename, 0, ArrayObj.Length)

                                            gfrm.GetDataFromFreeSpace(TempFilename, DialogWithProgressBar2)

                                            If (DialogWithProgressBar2.CancelledOp = True) Then
                                                DialogWithProgressBar2.Close()
                                                DialogWithProgressBar2.Dispose()

                                                If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                                    Try
                                                        gfrm.Close()
                                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                                    Catch ex As Exception

                                                    End Try
                                                End If

                                                Exit Sub
                                            End If

                                            'now look through the recall array and
                                            For per As Integer = 0 To TempFilename.Length - 1
                                                If (TempFilename(per) Is Nothing) Or (TempFilename(per) = "\\NOENTRY") Then

                                                Else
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
                                    gfrm.Close()

                                    'Now delete the temp working file so things work again the very next time
                                    If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                        Try
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        Catch ex As Exception
                                        End Try
                                    End If

                                    Dim StorageArray2(DBFilename.Length - 1) As cq.cv        'My storage array -- containing the relevant components
                                    Dim indx As Integer = 0
                                    For hx As Integer = 0 To objArray.Length - 1
                                        If DBFilename(hx) = Nothing Then
                                            'Shorten the list by not adding it
                                        Else
                                            StorageArray2(indx).ajh = DBFilename(hx)
                                            StorageArray2(indx).ajv = objArray(hx)

                                            'array value assignments
                                            indx = indx + 1

                                        End If
                                    Next

                                    'shorten my arrays?
                                    If indx > 0 Then
                                        ReDim Preserve StorageArray2(0 To indx - 1)
                                        ReDim objArray(0)
                                        ReDim DBFilename(0)
                                    Else
                                        ReDim StorageArray2(0)
                                    End If

                                    'Open up the database for reading and writing
                                    dbn = om()
                                    dbn = sa(dbn)
                                    mgr = New cq

                                    Ayol = mgr.arl(dbn)
                                    If Ayol = False Then
                                        'SEE FORM LOAD BEHAVIORS ON HOW WE GET HERE
                                        If mgr.InternalError = cq.cs.ais Then
                                            Ayol = mgr.aqk(dbn)
                                            If Ayol = False Then
                                                AppGlobals.ShowGenericError()
                                                ol()
                                                bgo = False
                                                DialogWithProgressBar2.Close()
                                                DialogWithProgressBar2.Dispose()
                                                Exit Sub
                                            End If
                                            Ayol = mgr.arl(dbn)
                                            If Ayol = False Then
                                                AppGlobals.ShowGenericError()
                                                ol()
                                                bgo = False
                                                DialogWithProgressBar2.Close()
                                                DialogWithProgressBar2.Dispose()
                                                Exit Sub
                                            End If
                                        Else
                                            AppGlobals.ShowGenericError()
                                            ol()
                                            bgo = False
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()
                                            Exit Sub
                                        End If
                                    End If

                                    '#########################################################################################
                                    Dim glast As Integer

                                    glast = mgr.aqp()
                                    If glast < 0 Then
                                        AppGlobals.ShowGenericError()
                                        ol()
                                        bgo = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Try
                                            mgr.arn()
                                        Catch ex As Exception

                                        End Try
                                        Exit Sub
                                    End If
                                    glast += 1

                                    structG.ajr = Now
                                    structG.ajs = structG.ajr.ToOADate()
                                    structG.ajq = glast
                                    structG.ajt = indx       'write the number of documents processed as an item count.
                                    structG.aji = bez
                                    Ayol = mgr.ark(structG)
                                    If Ayol = False Then
                                        AppGlobals.ShowGenericError()
                                        ol()
                                        bgo = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()

                                        Try
                                            mgr.arn()
                                        Catch ex As Exception

                                        End Try
                                        Exit Sub
                                    End If

                                    If indx > 0 Then
                                        Dim gene As cq.cv

                                        gene.ajq = structG.ajq       'from the generals entry

                                        glast = mgr.aqr()
                                        If glast < 0 Then
                                            AppGlobals.ShowGenericError()
                                            ol()
                                            bgo = False
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()
                                            Try
                                                mgr.arn()
                                            Catch ex As Exception

                                            End Try
                                            Exit Sub
                                        End If

                                        DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("i*zx1'-'<&$8&((;.STU")        'Processing files
                                        DialogWithProgressBar2.gspb.Maximum = indx - 1

                                        DialogWithProgressBar2.Refresh()

                                        Dim eu As Integer
                                        For eu = 0 To indx - 1
                                            My.Application.DoEvents()
                                            DialogWithProgressBar2.gspb.Value = eu
                                            DialogWithProgressBar2.BringToFront()
                                            glast += 1
                                            gene.aju = glast
                                            gene.ajh = StorageArray2(eu).ajh     'The DB filename
                                            gene.ajv = StorageArray2(eu).ajv

                                            Ayol = mgr.arj(gene)
                                        Next

                                        '====================================================================
                                        'Now Read the items back
                                        Dim Bookrec As cq.ct

                                        sh(Bookrec)
                                        Ayol = mgr.ara(bez, 0, True, Bookrec)

                                        If Ayol = True Then
                                            Ayol = mgr.arp(Bookrec, structG.ajq, StorageArray2)
                                            If AppGlobals.ActiveReport.aiy = Bookrec.aiy Then     'searching for the procedure.ini book type code.

                                                dgv1.Rows.Clear()
                                                Ayol = mgr.aqv(Bookrec.aiy, False, dgv1)

                                            End If
                                        End If

                                        '====================================================================
                                    End If
                                    'Dialog box is gone
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()

                                    Dim msgx As String = AppGlobals.IndexedText(8, "") + vbCrLf + vbCrLf + CStr(indx) + AppGlobals.IndexedText(8, "")
                                    If AppGlobals.UseCustomDialogs = False Then
                                        MsgBox(msgx, MsgBoxStyle.Information, "DM Thumbs")
                                    Else
                                        Dim DoneAns As AppGlobals.DialogOutcome = AppGlobals.ShowTaskDialog(Me.Handle, "DM Thumbs", AppGlobals.IndexedText(8, ""), msgx, AppGlobals.DialogButtons.OkOnly, AppGlobals.DialogIcon.Information)
                                    End If

                                    mgr.arn()

                                End If

                            End With
                        End If

                        If lvwCacheThumbs.SelectedItems.Count > 0 Then
                            'clear the selected items list
                            For Each item2 As ListViewItem In lvwCacheThumbs.Items
                                If item2.Selected Then
                                    item2.Selected = False
                                End If
                            Next
                            lvwCacheThumbs.Select()
                        Else
                            pd()
                        End If

                    Else

                        If AppGlobals.StartFolderMode = 3 Then
                            If My.Computer.FileSystem.DirectoryExists(AppGlobals.LastFolder) Then
                                OFD1.InitialDirectory = AppGlobals.LastFolder
                            Else

                                OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                            End If

                        Else
                            OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments

                        End If

                        With OFD1
                            .Title = AppGlobals.DecodeText("")
                            .Filter = AppGlobals.DecodeText("v.4+7@=Fl nJq:>8GPY\a>>=`|chEED")
                            .FileName = ""
                            .Multiselect = False    'False - just one file is expected to be selected at a time.

                            If .ShowDialog() = DialogResult.OK Then

                                My.Application.DoEvents()
                                Me.Refresh()

                                bgz = .FileName

                                Dim DeskewImportedFromDBTable As String
                                DeskewImportedFromDBTable = My.Computer.FileSystem.SpecialDirectories.Temp

                                If DeskewImportedFromDBTable.EndsWith("\") = False Then
                                    DeskewImportedFromDBTable &= "\"
                                End If
                                DeskewImportedFromDBTable &= "gswedb.tmp"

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

                                Ayol = AppGlobals.CopyFileWithProgress(bgz, DeskewImportedFromDBTable, DialogWithProgressBar2)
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

                                Dim gfrm As SearchIndexReader = New SearchIndexReader

                                Dim objArray() As String   '  OF CLASS h
                                If bfb = x.lk Then
                                    objArray = vx(True, DialogWithProgressBar2)

                                ElseIf bfb = x.lp Or bfb = x.lq Then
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
                                    objArray = vx(False, DialogWithProgressBar2)

                                End If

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
                                ReDim TempFilename(objArray.Length - 1)
                                Dim DBFilename() As String
                                ReDim DBFilename(objArray.Length - 1)

                                DialogWithProgressBar2.printLabel.Text = AppGlobals.IndexedText(4, "")
                                DialogWithProgressBar2.gspb.Value = 0

                                gfrm.Open(DeskewImportedFromDBTable)

                                Array.Copy(objArray, 0, TempFilename, 0, objArray.Length)
                                gfrm.GetData(TempFilename, DialogWithProgressBar2)
                                If (DialogWithProgressBar2.CancelledOp = True) Then
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()

                                    If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                        Try
                                            gfrm.Close()
                                            My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                        Catch ex As Exception

                                        End Try
                                    End If

                                    Exit Sub
                                End If

                                For i As Integer = 0 To TempFilename.Length - 1
                                    If ((TempFilename(i) Is Nothing) Or (TempFilename(i) = "\\NOENTRY")) Then

                                    Else
                                        DBFilename(i) = TempFilename(i)
                                    End If
                                Next

                                'Try to reinsert the qpw file here - part of the retrieval process as well
                                If AppGlobals.SearchFreespace = True Then
                                    Dim EF As Integer = 0
                                    Dim ArrayObj() As String
                                    ReDim ArrayObj(0)

                                    For ex As Integer = 0 To DBFilename.Length - 1
                                        If DBFilename(ex) = Nothing Then
                                            EF = EF + 1
                                            If EF > 1 Then
                                                ReDim Preserve ArrayObj(ArrayObj.Length)
                                                ArrayObj(ArrayObj.Length - 1) = objArray(ex)

                                            Else
                                                ArrayObj(0) = objArray(ex)
                                            End If
                                        End If
                                    Next

                                    If EF > 0 Then
                                        DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("")
                                        DialogWithProgressBar2.gspb.Value = 0

                                        TempFilename = New String(ArrayObj.Length - 1) {}
                                        Array.Copy(ArrayObj, 0, TempFilename, 0, ArrayObj.Length)

                                        gfrm.GetDataFromFreeSpace(TempFilename, DialogWithProgressBar2)

                                        If (DialogWithProgressBar2.CancelledOp = True) Then
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()

                                            If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                                Try
                                                    gfrm.Close()
                                                    My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                                Catch ex As Exception

                                                End Try
                                            End If

                                            Exit Sub
                                        End If

                                        'now look through the recall array and
                                        For per As Integer = 0 To TempFilename.Length - 1
                                            If (TempFilename(per) Is Nothing) Or (TempFilename(per) = "\\NOENTRY") Then

                                            Else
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
                                gfrm.Close()

                                'Now delete the temp working file so things work again the very next time
                                If My.Computer.FileSystem.FileExists(DeskewImportedFromDBTable) Then
                                    Try
                                        My.Computer.FileSystem.DeleteFile(DeskewImportedFromDBTable)
                                    Catch ex As Exception
                                    End Try
                                End If

                                Dim StorageArray2(DBFilename.Length - 1) As cq.cv        'My storage array -- containing the relevant components
                                Dim indx As Integer = 0
                                For hx As Integer = 0 To objArray.Length - 1
                                    If DBFilename(hx) = Nothing Then
                                        'Shorten the list by not adding it
                                    Else
                                        StorageArray2(indx).ajh = DBFilename(hx)
                                        StorageArray2(indx).ajv = objArray(hx)

                                        'array value assignments
                                        indx = indx + 1

                                    End If
                                Next

                                'shorten my arrays?
                                If indx > 0 Then
                                    ReDim Preserve StorageArray2(0 To indx - 1)
                                    ReDim objArray(0)
                                    ReDim DBFilename(0)
                                Else
                                    ReDim StorageArray2(0)
                                End If

                                'Open up the database for reading and writing
                                dbn = om()
                                dbn = sa(dbn)
                                mgr = New cq

                                Ayol = mgr.arl(dbn)
                                If Ayol = False Then
                                    'SEE FORM LOAD BEHAVIORS ON HOW WE GET HERE
                                    If mgr.InternalError = cq.cs.ais Then
                                        Ayol = mgr.aqk(dbn)
                                        If Ayol = False Then
                                            AppGlobals.ShowGenericError()
                                            ol()
                                            bgo = False
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()
                                            Exit Sub
                                        End If
                                        Ayol = mgr.arl(dbn)
                                        If Ayol = False Then
                                            AppGlobals.ShowGenericError()
                                            ol()
                                            bgo = False
                                            DialogWithProgressBar2.Close()
                                            DialogWithProgressBar2.Dispose()
                                            Exit Sub
                                        End If
                                    Else
                                        AppGlobals.ShowGenericError()
                                        ol()
                                        bgo = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Exit Sub
                                    End If
                                End If

                                '#########################################################################################
                                Dim glast As Integer

                                glast = mgr.aqp()
                                If glast < 0 Then
                                    AppGlobals.ShowGenericError()
                                    ol()
                                    bgo = False
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()
                                    Try
                                        mgr.arn()
                                    Catch ex As Exception

                                    End Try
                                    Exit Sub
                                End If
                                glast += 1

                                structG.ajr = Now
                                structG.ajs = structG.ajr.ToOADate()
                                structG.ajq = glast
                                structG.ajt = indx       'write the number of documents processed as an item count.
                                structG.aji = bez
                                Ayol = mgr.ark(structG)
                                If Ayol = False Then
                                    AppGlobals.ShowGenericError()
                                    ol()
                                    bgo = False
                                    DialogWithProgressBar2.Close()
                                    DialogWithProgressBar2.Dispose()

                                    Try
                                        mgr.arn()
                                    Catch ex As Exception

                                    End Try
                                    Exit Sub
                                End If

                                If indx > 0 Then
                                    Dim gene As cq.cv

                                    gene.ajq = structG.ajq       'from the generals entry

                                    glast = mgr.aqr()
                                    If glast < 0 Then
                                        AppGlobals.ShowGenericError()
                                        ol()
                                        bgo = False
                                        DialogWithProgressBar2.Close()
                                        DialogWithProgressBar2.Dispose()
                                        Try
                                            mgr.arn()
                                        Catch ex As Exception

                                        End Try
                                        Exit Sub
                                    End If

                                    DialogWithProgressBar2.printLabel.Text = AppGlobals.DecodeText("i*zx1'-'<&$8&((;.STU")        'Processing files
                                    DialogWithProgressBar2.gspb.Maximum = indx - 1

                                    DialogWithProgressBar2.Refresh()

                                    Dim eu As Integer
                                    For eu = 0 To indx - 1
                                        My.Application.DoEvents()
                                        DialogWithProgressBar2.gspb.Value = eu
                                        DialogWithProgressBar2.BringToFront()
                                        glast += 1
                                        gene.aju = glast
                                        gene.ajh = StorageArray2(eu).ajh     'The DB filename
                                        gene.ajv = StorageArray2(eu).ajv

                                        Ayol = mgr.arj(gene)
                                    Next

                                    '====================================================================
                                    'Now Read the items back
                                    Dim Bookrec As cq.ct

                                    sh(Bookrec)
                                    Ayol = mgr.ara(bez, 0, True, Bookrec)

                                    If Ayol = True Then
                                        Ayol = mgr.arp(Bookrec, structG.ajq, StorageArray2)
                                        If AppGlobals.ActiveReport.aiy = Bookrec.aiy Then     'searching for the procedure.ini book type code.

                                            dgv1.Rows.Clear()
                                            Ayol = mgr.aqv(Bookrec.aiy, False, dgv1)

                                        End If
                                    End If

                                    '====================================================================
                                End If
                                'Dialog box is gone
                                DialogWithProgressBar2.Close()
                                DialogWithProgressBar2.Dispose()

                                Dim msgx As String = AppGlobals.IndexedText(8, "") + vbCrLf + vbCrLf + CStr(indx) + AppGlobals.IndexedText(8, "")
                                If AppGlobals.UseCustomDialogs = False Then
                                    MsgBox(msgx, MsgBoxStyle.Information, "DM Thumbs")
                                Else
                                    Dim DoneAns As AppGlobals.DialogOutcome = AppGlobals.ShowTaskDialog(Me.Handle, "DM Thumbs", AppGlobals.IndexedText(8, ""), msgx, AppGlobals.DialogButtons.OkOnly, AppGlobals.DialogIcon.Information)
                                End If

                                mgr.arn()

                            End If

                        End With
                    End If

                    If lvwCacheThumbs.SelectedItems.Count > 0 Then
                        'clear the selected items list
                        For Each item2 As ListViewItem In lvwCacheThumbs.Items
                            If item2.Selected Then
                                item2.Selected = False
                            End If
                        Next
                        lvwCacheThumbs.Select()
                    Else
                        pd()
                    End If

                End If

            Else
                TS1.btn2Sep.Visible = True
                TS1.btn2Map.Visible = True
                TS1.btn2Map.Enabled = False
            End If
        End Sub

#End Region

#End Region

    End Class
End Namespace
