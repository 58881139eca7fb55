' Reads one thumbnail out of an open Thumbs.db compound cache and turns it into an Image.
' CreateThumbnail finds the directory entry with FindIndex and follows its sector chain with
' FollowSectorChain. Small entries are read from mini blocks that sit inside the sector chain of
' entry 0. It then checks the first bytes for a known signature and copies the payload block by
' block through ReadCacheData into a shared buffer. JPEG and PNG data are decoded with
' Image.FromStream or PicData.GrabImage, and raw 24-bit pixels are first wrapped in a BMP header.
' siCacheFile, gCacheHeader and DirectorySlots must be set up before any call.
Option Strict Off
Option Explicit On

Imports System.IO
Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Per-image records. In this file only dLastWrite at g_SelectedImageIndex is written, taken
    ''' from the timestamp in the JPEG and PNG thumbnail headers.
    ''' </summary>
    Private siMainImages() As sImageInfo

    ''' <summary>
    ''' Returns Nothing on every failure. Most failures also call ShowCacheError, but some return
    ''' silently: no open stream, an unknown signature, a DIB size mismatch, or a DIB too wide.
    ''' g_ImageBytes is refreshed on the Image.FromStream paths but not on the PicData.GrabImage
    ''' paths.
    ''' </summary>
    Private Function CreateThumbnail(ByVal ThumbNum As Integer) As Image

        'Extract the thumbnail from the Win9x thumbnail cache (Thumbs.db)
        'and create an Image object

        Dim ImageIndex() As Integer, SmallIndex() As Integer
        Dim thisImage As Image
        Dim tempByte As Byte, iRemain As Integer, iOffset As Integer, bRotate90 As Boolean = False
        Dim i As Integer, iIndex As Integer, lSeek As Integer, lEnd As Integer, xHeader() As Byte, iSize As Integer
        Dim x As Integer, iSizeChange As Integer, iBlockSize As Integer
        Dim iBlock As Integer, iBlockNum As Integer, iPos As Integer, iLastBlock As Integer
        Dim iStart As Integer
        Dim iThumbLen As Integer, iBlocks As Integer
        Dim iHeaderLen As Integer
        Dim iRowLen As Short, b() As Byte
        Dim iBits As Int32

        ' A result of -1 means the thumbnail number has no directory slot.
        iIndex = FindIndex(ThumbNum)
        If iIndex = -1 Then
            ShowCacheError()
            Return Nothing
        End If

        ' With no open cache stream, the method returns without showing an error.
        If siCacheFile Is Nothing Then Return Nothing

        ' Entries at or past lMiniStreamCutoff are stored in whole lSectorSize blocks. Smaller ones
        ' are stored in mini blocks.
        If DirectorySlots(iIndex).lStreamSize >= gCacheHeader.lMiniStreamCutoff Then
            ' ImageIndex is then used as the ordered list of sector numbers. Element i is the
            ' sector that holds the i-th slice of this entry's stream.
            FollowSectorChain(DirectorySlots(iIndex).lStartSector, False, ImageIndex)
            ' Block n starts at lSectorSize*n + 512. For example, with 512-byte blocks, block 3 is
            ' at 2048.
            iOffset = (gCacheHeader.lSectorSize * DirectorySlots(iIndex).lStartSector) + 512
            iHeaderLen = 12
            ' With iHeaderLen at 12, lSeek equals iOffset. The signature checks below are written
            ' relative to iHeaderLen, so xHeader(0) is the first byte of the entry.
            lSeek = iOffset + 12 - iHeaderLen
            ' The peek buffer is capped at 65536 bytes or cut at the file end. Example: file
            ' length 3000 and lSeek 2048 give iSize 951, so 952 bytes are read, ending at byte
            ' 2999.
            If siCacheFile.Length < lSeek + 65536 Then
                iSize = siCacheFile.Length - lSeek - 1
            Else
                iSize = 65535
            End If
            ' Requiring iSize of at least 31 guarantees that every fixed xHeader index tested
            ' below, up to iHeaderLen+19, exists.
            If lSeek < 0 OrElse iSize < iHeaderLen + 19 Then
                ShowCacheError()
                Return Nothing
            End If

            ReDim xHeader(iSize)
            siCacheFile.Seek(lSeek, SeekOrigin.Begin)
            siCacheFile.Read(xHeader, 0, iSize + 1)


            ' In this layout the 24-bit payload length sits at +4..+6, the width at +8 and the
            ' height at +12. The image data starts 28 bytes into the first block.
            If xHeader(iHeaderLen + 16) = 255 And xHeader(iHeaderLen + 17) = 216 And _
               xHeader(iHeaderLen + 18) = 255 And xHeader(iHeaderLen + 19) = 192 Then
                'We have a JPEG image creation header
                gJPGHeader.lImageWidth = xHeader(iHeaderLen + 8) + (xHeader(iHeaderLen + 9) * &H100)
                ' Width and height are 16-bit little-endian values. For example, bytes 128 and 1
                ' give 128 + 256 = 384.
                gJPGHeader.lImageHeight = xHeader(iHeaderLen + 12) + (xHeader(iHeaderLen + 13) * &H100)
                ' 24-bit little-endian length. For example, bytes 16, 39, 0 give 16 + 39*256 =
                ' 10000.
                iThumbLen = xHeader(iHeaderLen + 4) + (xHeader(iHeaderLen + 5) * &H100) _
                          + (xHeader(iHeaderLen + 6) * &H10000)
                'lEnd will now contain the position of the end of the jpeg data stream, relative
                'to this location in the cache.
                lEnd = iThumbLen + 28
                ' With Option Strict Off, a nonzero remainder counts as True and rounds the block
                ' count up. For example, length 1000 plus 28 is 1028; with 512-byte sectors that
                ' is Int(2.008)+1 = 3 blocks.
                If lEnd Mod gCacheHeader.lSectorSize Then
                    iBlocks = Int(lEnd / gCacheHeader.lSectorSize) + 1
                Else
                    iBlocks = lEnd / gCacheHeader.lSectorSize
                End If
                ' The first block holds only lSectorSize-28 payload bytes because the 28 header
                ' bytes come before the data.
                iRemain = gCacheHeader.lSectorSize - 28
                iStart = 0
                ReDim gJPGHeader.AllData(iThumbLen - 1)
                lEnd = iThumbLen
                ' Trace for length 1000 and 512-byte sectors: the reads are 484, 512 and 4 bytes,
                ' landing at iStart 0, 484 and 996. That fills all 1000 bytes of AllData.
                For i = 0 To iBlocks - 1
                    If i > UBound(ImageIndex) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    If i > 0 Then
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512
                    Else
                        ' Only the first block skips the header prefix; later blocks are read from
                        ' their start.
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512 + 28
                    End If

                    If Not ReadCacheData(iOffset, gJPGHeader.AllData, iStart, iRemain) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    iStart = iStart + iRemain
                    lEnd = lEnd - iRemain
                    ' Middle blocks are read whole, and the final block gets only what is left in
                    ' lEnd. With one block, neither branch applies.
                    If i + 1 < iBlocks - 1 Then
                        iRemain = gCacheHeader.lSectorSize
                    ElseIf i + 1 = iBlocks - 1 Then
                        iRemain = lEnd
                    End If
                Next i
                ' gJPGHeader width, height and AllData are filled before this call, and AllData is
                ' cut back right after it.
                thisImage = PicData.GrabImage()

                ' Shrinking the shared buffer to one element releases the large payload array once
                ' decoding is done.
                ReDim gJPGHeader.AllData(0)

                If thisImage Is Nothing Then
                    ShowCacheError()
                    Return Nothing
                End If

                Return thisImage

            ElseIf xHeader(iHeaderLen) = 255 And xHeader(iHeaderLen + 1) = 216 And _
                   xHeader(iHeaderLen + 2) = 255 And xHeader(iHeaderLen + 3) = 224 Then
                'Seen in WinME/2000: Shorter JPEG header maybe? Totally different from what happens in
                'Win95/98
                iThumbLen = xHeader(iHeaderLen - 4) + (xHeader(iHeaderLen - 3) * &H100) _
                          + (xHeader(iHeaderLen - 2) * &H10000)
                ' Same block walk as above, but with a 12-byte prefix. The length comes from
                ' xHeader(8..10), just before the signature.
                lEnd = iThumbLen + 12
                If lEnd Mod gCacheHeader.lSectorSize Then
                    iBlocks = Int(lEnd / gCacheHeader.lSectorSize) + 1
                Else
                    iBlocks = lEnd / gCacheHeader.lSectorSize
                End If
                iRemain = gCacheHeader.lSectorSize - 12
                iStart = 0
                ReDim gJPGHeader.AllData(iThumbLen - 1)
                lEnd = iThumbLen
                For i = 0 To iBlocks - 1
                    If i > UBound(ImageIndex) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    If i > 0 Then
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512
                    Else
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512 + 12
                    End If

                    If Not ReadCacheData(iOffset, gJPGHeader.AllData, iStart, iRemain) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    iStart = iStart + iRemain
                    lEnd = lEnd - iRemain
                    If i + 1 < iBlocks - 1 Then
                        iRemain = gCacheHeader.lSectorSize
                    ElseIf i + 1 = iBlocks - 1 Then
                        iRemain = lEnd
                    End If
                Next i
                ' The MemoryStream is left open because Image.FromStream needs its stream for the
                ' lifetime of the image. Any decoding exception becomes a cache error.
                Dim ms As New MemoryStream(gJPGHeader.AllData)
                Try
                    thisImage = Image.FromStream(ms)
                Catch
                    ShowCacheError()

                    Return Nothing
                End Try
                ' g_ImageBytes keeps the raw bytes before the shared buffer is cut back.
                ReDim g_ImageBytes(gJPGHeader.AllData.Length - 1)
                Array.Copy(gJPGHeader.AllData, g_ImageBytes, gJPGHeader.AllData.Length)
                ReDim gJPGHeader.AllData(0)

                If thisImage Is Nothing Then
                    ShowCacheError()
                    Return Nothing
                End If

                Return thisImage

            ElseIf xHeader(iHeaderLen - 12) = 24 And EntriesNumberedInTens Then
                'We have a DIB header
                gJPGHeader.lImageWidth = xHeader(iHeaderLen) + (xHeader(iHeaderLen + 1) * &H100)
                gJPGHeader.lImageHeight = xHeader(iHeaderLen + 4) + (xHeader(iHeaderLen + 5) * &H100)
                ' iBits is the 24-bit byte count of the pixel data, read from +8..+10.
                iBits = xHeader(iHeaderLen + 8) + (xHeader(iHeaderLen + 9) * &H100) + _
                   (xHeader(iHeaderLen + 10) * &H10000)
                ' This keeps iRowLen within Short after padding. Width 10921 gives 32763, padded
                ' to 32764, and is accepted. Width 10922 gives 32766 and is refused.
                If CLng(gJPGHeader.lImageWidth) * 3 > Short.MaxValue - 3 Then Return Nothing
                iRowLen = 3 * gJPGHeader.lImageWidth
                ' Rows are padded to a multiple of 4 bytes. For example, width 50 gives 150, then
                ' 152.
                Do While iRowLen Mod 4
                    iRowLen = iRowLen + 1
                Loop
                ' The size must match three-byte pixels, or be four thirds of that. For example,
                ' width 4 and height 10 give rows of 12 and 120 bytes in total, and 160 bytes sets
                ' bRotate90.
                If iBits <> CLng(gJPGHeader.lImageHeight) * iRowLen Then
                    If iBits = CLng(gJPGHeader.lImageHeight) * iRowLen + _
                           (gJPGHeader.lImageHeight * iRowLen / 3) Then
                        bRotate90 = True
                    Else
                        Return Nothing
                    End If
                End If
                'lEnd will now contain the position of the end of the bmp data stream, relative
                'to this location in the cache.
                lEnd = iBits + 28
                If lEnd Mod gCacheHeader.lSectorSize Then
                    iBlocks = Int(lEnd / gCacheHeader.lSectorSize) + 1
                Else
                    iBlocks = lEnd / gCacheHeader.lSectorSize
                End If
                iRemain = gCacheHeader.lSectorSize - 28
                iStart = 0
                If bRotate90 = False Then
                    ReDim PicData.AllData(iBits - 1)
                Else
                    ' In the bRotate90 case the raw data goes into b, and PicData.AllData is sized
                    ' for three-byte rows only.
                    ReDim b(iBits - 1)
                    iBlockSize = gJPGHeader.lImageHeight * iRowLen
                    ReDim PicData.AllData(iBlockSize - 1)
                End If
                lEnd = iBits
                For i = 0 To iBlocks - 1
                    If i > UBound(ImageIndex) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    If i > 0 Then
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512
                    Else
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512 + 28
                    End If

                    If bRotate90 = False Then
                        If Not ReadCacheData(iOffset, PicData.AllData, iStart, iRemain) Then
                            ShowCacheError()
                            Return Nothing
                        End If
                    Else
                        If Not ReadCacheData(iOffset, b, iStart, iRemain) Then
                            ShowCacheError()
                            Return Nothing
                        End If
                    End If
                    iStart = iStart + iRemain
                    lEnd = lEnd - iRemain
                    If i + 1 < iBlocks - 1 Then
                        iRemain = gCacheHeader.lSectorSize
                    ElseIf i + 1 = iBlocks - 1 Then
                        iRemain = lEnd
                    End If
                Next i
                If bRotate90 = False Then

                    'We need to swap R & B values
                    For i = 0 To UBound(PicData.AllData) - 2 Step 3
                        ' This swaps the first and third byte of each 3-byte group. Stopping i at
                        ' UBound-2 keeps i+2 inside the array.
                        tempByte = PicData.AllData(i)
                        PicData.AllData(i) = PicData.AllData(i + 2)
                        PicData.AllData(i + 2) = tempByte
                    Next i
                Else
                    'Transpose columns and rows
                    For i = 1 To UBound(b) + 1
                        ' Every fourth source byte is dropped. For i = 1, 2, 3 the bytes go to
                        ' positions 0, 1, 2, i = 4 is skipped, and i = 5 goes to position 3. So
                        ' groups of four become groups of three.
                        If i Mod 4 <> 0 Then
                            iPos = (3 * Int(i / 4)) + (i Mod 4)
                            PicData.AllData(iPos - 1) = b(i - 1)
                        End If
                    Next i
                    ' b is reused as an unchanged copy so the row pass below can read and write
                    ' without overlap.
                    ReDim b(UBound(PicData.AllData))
                    Array.Copy(PicData.AllData, b, b.Length)  'b is now the un-rotated image data, PicData is rotated

                    ' Row order is reversed, so source row i goes to row height-1-i. Only width*3
                    ' bytes per row are copied; the row padding bytes are left as they were.
                    For i = gJPGHeader.lImageHeight - 1 To 0 Step -1
                        iPos = gJPGHeader.lImageHeight - 1 - i
                        For x = 0 To gJPGHeader.lImageWidth * 3 - 1
                            PicData.AllData((iPos * iRowLen) + x) = b((i * iRowLen) + x)
                        Next x
                    Next i
                End If
                Dim bmpBytes() As Byte
                ' The output array is 54 bytes longer than the pixel data so it can hold the file
                ' and info headers.
                ReDim bmpBytes(UBound(PicData.AllData) + 54)
                ' These are the ASCII letters "BM", the bitmap file signature.
                bmpBytes(0) = &H42 : bmpBytes(1) = &H4D
                ' File size is the pixel bytes plus 54. For example, 120 pixel bytes give 174,
                ' stored in bytes 2-5.
                Call LongToBytes(UBound(PicData.AllData) + 1 + 54, bmpBytes(5), bmpBytes(4), bmpBytes(3), bmpBytes(2))
                ' The pixel data offset is 54, the info header size is 40, and the file has one
                ' plane at 24 bits per pixel. Width and height go in bytes 18-25.
                bmpBytes(10) = 54
                bmpBytes(14) = 40
                Call LongToBytes(gJPGHeader.lImageWidth, bmpBytes(21), bmpBytes(20), bmpBytes(19), bmpBytes(18))
                Call LongToBytes(gJPGHeader.lImageHeight, bmpBytes(25), bmpBytes(24), bmpBytes(23), bmpBytes(22))
                bmpBytes(26) = 1
                bmpBytes(28) = 24
                ' The pixel data size is stored in bytes 34-37.
                Call LongToBytes(UBound(PicData.AllData) + 1, bmpBytes(37), bmpBytes(36), bmpBytes(35), bmpBytes(34))
                Array.Copy(PicData.AllData, 0, bmpBytes, 54, UBound(PicData.AllData) + 1)
                ' g_ImageBytes keeps the complete BMP file bytes.
                ReDim g_ImageBytes(bmpBytes.Length - 1)
                Array.Copy(bmpBytes, g_ImageBytes, bmpBytes.Length)
                Dim ms As New MemoryStream(bmpBytes)
                Try
                    thisImage = Image.FromStream(ms)
                Catch
                    ShowCacheError()

                    Return Nothing
                End Try
                ' The shared buffers are cut back after decoding; g_ImageBytes still holds the
                ' full BMP bytes.
                ReDim gJPGHeader.AllData(0)
                ReDim PicData.AllData(0)
                ReDim bmpBytes(0)

                If thisImage Is Nothing Then
                    ShowCacheError()
                    Return Nothing
                End If

                Return thisImage

            ElseIf xHeader(iHeaderLen + 12) = 255 And xHeader(iHeaderLen + 13) = 216 And _
                   xHeader(iHeaderLen + 14) = 255 And xHeader(iHeaderLen + 15) = 224 Then
                'We have a JPEG picture thumbnail
                'iThumbLen now equals the length of this image
                iThumbLen = xHeader(iHeaderLen - 4) + (xHeader(iHeaderLen - 3) * &H100) _
                     + (xHeader(iHeaderLen - 2) * &H10000)
                ' dModTime starts at the year-1 default, so the year-over-1970 test skips the
                ' update when the stamp was out of range.
                Dim dModTime As Date
                Dim lDateStamp As Int64
                ' The 8 bytes at +4 are read as a FILETIME. The range check avoids the exception
                ' DateTime.FromFileTime raises for negative or too-large values.
                lDateStamp = BitConverter.ToInt64(xHeader, iHeaderLen + 4)
                If lDateStamp >= 0 AndAlso lDateStamp <= DateTime.MaxValue.ToFileTimeUtc() Then
                    dModTime = DateTime.FromFileTime(lDateStamp)
                End If
                If dModTime.Year > 1970 Then
                    Try
                        ' Errors are ignored here, for example when siMainImages is unset or
                        ' g_SelectedImageIndex is out of range.
                        siMainImages(g_SelectedImageIndex).dLastWrite = dModTime
                    Catch
                    End Try
                End If

                ' This JPEG layout puts a 24-byte prefix before the data, so the first block
                ' carries lSectorSize-24 payload bytes.
                lEnd = iThumbLen + 24
                If lEnd Mod gCacheHeader.lSectorSize Then
                    iBlocks = Int(lEnd / gCacheHeader.lSectorSize) + 1
                Else
                    iBlocks = lEnd / gCacheHeader.lSectorSize
                End If
                iRemain = gCacheHeader.lSectorSize - 24
                iStart = 0
                ReDim gJPGHeader.AllData(iThumbLen - 1)
                lEnd = iThumbLen

                'This for loop copies blocks of image data into the JPEG data stream
                For i = 0 To iBlocks - 1
                    If i > UBound(ImageIndex) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    If i > 0 Then
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512
                    Else
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512 + 24
                    End If
                    If Not ReadCacheData(iOffset, gJPGHeader.AllData, iStart, iRemain) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    iStart = iStart + iRemain
                    lEnd = lEnd - iRemain
                    If i + 1 < iBlocks - 1 Then
                        iRemain = gCacheHeader.lSectorSize
                    ElseIf i + 1 = iBlocks - 1 Then
                        iRemain = lEnd
                    End If
                Next i
                Dim ms As New MemoryStream(gJPGHeader.AllData)
                'We now have an arbitrarily large jpeg data stream which can be used for wallpaper
                Try
                    thisImage = Image.FromStream(ms)
                Catch
                    ShowCacheError()

                    Return Nothing
                End Try
                ReDim g_ImageBytes(gJPGHeader.AllData.Length - 1)
                Array.Copy(gJPGHeader.AllData, g_ImageBytes, gJPGHeader.AllData.Length)
                'Free the JPEG data stream
                ReDim gJPGHeader.AllData(0)

                If thisImage Is Nothing Then
                    ShowCacheError()
                    Return Nothing
                End If

                Return thisImage

            ElseIf xHeader(iHeaderLen + 12) = 137 And xHeader(iHeaderLen + 13) = 80 And _
                   xHeader(iHeaderLen + 14) = 78 And xHeader(iHeaderLen + 15) = 71 Then
                ' Per the comments below, this branch handles a PNG stream. It uses the same
                ' length field, timestamp and 24-byte prefix as the JPEG thumbnail branch above.
                iThumbLen = xHeader(iHeaderLen - 4) + (xHeader(iHeaderLen - 3) * &H100) _
                     + (xHeader(iHeaderLen - 2) * &H10000)
                Dim dModTime As Date
                Dim lDateStamp As Int64
                lDateStamp = BitConverter.ToInt64(xHeader, iHeaderLen + 4)
                If lDateStamp >= 0 AndAlso lDateStamp <= DateTime.MaxValue.ToFileTimeUtc() Then
                    dModTime = DateTime.FromFileTime(lDateStamp)
                End If
                If dModTime.Year > 1970 Then
                    Try
                        siMainImages(g_SelectedImageIndex).dLastWrite = dModTime
                    Catch
                    End Try
                End If
                lEnd = iThumbLen + 24
                If lEnd Mod gCacheHeader.lSectorSize Then
                    iBlocks = Int(lEnd / gCacheHeader.lSectorSize) + 1
                Else
                    iBlocks = lEnd / gCacheHeader.lSectorSize
                End If
                iRemain = gCacheHeader.lSectorSize - 24
                iStart = 0
                ReDim gJPGHeader.AllData(iThumbLen - 1)
                lEnd = iThumbLen
                For i = 0 To iBlocks - 1
                    If i > UBound(ImageIndex) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    If i > 0 Then
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512
                    Else
                        iOffset = (gCacheHeader.lSectorSize * ImageIndex(i)) + 512 + 24
                    End If
                    If Not ReadCacheData(iOffset, gJPGHeader.AllData, iStart, iRemain) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    iStart = iStart + iRemain
                    lEnd = lEnd - iRemain
                    If i + 1 < iBlocks - 1 Then
                        iRemain = gCacheHeader.lSectorSize
                    ElseIf i + 1 = iBlocks - 1 Then
                        iRemain = lEnd
                    End If
                Next i
                Dim ms As New MemoryStream(gJPGHeader.AllData)
                'We now have an arbitrarily large png data stream which can be used for wallpaper
                Try
                    thisImage = Image.FromStream(ms)
                Catch
                    ShowCacheError()

                    Return Nothing
                End Try
                ReDim g_ImageBytes(gJPGHeader.AllData.Length - 1)
                Array.Copy(gJPGHeader.AllData, g_ImageBytes, gJPGHeader.AllData.Length)
                'Free the png data stream
                ReDim gJPGHeader.AllData(0)
                If thisImage Is Nothing Then
                    ShowCacheError()
                    Return Nothing
                End If
                Return thisImage
            Else
                Return Nothing
            End If
        Else   'lStreamSize < lMiniStreamCutoff
            ' SmallIndex gets this entry's chain of mini block numbers. ImageIndex gets the sector
            ' chain of entry 0, whose sectors hold those mini blocks back to back.
            FollowSectorChain(DirectorySlots(iIndex).lStartSector, True, SmallIndex)
            FollowSectorChain(DirectorySlots(0).lStartSector, False, ImageIndex)
            iLastBlock = UBound(SmallIndex)
            ' An empty mini chain leaves nothing to read.
            If iLastBlock < 0 Then
                ShowCacheError()
                Return Nothing
            End If
            ' Mini block n starts n*lMiniBlockSize bytes into entry 0's stream. For example, with
            ' 64-byte mini blocks and 512-byte sectors, block 10 is at byte 640. That is sector
            ' slot 1, 128 bytes in.
            iSizeChange = SmallIndex(0) * gCacheHeader.lMiniBlockSize
            iBlockNum = Int(iSizeChange / gCacheHeader.lSectorSize)
            If iBlockNum < 0 OrElse iBlockNum > UBound(ImageIndex) Then
                ShowCacheError()
                Return Nothing
            End If
            iBlock = ImageIndex(iBlockNum)
            ' The offset is the sector from slot iBlockNum, plus the 512-byte file header, plus
            ' the position inside that sector. For the example above, that is 512*ImageIndex(1) +
            ' 512 + 128.
            iOffset = (gCacheHeader.lSectorSize * iBlock) + 512 + iSizeChange - (iBlockNum * gCacheHeader.lSectorSize)
            iHeaderLen = 12
            lSeek = iOffset + 12 - iHeaderLen
            If siCacheFile.Length < lSeek + 65536 Then
                iSize = siCacheFile.Length - lSeek - 1
            Else
                iSize = 65535
            End If
            If lSeek < 0 OrElse iSize < iHeaderLen + 19 Then
                ShowCacheError()
                Return Nothing
            End If

            ReDim xHeader(iSize)
            siCacheFile.Seek(lSeek, SeekOrigin.Begin)
            siCacheFile.Read(xHeader, 0, iSize + 1)
            If xHeader(iHeaderLen + 16) = 255 And xHeader(iHeaderLen + 17) = 216 And _
               xHeader(iHeaderLen + 18) = 255 And xHeader(iHeaderLen + 19) = 192 Then
                'We have a JPEG image creation header
                gJPGHeader.lImageWidth = xHeader(iHeaderLen + 8) + (xHeader(iHeaderLen + 9) * &H100)
                gJPGHeader.lImageHeight = xHeader(iHeaderLen + 12) + (xHeader(iHeaderLen + 13) * &H100)
                iThumbLen = xHeader(iHeaderLen + 4) + (xHeader(iHeaderLen + 5) * &H100) _
                          + (xHeader(iHeaderLen + 6) * &H10000)
                ' Each mini block carries lMiniBlockSize bytes, and the first one loses 28 to the
                ' prefix.
                iRemain = gCacheHeader.lMiniBlockSize - 28
                iStart = 0
                ReDim gJPGHeader.AllData(iThumbLen - 1)
                'lEnd will now contain the remaining size of the data stream relative to this location in the cache.
                lEnd = iThumbLen
                ' Every mini block in the chain is read, with iLastBlock as the upper bound. Trace
                ' for length 100 with 64-byte mini blocks and two blocks: the reads are 36 and
                ' then 64 bytes.
                For i = 0 To iLastBlock
                    If i > 0 Then
                        iSizeChange = SmallIndex(i) * gCacheHeader.lMiniBlockSize
                        iBlockNum = Int(iSizeChange / gCacheHeader.lSectorSize)
                        If iBlockNum < 0 OrElse iBlockNum > UBound(ImageIndex) Then
                            ShowCacheError()
                            Return Nothing
                        End If
                        iBlock = ImageIndex(iBlockNum)
                        iOffset = (gCacheHeader.lSectorSize * iBlock) + 512 + iSizeChange - (iBlockNum * gCacheHeader.lSectorSize)
                    Else
                        ' The first mini block reuses the offset found before the header peek,
                        ' moved past the prefix.
                        iOffset = iOffset + 28
                    End If
                    If Not ReadCacheData(iOffset, gJPGHeader.AllData, iStart, iRemain) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    iStart = iStart + iRemain
                    lEnd = lEnd - iRemain
                    If i + 1 < iLastBlock Then
                        iRemain = gCacheHeader.lMiniBlockSize
                    ElseIf i + 1 = iLastBlock Then
                        iRemain = lEnd
                    End If
                Next i
                thisImage = PicData.GrabImage()

                ReDim gJPGHeader.AllData(0)

                If thisImage Is Nothing Then
                    ShowCacheError()

                    Return Nothing
                End If
                Return thisImage

            ElseIf xHeader(iHeaderLen) = 255 And xHeader(iHeaderLen + 1) = 216 And _
                   xHeader(iHeaderLen + 2) = 255 And xHeader(iHeaderLen + 3) = 224 Then
                'Seen in WinME/2000: Shorter JPEG header maybe? Totally different from what happens in
                'Win95/98
                iThumbLen = xHeader(iHeaderLen - 4) + (xHeader(iHeaderLen - 3) * &H100) _
                          + (xHeader(iHeaderLen - 2) * &H10000)
                iRemain = gCacheHeader.lMiniBlockSize - 12 ' This is the remaining space in the current block
                iStart = 0
                ReDim gJPGHeader.AllData(iThumbLen - 1)
                lEnd = iThumbLen
                For i = 0 To iLastBlock
                    If i > 0 Then
                        iSizeChange = SmallIndex(i) * gCacheHeader.lMiniBlockSize
                        iBlockNum = Int(iSizeChange / gCacheHeader.lSectorSize)
                        If iBlockNum < 0 OrElse iBlockNum > UBound(ImageIndex) Then
                            ShowCacheError()
                            Return Nothing
                        End If
                        iBlock = ImageIndex(iBlockNum)
                        iOffset = (gCacheHeader.lSectorSize * iBlock) + 512 + iSizeChange - (iBlockNum * gCacheHeader.lSectorSize)
                    Else
                        ' This variant has a 12-byte prefix in the first mini block.
                        iOffset = iOffset + 12
                    End If
                    If Not ReadCacheData(iOffset, gJPGHeader.AllData, iStart, iRemain) Then
                        ShowCacheError()
                        Return Nothing
                    End If
                    iStart = iStart + iRemain
                    lEnd = lEnd - iRemain
                    If i + 1 < iLastBlock Then
                        iRemain = gCacheHeader.lMiniBlockSize
                    ElseIf i + 1 = iLastBlock Then
                        iRemain = lEnd
                    End If
                Next i
                Dim ms As New MemoryStream(gJPGHeader.AllData)
                Try
                    thisImage = Image.FromStream(ms)
                Catch
                    ShowCacheError()

                    Return Nothing
                End Try
                ReDim g_ImageBytes(gJPGHeader.AllData.Length - 1)
                Array.Copy(gJPGHeader.AllData, g_ImageBytes, gJPGHeader.AllData.Length)
                ReDim gJPGHeader.AllData(0)
                If thisImage Is Nothing Then
                    ShowCacheError()

                    Return Nothing
                End If

                Return thisImage
            Else
                ' Mini-stream entries are only handled for the two JPEG layouts above; any other
                ' signature returns Nothing.
                Return Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' Copies iCount bytes from file position lOffset into Buffer, starting at index iStart.
    ''' Because the array is passed by reference, the caller's array is filled. CreateThumbnail
    ''' treats False as a cache error.
    ''' </summary>
    Private Function ReadCacheData(ByVal lOffset As Long, ByVal Buffer() As Byte, ByVal iStart As Integer, ByVal iCount As Integer) As Boolean
        If Buffer Is Nothing OrElse lOffset < 0 Then Return False
        ' Comparing against Buffer.Length - iStart avoids overflowing iStart+iCount. For example,
        ' a buffer of 1000 with iStart 996 and iCount 512 is refused.
        If iStart < 0 OrElse iCount < 0 OrElse iCount > Buffer.Length - iStart Then Return False
        siCacheFile.Seek(lOffset, SeekOrigin.Begin)
        ' True only means the arguments passed the checks; the count returned by Read is not
        ' examined.
        siCacheFile.Read(Buffer, iStart, iCount)
        Return True
    End Function
End Class
End Namespace
