Namespace DMThumbs

''' <summary>
''' The program's global module: hidden-string decoders, message boxes, licence flags, settings, folders and the
''' state shared by the viewers. Each value has one storage; its other names forward to it.
''' </summary>
Partial Module AppGlobals

#Region "Hidden strings"
    ''' <summary>Receives a hidden string; hands it back unchanged.</summary>
    Public Function DecodeString(ByVal s As String) As String
        Return s
    End Function

    Public Function DecodeText(ByVal s As String) As String
        Return DecodeString(s)
    End Function

    Public Function getResourceString(ByVal s As String) As String
        Return DecodeString(s)
    End Function

    Public Function DecryptText(ByVal s As String) As String
        Return DecodeString(s)
    End Function

    Public Function DecodeMessage(ByVal s As String) As String
        Return DecodeString(s)
    End Function

    ''' <summary>Indexed text table; every caller passes a blank text, which is handed back.</summary>
    Public Function IndexedText(ByVal index As Integer, ByVal s As String) As String
        Return s
    End Function

    ' Texts of the viewers whose literals are not in the code.
    Public Const g_staText_No_image_to_display As String = ""
    Public Const g_staText_Thumb_not_selected As String = ""
    Public Const g_staText_Image_is_being_loaded As String = ""
    Public Const g_staText_No_results_returned As String = ""
    Public Const g_staText_Page As String = ""
    Public Const g_staText_of As String = ""
    Public Const g_staText_Thmb_Index As String = ""
    Public Const g_staText_Filetype As String = ""
    Public Const g_staText_PictureIndex As String = ""
    Public Const g_staText_Path As String = ""
    Public Const g_staText_File_created As String = ""
    Public Const g_staText_Date_modified As String = ""
    Public Const g_staText_Width As String = ""
    Public Const g_staText_Height As String = ""
    Public Const g_staText_Using_the_image_cache_file_slash As String = ""
    Public Const g_staText_No_thumb_sounds_available_for_this_image_slash As String = ""
    Public Const g_staText_Thumbnail_slash As String = ""
    Public Const g_staText_Thumb_Cache_Missing_header As String = ""
    Public Const g_staText_Thumb_Cache_Missing As String = ""
    Public Const msc_cache_error_header As String = ""
    Public Const msc_cache_bad_header As String = ""
    Public Const msZero As String = ""

    ' Name parts of the thumbcache files (thumbcache_idx.db, thumbcache_32.db, ...).
    Public Const mpcCacheHeader As String = "idx"
    Public Const mpcCacheTb032 As String = "32"
    Public Const mpcCacheTb096 As String = "96"
    Public Const mpcCacheTb256 As String = "256"
    Public Const mpcCacheTb1024 As String = "1024"
#End Region

#Region "Message boxes"
    Friend Const BoxTitle As String = "DM Thumbs"

    ''' <summary>Task-dialog text as one prompt: instruction, then the message.</summary>
    Friend Function TaskPrompt(ByVal instruction As String, ByVal message As String) As String
        If String.IsNullOrEmpty(instruction) Then Return message
        Return instruction & vbCrLf & vbCrLf & message
    End Function

    ''' <summary>Icons of ShowTaskDialog (values of MsgBoxStyle).</summary>
    Public Enum DialogIcon
        Question = MsgBoxStyle.Question
        Information = MsgBoxStyle.Information
    End Enum

    ''' <summary>Buttons of ShowTaskDialog (values of MsgBoxStyle).</summary>
    Public Enum DialogButtons
        OkOnly = MsgBoxStyle.OkOnly
        YesNo = MsgBoxStyle.YesNo
        YesOrNo = MsgBoxStyle.YesNo
        YesNoCancel = MsgBoxStyle.YesNoCancel
    End Enum

    ''' <summary>Answer of ShowTaskDialog (values of MsgBoxResult).</summary>
    Public Enum DialogOutcome
        Yes = MsgBoxResult.Yes
        No = MsgBoxResult.No
        Cancel = MsgBoxResult.Cancel
    End Enum

    Public Enum MsgIcons
        Critical = MsgBoxStyle.Critical
        Information = MsgBoxStyle.Information
    End Enum

    Public Enum MsgButtonType
        YesNo = MsgBoxStyle.YesNo
    End Enum

    Public Enum MsgBoxIconType
        QuestionMark = MsgBoxStyle.Question
        Information = MsgBoxStyle.Information
    End Enum

    Public Enum MsgBtnValue
        Yes = MsgBoxResult.Yes
        No = MsgBoxResult.No
    End Enum

    Public Enum TDButtons
        YesNoCancel = MsgBoxStyle.YesNoCancel
    End Enum

    Public Enum TDIcon
        Question = MsgBoxStyle.Question
    End Enum

    Public Enum TDResult
        Yes = MsgBoxResult.Yes
        No = MsgBoxResult.No
        Cancel = MsgBoxResult.Cancel
    End Enum

    ''' <summary>Error or information box: the message, with the caption below it when there is one.</summary>
    Public Sub ShowMessage(ByVal message As String, ByVal title As String, ByVal owner As IntPtr, ByVal caption As String)
        MsgBox(TaskPrompt(message, caption), MsgBoxStyle.Exclamation, title)
    End Sub

    Public Sub ShowMessage()
        ShowErrorMessage()
    End Sub

    Public Sub ShowError(ByVal message As String, ByVal title As String, ByVal owner As IntPtr, ByVal caption As String)
        ShowMessage(message, title, owner, caption)
    End Sub

    ''' <summary>The fixed error box; its text is not in the code.</summary>
    Public Sub ShowErrorMessage()
        WindowMsgBox(DecodeString(""), MsgBoxStyle.Critical, BoxTitle)
    End Sub

    Private Delegate Function BoxOnWindow(ByVal prompt As String, ByVal buttons As MsgBoxStyle, ByVal title As String) As MsgBoxResult

    ''' <summary>VB's MsgBox on the window's thread: the start-up loader asks and reports errors from its own thread, and
    ''' under Mono a box drawn on a second thread at the same time as the window corrupts the text-drawing library's memory.</summary>
    Public Function WindowMsgBox(ByVal prompt As String, ByVal buttons As MsgBoxStyle, ByVal title As String) As MsgBoxResult
        If Not My.Application.IsWindowThread() Then Return CType(My.Application.InvokeOnWindow(New BoxOnWindow(AddressOf WindowMsgBox), prompt, buttons, title), MsgBoxResult)
        Return MsgBox(prompt, buttons, title)
    End Function

    Public Sub ShowGenericError()
        ShowErrorMessage()
    End Sub

    Public Sub ShowCacheError()
        ShowErrorMessage()
    End Sub

    Public Sub ShowDatabaseOpenError()
        ShowErrorMessage()
    End Sub

    Public Sub ShowStoreException(ByVal ex As Exception, ByVal owner As IntPtr, ByVal caption As String)
        modGlobals.ShowException(ex, owner, caption)
    End Sub

    Public Sub MsgBoxF(ByVal ex As Exception, ByVal owner As IntPtr, ByVal caption As String)
        modGlobals.ShowException(ex, owner, caption)
    End Sub

    ' Task-dialog boxes (owner, title, instruction, message, buttons, icon): a MsgBox with the same buttons and icon.
    Public Function ShowTaskDialog(ByVal owner As IntPtr, ByVal title As String, ByVal instruction As String, ByVal message As String, ByVal buttons As DialogButtons, ByVal icon As DialogIcon) As DialogOutcome
        Return CType(AppCore.ShowMessageBox(owner, title, instruction, message, CType(buttons, AppCore.MsgButtons), CType(icon, AppCore.MsgIcon)), DialogOutcome)
    End Function

    Public Function ShowMsgBox(ByVal owner As IntPtr, ByVal title As String, ByVal instruction As String, ByVal message As String, ByVal buttons As AppCore.MsgButtons, ByVal icon As MsgIcons) As AppCore.MsgResult
        Return AppCore.ShowMessageBox(owner, title, instruction, message, buttons, CType(icon, AppCore.MsgIcon))
    End Function

    Public Function MsgBox_Fn(ByVal owner As IntPtr, ByVal title As String, ByVal instruction As String, ByVal message As String, ByVal buttons As MsgButtonType, ByVal icon As MsgBoxIconType) As MsgBtnValue
        Return CType(AppCore.ShowMessageBox(owner, title, instruction, message, CType(buttons, AppCore.MsgButtons), CType(icon, AppCore.MsgIcon)), MsgBtnValue)
    End Function

    Public Function ShowYesNoCancel(ByVal owner As IntPtr, ByVal title As String, ByVal instruction As String, ByVal message As String, ByVal buttons As TDButtons, ByVal icon As TDIcon) As TDResult
        Return CType(AppCore.ShowMessageBox(owner, title, instruction, message, CType(buttons, AppCore.MsgButtons), CType(icon, AppCore.MsgIcon)), TDResult)
    End Function

    ''' <summary>
    ''' Task dialog with two custom buttons and an expander, shown as a Yes/No box (Yes stands for the first button).
    ''' Returns 1 for the first button, 2 for the second.
    ''' </summary>
    Public Function MsgBoxCustom_Fn(ByVal owner As IntPtr, ByVal title As String, ByVal instruction As String, ByVal message As String, ByVal content As String, ByVal buttons() As String, ByVal expanderText As String, ByVal expandedText As String, ByVal icon As MsgBoxIconType, ByVal extra As Object) As Integer
        If MsgBox(TaskPrompt(TaskPrompt(instruction, message), content), MsgBoxStyle.YesNo Or CType(icon, MsgBoxStyle), title) = MsgBoxResult.Yes Then Return 1
        Return 2
    End Function

    Public Function ShowChoiceDialog(ByVal owner As IntPtr, ByVal title As String, ByVal instruction As String, ByVal message As String, ByVal content As String, ByVal buttons() As String, ByVal expanderText As String, ByVal expandedText As String, ByVal icon As DialogIcon, ByVal extra As Object) As Integer
        Return MsgBoxCustom_Fn(owner, title, instruction, message, content, buttons, expanderText, expandedText, CType(icon, MsgBoxIconType), extra)
    End Function
#End Region

#Region "Licence and edition flags"
    ''' <summary>Licence valid (full version). Nothing validates a licence here: False, the program runs as a trial.</summary>
    Public gbIsRegistered As Boolean
    ''' <summary>Licence revoked by the re-check: back to trial.</summary>
    Public actGotData As Boolean
    ''' <summary>Program disabled.</summary>
    Public vj As Boolean
    ''' <summary>Vista-style UI (task dialogs, cache folder): Windows 6 or later only.</summary>
    Public UseCustomMsgBox As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6

    Public Property vc As Boolean
        Get
            Return gbIsRegistered
        End Get
        Set(ByVal value As Boolean)
            gbIsRegistered = value
        End Set
    End Property

    Public Property gRegistered As Boolean
        Get
            Return gbIsRegistered
        End Get
        Set(ByVal value As Boolean)
            gbIsRegistered = value
        End Set
    End Property

    Public Property checkingForUpdates As Boolean
        Get
            Return gbIsRegistered
        End Get
        Set(ByVal value As Boolean)
            gbIsRegistered = value
        End Set
    End Property

    ''' <summary>Extended help without the trial sentence: the licence flag.</summary>
    Public ReadOnly Property g_PrefsPreventExtraction As Boolean
        Get
            Return gbIsRegistered
        End Get
    End Property

    Public ReadOnly Property UseCustomDialogs As Boolean
        Get
            Return UseCustomMsgBox
        End Get
    End Property

    Public ReadOnly Property UseNewMsgBox As Boolean
        Get
            Return UseCustomMsgBox
        End Get
    End Property

    Public ReadOnly Property g_bUseTaskDialogs As Boolean
        Get
            Return UseCustomMsgBox
        End Get
    End Property

    Public ReadOnly Property CacheCopyEnabled As Boolean
        Get
            Return AppCore.ReportsEnabled
        End Get
    End Property

    Public ReadOnly Property wm As Boolean
        Get
            Return modGlobals.bolRegistered
        End Get
    End Property

    Public ReadOnly Property g_PrefsInternet As Boolean
        Get
            Return modGlobals.bolRegistered
        End Get
    End Property

    Public ReadOnly Property NoDemoPromoPrint As Boolean
        Get
            Return modGlobals.bolRegistered
        End Get
    End Property

    Public ReadOnly Property ye As String
        Get
            Return modGlobals.strRegistrationNotice
        End Get
    End Property

    Public ReadOnly Property PromoText As String
        Get
            Return modGlobals.strRegistrationNotice
        End Get
    End Property

    Public ReadOnly Property g_staText_Internet_Access_Missing As String
        Get
            Return modGlobals.strRegistrationNotice
        End Get
    End Property

    Private ReadOnly RandomSource As New Random()

    ''' <summary>Random integer in [min, max].</summary>
    Public Function ang(ByVal min As Integer, ByVal max As Integer) As Integer
        Return RandomSource.Next(min, max + 1)
    End Function
#End Region

#Region "Settings"
    ' Filled by LoadSettings, written by SaveSettings; initial values are LoadSettings' defaults.
    Public PrefRef1 As String = ""
    Public PrefRef2 As String = ""
    Public PrefPreparedBy As String = ""
    Public PrefSubject As String = ""
    Public PrefShowZoom As Boolean = True
    Public PrefZoomFactor As Double = 2.5
    Public PrefShowScrolls As Boolean
    Public PrefShowTData As Boolean = True
    Public PrefShowComments As Boolean = True
    ''' <summary>Last folder a file was opened from.</summary>
    Public PrefLastPath As String = ""
    ''' <summary>Open dialog start: 1 cache folder (or My Pictures), 2 My Documents, 3 PrefLastPath.</summary>
    Public PrefOpenLocation As Integer = 1
    ''' <summary>Thumbnails of a new report: 1 in the store, 2 separate files, 3 ask.</summary>
    Public PrefThumbsMode As Integer = 3
    ''' <summary>Last folder an image was saved to.</summary>
    Public PrefLastSavePath As String = ""
    ''' <summary>Save dialog start: 1 My Pictures, 2 My Documents, 3 PrefLastSavePath.</summary>
    Public PrefSaveLocation As Integer = 1
    Public PrefAutoClose As Boolean
    ''' <summary>Map file names a second time for entries the first pass left unmapped.</summary>
    Public PrefSearchFreespace As Boolean

    Public ReadOnly Property StartFolderMode As Integer
        Get
            Return PrefOpenLocation
        End Get
    End Property

    Public ReadOnly Property LastFolder As String
        Get
            Return PrefLastPath
        End Get
    End Property

    Public ReadOnly Property SaveFolderMode As Integer
        Get
            Return PrefSaveLocation
        End Get
    End Property

    Public Property LastSaveFolder As String
        Get
            Return PrefLastSavePath
        End Get
        Set(ByVal value As String)
            PrefLastSavePath = value
        End Set
    End Property

    Public ReadOnly Property SearchFreespace As Boolean
        Get
            Return PrefSearchFreespace
        End Get
    End Property

    Public Property ReportPrefRef1 As String
        Get
            Return PrefRef1
        End Get
        Set(ByVal value As String)
            PrefRef1 = value
        End Set
    End Property

    Public Property ReportPrefRef2 As String
        Get
            Return PrefRef2
        End Get
        Set(ByVal value As String)
            PrefRef2 = value
        End Set
    End Property

    Public ReadOnly Property ReportPreparedBy As String
        Get
            Return PrefPreparedBy
        End Get
    End Property

    Public ReadOnly Property ReportSubject As String
        Get
            Return PrefSubject
        End Get
    End Property

    Public ReadOnly Property ReportUserSettings As Integer
        Get
            Return PrefThumbsMode
        End Get
    End Property
#End Region

#Region "Folders"
    ''' <summary>Per-user data folder (reports store, Thumbs folder), as the installer lays it out; SaveSettings records it.</summary>
    Public LastRunInfo As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Tortetro\DM Thumbs\2.3")

    Public ReadOnly Property AppDataFolder As String
        Get
            Return LastRunInfo
        End Get
    End Property

    Public Property CacheFolder As String
        Get
            Return AppCore.WorkingDir
        End Get
        Set(ByVal value As String)
            AppCore.WorkingDir = value
        End Set
    End Property

    Public ReadOnly Property CancelCaption As String
        Get
            Return AppCore.CancelTextCode
        End Get
    End Property

    ''' <summary>Copies a file while the progress form shows how far it got; False when it failed or was cancelled.</summary>
    Public Function CopyFileWithProgress(ByVal source As String, ByVal target As String, ByVal dlg As ProgressDialog) As Boolean
        Return AppCore.CopyWithProgress(source, target, dlg)
    End Function
#End Region

#Region "Shared state of the viewers"
    ''' <summary>Sliding read buffer of the file readers.</summary>
    Public TransferArray() As Byte
    ''' <summary>Encoded bytes (JPEG/BMP/PNG) of the current thumbnail.</summary>
    Public g_ImageBytes() As Byte
    ''' <summary>Image in the preview.</summary>
    Public g_Image As Image
    ''' <summary>Selected entry over all pages, -1 = none.</summary>
    Public g_SelectedImageIndex As Integer = -1
    ''' <summary>Previous selection (only reset).</summary>
    Public g_PrevSelectedItemIndex As Integer = -1
    ''' <summary>Current thumbnail page, 1-based.</summary>
    Public gnCurrentPage As Integer = 1
    ''' <summary>Thumbnails per page.</summary>
    Public ThumbsPerPage As Integer = 15
    ''' <summary>The active report as the report panel edits it; "a report is selected" = its source file MD5 (SourceFileMD5) is set.</summary>
    Public objCurrentReport As ReportStore.ReportInfo
    ''' <summary>The active report under the store's record type (selecting a report fills it).</summary>
    Public Property ActiveReport As ReportStore.ReportHeader
        Get
            Return objCurrentReport
        End Get
        Set(ByVal value As ReportStore.ReportHeader)
            objCurrentReport = value
        End Set
    End Property
    ''' <summary>The report of the open file: created for it, or found when it was opened (AppCore.CurrentReport).</summary>
    Public objTempReport As ReportStore.ReportInfo
    ''' <summary>Demo report row (set once, never read).</summary>
    Public objCurrentDemo As DemoReport
    Private ExportMetadata As New ExportRecord
    ''' <summary>Leftover buffers of the viewers (only reset).</summary>
    Public g_IndexBytes() As Byte
    Public g_CacheView As CacheView

    Public Property ReadBuffer As Byte()
        Get
            Return TransferArray
        End Get
        Set(ByVal value As Byte())
            TransferArray = value
        End Set
    End Property

    Public Property CurrentImageData As Byte()
        Get
            Return g_ImageBytes
        End Get
        Set(ByVal value As Byte())
            g_ImageBytes = value
        End Set
    End Property

    Public Property g_ThumbBytes As Byte()
        Get
            Return g_ImageBytes
        End Get
        Set(ByVal value As Byte())
            g_ImageBytes = value
        End Set
    End Property

    Public Property PreviewImageBytes As Byte()
        Get
            Return g_ImageBytes
        End Get
        Set(ByVal value As Byte())
            g_ImageBytes = value
        End Set
    End Property

    Public Property CurrentImage As Image
        Get
            Return g_Image
        End Get
        Set(ByVal value As Image)
            g_Image = value
        End Set
    End Property

    Public Property PreviewImage As Image
        Get
            Return g_Image
        End Get
        Set(ByVal value As Image)
            g_Image = value
        End Set
    End Property

    Public Property SelectedItemIndex As Integer
        Get
            Return g_SelectedImageIndex
        End Get
        Set(ByVal value As Integer)
            g_SelectedImageIndex = value
        End Set
    End Property

    Public Property gMainFormSelectedIndex As Integer
        Get
            Return g_SelectedImageIndex
        End Get
        Set(ByVal value As Integer)
            g_SelectedImageIndex = value
        End Set
    End Property

    Public Property SelectedEntry As Integer
        Get
            Return g_SelectedImageIndex
        End Get
        Set(ByVal value As Integer)
            g_SelectedImageIndex = value
        End Set
    End Property

    Public Property LastSelectedIndex As Integer
        Get
            Return g_SelectedImageIndex
        End Get
        Set(ByVal value As Integer)
            g_SelectedImageIndex = value
        End Set
    End Property

    Public Property CurrentPage As Integer
        Get
            Return gnCurrentPage
        End Get
        Set(ByVal value As Integer)
            gnCurrentPage = value
        End Set
    End Property

    Public ReadOnly Property PageNumber As Integer
        Get
            Return gnCurrentPage
        End Get
    End Property

    Public Property ItemsPerPage As Integer
        Get
            Return ThumbsPerPage
        End Get
        Set(ByVal value As Integer)
            ThumbsPerPage = value
        End Set
    End Property

    Public ReadOnly Property gResultsPerPage As Integer
        Get
            Return ThumbsPerPage
        End Get
    End Property

    Public ReadOnly Property gnThumbsPerPage As Integer
        Get
            Return ThumbsPerPage
        End Get
    End Property

    ''' <summary>Metadata of the shown thumbnail for Add to Report; setting Nothing resets it to a blank record.</summary>
    Public Property g_ExportMetadata As ExportRecord
        Get
            Return ExportMetadata
        End Get
        Set(ByVal value As ExportRecord)
            If value Is Nothing Then value = New ExportRecord
            ExportMetadata = value
        End Set
    End Property

    Public ReadOnly Property SDBObj As ExportRecord
        Get
            Return g_ExportMetadata
        End Get
    End Property

    ''' <summary>The shown thumbnail as a report thumbnail of the active report; setting it keeps the id the store gave it (ReportId).</summary>
    Public Property selectedFile As ReportStore.sThumbInfo
        Get
            Dim r As ExportRecord = g_ExportMetadata
            Dim t As ReportStore.sThumbInfo
            t.ParentReportID = ActiveReport.Id
            t.ReportEntryID = r.ReportThumbId
            t.sEntryKeyHex = r.EntryHash
            t.LastEntryName = r.FileName
            t.LastEntryExt = r.Extension
            t.LastModified = r.ModifiedDate
            t.LastModifiedFlt = r.ModifiedOADate
            t.pWidth = r.ThumbWidth
            t.pHeight = r.ThumbHeight
            t.fileSize = r.DataSize
            t.AsWIDstring = r.DataChecksum
            t.sHeaderChecksumHex = r.HeaderChecksum
            t.ThumbCopynumberInReport = r.ThumbFileName
            t.pData = r.ThumbData
            Return t
        End Get
        Set(ByVal value As ReportStore.sThumbInfo)
            g_ExportMetadata.ReportThumbId = value.ReportEntryID
        End Set
    End Property

    ' Other names of the active report (ActiveReport) and of the open file's report (gFileReport, OpenFileReport: the listing colours the
    ' file's thumbnails by it); their members are the extension functions in ReportNames.
    Public Property selectedReport As ReportStore.ReportHeader
        Get
            Return ActiveReport
        End Get
        Set(ByVal value As ReportStore.ReportHeader)
            ActiveReport = value
        End Set
    End Property

    Public ReadOnly Property gFileReport As ReportStore.ReportHeader
        Get
            Return AppCore.CurrentReport
        End Get
    End Property

    ''' <summary>The report of the open file (AppCore.CurrentReport), not the one shown: closing a file clears it.</summary>
    Public Property g_OpenFileReport As ReportStore.ReportHeader
        Get
            Return AppCore.CurrentReport
        End Get
        Set(ByVal value As ReportStore.ReportHeader)
            AppCore.CurrentReport = value
        End Set
    End Property

    Public ReadOnly Property OpenFileReport As ReportStore.ReportHeader
        Get
            Return AppCore.CurrentReport
        End Get
    End Property
#End Region

#Region "Images"
    ''' <summary>Fits an image into width x height (keeping its proportions, centred) on a background colour.</summary>
    Public Function ResizeImage(ByVal img As Image, ByVal width As Integer, ByVal height As Integer, ByVal back As Color) As Image
        Dim scale As Double = Math.Min(width / img.Width, height / img.Height)
        Dim w As Integer = Math.Max(1, CInt(img.Width * scale))
        Dim h As Integer = Math.Max(1, CInt(img.Height * scale))
        Dim result As New Bitmap(width, height)
        Dim g As Graphics = Graphics.FromImage(result)
        Try
            g.Clear(back)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(img, (width - w) \ 2, (height - h) \ 2, w, h)
        Finally
            g.Dispose()
        End Try
        Return result
    End Function

    Public Function FinalResize(ByVal img As Image, ByVal width As Integer, ByVal height As Integer, ByVal back As Color) As Image
        Return ResizeImage(img, width, height, back)
    End Function

    ''' <summary>The image encoded as BMP (what Save › current view names it) in a memory stream; Nothing when there is no
    ''' image or it cannot be encoded.</summary>
    Public Function ImageToBmpStream(ByVal img As Image) As System.IO.MemoryStream
        If img Is Nothing Then Return Nothing
        Dim ms As New System.IO.MemoryStream()
        Try
            img.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
        Catch ex As Exception
            ms.Dispose()
            Return Nothing
        End Try
        Return ms
    End Function

    ''' <summary>Writes value as a little-endian Int32 into four bytes given most significant first.</summary>
    Public Sub LongToBytes(ByVal value As Integer, ByRef b3 As Byte, ByRef b2 As Byte, ByRef b1 As Byte, ByRef b0 As Byte)
        b3 = CByte((value >> 24) And &HFF)
        b2 = CByte((value >> 16) And &HFF)
        b1 = CByte((value >> 8) And &HFF)
        b0 = CByte(value And &HFF)
    End Sub

    ''' <summary>Font of the controls (family of the 8.25 pt control fonts).</summary>
    Public pubDefaultFont As Font = Control.DefaultFont

    Public Function GetFontName(ByVal f As Font) As String
        Return f.Name
    End Function
#End Region

End Module

End Namespace
