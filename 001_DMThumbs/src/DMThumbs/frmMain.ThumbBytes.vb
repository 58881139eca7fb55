Imports System.IO

Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Private Declarations"


    'report
    Private m_PageCount As Integer
    Private m_PageCount2 As Integer
    Private m_CachePageCount As Integer

    'modes

#End Region

#Region "Cache Thumbs"

    Private Function GetThumb(ByVal ThumbID As Integer, ByRef OutputBuffer() As Byte) As Image

        Dim byt As Byte
        Dim bytMVIData() As Byte
        Dim MVI As Boolean = False

        Dim bytThumb(0) As Byte
        Dim bytBMP() As Byte

        Dim hdrSize As Integer

        Dim nBegin As Integer
        Dim nSeek As Integer
        Dim nSize As Integer
        Dim i As Integer

        Dim arSectors() As Integer
        Dim arMiniSectors() As Integer

        Dim nIDState As Integer

        Dim pd As Integer

        Dim m_Buffer() As Byte

        Dim j As Integer
        Dim byteIndex As Integer
        Dim pCount As Integer

        Dim BuffSize As Integer
        Dim FileSize As Integer

        Dim OBn As Integer
        Dim OBni As Integer

        Dim nMiniPos As Integer
        Dim nSectorIdx As Integer
        Dim nSector As Integer

        Dim info As DibInfo

        Dim w4 As Int16

        nIDState = FindEntryIndex(ThumbID)

        If nIDState = -1 Then

            ShowErrorMessage()
            Return Nothing

        End If

        If m_fsThumbs Is Nothing Then
            Return Nothing
        End If

        If g_uDB(nIDState).StreamByteCount >= CACHE.gMiniCutoff Then

            FollowSectorChain(g_uDB(nIDState).FirstSector, False, arSectors)
            nBegin = CACHE.gBlockSize * g_uDB(nIDState).FirstSector + 512

            hdrSize = 12
            nSeek = nBegin + 12 - hdrSize

            If m_fsThumbs.Length < nSeek + 65536 Then
                BuffSize = CInt(m_fsThumbs.Length - nSeek - 1)
            Else
                BuffSize = 65535
            End If

            If BuffSize < hdrSize + 19 Then
                Return Nothing
            End If

            ReDim m_Buffer(BuffSize)

            m_fsThumbs.Seek(nSeek, IO.SeekOrigin.Begin)
            m_fsThumbs.Read(m_Buffer, 0, BuffSize + 1)


            If m_Buffer(hdrSize + 16) = &HFF And m_Buffer(hdrSize + 17) = &HD8 And m_Buffer(hdrSize + 18) = &HFF And m_Buffer(hdrSize + 19) = &HC0 Then
                'Find the image size
                info.Width = CInt(m_Buffer(hdrSize + 8)) + CInt(m_Buffer(hdrSize + 9)) * 256
                info.Height = CInt(m_Buffer(hdrSize + 12)) + CInt(m_Buffer(hdrSize + 13)) * 256
                'Find the Length of the Image
                nSize = m_Buffer(hdrSize + 4) + (m_Buffer(hdrSize + 5) * 256) + (m_Buffer(hdrSize + 6) * (256 * 256))
                OBn = nSize + 28
                'Find the Number of Offsets
                If OBn Mod CACHE.gBlockSize <> 0 Then
                    OBni = Int(OBn / CACHE.gBlockSize) + 1
                Else
                    OBni = OBn / CACHE.gBlockSize
                End If
                If arSectors Is Nothing OrElse OBni > arSectors.Length Then
                    Return Nothing
                End If
                pd = CACHE.gBlockSize - 28
                i = 0
                ReDim info.CImage(nSize - 1)
                OBn = nSize
                For pCount = 0 To OBni - 1
                    If pCount > 0 Then
                        nBegin = CACHE.gBlockSize * arSectors(pCount) + 512
                    Else
                        nBegin = CACHE.gBlockSize * arSectors(pCount) + 512 + 28
                    End If
                    m_fsThumbs.Seek(nBegin, IO.SeekOrigin.Begin)
                    ReadThumbBlock(info.CImage, i, pd)
                    i = i + pd
                    OBn = OBn - pd

                    'Determine the next reading parameters
                    If (pCount + 1) < OBni - 1 Then
                        pd = CACHE.gBlockSize
                    ElseIf (pCount + 1) = OBni - 1 Then
                        pd = OBn
                    End If
                Next

                gJPGHeader = info
                Dim newImage As Image = ThumbDecoder.DecodeJpegThumb()

                'Forget about the rest
                ReDim info.CImage(0)

                If newImage Is Nothing Then
                    ShowErrorMessage()
                    Return Nothing
                End If

                Return newImage

            ElseIf m_Buffer(hdrSize) = &HFF And m_Buffer(hdrSize + 1) = &HD8 And m_Buffer(hdrSize + 2) = &HFF And m_Buffer(hdrSize + 3) = &HE0 Then

                nSize = m_Buffer(hdrSize - 4) + (m_Buffer(hdrSize - 3) * 256) + (m_Buffer(hdrSize - 2) * (256 * 256))
                OBn = nSize + 12
                'Find the Number of Offsets
                If OBn Mod CACHE.gBlockSize <> 0 Then
                    OBni = Int(OBn / CACHE.gBlockSize) + 1
                Else
                    OBni = OBn / CACHE.gBlockSize
                End If
                If arSectors Is Nothing OrElse OBni > arSectors.Length Then
                    Return Nothing
                End If
                pd = CACHE.gBlockSize - 12
                i = 0
                ReDim info.CImage(nSize - 1)
                OBn = nSize
                For pCount = 0 To OBni - 1
                    If pCount > 0 Then
                        nBegin = CACHE.gBlockSize * arSectors(pCount) + 512
                    Else
                        nBegin = CACHE.gBlockSize * arSectors(pCount) + 512 + 12
                    End If
                    m_fsThumbs.Seek(nBegin, IO.SeekOrigin.Begin)
                    ReadThumbBlock(info.CImage, i, pd)
                    i = i + pd
                    OBn = OBn - pd

                    'Determine the next reading parameters
                    If (pCount + 1) < OBni - 1 Then
                        pd = CACHE.gBlockSize
                    ElseIf (pCount + 1) = OBni - 1 Then
                        pd = OBn
                    End If
                Next

                Dim stmm2 As New IO.MemoryStream(info.CImage)
                Dim newImage As Image = Image.FromStream(stmm2)

                ReDim OutputBuffer(info.CImage.Length - 1)
                System.Array.Copy(info.CImage, OutputBuffer, info.CImage.Length)

                ReDim info.CImage(0)

                If newImage Is Nothing Then
                    ShowErrorMessage()
                    Return Nothing
                End If

                Return newImage

            ElseIf m_Buffer(hdrSize - 12) = 24 And EntriesNumberedInTens Then


                info.Width = CInt(m_Buffer(hdrSize + 0)) + CInt(m_Buffer(hdrSize + 1)) * 256

                info.Height = CInt(m_Buffer(hdrSize + 4)) + CInt(m_Buffer(hdrSize + 5)) * 256
                FileSize = m_Buffer(hdrSize + 8) + (m_Buffer(hdrSize + 9) * 256) + (m_Buffer(hdrSize + 10) * (256 * 256))

                If 3 * CLng(info.Width) + 3 > Int16.MaxValue Then
                    Return Nothing
                End If

                w4 = 3 * info.Width

                While (w4 Mod 4 <> 0)
                    w4 += 1
                End While

                If FileSize <> CLng(info.Height) * w4 Then

                    If FileSize = CLng(info.Height) * w4 + (info.Height * w4) / 3 Then
                        MVI = True
                    Else
                        Return Nothing
                    End If

                End If

                OBn = FileSize + 28
                'Find the Number of Offsets
                If OBn Mod CACHE.gBlockSize <> 0 Then
                    OBni = Int(OBn / CACHE.gBlockSize) + 1
                Else
                    OBni = OBn / CACHE.gBlockSize
                End If
                If arSectors Is Nothing OrElse OBni > arSectors.Length Then
                    Return Nothing
                End If
                pd = CACHE.gBlockSize - 28
                i = 0
                If MVI = False Then
                    ReDim bytThumb(FileSize - 1)
                Else
                    ReDim bytMVIData(FileSize - 1)
                    nSize = info.Height * w4
                    ReDim bytThumb(nSize - 1)
                End If
                OBn = FileSize
                For pCount = 0 To OBni - 1
                    If pCount > 0 Then
                        nBegin = CACHE.gBlockSize * arSectors(pCount) + 512
                    Else
                        nBegin = CACHE.gBlockSize * arSectors(pCount) + 512 + 28
                    End If
                    m_fsThumbs.Seek(nBegin, IO.SeekOrigin.Begin)
                    If MVI = False Then
                        ReadThumbBlock(bytThumb, i, pd)
                    Else
                        ReadThumbBlock(bytMVIData, i, pd)
                    End If
                    i = i + pd
                    OBn = OBn - pd

                    'Determine the next reading parameters
                    If (pCount + 1) < OBni - 1 Then
                        pd = CACHE.gBlockSize
                    ElseIf (pCount + 1) = OBni - 1 Then
                        pd = OBn
                    End If
                Next

                If MVI = False Then
                    For j = 0 To UBound(bytThumb) - 2 Step 3
                        byt = bytThumb(j)
                        bytThumb(j) = bytThumb(j + 2)
                        bytThumb(j + 2) = byt
                    Next
                Else
                    For j = 1 To UBound(bytMVIData) + 1
                        If j Mod 4 <> 0 Then
                            OBni = 3 * Int(j / 4) + (j Mod 4)
                            bytThumb(OBni - 1) = bytMVIData(j - 1)
                        End If
                    Next j

                    ReDim bytMVIData(UBound(bytThumb))
                    System.Array.Copy(bytThumb, bytMVIData, bytThumb.Length)
                    For j = info.Height - 1 To 0 Step -1
                        OBni = info.Height - 1 - j
                        For byteIndex = 0 To info.Width * 3 - 1
                            bytThumb(OBni * w4 + byteIndex) = bytMVIData(j * w4 + byteIndex)
                        Next byteIndex
                    Next
                End If

                'Add the header

                ReDim bytBMP(bytThumb.Length - 1 + 54)
                bytBMP(0) = 66
                bytBMP(1) = 77

                LongToBytes(bytThumb.Length + 54, bytBMP(5), bytBMP(4), bytBMP(3), bytBMP(2))

                bytBMP(10) = 54
                bytBMP(14) = 40


                LongToBytes(info.Width, bytBMP(21), bytBMP(20), bytBMP(19), bytBMP(18))
                LongToBytes(info.Height, bytBMP(25), bytBMP(24), bytBMP(23), bytBMP(22))

                bytBMP(26) = 1
                bytBMP(28) = 24

                LongToBytes(bytThumb.Length, bytBMP(37), bytBMP(36), bytBMP(35), bytBMP(34))

                System.Array.Copy(bytThumb, 0, bytBMP, 54, bytThumb.Length)

                ReDim OutputBuffer(bytBMP.Length - 1)
                System.Array.Copy(bytBMP, OutputBuffer, bytBMP.Length)

                Dim bmpStream As MemoryStream = New MemoryStream(bytBMP)
                Dim bmpThumb As Image = Image.FromStream(bmpStream)

                ReDim info.CImage(0)
                ReDim bytThumb(0)
                ReDim bytBMP(0)


                If bmpThumb Is Nothing Then

                    ShowErrorMessage()
                    Return Nothing

                End If

                Return bmpThumb

            Else

                Return Nothing

            End If
        Else
            FollowSectorChain(g_uDB(nIDState).FirstSector, True, arMiniSectors)
            FollowSectorChain(g_uDB(0).FirstSector, False, arSectors)

            If arMiniSectors Is Nothing OrElse arMiniSectors.Length = 0 OrElse arSectors Is Nothing Then
                Return Nothing
            End If

            BuffSize = UBound(arMiniSectors)
            nMiniPos = arMiniSectors(0) * CACHE.gMiniSectorSize
            nSectorIdx = CInt(Int(nMiniPos / CACHE.gBlockSize))
            If nSectorIdx < 0 OrElse nSectorIdx >= arSectors.Length Then
                Return Nothing
            End If
            nSector = arSectors(nSectorIdx)

            nBegin = (CACHE.gBlockSize * nSector) + 512 + nMiniPos - (nSectorIdx * CACHE.gBlockSize)

            hdrSize = 12
            nSeek = nBegin + 12 - hdrSize

            If m_fsThumbs.Length < nSeek + 65536 Then
                FileSize = CInt(m_fsThumbs.Length - nSeek - 1)
            Else
                FileSize = 65535
            End If

            If FileSize < hdrSize + 19 Then
                Return Nothing
            End If

            ReDim m_Buffer(FileSize)

            m_fsThumbs.Seek(nSeek, IO.SeekOrigin.Begin)
            m_fsThumbs.Read(m_Buffer, 0, FileSize + 1)

            If m_Buffer(hdrSize + 16) = &HFF And m_Buffer(hdrSize + 17) = &HD8 And m_Buffer(hdrSize + 18) = &HFF And m_Buffer(hdrSize + 19) = &HC0 Then
                info.Width = CInt(m_Buffer(hdrSize + 8)) + CInt(m_Buffer(hdrSize + 9)) * 256
                info.Height = CInt(m_Buffer(hdrSize + 12)) + CInt(m_Buffer(hdrSize + 13)) * 256

                nSize = m_Buffer(hdrSize + 4) + (m_Buffer(hdrSize + 5) * 256) + (m_Buffer(hdrSize + 6) * (256 * 256))
                pd = CACHE.gMiniSectorSize - 28
                i = 0
                ReDim info.CImage(nSize - 1)
                OBn = nSize
                For pCount = 0 To BuffSize
                    If pCount > 0 Then
                        nMiniPos = arMiniSectors(pCount) * CACHE.gMiniSectorSize
                        nSectorIdx = CInt(Int(nMiniPos / CACHE.gBlockSize))
                        If nSectorIdx < 0 OrElse nSectorIdx >= arSectors.Length Then
                            Return Nothing
                        End If
                        nSector = arSectors(nSectorIdx)
                        nBegin = CACHE.gBlockSize * nSector + 512 + nMiniPos - (nSectorIdx * CACHE.gBlockSize)
                    Else
                        nBegin = nBegin + 28
                    End If

                    m_fsThumbs.Seek(nBegin, IO.SeekOrigin.Begin)
                    ReadThumbBlock(info.CImage, i, pd)
                    i = i + pd
                    OBn = OBn - pd

                    'Determine the next reading parameters
                    If (pCount + 1) < BuffSize Then
                        pd = CACHE.gMiniSectorSize
                    ElseIf (pCount + 1) = BuffSize Then
                        pd = OBn
                    End If
                Next

                gJPGHeader = info
                Dim newImage As Image = ThumbDecoder.DecodeJpegThumb()

                'Forget about the data
                ReDim info.CImage(0)

                If newImage Is Nothing Then
                    ShowErrorMessage()
                    Return Nothing
                End If

                Return newImage
            ElseIf m_Buffer(hdrSize) = &HFF And m_Buffer(hdrSize + 1) = &HD8 And m_Buffer(hdrSize + 2) = &HFF And m_Buffer(hdrSize + 3) = &HE0 Then
                nSize = m_Buffer(hdrSize - 4) + (m_Buffer(hdrSize - 3) * 256) + (m_Buffer(hdrSize - 2) * (256 * 256))
                pd = CACHE.gMiniSectorSize - 12
                i = 0
                ReDim info.CImage(nSize - 1)
                OBn = nSize
                For pCount = 0 To BuffSize
                    If pCount > 0 Then
                        nMiniPos = arMiniSectors(pCount) * CACHE.gMiniSectorSize
                        nSectorIdx = CInt(Int(nMiniPos / CACHE.gBlockSize))
                        If nSectorIdx < 0 OrElse nSectorIdx >= arSectors.Length Then
                            Return Nothing
                        End If
                        nSector = arSectors(nSectorIdx)
                        nBegin = CACHE.gBlockSize * nSector + 512 + nMiniPos - (nSectorIdx * CACHE.gBlockSize)
                    Else
                        nBegin = nBegin + 12
                    End If
                    m_fsThumbs.Seek(nBegin, IO.SeekOrigin.Begin)
                    ReadThumbBlock(info.CImage, i, pd)
                    i = i + pd
                    OBn = OBn - pd

                    'Determine the next reading parameters
                    If (pCount + 1) < BuffSize Then
                        pd = CACHE.gMiniSectorSize
                    ElseIf (pCount + 1) = BuffSize Then
                        pd = OBn
                    End If
                Next

                Dim stmm2 As New IO.MemoryStream(info.CImage)

                Dim newImage As Image = Image.FromStream(stmm2)

                ReDim OutputBuffer(info.CImage.Length - 1)

                System.Array.Copy(info.CImage, OutputBuffer, info.CImage.Length)

                'Forget about the data
                ReDim info.CImage(0)


                If newImage Is Nothing Then
                    ShowErrorMessage()
                    Return Nothing
                End If

                Return newImage

            Else
                Return Nothing
            End If
        End If

    End Function

    Private Function ReadThumbBlock(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer) As Integer

        If Buffer Is Nothing OrElse Offset < 0 OrElse Count <= 0 OrElse Offset >= Buffer.Length Then
            Return 0
        End If

        Return m_fsThumbs.Read(Buffer, Offset, Math.Min(Count, Buffer.Length - Offset))

    End Function

    Private Function GetThumbFromFile(ByVal Filename As String, ByVal thumboffset As Integer, ByVal thumblength As Integer, Optional ByVal fsSource As System.IO.FileStream = Nothing) As Image

        Dim arByte() As Byte
        Dim fsx As IO.FileStream

        Dim ex As Exception  'Error catching

        Dim bAlready As Boolean = False


        If fsSource Is Nothing Then
            fsx = New FileStream(Filename, System.IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            bAlready = False
        Else
            bAlready = True
        End If

        If bAlready = False Then

            If fsx Is Nothing Then
                Return Nothing
            End If

        End If


        If thumblength <= 0 Then
            If bAlready = False Then fsx.Close()
            Return Nothing
        End If


        ReDim arByte(thumblength - 1)

        If bAlready = False Then
            If thumblength + thumboffset > fsx.Length Then
                fsx.Close()
                Return Nothing
            End If
        Else
            If thumblength + thumboffset > fsSource.Length Then
                Return Nothing
            End If
        End If

        Try
            If bAlready = False Then
                fsx.Seek(thumboffset, IO.SeekOrigin.Begin)
                fsx.Read(arByte, 0, thumblength)
                fsx.Close()
            Else
                fsSource.Seek(thumboffset, IO.SeekOrigin.Begin)
                fsSource.Read(arByte, 0, thumblength)
            End If

            ReDim g_ThumbBytes(arByte.Length - 1)
            g_ThumbBytes = arByte

            Dim mstThumb As MemoryStream = New MemoryStream(arByte)
            ReDim arByte(0)
            Dim newImage As Image = Image.FromStream(mstThumb, True, True)

            Return newImage

        Catch ex

            If bAlready = False Then fsx.Close()
            Return Nothing

        End Try

    End Function

    Private Function GetThumbFromFile(ByVal Filename As String, ByVal thumboffset As Integer, ByVal thumblength As Integer, ByRef arThumb() As Byte, Optional ByVal fsSource As System.IO.FileStream = Nothing) As Image

        Dim arByte() As Byte
        Dim fsx As IO.FileStream

        Dim ex As Exception  'Error catching

        Dim bAlready As Boolean = False


        If fsSource Is Nothing Then

            fsx = New FileStream(Filename, System.IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            bAlready = False

        Else

            bAlready = True

        End If

        If bAlready = False Then

            If fsx Is Nothing Then
                Return Nothing
            End If

        End If


        If thumblength <= 0 Then
            If bAlready = False Then fsx.Close()
            Return Nothing
        End If


        ReDim arByte(thumblength - 1)

        If bAlready = False Then
            If thumblength + thumboffset > fsx.Length Then
                fsx.Close()
                Return Nothing
            End If
        Else
            If thumblength + thumboffset > fsSource.Length Then
                Return Nothing
            End If
        End If

        Try
            If bAlready = False Then
                fsx.Seek(thumboffset, IO.SeekOrigin.Begin)
                fsx.Read(arByte, 0, thumblength)
                fsx.Close()
            Else
                fsSource.Seek(thumboffset, IO.SeekOrigin.Begin)
                fsSource.Read(arByte, 0, thumblength)
            End If



            ReDim arThumb(arByte.Length - 1)
            arThumb = arByte

            Dim mstThumb As MemoryStream = New MemoryStream(arByte)
            ReDim arByte(0)
            Dim newImage As Image = Image.FromStream(mstThumb, True, True)

            Return newImage

        Catch ex

            If bAlready = False Then fsx.Close()
            Return Nothing

        End Try

    End Function

    Private Function GetNewCacheInfo(ByVal CacheBuffer() As Byte, ByVal Offset As Integer, ByVal Size As Integer, ByRef NewInfo As CacheThumbsInfo) As Boolean

        Dim tHash() As Byte
        Dim myUnicodeEncoding As System.Text.Encoding = System.Text.Encoding.Unicode

        Dim mLast As Boolean = False
        Dim i As Integer
        Dim tExifOffset As Integer
        Dim tIPTCOffset As Integer

        If Offset + 56 > CacheBuffer.Length Then
            Return False
        End If

        NewInfo.lngEntryHash = CacheBuffer(Offset + 8) + (CULng(CacheBuffer(Offset + 9)) << 8) + (CULng(CacheBuffer(Offset + 10)) << 16) + (CULng(CacheBuffer(Offset + 11)) << 24) + _
            (CULng(CacheBuffer(Offset + 12)) << 32) + (CULng(CacheBuffer(Offset + 13)) << 40) + (CULng(CacheBuffer(Offset + 14)) << 48) + (CULng(CacheBuffer(Offset + 15)) << 56)

        ReDim tHash(7)

        For i = 0 To 7
            If (i = 0 Or i = 2 Or i = 4 Or i = 6) AndAlso CacheBuffer(Offset + 16 + i) = 0 Then
                If i > 1 Then
                    ReDim Preserve tHash(i - 1)
                Else
                    mLast = True
                End If
                Exit For
            Else
                tHash(i) = CacheBuffer(Offset + 16 + i)
            End If
        Next i

        If Not mLast Then
            NewInfo.strExtension = myUnicodeEncoding.GetString(tHash)
        Else
            NewInfo.strExtension = ""
            mLast = False
        End If


        tExifOffset = CacheBuffer(Offset + 24) + CacheBuffer(Offset + 25) * (256) + CacheBuffer(Offset + 26) * (256 * 256) + (CacheBuffer(Offset + 27) And 127) * (256 * 256 * 256)

        tIPTCOffset = CacheBuffer(Offset + 28) + CacheBuffer(Offset + 29) * (256) + CacheBuffer(Offset + 30) * (256 * 256) + (CacheBuffer(Offset + 31) And 127) * (256 * 256 * 256)

        If tExifOffset > 0 Then

            If Offset + 56 + tExifOffset > CacheBuffer.Length Then
                Return False
            End If

            ReDim tHash(tExifOffset - 1)

            For i = 0 To tExifOffset - 1
                tHash(i) = CacheBuffer(Offset + 56 + i)
            Next i

            NewInfo.strIdentifier = myUnicodeEncoding.GetString(tHash)

        Else

            NewInfo.strIdentifier = ""

        End If

        NewInfo.lngDataSize = CacheBuffer(Offset + 32) + CacheBuffer(Offset + 33) * 256 + CacheBuffer(Offset + 34) * (256 * 256) + (CacheBuffer(Offset + 35) And 127) * (256 * 256 * 256)

        NewInfo.lngReserved = CacheBuffer(Offset + 36) + CacheBuffer(Offset + 37) * 256 + CacheBuffer(Offset + 38) * (256 * 256) + (CacheBuffer(Offset + 39) And 127) * (256 * 256 * 256)

        If NewInfo.lngDataSize > 0 Then

            NewInfo.lngDataOffset = Size + Offset + 56 + tExifOffset + tIPTCOffset

        Else

            NewInfo.lngDataOffset = -1

        End If

        NewInfo.lngDataChecksum = CacheBuffer(Offset + 40) + (CULng(CacheBuffer(Offset + 41)) << 8) + (CULng(CacheBuffer(Offset + 42)) << 16) + (CULng(CacheBuffer(Offset + 43)) << 24) + _
            (CULng(CacheBuffer(Offset + 44)) << 32) + (CULng(CacheBuffer(Offset + 45)) << 40) + (CULng(CacheBuffer(Offset + 46)) << 48) + (CULng(CacheBuffer(Offset + 47)) << 56)

        NewInfo.lngHeaderChecksum = CacheBuffer(Offset + 48) + (CULng(CacheBuffer(Offset + 49)) << 8) + (CULng(CacheBuffer(Offset + 50)) << 16) + (CULng(CacheBuffer(Offset + 51)) << 24) + _
            (CULng(CacheBuffer(Offset + 52)) << 32) + (CULng(CacheBuffer(Offset + 53)) << 40) + (CULng(CacheBuffer(Offset + 54)) << 48) + (CULng(CacheBuffer(Offset + 55)) << 56)

        Return True

    End Function

    Private Sub SetFonts()

        Dim aStyle As FontStyle
        Dim aSize As Single
        Dim strfont As String

        aStyle = FontStyle.Regular
        aSize = 8.25!

        strfont = GetFontName(pubDefaultFont)

        Label1.Font = New Font(strfont, aSize, aStyle)
        lblResults.Font = New Font(strfont, aSize, aStyle)
        lblPage.Font = New Font(strfont, aSize, aStyle)
        Label3.Font = New Font(strfont, aSize, aStyle)
        radCache.Font = New Font(strfont, aSize, aStyle)
        radMyDocs.Font = New Font(strfont, aSize, aStyle)
        radLastPath.Font = New Font(strfont, aSize, aStyle)
        lblRefDescriptions.Font = New Font(strfont, aSize, aStyle)
        lblRef1.Font = New Font(strfont, aSize, aStyle)
        lblRef2.Font = New Font(strfont, aSize, aStyle)
        lblOtherDefaults.Font = New Font(strfont, aSize, aStyle)
        lblPrefPreparedBy.Font = New Font(strfont, aSize, aStyle)
        lblPrefSubject.Font = New Font(strfont, aSize, aStyle)
        Label4.Font = New Font(strfont, aSize, aStyle)
        radSaveMyPictures.Font = New Font(strfont, aSize, aStyle)
        radSaveMyDocs.Font = New Font(strfont, aSize, aStyle)
        radLastSavePath.Font = New Font(strfont, aSize, aStyle)
        txtLastPath.Font = New Font(strfont, aSize, aStyle)
        txtLastSavePath.Font = New Font(strfont, aSize, aStyle)
        txtPrefRef1.Font = New Font(strfont, aSize, aStyle)
        txtPrefRef2.Font = New Font(strfont, aSize, aStyle)
        txtPrefPreparedBy.Font = New Font(strfont, aSize, aStyle)
        txtPrefSubject.Font = New Font(strfont, aSize, aStyle)
        btnUpdateReferences.Font = New Font(strfont, aSize, aStyle)
        Label2.Font = New Font(strfont, aSize, aStyle)
        radThumbsStore.Font = New Font(strfont, aSize, aStyle)
        radThumbsSeparate.Font = New Font(strfont, aSize, aStyle)
        radThumbsAsk.Font = New Font(strfont, aSize, aStyle)
        chkAutoClose.Font = New Font(strfont, aSize, aStyle)
        chkShowZoom.Font = New Font(strfont, aSize, aStyle)
        lblZoomFactor.Font = New Font(strfont, aSize, aStyle)
        chkShowScrolls.Font = New Font(strfont, aSize, aStyle)
        chkShowTData.Font = New Font(strfont, aSize, aStyle)
        UDPres.Font = New Font(strfont, aSize, aStyle)
        lblReports.Font = New Font(strfont, aSize, aStyle)


        lblRepComments.Font = New Font(strfont, aSize, aStyle)


        dgv1.DefaultCellStyle.Font = New Font(strfont, aSize, aStyle)

        btnCreateReport.Font = New Font(strfont, aSize, aStyle)
        btnDeleteReport.Font = New Font(strfont, aSize, aStyle)
        btnUpdateReport.Font = New Font(strfont, aSize, aStyle)

        lblRepDate.Font = New Font(strfont, aSize, aStyle)
        lblRepPreparedBy.Font = New Font(strfont, aSize, aStyle)
        lblRepSubject.Font = New Font(strfont, aSize, aStyle)
        lblRepRef1.Font = New Font(strfont, aSize, aStyle)
        lblRepRef2.Font = New Font(strfont, aSize, aStyle)
        lblRepFilename.Font = New Font(strfont, aSize, aStyle)
        lblRepCreationDate.Font = New Font(strfont, aSize, aStyle)
        lblRepFileType.Font = New Font(strfont, aSize, aStyle)
        lblRepMD5.Font = New Font(strfont, aSize, aStyle)
        lblRepThumbs.Font = New Font(strfont, aSize, aStyle)

        txtPreparedBy.Font = New Font(strfont, aSize, aStyle)
        txtSubject.Font = New Font(strfont, aSize, aStyle)
        txtRef1.Font = New Font(strfont, aSize, aStyle)
        txtRef2.Font = New Font(strfont, aSize, aStyle)
        txtFilename.Font = New Font(strfont, aSize, aStyle)
        txtCreationDate.Font = New Font(strfont, aSize, aStyle)
        txtFileType.Font = New Font(strfont, aSize, aStyle)
        txtHash.Font = New Font(strfont, aSize, aStyle)
        txtThumbCount.Font = New Font(strfont, aSize, aStyle)

        TabC.Font = New Font(strfont, aSize, aStyle)



    End Sub


    Private Sub PopulateImagelist()

        Dim bm As Image = FinalResize(My.Resources.wrong, 64, 64, Color.White)

        Dim ImgLst As ImageList = IL1

        ImgLst.Images.Add("wrong", bm)

        ImgLst.Images.Add("noimage", My.Resources.noimage)
        ImgLst.Images.Add("need", My.Resources.need)

        ImgLst = Nothing

    End Sub


    Private Sub CalculatePageCount()

        If IndexEntryCount Mod gResultsPerPage = 0 Then
            m_PageCount = CInt(IndexEntryCount / gResultsPerPage)
        Else
            m_PageCount = CInt(Int(IndexEntryCount / gResultsPerPage)) + 1
        End If

    End Sub

    Private Sub CalculatePageCount2()

        If _nSizeCacheEntries Mod gResultsPerPage = 0 Then
            m_PageCount2 = CInt(_nSizeCacheEntries / gResultsPerPage)
        Else
            m_PageCount2 = CInt(Int(_nSizeCacheEntries / gResultsPerPage)) + 1
        End If

    End Sub

    Private Sub CalculatePageCount3()

        If ThumbsDbEntryCount Mod gResultsPerPage = 0 Then
            m_CachePageCount = CInt(ThumbsDbEntryCount / gResultsPerPage)
        Else
            m_CachePageCount = CInt(Int(ThumbsDbEntryCount / gResultsPerPage)) + 1
        End If

    End Sub

#End Region

End Class
End Namespace
