Namespace DMThumbs
''' <summary>
''' The reports store: reports, their thumbnails and the file-name mappings of cache files, held in one
''' DataSet that is read from and written to AppGlobals.AppDataFolder\dmthreps.gdb (XML with its schema). The pieces also
''' name it ReportDB, cDirectoryInfo, clsDatabase, clsReportsDB and FileListExif (project import aliases).
''' Changes are written when the store is closed. Thumbnail images are kept in the store, or as files
''' under AppGlobals.AppDataFolder\Thumbs when the report says so (ReportHeader.ThumbsInStore False).
''' </summary>
Public Class ReportStore

#Region " Types "

    ''' <summary>Kind of the report's source file.</summary>
    Public Enum SourceFileKind
        CacheIndex = 1      ' cache index
        Thumbs32 = 2      ' thumbs32
        Thumbs96 = 3      ' thumbs96
        Thumbs256 = 4      ' thumbs256
        Thumbs1024 = 5      ' thumbs1024
        ThumbsDb = 6      ' cache list (Thumbs.db)
        OtherSizeCache = 7      ' other size cache file
    End Enum

    ''' <summary>State of the last call: NoError none or not found, ExceptionCaught exception (InternalException), NoStore no store open / no store file.</summary>
    Public Enum StoreStatus
        NoError = 0
        ExceptionCaught = 1
        NoStore = 2
    End Enum

    Public Enum ErrorCode
        Database_Error = StoreStatus.ExceptionCaught
        Table_Does_Not_Exist = StoreStatus.NoStore
    End Enum

    Public Enum ErrorNumbers
        ERR_NUM_CLEAN_DIR_VAL = StoreStatus.NoError
        ERR_NUM_CLEAN_DIR_CRITICAL_VAL = StoreStatus.ExceptionCaught
    End Enum

    ''' <summary>AlreadyOpen is never set: opening an open store succeeds.</summary>
    Public Enum enuDbError
        RecordNotFound = StoreStatus.NoError
        ExceptionThrown = StoreStatus.ExceptionCaught
        AlreadyOpen = 3
    End Enum

    Public Enum LocationType
        NoLocation = 0
    End Enum

    ''' <summary>Report header (≡ ReportInfo).</summary>
    Public Structure ReportHeader
        Public Id As Integer       ' report id
        Public ReportDate As Date          ' report date
        Public PreparedBy As String        ' prepared by
        Public Subject As String        ' subject
        Public Reference1 As String        ' reference 1
        Public Reference2 As String        ' reference 2
        Public Reference1Caption As String        ' reference 1 caption
        Public Reference2Caption As String        ' reference 2 caption
        Public SourceFileName As String        ' source file name
        Public SourceHash As String        ' source file MD5
        Public SourceCreated As Date          ' source file creation date
        Public SourceKind As SourceFileKind             ' source file kind
        Public Comments As String        ' comments
        Public ThumbCount As Integer       ' thumbnail count of the source
        Public ThumbsInStore As Boolean       ' thumbnails kept in the store (False: as files under AppGlobals.AppDataFolder\Thumbs)
    End Structure

    ''' <summary>Report header under the names of ReportDB (≡ ReportHeader; converts both ways).</summary>
    Public Structure ReportInfo
        Public ReportRowID As Integer
        Public ReportCreatedDate As Date
        Public ReportCreatedOADate As Double
        Public PreparedBy As String
        Public Subject As String
        Public Ref1 As String
        Public Ref2 As String
        Public Ref1Title As String
        Public Ref2Title As String
        Public ShortSourceFilename As String
        Public SourceFileMD5 As String              ' the source file's MD5 (ReportHeader.SourceHash)
        Public ReportOriginalCreationDate As Date
        Public ReportOriginalCreationOADate As Double
        Public ReportSourceFileKind As Integer ' the source file kind (ReportHeader.SourceKind)
        Public ReportHasSourceFileType As Boolean
        Public Comments As String
        Public ReportThumbCount As Integer
        Public ThumbsKeptInStore As Boolean      ' thumbnails kept in the store (ReportHeader.ThumbsInStore)
        Public ReportLocationType As LocationType    ' not kept by the store

        Public Shared Widening Operator CType(ByVal r As ReportInfo) As ReportHeader
            Dim h As ReportHeader
            h.Id = r.ReportRowID
            h.ReportDate = r.ReportCreatedDate
            h.PreparedBy = r.PreparedBy
            h.Subject = r.Subject
            h.Reference1 = r.Ref1
            h.Reference2 = r.Ref2
            h.Reference1Caption = r.Ref1Title
            h.Reference2Caption = r.Ref2Title
            h.SourceFileName = r.ShortSourceFilename
            h.SourceHash = r.SourceFileMD5
            h.SourceCreated = r.ReportOriginalCreationDate
            h.SourceKind = CType(r.ReportSourceFileKind, SourceFileKind)
            h.Comments = r.Comments
            h.ThumbCount = r.ReportThumbCount
            h.ThumbsInStore = r.ThumbsKeptInStore
            Return h
        End Operator

        Public Shared Widening Operator CType(ByVal h As ReportHeader) As ReportInfo
            Dim r As ReportInfo
            r.ReportRowID = h.Id
            r.ReportCreatedDate = h.ReportDate
            r.ReportCreatedOADate = h.ReportDate.ToOADate
            r.PreparedBy = h.PreparedBy
            r.Subject = h.Subject
            r.Ref1 = h.Reference1
            r.Ref2 = h.Reference2
            r.Ref1Title = h.Reference1Caption
            r.Ref2Title = h.Reference2Caption
            r.ShortSourceFilename = h.SourceFileName
            r.SourceFileMD5 = h.SourceHash
            r.ReportOriginalCreationDate = h.SourceCreated
            r.ReportOriginalCreationOADate = h.SourceCreated.ToOADate
            r.ReportSourceFileKind = h.SourceKind
            r.ReportHasSourceFileType = (h.SourceKind <> 0)
            r.Comments = h.Comments
            r.ReportThumbCount = h.ThumbCount
            r.ThumbsKeptInStore = h.ThumbsInStore
            Return r
        End Operator
    End Structure

    ''' <summary>Report found by CoreGetReportRow: the source file kind.</summary>
    Public Structure ReportRow
        Public FoundSourceKind As Integer
    End Structure

    ''' <summary>One line of the reports list.</summary>
    Public Structure ReportListItem
        Public ItemId As Integer       ' report id
        Public ItemDate As Date          ' report date
        Public ItemPreparedBy As String        ' prepared by
        Public ItemSubject As String        ' subject
        Public ItemThumbCount As Integer       ' thumbnail count
    End Structure

    ''' <summary>Report thumbnail (≡ ThumbInfo ≡ sThumbInfo); the fields fill the report grid dgv1.</summary>
    Public Structure ReportThumb
        Public OwnerReportId As Integer               ' report id
        Public ReportEntryID As Integer     ' thumbnail id
        Public EntryKeyHex As String     ' entry key (File ID)
        Public LastEntryName As String      ' entry name (File Ref)
        Public LastEntryExt As String       ' File Type
        Public LastModified As Date         ' Date
        Public pWidth As Short              ' Thumb Size
        Public pHeight As Short
        Public fileSize As Integer          ' File Offset column
        Public AsWIDstring As String        ' TData1
        Public HeaderChecksumHex As String             ' TData2
        Public Comments As String
        Public VistaFilename As String      ' mapped file name (Vista Filemapping)
        Public pData As Byte()              ' image bytes
        Public ImageFileName As String                ' image file name under AppGlobals.AppDataFolder\Thumbs when not kept in the store
    End Structure

    ''' <summary>Report thumbnail under the names of ReportDB (≡ ReportThumb; converts both ways).</summary>
    Public Structure ThumbInfo
        Public ThumbID As Integer
        Public ReportRowID As Integer
        Public FileEntryKey As String
        Public NewFilename As String
        Public NewExtension As String
        Public NewEntryDate As Date
        Public NewThumbWidth As Integer
        Public NewThumbHeight As Integer
        Public OrigFileLength As Integer
        Public NewComments As String
        Public NewThumb As Byte()
        Public ShortFilenamePath As String
        Public NewThumbSizeX As Integer
        Public NewKeywords As String
        Public ReportHash As String
        Public ReportLocationType As String

        Public Shared Widening Operator CType(ByVal t As ThumbInfo) As ReportThumb
            Dim c As ReportThumb
            c.ReportEntryID = t.ThumbID
            c.OwnerReportId = t.ReportRowID
            c.EntryKeyHex = t.FileEntryKey
            c.LastEntryName = t.NewFilename
            c.LastEntryExt = t.NewExtension
            c.LastModified = t.NewEntryDate
            c.pWidth = CShort(t.NewThumbWidth)
            c.pHeight = CShort(t.NewThumbHeight)
            c.fileSize = t.OrigFileLength
            c.Comments = t.NewComments
            c.pData = t.NewThumb
            c.ImageFileName = t.ShortFilenamePath
            Return c
        End Operator

        Public Shared Widening Operator CType(ByVal t As ReportThumb) As ThumbInfo
            Dim i As ThumbInfo
            i.ThumbID = t.ReportEntryID
            i.ReportRowID = t.OwnerReportId
            i.FileEntryKey = t.EntryKeyHex
            i.NewFilename = t.LastEntryName
            i.NewExtension = t.LastEntryExt
            i.NewEntryDate = t.LastModified
            i.NewThumbWidth = t.pWidth
            i.NewThumbHeight = t.pHeight
            i.OrigFileLength = t.fileSize
            i.NewComments = t.Comments
            i.NewThumb = t.pData
            i.ShortFilenamePath = t.ImageFileName
            Return i
        End Operator
    End Structure

    ''' <summary>Report thumbnail under the names of cDirectoryInfo (≡ ReportThumb; converts both ways).</summary>
    Public Structure sThumbInfo
        Public ParentReportID As Integer                   ' report id
        Public ReportEntryID As Integer             ' thumbnail id
        Public sEntryKeyHex As String
        Public LastEntryName As String
        Public LastEntryExt As String
        Public LastModified As Date
        Public LastModifiedFlt As Double
        Public pWidth As Short
        Public pHeight As Short
        Public fileSize As Integer
        Public AsWIDstring As String
        Public sHeaderChecksumHex As String
        Public ThumbCopynumberInReport As String    ' shown in the Vista Filemapping column
        Public pData As Byte()

        Public Shared Widening Operator CType(ByVal s As sThumbInfo) As ReportThumb
            Dim t As ReportThumb
            t.OwnerReportId = s.ParentReportID
            t.ReportEntryID = s.ReportEntryID
            t.EntryKeyHex = s.sEntryKeyHex
            t.LastEntryName = s.LastEntryName
            t.LastEntryExt = s.LastEntryExt
            t.LastModified = s.LastModified
            t.pWidth = s.pWidth
            t.pHeight = s.pHeight
            t.fileSize = s.fileSize
            t.AsWIDstring = s.AsWIDstring
            t.HeaderChecksumHex = s.sHeaderChecksumHex
            t.VistaFilename = s.ThumbCopynumberInReport
            t.pData = s.pData
            Return t
        End Operator

        Public Shared Widening Operator CType(ByVal t As ReportThumb) As sThumbInfo
            Dim s As sThumbInfo
            s.ParentReportID = t.OwnerReportId
            s.ReportEntryID = t.ReportEntryID
            s.sEntryKeyHex = t.EntryKeyHex
            s.LastEntryName = t.LastEntryName
            s.LastEntryExt = t.LastEntryExt
            s.LastModified = t.LastModified
            s.LastModifiedFlt = t.LastModified.ToOADate
            s.pWidth = t.pWidth
            s.pHeight = t.pHeight
            s.fileSize = t.fileSize
            s.AsWIDstring = t.AsWIDstring
            s.sHeaderChecksumHex = t.HeaderChecksumHex
            s.ThumbCopynumberInReport = t.VistaFilename
            s.pData = t.pData
            Return s
        End Operator
    End Structure

    ''' <summary>File-name mapping header of a cache file.</summary>
    Public Structure MappingHeader
        Public CacheFileHash As String        ' cache file MD5
        Public HeaderId As Integer       ' header id
        Public MapDate As Date          ' mapping date
        Public MapOADate As Double        ' mapping date (OADate)
        Public EntryCount As Integer       ' number of mapped entries
    End Structure

    ''' <summary>One mapped entry: entry key to file name.</summary>
    Public Structure MappingRow
        Public MappedFileName As String        ' file name
        Public EntryKey As String        ' entry key
        Public ParentHeaderId As Integer       ' header id
        Public RowId As Integer       ' row id
    End Structure

    ''' <summary>Mapping header found by GetMappedEntryCount: the number of mapped entries.</summary>
    Public Structure ParentResult
        Public MatchCount As Integer
    End Structure

    ''' <summary>Mapping header found by GetCacheFileInfo: its id.</summary>
    Public Structure udtCacheFileInfo
        Public intCacheFileId As Integer
    End Structure

    ''' <summary>Out-records of the thumbnail lookups; their callers never read them.</summary>
    Public Class ThumbResult : End Class
    Public Class udtReportRecord : End Class
    Public Class ThumbLookupResult : End Class
    Public Class ThumbWidthResult : End Class

#End Region

    Private Const TReports As String = "Reports"
    Private Const TThumbs As String = "Thumbs"
    Private Const TGenerals As String = "Generals"
    Private Const TMappings As String = "Mappings"
    Private Shared ReadOnly FileLock As New Object

    Private data As DataSet
    Private dataPath As String
    Private changed As Boolean

    ''' <summary>State of the last call.</summary>
    Public InternalError As StoreStatus
    ''' <summary>Exception of the last call when InternalError is ExceptionCaught.</summary>
    Public InternalException As Exception

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return data IsNot Nothing
        End Get
    End Property

#Region " Store file "

    Private Shared Function StoreFile() As String
        Return IO.Path.Combine(AppGlobals.AppDataFolder, "dmthreps.gdb")
    End Function

    Private Shared Function ThumbsFolder() As String
        Return IO.Path.Combine(AppGlobals.AppDataFolder, "Thumbs")
    End Function

    ''' <summary>Opens the store; key is the caller's opaque store argument (ReverseString(GetReversedStoreKey())).</summary>
    Public Function OpenDatabase(ByVal key As String) As Boolean
        Return OpenFile(StoreFile())
    End Function

    ''' <summary>Opens a store of an earlier version kept in file (import).</summary>
    Public Function OpenStoreFile(ByVal file As String, ByVal key As String) As Boolean
        Return OpenFile(file)
    End Function

    Private Function OpenFile(ByVal path As String) As Boolean
        InternalError = StoreStatus.NoError
        InternalException = Nothing
        If IsOpen Then Return True
        Try
            If Not IO.File.Exists(path) Then
                InternalError = StoreStatus.NoStore
                Return False
            End If
            Dim ds As New DataSet()
            SyncLock FileLock
                ds.ReadXml(path, XmlReadMode.ReadSchema)
            End SyncLock
            DefineTables(ds)
            data = ds
            dataPath = path
            changed = False
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Creates the store file with its tables unless it exists; does not open it.</summary>
    Public Function CoreCreateNewReportTable(ByVal key As String) As Boolean
        InternalError = StoreStatus.NoError
        InternalException = Nothing
        Try
            Dim path As String = StoreFile()
            If IO.File.Exists(path) Then Return True
            IO.Directory.CreateDirectory(AppGlobals.AppDataFolder)
            Dim ds As New DataSet("dmthreps")
            DefineTables(ds)
            Save(ds, path)
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Writes the changes and closes the store.</summary>
    Public Sub CloseDatabase()
        Try
            If data IsNot Nothing AndAlso changed Then Save(data, dataPath)
        Catch ex As Exception
            Failed(ex)
        End Try
        data = Nothing
        changed = False
    End Sub

    Private Shared Sub Save(ByVal ds As DataSet, ByVal path As String)
        SyncLock FileLock
            Dim temp As String = path & ".tmp"
            ds.WriteXml(temp, XmlWriteMode.WriteSchema)
            If IO.File.Exists(path) Then IO.File.Delete(path)
            IO.File.Move(temp, path)
        End SyncLock
    End Sub

    ''' <summary>Adds the tables and columns the store needs that ds lacks.</summary>
    Private Shared Sub DefineTables(ByVal ds As DataSet)
        Table(ds, TReports, "Id", GetType(Integer), "ReportDate", GetType(Date), "PreparedBy", GetType(String),
              "Subject", GetType(String), "Ref1", GetType(String), "Ref2", GetType(String), "Ref1Title", GetType(String),
              "Ref2Title", GetType(String), "SourceFile", GetType(String), "SourceHash", GetType(String),
              "SourceCreated", GetType(Date), "SourceKind", GetType(Integer), "Comments", GetType(String),
              "ThumbCount", GetType(Integer), "ThumbsInStore", GetType(Boolean))
        Table(ds, TThumbs, "Id", GetType(Integer), "ReportId", GetType(Integer), "EntryKey", GetType(String),
              "EntryName", GetType(String), "EntryType", GetType(String), "EntryDate", GetType(Date),
              "Width", GetType(Short), "Height", GetType(Short), "DataSize", GetType(Integer), "TData1", GetType(String),
              "TData2", GetType(String), "Comments", GetType(String), "VistaFilename", GetType(String),
              "ThumbFile", GetType(String), "ThumbData", GetType(Byte()))
        Table(ds, TGenerals, "Id", GetType(Integer), "SourceHash", GetType(String), "MapDate", GetType(Date),
              "MapOADate", GetType(Double), "EntryCount", GetType(Integer))
        Table(ds, TMappings, "Id", GetType(Integer), "GeneralId", GetType(Integer), "EntryKey", GetType(String),
              "FileName", GetType(String))
    End Sub

    Private Shared Sub Table(ByVal ds As DataSet, ByVal name As String, ByVal ParamArray columns() As Object)
        If Not ds.Tables.Contains(name) Then ds.Tables.Add(name)
        Dim t As DataTable = ds.Tables(name)
        For i As Integer = 0 To columns.Length - 1 Step 2
            Dim colName As String = CStr(columns(i))
            If Not t.Columns.Contains(colName) Then
                Dim c As DataColumn = t.Columns.Add(colName, CType(columns(i + 1), Type))
                If c.DataType Is GetType(Date) Then c.DateTimeMode = DataSetDateTime.Unspecified
            End If
        Next
        If t.PrimaryKey.Length = 0 Then t.PrimaryKey = New DataColumn() {t.Columns("Id")}
    End Sub

#End Region

#Region " Helpers "

    Private Function Ready() As Boolean
        InternalError = StoreStatus.NoError
        InternalException = Nothing
        If data Is Nothing Then InternalError = StoreStatus.NoStore : Return False
        Return True
    End Function

    Private Function Failed(ByVal ex As Exception) As Boolean
        InternalError = StoreStatus.ExceptionCaught
        InternalException = ex
        Return False
    End Function

    Private Function NotFound() As Boolean
        InternalError = StoreStatus.NoError
        Return False
    End Function

    ''' <summary>Rows of a table in id order.</summary>
    Private Function Ordered(ByVal table As String) As DataRow()
        Return data.Tables(table).Select("", "Id")
    End Function

    Private Function LastId(ByVal table As String) As Integer
        Dim id As Integer = 0
        For Each r As DataRow In data.Tables(table).Rows
            If CInt(r("Id")) > id Then id = CInt(r("Id"))
        Next
        Return id
    End Function

    Private Shared Function Txt(ByVal r As DataRow, ByVal col As String) As String
        If r.IsNull(col) Then Return ""
        Return CStr(r(col))
    End Function

    Private Shared Function Num(ByVal r As DataRow, ByVal col As String) As Integer
        If r.IsNull(col) Then Return 0
        Return CInt(r(col))
    End Function

    Private Shared Function Dat(ByVal r As DataRow, ByVal col As String) As Date
        If r.IsNull(col) Then Return Nothing
        Return CDate(r(col))
    End Function

    Private Shared Function SameKey(ByVal a As String, ByVal b As String) As Boolean
        If a Is Nothing Then a = ""
        If b Is Nothing Then b = ""
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function HasImage(ByVal bytes() As Byte) As Boolean
        Return bytes IsNot Nothing AndAlso bytes.Length > 1
    End Function

    Private Shared Function ReadReport(ByVal r As DataRow) As ReportHeader
        Dim h As ReportHeader
        h.Id = Num(r, "Id")
        h.ReportDate = Dat(r, "ReportDate")
        h.PreparedBy = Txt(r, "PreparedBy")
        h.Subject = Txt(r, "Subject")
        h.Reference1 = Txt(r, "Ref1")
        h.Reference2 = Txt(r, "Ref2")
        h.Reference1Caption = Txt(r, "Ref1Title")
        h.Reference2Caption = Txt(r, "Ref2Title")
        h.SourceFileName = Txt(r, "SourceFile")
        h.SourceHash = Txt(r, "SourceHash")
        h.SourceCreated = Dat(r, "SourceCreated")
        h.SourceKind = CType(Num(r, "SourceKind"), SourceFileKind)
        h.Comments = Txt(r, "Comments")
        h.ThumbCount = Num(r, "ThumbCount")
        h.ThumbsInStore = Not r.IsNull("ThumbsInStore") AndAlso CBool(r("ThumbsInStore"))
        Return h
    End Function

    Private Shared Sub WriteReport(ByVal r As DataRow, ByVal h As ReportHeader)
        r("Id") = h.Id
        r("ReportDate") = h.ReportDate
        If h.PreparedBy Is Nothing Then r("PreparedBy") = "" Else r("PreparedBy") = h.PreparedBy
        If h.Subject Is Nothing Then r("Subject") = "" Else r("Subject") = h.Subject
        If h.Reference1 Is Nothing Then r("Ref1") = "" Else r("Ref1") = h.Reference1
        If h.Reference2 Is Nothing Then r("Ref2") = "" Else r("Ref2") = h.Reference2
        If h.Reference1Caption Is Nothing Then r("Ref1Title") = "" Else r("Ref1Title") = h.Reference1Caption
        If h.Reference2Caption Is Nothing Then r("Ref2Title") = "" Else r("Ref2Title") = h.Reference2Caption
        If h.SourceFileName Is Nothing Then r("SourceFile") = "" Else r("SourceFile") = h.SourceFileName
        If h.SourceHash Is Nothing Then r("SourceHash") = "" Else r("SourceHash") = h.SourceHash
        r("SourceCreated") = h.SourceCreated
        r("SourceKind") = CInt(h.SourceKind)
        If h.Comments Is Nothing Then r("Comments") = "" Else r("Comments") = h.Comments
        r("ThumbCount") = h.ThumbCount
        r("ThumbsInStore") = h.ThumbsInStore
    End Sub

    Private Shared Function ReadThumb(ByVal r As DataRow, ByVal withImage As Boolean) As ReportThumb
        Dim t As ReportThumb
        t.ReportEntryID = Num(r, "Id")
        t.OwnerReportId = Num(r, "ReportId")
        t.EntryKeyHex = Txt(r, "EntryKey")
        t.LastEntryName = Txt(r, "EntryName")
        t.LastEntryExt = Txt(r, "EntryType")
        t.LastModified = Dat(r, "EntryDate")
        t.pWidth = CShort(Num(r, "Width"))
        t.pHeight = CShort(Num(r, "Height"))
        t.fileSize = Num(r, "DataSize")
        t.AsWIDstring = Txt(r, "TData1")
        t.HeaderChecksumHex = Txt(r, "TData2")
        t.Comments = Txt(r, "Comments")
        t.VistaFilename = Txt(r, "VistaFilename")
        t.ImageFileName = Txt(r, "ThumbFile")
        If withImage AndAlso Not r.IsNull("ThumbData") Then t.pData = CType(r("ThumbData"), Byte())
        Return t
    End Function

    Private Shared Sub WriteThumb(ByVal r As DataRow, ByVal t As ReportThumb)
        r("Id") = t.ReportEntryID
        r("ReportId") = t.OwnerReportId
        If t.EntryKeyHex Is Nothing Then r("EntryKey") = "" Else r("EntryKey") = t.EntryKeyHex
        If t.LastEntryName Is Nothing Then r("EntryName") = "" Else r("EntryName") = t.LastEntryName
        If t.LastEntryExt Is Nothing Then r("EntryType") = "" Else r("EntryType") = t.LastEntryExt
        r("EntryDate") = t.LastModified
        r("Width") = t.pWidth
        r("Height") = t.pHeight
        r("DataSize") = t.fileSize
        If t.AsWIDstring Is Nothing Then r("TData1") = "" Else r("TData1") = t.AsWIDstring
        If t.HeaderChecksumHex Is Nothing Then r("TData2") = "" Else r("TData2") = t.HeaderChecksumHex
        If t.Comments Is Nothing Then r("Comments") = "" Else r("Comments") = t.Comments
        If t.VistaFilename Is Nothing Then r("VistaFilename") = "" Else r("VistaFilename") = t.VistaFilename
        If t.ImageFileName Is Nothing Then r("ThumbFile") = "" Else r("ThumbFile") = t.ImageFileName
        If t.pData IsNot Nothing Then r("ThumbData") = t.pData Else r("ThumbData") = DBNull.Value
    End Sub

#End Region

#Region " Reports "

    ''' <summary>Highest report id (the number of reports while none was deleted); the next id is one more; -1 on error.</summary>
    Public Function CoreGetLastReportID() As Integer
        If Not Ready() Then Return -1
        Try
            Return LastId(TReports)
        Catch ex As Exception
            Failed(ex)
            Return -1
        End Try
    End Function

    ''' <summary>The reports list, in id order.</summary>
    Public Function GetReportList(ByRef reports() As ReportListItem) As Boolean
        If Not Ready() Then Return False
        Try
            Dim list As New List(Of ReportListItem)
            For Each r As DataRow In Ordered(TReports)
                Dim h As ReportHeader = ReadReport(r)
                Dim item As ReportListItem
                item.ItemId = h.Id
                item.ItemDate = h.ReportDate
                item.ItemPreparedBy = h.PreparedBy
                item.ItemSubject = h.Subject
                item.ItemThumbCount = h.ThumbCount
                list.Add(item)
            Next
            reports = list.ToArray()
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>The report at position index (1 = first, in id order).</summary>
    Public Function GetReportAt(ByVal index As Integer, ByVal fill As Boolean, ByRef report As ReportHeader) As Boolean
        If Not Ready() Then Return False
        Try
            Dim all() As DataRow = Ordered(TReports)
            If index < 1 OrElse index > all.Length Then Return NotFound()
            If fill Then report = ReadReport(all(index - 1))
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>The first report of the source file whose MD5 is key, or when key is empty the report with that id (fill: blank when none).</summary>
    Public Function FindSourceReport(ByVal key As String, ByVal id As Integer, ByVal fill As Boolean, ByRef report As ReportHeader) As Boolean
        If fill Then report = Nothing
        If Not Ready() Then Return False
        Try
            For Each r As DataRow In Ordered(TReports)
                Dim match As Boolean
                If key = "" Then match = (Num(r, "Id") = id) Else match = SameKey(Txt(r, "SourceHash"), key)
                If match Then
                    If fill Then report = ReadReport(r)
                    Return True
                End If
            Next
            Return NotFound()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    Public Function CoreGetReportRow(ByVal key As String, ByVal id As Integer, ByVal fill As Boolean, ByRef row As ReportRow) As Boolean
        Dim h As ReportHeader
        If Not FindSourceReport(key, id, True, h) Then Return False
        If fill Then row.FoundSourceKind = h.SourceKind
        Return True
    End Function

    ''' <summary>Adds a report under its id (report.aiy).</summary>
    Public Function CoreAddNewReportRecord(ByVal report As ReportHeader) As Boolean
        If Not Ready() Then Return False
        Try
            Dim r As DataRow = data.Tables(TReports).NewRow()
            WriteReport(r, report)
            data.Tables(TReports).Rows.Add(r)
            changed = True
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Writes the fields the report panel edits (date, prepared by, subject, references, comments).</summary>
    Public Function CoreUpdateReportRecord(ByVal report As ReportHeader) As Boolean
        If Not Ready() Then Return False
        Try
            Dim r As DataRow = data.Tables(TReports).Rows.Find(report.Id)
            If r Is Nothing Then Return NotFound()
            r("ReportDate") = report.ReportDate
            If report.PreparedBy Is Nothing Then r("PreparedBy") = "" Else r("PreparedBy") = report.PreparedBy
            If report.Subject Is Nothing Then r("Subject") = "" Else r("Subject") = report.Subject
            If report.Reference1 Is Nothing Then r("Ref1") = "" Else r("Ref1") = report.Reference1
            If report.Reference2 Is Nothing Then r("Ref2") = "" Else r("Ref2") = report.Reference2
            If report.Comments Is Nothing Then r("Comments") = "" Else r("Comments") = report.Comments
            changed = True
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Deletes a report with its thumbnails and their image files.</summary>
    Public Function CoreDeleteReportRecord(ByVal id As Integer) As Boolean
        If Not Ready() Then Return False
        Try
            Dim r As DataRow = data.Tables(TReports).Rows.Find(id)
            If r Is Nothing Then Return NotFound()
            For Each t As DataRow In Ordered(TThumbs)
                If Num(t, "ReportId") = id Then
                    Dim file As String = Txt(t, "ThumbFile")
                    If file <> "" AndAlso IO.File.Exists(IO.Path.Combine(ThumbsFolder(), file)) Then IO.File.Delete(IO.Path.Combine(ThumbsFolder(), file))
                    data.Tables(TThumbs).Rows.Remove(t)
                End If
            Next
            data.Tables(TReports).Rows.Remove(r)
            changed = True
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

#End Region

#Region " Thumbnails "

    ''' <summary>Ids of the thumbnails of a report, in id order.</summary>
    Public Function GetReportThumbIds(ByVal reportId As Integer, ByRef ids() As Integer) As Boolean
        If Not Ready() Then Return False
        Try
            Dim list As New List(Of Integer)
            For Each t As DataRow In Ordered(TThumbs)
                If Num(t, "ReportId") = reportId Then list.Add(Num(t, "Id"))
            Next
            ids = list.ToArray()
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>The thumbnail with that id; withImage brings the image bytes kept in the store.</summary>
    Public Function GetReportThumb(ByVal id As Integer, ByVal withImage As Boolean, ByVal fill As Boolean, ByRef thumb As ReportThumb) As Boolean
        If Not Ready() Then Return False
        Try
            Dim r As DataRow = data.Tables(TThumbs).Rows.Find(id)
            If r Is Nothing Then Return NotFound()
            If fill Then thumb = ReadThumb(r, withImage)
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Adds a thumbnail to the report thumb.ajx; the report decides where its image is kept.</summary>
    Public Function AddThumbToReport(ByVal thumb As ReportThumb, ByVal report As ReportHeader) As Boolean
        Return AddThumb(thumb, report.ThumbsInStore)
    End Function

    ''' <summary>Adds a thumbnail to the report thumb.ThumbID, which must exist; thumb.ReportEntryID gets its id.</summary>
    Public Function AddFileToReport(ByRef thumb As sThumbInfo) As Boolean
        If Not Ready() Then Return False
        Dim report As ReportHeader
        If Not FindSourceReport("", thumb.ParentReportID, True, report) Then Return False
        Dim t As ReportThumb = thumb
        If Not AddThumb(t, report.ThumbsInStore) Then Return False
        thumb.ReportEntryID = t.ReportEntryID
        Return True
    End Function

    ''' <summary>Removes a report thumbnail and its image file.</summary>
    Public Function RemoveFileFromReport(ByVal id As Integer) As Boolean
        If Not Ready() Then Return False
        Try
            Dim r As DataRow = data.Tables(TThumbs).Rows.Find(id)
            If r Is Nothing Then Return NotFound()
            Dim file As String = Txt(r, "ThumbFile")
            If file <> "" AndAlso IO.File.Exists(IO.Path.Combine(ThumbsFolder(), file)) Then IO.File.Delete(IO.Path.Combine(ThumbsFolder(), file))
            data.Tables(TThumbs).Rows.Remove(r)
            changed = True
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Sets the comment of a report thumbnail ("" deletes it).</summary>
    Public Function SetFileComment(ByVal id As Integer, ByVal comment As String) As Boolean
        If Not Ready() Then Return False
        Try
            Dim r As DataRow = data.Tables(TThumbs).Rows.Find(id)
            If r Is Nothing Then Return NotFound()
            If comment Is Nothing Then r("Comments") = "" Else r("Comments") = comment
            changed = True
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Stores a thumbnail under the next id; an image not kept in the store goes to AppGlobals.AppDataFolder\Thumbs\&lt;id&gt;.dat
    ''' unless the thumbnail already names its file.</summary>
    Private Function AddThumb(ByRef thumb As ReportThumb, ByVal inStore As Boolean) As Boolean
        If Not Ready() Then Return False
        Try
            thumb.ReportEntryID = LastId(TThumbs) + 1
            If Not inStore Then
                If thumb.ImageFileName = "" AndAlso HasImage(thumb.pData) Then
                    thumb.ImageFileName = CStr(thumb.ReportEntryID) & ".dat"
                    IO.Directory.CreateDirectory(ThumbsFolder())
                    IO.File.WriteAllBytes(IO.Path.Combine(ThumbsFolder(), thumb.ImageFileName), thumb.pData)
                End If
                If thumb.ImageFileName <> "" Then thumb.pData = Nothing
            End If
            Dim r As DataRow = data.Tables(TThumbs).NewRow()
            WriteThumb(r, thumb)
            data.Tables(TThumbs).Rows.Add(r)
            changed = True
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Finds the thumbnail of entry key in a report (of that width unless width is 0); thumbId gets its id.</summary>
    Public Function FindThumb(ByVal key As String, ByVal width As Integer, ByVal reportId As Integer, ByRef thumbId As Integer,
                              ByVal fill As Boolean, ByRef result As ThumbResult) As Boolean
        If Not Ready() Then Return False
        Try
            For Each r As DataRow In Ordered(TThumbs)
                If Num(r, "ReportId") = reportId AndAlso SameKey(Txt(r, "EntryKey"), key) AndAlso (width = 0 OrElse Num(r, "Width") = width) Then
                    thumbId = Num(r, "Id")
                    Return True
                End If
            Next
            Return NotFound()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Fills the report grid (Thumb, File ID, File Ref, Date, File Type, Thumb Size, File Offset, TData1, TData2,
    ''' Comments, Vista Filemapping) with the thumbnails of a report; loadFailed tells that some image could not be loaded.</summary>
    Public Function FillReportGrid(ByVal reportId As Integer, ByRef loadFailed As Boolean, ByVal grid As DataGridView) As Boolean
        loadFailed = False
        If Not Ready() Then Return False
        Try
            grid.Rows.Clear()
            For Each r As DataRow In Ordered(TThumbs)
                If Num(r, "ReportId") <> reportId Then Continue For
                Dim t As ReportThumb = ReadThumb(r, True)
                Dim bytes() As Byte = t.pData
                If Not HasImage(bytes) AndAlso t.ImageFileName <> "" Then
                    Dim file As String = IO.Path.Combine(ThumbsFolder(), t.ImageFileName)
                    If IO.File.Exists(file) Then bytes = IO.File.ReadAllBytes(file) Else loadFailed = True
                End If
                Dim picture As Image = GridImage(bytes)
                If picture Is Nothing Then
                    picture = My.Resources.noimagew
                    If HasImage(bytes) Then loadFailed = True
                End If
                Dim entryDate As Object
                If t.LastModified <> Nothing Then entryDate = CObj(t.LastModified) Else entryDate = ""
                Dim thumbSize As String
                If t.pWidth > 0 AndAlso t.pHeight > 0 Then thumbSize = CStr(t.pWidth) & " x " & CStr(t.pHeight) Else thumbSize = ""
                Dim offset As String
                If t.fileSize > 0 Then offset = "0x" & Hex(t.fileSize) Else offset = ""
                Dim i As Integer = grid.Rows.Add(picture, t.EntryKeyHex, t.LastEntryName,
                    entryDate, t.LastEntryExt, thumbSize, offset, t.AsWIDstring, t.HeaderChecksumHex, t.Comments, t.VistaFilename)
                grid.Rows(i).Height = 76
                grid.Rows(i).Tag = t.ReportEntryID
            Next
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>The grid picture of image bytes, at most 64 pixels wide and high; the trial marker "need" gives its picture.</summary>
    Private Shared Function GridImage(ByVal bytes() As Byte) As Image
        If Not HasImage(bytes) Then Return Nothing
        If bytes.Length = 4 AndAlso System.Text.Encoding.ASCII.GetString(bytes) = "need" Then Return My.Resources.need
        Try
            Dim ms As New IO.MemoryStream(bytes)
            Try
                Dim img As Image = Image.FromStream(ms)
                Try
                    Dim w As Integer = img.Width, h As Integer = img.Height
                    If w > 64 OrElse h > 64 Then
                        If w > h Then
                            h = Math.Max(1, CInt(h / w * 64)) : w = 64
                        Else
                            w = Math.Max(1, CInt(w / h * 64)) : h = 64
                        End If
                    End If
                    Return New Bitmap(img, w, h)
                Finally
                    img.Dispose()
                End Try
            Finally
                ms.Dispose()
            End Try
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " File-name mappings "

    ''' <summary>The mapping header of the cache file whose MD5 is hash, or when hash is empty the header with that id.</summary>
    Public Function FindMappingHeader(ByVal hash As String, ByVal id As Integer, ByVal fill As Boolean, ByRef header As MappingHeader) As Boolean
        If Not Ready() Then Return False
        Try
            For Each r As DataRow In Ordered(TGenerals)
                Dim match As Boolean
                If hash = "" Then match = (Num(r, "Id") = id) Else match = SameKey(Txt(r, "SourceHash"), hash)
                If match Then
                    If fill Then
                        header.HeaderId = Num(r, "Id")
                        header.CacheFileHash = Txt(r, "SourceHash")
                        header.MapDate = Dat(r, "MapDate")
                        If r.IsNull("MapOADate") Then header.MapOADate = 0 Else header.MapOADate = CDbl(r("MapOADate"))
                        header.EntryCount = Num(r, "EntryCount")
                    End If
                    Return True
                End If
            Next
            Return NotFound()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    Public Function GetMappedEntryCount(ByVal hash As String, ByVal id As Integer, ByVal fill As Boolean, ByRef result As ParentResult) As Boolean
        Dim header As MappingHeader
        If Not FindMappingHeader(hash, id, True, header) Then Return False
        If fill Then result.MatchCount = header.EntryCount
        Return True
    End Function

    Public Function GetCacheFileInfo(ByVal hash As String, ByVal id As Integer, ByVal fill As Boolean, ByRef info As udtCacheFileInfo) As Boolean
        Dim header As MappingHeader
        If Not FindMappingHeader(hash, id, True, header) Then Return False
        If fill Then info.intCacheFileId = header.HeaderId
        Return True
    End Function

    ''' <summary>Highest mapping header id; -1 on error.</summary>
    Public Function GetLastMappingHeaderId() As Integer
        If Not Ready() Then Return -1
        Try
            Return LastId(TGenerals)
        Catch ex As Exception
            Failed(ex)
            Return -1
        End Try
    End Function

    ''' <summary>Highest mapping row id; -1 on error.</summary>
    Public Function GetLastMappingRowId() As Integer
        If Not Ready() Then Return -1
        Try
            Return LastId(TMappings)
        Catch ex As Exception
            Failed(ex)
            Return -1
        End Try
    End Function

    ''' <summary>Adds a mapping header under its id (header.ajq).</summary>
    Public Function AddMappingHeader(ByVal header As MappingHeader) As Boolean
        If Not Ready() Then Return False
        Try
            Dim r As DataRow = data.Tables(TGenerals).NewRow()
            r("Id") = header.HeaderId
            If header.CacheFileHash Is Nothing Then r("SourceHash") = "" Else r("SourceHash") = header.CacheFileHash
            r("MapDate") = header.MapDate
            r("MapOADate") = header.MapOADate
            r("EntryCount") = header.EntryCount
            data.Tables(TGenerals).Rows.Add(r)
            changed = True
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Deletes a mapping header and its rows (before the file is mapped again).</summary>
    Public Function DeleteMappingHeader(ByVal id As Integer) As Boolean
        If Not Ready() Then Return False
        Try
            Dim r As DataRow = data.Tables(TGenerals).Rows.Find(id)
            If r Is Nothing Then Return NotFound()
            For Each m As DataRow In Ordered(TMappings)
                If Num(m, "GeneralId") = id Then data.Tables(TMappings).Rows.Remove(m)
            Next
            data.Tables(TGenerals).Rows.Remove(r)
            changed = True
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Adds a mapping row under its id (row.aju).</summary>
    Public Function AddMappingRow(ByVal row As MappingRow) As Boolean
        If Not Ready() Then Return False
        Try
            Dim r As DataRow = data.Tables(TMappings).NewRow()
            r("Id") = row.RowId
            r("GeneralId") = row.ParentHeaderId
            If row.EntryKey Is Nothing Then r("EntryKey") = "" Else r("EntryKey") = row.EntryKey
            If row.MappedFileName Is Nothing Then r("FileName") = "" Else r("FileName") = row.MappedFileName
            data.Tables(TMappings).Rows.Add(r)
            changed = True
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Gives each thumbnail of the report the file name mapped to its entry key, from entries, or when entries
    ''' is empty from the stored rows of header headerId.</summary>
    Public Function ApplyFileMappings(ByVal report As ReportHeader, ByVal headerId As Integer, ByVal entries() As MappingRow) As Boolean
        If Not Ready() Then Return False
        Try
            Dim names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If entries IsNot Nothing AndAlso entries.Length > 0 Then
                For Each m As MappingRow In entries
                    If m.EntryKey <> "" AndAlso Not names.ContainsKey(m.EntryKey) Then names.Add(m.EntryKey, m.MappedFileName)
                Next
            Else
                For Each m As DataRow In Ordered(TMappings)
                    If Num(m, "GeneralId") = headerId AndAlso Not names.ContainsKey(Txt(m, "EntryKey")) Then names.Add(Txt(m, "EntryKey"), Txt(m, "FileName"))
                Next
            End If
            For Each t As DataRow In Ordered(TThumbs)
                If Num(t, "ReportId") = report.Id AndAlso names.ContainsKey(Txt(t, "EntryKey")) Then
                    Dim fileName As String = names(Txt(t, "EntryKey"))
                    If fileName Is Nothing Then t("VistaFilename") = "" Else t("VistaFilename") = fileName
                    changed = True
                End If
            Next
            Return True
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>The file name mapped to entry key under mapping header headerId.</summary>
    Public Function GetThumbFileName(ByVal headerId As Integer, ByVal key As String, ByRef fileName As String) As Boolean
        If Not Ready() Then Return False
        Try
            For Each m As DataRow In Ordered(TMappings)
                If Num(m, "GeneralId") = headerId AndAlso SameKey(Txt(m, "EntryKey"), key) Then
                    fileName = Txt(m, "FileName")
                    Return True
                End If
            Next
            Return NotFound()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

#End Region

#Region " Other names "

    Public Function OpenStore(ByVal key As String) As Boolean
        Return OpenDatabase(key)
    End Function
    Public Function CoreOpenReportTable(ByVal key As String) As Boolean
        Return OpenDatabase(key)
    End Function
    Public Function bOpenMDBconnect(ByVal key As String) As Boolean
        Return OpenDatabase(key)
    End Function
    Public Function OpenDB(ByVal key As String) As Boolean
        Return OpenDatabase(key)
    End Function
    Public Function CreateStore(ByVal key As String) As Boolean
        Return CoreCreateNewReportTable(key)
    End Function
    Public Sub CloseStore()
        CloseDatabase()
    End Sub
    Public Sub CoreCloseReportTable()
        CloseDatabase()
    End Sub
    Public Sub CloseMDBFile()
        CloseDatabase()
    End Sub
    Public Sub CloseCon()
        CloseDatabase()
    End Sub
    Public Sub Close()
        CloseDatabase()
    End Sub
    Public Function GetLastReportId() As Integer
        Return CoreGetLastReportID()
    End Function
    Public Function FindReport(ByVal key As String, ByVal id As Integer, ByVal fill As Boolean, ByRef report As ReportHeader) As Boolean
        Return FindSourceReport(key, id, fill, report)
    End Function
    Public Function AddReport(ByVal report As ReportHeader) As Boolean
        Return CoreAddNewReportRecord(report)
    End Function
    Public Function FindThumbInReport(ByVal key As String, ByVal width As Integer, ByVal reportId As Integer, ByRef thumbId As Integer,
                              ByVal fill As Boolean, ByRef result As ThumbLookupResult) As Boolean
        Return FindThumb(key, width, reportId, thumbId, fill, Nothing)
    End Function
    Public Function FindReportEntry(ByVal key As String, ByVal width As Integer, ByVal reportId As Integer, ByRef thumbId As Integer,
                                    ByVal fill As Boolean, ByRef result As udtReportRecord) As Boolean
        Return FindThumb(key, width, reportId, thumbId, fill, Nothing)
    End Function
    Public Function FindThumbOfWidth(ByVal key As String, ByVal width As Integer, ByVal reportId As Integer, ByRef thumbId As Integer,
                                       ByVal fill As Boolean, ByRef result As ThumbWidthResult) As Boolean
        Return FindThumb(key, width, reportId, thumbId, fill, Nothing)
    End Function

#End Region

End Class
End Namespace
