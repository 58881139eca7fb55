Namespace DMThumbs

''' <summary>Compound-file (Thumbs.db) header values: sector and mini-sector sizes, mini-stream cutoff, table positions.</summary>
Public Structure CompoundHeader
    Public lSectorSize As Integer
    Public lMiniBlockSize As Integer
    Public lMiniStreamCutoff As Integer
    Public lFatSectors As Integer
    Public lDirStart As Integer
    Public lMiniFatStart As Integer
    Public lExtStart As Integer
    Public lExtSectors As Integer

    Public ReadOnly Property SectorSize As Integer
        Get
            Return lSectorSize
        End Get
    End Property
End Structure

''' <summary>Compound-file directory entry (EntryType: 0 empty, 2 stream, 5 root).</summary>
Public Structure CompoundDirEntry
    Public EntryName As String
    Public EntryType As Integer
    Public IsUnused As Boolean
    Public lStartSector As Integer
    Public lStreamSize As Integer
    Public CreatedTime As Date
    Public ModifiedTime As Date

    Public ReadOnly Property StartSector As Integer
        Get
            Return lStartSector
        End Get
    End Property

    Public ReadOnly Property FirstSector As Integer
        Get
            Return lStartSector
        End Get
    End Property

    Public ReadOnly Property StreamSize As Integer
        Get
            Return lStreamSize
        End Get
    End Property

    Public ReadOnly Property StreamByteCount As Integer
        Get
            Return lStreamSize
        End Get
    End Property
End Structure

''' <summary>Thumbs.db catalog row: item number, file name, time.</summary>
Public Structure CatalogRow
    Public ItemNumber As Integer
    Public ItemFileName As String
    Public ItemTime As Date
End Structure

Partial Module AppGlobals

    Public gCacheHeader As CompoundHeader
    ''' <summary>Sector allocation table (FAT).</summary>
    Public SectorTable() As Integer
    ''' <summary>Directory entries in directory order; slot 0 is the root.</summary>
    Public DirectorySlots() As CompoundDirEntry
    ''' <summary>Number of directory slots read.</summary>
    Public DirectoryEntryCount As Integer
    ''' <summary>Catalog rows and their number.</summary>
    Public CatalogEntries() As CatalogRow
    Public CatalogEntryCount As Integer
    ''' <summary>Master allocation table: the sectors that hold the FAT.</summary>
    Public MasterSectorTable() As Integer
    ''' <summary>Mini-sector allocation table.</summary>
    Public MiniSectorTable() As Integer
    ''' <summary>Sectors of the extended master table.</summary>
    Public ExtMasterSectors() As Integer

    Public ReadOnly Property CompoundFileHeader As CompoundHeader
        Get
            Return gCacheHeader
        End Get
    End Property

    Public Property DirectoryEntries As CompoundDirEntry()
        Get
            Return DirectorySlots
        End Get
        Set(ByVal value As CompoundDirEntry())
            DirectorySlots = value
        End Set
    End Property

    Public ReadOnly Property g_uDB As CompoundDirEntry()
        Get
            Return DirectorySlots
        End Get
    End Property

    ''' <summary>Reads the header into gCacheHeader and its 109 master-table entries into MasterSectorTable.</summary>
    Public Function ReadHeader(ByVal fs As System.IO.Stream) As Boolean
        Dim h(511) As Byte
        If Not CfRead(fs, 0, h, 0, 512) Then Return False
        If BitConverter.ToUInt64(h, 0) <> &HE11AB1A1E011CFD0UL Then Return False
        Dim shift As Integer = BitConverter.ToUInt16(h, 30)
        Dim miniShift As Integer = BitConverter.ToUInt16(h, 32)
        If shift < 7 OrElse shift > 16 OrElse miniShift >= shift Then Return False

        With gCacheHeader
            .lSectorSize = 1 << shift
            .lMiniBlockSize = 1 << miniShift
            .lFatSectors = BitConverter.ToInt32(h, 44)
            .lDirStart = BitConverter.ToInt32(h, 48)
            .lMiniStreamCutoff = BitConverter.ToInt32(h, 56)
            .lMiniFatStart = BitConverter.ToInt32(h, 60)
            .lExtStart = BitConverter.ToInt32(h, 68)
            .lExtSectors = BitConverter.ToInt32(h, 72)
        End With
        If gCacheHeader.lFatSectors < 1 Then Return False

        ReDim MasterSectorTable(Math.Min(gCacheHeader.lFatSectors, 109) - 1)
        For i As Integer = 0 To UBound(MasterSectorTable)
            MasterSectorTable(i) = BitConverter.ToInt32(h, 76 + 4 * i)
        Next
        ExtMasterSectors = New Integer(-1) {}
        Return True
    End Function

    ''' <summary>Reads the FAT sectors that the header lists into SectorTable.</summary>
    Public Function ReadAllocationTable(ByVal fs As System.IO.Stream) As Boolean
        SectorTable = New Integer(-1) {}
        If MasterSectorTable Is Nothing OrElse MasterSectorTable.Length = 0 Then Return False
        Return CfReadFat(fs, 0)
    End Function

    ''' <summary>Follows the extended master table and appends the FAT sectors it lists to SectorTable.</summary>
    Public Function ReadExtendedTable(ByVal fs As System.IO.Stream) As Boolean
        Dim first As Integer = MasterSectorTable.Length
        Dim size As Integer = gCacheHeader.lSectorSize
        Dim buf(size - 1) As Byte
        Dim master As New List(Of Integer)(MasterSectorTable)
        Dim ext As New List(Of Integer)
        Dim sector As Integer = gCacheHeader.lExtStart

        Do While sector >= 0 AndAlso ext.Count < gCacheHeader.lExtSectors AndAlso master.Count < gCacheHeader.lFatSectors
            If Not CfReadSector(fs, sector, buf) Then Return False
            ext.Add(sector)
            For i As Integer = 0 To size \ 4 - 2
                If master.Count >= gCacheHeader.lFatSectors Then Exit For
                master.Add(BitConverter.ToInt32(buf, 4 * i))
            Next
            sector = BitConverter.ToInt32(buf, size - 4)
        Loop

        ExtMasterSectors = ext.ToArray()
        MasterSectorTable = master.ToArray()
        Return CfReadFat(fs, first)
    End Function

    ''' <summary>Reads the mini-sector allocation table into MiniSectorTable.</summary>
    Public Function ReadMiniAllocationTable(ByVal fs As System.IO.Stream) As Boolean
        Dim chain() As Integer = Nothing
        Dim size As Integer = gCacheHeader.lSectorSize
        Dim buf(size - 1) As Byte

        FollowSectorChain(gCacheHeader.lMiniFatStart, False, chain)
        ReDim MiniSectorTable(chain.Length * (size \ 4) - 1)
        For i As Integer = 0 To chain.Length - 1
            If Not CfReadSector(fs, chain(i), buf) Then Return False
            System.Buffer.BlockCopy(buf, 0, MiniSectorTable, i * size, size)
        Next
        Return True
    End Function

    ''' <summary>Reads every directory slot, in order, into DirectorySlots; DirectoryEntryCount is their number.</summary>
    Public Function ReadDirectoryEntries(ByVal fs As System.IO.Stream) As Boolean
        Dim chain() As Integer = Nothing
        Dim size As Integer = gCacheHeader.lSectorSize
        Dim perSector As Integer = size \ 128
        Dim buf(size - 1) As Byte

        FollowSectorChain(gCacheHeader.lDirStart, False, chain)
        If chain.Length = 0 Then Return False
        ReDim DirectorySlots(chain.Length * perSector - 1)
        For i As Integer = 0 To chain.Length - 1
            If Not CfReadSector(fs, chain(i), buf) Then Return False
            For j As Integer = 0 To perSector - 1
                DirectorySlots(i * perSector + j) = CfDirEntry(buf, j * 128)
            Next
        Next
        DirectoryEntryCount = DirectorySlots.Length
        Return True
    End Function

    ''' <summary>Reads the Catalog stream into CatalogEntries/CatalogEntryCount and marks its directory slot unused, so that only thumbnails are listed.</summary>
    Public Function ReadCatalog(ByVal fs As System.IO.Stream) As Boolean
        CatalogEntryCount = 0
        ReDim CatalogEntries(0)
        Dim index As Integer
        For index = 0 To UBound(DirectorySlots)
            If DirectorySlots(index).EntryType = 2 AndAlso String.Compare(DirectorySlots(index).EntryName, "Catalog", True) = 0 Then Exit For
        Next
        If index > UBound(DirectorySlots) Then Return False
        DirectorySlots(index).IsUnused = True

        Dim data() As Byte = CfReadStream(fs, DirectorySlots(index))
        If data Is Nothing OrElse data.Length < 16 Then Return False
        Dim pos As Integer = BitConverter.ToUInt16(data, 0)
        Dim count As Integer = BitConverter.ToInt32(data, 4)
        Dim rows As New List(Of CatalogRow)
        Dim row As CatalogRow

        Do While rows.Count < count AndAlso pos + 16 <= data.Length
            Dim length As Integer = BitConverter.ToInt32(data, pos)
            If length < 16 OrElse length > data.Length - pos Then Exit Do
            Dim nameEnd As Integer = pos + 16
            Do While nameEnd + 1 < pos + length AndAlso (data(nameEnd) <> 0 OrElse data(nameEnd + 1) <> 0)
                nameEnd += 2
            Loop
            row.ItemNumber = BitConverter.ToInt32(data, pos + 4)
            row.ItemTime = CfDate(BitConverter.ToInt64(data, pos + 8))
            row.ItemFileName = System.Text.Encoding.Unicode.GetString(data, pos + 16, nameEnd - pos - 16)
            rows.Add(row)
            pos += length
        Loop

        CatalogEntryCount = rows.Count
        If CatalogEntryCount = 0 Then Return False
        CatalogEntries = rows.ToArray()
        Return True
    End Function

    ''' <summary>Sector chain (FAT, mini = False) or mini-sector chain (mini FAT) from start; empty when start is no sector.</summary>
    Public Sub FollowSectorChain(ByVal start As Integer, ByVal mini As Boolean, ByRef chain() As Integer)
        Dim table() As Integer
        If mini Then
            table = MiniSectorTable
        Else
            table = SectorTable
        End If
        Dim sectors As New List(Of Integer)
        If table IsNot Nothing Then
            Dim sector As Integer = start
            Do While sector >= 0 AndAlso sector < table.Length AndAlso sectors.Count < table.Length
                sectors.Add(sector)
                sector = table(sector)
            Loop
        End If
        chain = sectors.ToArray()
    End Sub

    Public Sub GetSectorChain(ByVal start As Integer, ByVal mini As Boolean, ByRef chain() As Integer)
        FollowSectorChain(start, mini, chain)
    End Sub

    Private Function CfReadFat(ByVal fs As System.IO.Stream, ByVal first As Integer) As Boolean
        Dim size As Integer = gCacheHeader.lSectorSize
        Dim buf(size - 1) As Byte
        Dim start As Integer = SectorTable.Length
        ReDim Preserve SectorTable(start + (MasterSectorTable.Length - first) * (size \ 4) - 1)
        For i As Integer = first To MasterSectorTable.Length - 1
            If Not CfReadSector(fs, MasterSectorTable(i), buf) Then Return False
            System.Buffer.BlockCopy(buf, 0, SectorTable, start * 4 + (i - first) * size, size)
        Next
        Return True
    End Function

    Private Function CfDirEntry(ByVal b() As Byte, ByVal p As Integer) As CompoundDirEntry
        Dim entry As CompoundDirEntry
        Dim nameChars As Integer = Math.Min(CInt(BitConverter.ToUInt16(b, p + 64)), 64) \ 2 - 1
        If nameChars > 0 Then
            entry.EntryName = System.Text.Encoding.Unicode.GetString(b, p, nameChars * 2)
        Else
            entry.EntryName = ""
        End If
        entry.EntryType = b(p + 66)
        entry.IsUnused = (entry.EntryType = 0)
        entry.CreatedTime = CfDate(BitConverter.ToInt64(b, p + 100))
        entry.ModifiedTime = CfDate(BitConverter.ToInt64(b, p + 108))
        entry.lStartSector = BitConverter.ToInt32(b, p + 116)
        entry.lStreamSize = BitConverter.ToInt32(b, p + 120)
        Return entry
    End Function

    ''' <summary>Whole stream of a directory entry: big sectors from its chain, or mini sectors inside the root's stream (slot 0).</summary>
    Private Function CfReadStream(ByVal fs As System.IO.Stream, ByVal entry As CompoundDirEntry) As Byte()
        If entry.lStreamSize <= 0 OrElse entry.lStreamSize > fs.Length Then Return Nothing
        Dim size As Integer = gCacheHeader.lSectorSize
        Dim mini As Boolean = entry.lStreamSize < gCacheHeader.lMiniStreamCutoff
        Dim unit As Integer
        If mini Then
            unit = gCacheHeader.lMiniBlockSize
        Else
            unit = size
        End If
        Dim chain() As Integer = Nothing
        Dim rootChain() As Integer = Nothing
        Dim data(entry.lStreamSize - 1) As Byte
        Dim pos, count As Integer
        Dim offset As Long

        FollowSectorChain(entry.lStartSector, mini, chain)
        If mini Then FollowSectorChain(DirectorySlots(0).lStartSector, False, rootChain)
        For i As Integer = 0 To chain.Length - 1
            count = Math.Min(unit, data.Length - pos)
            If count <= 0 Then Exit For
            If mini Then
                offset = CLng(chain(i)) * unit
                If offset \ size >= rootChain.Length Then Return Nothing
                offset = 512L + CLng(rootChain(CInt(offset \ size))) * size + offset Mod size
            Else
                offset = 512L + CLng(chain(i)) * size
            End If
            If Not CfRead(fs, offset, data, pos, count) Then Return Nothing
            pos += count
        Next
        If pos < data.Length Then Return Nothing
        Return data
    End Function

    Private Function CfReadSector(ByVal fs As System.IO.Stream, ByVal sector As Integer, ByVal buf() As Byte) As Boolean
        If sector < 0 Then Return False
        Return CfRead(fs, 512L + CLng(sector) * gCacheHeader.lSectorSize, buf, 0, buf.Length)
    End Function

    Private Function CfRead(ByVal fs As System.IO.Stream, ByVal offset As Long, ByVal buf() As Byte, ByVal start As Integer, ByVal count As Integer) As Boolean
        If offset < 0 OrElse offset + count > fs.Length Then Return False
        fs.Seek(offset, System.IO.SeekOrigin.Begin)
        Dim done, n As Integer
        Do While done < count
            n = fs.Read(buf, start + done, count - done)
            If n <= 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    Private Function CfDate(ByVal fileTime As Long) As Date
        If fileTime > 0 AndAlso fileTime <= DateTime.MaxValue.ToFileTimeUtc() Then Return Date.FromFileTime(fileTime)
        Return Nothing
    End Function

End Module

Partial Module CACHE
    Public ReadOnly Property gBlockSize As Integer
        Get
            Return gCacheHeader.lSectorSize
        End Get
    End Property

    Public ReadOnly Property gMiniSectorSize As Integer
        Get
            Return gCacheHeader.lMiniBlockSize
        End Get
    End Property

    Public ReadOnly Property gMiniCutoff As Integer
        Get
            Return gCacheHeader.lMiniStreamCutoff
        End Get
    End Property
End Module

Partial Module AppCore
    ''' <summary>Checks HeaderBytes as a compound file: -1 not one, 0 a version whose sectors are not 512 bytes, 1 readable.</summary>
    Public Function CheckCompoundHeader() As Integer
        If HeaderBytes Is Nothing OrElse HeaderBytes.Length < 512 Then Return -1
        If BitConverter.ToUInt64(HeaderBytes, 0) <> &HE11AB1A1E011CFD0UL Then Return -1
        If BitConverter.ToUInt16(HeaderBytes, 28) <> &HFFFE Then Return -1
        If BitConverter.ToUInt16(HeaderBytes, 30) <> 9 Then Return 0
        Return 1
    End Function
End Module

End Namespace
