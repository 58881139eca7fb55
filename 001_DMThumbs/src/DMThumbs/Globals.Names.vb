Namespace DMThumbs

''' <summary>The global module under the name the open and copy jobs use.</summary>
Partial Module AppCore
    ''' <summary>Default folder of the system cache files ("" when missing); set in Load.</summary>
    Public WorkingDir As String = ""
    ''' <summary>First 512 bytes of the opened file.</summary>
    Public HeaderBytes() As Byte
    ''' <summary>Permission to copy the system cache files; never granted in the code.</summary>
    Public ReportsEnabled As Boolean
    ''' <summary>Caption code of the progress form's Cancel button; none is in the code.</summary>
    Public CancelTextCode As String = ""

    Public Enum MsgButtons
        OkOnly = MsgBoxStyle.OkOnly
        YesNo = MsgBoxStyle.YesNo
        YesNoCancel = MsgBoxStyle.YesNoCancel
    End Enum

    Public Enum MsgIcon
        Critical = MsgBoxStyle.Critical
        Question = MsgBoxStyle.Question
        Information = MsgBoxStyle.Information
    End Enum

    Public Enum MsgResult
        OK = MsgBoxResult.Ok
        Yes = MsgBoxResult.Yes
        No = MsgBoxResult.No
        Cancel = MsgBoxResult.Cancel
    End Enum

    Public Function DecodeStr(ByVal s As String) As String
        Return AppGlobals.DecodeString(s)
    End Function

    ''' <summary>Task-dialog box (owner, title, instruction, message, buttons, icon), shown as a MsgBox.</summary>
    Public Function ShowMessageBox(ByVal owner As IntPtr, ByVal title As String, ByVal instruction As String, ByVal message As String, ByVal buttons As MsgButtons, ByVal icon As MsgIcon) As MsgResult
        Return CType(MsgBox(AppGlobals.TaskPrompt(instruction, message), CType(buttons, MsgBoxStyle) Or CType(icon, MsgBoxStyle), title), MsgResult)
    End Function

    Public Sub ShowMessageBox(ByVal message As String, ByVal title As String, ByVal owner As IntPtr, ByVal caption As String)
        AppGlobals.ShowMessage(message, title, owner, caption)
    End Sub

    Public Sub ShowMessageBox()
        AppGlobals.ShowErrorMessage()
    End Sub

    Public Sub ShowAlert(ByVal message As String, ByVal title As String, ByVal owner As IntPtr, ByVal caption As String)
        AppGlobals.ShowMessage(message, title, owner, caption)
    End Sub

    ''' <summary>
    ''' Copies source to target in chunks while dlg's bar shows the progress; Cancel (dlg.CancelledOp) stops it.
    ''' False when the copy failed or was cancelled (the caller deletes the target).
    ''' </summary>
    Public Function CopyWithProgress(ByVal source As String, ByVal target As String, ByVal dlg As frmProgress) As Boolean
        Const Chunk As Integer = 65536
        Dim buf(Chunk - 1) As Byte
        Dim done As Long = 0
        Dim n As Integer
        Dim src As IO.FileStream = Nothing
        Dim dst As IO.FileStream = Nothing
        Try
            src = New IO.FileStream(source, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            dst = New IO.FileStream(target, IO.FileMode.Create, IO.FileAccess.Write)
            dlg.gspb.Minimum = 0
            dlg.gspb.Maximum = 100
            dlg.gspb.Value = 0
            Do
                n = src.Read(buf, 0, Chunk)
                If n <= 0 Then Exit Do
                dst.Write(buf, 0, n)
                done += n
                dlg.gspb.Value = CInt(done * 100 \ Math.Max(1, src.Length))
                Application.DoEvents()
                If dlg.CancelledOp Then Return False
            Loop
            Return True
        Catch ex As Exception
            Return False
        Finally
            If dst IsNot Nothing Then dst.Close()
            If src IsNot Nothing Then src.Close()
        End Try
    End Function

    Public ReadOnly Property Registered As Boolean
        Get
            Return AppGlobals.UseCustomMsgBox
        End Get
    End Property

    ''' <summary>The report of the open file (MatchFileToReports finds it by the file's MD5); while it is set no other is created for the file.</summary>
    Public Property CurrentReport As ReportStore.ReportHeader
        Get
            Return AppGlobals.objTempReport
        End Get
        Set(ByVal value As ReportStore.ReportHeader)
            AppGlobals.objTempReport = value
        End Set
    End Property

    Public Property LastOpenDir As String
        Get
            Return AppGlobals.PrefLastPath
        End Get
        Set(ByVal value As String)
            AppGlobals.PrefLastPath = value
        End Set
    End Property

    Public ReadOnly Property OpenDirMode As Integer
        Get
            Return AppGlobals.PrefOpenLocation
        End Get
    End Property
End Module

''' <summary>The global module under the name the 256/1024-pixel viewer uses.</summary>
Partial Module modGlobals
    ''' <summary>Registered: when False every help popup appends the registration notice. Never set in the code.</summary>
    Public bolRegistered As Boolean
    ''' <summary>Registration notice under the help texts; none is in the code.</summary>
    Public strRegistrationNotice As String = ""

    ''' <summary>Called with plain English texts; hands them back.</summary>
    Public Function Translate(ByVal s As String) As String
        Return s
    End Function

    ''' <summary>Shows an exception of the reports store.</summary>
    Public Sub ShowException(ByVal ex As Exception, ByVal owner As IntPtr, ByVal caption As String)
        Dim message As String = ""
        If ex IsNot Nothing Then message = ex.Message
        AppGlobals.WindowMsgBox(AppGlobals.TaskPrompt(message, caption), MsgBoxStyle.Critical, AppGlobals.BoxTitle)
    End Sub

    Public Sub ShowDatabaseError()
        AppGlobals.ShowErrorMessage()
    End Sub

    Public ReadOnly Property udtReportEntry As ExportRecord
        Get
            Return AppGlobals.g_ExportMetadata
        End Get
    End Property

    Public Property bmpThumb As Image
        Get
            Return AppGlobals.g_Image
        End Get
        Set(ByVal value As Image)
            AppGlobals.g_Image = value
        End Set
    End Property

    Public Property bytThumbData As Byte()
        Get
            Return AppGlobals.g_ImageBytes
        End Get
        Set(ByVal value As Byte())
            AppGlobals.g_ImageBytes = value
        End Set
    End Property

    Public Property intSelectedIndex As Integer
        Get
            Return AppGlobals.g_SelectedImageIndex
        End Get
        Set(ByVal value As Integer)
            AppGlobals.g_SelectedImageIndex = value
        End Set
    End Property

    Public ReadOnly Property udtCurrentCase As ReportStore.ReportHeader
        Get
            Return AppGlobals.ActiveReport
        End Get
    End Property
End Module

''' <summary>The preview image under the name the zoom painter uses.</summary>
Module biThumb
    Public ReadOnly Property gSourceImg As Image
        Get
            Return AppGlobals.g_Image
        End Get
    End Property
End Module

''' <summary>Member names the other copies use for the active report (AppGlobals.ActiveReport).</summary>
Module ReportNames
    <Runtime.CompilerServices.Extension()>
    Public Function ReportID(ByVal r As ReportStore.ReportHeader) As Integer
        Return r.Id
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function intCaseId(ByVal r As ReportStore.ReportHeader) As Integer
        Return r.Id
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function dsReportId(ByVal r As ReportStore.ReportHeader) As Integer
        Return r.Id
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function MatchReportId(ByVal r As ReportStore.ReportHeader) As Integer
        Return r.Id
    End Function

    ''' <summary>Source file name of the report; set when a report is selected.</summary>
    <Runtime.CompilerServices.Extension()>
    Public Function dsFrom(ByVal r As ReportStore.ReportHeader) As String
        Return r.SourceFileName
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function LibSourceFileName(ByVal r As ReportStore.ReportHeader) As String
        Return r.SourceFileName
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ReportSourceName(ByVal r As ReportStore.ReportHeader) As String
        Return r.SourceFileName
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function MetaSourceFileName(ByVal r As ReportStore.ReportHeader) As String
        Return r.SourceFileName
    End Function

    ''' <summary>MD5 of the report's source file.</summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ReportSourceHash(ByVal r As ReportStore.ReportHeader) As String
        Return r.SourceHash
    End Function
End Module

End Namespace
