' Holds the main form's state: designer-created controls for preference defaults, zoom and display
' options, open and save folders, thumbnail storage choice and free-space searching, plus a grid
' whose columns describe each thumbnail record. Form-wide fields carry parsing results, paging,
' zoom, scroll and search flags shared by the form's procedures. Win32 access constants and
' kernel32 declarations let the form open a raw handle with CreateFile and pass it to
' GetFileInformationByHandle, while IIDFromString converts GUID text into a GUID_TYPE structure.
' Dispose releases the designer's component container before the base form.
Option Explicit On


Imports System.Drawing.Imaging
Imports System.IO

Namespace DMThumbs
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent must run first because every WithEvents control field below stays
    ''' Nothing until it creates and wires the controls.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is True only for an explicit Dispose call; when it is False, managed members
        ' may already be finalized, so the component container is left alone.
        If disposing Then
            ' The container can be Nothing when no component needed one, so it is checked before
            ' disposing.
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        ' The base form's cleanup runs on both paths, after this class's own resources are
        ' released.
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents txtPrefSubject As System.Windows.Forms.TextBox
    Friend WithEvents lblPrefPreparedBy As System.Windows.Forms.Label
    Friend WithEvents txtPrefPreparedBy As System.Windows.Forms.TextBox
    Friend WithEvents lblOtherDefaults As System.Windows.Forms.Label
    Friend WithEvents grpPrefPres As System.Windows.Forms.GroupBox
    Friend WithEvents chkShowZoom As System.Windows.Forms.CheckBox
    Friend WithEvents UDPres As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblZoomFactor As System.Windows.Forms.Label
    Friend WithEvents chkShowScrolls As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowTData As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents radMyDocs As System.Windows.Forms.RadioButton
    Friend WithEvents radCache As System.Windows.Forms.RadioButton
    Friend WithEvents radLastPath As System.Windows.Forms.RadioButton
    Friend WithEvents txtLastPath As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents radThumbsStore As System.Windows.Forms.RadioButton
    Friend WithEvents radThumbsSeparate As System.Windows.Forms.RadioButton
    Friend WithEvents radThumbsAsk As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtLastSavePath As System.Windows.Forms.TextBox
    Friend WithEvents radLastSavePath As System.Windows.Forms.RadioButton
    Friend WithEvents radSaveMyDocs As System.Windows.Forms.RadioButton
    Friend WithEvents radSaveMyPictures As System.Windows.Forms.RadioButton
    Friend WithEvents chkAutoClose As System.Windows.Forms.CheckBox
    Friend WithEvents mnuSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAddComment As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteComment As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents chkShowComments As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Thumbnail grid columns: image, identifier, reference, date, type, size, offset, two data
    ''' columns, comments and a filename column.
    ''' </summary>
    Friend WithEvents Thumb As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents FileIDCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FileRefCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ThumbDateCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FileTypeCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ThumbSize As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ThumbOffsetCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TData1Col As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TData2Col As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CommentsCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents VistaFilename As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents chkSearchFreespace As System.Windows.Forms.CheckBox
    Friend WithEvents folderB As System.Windows.Forms.FolderBrowserDialog

    Friend Const GENERIC_WRITE As Integer = &H40000000
    ''' <summary>
    ''' The hex literal does not fit a positive Integer, so it evaluates to -2147483648 but keeps
    ''' the DWORD bit pattern; GENERIC_READ Or GENERIC_WRITE gives &amp;HC0000000, which is
    ''' -1073741824.
    ''' </summary>
    Friend Const GENERIC_READ As Integer = &H80000000
    Friend Const GENERIC_EXECUTE As Integer = &H20000000
    Friend Const FILE_SHARE_READ As Integer = &H1
    Friend Const FILE_SHARE_WRITE As Integer = &H2
    ''' <summary>
    ''' Creation dispositions: CREATE_ALWAYS creates or truncates, OPEN_EXISTING fails when the file
    ''' is absent, OPEN_ALWAYS creates when absent, TRUNCATE_EXISTING requires an existing file and
    ''' empties it.
    ''' </summary>
    Friend Const CREATE_ALWAYS As Integer = 2
    Friend Const OPEN_EXISTING As Integer = 3
    Friend Const OPEN_ALWAYS As Integer = 4
    Friend Const TRUNCATE_EXISTING As Integer = 5
    ''' <summary>
    ''' CreateFile needs this flag to return a handle to a directory rather than a file.
    ''' </summary>
    Friend Const FILE_FLAG_BACKUP_SEMANTICS As Integer = &H2000000

#Region "File Parsing Variables"

    Dim strFilename As String
    Dim strOutputChars As String

    Dim bSaveTempThumbs As Boolean
    Dim g_TempStructure As StructureType = StructureType.Standard
    Dim g_iTemp As Integer
    ''' <summary>
    ''' Each record array is paired with the Integer count declared just above it; the arrays start
    ''' as Nothing, so they must be sized with ReDim before indexing.
    ''' </summary>
    Dim g_Temp() As TempRecord
    Dim g_iThumbs As Integer
    Dim g_Thumbs() As ThumbRecord
    Dim g_iReports As Integer
    Dim g_Reports() As ReportRecord
    Dim g_iCurrent As Integer
    ''' <summary>
    ''' All four search-area flags start False, so no extra area is searched unless one is set.
    ''' </summary>
    Dim gz_bSearchRaw As Boolean = False
    Dim gz_bSearchUnalloc As Boolean = False
    Dim gz_bSearchFreespace As Boolean = False
    Dim gz_bSearchSlack As Boolean = False

#End Region

    Dim thmHistory As Integer
    Dim thmCurrent As Integer

    Dim iCounter As Integer

    Dim CurZoomFactor As Double

    ''' <summary>
    ''' Unlike the other state fields this is Friend, so other types in the assembly can read or set
    ''' it.
    ''' </summary>
    Friend bEndSearch As Boolean

    Dim bFormLoaded As Boolean

    Dim dTStart As Date

    Dim bLoadingProgram As Boolean = True     'Declare as global so all procedures can see it

    Dim bZoomMode As Boolean = False
    Dim bThumbIsDirty As Boolean = False
    Dim bNewFileOpened As Boolean = False

    Dim iPageCount As Integer
    Dim CurPage As Integer

    Dim bHistDown As Boolean = False
    Dim bCurrentDown As Boolean = False
    Dim bHistUp As Boolean = False
    Dim bCurrentUp As Boolean = False
    Dim bManualSaveDat As Boolean = False
    Dim bUseSeparateThumbsFolder As Boolean = False
    Dim bAutoCloseDialogs As Boolean = False

    ''' <summary>
    ''' Starts at -1, outside any zero-based index, so no file entry counts as current at startup.
    ''' </summary>
    Dim curFileIndex As Integer = -1

    Dim bLoading As Boolean = False
    Dim bCurrentlyScrollingDown As Boolean = False
    Dim pVisible As Boolean = False
    Dim bManualSaveFile As Boolean = False
    Dim bManualRenameFile As Boolean = False

    Dim disableUntil As Integer = 0

    Dim bDoSort As Boolean = False
    Dim bNoUpdate As Boolean = False
    Dim gf_bCaseSensitive As Boolean = False

    Dim gf_sSearchText As String = ""

    Dim bReadyToAdd As Boolean = False

    Dim iWinVersion As Integer
    Dim curPopupIndex As Integer

    Dim bZoomGen As Boolean = False

    Dim iGSTotal As Integer
    Dim iThumbIndex As Integer

    Dim bHasThumbCache As Boolean = False

    Dim PrefSavePath As String

#Region "Cursor Objects"

    ''' <summary>
    ''' Cursor fields are only declared here and stay Nothing until assigned.
    ''' </summary>
    Dim WaitCursor As Cursor
    Dim EmbedCursor As Cursor
    Dim EmbeddedFileCursor As Cursor
    Dim exitEmbedCursor As Cursor
    Dim exitEmbeddedFileCursor As Cursor
    Dim arrowCursor As Cursor
    Dim handCursor As Cursor
    Dim noCursor As Cursor

    Dim NorthSouthCursor As Cursor
    Dim NortheastSouthwestCursor As Cursor
    Dim NortheastCursor As Cursor
    Dim EastWestCursor As Cursor
    Dim SouthwestCursor As Cursor
    Dim SouthCursor As Cursor
    Dim NorthwestCursor As Cursor

    Dim MoveCursor As Cursor
    Dim HelpCursor As Cursor
    Dim eMoveCursor As Cursor
#End Region

#Region "File Helper Procedures"

    ''' <summary>
    ''' Unicode marshals the GUID text as a wide string, as ole32 expects; the result is an HRESULT
    ''' where 0 means success and lpiid holds the parsed GUID.
    ''' </summary>
    Private Declare Unicode Function IIDFromString Lib "ole32.dll" (ByVal lpsz As String, ByRef lpiid As GUID_TYPE) As Integer

    ''' <summary>
    ''' Returns nonzero on success and fills the structure passed ByRef; hFile is a handle from
    ''' CreateFile below.
    ''' </summary>
    Friend Declare Function GetFileInformationByHandle Lib "kernel32" (ByVal hFile As Integer, ByRef lpFileInformation As BY_HANDLE_FILE_INFORMATION) As Integer

    ''' <summary>
    ''' Without a Unicode or Ansi modifier the Declare marshals strings as ANSI, matching the
    ''' CreateFileA entry point; passing 0 for lpSecurityAttributes sends a null pointer, and a
    ''' failed open returns -1.
    ''' </summary>
    Friend Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer

#End Region

End Class
End Namespace
