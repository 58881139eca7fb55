Namespace DMThumbs

#Region "Thumbcache index records (IMMM)"
''' <summary>FILETIME halves (low, high) of an index record; each copy of the reader names the halves its own way.</summary>
Public Structure EntryFileTime
    Public LowPart As UInteger
    Public HighPart As UInteger

    Public Property dwLowDateTime As UInteger
        Get
            Return LowPart
        End Get
        Set(ByVal value As UInteger)
            LowPart = value
        End Set
    End Property

    Public Property dwHighDateTime As UInteger
        Get
            Return HighPart
        End Get
        Set(ByVal value As UInteger)
            HighPart = value
        End Set
    End Property

    Public Property LowDateTime As UInteger
        Get
            Return LowPart
        End Get
        Set(ByVal value As UInteger)
            LowPart = value
        End Set
    End Property

    Public Property HighDateTime As UInteger
        Get
            Return HighPart
        End Get
        Set(ByVal value As UInteger)
            HighPart = value
        End Set
    End Property

    Public Property lastModifiedLow As UInteger
        Get
            Return LowPart
        End Get
        Set(ByVal value As UInteger)
            LowPart = value
        End Set
    End Property

    Public Property lastModifiedHigh As UInteger
        Get
            Return HighPart
        End Get
        Set(ByVal value As UInteger)
            HighPart = value
        End Set
    End Property
End Structure

''' <summary>Index file record: hash, FILETIME, flags, offsets into the 32/96/256/1024 files (&amp;H7FFFFFFF = none).</summary>
Public Structure IndexRecord
    Public PathHash As ULong
    Public WriteTime As EntryFileTime
    Public Flags As Integer
    Public Offset32 As Integer
    Public Offset96 As Integer
    Public Offset256 As Integer
    Public Offset1024 As Integer

    ''' <summary>Key and positions in the 32/96/256/1024 files under the names the index page builder reads them by.</summary>
    Public ReadOnly Property lKey As ULong
        Get
            Return PathHash
        End Get
    End Property
    Public ReadOnly Property lT032Pos As Integer
        Get
            Return Offset32
        End Get
    End Property
    Public ReadOnly Property lT096Pos As Integer
        Get
            Return Offset96
        End Get
    End Property
    Public ReadOnly Property lT256Pos As Integer
        Get
            Return Offset256
        End Get
    End Property
    Public ReadOnly Property lT1024Pos As Integer
        Get
            Return Offset1024
        End Get
    End Property
    ''' <summary>The key under the name the report colouring of MatchFileToReports reads it by (DataOut).</summary>
    Public ReadOnly Property CachePlacement As ULong
        Get
            Return PathHash
        End Get
    End Property

    ''' <summary>The same record under the names the 96 (CacheFileIndex), 32 (SdbIndex32) and 256/1024 (arrCacheList) previews read it by.</summary>
    Public ReadOnly Property itemIndex As ULong
        Get
            Return PathHash
        End Get
    End Property
    Public ReadOnly Property MSTimestamp As EntryFileTime
        Get
            Return WriteTime
        End Get
    End Property
    Public ReadOnly Property Dat32Offset As Integer
        Get
            Return Offset32
        End Get
    End Property
    Public ReadOnly Property Dat96Offset As Integer
        Get
            Return Offset96
        End Get
    End Property
    Public ReadOnly Property Dat256Offset As Integer
        Get
            Return Offset256
        End Get
    End Property
    Public ReadOnly Property Dat1024Offset As Integer
        Get
            Return Offset1024
        End Get
    End Property
    Public ReadOnly Property EntryHash As ULong
        Get
            Return PathHash
        End Get
    End Property
    Public ReadOnly Property LastModified As EntryFileTime
        Get
            Return WriteTime
        End Get
    End Property
    Public ReadOnly Property CacheOffset As Integer
        Get
            Return Offset32
        End Get
    End Property
    Public ReadOnly Property intPathHash As ULong
        Get
            Return PathHash
        End Get
    End Property
    Public ReadOnly Property udtFileWriteTime As EntryFileTime
        Get
            Return WriteTime
        End Get
    End Property
    Public ReadOnly Property intCache256Offset As Integer
        Get
            Return Offset256
        End Get
    End Property
    Public ReadOnly Property intCache1024Offset As Integer
        Get
            Return Offset1024
        End Get
    End Property
    ''' <summary>The key and offsets under the names Add to Report reads them by (listOfIDXEntries; LastModified above).</summary>
    Public ReadOnly Property thumbFilePathHashVal As ULong
        Get
            Return PathHash
        End Get
    End Property
    Public ReadOnly Property thumbs32offset As Integer
        Get
            Return Offset32
        End Get
    End Property
    Public ReadOnly Property thumbs96offset As Integer
        Get
            Return Offset96
        End Get
    End Property
    Public ReadOnly Property thumbs256offset As Integer
        Get
            Return Offset256
        End Get
    End Property
    Public ReadOnly Property thumbs1024offset As Integer
        Get
            Return Offset1024
        End Get
    End Property
End Structure
#End Region

#Region "Size cache entry headers (CMMM)"
''' <summary>Size cache entry: hash, identifier, data size (&gt; 0: has an image), data offset, extension and the two checksums.</summary>
Public Structure stuCacheDirs
    Public Hash As ULong
    Public DataLength As Integer
    Public Identifier As String
    Public DataStart As Integer
    Public Extension As String
    Public DataChecksum As ULong
    Public HeaderChecksum As ULong

    ''' <summary>The key under the name the report colouring of MatchFileToReports reads it by (p_AryDEV).</summary>
    Public ReadOnly Property CachePlacement As ULong
        Get
            Return Hash
        End Get
    End Property
    ''' <summary>The same entry under the names the 96 (CacheFileItems), 32 (SdbIndex), 256/1024 (arrSizeCacheEntries) previews and the selection details (patDatabaseThumbs) read it by.</summary>
    Public ReadOnly Property itemIndex As ULong
        Get
            Return Hash
        End Get
    End Property
    Public ReadOnly Property Filetype As String
        Get
            Return Extension
        End Get
    End Property
    Public ReadOnly Property EntryIdentifier As String
        Get
            Return Identifier
        End Get
    End Property
    Public ReadOnly Property EntryDataChecksum As ULong
        Get
            Return DataChecksum
        End Get
    End Property
    Public ReadOnly Property EntryHeaderChecksum As ULong
        Get
            Return HeaderChecksum
        End Get
    End Property
    Public ReadOnly Property ThumbOffset As Integer
        Get
            Return DataStart
        End Get
    End Property
    Public ReadOnly Property ThumbSize As Integer
        Get
            Return DataLength
        End Get
    End Property
    Public ReadOnly Property FileName As String
        Get
            Return Identifier
        End Get
    End Property
    Public ReadOnly Property DataOffset As Integer
        Get
            Return DataStart
        End Get
    End Property
    Public ReadOnly Property DataSize As Integer
        Get
            Return DataLength
        End Get
    End Property
    Public ReadOnly Property chrDataType As String
        Get
            Return Extension
        End Get
    End Property
    Public ReadOnly Property intDataOffset As Integer
        Get
            Return DataStart
        End Get
    End Property
    Public ReadOnly Property intDataSize As Integer
        Get
            Return DataLength
        End Get
    End Property
    Public ReadOnly Property intDataChecksum As ULong
        Get
            Return DataChecksum
        End Get
    End Property
    Public ReadOnly Property intHeaderChecksum As ULong
        Get
            Return HeaderChecksum
        End Get
    End Property
    Public ReadOnly Property sExtension As String
        Get
            Return Extension
        End Get
    End Property
    Public ReadOnly Property lDataChecksum As ULong
        Get
            Return DataChecksum
        End Get
    End Property
    Public ReadOnly Property lHeaderChecksum As ULong
        Get
            Return HeaderChecksum
        End Get
    End Property
    ''' <summary>The entry under the names Add to Report reads it by (listOfDBEntries).</summary>
    Public ReadOnly Property PathHashKey As ULong
        Get
            Return Hash
        End Get
    End Property
    Public ReadOnly Property aFileName As String
        Get
            Return Identifier
        End Get
    End Property
    Public ReadOnly Property aExtension As String
        Get
            Return Extension
        End Get
    End Property
    Public ReadOnly Property Filesize As Integer
        Get
            Return DataLength
        End Get
    End Property
    Public ReadOnly Property offsetofFile As Integer
        Get
            Return DataStart
        End Get
    End Property
    Public ReadOnly Property aDataChecksum As ULong
        Get
            Return DataChecksum
        End Get
    End Property
    Public ReadOnly Property aHeaderChecksum As ULong
        Get
            Return HeaderChecksum
        End Get
    End Property
    Public ReadOnly Property chrIdentifier As String
        Get
            Return Identifier
        End Get
    End Property
    Public ReadOnly Property lKey As ULong
        Get
            Return Hash
        End Get
    End Property
    Public ReadOnly Property sFilename As String
        Get
            Return Identifier
        End Get
    End Property
    Public ReadOnly Property lDataLen As Integer
        Get
            Return DataLength
        End Get
    End Property
    Public ReadOnly Property lDataAddress As Integer
        Get
            Return DataStart
        End Get
    End Property
End Structure

''' <summary>Size cache entry as GetNewCacheInfo fills it.</summary>
Public Structure CacheThumbsInfo
    Public lngEntryHash As ULong
    Public strExtension As String
    Public strIdentifier As String
    Public lngDataSize As Integer
    Public lngReserved As Integer
    Public lngDataOffset As Integer
    Public lngDataChecksum As ULong
    Public lngHeaderChecksum As ULong
End Structure

#End Region

#Region "Thumbs.db listing rows"
''' <summary>Thumbs.db row: name, catalog time, start sector, size, created, modified.</summary>
Public Structure ThumbsDbRow
    Public ItemName As String
    Public CatalogTime As Date
    Public StreamStart As Integer
    Public StreamLength As Integer
    Public CreatedDate As Date
    Public ModifiedDate As Date

    ''' <summary>Data size and name under the names the Thumbs.db page builder reads them by.</summary>
    Public ReadOnly Property DataSize As Integer
        Get
            Return StreamLength
        End Get
    End Property
    Public ReadOnly Property sNameInTag As String
        Get
            Return ItemName
        End Get
    End Property

    ''' <summary>Name, catalog time and dates under the names the preview (CacheFileItemsLoad) reads them by.</summary>
    Public ReadOnly Property FileName As String
        Get
            Return ItemName
        End Get
    End Property
    Public ReadOnly Property FileDate As Date
        Get
            Return CatalogTime
        End Get
    End Property
    Public ReadOnly Property DateCreated As Date
        Get
            Return CreatedDate
        End Get
    End Property
    Public ReadOnly Property DateModified As Date
        Get
            Return ModifiedDate
        End Get
    End Property
    ''' <summary>Name and catalog time under the names Add to Report reads them by (listOfThumbsDBEntries).</summary>
    Public ReadOnly Property ThumbName As String
        Get
            Return ItemName
        End Get
    End Property
    Public ReadOnly Property ThumbDateTime As Date
        Get
            Return CatalogTime
        End Get
    End Property
End Structure

''' <summary>Thumbs.db image row.</summary>
Public Structure sImageInfo
    Public dLastWrite As Date
End Structure
#End Region

#Region "Enums"
Public Enum enuSourceCache
    slCacheFile = 1
    slImageFiles
End Enum

Public Enum CacheFileType
    VistaIndex = 1
End Enum

Public Enum enuReadingMode
    Details = 1
    Thumbnail
    Recovered
End Enum

Public Enum ReportLocation
    NoLocation = 0
    ThumbsFile
    RecursiveSearch
End Enum

Public Enum ListSource
    ThumbCache = 1
    ThumbsDB
End Enum

''' <summary>Size of a size cache file, from byte 8 of its CMMM header (0..3).</summary>
Public Enum enuDbThumbType
    DbThumb32X32 = 1
    DbThumb96X96
    DbThumb256X256
    DbThumb1024X1024
    NoThumbType
End Enum

''' <summary>Kind of the opened file.</summary>
Public Enum MyPicHeader
    Cache32 = 1
    Cache256
    CompoundFile
    SizeCache
    IndexFile
    Cache96
    mp6
    Cache1024
End Enum

Public Enum SdbEntryType
    Vista = 1
End Enum
#End Region

#Region "Records of global variables"
''' <summary>
''' Metadata of the shown thumbnail for Add to Report. The viewers fill it under their own member names;
''' the fields carry the 32-pixel viewer's names, the others forward.
''' </summary>
Public Class ExportRecord
    Public EntryType As SdbEntryType
    Public SourceFile As String
    Public ModifiedDate As Date
    Public ModifiedOADate As Double
    Public EntryHash As String
    Public FileName As String
    Public Extension As String
    Public ThumbWidth As Short
    Public ThumbHeight As Short
    Public ThumbData() As Byte
    Public DataSize As Integer
    Public DataOffset As Integer
    Public DataChecksum As String
    Public HeaderChecksum As String
    Public ThumbFileName As String
    Public CaseId As Integer
    Public ReportThumbId As Integer

    Public Property ImportDateLong As Date
        Get
            Return ModifiedDate
        End Get
        Set(ByVal value As Date)
            ModifiedDate = value
        End Set
    End Property

    Public Property dtFileWriteTime As Date
        Get
            Return ModifiedDate
        End Get
        Set(ByVal value As Date)
            ModifiedDate = value
        End Set
    End Property

    Public Property ImportDateValue As Double
        Get
            Return ModifiedOADate
        End Get
        Set(ByVal value As Double)
            ModifiedOADate = value
        End Set
    End Property

    Public Property dblFileWriteTime As Double
        Get
            Return ModifiedOADate
        End Get
        Set(ByVal value As Double)
            ModifiedOADate = value
        End Set
    End Property

    Public Property ImportCacheFileIndex As String
        Get
            Return EntryHash
        End Get
        Set(ByVal value As String)
            EntryHash = value
        End Set
    End Property

    Public Property ImportPath As String
        Get
            Return FileName
        End Get
        Set(ByVal value As String)
            FileName = value
        End Set
    End Property

    Public Property ImportFileType As String
        Get
            Return Extension
        End Get
        Set(ByVal value As String)
            Extension = value
        End Set
    End Property

    Public Property chrThumbType As String
        Get
            Return Extension
        End Get
        Set(ByVal value As String)
            Extension = value
        End Set
    End Property

    Public Property ImportPictureChunkWidth As Short
        Get
            Return ThumbWidth
        End Get
        Set(ByVal value As Short)
            ThumbWidth = value
        End Set
    End Property

    Public Property shtThumbWidth As Short
        Get
            Return ThumbWidth
        End Get
        Set(ByVal value As Short)
            ThumbWidth = value
        End Set
    End Property

    Public Property ImportPictureChunkHeight As Short
        Get
            Return ThumbHeight
        End Get
        Set(ByVal value As Short)
            ThumbHeight = value
        End Set
    End Property

    Public Property shtThumbHeight As Short
        Get
            Return ThumbHeight
        End Get
        Set(ByVal value As Short)
            ThumbHeight = value
        End Set
    End Property

    Public Property ImportPictureChunkBytes As Byte()
        Get
            Return ThumbData
        End Get
        Set(ByVal value As Byte())
            ThumbData = value
        End Set
    End Property

    Public Property bytThumbData As Byte()
        Get
            Return ThumbData
        End Get
        Set(ByVal value As Byte())
            ThumbData = value
        End Set
    End Property

    Public Property ImportThumbOffset As Integer
        Get
            Return DataOffset
        End Get
        Set(ByVal value As Integer)
            DataOffset = value
        End Set
    End Property

    Public Property intThumbDataSize As Integer
        Get
            Return DataSize
        End Get
        Set(ByVal value As Integer)
            DataSize = value
        End Set
    End Property

    Public Property intCaseId As Integer
        Get
            Return CaseId
        End Get
        Set(ByVal value As Integer)
            CaseId = value
        End Set
    End Property
End Class

''' <summary>Header record of the current thumbnail (only reset).</summary>
Public Structure CacheView
    Public ImageBytes() As Byte
End Structure

''' <summary>Demo report row.</summary>
Public Structure DemoReport
    Public DemoReportRowNumber As Integer
End Structure
#End Region

#Region "Delegates"
Public Delegate Sub ReportsCallback(ByVal reports() As ReportStore.ReportListItem)
Public Delegate Sub VoidCallback()
Public Delegate Sub InvokeDelegate()
Public Delegate Sub DelegateNoArgs()
Public Delegate Sub SelectFirstThumb()
Public Delegate Sub DelegateAddlstParentFilesResults(ByVal s As String)
#End Region

#Region "frmMain nested types"
Partial Class frmMain
    ''' <summary>Kind of the loaded file.</summary>
    Public Enum OpenFileKind
        CacheIndex = 1
        Thumbs32
        Thumbs96
        Thumbs256
        Thumbs1024
        ThumbsDb
        OtherSizeCache
    End Enum

    Public Enum udtOpenInfo
        FromIndex = 1
        From32
        From96
        From256
        From1024
    End Enum
End Class
#End Region

End Namespace
