' Startup and thumbnail paging for the main form. The Load handler sets up the title, cache
' folder, colour scheme, toolbar images and report controls, then starts a background thread. That
' thread may run a one-time import of reports and thumbnails from an earlier store file into the
' current report store, steered by registry values. It then opens or creates the report store and
' hands the report list to the UI thread through Invoke. ReportStoreBusy and ReportStoreAvailable
' are written by that thread and read by the rest of the form. ShowPage loads one page of
' thumbnails from whichever source is open and keeps the selection, and UpdatePagingButtons sets
' the next and previous buttons from the current page and the page count.
Imports System.Threading
Imports System.Math
Imports System.Text.Encoding
Imports System.Security.Cryptography
Imports System.IO

Namespace DMThumbs


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private bg As System.ComponentModel.IContainer





    ''' <summary>
    ''' Set True just before the background loader opens the store for listing, and cleared as the
    ''' last step of LoadReportsInBackground.
    ''' </summary>
    Private ReportStoreBusy As Boolean

    ''' <summary>
    ''' Assumed True when the background loader starts, and set False whenever creating, opening or
    ''' listing the report store fails.
    ''' </summary>
    Private ReportStoreAvailable As Boolean
    Private bgp As Boolean
    ''' <summary>
    ''' Set in Load when a command line argument names an existing file. If several do, the loop
    ''' overwrites CommandLineFile each time, so the last one wins.
    ''' </summary>
    Private CommandLineFilePending As Boolean
    Private CommandLineFile As String
    ''' <summary>
    ''' Captured at the end of Load, after the early return check, so these stay zero when that
    ''' return is taken.
    ''' </summary>
    Private LastFormWidth As Integer
    Private LastFormHeight As Integer

    ''' <summary>
    ''' The steps run in order: title, cache folder, labels, settings and colours, progress bar,
    ''' button images, paging size, report controls, and then the background loader. RestoreSettings
    ''' runs before any UseCustomDialogs test, so the colour branch and the copy-button branch both
    ''' see the restored setting.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '*
        ' Handles frmMain.Load
        ' Purpose: Initialise procedure for program's main form
        '*
        Dim arg As String

        ' Created here but started only near the end of Load, after the controls it touches have
        ' been set up. It is never started when the early return is taken.
        Dim thHashCheck As New Thread(AddressOf LoadReportsInBackground)

        ' Set program icon bitmap
        MyBase.Icon = My.Resources.cube32h
        ' Initialise startup form title
        If AppGlobals.vj = False Then
            If bgp <> AppGlobals.vc Then
                bgp = False
                AppGlobals.vc = False
            End If
            If bgp = False Then
                MyBase.Text = MyBase.Text & AppGlobals.DecodeText("")
            End If
        Else
            qv()
        End If

        ' Trims the last 9 characters from the Documents path and appends a decoded suffix. For
        ' example, "C:\Users\x\Documents" becomes "C:\Users\x\" plus the suffix. The folder found
        ' this way becomes CacheFolder only if it exists.
        If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyDocuments.Substring(0, My.Computer.FileSystem.SpecialDirectories.MyDocuments.Length - 9) & AppGlobals.DecodeText("")) Then
            AppGlobals.CacheFolder = My.Computer.FileSystem.SpecialDirectories.MyDocuments.Substring(0, My.Computer.FileSystem.SpecialDirectories.MyDocuments.Length - 9) & AppGlobals.DecodeText("")
        Else
            ' An empty CacheFolder marks that no cache folder was found.
            AppGlobals.CacheFolder = ""
        End If
        ' Initialise thumbnail pane labels
        Me.lblPicThumb.Text = AppGlobals.DecodeText("")
        Me.lblThumbPreview.Text = AppGlobals.DecodeText("")
        ' Update Colour scheme
        RestoreSettings()
        ' The blue scheme is used when custom dialogs are off and the green scheme when they are
        ' on. The same two colour pairs are repeated for the report text boxes in
        ' InitializeReportControls.
        If AppGlobals.UseCustomDialogs = False Then
            Me.lblThumbPreview.BackColor = Color.FromArgb(229, 240, 255)
            TS1.ColorScheme = GSToolStrip.ColorSchemes.Blue
            PB1.ColorScheme = GSProgressBar.ColorSchemes.Blue
            Me.dgv1.RowsDefaultCellStyle.SelectionBackColor = Color.FromArgb(229, 240, 255)
            Me.dgv1.RowsDefaultCellStyle.SelectionForeColor = Color.Blue
            Me.txtLastPath.BackColor = Color.FromArgb(229, 240, 255)
            Me.txtLastSavePath.BackColor = Color.FromArgb(229, 240, 255)
        Else
            Me.lblThumbPreview.BackColor = Color.FromArgb(229, 255, 240)
            TS1.ColorScheme = GSToolStrip.ColorSchemes.Green
            PB1.ColorScheme = GSProgressBar.ColorSchemes.Green
            ' The calendar title colour and UpdateFonts are applied only in the green branch; the
            ' blue branch leaves them as they are.
            DTPicker1.CalendarTitleBackColor = Color.FromArgb(15, 100, 100)
            Me.dgv1.RowsDefaultCellStyle.SelectionBackColor = Color.FromArgb(229, 255, 240)
            Me.dgv1.RowsDefaultCellStyle.SelectionForeColor = Color.FromArgb(15, 100, 100)
            Me.txtLastPath.BackColor = Color.FromArgb(229, 255, 240)
            Me.txtLastSavePath.BackColor = Color.FromArgb(229, 255, 240)
            UpdateFonts()
        End If

        ' Initialise file progress bar
        With PB1
            ' The bar works as a 0 to 100 percentage and stays hidden until a file operation shows
            ' it.
            .Minimum = 0
            .Maximum = 100
            .Visible = False
        End With

        ' Assign bitmaps to image buttons
        Me.btnZoomIn.Image = Me.ILGen.Images(0)
        Me.btnZoomOut.Image = Me.ILGen.Images(1)
        Me.btnSave.Image = Me.ILGen.Images(2)
        Me.btnRotateRight.Image = Me.ILGen.Images(3)
        Me.btnRotateLeft.Image = Me.ILGen.Images(4)
        Me.btnNextPage.Image = Me.ILGen16.Images(0)
        Me.btnPreviousPage.Image = Me.ILGen16.Images(1)

        ' Initialise thumbnail page display size (max thumbnails on page)
        AppGlobals.ItemsPerPage = 15
        ' InitializeReportControls also calls UpdateReportButtons, so the report buttons get a
        ' first state before the store has loaded.
        InitDetailColumns()
        InitializeReportControls()
        ' Select the first program tab
        Me.TabPage1.Select()
        ClearState()

        ' Returning here skips the background loader, command line handling, the stored form size
        ' and the copy button setup.
        If AppGlobals.vj = True Then Return

        ' Lets pending UI messages, such as the first paint, be handled before the worker thread
        ' starts competing with the UI.
        My.Application.DoEvents()

        ' Start background thread that loads the reports list
        thHashCheck.IsBackground = True
        thHashCheck.Start()

        ' Check command line arguments
        For Each arg In My.Application.CommandLineArgs

            ' Arguments that are not existing files are ignored without any message.
            If My.Computer.FileSystem.FileExists(arg) Then
                CommandLineFile = arg
                CommandLineFilePending = True
            End If
        Next

        ' Store document view initial size for later comparison 
        LastFormWidth = Me.Width
        LastFormHeight = Me.Height

        ' The copy button and its separator are shown only in custom-dialog mode. There,
        ' CacheCopyEnabled decides whether the button is usable and which caption it shows.
        If AppGlobals.UseCustomDialogs = True Then
            If AppGlobals.CacheCopyEnabled = True Then
                TS1.btn1copy.Text = AppGlobals.DecodeText("")
                TS1.btn1copy.Enabled = True
                TS1.btn1copy.Visible = True
                TS1.btn1sep.Visible = True
            Else
                TS1.btn1copy.Text = AppGlobals.DecodeText("i;=GJ$9G@687:@>MV_KCDDT]DHROUQ\^]Ma]at")
                TS1.btn1copy.Enabled = False     ' Disable the toolstrip item
                TS1.btn1copy.Visible = True
                TS1.btn1sep.Visible = True

            End If
        Else
            TS1.btn1sep.Visible = False
            TS1.btn1copy.Enabled = False     ' Disable the toolstrip item
            TS1.btn1copy.Visible = False

        End If

    End Sub

    ''' <summary>
    ''' Must run on the UI thread. LoadReportsInBackground calls it through Invoke. Each report
    ''' becomes one row with the columns date, subject, prepared-by and thumbnail count, in the same
    ''' order as the columns added by InitializeReportControls.
    ''' </summary>
    Private Sub AddReportsToList(ByVal reports() As ReportStore.ReportListItem)
        '*
        ' Subroutine AddReportsToList
        ' Purpose: Adds the given reports to the Reports listview
        '*
        Dim i As Integer

        ' Cycle thru available reports to add line to Reports listview
        Try

            For i = 0 To reports.Length - 1
                Dim itm As New ListViewItem(reports(i).ItemDate.ToShortDateString)
                itm.SubItems.Add(reports(i).ItemSubject)
                itm.SubItems.Add(reports(i).ItemPreparedBy)
                itm.SubItems.Add(CStr(reports(i).ItemThumbCount))
                ' No displayed column holds the report id, so Tag is where this row keeps it.
                itm.Tag = reports(i).ItemId      ' Store report key value
                lvwReports.Items.Add(itm)
            Next
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the worker thread started by Load. The phases run in order: an optional
    ''' registry-driven import, then create or open the report store, fill the list, start the
    ''' timer, close the store, and update the report buttons. Every UI change goes through Invoke
    ''' or ClearReportsTab's own marshalling.
    ''' </summary>
    Private Sub LoadReportsInBackground()
        ' Purpose: Background thread that may import thumbnails from an earlier database and then loads the list of reports

        Dim reportList() As ReportStore.ReportListItem
        Dim lngReportNewKey As Integer
        Dim LastPageNo As Integer
        Dim prr As Boolean
        Dim RegistryKey_Name_Page As Microsoft.Win32.RegistryKey

        Dim reportsDb As New ReportStore

        prr = False
        Dim RegistryKey_Name_Thumbs As Microsoft.Win32.RegistryKey
        Dim KeyName As String

        ' Get document path for current user
        Dim documentsPath As String = GetReversedStoreKey()
        documentsPath = ReverseString(documentsPath)

        ReportStoreAvailable = True

        '-------------------------------------------------------------------------
        ' Check registry value indicating whether to check for a thumbnail import
        '-------------------------------------------------------------------------
        Dim LastPage As String

        Dim RegistryKey_Path As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser
        ' Opened with write access because the import state value is updated with SetValue and the
        ' flag value is removed with DeleteValue. A missing key skips the whole import phase.
        RegistryKey_Name_Thumbs = RegistryKey_Path.OpenSubKey(AppGlobals.DecodeText("s5-<@+=1)pA56@FDDJ3w&U/DRKAS=olr"), True) ' True to Open registry with right to read/write
        RegistryKey_Name_Page = RegistryKey_Path.OpenSubKey(AppGlobals.DecodeText("s5-<@+=1)pA56@FDDJ3w&U/DRKAS=olo"), True)
        If Not RegistryKey_Name_Page Is Nothing Then RegistryKey_Name_Page.Close()

        If Not RegistryKey_Name_Thumbs Is Nothing Then
            LastPage = CStr(RegistryKey_Name_Thumbs.GetValue(AppGlobals.DecodeText("Xp(V!')r#$"), ""))
            ' The import is considered only when the flag value reads exactly "True".
            If LastPage = "True" Then
                ' The state value defaults to 6 when absent. A 6 is rewritten as 0, and both 6 and
                ' 0 allow the import check. Any other value skips the prompt: 2 is written when
                ' the user accepts and 1 when the user declines.
                LastPageNo = CInt(RegistryKey_Name_Thumbs.GetValue(AppGlobals.DecodeText(""), 6))
                Dim checkImport As Boolean = False
                If LastPageNo = 6 Then
                    RegistryKey_Name_Thumbs.SetValue(AppGlobals.DecodeText(""), 0, Microsoft.Win32.RegistryValueKind.DWord)
                    checkImport = True
                ElseIf LastPageNo = 0 Then
                    checkImport = True
                End If

                Dim earlierStoreFound As Boolean = False
                Dim pgHistDbName As String = ""
                ' Drops the final character of AppDataFolder before the candidate file names are
                ' appended.
                Dim root As String = AppGlobals.AppDataFolder.Substring(0, AppGlobals.AppDataFolder.Length - 1)
                Dim tempFileName_DBTransit As String

                ' Look for an earlier database file
                tempFileName_DBTransit = root & AppGlobals.DecodeText("")

                If My.Computer.FileSystem.FileExists(tempFileName_DBTransit) Then
                    earlierStoreFound = True : pgHistDbName = tempFileName_DBTransit.Substring(0, tempFileName_DBTransit.Length - 13)
                Else
                    tempFileName_DBTransit = root & AppGlobals.DecodeText("")
                    If My.Computer.FileSystem.FileExists(tempFileName_DBTransit) Then
                        earlierStoreFound = True : pgHistDbName = tempFileName_DBTransit.Substring(0, tempFileName_DBTransit.Length - 13)
                    Else
                        tempFileName_DBTransit = root & AppGlobals.DecodeText("")
                        If My.Computer.FileSystem.FileExists(tempFileName_DBTransit) Then
                            earlierStoreFound = True : pgHistDbName = tempFileName_DBTransit.Substring(0, tempFileName_DBTransit.Length - 13)
                        End If
                    End If
                End If

                ' Both conditions must hold. An earlier store with a state other than 0 or 6 is
                ' left alone.
                If earlierStoreFound = True And checkImport = True Then

                    Dim dbTemp As New ReportStore
                    ' Retrieve the current user's documents folder path and store in variable
                    documentsPath = GetReversedStoreKey()
                    documentsPath = ReverseString(documentsPath)
                    prr = dbTemp.OpenStoreFile(tempFileName_DBTransit, documentsPath)
                    If prr = True Then
                        ' Get the no of thumbnails stored in this database
                        Dim thCount As Integer = dbTemp.GetLastReportId()
                        If thCount > 0 Then

                            ' Yes imports, Cancel leaves the state untouched, and No records state
                            ' 1.
                            Dim performImportTranit As Boolean = False, cancelImportTransit As Boolean = False
                            ' Ask the user if he wants to import thumbs from this file
                            Dim msg As String = AppGlobals.DecodeText(""), msgboxmsg As String = AppGlobals.DecodeText("") & vbNewLine & vbNewLine & AppGlobals.DecodeText(":fsripwt_mt!vr$yxhv!pp#-'wu1)xw)- 09(.<6+%9A+)=+--@3JD@MG<:QE=PU-AMMQTT]'EYGII\O*")

                            ' The user sees either a plain message box or a task dialog, depending
                            ' on UseCustomDialogs. Both give the same three outcomes.
                            If AppGlobals.UseCustomDialogs = False Then
                                Dim tempResult As MsgBoxResult = WindowMsgBox(msgboxmsg, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "RENRITIA Thumbs")
                                If tempResult = MsgBoxResult.Yes Then
                                    performImportTranit = True
                                ElseIf tempResult = MsgBoxResult.Cancel Then
                                    cancelImportTransit = True
                                End If
                            Else
                                Dim result As AppGlobals.DialogOutcome = AppGlobals.ShowTaskDialog(Me.Handle, "RENRITIA Thumbs", msg, msgboxmsg, AppGlobals.DialogButtons.YesNoCancel, AppGlobals.DialogIcon.Question)
                                If result = AppGlobals.DialogOutcome.Yes Then
                                    performImportTranit = True
                                ElseIf result = AppGlobals.DialogOutcome.Cancel Then
                                    cancelImportTransit = True
                                End If
                            End If
                            If performImportTranit = True Then
                                ' State 2 is written before the import starts, so the re-read
                                ' below removes the flag even if the import later fails.
                                RegistryKey_Name_Thumbs.SetValue(AppGlobals.DecodeText(""), 2, Microsoft.Win32.RegistryValueKind.DWord)
                                Dim transitConversionOK As Boolean = False

                                KeyName = AppGlobals.AppDataFolder & AppGlobals.DecodeText("")

                                ' If the reports database does not exist, then create it
                                If My.Computer.FileSystem.FileExists(KeyName) = False Then
                                    prr = reportsDb.CreateStore(documentsPath)
                                    If prr = False Then
                                        ' Failed to create new Reports database
                                        transitConversionOK = False
                                    Else
                                        transitConversionOK = True

                                        prr = reportsDb.OpenStore(documentsPath)
                                        lngReportNewKey = reportsDb.GetLastReportId() + 1
                                        If prr = False Then
                                            ' Failed to connect to the new Reports database
                                            transitConversionOK = False
                                        End If
                                    End If

                                Else
                                    transitConversionOK = True
                                    ' Attempt to connect to the Reports database
                                    prr = reportsDb.OpenStore(documentsPath)
                                    If prr = False Then
                                        transitConversionOK = False
                                    Else
                                        ' Database is now open for connection
                                        lngReportNewKey = reportsDb.GetLastReportId() + 1
                                    End If

                                End If

                                If transitConversionOK = True Then
                                    Dim thcounter As Integer
                                    Dim maxCount As Integer = thCount
                                    Dim importedReport As New ReportStore.ReportHeader
                                    Dim lastRecordNo As Integer
                                    ' The dialog is shown modelessly and stays up while this
                                    ' thread loops. Its cancel button is disabled throughout, so
                                    ' the import cannot be interrupted.
                                    Dim progressForm As New ProgressDialog()

                                    Try
                                        With progressForm
                                            .Text = AppGlobals.DecodeText("")
                                            .gspb.Minimum = 0
                                            .gspb.Maximum = maxCount
                                            .StartPosition = FormStartPosition.CenterScreen
                                            .btnCancel.Text = AppGlobals.DecodeText("")
                                            .btnCancel.Enabled = False
                                            .Show()
                                        End With

                                        ' The bar advances once per position whether or not the
                                        ' record is read. It therefore ends at maxCount even when
                                        ' records are skipped.
                                        For thcounter = 1 To maxCount
                                            progressForm.gspb.Value += 1
                                            progressForm.BringToFront()
                                            progressForm.Refresh()

                                            ' The same header object is reused for every position,
                                            ' so it is cleared first and no field carries over
                                            ' from the previous record.
                                            ClearReportInfo(importedReport)
                                            prr = dbTemp.GetReportAt(thcounter, True, importedReport)
                                            ' Store the retrieved record in the current database with a new key value
                                            If prr = True Then
                                                ' The original id is kept because thumbnail ids in
                                                ' the earlier store are looked up by it, while the
                                                ' copy is stored under the new key.
                                                Dim oldKey As Integer = importedReport.Id
                                                importedReport.Id = lngReportNewKey
                                                prr = reportsDb.AddReport(importedReport)
                                                If prr = True Then
                                                    ' The key advances only after a successful add, so a
                                                    ' failed add does not leave a gap in the new ids.
                                                    lngReportNewKey += 1

                                                    ' Retrieve the thumbnail keys associated with the record
                                                    Dim arrThumbKeyHost(0) As Integer
                                                    prr = dbTemp.GetReportThumbIds(oldKey, arrThumbKeyHost)
                                                    If prr = True Then
                                                        Dim reportThumb As New ReportStore.ReportThumb
                                                        Dim tempFilePath As String
                                                        Dim tempCopyToPath As String

                                                        For lastRecordNo = 0 To arrThumbKeyHost.Length - 1
                                                            ClearThumbInfo(reportThumb)
                                                            ' Ids of zero or less are skipped, so a default zero
                                                            ' element adds no thumbnail.
                                                            If arrThumbKeyHost(lastRecordNo) > 0 Then
                                                                ' ThumbsInStore is passed along because, when it is
                                                                ' False, the image lives as a separate file rather
                                                                ' than inside the store.
                                                                prr = dbTemp.GetReportThumb(arrThumbKeyHost(lastRecordNo), importedReport.ThumbsInStore, True, reportThumb)

                                                                If prr = True Then
                                                                    Dim performIfFileThumbsCopy As Boolean = False
                                                                    tempFilePath = ""
                                                                    tempCopyToPath = ""
                                                                    ' A file copy is planned only when images are kept
                                                                    ' outside the store, the thumbnail names a file, and
                                                                    ' that file exists beside the earlier store.
                                                                    If importedReport.ThumbsInStore = False AndAlso reportThumb.ImageFileName <> "" Then
                                                                        tempFilePath = pgHistDbName & AppGlobals.DecodeText("") & reportThumb.ImageFileName
                                                                        If My.Computer.FileSystem.FileExists(tempFilePath) = True Then
                                                                            performIfFileThumbsCopy = True
                                                                        End If
                                                                    End If
                                                                    ' Points the thumbnail at its parent's new id so it
                                                                    ' attaches to the copied report rather than the old
                                                                    ' key.
                                                                    reportThumb.OwnerReportId = importedReport.Id
                                                                    ' Save the retrieved thumbnail in the new database
                                                                    prr = reportsDb.AddThumbToReport(reportThumb, importedReport)
                                                                    If performIfFileThumbsCopy = True Then
                                                                        tempCopyToPath = AppGlobals.AppDataFolder & AppGlobals.DecodeText("") & reportThumb.ImageFileName
                                                                        ' The destination folder is created on first need.
                                                                        ' CopyFile overwrites, so a repeated import replaces
                                                                        ' files of the same name.
                                                                        If My.Computer.FileSystem.DirectoryExists(AppGlobals.AppDataFolder & "\Thumbs") = False Then
                                                                            My.Computer.FileSystem.CreateDirectory(AppGlobals.AppDataFolder & "\Thumbs")
                                                                            My.Application.DoEvents()
                                                                        End If
                                                                        My.Computer.FileSystem.CopyFile(tempFilePath, tempCopyToPath, True)
                                                                    End If
                                                                End If
                                                            End If

                                                        Next
                                                    End If

                                                End If

                                            End If

                                        Next
                                        ' Enable the progressform's cancel button
                                        progressForm.btnCancel.Text = AppGlobals.DecodeText("")
                                        progressForm.btnCancel.Enabled = True
                                        progressForm.Close()
                                        progressForm.Dispose()

                                        ' Flush the new reports
                                        reportsDb.CloseStore()
                                        ' Instantiate a new DB instance
                                        reportsDb = New ReportStore
                                    Catch
                                        ' Closing is wrapped separately so that a dialog already
                                        ' gone cannot stop the store from being closed and the
                                        ' error from being shown.
                                        Try
                                            progressForm.Close()
                                            progressForm.Dispose()
                                        Catch ex As Exception
                                        End Try

                                        reportsDb.CloseStore()
                                        ' Instantiate a new DB instance
                                        reportsDb = New ReportStore
                                        AppGlobals.ShowGenericError()
                                    End Try
                                End If
                            Else
                                ' Unless cancelled, ask again on the next run
                                If cancelImportTransit = False Then
                                    ' State 1 is stored on No. Cancel leaves the state at 0, so
                                    ' the flag survives the check below and the prompt appears
                                    ' again next run.
                                    RegistryKey_Name_Thumbs.SetValue(AppGlobals.DecodeText(""), 1, Microsoft.Win32.RegistryValueKind.DWord)
                                End If
                            End If
                        End If

                        ' Flush database just connected to 
                        dbTemp.CloseStore()
                    End If

                End If
                ' The state is re-read after the import. Example: Yes gives 2 and No gives 1, and
                ' either deletes the flag so later runs skip this block. Cancel, or no earlier
                ' store found, leaves 0 and keeps the flag.
                LastPageNo = CInt(RegistryKey_Name_Thumbs.GetValue(AppGlobals.DecodeText(""), 6))

                If LastPageNo <> 0 Then
                    RegistryKey_Name_Thumbs.DeleteValue(AppGlobals.DecodeText("Xp(V!')r#$"))
                End If

            End If
            RegistryKey_Name_Thumbs.Close()

        End If
        '-------------------------------------------------------------------------

        KeyName = AppGlobals.AppDataFolder & AppGlobals.DecodeText("")

        prr = True
        If My.Computer.FileSystem.FileExists(KeyName) = False Then

            My.Application.DoEvents()

            ' Create the reports database
            prr = reportsDb.CreateStore(documentsPath)
            ' Each failure follows the same pattern: mark the store unavailable, clear the tab,
            ' then show the exception details if the store caught one, or a generic error
            ' otherwise.
            If prr = False Then
                ReportStoreAvailable = False
                ClearReportsTab()
                If reportsDb.InternalError = ReportStore.StoreStatus.ExceptionCaught Then
                    AppGlobals.ShowStoreException(reportsDb.InternalException, Me.Handle, AppGlobals.DecodeText(""))
                Else
                    AppGlobals.ShowGenericError()
                End If
            End If
        End If

        If prr = True Then
            ' Stays True from here until the end of the method, covering the open, the listing and
            ' the close.
            ReportStoreBusy = True

            ' Attempt to create a connection to the reports table
            prr = reportsDb.OpenStore(documentsPath)
            If prr = False Then
                ReportStoreAvailable = False
                ClearReportsTab()
                If reportsDb.InternalError = ReportStore.StoreStatus.ExceptionCaught Then
                    Try
                        ' Showing the store exception is itself guarded, and a generic error is
                        ' shown instead if that fails.
                        AppGlobals.ShowStoreException(reportsDb.InternalException, Me.Handle, AppGlobals.DecodeText(""))
                    Catch
                        AppGlobals.ShowGenericError()
                    End Try
                Else
                    AppGlobals.ShowGenericError()
                End If
            Else
                ' A Nothing or empty list leaves the listview empty and shows no error.
                prr = reportsDb.GetReportList(reportList)
                If prr = False Then
                    ReportStoreAvailable = False
                    ClearReportsTab()
                    If reportsDb.InternalError = ReportStore.StoreStatus.ExceptionCaught Then
                        AppGlobals.ShowStoreException(reportsDb.InternalException, Me.Handle, AppGlobals.DecodeText(""))
                    Else
                        AppGlobals.ShowGenericError()
                    End If
                ElseIf reportList IsNot Nothing AndAlso reportList.Length <> 0 Then
                    ' Invoke runs AddReportsToList synchronously on the UI thread, so the list is
                    ' filled before this thread goes on to close the store.
                    If Me.lvwReports.InvokeRequired Then
                        Dim updater As New ReportsCallback(AddressOf AddReportsToList)
                        Me.lvwReports.Invoke(updater, New Object() {reportList})
                    Else
                        AddReportsToList(reportList)
                    End If
                End If
            End If
        End If

        If AppGlobals.vc = True Then
            dynTimer = New System.Timers.Timer
            Dim interval As Integer = AppGlobals.ang(4, 12)
            interval = interval * 1000
            dynTimer.Interval = interval
            dynTimer.Start()
        End If


        ' The store is closed only if still open and then released. The import path above has
        ' already closed its own instances.
        If reportsDb.IsOpen = True Then reportsDb.CloseStore()
        reportsDb = Nothing

        ' The button update is marshalled the same way, so the buttons reflect the list just
        ' loaded, or the cleared tab after a failure.
        If Me.lvwReports.InvokeRequired Then
            Dim updateButtons As New VoidCallback(AddressOf UpdateReportButtons)
            Me.lvwReports.Invoke(updateButtons)
        Else
            UpdateReportButtons()
        End If

        ReportStoreBusy = False

    End Sub
    ''' <summary>
    ''' Safe to call from any thread: when off the UI thread it queues itself onto the window thread
    ''' and returns at once. It disables the create, delete, update and update-references buttons,
    ''' disables the date picker, and empties the report list, grid and detail fields.
    ''' </summary>
    Private Sub ClearReportsTab()
        ' Subroutine Name: ol
        ' Purpose: Clears the list of reports and the report details
        '*
        If Not My.Application.IsWindowThread() Then My.Application.InvokeOnWindow(New MethodInvoker(AddressOf ClearReportsTab)) : Exit Sub
        Me.btnCreateReport.Enabled = False
        Me.btnDeleteReport.Enabled = False
        Me.btnUpdateReport.Enabled = False
        Me.lvwReports.Items.Clear()
        ' Reset Tab 6 controls
        DTPicker1.Enabled = False
        dgv1.Rows.Clear()
        txtPreparedBy.Text = ""
        txtSubject.Text = ""
        txtRef1.Text = ""
        txtRef2.Text = ""
        txtComments.Text = ""
        ' The date picker is reset to the current time and also left disabled.
        DTPicker1.Value = Now
        txtFilename.Text = ""
        txtCreationDate.Text = ""
        txtFileType.Text = ""
        txtHash.Text = ""
        txtThumbCount.Text = ""
        ' Disable command buttons
        btnUpdateReferences.Enabled = False
        txtPrefRef1.Text = ""
        txtPrefRef2.Text = ""

    End Sub
    ''' <summary>
    ''' Returns the store key in reversed form. Both callers in LoadReportsInBackground apply
    ''' ReverseString before using it.
    ''' </summary>
    Friend Function GetReversedStoreKey() As String
        Return AppGlobals.DecodeText("")
    End Function

    ''' <summary>
    ''' Adds the four report list columns, widths 90, 160, 80 and 60, with the last one centred. The
    ''' column order must match the subitem order in AddReportsToList. Then it colours the read-only
    ''' detail boxes with the current scheme and resets the fields and buttons.
    ''' </summary>
    Private Sub InitializeReportControls()
        Dim i As Integer

        ' Reports listview columns
        With Me.lvwReports.Columns
            .Add(AppGlobals.DecodeText("Hfzl"), 90, HorizontalAlignment.Left)
            .Add(AppGlobals.DecodeText("Z""ktpo&"), 160, HorizontalAlignment.Left)
            .Add(AppGlobals.DecodeText(""), 80, HorizontalAlignment.Left)
            .Add(AppGlobals.DecodeText("Zo""vl#"), 60, HorizontalAlignment.Center)
        End With

        If AppGlobals.UseCustomDialogs = False Then
            Me.txtFilename.BackColor = Color.FromArgb(229, 240, 255)
            Me.txtFileType.BackColor = Color.FromArgb(229, 240, 255)
            Me.txtThumbCount.BackColor = Color.FromArgb(229, 240, 255)
            Me.txtCreationDate.BackColor = Color.FromArgb(229, 240, 255)
            Me.txtHash.BackColor = Color.FromArgb(229, 240, 255)
        Else
            Me.txtFilename.BackColor = Color.FromArgb(229, 255, 240)
            Me.txtFileType.BackColor = Color.FromArgb(229, 255, 240)
            Me.txtThumbCount.BackColor = Color.FromArgb(229, 255, 240)
            Me.txtCreationDate.BackColor = Color.FromArgb(229, 255, 240)
            Me.txtHash.BackColor = Color.FromArgb(229, 255, 240)
        End If
        ' Make the first ten grid columns read-only
        For i = 0 To 9
            Me.dgv1.Columns(i).ReadOnly = True
        Next

        ResetReportFields()
        UpdateReportButtons()

    End Sub
    ''' <summary>
    ''' Loads page pageNo from the source that is open: a cache index, a size cache, or a thumbs
    ''' database. On failure it shows an error, calls ClearState and stops. On success it records
    ''' CurrentPage, updates the paging buttons and label, and then keeps or clears the thumbnail
    ''' selection.
    ''' </summary>
    Private Sub ShowPage(ByVal pageNo As Integer)

        '*
        ' Subroutine oo
        ' Purpose: Controls the page navigation of the document thumbnails
        '*
        Dim prr As Boolean

        ' The index case must be tested first, because IsThumbCacheFile is True for it as well and
        ' would otherwise fall into the size-cache branch.
        If IsThumbCacheFile And FileKind = OpenFileKind.CacheIndex Then
            prr = LoadIndexPage(pageNo)
            If prr = False Then
                AppGlobals.ShowError(AppGlobals.DecodeText("'<:H<SP;NW>LZESTRV`RVIMSYShbWUlbT[Zqf^tncqj`r."), "RENRITIA Thumbs", Me.Handle, AppGlobals.DecodeText(""))
                ClearState()
                Return
            Else
                AppGlobals.CurrentPage = pageNo
                UpdatePagingButtons()
                lblPage.Text = AppGlobals.DecodeText("Wipo+F-") & pageNo & " of " & IndexPageCount
            End If
        ElseIf IsThumbCacheFile Then
            prr = LoadSizeCachePage(pageNo)
            If prr = False Then
                AppGlobals.ShowError(AppGlobals.DecodeText("'<:H<SP;NW>LZESTRV`RVIMSYShbWUlbT[Zqf^tncqj`r."), "RENRITIA Thumbs", Me.Handle, AppGlobals.DecodeText(""))
                ClearState()
                Return
            Else
                AppGlobals.CurrentPage = pageNo
                ' Enable/disable next and previous buttons depending on current page in relation to total no of pages
                UpdatePagingButtons()
                lblPage.Text = AppGlobals.DecodeText("Wipo+F-") & pageNo & AppGlobals.DecodeText("$tl'") & SizeCachePageCount
            End If
        Else
            prr = LoadThumbsDbPage(pageNo)
            If prr = False Then
                AppGlobals.ShowError(AppGlobals.DecodeText("'<:H<SP;NW>LZESTRV`RVIMSYShbWUlbT[Zqf^tncqj`r."), "RENRITIA Thumbs", Me.Handle, AppGlobals.DecodeText(""))
                ClearState()
                Return
            Else
                AppGlobals.CurrentPage = pageNo
                ' Enable/disable next and previous buttons depending on current page in relation to total no of pages
                UpdatePagingButtons()
                lblPage.Text = AppGlobals.DecodeText("Wipo+F-") & pageNo & AppGlobals.DecodeText("$tl'") & ThumbsDbPageCount
            End If
        End If

        ' A SelectedItemIndex of -1 means nothing is selected, so the viewer is reset.
        If AppGlobals.SelectedItemIndex = -1 Then
            ResetViewer()
            DeselectThumbnails()
        Else
            Dim newFinish As Integer
            Dim tempindex As Integer

            Dim newRolover As Integer
            ' Get the range of thumbnail indexes shown on the new page
            newFinish = (pageNo - 1) * AppGlobals.ItemsPerPage
            newRolover = newFinish + lvwCacheThumbs.Items.Count - 1

            ' Keep the selected thumbnail selected if it is on this page
            If AppGlobals.SelectedItemIndex <= newRolover And AppGlobals.SelectedItemIndex >= newFinish Then
                tempindex = AppGlobals.SelectedItemIndex - newFinish
                lvwCacheThumbs.Items.Item(tempindex).Selected = True
                lvwCacheThumbs.Select()
                Return
            Else
                AppGlobals.SelectedItemIndex = -1
                ResetViewer()
                DeselectThumbnails()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The same rule applies in all three branches; only the page count differs. An empty list, or
    ''' a CurrentPage below 1, disables both buttons. Page 1 disables Previous, and Next is enabled
    ''' only while pages remain: for example, page 2 of 2 enables Previous and disables Next.
    ''' </summary>
    Private Sub UpdatePagingButtons()
        ' Disables and enables the Go next and Go previous page depending on user's current position in
        ' the document's thumbnail pages

        If IsThumbCacheFile And FileKind = OpenFileKind.CacheIndex Then
            If lvwCacheThumbs.Items.Count > 0 Then
                If AppGlobals.CurrentPage = 1 Then
                    btnPreviousPage.Enabled = False
                    If IndexPageCount > 1 Then
                        btnNextPage.Enabled = True
                    Else
                        btnNextPage.Enabled = False
                    End If
                ElseIf AppGlobals.CurrentPage > 1 Then
                    btnPreviousPage.Enabled = True
                    If IndexPageCount > AppGlobals.CurrentPage Then
                        btnNextPage.Enabled = True
                    Else
                        btnNextPage.Enabled = False
                    End If
                Else
                    btnPreviousPage.Enabled = False
                    btnNextPage.Enabled = False
                End If
            Else
                btnPreviousPage.Enabled = False
                btnNextPage.Enabled = False
            End If
        ElseIf IsThumbCacheFile Then
            If lvwCacheThumbs.Items.Count > 0 Then
                If AppGlobals.CurrentPage = 1 Then
                    btnPreviousPage.Enabled = False
                    If SizeCachePageCount > 1 Then
                        btnNextPage.Enabled = True
                    Else
                        btnNextPage.Enabled = False
                    End If
                ElseIf AppGlobals.CurrentPage > 1 Then
                    btnPreviousPage.Enabled = True
                    If SizeCachePageCount > AppGlobals.CurrentPage Then
                        btnNextPage.Enabled = True
                    Else
                        btnNextPage.Enabled = False
                    End If
                Else
                    btnPreviousPage.Enabled = False
                    btnNextPage.Enabled = False
                End If
            Else
                btnPreviousPage.Enabled = False
                btnNextPage.Enabled = False
            End If
        Else
            If lvwCacheThumbs.Items.Count > 0 Then
                If AppGlobals.CurrentPage = 1 Then
                    btnPreviousPage.Enabled = False
                    If ThumbsDbPageCount > 1 Then
                        btnNextPage.Enabled = True
                    Else
                        btnNextPage.Enabled = False
                    End If
                ElseIf AppGlobals.CurrentPage > 1 Then
                    btnPreviousPage.Enabled = True
                    If ThumbsDbPageCount > AppGlobals.CurrentPage Then
                        btnNextPage.Enabled = True
                    Else
                        btnNextPage.Enabled = False
                    End If
                Else
                    btnPreviousPage.Enabled = False
                    btnNextPage.Enabled = False
                End If
            Else
                btnPreviousPage.Enabled = False
                btnNextPage.Enabled = False
            End If
        End If


    End Sub

End Class
End Namespace
