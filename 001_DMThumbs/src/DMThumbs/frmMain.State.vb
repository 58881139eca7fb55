' frmMain's state under one storage per concept. Each frmMain.N.vb used to declare its own field for
' the same state; those names now forward here to the field the open-file and start-up chains assign.
Namespace DMThumbs
Partial Public Class frmMain

    ''' <summary>Set on the first Activated, which then opens the file named on the command line.</summary>
    Private g_bStartup As Boolean = True
    ''' <summary>The form went through its first activation.</summary>
    Private stFromStart As Boolean
    ''' <summary>Map file names through the system's own mapping database (MapDatabasePath) before asking for one.</summary>
    Private UseSystemMapDatabase As Boolean
    ''' <summary>Path of the mapping database used by the map job (MapFilenames).</summary>
    Private MapDatabasePath As String

    ' The open file's stream (frmMain.OpenFile.vb opens it; PictureArraysInit closes it through CacheFS). Stored in p_Fs1.
    Private Property CurrentFileStream As System.IO.FileStream
        Get
            Return p_Fs1
        End Get
        Set(ByVal value As System.IO.FileStream)
            p_Fs1 = value
        End Set
    End Property
    Private Property _StreamCacheFile As System.IO.FileStream
        Get
            Return p_Fs1
        End Get
        Set(ByVal value As System.IO.FileStream)
            p_Fs1 = value
        End Set
    End Property
    Private Property siCacheFile As System.IO.FileStream
        Get
            Return p_Fs1
        End Get
        Set(ByVal value As System.IO.FileStream)
            p_Fs1 = value
        End Set
    End Property
    Private Property m_fsThumbs As System.IO.FileStream
        Get
            Return p_Fs1
        End Get
        Set(ByVal value As System.IO.FileStream)
            p_Fs1 = value
        End Set
    End Property
    Private Property CacheFS As System.IO.FileStream
        Get
            Return p_Fs1
        End Get
        Set(ByVal value As System.IO.FileStream)
            p_Fs1 = value
        End Set
    End Property
    Private Property FSVista As System.IO.FileStream
        Get
            Return p_Fs1
        End Get
        Set(ByVal value As System.IO.FileStream)
            p_Fs1 = value
        End Set
    End Property
    Private Property subThumbDb As System.IO.FileStream
        Get
            Return p_Fs1
        End Get
        Set(ByVal value As System.IO.FileStream)
            p_Fs1 = value
        End Set
    End Property
    ''' <summary>
    ''' The open file's stream; it belongs to the form and Dispose does not close it.
    ''' </summary>
    Private Property fs As System.IO.FileStream
        Get
            Return p_Fs1
        End Get
        Set(ByVal value As System.IO.FileStream)
            p_Fs1 = value
        End Set
    End Property

    ' The open file's full path. Stored in p_FullPath.
    Private Property CurrentFilePath As String
        Get
            Return p_FullPath
        End Get
        Set(ByVal value As String)
            p_FullPath = value
        End Set
    End Property
    Private Property piFilePath As String
        Get
            Return p_FullPath
        End Get
        Set(ByVal value As String)
            p_FullPath = value
        End Set
    End Property
    Private Property CacheFile As String
        Get
            Return p_FullPath
        End Get
        Set(ByVal value As String)
            p_FullPath = value
        End Set
    End Property
    Private Property OpenFilePath As String
        Get
            Return p_FullPath
        End Get
        Set(ByVal value As String)
            p_FullPath = value
        End Set
    End Property
    Private Property strCacheFilePath As String
        Get
            Return p_FullPath
        End Get
        Set(ByVal value As String)
            p_FullPath = value
        End Set
    End Property
    Private Property dbPath As String
        Get
            Return p_FullPath
        End Get
        Set(ByVal value As String)
            p_FullPath = value
        End Set
    End Property

    ' MD5 of the open file (MatchFileToReports): the key of its report and mapping rows in the store. Stored in p_MD5HashStr.
    Private Property CurrentFileHash As String
        Get
            Return p_MD5HashStr
        End Get
        Set(ByVal value As String)
            p_MD5HashStr = value
        End Set
    End Property

    ' True for an index or cache (CMMM) file read from its own stream, False for a Thumbs.db. Stored in p_IsCacheFile.
    Private Property IsThumbCacheFile As Boolean
        Get
            Return p_IsCacheFile
        End Get
        Set(ByVal value As Boolean)
            p_IsCacheFile = value
        End Set
    End Property
    Private Property pbCacheLoaded As Boolean
        Get
            Return p_IsCacheFile
        End Get
        Set(ByVal value As Boolean)
            p_IsCacheFile = value
        End Set
    End Property

    ' The index records (LoadIndexFile fills them). Stored in IndexRecords.
    Private ReadOnly Property patCacheThumbs As IndexRecord()
        Get
            Return IndexRecords
        End Get
    End Property
    Private ReadOnly Property DataOut As IndexRecord()
        Get
            Return IndexRecords
        End Get
    End Property
    ' The size cache entries (RdCacheInf fills them). Stored in _SizeCacheEntries.
    Private ReadOnly Property p_AryDEV As stuCacheDirs()
        Get
            Return _SizeCacheEntries
        End Get
    End Property
    Private Property CacheFileIndex As IndexRecord()
        Get
            Return IndexRecords
        End Get
        Set(ByVal value As IndexRecord())
            IndexRecords = value
        End Set
    End Property
    Private ReadOnly Property SdbIndex32 As IndexRecord()
        Get
            Return IndexRecords
        End Get
    End Property
    Private ReadOnly Property arrCacheList As IndexRecord()
        Get
            Return IndexRecords
        End Get
    End Property

    ' The size cache (CMMM) entries (RdCacheInf fills them). Stored in _SizeCacheEntries.
    Private Property CacheFileItems As stuCacheDirs()
        Get
            Return _SizeCacheEntries
        End Get
        Set(ByVal value As stuCacheDirs())
            _SizeCacheEntries = value
        End Set
    End Property
    Private ReadOnly Property SdbIndex As stuCacheDirs()
        Get
            Return _SizeCacheEntries
        End Get
    End Property
    Private ReadOnly Property arrSizeCacheEntries As stuCacheDirs()
        Get
            Return _SizeCacheEntries
        End Get
    End Property
    Private ReadOnly Property patDatabaseThumbs As stuCacheDirs()
        Get
            Return _SizeCacheEntries
        End Get
    End Property

    ' Entry count of the index file (LoadIndexFile). Stored in IndexEntryCount.
    Private Property p_NumDataOutRecords As Integer
        Get
            Return IndexEntryCount
        End Get
        Set(ByVal value As Integer)
            IndexEntryCount = value
        End Set
    End Property
    Private Property pnTotalCacheThumbs As Integer
        Get
            Return IndexEntryCount
        End Get
        Set(ByVal value As Integer)
            IndexEntryCount = value
        End Set
    End Property
    Private Property CacheFileIndexLen As Integer
        Get
            Return IndexEntryCount
        End Get
        Set(ByVal value As Integer)
            IndexEntryCount = value
        End Set
    End Property

    ' Entry count of the cache (CMMM) file (RdCacheInf). Stored in _nSizeCacheEntries.
    Private Property p_NumDelimetedRecords As Integer
        Get
            Return _nSizeCacheEntries
        End Get
        Set(ByVal value As Integer)
            _nSizeCacheEntries = value
        End Set
    End Property
    Private Property SizeCacheEntryCount As Integer
        Get
            Return _nSizeCacheEntries
        End Get
        Set(ByVal value As Integer)
            _nSizeCacheEntries = value
        End Set
    End Property
    Private Property pnTotalDatabaseThumbs As Integer
        Get
            Return _nSizeCacheEntries
        End Get
        Set(ByVal value As Integer)
            _nSizeCacheEntries = value
        End Set
    End Property
    ' The Thumbs.db rows (LoadThumbsDbFile fills them). Stored in ThumbsDbRows.
    Private ReadOnly Property _AllThumbsDbRows As ThumbsDbRow()
        Get
            Return ThumbsDbRows
        End Get
    End Property
    Private Property CacheFileItemsLoad As ThumbsDbRow()
        Get
            Return ThumbsDbRows
        End Get
        Set(ByVal value As ThumbsDbRow())
            ThumbsDbRows = value
        End Set
    End Property
    Private Property pnTotalFromTF As Integer
        Get
            Return ThumbsDbEntryCount
        End Get
        Set(ByVal value As Integer)
            ThumbsDbEntryCount = value
        End Set
    End Property

    ' Page count of the index file (CalculatePageCount). Stored in m_PageCount.
    Private Property IndexPageCount As Integer
        Get
            Return m_PageCount
        End Get
        Set(ByVal value As Integer)
            m_PageCount = value
        End Set
    End Property

    ' Page count of the cache (CMMM) file (CalculatePageCount2). Stored in m_PageCount2.
    Private Property SizeCachePageCount As Integer
        Get
            Return m_PageCount2
        End Get
        Set(ByVal value As Integer)
            m_PageCount2 = value
        End Set
    End Property
    Private Property _MaxThumbsPageNumber As Integer
        Get
            Return m_PageCount2
        End Get
        Set(ByVal value As Integer)
            m_PageCount2 = value
        End Set
    End Property

    ' Page count of the Thumbs.db (CalculatePageCount3). Stored in m_CachePageCount.
    Private Property ThumbsDbPageCount As Integer
        Get
            Return m_CachePageCount
        End Get
        Set(ByVal value As Integer)
            m_CachePageCount = value
        End Set
    End Property

    ' The index file's 32-pixel companion exists (LoadIndexFile). Stored in HasThumbs32File.
    Private Property pbLoadFromT32 As Boolean
        Get
            Return HasThumbs32File
        End Get
        Set(ByVal value As Boolean)
            HasThumbs32File = value
        End Set
    End Property

    ' The index file's 96-pixel companion exists (LoadIndexFile). Stored in HasThumbs96File.
    Private Property pbLoadFromT96 As Boolean
        Get
            Return HasThumbs96File
        End Get
        Set(ByVal value As Boolean)
            HasThumbs96File = value
        End Set
    End Property

    ' The index file's 256-pixel companion exists (LoadIndexFile). Stored in HasThumbs256File.
    Private Property pbLoadFromT256 As Boolean
        Get
            Return HasThumbs256File
        End Get
        Set(ByVal value As Boolean)
            HasThumbs256File = value
        End Set
    End Property

    ' The index file's 1024-pixel companion exists (LoadIndexFile). Stored in HasThumbs1024File.
    Private Property pbLoadFromT1024 As Boolean
        Get
            Return HasThumbs1024File
        End Get
        Set(ByVal value As Boolean)
            HasThumbs1024File = value
        End Set
    End Property

    ' Trial: entries after this index are listed without their thumbnail (set by the readers). Stored in _ntNoThumb.
    Private Property bgu As Integer
        Get
            Return _ntNoThumb
        End Get
        Set(ByVal value As Integer)
            _ntNoThumb = value
        End Set
    End Property
    Private Property pnPadding As Integer
        Get
            Return _ntNoThumb
        End Get
        Set(ByVal value As Integer)
            _ntNoThumb = value
        End Set
    End Property

    ' The user declined to go on with a damaged index (LoadIndexFile); OpenImageDatabase then stops. Stored in IndexLoadDeclined.
    Private Property p_cmdCancel As Boolean
        Get
            Return IndexLoadDeclined
        End Get
        Set(ByVal value As Boolean)
            IndexLoadDeclined = value
        End Set
    End Property

    ' The Thumbs.db entry names were tens and RenumberEntries renumbered them; the thumbnail readers then accept the bitmap layout. Stored in EntriesNumberedInTens.
    Friend Property cdtb As Boolean
        Get
            Return EntriesNumberedInTens
        End Get
        Set(ByVal value As Boolean)
            EntriesNumberedInTens = value
        End Set
    End Property

    ' Zoom factor of the preview. Stored in zoomValue.
    Private Property ZoomFactor As Double
        Get
            Return zoomValue
        End Get
        Set(ByVal value As Double)
            zoomValue = value
        End Set
    End Property
    ''' <summary>
    ''' Scale factor applied to the source size. For example, 0.5 on an 800x600 source gives a
    ''' 400x300 preview bitmap.
    ''' </summary>
    Private Property dZoomLevel As Double
        Get
            Return zoomValue
        End Get
        Set(ByVal value As Double)
            zoomValue = value
        End Set
    End Property
    Private Property dblZoom As Double
        Get
            Return zoomValue
        End Get
        Set(ByVal value As Double)
            zoomValue = value
        End Set
    End Property

    ' The preview is larger than its panel and scrolls. Stored in scrollbarsNeeded.
    Private Property PreviewScrolls As Boolean
        Get
            Return scrollbarsNeeded
        End Get
        Set(ByVal value As Boolean)
            scrollbarsNeeded = value
        End Set
    End Property

    ' The thumbnail handler is selecting the matching details row. Stored in IsSelectingItem.
    Private Property SelectingDetailsRow As Boolean
        Get
            Return IsSelectingItem
        End Get
        Set(ByVal value As Boolean)
            IsSelectingItem = value
        End Set
    End Property
    Private Property bolCaseOpen As Boolean
        Get
            Return ReportStoreAvailable
        End Get
        Set(ByVal value As Boolean)
            ReportStoreAvailable = value
        End Set
    End Property
    Private Property DatabaseIsOpen As Boolean
        Get
            Return ReportStoreAvailable
        End Get
        Set(ByVal value As Boolean)
            ReportStoreAvailable = value
        End Set
    End Property

    ' The shown report was edited and not saved. Stored in R_FileWasUpdated.
    Private Property ReportChanged As Boolean
        Get
            Return R_FileWasUpdated
        End Get
        Set(ByVal value As Boolean)
            R_FileWasUpdated = value
        End Set
    End Property
    Private Property g_bUpdate As Boolean
        Get
            Return R_FileWasUpdated
        End Get
        Set(ByVal value As Boolean)
            R_FileWasUpdated = value
        End Set
    End Property

    ' The report fields are being filled from the selected report (edits are not changes). Stored in IsLoadingReport.
    Private Property R_Restoring As Boolean
        Get
            Return IsLoadingReport
        End Get
        Set(ByVal value As Boolean)
            IsLoadingReport = value
        End Set
    End Property

    ' The open file's records under the names Add to Report reads them by: index (IndexRecords), size cache (_SizeCacheEntries), Thumbs.db (ThumbsDbRows).
    Private ReadOnly Property listOfIDXEntries As IndexRecord()
        Get
            Return IndexRecords
        End Get
    End Property
    Private ReadOnly Property listOfDBEntries As stuCacheDirs()
        Get
            Return _SizeCacheEntries
        End Get
    End Property
    Private ReadOnly Property listOfThumbsDBEntries As ThumbsDbRow()
        Get
            Return ThumbsDbRows
        End Get
    End Property

    ' Source of a new report: the open file (ThumbsFile) while one is loaded; its thumbnail count is the details list's.
    Private ReadOnly Property R_ReportSourceLocation As ReportLocation
        Get
            If p_FullPath <> "" Then Return ReportLocation.ThumbsFile
            Return ReportLocation.NoLocation
        End Get
    End Property
    Private ReadOnly Property R_ReportThumbCount As Integer
        Get
            Return lvwCacheDetails.Items.Count
        End Get
    End Property

    ' Row of the last selected report. Stored in LastReportIndex.
    Private Property R_LastSelectedReportRow As Integer
        Get
            Return LastReportIndex
        End Get
        Set(ByVal value As Integer)
            LastReportIndex = value
        End Set
    End Property

    ' Licence state handed over by LicState before the form shows. Stored in bgp.
    Private Property g_LicState As Boolean
        Get
            Return bgp
        End Get
        Set(ByVal value As Boolean)
            bgp = value
        End Set
    End Property

    ' The kind of the open file is kept in p_MyPicHeader (set by OpenImageDatabase, refined by the cache
    ' file reader from its header). Each island reads it through its own enum; a kind the enum has no
    ' member for reads as the enum's empty value.
    Private Property FileKind As OpenFileKind
        Get
            Select Case p_MyPicHeader
                Case MyPicHeader.IndexFile : Return OpenFileKind.CacheIndex
                Case MyPicHeader.Cache32 : Return OpenFileKind.Thumbs32
                Case MyPicHeader.Cache96 : Return OpenFileKind.Thumbs96
                Case MyPicHeader.Cache256 : Return OpenFileKind.Thumbs256
                Case MyPicHeader.Cache1024 : Return OpenFileKind.Thumbs1024
                Case MyPicHeader.CompoundFile : Return OpenFileKind.ThumbsDb
                Case MyPicHeader.SizeCache : Return OpenFileKind.OtherSizeCache
            End Select
            Return Nothing
        End Get
        Set(ByVal value As OpenFileKind)
            Select Case value
                Case OpenFileKind.CacheIndex : p_MyPicHeader = MyPicHeader.IndexFile
                Case OpenFileKind.Thumbs32 : p_MyPicHeader = MyPicHeader.Cache32
                Case OpenFileKind.Thumbs96 : p_MyPicHeader = MyPicHeader.Cache96
                Case OpenFileKind.Thumbs256 : p_MyPicHeader = MyPicHeader.Cache256
                Case OpenFileKind.Thumbs1024 : p_MyPicHeader = MyPicHeader.Cache1024
                Case OpenFileKind.ThumbsDb : p_MyPicHeader = MyPicHeader.CompoundFile
                Case OpenFileKind.OtherSizeCache : p_MyPicHeader = MyPicHeader.SizeCache
            End Select
        End Set
    End Property
    Private Property _CacheThumbType As enuDbThumbType
        Get
            Select Case p_MyPicHeader
                Case MyPicHeader.Cache32 : Return enuDbThumbType.DbThumb32X32
                Case MyPicHeader.Cache96 : Return enuDbThumbType.DbThumb96X96
                Case MyPicHeader.Cache256 : Return enuDbThumbType.DbThumb256X256
                Case MyPicHeader.Cache1024 : Return enuDbThumbType.DbThumb1024X1024
                Case MyPicHeader.SizeCache : Return enuDbThumbType.NoThumbType
            End Select
            Return enuDbThumbType.NoThumbType
        End Get
        Set(ByVal value As enuDbThumbType)
            Select Case value
                Case enuDbThumbType.DbThumb32X32 : p_MyPicHeader = MyPicHeader.Cache32
                Case enuDbThumbType.DbThumb96X96 : p_MyPicHeader = MyPicHeader.Cache96
                Case enuDbThumbType.DbThumb256X256 : p_MyPicHeader = MyPicHeader.Cache256
                Case enuDbThumbType.DbThumb1024X1024 : p_MyPicHeader = MyPicHeader.Cache1024
                Case enuDbThumbType.NoThumbType : p_MyPicHeader = MyPicHeader.SizeCache
            End Select
        End Set
    End Property
    Private ReadOnly Property ptoAddInfo As frmMain.udtOpenInfo
        Get
            Select Case p_MyPicHeader
                Case MyPicHeader.IndexFile : Return udtOpenInfo.FromIndex
                Case MyPicHeader.Cache32 : Return udtOpenInfo.From32
                Case MyPicHeader.Cache96 : Return udtOpenInfo.From96
                Case MyPicHeader.Cache256 : Return udtOpenInfo.From256
                Case MyPicHeader.Cache1024 : Return udtOpenInfo.From1024
            End Select
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property SourceCacheLoadState As enuSourceCache
        Get
            Select Case p_MyPicHeader
                Case MyPicHeader.IndexFile : Return enuSourceCache.slCacheFile
                Case MyPicHeader.CompoundFile : Return enuSourceCache.slImageFiles
            End Select
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property ThumbType As CacheFileType
        Get
            Select Case p_MyPicHeader
                Case MyPicHeader.IndexFile : Return CacheFileType.VistaIndex
            End Select
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property udtReadingMode As enuReadingMode
        Get
            Select Case p_MyPicHeader
                Case MyPicHeader.IndexFile : Return enuReadingMode.Details
                Case MyPicHeader.CompoundFile : Return enuReadingMode.Thumbnail
                Case MyPicHeader.SizeCache : Return enuReadingMode.Recovered
            End Select
            Return Nothing
        End Get
    End Property
    Private ReadOnly Property OpenListSource As ListSource
        Get
            Select Case p_MyPicHeader
                Case MyPicHeader.IndexFile : Return ListSource.ThumbCache
                Case MyPicHeader.CompoundFile : Return ListSource.ThumbsDB
            End Select
            Return Nothing
        End Get
    End Property
End Class
End Namespace
