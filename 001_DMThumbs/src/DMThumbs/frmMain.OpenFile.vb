' Opens a picture database file the user selects, identifies its format from the first bytes of
' its header, and loads its contents into the form's lists. A separate button handler copies a set
' of files from the working directory into a folder the user picks, showing progress as it goes.
' Once a file has loaded, OpenImageDatabase starts a background thread running MatchFileToReports.
' That thread hashes the whole file with MD5, looks the hash up in the reports store, and hands
' list selection, button states and thumbnail colouring back to the UI thread through Invoke. The
' form fields carry state between these steps: p_FullPath holds the opened path, p_MyPicHeader the
' detected format and p_MD5HashStr the hash.
Imports System.IO
Imports System.Threading

Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stream on the opened file, used to read its 512-byte header. FileShare.ReadWrite lets the
    ''' open succeed while another process has the file open for writing.
    ''' </summary>
    Private p_Fs1 As System.IO.FileStream
    ''' <summary>
    ''' Path of the file currently open, or empty after a failed open. MatchFileToReports reads it
    ''' on the background thread.
    ''' </summary>
    Private p_FullPath As String
    ''' <summary>
    ''' Lowercase hex MD5 of the whole opened file. MatchFileToReports sets it and uses it as the
    ''' key for report lookups.
    ''' </summary>
    Private p_MD5HashStr As String
    ''' <summary>
    ''' True for files whose first byte is 73 or 67 followed by three bytes of 77, and False for the
    ''' compound format that starts with 208.
    ''' </summary>
    Private p_IsCacheFile As Boolean
    ''' <summary>
    ''' Detected format. For the 67 format it is then narrowed to one of the Cache sizes by
    ''' substrings of the path.
    ''' </summary>
    Private p_MyPicHeader As MyPicHeader
    Private tb_Is_Cache As Boolean
    ''' <summary>
    ''' Set True after the file has opened and before its header is read, and set False at the end
    ''' of MatchFileToReports.
    ''' </summary>
    Private p_ThumbLoadYes As Boolean
    ''' <summary>
    ''' When p_SetTxtLastPath is True, OpenImageDatabase skips the dialog and opens this path
    ''' instead, then clears both fields.
    ''' </summary>
    Private p_SetTxtLastPathTemp As String
    Private p_SetTxtLastPath As Boolean

#Region "Methods - Open Sorting Results Database"
    ''' <summary>
    ''' Copies up to six files into a folder the user chooses, one after another, sharing one
    ''' progress form. A file is copied only if its source exists. A failed or cancelled copy
    ''' deletes its partial destination and ends the whole sequence, so later files are not
    ''' attempted. Nothing happens unless the program is registered and reports are enabled.
    ''' </summary>
    Private Sub OpenReportsDatabase() Handles TS1.Btn1CopyClick
        If AppCore.Registered = False Then Exit Sub
        If AppCore.ReportsEnabled = False Then Exit Sub
        Dim varRes As Boolean
        Dim report As frmProgress
        Dim dbFile As String
        Dim targetFolder As String = ""
        Dim strPicName As String
        ' The folder dialog starts at My Documents. Cancelling it ends the method before anything
        ' is copied.
        With folderB
            .RootFolder = System.Environment.SpecialFolder.MyDocuments
            .Description = AppCore.DecodeStr("!4<65GOI7I?>NVBLJCES]ISWa[P^WMONQWUlX\`Zi")
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                targetFolder = .SelectedPath
            Else
                Exit Sub
            End If
        End With
        varRes = False
        report = New frmProgress
        strPicName = ""
        ' Source and destination use the same decoded name, the source under WorkingDir and the
        ' destination under the chosen folder. No separator is inserted between folder and name.
        strPicName = AppCore.WorkingDir & AppCore.DecodeStr("o-""0)z! #)'""PPSVQ-,")
        dbFile = targetFolder & AppCore.DecodeStr("o-""0)z! #)'""PPSVQ-,")
        ' The same progress form serves every copy. Its Cancel button stays enabled, and
        ' CancelledOp is read only after a copy reports failure.
        With report
            .GeneralUse = True
            .StartPosition = FormStartPosition.CenterScreen
            .btnCancel.Text = AppCore.DecodeStr(AppCore.CancelTextCode)
            .btnCancel.Enabled = True
            ' A missing source is skipped without any message and the next file is tried.
            If My.Computer.FileSystem.FileExists(strPicName) Then
                .Text = AppCore.DecodeStr("")
                .printLabel.Text = AppCore.DecodeStr("")
                .Show()
                .Refresh()
                varRes = AppCore.CopyWithProgress(strPicName, dbFile, report)
                ' The cancelled and failed branches both delete the destination, so no partial
                ' copy is left in the target folder in either case.
                If varRes = False Then
                    If .CancelledOp = True Then
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    Else
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    End If
                    ' The form is closed and disposed here because Exit Sub skips the cleanup at
                    ' the end of the method.
                    .Close()
                    .Dispose()
                    Exit Sub
                End If
            End If
            ' Second file, handled the same way: copied only if present, and its failure stops the
            ' sequence.
            strPicName = AppCore.WorkingDir & AppCore.DecodeStr("n,!/(y z""(&!PTVO+*")
            dbFile = targetFolder & AppCore.DecodeStr("n,!/(y z""(&!PTVO+*")
            If My.Computer.FileSystem.FileExists(strPicName) Then
                .printLabel.Text = AppCore.DecodeStr("")
                .Refresh()
                varRes = AppCore.CopyWithProgress(strPicName, dbFile, report)
                If varRes = False Then
                    If .CancelledOp = True Then
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    Else
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    End If
                    .Close()
                    .Dispose()
                    Exit Sub
                End If
            End If
            ' Third file, same pattern as the ones before it.
            strPicName = AppCore.WorkingDir & AppCore.DecodeStr("m+ .'xzy!'% VTM)(")
            dbFile = targetFolder & AppCore.DecodeStr("m+ .'xzy!'% VTM)(")
            If My.Computer.FileSystem.FileExists(strPicName) Then
                .printLabel.Text = AppCore.DecodeStr("")
                .Refresh()
                varRes = AppCore.CopyWithProgress(strPicName, dbFile, report)
                If varRes = False Then
                    If .CancelledOp = True Then
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    Else
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    End If
                    .Close()
                    .Dispose()
                    Exit Sub
                End If
            End If
            ' Fourth file. It is the only step that sets non-empty label text before copying.
            strPicName = AppCore.WorkingDir & AppCore.DecodeStr("m+ .'xzy!'% PPM)(")
            dbFile = targetFolder & AppCore.DecodeStr("m+ .'xzy!'% PPM)(")
            If My.Computer.FileSystem.FileExists(strPicName) Then
                .printLabel.Text = AppCore.DecodeStr("[-/9*0*?9.<5+-,/53.^^[76")
                .Refresh()
                varRes = AppCore.CopyWithProgress(strPicName, dbFile, report)
                If varRes = False Then
                    If .CancelledOp = True Then
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    Else
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    End If
                    .Close()
                    .Dispose()
                    Exit Sub
                End If
            End If
            strPicName = AppCore.WorkingDir & AppCore.DecodeStr("")
            dbFile = targetFolder & AppCore.DecodeStr("")
            If My.Computer.FileSystem.FileExists(strPicName) Then
                .printLabel.Text = AppCore.DecodeStr("")
                .Refresh()
                varRes = AppCore.CopyWithProgress(strPicName, dbFile, report)
                If varRes = False Then
                    If .CancelledOp = True Then
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    Else
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    End If
                    .Close()
                    .Dispose()
                    Exit Sub
                End If
            End If
            ' Unlike the other steps, this source starts with the first character of the Program
            ' Files path, its drive letter, followed by a decoded remainder. The destination also
            ' gets a name different from the source.
            strPicName = My.Computer.FileSystem.SpecialDirectories.ProgramFiles.Substring(0, 1) & AppCore.DecodeStr("")
            dbFile = targetFolder & AppCore.DecodeStr("h)w""t%.+Bzzy")
            If My.Computer.FileSystem.FileExists(strPicName) Then
                .printLabel.Text = AppCore.DecodeStr("")
                .Refresh()
                varRes = AppCore.CopyWithProgress(strPicName, dbFile, report)
                If varRes = False Then
                    If .CancelledOp = True Then
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    Else
                        If My.Computer.FileSystem.FileExists(dbFile) Then
                            My.Computer.FileSystem.DeleteFile(dbFile)
                        End If
                    End If
                    .Close()
                    .Dispose()
                    Exit Sub
                End If
            End If
            ' Close is guarded so that an exception while closing still lets Dispose run. This
            ' point is reached only when every attempted copy succeeded or was skipped.
            Try
                .Close()
            Catch ex As Exception
            End Try
            .Dispose()
        End With
    End Sub

#End Region

#Region "Method - Open Image Database (OFD1)"
    ''' <summary>
    ''' Picks a file, opens it, checks its header, sends it to the loader that matches its format,
    ''' and finally starts the background report match. Any rejection along the way shows an alert
    ''' and returns before the thread is started.
    ''' </summary>
    Private Sub OpenImageDatabase() Handles TS1.Btn1OpenClick
        ' A preset path only causes a repaint, with no initial-folder logic and no dialog.
        If p_SetTxtLastPath = True Then
            Me.Refresh()
            My.Application.DoEvents()
        Else
            ' OpenDirMode picks the initial folder. Mode 1 uses the working directory for
            ' registered users, or My Documents when it is unset, and My Pictures otherwise. Mode
            ' 2 uses My Documents. Mode 3 uses the last opened folder, falling back as the
            ' remaining modes do. Any other value falls back to My Pictures. A folder is used only
            ' if it exists; otherwise the dialog keeps its previous InitialDirectory.
            If AppCore.OpenDirMode = 1 Then
                If AppCore.Registered = True Then
                    If AppCore.WorkingDir <> "" Then
                        If My.Computer.FileSystem.DirectoryExists(AppCore.WorkingDir) Then
                            OFD1.InitialDirectory = AppCore.WorkingDir
                        End If
                    Else 'get defaults
                        If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyDocuments) Then
                            OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                        End If
                    End If
                Else 'not registered
                    If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) Then
                        OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                    End If
                End If
            ElseIf AppCore.OpenDirMode = 2 Then
                If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyDocuments) Then
                    OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                End If
            ElseIf AppCore.OpenDirMode = 3 Then
                If My.Computer.FileSystem.DirectoryExists(AppCore.LastOpenDir) Then
                    OFD1.InitialDirectory = AppCore.LastOpenDir
                Else
                    If AppCore.Registered = True Then
                        If AppCore.WorkingDir <> "" Then
                            If My.Computer.FileSystem.DirectoryExists(AppCore.WorkingDir) Then
                                OFD1.InitialDirectory = AppCore.WorkingDir
                            End If
                        Else
                            If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) Then
                                OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                            End If
                        End If
                    Else
                        If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) Then
                            OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                        End If
                    End If
                End If
            Else
                If AppCore.Registered = True Then
                    If AppCore.WorkingDir <> "" Then
                        If My.Computer.FileSystem.DirectoryExists(AppCore.WorkingDir) Then
                            OFD1.InitialDirectory = AppCore.WorkingDir
                        End If
                    Else
                        If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) Then
                            OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                        End If
                    End If
                Else
                    If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.MyPictures) Then
                        OFD1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
                    End If
                End If
            End If
            OFD1.Title = AppCore.DecodeStr("p7-7Ez4B;1325;9PEIS-BPI?QhDC])MQK")
            If AppCore.Registered = True Then
                OFD1.Filter = AppCore.DecodeStr("")
            Else
                OFD1.Filter = AppCore.DecodeStr("")
            End If
            ' Clearing FileName stops a previous choice from being preselected, and only one file
            ' can be picked.
            OFD1.FileName = ""
            OFD1.Multiselect = False
            If OFD1.ShowDialog = Windows.Forms.DialogResult.OK Then
                My.Application.DoEvents()
                Me.Refresh()
                If TabC.SelectedIndex <> 0 Then
                    TabC.SelectedIndex = 0
                    TabC.Refresh()
                End If
                ' If a file was already open, its arrays and button states are reset before the
                ' new file loads. Cancelling the dialog leaves the current file as it was.
                If p_FullPath <> "" Then
                    PictureArraysInit()
                    SetReportButtonStates()
                    ValidateFunctionButtons()
                    ShowCurrentCacheThumbProps()
                    UpdatePagingButtons()
                End If
            Else
                Exit Sub
            End If
        End If
        'Load open file name and directory
        If p_SetTxtLastPath = True Then
            ' The preset path is used once. The flag and the stored path are cleared so the next
            ' click shows the dialog again.
            p_SetTxtLastPath = False
            p_FullPath = p_SetTxtLastPathTemp
            p_SetTxtLastPathTemp = ""
        Else
            p_FullPath = OFD1.FileName
        End If

        'validate existence of file before proceeding any further
        If My.Computer.FileSystem.FileExists(p_FullPath) = True Then
            Try
                p_Fs1 = New FileStream(p_FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Catch
                p_Fs1 = Nothing
            End Try
            If p_Fs1 Is Nothing = True Then
                AppCore.ShowAlert(AppCore.DecodeStr("") + p_FullPath + ".", "Uy""w3`)w 8^1204", Me.Handle, AppCore.DecodeStr(""))
                p_FullPath = ""
                Exit Sub
            Else
                ' LastOpenDir changes only after a successful open. OpenDirMode 3 uses it the next
                ' time the dialog opens.
                AppCore.LastOpenDir = IO.Path.GetDirectoryName(p_FullPath)
                txtLastPath.Text = AppCore.LastOpenDir
            End If
        Else
            AppCore.ShowAlert(AppCore.DecodeStr("") + p_FullPath + AppCore.DecodeStr(""), AppCore.DecodeStr(""), Me.Handle, AppCore.DecodeStr(""))
            p_FullPath = ""
            Exit Sub
        End If
        p_ThumbLoadYes = True

        ' The first 512 bytes go into the shared AppCore.HeaderBytes buffer, which
        ' CheckCompoundHeader is called on below without arguments. For a file shorter than 512
        ' bytes, the bytes after its end stay zero from the ReDim.
        p_Fs1.Seek(0, SeekOrigin.Begin)
        ReDim AppCore.HeaderBytes(511)
        p_Fs1.Read(AppCore.HeaderBytes, 0, 512)
        ' The first byte selects the format: 73 gives IndexFile and 67 gives SizeCache, both
        ' requiring bytes 1 to 3 to be 77, while 208 goes to the compound check. Any other byte is
        ' rejected. For example, a header of 73, 77, 77, 77 yields IndexFile with p_IsCacheFile
        ' True.
        If AppCore.HeaderBytes(0) = 73 Then          'fourth version of picture
            If AppCore.HeaderBytes(1) = 77 And AppCore.HeaderBytes(2) = 77 And AppCore.HeaderBytes(3) = 77 Then
            Else
                AppCore.ShowAlert(AppCore.DecodeStr(""), AppCore.DecodeStr(""), Me.Handle, AppCore.DecodeStr(""))
                PictureArraysInit()
                Exit Sub
            End If
            p_IsCacheFile = True
            p_MyPicHeader = MyPicHeader.IndexFile

        ElseIf AppCore.HeaderBytes(0) = 67 Then          'third version of MyPic document
            If AppCore.HeaderBytes(1) = 77 And AppCore.HeaderBytes(2) = 77 And AppCore.HeaderBytes(3) = 77 Then
            Else
                AppCore.ShowAlert(AppCore.DecodeStr(""), AppCore.DecodeStr(""), Me.Handle, AppCore.DecodeStr(""))
                PictureArraysInit()
                Exit Sub
            End If
            p_IsCacheFile = True
            p_MyPicHeader = MyPicHeader.SizeCache

        ElseIf AppCore.HeaderBytes(0) = 208 Then         'prior version of MyPic document
            Dim tmpCheck As Integer = AppCore.CheckCompoundHeader()
            ' The results -1 and 0 are separate rejections, each with its own alert. Any other
            ' value is accepted as a compound file.
            If tmpCheck = -1 Then
                AppCore.ShowAlert(AppCore.DecodeStr(""), AppCore.DecodeStr(""), Me.Handle, AppCore.DecodeStr(""))
                PictureArraysInit()
                Exit Sub
            ElseIf tmpCheck = 0 Then
                AppCore.ShowAlert("$9;FOK;IKBIIWLDZ4IWPFXoKJdS^g[]ckdgcddhk]](", "RENRITIA Thumbs", Me.Handle, AppCore.DecodeStr(""))
                PictureArraysInit()
                Exit Sub
            End If
            p_IsCacheFile = False
            p_MyPicHeader = MyPicHeader.CompoundFile
        Else
            AppCore.ShowAlert(AppCore.DecodeStr(""), AppCore.DecodeStr(""), Me.Handle, AppCore.DecodeStr(""))
            PictureArraysInit()
            Exit Sub
        End If
        ' The thread is created and started only at the end, after every loader has returned
        ' without an early exit.
        Dim t As Thread
        If p_IsCacheFile = True Then
            ' For an index file the detail list is cleared before loading. If the user cancelled
            ' during LoadIndexFile, the flag is reset and the method returns without the
            ' background match.
            If p_MyPicHeader = MyPicHeader.IndexFile Then
                ClrDetailLV()
                LoadIndexFile()
                If p_cmdCancel = True Then
                    p_cmdCancel = False
                    Exit Sub
                End If
                ' A file with no records shows a notice, through MsgBox when unregistered or the
                ' program's own message box when registered, then resets the form state.
                If p_NumDataOutRecords = 0 Then
                    Dim msg As String = AppCore.DecodeStr(" 57BK7;?9P:F=LUIKQYBOOVDMSaHVbePZa`XUd ")
                    If AppCore.Registered = False Then
                        MsgBox(msg, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "RENRITIA Thumbs")
                    Else
                        Dim answer As AppCore.MsgResult = AppCore.ShowMessageBox(Me.Handle, "RENRITIA Thumbs", AppCore.DecodeStr(""), msg, AppCore.MsgButtons.OkOnly, AppCore.MsgIcon.Information)
                    End If
                    PictureArraysInit()
                    SetReportButtonStates()
                    ValidateFunctionButtons()
                    ShowCurrentCacheThumbProps()
                    UpdatePagingButtons()
                    Exit Sub
                End If
            Else
                ' The first matching substring wins, so the order of the tests matters when one
                ' decoded string is contained in another. IndexOf must exceed 0, so a match at
                ' position 0 does not count. If nothing matches, the format stays SizeCache.
                If p_FullPath.IndexOf(AppCore.DecodeStr("558;")) > 0 Then
                    p_MyPicHeader = MyPicHeader.Cache1024
                ElseIf p_FullPath.IndexOf(AppCore.DecodeStr("59;")) > 0 Then
                    p_MyPicHeader = MyPicHeader.Cache256
                ElseIf p_FullPath.IndexOf(AppCore.DecodeStr(";9")) > 0 Then
                    p_MyPicHeader = MyPicHeader.Cache96
                ElseIf p_FullPath.IndexOf(AppCore.DecodeStr("55")) > 0 Then
                    p_MyPicHeader = MyPicHeader.Cache32
                End If
                ClrDetailLIM3LV()
                RdCacheInf()
                ' No delimited records means the file is empty. The user is told and the form is
                ' reset, as for an empty index file.
                If p_NumDelimetedRecords = 0 Then ''If file contains no data
                    Dim msg As String = AppCore.DecodeStr(" 57BK7;?9P:F=LUIKQYBOOVDMSaHVbePZa`XUd ")
                    MsgBox(msg, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "RENRITIA Thumbs")
                    PictureArraysInit()
                    SetReportButtonStates()
                    ValidateFunctionButtons()
                    ShowCurrentCacheThumbProps()
                    UpdatePagingButtons()
                    Exit Sub
                End If
            End If
        Else
            ' A compound file clears both cache flags and the directory list before LoadOldThumbs
            ' fills it.
            cdtb = False
            tb_Is_Cache = False
            ClrDirLV()
            LoadOldThumbs()
        End If
        'Enable Menu 
        TS1.Btn1Close.Enabled = True
        ValidateFunctionButtons()
        ShowCurrentCacheThumbProps()
        UpdatePagingButtons()
        If TabC.SelectedIndex <> 0 Then
            TabC.SelectedIndex = 0
        End If
        'Load available thumbs 
        t = New Thread(New ThreadStart(AddressOf MatchFileToReports))
        t.IsBackground = True
        t.Start()
    End Sub
#End Region

#Region "Method - LoadPics( AFTER File is Opended, Thumb(s) Load almost Simultaneously)"
    ''' <summary>
    ''' Selects the first report item whose Tag, converted with CInt, equals the current report ID.
    ''' MatchFileToReports calls it through Invoke so the selection happens on the UI thread.
    ''' </summary>
    Private Sub SelListItem()
        Dim myLvs As ListViewItem
        For Each myLvs In lvwReports.Items
            If AppCore.CurrentReport.ReportID = CInt(myLvs.Tag) Then
                myLvs.Selected = True
                Exit For
            End If
        Next
        Exit Sub
    End Sub
    ''' <summary>
    ''' Runs on the worker thread started by OpenImageDatabase. It hashes the file, tries to select
    ''' the matching report, refreshes the button states and thumbnail colours on the UI thread, and
    ''' then adds a mapped-entry summary line to lstResults.
    ''' </summary>
    Private Sub MatchFileToReports()
        Dim objMD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim hash As Byte()
        ' The file is opened again here, separately from p_Fs1, and hashed in full. The 16-byte
        ' MD5 becomes a 32-character lowercase hex string.
        Dim myFile As New FileStream(p_FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        hash = objMD5.ComputeHash(myFile)
        p_MD5HashStr = ByteArrayToString(hash)
        myFile.Close()
        ' FindSourceReport fills AppCore.CurrentReport when it finds a match. Only a True result
        ' leads to a list selection.
        If ReportStoreAvailable = True Then
            Dim varRes As Boolean
            Dim objRep As New clsReportsDB
            ' The key from GetReversedStoreKey is reversed again before OpenDB, as it is before
            ' every OpenDB call in this file.
            Dim strPicName As String = GetReversedStoreKey()
            strPicName = ReverseString(strPicName)
            objRep.OpenDB(strPicName)
            varRes = objRep.FindSourceReport(p_MD5HashStr, 0, True, AppCore.CurrentReport)
            objRep.CloseCon()
            If varRes = True Then
                ' On the worker thread InvokeRequired is True, so the selection is marshalled. The
                ' Else branch repeats SelListItem inline for a call made on the UI thread.
                If lvwReports.InvokeRequired Then
                    Dim dSelListItem As New DelegateNoArgs(AddressOf SelListItem)
                    lvwReports.Invoke(dSelListItem)
                Else
                    Dim myLvs As ListViewItem
                    For Each myLvs In lvwReports.Items
                        If AppCore.CurrentReport.ReportID = CInt(myLvs.Tag) Then
                            myLvs.Selected = True
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        ' Button states and thumbnail colours are refreshed whether or not a report matched.
        If lvwReports.InvokeRequired Then
            Dim dAryReset As New DelegateNoArgs(AddressOf SetReportButtonStates)
            lvwReports.Invoke(dAryReset)
        Else
            SetReportButtonStates()
        End If
        If lvwCacheThumbs.InvokeRequired Then
            Dim dDraw_lvwCacheThumbsColor As New DelegateNoArgs(AddressOf Draw_lvwCacheThumbsColor)
            lvwCacheThumbs.Invoke(dDraw_lvwCacheThumbsColor)
        Else
            Draw_lvwCacheThumbsColor()
        End If

        ' Skipped for compound files and for SizeCache files whose path matched none of the size
        ' substrings.
        If Not (p_MyPicHeader = MyPicHeader.CompoundFile) And Not (p_MyPicHeader = MyPicHeader.SizeCache) Then
            Dim blnRes As Boolean
            Dim dcp As clsReportsDB.ParentResult
            Dim objReports As New clsReportsDB
            dcp = Nothing
            blnRes = False
            Dim strPicName As String = GetReversedStoreKey()
            strPicName = ReverseString(strPicName)
            blnRes = objReports.OpenDB(strPicName)
            If blnRes = True Then
                ' On success the line includes dcp.MatchCount between two decoded strings; on
                ' failure a different fixed line is added. If OpenDB fails, no line is added at
                ' all.
                blnRes = objReports.GetMappedEntryCount(p_MD5HashStr, 0, True, dcp)
                If blnRes = True Then
                    If lstResults.InvokeRequired Then
                        Dim del As New DelegateAddlstParentFilesResults(AddressOf AddResultLine)
                        lstResults.Invoke(del, AppCore.DecodeStr("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & dcp.MatchCount & AppCore.DecodeStr(")oy%$wt(?"))
                    Else
                        Me.lstResults.Items.Add(AppCore.DecodeStr("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & dcp.MatchCount & AppCore.DecodeStr(")oy%$wt(?"))
                    End If
                Else
                    If lstResults.InvokeRequired Then
                        Dim del As New DelegateAddlstParentFilesResults(AddressOf AddResultLine)
                        lstResults.Invoke(del, AppCore.DecodeStr("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                    Else
                        Me.lstResults.Items.Add(AppCore.DecodeStr("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                    End If
                End If
            End If
            If objReports.IsOpen = True Then objReports.CloseCon()
        End If
        ' Marks the background pass as finished.
        p_ThumbLoadYes = False
    End Sub

    ''' <summary>
    ''' Target for the single-string delegate, so the worker thread can add lines to lstResults
    ''' through Invoke.
    ''' </summary>
    Private Sub AddResultLine(ByVal lineText As String)
        Me.lstResults.Items.Add(lineText)
    End Sub
    ''' <summary>
    ''' Colours red every thumbnail item that FindThumb finds for the current report. The lookup key
    ''' depends on the format: a compound file uses the item index as a decimal string, so item 12
    ''' gives "12". An index file uses Hex of DataOut(x).CachePlacement, and other formats use Hex
    ''' of p_AryDEV(x).CachePlacement, so a placement of 255 gives "FF". The database is opened and
    ''' closed once per item.
    ''' </summary>
    Private Sub Draw_lvwCacheThumbsColor()
        Dim x As Integer
        If p_MyPicHeader = MyPicHeader.CompoundFile Then
            Dim thumbCount As Integer
            If Me.lvwCacheThumbs.Items.Count > 0 Then
                For x = 0 To lvwCacheThumbs.Items.Count - 1
                    ' The button check is made again on every item, and items are coloured only
                    ' while Create Report is disabled.
                    If btnCreateReport.Enabled = False Then
                        Dim objReports As New clsReportsDB
                        Dim dcp As clsReportsDB.ThumbResult = Nothing
                        Dim varRes As Boolean
                        Dim strPicName As String = GetReversedStoreKey()
                        strPicName = ReverseString(strPicName)
                        varRes = objReports.OpenDB(strPicName)
                        If varRes = True Then
                            varRes = objReports.FindThumb(CStr(x), 0, AppCore.CurrentReport.ReportID, thumbCount, False, dcp)
                            If varRes = True Then lvwCacheThumbs.Items(x).ForeColor = System.Drawing.Color.Red
                        End If
                        ' CloseCon is called even when OpenDB returned False.
                        objReports.CloseCon()
                    End If
                Next
            End If
        ElseIf p_MyPicHeader = MyPicHeader.IndexFile Then
            Dim thumbCount As Integer
            If Me.lvwCacheThumbs.Items.Count > 0 Then
                For x = 0 To lvwCacheThumbs.Items.Count - 1
                    If btnCreateReport.Enabled = False Then
                        Dim objReports As New clsReportsDB
                        Dim dcp As clsReportsDB.ThumbResult = Nothing
                        Dim varRes As Boolean
                        Dim strPicName As String = GetReversedStoreKey()
                        strPicName = ReverseString(strPicName)
                        varRes = objReports.OpenDB(strPicName)
                        If varRes = True Then
                            varRes = objReports.FindThumb(Hex(DataOut(x).CachePlacement), 0, AppCore.CurrentReport.ReportID, thumbCount, False, dcp)
                            If varRes = True Then lvwCacheThumbs.Items(x).ForeColor = System.Drawing.Color.Red
                        End If
                        objReports.CloseCon()
                    End If
                Next
            End If
        Else
            Dim thumbCount As Integer
            If Me.lvwCacheThumbs.Items.Count > 0 Then
                For x = 0 To lvwCacheThumbs.Items.Count - 1
                    If btnCreateReport.Enabled = False Then
                        Dim objReports As New clsReportsDB
                        Dim dcp As clsReportsDB.ThumbResult = Nothing
                        Dim varRes As Boolean
                        Dim strPicName As String = GetReversedStoreKey()
                        strPicName = ReverseString(strPicName)
                        varRes = objReports.OpenDB(strPicName)
                        If varRes = True Then
                            varRes = objReports.FindThumb(Hex(p_AryDEV(x).CachePlacement), 0, AppCore.CurrentReport.ReportID, thumbCount, False, dcp)
                            If varRes = True Then lvwCacheThumbs.Items(x).ForeColor = System.Drawing.Color.Red
                        End If
                        objReports.CloseCon()
                    End If
                Next
            End If
        End If
    End Sub

#Region "Method - ByteArrayToString"
    ''' <summary>
    ''' Writes each byte as two uppercase hex digits with X2, then lowercases the whole string. For
    ''' example, bytes 10 and 255 give "0aff". The StringBuilder capacity is only an initial size
    ''' and grows as needed.
    ''' </summary>
    Private Function ByteArrayToString(ByVal arrInput() As Byte) As String

        Dim sb As New System.Text.StringBuilder(arrInput.Length)
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString().ToLower
    End Function
#End Region

#Region "Method - StringToByteArray"
    ''' <summary>
    ''' Returns Nothing for an empty string. With a_fillByte each character's Asc code goes to an
    ''' even index and the odd bytes stay zero, so "AB" gives 65, 0, 66, 0. Without it each
    ''' character becomes one byte, so "AB" gives 65, 66.
    ''' </summary>
    Private Function StringToByteArray(ByVal strInput As String, ByVal a_fillByte As Boolean) As Byte()
        If strInput.Length = 0 Then
            Return Nothing
        End If
        Dim bytes() As Byte
        Dim index As Integer
        Dim inputLength As Integer
        If a_fillByte = True Then
            inputLength = strInput.Length
            ReDim bytes(((2 * inputLength) - 1))
            For index = 0 To bytes.Length - 1
                If index Mod 2 = 0 Then
                    bytes(index) = Asc(strInput.Substring((index \ 2), 1))
                End If
            Next
        Else
            inputLength = strInput.Length
            ReDim bytes(inputLength - 1)
            For index = 0 To bytes.Length - 1
                bytes(index) = Asc(strInput.Substring(index, 1))
            Next
        End If
        Return bytes
    End Function
#End Region

#End Region

End Class
End Namespace
