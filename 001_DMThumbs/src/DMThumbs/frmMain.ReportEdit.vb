' Drives the report panel of the main form: creating, updating and deleting report records in a
' report table tied to the open store, and keeping the edit fields, the report list and the three
' report buttons in step. Each button handler first checks for the help cursor and, if it is set,
' shows a positioned tooltip dialog instead of acting. Otherwise it opens a new ReportDB on the
' key obtained by passing GetReversedStoreKey through ReverseString, performs one record
' operation, closes the table, pauses briefly and pumps messages, then updates the list view. The
' edit fields' TextChanged handlers set R_FileWasUpdated, which SetReportButtonStates and
' btnUpdateReport_Click read to decide whether an update is allowed, while R_Restoring suppresses
' this when fields are filled by code. mnuCreateReport_Click wraps the create handler with
' StartingDemo and R_CreatedDemo so it can record the new row number.
Imports System.IO
Imports System.Threading

Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "


#End Region

    ''' <summary>
    ''' Thumb count stored on a new report when the source location is not ThumbsFile,
    ''' RecursiveSearch or NoLocation.
    ''' </summary>
    Private R_ReportDestinationCount As Integer
    ''' <summary>
    ''' Thumb count stored on a new report when the source location is RecursiveSearch.
    ''' </summary>
    Private R_ReportRecurseThumbCount As Integer
    ''' <summary>
    ''' Latch for Timer1_Tick so the first-item selection is attempted at most once.
    ''' </summary>
    Private LCOnce As Boolean
    ''' <summary>
    ''' Dirty flag for the loaded report: set by the edit fields' TextChanged handlers, read to
    ''' enable Update, and cleared after a create, update, delete or reset.
    ''' </summary>
    Private R_FileWasUpdated As Boolean
    ''' <summary>
    ''' Set by btnCreateReport_Click only when StartingDemo is true and the record was added;
    ''' mnuCreateReport_Click reads it afterwards.
    ''' </summary>
    Private R_CreatedDemo As Boolean
    ''' <summary>
    ''' True only while mnuCreateReport_Click is running the create handler.
    ''' </summary>
    Private StartingDemo As Boolean

#Region "Sub Routines"
    ''' <summary>
    ''' Puts the edit panel into its new-report state: today's date, empty editable fields,
    ''' reference captions from the preferences, an empty grid and a blank objCurrentReport. The
    ''' button states are recomputed last so they see the blanked report.
    ''' </summary>
    Private Sub SetDefaultReportValues()
        DTPicker1.Enabled = True
        DTPicker1.Text = Now.ToShortDateString
        txtSubject.Text = ""
        txtSubject.ReadOnly = False
        txtPreparedBy.Text = ""
        txtPreparedBy.ReadOnly = False
        txtRef1.Text = ""
        txtRef1.ReadOnly = False
        txtRef2.Text = ""
        txtRef2.ReadOnly = False
        lblRepRef1.Text = ReportPrefRef1
        ' Right-aligns the caption with the PreparedBy label's right edge. For example, PreparedBy
        ' at Left 10 and Width 80 and a caption 50 wide gives Left 40, so both end at 90.
        lblRepRef1.Left = lblRepPreparedBy.Left + lblRepPreparedBy.Width - lblRepRef1.Width
        lblRepRef2.Text = ReportPrefRef2
        lblRepRef2.Left = lblRepPreparedBy.Left + lblRepPreparedBy.Width - lblRepRef2.Width
        txtFilename.Text = ""
        txtFileType.Text = ""
        txtThumbCount.Text = ""
        txtCreationDate.Text = ""

        txtComments.Text = ""
        txtComments.ReadOnly = False

        txtHash.Text = ""
        dgv1.Rows.Clear()
        ' Blanking objCurrentReport empties its SourceFileMD5, which is what makes
        ' SetReportButtonStates disable Delete.
        Call SetBlankVariableReport(objCurrentReport)
        ' Cleared after the fields are reset, so any flag raised by the TextChanged handlers
        ' firing during the reset is discarded.
        R_FileWasUpdated = False

        Call SetReportButtonStates()

    End Sub

    ''' <summary>
    ''' Resets a ReportInfo to the "no report" state. ByRef makes the changes reach the caller's
    ''' variable whether ReportInfo is a structure or a class. An empty SourceFileMD5 is the marker
    ''' the button logic and the delete handler test, and ReportRowID 0 is the marker the update
    ''' handler rejects.
    ''' </summary>
    Private Sub SetBlankVariableReport(ByRef objReportObj As ReportDB.ReportInfo)

        objReportObj.Subject = ""
        objReportObj.PreparedBy = ""
        objReportObj.Ref1 = ""
        objReportObj.Ref2 = ""
        objReportObj.Ref1Title = ""
        objReportObj.Ref2Title = ""
        objReportObj.ReportCreatedDate = Nothing
        objReportObj.ReportOriginalCreationDate = Nothing
        objReportObj.ThumbsKeptInStore = False
        objReportObj.Comments = ""
        With objReportObj
            .SourceFileMD5 = ""
            .ShortSourceFilename = ""
            .ReportLocationType = ReportDB.LocationType.NoLocation
            .ReportRowID = 0
            .ReportThumbCount = 0
        End With

    End Sub

    ''' <summary>
    ''' Resets a ThumbInfo to empty values, clearing the text, size and id fields and replacing the
    ''' image bytes.
    ''' </summary>
    Private Sub SetBlankCurrentThumb(ByRef objThumbObj As ReportDB.ThumbInfo)

        objThumbObj.NewEntryDate = Nothing
        objThumbObj.OrigFileLength = 0
        objThumbObj.NewExtension = ""
        objThumbObj.NewFilename = ""
        objThumbObj.ReportLocationType = ""
        objThumbObj.ThumbID = 0
        objThumbObj.FileEntryKey = ""
        objThumbObj.ShortFilenamePath = ""
        objThumbObj.ReportHash = ""
        ' VB array bounds give the upper index, so New Byte(0) {} is a one-element array rather
        ' than an empty one or Nothing.
        objThumbObj.NewThumb = New Byte(0) {}
        objThumbObj.NewThumbSizeX = 0
        objThumbObj.ReportRowID = 0
        objThumbObj.NewThumbWidth = 0
        objThumbObj.NewThumbHeight = 0
        objThumbObj.NewKeywords = ""
        objThumbObj.NewComments = ""

    End Sub

    ''' <summary>
    ''' Works out which report buttons are usable. Create needs no report already built in
    ''' objTempReport and a source path. Delete needs a loaded report and exactly one selected list
    ''' row. Update simply mirrors R_FileWasUpdated.
    ''' </summary>
    Private Sub SetReportButtonStates()

        'there are no reports while there is no database open..

        If DatabaseIsOpen = False Then
            btnCreateReport.Enabled = False
            btnDeleteReport.Enabled = False
            btnUpdateReport.Enabled = False
            Exit Sub
        End If

        ' A non-empty MD5 in objTempReport means a report for the current source has already been
        ' created, so Create stays off until that report is deleted or reset.
        If objTempReport.SourceFileMD5 = "" Then
            If p_FullPath <> "" Then
                btnCreateReport.Enabled = True
            Else
                btnCreateReport.Enabled = False
            End If
        Else
            btnCreateReport.Enabled = False
        End If

        ' Uses And rather than AndAlso, so both conditions are evaluated; neither has side effects
        ' here.
        If (objCurrentReport.SourceFileMD5 <> "") And (lvwReports.SelectedItems.Count = 1) Then
            btnDeleteReport.Enabled = True
        Else
            btnDeleteReport.Enabled = False
        End If

        If R_FileWasUpdated = False Then
            btnUpdateReport.Enabled = False
        Else
            btnUpdateReport.Enabled = True
        End If

    End Sub

#End Region

#Region "txtSubjects Events"

    ''' <summary>
    ''' In help mode a click shows the shared report-field tooltip aligned to this field instead of
    ''' editing.
    ''' </summary>
    Private Sub txtSubject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSubject.Click
        If txtSubject.Cursor = Cursors.Help Then
            Call ShowReportInfoToolTip(txtSubject.Top)
        End If
    End Sub
    Private Sub txtSubject_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSubject.KeyPress
        ' Replaces the typed character with the null character while no database is open.
        If DatabaseIsOpen = False Then e.KeyChar = Nothing : Exit Sub
    End Sub
    Private Sub txtSubject_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSubject.TextChanged
        ' Not binds tighter than And, so this reads (Not R_Restoring) And btnDeleteReport.Enabled.
        ' An enabled Delete button stands for "a saved report is selected", so edits to a report
        ' that does not exist yet never mark it dirty.
        If Not R_Restoring And btnDeleteReport.Enabled Then
            R_FileWasUpdated = True
            If Not btnUpdateReport.Enabled Then btnUpdateReport.Enabled = True
        End If
    End Sub

#End Region

#Region "btnDeleteReport_Click"

    ''' <summary>
    ''' Deletes the report row selected in lvwReports after confirmation, then removes it from the
    ''' list and moves the selection to a neighbouring row.
    ''' </summary>
    Private Sub btnDeleteReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDeleteReport.Click

        'handle the delete report button click

        Dim theSelectedReport As Boolean
        Dim blnResult As Boolean
        Dim lngReportSelected As Integer
        Dim intDeleteReportReply As MsgBoxResult
        Dim objReportsCollection As ReportDB
        Dim strDeleteReportLine1 As String
        Dim strDeleteReportMessage As String
        Dim strReportFile As String
        Dim btnReply As MsgBtnValue
        Dim lviReportListObj As System.Windows.Forms.ListViewItem

        ' Help mode: shows an explanatory dialog next to the button and performs no delete.
        If btnDeleteReport.Cursor = Cursors.Help Then

            Dim lngTopAdd As Integer = 0

            With frmToolTip
                .TextLabel.Text = DecryptText("Odfqzbvvwss&kmuo$q%.(xv2*y**.196(*%+?.9B+><=1;B;ILE8@:9K==UDJXRGE\5WSWKKc;O[[_bbk][fh#") & vbCrLf & vbCrLf & DecryptText("")
                If NoDemoPromoPrint = False Then
                    .TextLabel.Text = .TextLabel.Text & vbCrLf & vbCrLf & PromoText
                Else
                    ' Without the promo text appended, the dialog is 30 pixels shorter: 110
                    ' becomes 80.
                    lngTopAdd = -30
                End If
                ' Screen position is built by adding the form, tab control and button offsets
                ' before PlaceToolTipPopup is called.
                .Left = Me.Left + (Me.TabC.Left) + btnDeleteReport.Left
                .Top = Me.Top + (Me.TabC.Top) + btnDeleteReport.Top
                .Height = 110 + lngTopAdd
                Call PlaceToolTipPopup()
                .ShowDialog()
            End With
            Exit Sub
        End If

        'disable the menu if we need to.
        If (DatabaseIsOpen = False) Or (lvwReports.SelectedItems.Count = 0) Then btnDeleteReport.Enabled = False : Exit Sub

        ' No delete is attempted while the report store is flagged busy.
        If ReportStoreBusy Then ShowMessageBox(DecryptText("%:8OG;GGKNNWA?SACCVI`OZc\^TXYiQUZ`Zojf[Ym__*"), "RENRITIA Thumbs", Me.Handle, DecryptText("")) : Exit Sub

        objReportsCollection = New ReportDB
        theSelectedReport = False
        'get the selected item
        lngReportSelected = lvwReports.SelectedIndices.Item(0)

        ' The key is reversed back with ReverseString only after confirmation, so the table that
        ' is opened uses ReverseString(GetReversedStoreKey()), the same as in the create and
        ' update handlers.
        strReportFile = GetReversedStoreKey()

        ' Chooses the wording that follows the grid row count in the confirmation text.
        If dgv1.Rows.Count = 1 Then
            strDeleteReportLine1 = DecryptText("")
        Else
            strDeleteReportLine1 = DecryptText("")
        End If

        ' The confirmation quotes dgv1.Rows.Count, the number of thumb rows currently shown for
        ' the report.
        strDeleteReportMessage = DecryptText("") & dgv1.Rows.Count & " " & strDeleteReportLine1 & DecryptText("") & vbCrLf & vbCrLf & DecryptText("")

        'ask the user if they want to delete the record
        If UseNewMsgBox = False Then
            ' The classic MsgBox path cancels only on No; the MsgBox_Fn path below cancels on any
            ' reply other than Yes.
            intDeleteReportReply = MsgBox(strDeleteReportMessage, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "RENRITIA Thumbs")
            If intDeleteReportReply = MsgBoxResult.No Then
                objReportsCollection = Nothing
                Exit Sub
            End If
        Else
            btnReply = MsgBox_Fn(Me.Handle, "RENRITIA Thumbs", DecryptText(""), strDeleteReportMessage, MsgButtonType.YesNo, MsgBoxIconType.QuestionMark)
            If btnReply <> MsgBtnValue.Yes Then
                objReportsCollection = Nothing
                Exit Sub
            End If
        End If

        ' Remembers whether the report being deleted is the one built in objTempReport (same MD5),
        ' so that objTempReport can be blanked afterwards and Create becomes available again.
        If objCurrentReport.SourceFileMD5 = objTempReport.SourceFileMD5 Then
            theSelectedReport = True
        End If

        strReportFile = ReverseString(strReportFile)

        blnResult = objReportsCollection.CoreOpenReportTable(strReportFile)
        If blnResult = False Then
            ShowMessageBox(DecryptText("gqEz4B;1CL54BCEKS=?GAQCZTIG^VJVVZ]s"), "RENRITIA Thumbs", Me.Handle, DecryptText(""))
            btnCreateReport.Enabled = False
            Exit Sub
        End If

        ' The record key is the list item's Tag, which the create handler sets to ReportRowID.
        blnResult = objReportsCollection.CoreDeleteReportRecord(CInt(lvwReports.SelectedItems(0).Tag))
        If blnResult = False Then
            ' The table is closed before the error is shown; a database error shows the stored
            ' exception, and any other failure shows the generic message.
            objReportsCollection.CoreCloseReportTable()
            If objReportsCollection.InternalError = ReportDB.ErrorCode.Database_Error Then
                MsgBoxF(objReportsCollection.InternalException, Me.Handle, DecryptText(""))
            Else
                ShowMessageBox(DecryptText("gqEz4B;1CL54BCEKS=?GAQCZTIG^VJVVZ]s"), "RENRITIA Thumbs", Me.Handle, DecryptText(""))
            End If
            objReportsCollection = Nothing
            btnCreateReport.Enabled = False
            Exit Sub
        End If

        objReportsCollection.CoreCloseReportTable()
        objReportsCollection = Nothing

        'wait just a tad to allow the database to do its stuff
        System.Threading.Thread.Sleep(200)
        ' Sleep blocks the UI thread for 200 ms, then DoEvents processes the messages queued
        ' meanwhile.
        Application.DoEvents()

        'clear out the thumbs/report
        dgv1.Rows.Clear()

        'delete the item from the listview
        lvwReports.Items(lngReportSelected).Remove()

        'select the item, below the one deleted..
        'or the last report if the last one was deleted.
        If lvwReports.Items.Count > lngReportSelected Then
            ' After Remove, the item that followed the deleted one now has the same index. With 5
            ' rows and index 2 deleted, 4 remain and index 2 is selected. If index 4 (the last) is
            ' deleted, Count 4 is not greater than 4, so index 3 is selected. An empty list
            ' selects nothing.
            lvwReports.Items(lngReportSelected).Selected = True
            lvwReports.Select()
        Else
            If lvwReports.Items.Count > 0 Then
                lvwReports.Items(lngReportSelected - 1).Selected = True
                lvwReports.Select()
            End If
        End If

        'set all items to black
        For Each lviReportListObj In lvwCacheThumbs.Items
            ' Resets the text colour of every item in lvwCacheThumbs, a different list view from
            ' lvwReports.
            lviReportListObj.ForeColor = Color.Black
        Next

        ' Only when the deleted report was the one in objTempReport is it blanked, which lets
        ' SetReportButtonStates re-enable Create.
        If theSelectedReport Then
            'clear the report values
            Call SetBlankVariableReport(objTempReport)
        End If

        'set the menus appropriately.
        Call SetReportButtonStates()

        'set the r_fileupdated flag to false
        R_FileWasUpdated = False

    End Sub

#End Region

#Region "btnCreateReport_Click"

    ''' <summary>
    ''' Creates a report record for the current source file (p_FullPath with hash p_MD5HashStr),
    ''' creating the report table first if it is missing, then adds a row to lvwReports and switches
    ''' to tab 1.
    ''' </summary>
    Private Sub btnCreateReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateReport.Click

        'handle the create report button click

        Dim blnReportExists As Boolean
        Dim lngReportID As Integer
        Dim objReportListItem As ListViewItem
        Dim objReportsCollection As ReportDB
        Dim strPath As String
        Dim strReportFile As String
        Dim intMessageHeight As Integer
        Dim objReportBufferRet As ReportDB.ReportRow
        Dim objReportBufferClass As ReportDB
        Dim strMessageText As String
        Dim msResult As MsgBoxResult
        Dim intMsgBoxResult As Integer
        Dim strButtons() As String
        Dim strMoreInfo As String
        Dim strCheckText As String

        If btnCreateReport.Cursor = Cursors.Help Then

            intMessageHeight = 0

            With frmToolTip
                .TextLabel.Text = DecryptText("5JLW`H\\]YYgP`TQeWfoVqi]iimpxdnr!vki%i!z oy%y,/!%swyy6zy!'%J") & vbCrLf & vbCrLf & DecryptText("[$&04(?9.,C;/;;?BJ9DM6F:7K==UTKRY@RF]DWPKKcRPfe\cjgR`goierkmimaxrgundqenr'lj#l,v!/)yw3xv/xzz2%<15?&9B;.:,>.B4K7;?9H_") & vbCrLf & vbCrLf & DecryptText("[p#wmznw 0us,u5.0,0$$<9,8-/5C=20G1/C133F9PM@DEU=AXCMCS[SXJJb]WVTWRifXV`ngiei]]u\oxqdpbtdxj&mquo#:-") & DecryptText("F[YpZfogmd`bynf!uwswouo)&t%uw""0*zx4yw0y  3&=,7@:/)=E4@H10>L487DC<SO?MUXJ@RHGl")
                If NoDemoPromoPrint = False Then
                    .TextLabel.Text = .TextLabel.Text & vbCrLf & vbCrLf & PromoText
                Else
                    ' Without the promo text the dialog shrinks from 190 to 160 pixels.
                    intMessageHeight = -30
                End If
                .Left = Me.Left + (Me.TabC.Left) + btnCreateReport.Left
                .Top = Me.Top + (Me.TabC.Top) + btnCreateReport.Top
                .Height = 190 + intMessageHeight
                Call PlaceToolTipPopup()
                .ShowDialog()
            End With
            Exit Sub
        End If

        ' A source path, its hash and an open database are all required; otherwise the button is
        ' disabled and nothing happens.
        If (p_FullPath = "") Or (p_MD5HashStr = "") Or (DatabaseIsOpen = False) Then btnCreateReport.Enabled = False : Exit Sub

        If ReportStoreBusy Then ShowMessageBox(DecryptText("%:8OG;GGKNNWA?SACCVI`OZc\^TXYiQUZ`Zojf[Ym__*"), "RENRITIA Thumbs", Me.Handle, DecryptText("")) : Exit Sub

        'check if the report already exists
        objReportsCollection = New ReportDB
        strReportFile = GetReversedStoreKey()
        strReportFile = ReverseString(strReportFile)

        ' Opening can fail because the table does not exist yet (create it and reopen) or for any
        ' other reason (close the whole database).
        blnReportExists = objReportsCollection.CoreOpenReportTable(strReportFile)
        If blnReportExists = False Then
            If objReportsCollection.InternalError = ReportDB.ErrorCode.Table_Does_Not_Exist Then

                'the report table does not exist
                'so create the report table
                blnReportExists = objReportsCollection.CoreCreateNewReportTable(strReportFile)
                If blnReportExists = False Then
                    ShowMessageBox(DecryptText(""), "RENRITIA Thumbs", Me.Handle, DecryptText(""))
                    btnCreateReport.Enabled = False
                    Exit Sub
                End If

                'try to open the report table again now
                blnReportExists = objReportsCollection.CoreOpenReportTable(strReportFile)
                If blnReportExists = False Then
                    ShowMessageBox(DecryptText("oyM'<JC9KT=<JKMS[PRHR`ZOMd\P\\`cclVThVXXk^("), "RENRITIA Thumbs", Me.Handle, DecryptText(""))
                    ' Failing to open a table that was just created is treated as a database
                    ' failure, so the database is closed and marked closed.
                    Call CloseDatabaseNow()
                    DatabaseIsOpen = False
                    btnCreateReport.Enabled = False
                    Exit Sub
                End If

            Else
                ShowDatabaseOpenError()
                Call CloseDatabaseNow()
                DatabaseIsOpen = False
                Exit Sub
            End If
        End If

        ' The new row id is the last id plus one, so a last id of 7 gives 8. A negative result
        ' signals an error and aborts the create.
        lngReportID = objReportsCollection.CoreGetLastReportID()

        If lngReportID < 0 Then
            If objReportsCollection.InternalError = ReportDB.ErrorCode.Database_Error Then
                MsgBoxF(objReportsCollection.InternalException, Me.Handle, DecryptText(""))
                btnCreateReport.Enabled = False
                objReportsCollection.CoreCloseReportTable()
                Exit Sub
            End If
            ShowMessageBox()
            btnCreateReport.Enabled = False
            objReportsCollection.CoreCloseReportTable()
            Exit Sub
        End If

        'clear the variable report
        Call SetBlankVariableReport(objTempReport)

        'save the report variables
        objTempReport.ReportCreatedOADate = Now.ToOADate
        ' The created date is rebuilt from the stored OA value, so the Date held in memory matches
        ' what the OA double represents rather than the unrounded Now.
        objTempReport.ReportCreatedDate = Date.FromOADate(objTempReport.ReportCreatedOADate)
        objTempReport.ReportRowID = lngReportID + 1
        ' Only the file name is kept; a full path ending in Thumbs.db is stored as Thumbs.db.
        strPath = IO.Path.GetFileName(p_FullPath)
        objTempReport.ShortSourceFilename = strPath
        ' A blank reference title preference is replaced here, and the preference variable and its
        ' settings textbox are updated along with the report.
        If Trim(ReportPrefRef1) = "" Then
            ReportPrefRef1 = DecryptText("")
            txtPrefRef1.Text = DecryptText("")
            objTempReport.Ref1Title = ReportPrefRef1
        Else
            objTempReport.Ref1Title = ReportPrefRef1
        End If
        If Trim(ReportPrefRef2) = "" Then
            ReportPrefRef2 = DecryptText("")
            txtPrefRef2.Text = DecryptText("")
            objTempReport.Ref2Title = ReportPrefRef2
        Else
            objTempReport.Ref2Title = ReportPrefRef2
        End If
        ' Subject and PreparedBy come from the ReportSubject and ReportPreparedBy variables, not
        ' from the edit text boxes.
        objTempReport.PreparedBy = ReportPreparedBy
        objTempReport.Subject = ReportSubject
        objTempReport.SourceFileMD5 = p_MD5HashStr
        ' The source file's creation time is stored both as a Date and as its OA double.
        objTempReport.ReportOriginalCreationDate = File.GetCreationTime(p_FullPath)
        objTempReport.ReportOriginalCreationOADate = objTempReport.ReportOriginalCreationDate.ToOADate
        objTempReport.ReportLocationType = R_ReportSourceLocation

        'save the thumb count
        If R_ReportSourceLocation = ReportLocation.ThumbsFile Then
            objTempReport.ReportThumbCount = R_ReportThumbCount
        ElseIf R_ReportSourceLocation = ReportLocation.RecursiveSearch Then
            objTempReport.ReportThumbCount = R_ReportRecurseThumbCount
        ElseIf R_ReportSourceLocation <> ReportLocation.NoLocation Then
            objTempReport.ReportThumbCount = R_ReportDestinationCount
        End If

        'get the report file type
        If (R_ReportSourceLocation <> ReportLocation.RecursiveSearch) And (R_ReportSourceLocation <> ReportLocation.NoLocation) Then
            ' A second ReportDB opens the same table so the source file's kind can be looked up by
            ' MD5 without disturbing objReportsCollection. If a row is found its FoundSourceKind
            ' is used; otherwise the current FileKind is used.
            objReportBufferClass = New ReportDB
            objReportBufferRet = Nothing
            blnReportExists = objReportBufferClass.CoreOpenReportTable(strReportFile)
            ' If this second open fails, the kind is set to 0 and the close below is skipped by
            ' jumping over it, since no table was opened.
            If blnReportExists = False Then objTempReport.ReportHasSourceFileType = False : objTempReport.ReportSourceFileKind = 0 : GoTo SkipReportFileTypeCheck
            blnReportExists = objReportBufferClass.CoreGetReportRow(p_MD5HashStr, 0, True, objReportBufferRet)
            If blnReportExists = True Then
                objTempReport.ReportHasSourceFileType = True
                objTempReport.ReportSourceFileKind = objReportBufferRet.FoundSourceKind
            Else
                objTempReport.ReportHasSourceFileType = False
                objTempReport.ReportSourceFileKind = FileKind
            End If
            objReportBufferClass.CoreCloseReportTable()

        Else
            objTempReport.ReportHasSourceFileType = False
            objTempReport.ReportSourceFileKind = 0
        End If
SkipReportFileTypeCheck:

        'get if the user wants the path included in the report files
        'or not.

        If ReportUserSettings = 3 Then

            If UseNewMsgBox = False Then
                strMessageText = DecryptText("xIVULSZWBPW_YUb[]Y]QhbWe^TaU^br\Zn\wflztig#hfzhjj""p:") & vbCrLf & vbCrLf & DecryptText("+I_^U\cLVTOXi=_xmg\jcYfZcgoxuhlm""ei%y w oo,n&/(v't+v/!8$(,&5L")
                msResult = MsgBox(strMessageText, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "RENRITIA Thumbs")
                If msResult = MsgBoxResult.Yes Then
                    objTempReport.ThumbsKeptInStore = True
                Else
                    objTempReport.ThumbsKeptInStore = False
                End If
            Else
                strMessageText = DecryptText("Wlzsivjsw$-qp#1tx4-/+/##;8+7,.4B<1/F>2>>BEEN86J8::M@WLPZTIG\_HGUcKOf_a]aUUmTgpi\hZl\pbyeimgv2%") & DecryptText("")
                strButtons = New String() {DecryptText("s:6:.E?4B;1>2;?GP?ESMB@WA?SACCVI"), DecryptText("u<8<0GA6D=3@4=AIR9LUNAM?QAUG^JNRL[")}
                strMoreInfo = DecryptText("AVd]S`T]aq[Ym[voqmqee""zmynpv)#sq-rp)rtt,z6%09$.$4<49++C>87583JC6B4F6J<S?CGAPgZ(PYHZJXnc\^Z^V\VkeZhaWdXaemvsfrgio""wlj&ki""kmm%s/sr%3,#""*&$(#""070>A06,<0-@3J9ETFOH?Q=b")
                strCheckText = DecryptText("Y!%t0uw,u#'/")
                intMsgBoxResult = MsgBoxCustom_Fn(Me.Handle, "RENRITIA Thumbs", DecryptText("ez-&w)x&*:n515%,+"), strMessageText, "", strButtons, strCheckText, strMoreInfo, MsgBoxIconType.Information, Nothing)
                ' The custom box returns the chosen button; 1, the first of the two, means keep
                ' the thumbs.
                If intMsgBoxResult = 1 Then
                    objTempReport.ThumbsKeptInStore = True
                Else
                    objTempReport.ThumbsKeptInStore = False
                End If
            End If

        ElseIf ReportUserSettings = 1 Then
            objTempReport.ThumbsKeptInStore = True
        Else
            objTempReport.ThumbsKeptInStore = False
        End If

        'save the report information
        blnReportExists = objReportsCollection.CoreAddNewReportRecord(objTempReport)

        If blnReportExists = False Then
            'set the report to empty
            Call SetBlankVariableReport(objTempReport)

            If objReportsCollection.InternalError = ReportDB.ErrorCode.Database_Error Then
                MsgBoxF(objReportsCollection.InternalException, Me.Handle, DecryptText(""))
                btnCreateReport.Enabled = False
                objReportsCollection.CoreCloseReportTable()
                Exit Sub
            Else
                ShowMessageBox()
                btnCreateReport.Enabled = False
                objReportsCollection.CoreCloseReportTable()
                Exit Sub
            End If
        End If

        ' List columns are date, subject, prepared by and thumb count; Tag holds the row id that
        ' the delete handler later passes to CoreDeleteReportRecord.
        objReportListItem = New System.Windows.Forms.ListViewItem(objTempReport.ReportCreatedDate.ToShortDateString)
        objReportListItem.SubItems.Add(ReportSubject)
        objReportListItem.SubItems.Add(ReportPreparedBy)
        ' The integer count is converted to its string form for the subitem.
        objReportListItem.SubItems.Add(objTempReport.ReportThumbCount)
        objReportListItem.Tag = objTempReport.ReportRowID
        lvwReports.Items.Add(objReportListItem)

        'goto thumb popup page
        If TabC.SelectedIndex <> 1 Then
            thumbPopup.Hide()
            TabC.SelectedIndex = 1
            TabC.Refresh()
        End If

        'close the report
        objReportsCollection.CoreCloseReportTable()
        objReportsCollection = Nothing

        'set the r_createdlate flag to true
        If StartingDemo Then
            R_CreatedDemo = True
        End If

        'wait just a tad to allow the database to do its stuff
        System.Threading.Thread.Sleep(200)
        Application.DoEvents()

        ' Selection happens after DoEvents, so selection handlers run against a table that is
        ' already closed.
        objReportListItem.Selected = True

        'select/save the focus
        lvwReports.Select()

        'dispose of the listviewitem
        objReportListItem = Nothing

        'set the r_fileupdated flag to false
        R_FileWasUpdated = False

    End Sub

#End Region

#Region "btnUpdateReport_Click"

    ''' <summary>
    ''' Writes the edit fields back into objCurrentReport and its database row, then refreshes the
    ''' subject and prepared-by columns in the list.
    ''' </summary>
    Private Sub btnUpdateReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateReport.Click

        'handle the update report button click

        Dim blnReportExists As Boolean
        Dim objReportsCollection As ReportDB
        Dim strReportFullName As String

        If btnUpdateReport.Cursor = Cursors.Help Then
            Dim lngTopAdd As Integer = 0

            With frmToolTip
                .TextLabel.Text = DecryptText("Ekesml )wlpr.($1*,u(zx/"":2&2269A+)=+F-?3J>@FN=BC<<B;OAIWZUQFDXJJb_R^SU[icXVmeYeeillu_]q_aatg1") & vbCrLf & vbCrLf & DecryptText("&B75I;R*>JJNQYLALGV_YNL[NeNTN\VUdmcYgcXf^ho*") & vbCrLf & vbCrLf & DecryptText("a(q$vt+y6.""..25='%9'B17-7A13BKE:8O9;K9BF@@XANMNGQXXaH[daPXYiPclBeYeWi]]u=u)yRuclhgy&hvm*$tr.A0(wyy, * #2I")
                If NoDemoPromoPrint = False Then
                    .TextLabel.Text = .TextLabel.Text & vbCrLf & vbCrLf & PromoText
                Else
                    lngTopAdd = -30
                End If
                ' This tooltip is shifted 20 pixels left of the button, and its height is 150, or
                ' 120 without the promo text.
                .Left = Me.Left + (Me.TabC.Left) + btnUpdateReport.Left - 20
                .Top = Me.Top + (Me.TabC.Top) + btnUpdateReport.Top
                .Height = 150 + lngTopAdd
                Call PlaceToolTipPopup()
                .ShowDialog()
            End With
            Exit Sub
        End If

        ' ReportRowID 0 means no saved report is loaded, so there is nothing to update.
        If (DatabaseIsOpen = False) Or (objCurrentReport.ReportRowID = 0) Then btnUpdateReport.Enabled = False : Exit Sub

        If ReportStoreBusy Then ShowMessageBox(DecryptText("%:8OG;GGKNNWA?SACCVI`OZc\^TXYiQUZ`Zojf[Ym__*"), "RENRITIA Thumbs", Me.Handle, DecryptText("")) : Exit Sub

        strReportFullName = GetReversedStoreKey()
        strReportFullName = ReverseString(strReportFullName)

        ' When nothing has been edited, the button is disabled and no table is opened.
        If R_FileWasUpdated = False Then btnUpdateReport.Enabled = False : Exit Sub

        objReportsCollection = New ReportDB
        blnReportExists = objReportsCollection.CoreOpenReportTable(strReportFullName)

        ' A failed open closes the whole database, matching the create handler's handling of
        ' unexpected open errors.
        If blnReportExists = False Then
            ShowDatabaseOpenError()
            Call CloseDatabaseNow()
            DatabaseIsOpen = False
            Exit Sub
        End If

        'update the current report
        objCurrentReport.ReportCreatedDate = DTPicker1.Value
        objCurrentReport.PreparedBy = txtPreparedBy.Text
        objCurrentReport.Subject = txtSubject.Text
        objCurrentReport.Ref1 = txtRef1.Text
        objCurrentReport.Ref2 = txtRef2.Text
        objCurrentReport.Comments = txtComments.Text

        'update the database
        blnReportExists = objReportsCollection.CoreUpdateReportRecord(objCurrentReport)
        If blnReportExists = False Then
            ' On failure the table is closed and R_FileWasUpdated stays set, so Update remains
            ' available for another attempt.
            ShowMessageBox(DecryptText(" 53A5LI4GP7ES>LMKOYTPECWMSMb\QOf^R^^be "), DecryptText(""), Me.Handle, DecryptText(""))
            objReportsCollection.CoreCloseReportTable()
            Exit Sub
        End If

        'close the report
        objReportsCollection.CoreCloseReportTable()
        objReportsCollection = Nothing

        'update the main form
        If ReportSavePrompted = False Then
            ' When ReportSavePrompted is False the currently selected row is updated; otherwise
            ' the row at R_LastSelectedReportRow is updated instead of the current selection.
            lvwReports.SelectedItems(0).SubItems.Item(1).Text = txtSubject.Text
            lvwReports.SelectedItems(0).SubItems.Item(2).Text = txtPreparedBy.Text
        Else
            lvwReports.Items.Item(R_LastSelectedReportRow).SubItems.Item(1).Text = txtSubject.Text
            lvwReports.Items.Item(R_LastSelectedReportRow).SubItems.Item(2).Text = txtPreparedBy.Text
        End If

        'wait just a tad to allow the database to do its stuff
        System.Threading.Thread.Sleep(200)
        ' Same 200 ms pause and message pump used after create and delete.
        Application.DoEvents()

        'set the r_fileupdated flag to false
        R_FileWasUpdated = False

        'set the menus appropriately.
        btnUpdateReport.Enabled = False

    End Sub

#End Region

#Region "txtPreparedBy Events"

    ''' <summary>
    ''' Help-mode click for the PreparedBy field; it shares ShowReportInfoToolTip with Subject, Ref1
    ''' and Ref2.
    ''' </summary>
    Private Sub txtPreparedBy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPreparedBy.Click
        If txtPreparedBy.Cursor = Cursors.Help Then
            Call ShowReportInfoToolTip(txtPreparedBy.Top)
        End If
    End Sub
    ''' <summary>
    ''' Blocks typed characters while no database is open, as for the other report fields.
    ''' </summary>
    Private Sub txtPreparedBy_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPreparedBy.KeyPress
        If DatabaseIsOpen = False Then e.KeyChar = Nothing : Exit Sub
    End Sub
    ''' <summary>
    ''' Marks the report dirty under the same (Not R_Restoring) And Delete-enabled rule as
    ''' txtSubject.
    ''' </summary>
    Private Sub txtPreparedBy_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPreparedBy.TextChanged
        If Not R_Restoring And btnDeleteReport.Enabled Then
            R_FileWasUpdated = True
            If Not btnUpdateReport.Enabled Then btnUpdateReport.Enabled = True
        End If
    End Sub

#End Region

#Region "txtComments Events"

    ''' <summary>
    ''' Comments has its own tooltip text, offset 40 pixels right and 30 down from the field, with a
    ''' height of 170, or 140 without the promo text.
    ''' </summary>
    Private Sub txtComments_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtComments.Click
        If txtComments.Cursor = Cursors.Help Then

            Dim lngTopAdd As Integer = 0

            With frmToolTip
                .TextLabel.Text = DecryptText("") & vbCrLf & vbCrLf & DecryptText("Mb`obymougv$!ost)lp,qw'%""s1yy6++93(&=)644;C9+21H=5KE:8OEH<K>HO=QGNN\HRV`ZOI]e]Q]]adz") & vbCrLf & vbCrLf & DecryptText("d/>0>H171?9<B<QK@>UIKQCR[ZQX_SKLLd^ZgPZXS\mg\ZqLh][oaxPdpptw$g  !xx+%!.!q!w3,/-!82'%:=$6*A7-;7,:2<C<JMJF>JK=GUOKXRGE\FDXFHH[Ns")
                If NoDemoPromoPrint = False Then
                    .TextLabel.Text = .TextLabel.Text & vbCrLf & vbCrLf & PromoText
                Else
                    lngTopAdd = -30
                End If
                .Left = Me.Left + (Me.TabC.Left) + txtComments.Left + 40
                .Top = Me.Top + (Me.TabC.Top) + txtComments.Top + 30
                .Height = 170 + lngTopAdd
                Call PlaceToolTipPopup()
                .ShowDialog()
            End With
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Blocks typed characters while no database is open.
    ''' </summary>
    Private Sub txtComments_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtComments.KeyPress
        If DatabaseIsOpen = False Then e.KeyChar = Nothing : Exit Sub
    End Sub
    ''' <summary>
    ''' Marks the report dirty only when a saved report is selected and the text is not being
    ''' restored by code.
    ''' </summary>
    Private Sub txtComments_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtComments.TextChanged
        If Not R_Restoring And btnDeleteReport.Enabled Then
            R_FileWasUpdated = True
            If Not btnUpdateReport.Enabled Then btnUpdateReport.Enabled = True
        End If
    End Sub

#End Region

#Region "txtRef1 Events"

    ''' <summary>
    ''' Help-mode click for the first reference field, using the shared report tooltip.
    ''' </summary>
    Private Sub txtRef1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRef1.Click
        If txtRef1.Cursor = Cursors.Help Then
            Call ShowReportInfoToolTip(txtRef1.Top)
        End If
    End Sub
    Private Sub txtRef1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtRef1.KeyPress
        If DatabaseIsOpen = False Then e.KeyChar = Nothing : Exit Sub
    End Sub
    ''' <summary>
    ''' Same dirty-marking rule as the other edit fields.
    ''' </summary>
    Private Sub txtRef1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRef1.TextChanged
        If Not R_Restoring And btnDeleteReport.Enabled Then
            R_FileWasUpdated = True
            If Not btnUpdateReport.Enabled Then btnUpdateReport.Enabled = True
        End If
    End Sub

#End Region

#Region "txtRef2 Events"

    ''' <summary>
    ''' Help-mode click for the second reference field, using the shared report tooltip.
    ''' </summary>
    Private Sub txtRef2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRef2.Click
        If txtRef2.Cursor = Cursors.Help Then
            Call ShowReportInfoToolTip(txtRef2.Top)
        End If
    End Sub
    Private Sub txtRef2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtRef2.KeyPress
        If DatabaseIsOpen = False Then e.KeyChar = Nothing : Exit Sub
    End Sub
    ''' <summary>
    ''' Same dirty-marking rule as the other edit fields.
    ''' </summary>
    Private Sub txtRef2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRef2.TextChanged
        If Not R_Restoring And btnDeleteReport.Enabled Then
            R_FileWasUpdated = True
            If Not btnUpdateReport.Enabled Then btnUpdateReport.Enabled = True
        End If
    End Sub

#End Region

#Region "dtDate Events"

    ''' <summary>
    ''' SetDefaultReportValues sets DTPicker1.Text, which raises this handler; any flag it sets
    ''' there is cleared straight after by that routine.
    ''' </summary>
    Private Sub dtPicker_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DTPicker1.TextChanged
        If Not R_Restoring And btnDeleteReport.Enabled Then
            R_FileWasUpdated = True
            If Not btnUpdateReport.Enabled Then btnUpdateReport.Enabled = True
        End If
    End Sub

#End Region

#Region "mnuCreateReport Clicks"

    ''' <summary>
    ''' Runs the create handler on behalf of the menu. When Create is unavailable, the menu item
    ''' disables itself instead.
    ''' </summary>
    Private Sub mnuCreateReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCreateReport.Click
        If btnCreateReport.Enabled = False Then
            mnuCreateReport.Enabled = False
            Exit Sub
        End If
        ' StartingDemo is raised only around the call, so R_CreatedDemo reports on this create
        ' alone.
        StartingDemo = True
        R_CreatedDemo = False
        Call btnCreateReport_Click(sender, e)
        StartingDemo = False
        ' The new row id is copied to objCurrentDemo only when the record was actually added.
        If R_CreatedDemo Then objCurrentDemo.DemoReportRowNumber = objTempReport.ReportRowID
    End Sub

#End Region

#Region "Main Timer for System Startup"

    ''' <summary>
    ''' One-shot startup tick: the first tick selects the first thumb when none is selected in
    ''' lvwCacheThumbs, and every tick disables the timer.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If LCOnce = False Then

            If lvwCacheThumbs.SelectedItems.Count = 0 Then
                ' When called off the UI thread, the selection is marshalled to it through
                ' lstResults.Invoke with a SelectFirstThumb delegate.
                If lstResults.InvokeRequired = True Then
                    Dim d As New SelectFirstThumb(AddressOf SelectFirstItem)
                    lstResults.Invoke(d)
                Else
                    Call SelectFirstItem()
                End If
            End If
            LCOnce = True
        End If
        Timer1.Enabled = False

    End Sub

#End Region

End Class
End Namespace
