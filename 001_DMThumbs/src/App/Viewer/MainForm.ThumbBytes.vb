' Pulls thumbnail images out of a block-structured container through the shared _fileStream, and
' also decodes entry records and standalone image byte ranges. LoadThumbnail maps a position to an
' entry with FindEntryIndex and gets the entry's block chain from Helpers.GetFileBlocks. It then
' probes the first bytes to choose a JPEG or 24-bit bitmap layout and gathers the payload block by
' block, each read being a Seek followed by ReadBlockPart. It reads Helpers.Header and
' Helpers.Entries, and returns Nothing while _fileStream is Nothing. LoadImageFromFile and
' LoadImageWithData read one byte range from a path or a supplied stream and decode it, while
' ParseDirectoryEntry and ParseShortEntry turn little-endian records with 56- and 48-byte fixed
' parts into ImageInfo values.
Namespace App.Viewer
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Private _components As System.ComponentModel.IContainer
    Friend WithEvents openFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents tabControl As System.Windows.Forms.TabControl
    Friend WithEvents lblRepRef2 As System.Windows.Forms.Label
    Friend WithEvents preparedByTextBox As System.Windows.Forms.TextBox
    Friend WithEvents lblRepThumbs As System.Windows.Forms.Label
    Friend WithEvents hashTextBox As System.Windows.Forms.TextBox

  ''' <summary>
  ''' Equals 1,073,741,824, that is 2^30.
  ''' </summary>
  Friend Const GigabyteBytes As Integer = &H40000000
  ''' <summary>
  ''' Container stream read by LoadThumbnail and ReadBlockPart; every read there is preceded by a
  ''' Seek, so its position carries no meaning between calls.
  ''' </summary>
  Private _fileStream As IO.FileStream
  ''' <summary>
  ''' Only the regular-block path of LoadThumbnail checks this; when False, bitmap-layout entries
  ''' there give Nothing.
  ''' </summary>
  Friend DecodeBitmaps As Boolean
  Private _isLoading As Boolean
  Private _previousCursor As Cursor
  Private _busyCursor As Cursor

  ''' <summary>
  ''' Returns the image of the entry FindEntryIndex maps ThumbPos to, or Nothing. Entries at or
  ''' above Helpers.Header.MiniStreamCutoff are read through their own block chain, and smaller ones
  ''' through mini blocks addressed inside entry 0's chain. The first stream bytes pick the layout:
  ''' a 28-byte header before a JPEG starting FF D8 FF C0, a 12-byte header before one starting FF
  ''' D8 FF E0, or a 28-byte header before raw 24-bit pixels when byte 0 is 24. tmpBD receives the
  ''' decoded bytes, except in the FF C0 case, where it is left unchanged.
  ''' </summary>
  Private Function LoadThumbnail(ThumbPos As Integer, ByRef tmpBD() As Byte) As Image
    Dim bD() As Byte
    Dim bDTmp() As Byte
    Dim bDWMF_Data(0) As Byte
    Dim Read_Length As Integer
    Dim JPEG_Begin As Integer
    Dim block_No As Integer
    Dim block_First() As Integer
    Dim start_address As Integer
    Dim fn_return As Image
    Dim FromBlock() As Integer
    Dim FinishAdd As Integer
    Dim i_CurrentFirstPart As Integer
    Dim block_Cur As Integer
    Dim prev_block As Integer
    Dim i_First As Integer


    Dim info As Helpers.ImageInfo
    Dim FirstPart_Length As Integer
    Dim SecondPart_Length As Short
    Dim DataSize As Integer

    Dim i As Integer
    Dim jj As Integer
    Dim ii As Integer
    Dim bytCpp As Byte


    Dim SplitImage As Boolean
    Dim tmpPointer As Integer
    Dim LastBlockAddr As Integer
    Dim FirstDataBlock As Integer
    Dim lonCurrentFile As Integer


    SplitImage = False


    ' A result of -1 means no entry matched; the file lock is released before giving up.
    block_No = FindEntryIndex(ThumbPos)

    If block_No = -1 Then
      Helpers.UnlockFile()
      Return Nothing
    End If

    If _fileStream Is Nothing Then Return Nothing
    ' Large entries: block_First receives the entry's regular block chain, in stream order.
    If Helpers.Entries(block_No).Size >= Helpers.Header.MiniStreamCutoff Then
      Helpers.GetFileBlocks(Helpers.Entries(block_No).StartBlock, False, block_First)


      ' A block's byte address is BlockSize * block number + 512; here it is the entry's first
      ' block.
      start_address = Helpers.Header.BlockSize * Helpers.Entries(block_No).StartBlock + 512

      JPEG_Begin = 12


      ' JPEG_Begin is 12, so prev_block equals start_address and the probe starts at the entry's
      ' first byte.
      prev_block = start_address + 12 - JPEG_Begin

      ' Reads up to 65,536 bytes (indexes 0..Read_Length), fewer near the end of the file; the
      ' probe must reach index JPEG_Begin + 19 = 31 for the signature checks below.
      If _fileStream.Length < prev_block + 65536 Then
        Read_Length = _fileStream.Length - prev_block - 1
      Else
        Read_Length = 65535
      End If
      If Read_Length < JPEG_Begin + 19 Then Return Nothing
      ReDim bD(Read_Length)


      _fileStream.Seek(prev_block, IO.SeekOrigin.Begin)
      _fileStream.Read(bD, 0, Read_Length + 1)

      ' A JPEG SOI marker (FF D8) followed by an FF C0 marker at offset 28 means the 28-byte
      ' header precedes the JPEG.
      If bD(JPEG_Begin + 16) = &HFF And
             bD(JPEG_Begin + 17) = &HD8 And
             bD(JPEG_Begin + 18) = &HFF And
             bD(JPEG_Begin + 19) = &HC0 Then

        ' Width and height are 16-bit little-endian values at header offsets 20 and 24.
        info.Width = bD(JPEG_Begin + 8) + bD(JPEG_Begin + 9) * 256

        info.Height = bD(JPEG_Begin + 12) + bD(JPEG_Begin + 13) * 256


        ' The payload length is a 24-bit little-endian value at offsets 16..18, so it is at most
        ' 16,777,215 bytes.
        lonCurrentFile = bD(JPEG_Begin + 4) + bD(JPEG_Begin + 5) * 256 + bD(JPEG_Begin + 6) * 256 * 256
        FirstDataBlock = lonCurrentFile + 28


        ' Number of blocks covering header plus payload, rounded up. Example: BlockSize 512 and
        ' payload 1000 give 1028 bytes; 1028 Mod 512 = 4, so Int(2.01) + 1 = 3 blocks.
        If FirstDataBlock Mod Helpers.Header.BlockSize <> 0 Then
          LastBlockAddr = Int(FirstDataBlock / Helpers.Header.BlockSize) + 1
        Else
          LastBlockAddr = FirstDataBlock / Helpers.Header.BlockSize
        End If

        ' The first block yields only BlockSize - 28 payload bytes, because the header occupies
        ' its start.
        FirstPart_Length = Helpers.Header.BlockSize - 28
        tmpPointer = 0

        ' The chain must list at least LastBlockAddr blocks, or indexing block_First would fail.
        If LastBlockAddr - 1 > UBound(block_First) Then Return Nothing

        ReDim info.Data(lonCurrentFile - 1)
        ' From here on, FirstDataBlock counts the payload bytes not yet read.
        FirstDataBlock = lonCurrentFile

        For i_First = 0 To LastBlockAddr - 1

          If i_First > 0 Then
            start_address = Helpers.Header.BlockSize * block_First(i_First) + 512
          Else
            ' Only the first block skips the header.
            start_address = Helpers.Header.BlockSize * block_First(i_First) + 512 + 28
          End If

          _fileStream.Seek(start_address, IO.SeekOrigin.Begin)
          ' ReadBlockPart clamps the count to the space left in info.Data, so a final block cannot
          ' overrun it.
          ReadBlockPart(info.Data, tmpPointer, FirstPart_Length)

          tmpPointer += FirstPart_Length
          FirstDataBlock -= FirstPart_Length


          ' The next read length is a whole block for middle blocks and the remainder for the
          ' last. Continuing the example: 484 bytes, then 512, leaving 4 for the third block (484
          ' + 512 + 4 = 1000).
          If i_First + 1 < LastBlockAddr - 1 Then
            FirstPart_Length = Helpers.Header.BlockSize
          ElseIf i_First + 1 = LastBlockAddr - 1 Then
            FirstPart_Length = FirstDataBlock
          End If


        Next

        ' The result comes from Buffers.CreateImage; tmpBD is not written on this path.
        fn_return = Buffers.CreateImage()


        ' Shrinks the payload buffer to one element once the image exists.
        ReDim info.Data(0)


        If fn_return Is Nothing Then
          Call Helpers.UnlockFile()

          Return Nothing
        End If

        Return fn_return
      ElseIf bD(JPEG_Begin) = &HFF And
                 bD(JPEG_Begin + 1) = &HD8 And
                 bD(JPEG_Begin + 2) = &HFF And
                 bD(JPEG_Begin + 3) = &HE0 Then


        ' FF D8 FF E0 at offset 12 means a 12-byte header precedes the JPEG; its length is the
        ' 24-bit little-endian value at offsets 8..10.
        lonCurrentFile = bD(JPEG_Begin - 4) + bD(JPEG_Begin - 3) * 256 + bD(JPEG_Begin - 2) * 256 * 256
        ' Same rounding as above with a 12-byte header. Example: BlockSize 512 and payload 500
        ' give 512 bytes, exactly 1 block, read as 500 bytes starting 12 bytes in.
        FirstDataBlock = lonCurrentFile + 12


        If FirstDataBlock Mod Helpers.Header.BlockSize <> 0 Then
          LastBlockAddr = Int(FirstDataBlock / Helpers.Header.BlockSize) + 1
        Else
          LastBlockAddr = FirstDataBlock / Helpers.Header.BlockSize
        End If

        FirstPart_Length = Helpers.Header.BlockSize - 12
        tmpPointer = 0

        If LastBlockAddr - 1 > UBound(block_First) Then Return Nothing

        ReDim info.Data(lonCurrentFile - 1)
        FirstDataBlock = lonCurrentFile

        For i_First = 0 To LastBlockAddr - 1

          If i_First > 0 Then
            start_address = Helpers.Header.BlockSize * block_First(i_First) + 512
          Else
            start_address = Helpers.Header.BlockSize * block_First(i_First) + 512 + 12
          End If

          _fileStream.Seek(start_address, IO.SeekOrigin.Begin)
          ReadBlockPart(info.Data, tmpPointer, FirstPart_Length)

          tmpPointer += FirstPart_Length
          FirstDataBlock -= FirstPart_Length


          If i_First + 1 < LastBlockAddr - 1 Then
            FirstPart_Length = Helpers.Header.BlockSize
          ElseIf i_First + 1 = LastBlockAddr - 1 Then
            FirstPart_Length = FirstDataBlock
          End If


        Next
        ' The MemoryStream stays open, because an Image created by Image.FromStream needs its
        ' stream for as long as the image is used.
        Dim tmpstream As New IO.MemoryStream(info.Data)
        fn_return = Image.FromStream(tmpstream)
        ' tmpBD gets its own copy of the JPEG bytes, so clearing info.Data below leaves it intact.
        tmpBD = New Byte(info.Data.Length - 1) {}
        Array.Copy(info.Data, tmpBD, info.Data.Length)

        'reset info.Data
        ReDim info.Data(0)


        If fn_return Is Nothing Then
          Call Helpers.UnlockFile()

          Return Nothing
        End If

        Return fn_return

      ElseIf bD(JPEG_Begin - 12) = 24 And DecodeBitmaps Then
        ' Bitmap layout, taken only when byte 0 is 24 and DecodeBitmaps is set: width is at
        ' offsets 12..13, height at 16..17, the pixel byte count at 20..22 (24-bit little-endian),
        ' and pixels start at offset 28.
        info.Width = bD(JPEG_Begin) + bD(JPEG_Begin + 1) * 256

        info.Height = bD(JPEG_Begin + 4) + bD(JPEG_Begin + 5) * 256


        DataSize = bD(JPEG_Begin + 8) + bD(JPEG_Begin + 9) * 256 + bD(JPEG_Begin + 10) * 256 * 256

        ' Bounds the width so that 3 * Width plus up to 3 padding bytes still fits the Short row
        ' length.
        If info.Width > (Short.MaxValue - 3) \ 3 Then Return Nothing
        ' Row length is 3 bytes per pixel rounded up to a multiple of 4; a width of 10 gives 30,
        ' padded to 32.
        SecondPart_Length = 3 * info.Width

        Do While SecondPart_Length Mod 4 <> 0

          SecondPart_Length = SecondPart_Length + 1
        Loop

        ' Two sizes are accepted: plain, Height * row length bytes, or split, with a third more.
        ' Example: width 4 and height 2 give a row of 12; plain needs 24 bytes and split needs 24
        ' + 2 * 12 / 3 = 32; any other size returns Nothing.
        If DataSize <> CLng(info.Height) * CLng(SecondPart_Length) Then
          If DataSize = CLng(info.Height) * CLng(SecondPart_Length) + CInt(info.Height) * SecondPart_Length / 3 Then
            SplitImage = True
          Else
            Return Nothing


          End If
        End If

        ' Same block count and first-block reduction as the JPEG cases, with a 28-byte header.
        FirstDataBlock = DataSize + 28

        If FirstDataBlock Mod Helpers.Header.BlockSize <> 0 Then
          LastBlockAddr = Int(FirstDataBlock / Helpers.Header.BlockSize) + 1
        Else
          LastBlockAddr = FirstDataBlock / Helpers.Header.BlockSize
        End If

        FirstPart_Length = Helpers.Header.BlockSize - 28
        tmpPointer = 0
        If LastBlockAddr - 1 > UBound(block_First) Then Return Nothing
        ' The plain layout is read straight into the output buffer; the split layout goes to bDTmp
        ' and is packed down to Height * row length bytes afterwards.
        If Not SplitImage Then
          ReDim bDWMF_Data(DataSize - 1)
        Else
          ReDim bDTmp(DataSize - 1)
          Dim num As Integer = CInt(info.Height) * SecondPart_Length

          ReDim bDWMF_Data(num - 1)
        End If
        FirstDataBlock = DataSize

        For i_First = 0 To LastBlockAddr - 1

          If i_First > 0 Then
            start_address = Helpers.Header.BlockSize * block_First(i_First) + 512
          Else
            start_address = Helpers.Header.BlockSize * block_First(i_First) + 512 + 28
          End If

          _fileStream.Seek(start_address, IO.SeekOrigin.Begin)
          If Not SplitImage Then
            ReadBlockPart(bDWMF_Data, tmpPointer, FirstPart_Length)
          Else
            ReadBlockPart(bDTmp, tmpPointer, FirstPart_Length)
          End If

          tmpPointer += FirstPart_Length
          FirstDataBlock -= FirstPart_Length


          If i_First + 1 < LastBlockAddr - 1 Then
            FirstPart_Length = Helpers.Header.BlockSize
          ElseIf i_First + 1 = LastBlockAddr - 1 Then
            FirstPart_Length = FirstDataBlock
          End If


        Next

        ' Each 3-byte group (x, y, z) becomes (z, y, x) across the whole buffer, padding included,
        ' without regard to row ends. Only the plain layout is rearranged; the split layout is
        ' flipped vertically instead.
        If Not SplitImage Then
          For jj = 0 To UBound(bDWMF_Data) - 2 Step 3
            bytCpp = bDWMF_Data(jj)
            bDWMF_Data(jj) = bDWMF_Data(jj + 2)
            bDWMF_Data(jj + 2) = bytCpp
          Next jj
        Else
          ' Drops every fourth byte of bDTmp and packs the rest. jj counts from 1, jj Mod 4 = 0
          ' marks the dropped byte, and byte jj - 1 lands at 3 * Int(jj / 4) + jj Mod 4 - 1. In
          ' the example, 32 bytes become 24: bytes 0, 1 and 2 stay, byte 3 is dropped, and byte 4
          ' moves to 3.
          For jj = 1 To UBound(bDTmp) + 1
            i = jj Mod 4
            If i = 0 Then

            Else
              ii = 3 * Int(jj / 4) + (jj Mod 4)

              bDWMF_Data(ii - 1) = bDTmp(jj - 1)
            End If
          Next jj
          ' Copies the packed rows, then writes them back in reverse row order, so row 0 becomes
          ' row Height - 1. Only Width * 3 bytes per row are moved; padding bytes keep the values
          ' from the packing step.
          Dim tmppArr(UBound(bDWMF_Data)) As Byte
          Array.Copy(bDWMF_Data, tmppArr, bDWMF_Data.Length)
          For JM As Integer = info.Height - 1 To 0 Step -1
            ii = info.Height - 1 - JM
            For KM As Integer = 0 To info.Width * 3 - 1


              bDWMF_Data((ii * SecondPart_Length) + KM) = tmppArr((JM * SecondPart_Length) + KM)
            Next
          Next
        End If

        ' Builds a BMP file in memory: a 54-byte header (a 14-byte file header plus a 40-byte info
        ' header) followed by the pixel rows.
        Dim tmpbd1(bDWMF_Data.Length - 1 + 54) As Byte
        'bmp signature
        tmpbd1(0) = &H42 'B
        tmpbd1(1) = &H4D 'M
        'lengte bestand
        Helpers.SetLong((bDWMF_Data.Length - 1 + 1) + 54, tmpbd1(5), tmpbd1(4), tmpbd1(3), tmpbd1(2))
        ' Offset 10 holds the pixel data start, 0x36 = 54, and offset 14 the info header size, 40.
        ' Helpers.SetLong is passed the four target bytes from highest index to lowest.
        tmpbd1(10) = &H36
        tmpbd1(14) = 40

        ' Width goes to offset 18 and height to offset 22; a positive height marks bottom-up rows
        ' in BMP.
        Helpers.SetLong(info.Width, tmpbd1(21), tmpbd1(20), tmpbd1(19), tmpbd1(18))
        Helpers.SetLong(info.Height, tmpbd1(25), tmpbd1(24), tmpbd1(23), tmpbd1(22))
        ' One colour plane and 24 bits per pixel.
        tmpbd1(26) = 1
        tmpbd1(28) = 24

        'lengte bestand
        Helpers.SetLong(bDWMF_Data.Length - 1 + 1, tmpbd1(37), tmpbd1(36), tmpbd1(35), tmpbd1(34))

        ' Pixels start at offset 54; in the plain example, 24 pixel bytes give a 78-byte file.
        Array.Copy(bDWMF_Data, 0, tmpbd1, 54, (bDWMF_Data.Length - 1 + 1))
        ' tmpBD receives a copy of the complete BMP bytes.
        tmpBD = New Byte(tmpbd1.Length - 1) {}
        Array.Copy(tmpbd1, tmpBD, tmpbd1.Length)
        Dim tmpstream As New IO.MemoryStream(tmpbd1)
        fn_return = Image.FromStream(tmpstream)


        ReDim info.Data(0)
        ReDim bDWMF_Data(0)

        ReDim tmpbd1(0)
        If fn_return Is Nothing Then
          Call Helpers.UnlockFile()

          Return Nothing
        End If

        Return fn_return

      End If

      ' Signatures that match none of the layouts, or a bitmap while DecodeBitmaps is False, give
      ' Nothing.
      Return Nothing

    Else
      ' Small entries: FromBlock receives the entry's mini-block chain, and block_First receives
      ' the regular chain of entry 0, through which the mini blocks are addressed.
      Helpers.GetFileBlocks(Helpers.Entries(block_No).StartBlock, True, FromBlock)
      Helpers.GetFileBlocks(Helpers.Entries(0).StartBlock, False, block_First)

      ' i_First is the last index of the mini chain; an empty chain returns Nothing.
      i_First = UBound(FromBlock)
      If i_First < 0 Then Return Nothing

      ' Maps a mini block to a file address. Its byte offset in entry 0's data is index *
      ' MiniBlockSize; FinishAdd picks the containing regular block, and the rest is the offset
      ' inside that block. Example: MiniBlockSize 64, BlockSize 512 and mini block 10 give byte
      ' 640, so FinishAdd is 1, the inside offset is 128, and the address is BlockSize *
      ' block_First(1) + 512 + 128.
      prev_block = FromBlock(0) * Helpers.Header.MiniBlockSize
      FinishAdd = Int(prev_block / Helpers.Header.BlockSize)
      If FinishAdd < 0 OrElse FinishAdd > UBound(block_First) Then Return Nothing


      block_Cur = block_First(FinishAdd)
      start_address = Helpers.Header.BlockSize * block_Cur + 512 + prev_block - FinishAdd * Helpers.Header.BlockSize

      JPEG_Begin = 12


      prev_block = start_address + 12 - JPEG_Begin

      If _fileStream.Length < prev_block + 65536 Then
        Read_Length = _fileStream.Length - prev_block - 1
      Else
        Read_Length = 65535
      End If
      If Read_Length < JPEG_Begin + 19 Then Return Nothing
      ReDim bD(Read_Length)


      _fileStream.Seek(prev_block, IO.SeekOrigin.Begin)
      _fileStream.Read(bD, 0, Read_Length + 1)

      ' Same signatures and header offsets as for large entries; here the payload is gathered mini
      ' block by mini block.
      If bD(JPEG_Begin + 16) = &HFF And
       bD(JPEG_Begin + 17) = &HD8 And
       bD(JPEG_Begin + 18) = &HFF And
       bD(JPEG_Begin + 19) = &HC0 Then

        info.Width = bD(JPEG_Begin + 8) + bD(JPEG_Begin + 9) * 256

        info.Height = bD(JPEG_Begin + 12) + bD(JPEG_Begin + 13) * 256


        lonCurrentFile = bD(JPEG_Begin + 4) + bD(JPEG_Begin + 5) * 256 + bD(JPEG_Begin + 6) * 256 * 256

        ' The loop covers every mini block in the chain: the first gives MiniBlockSize - 28 bytes,
        ' middle ones MiniBlockSize, and the last lonCurrentFile - tmpPointer. Example: a payload
        ' of 100 with MiniBlockSize 64 and two blocks reads 36 bytes, then 64.
        FirstPart_Length = Helpers.Header.MiniBlockSize - 28
        tmpPointer = 0


        ReDim info.Data(lonCurrentFile - 1)

        For i_CurrentFirstPart = 0 To i_First

          If i_CurrentFirstPart > 0 Then
            prev_block = FromBlock(i_CurrentFirstPart) * Helpers.Header.MiniBlockSize
            FinishAdd = Int(prev_block / Helpers.Header.BlockSize)


            ' Rejects mini blocks that fall beyond entry 0's chain.
            If FinishAdd < 0 OrElse FinishAdd > UBound(block_First) Then Return Nothing
            block_Cur = block_First(FinishAdd)
            start_address = Helpers.Header.BlockSize * block_Cur + 512 + prev_block - FinishAdd * Helpers.Header.BlockSize
          Else

            ' The first mini block's address was computed before the loop; only the header is
            ' skipped.
            start_address += 28

          End If

          _fileStream.Seek(start_address, IO.SeekOrigin.Begin)
          ReadBlockPart(info.Data, tmpPointer, FirstPart_Length)

          tmpPointer += FirstPart_Length


          If i_CurrentFirstPart + 1 < i_First Then
            FirstPart_Length = Helpers.Header.MiniBlockSize
          ElseIf i_CurrentFirstPart + 1 = i_First Then
            FirstPart_Length = lonCurrentFile - tmpPointer
          End If
        Next

        ' As in the large-entry path, the image comes from Buffers.CreateImage and tmpBD is left
        ' unchanged.
        fn_return = Buffers.CreateImage()


        ReDim info.Data(0)


        If fn_return Is Nothing Then
          Call Helpers.UnlockFile()

          Return Nothing
        End If

        Return fn_return
      ElseIf bD(JPEG_Begin) = &HFF And
         bD(JPEG_Begin + 1) = &HD8 And
         bD(JPEG_Begin + 2) = &HFF And
         bD(JPEG_Begin + 3) = &HE0 Then


        ' 12-byte-header JPEG gathered from mini blocks; the size is read from offsets 8..10 as
        ' before.
        lonCurrentFile = bD(JPEG_Begin - 4) + bD(JPEG_Begin - 3) * 256 + bD(JPEG_Begin - 2) * 256 * 256

        FirstPart_Length = Helpers.Header.MiniBlockSize - 12
        tmpPointer = 0


        ReDim info.Data(lonCurrentFile - 1)

        For i_CurrentFirstPart = 0 To i_First
          If i_CurrentFirstPart > 0 Then

            prev_block = FromBlock(i_CurrentFirstPart) * Helpers.Header.MiniBlockSize
            FinishAdd = Int(prev_block / Helpers.Header.BlockSize)


            If FinishAdd < 0 OrElse FinishAdd > UBound(block_First) Then Return Nothing
            block_Cur = block_First(FinishAdd)
            start_address = Helpers.Header.BlockSize * block_Cur + 512 + prev_block - FinishAdd * Helpers.Header.BlockSize
          Else
            start_address += 12
          End If

          _fileStream.Seek(start_address, IO.SeekOrigin.Begin)
          ReadBlockPart(info.Data, tmpPointer, FirstPart_Length)

          tmpPointer += FirstPart_Length


          If i_CurrentFirstPart + 1 < i_First Then
            FirstPart_Length = Helpers.Header.MiniBlockSize
          ElseIf i_CurrentFirstPart + 1 = i_First Then
            FirstPart_Length = lonCurrentFile - tmpPointer
          End If


        Next
        ' Decoded from info.Data with the stream left open for the image; tmpBD receives a
        ' separate copy.
        Dim tmpstream As New IO.MemoryStream(info.Data)
        fn_return = Image.FromStream(tmpstream)
        tmpBD = New Byte(info.Data.Length - 1) {}
        Array.Copy(info.Data, tmpBD, info.Data.Length)

        'reset info.Data
        ReDim info.Data(0)


        If fn_return Is Nothing Then
          Call Helpers.UnlockFile()

          Return Nothing

        End If
        Return fn_return
      End If

      ' Mini-stream entries have no bitmap case, so anything but the two JPEG signatures returns
      ' Nothing.
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Reads from the current position of _fileStream into buffer at offset, clamping count to the
  ''' space left. It returns 0 without reading when nothing fits; otherwise it returns the byte
  ''' count FileStream.Read reports, which may be less than asked. Callers Seek first.
  ''' </summary>
  Private Function ReadBlockPart(buffer() As Byte, offset As Integer, count As Integer) As Integer
    Dim available As Integer = buffer.Length - offset
    If count > available Then count = available
    If count <= 0 Then Return 0
    Return _fileStream.Read(buffer, offset, count)
  End Function

  ''' <summary>
  ''' Reads iSize bytes at iOffset from fsin when one is given, otherwise from szFile opened
  ''' read-only with ReadWrite sharing. It keeps the bytes in Helpers.LastImageData and decodes
  ''' them. A stream it opens itself is closed on every return, while a supplied one is left open.
  ''' Errors opening the file propagate to the caller; read and decode errors yield Nothing.
  ''' </summary>
  Private Function LoadImageFromFile(ByVal szFile As String, ByVal iOffset As Integer, ByVal iSize As Integer,
                              Optional ByVal fsin As IO.FileStream = Nothing) As Image
    Dim fsx As IO.FileStream = Nothing
    Dim blnConnected As Boolean = False
    If fsin Is Nothing Then
      fsx = New IO.FileStream(szFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
      blnConnected = False
    Else
      blnConnected = True
    End If

    If (Not blnConnected) AndAlso fsx Is Nothing Then
      Return Nothing
    End If
    'no file without size
    If iSize <= 0 Then
      If Not blnConnected Then fsx.Close()
      Return Nothing
    End If

    'no overlap please
    If iOffset < 0 Then
      If Not blnConnected Then fsx.Close()
      Return Nothing
    End If
    If Not blnConnected Then
      ' Long arithmetic keeps iSize + iOffset from overflowing: 2,000,000,000 + 500,000,000
      ' exceeds Integer.MaxValue but is still compared correctly.
      If CLng(iSize) + iOffset > fsx.Length Then fsx.Close() : Return Nothing
    Else
      If CLng(iSize) + iOffset > fsin.Length Then Return Nothing
    End If

    Dim an As Byte() = New Byte(iSize - 1) {}

    Try
      If Not blnConnected Then
        fsx.Seek(iOffset, IO.SeekOrigin.Begin)
        fsx.Read(an, 0, iSize)
        fsx.Close()
      Else
        fsin.Seek(iOffset, IO.SeekOrigin.Begin)
        fsin.Read(an, 0, iSize)
      End If
      Helpers.LastImageData = New Byte(an.Length - 1) {}
      'save imagedata to re-use when saving file
      Helpers.LastImageData = an

      ' The MemoryStream wraps the same array that Helpers.LastImageData holds, so the ReDim only
      ' rebinds the local name. The stream stays open, as Image.FromStream requires, and decoding
      ' uses embedded colour management and validates the data.
      Dim str1 As New IO.MemoryStream(an)
      ReDim an(0)
      Dim functi As Image = Image.FromStream(str1, True, True)
      Return functi
    Catch ex As Exception
      If Not blnConnected Then fsx.Close()
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Same checks, reads and stream ownership as LoadImageFromFile, but the bytes reach the caller
  ''' through tmpThumbData instead of Helpers.LastImageData.
  ''' </summary>
  Private Function LoadImageWithData(ByVal szFile As String, ByVal iOffset As Integer, ByVal iSize As Integer,
                              ByRef tmpThumbData As Byte(),
                              Optional ByVal fsin As IO.FileStream = Nothing) As Image
    Dim fsx As IO.FileStream = Nothing
    Dim blnConnected As Boolean = False
    If fsin Is Nothing Then
      fsx = New IO.FileStream(szFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
      blnConnected = False
    Else
      blnConnected = True
    End If

    If (Not blnConnected) AndAlso fsx Is Nothing Then
      Return Nothing
    End If
    'no file without size
    If iSize <= 0 Then
      If Not blnConnected Then fsx.Close()
      Return Nothing
    End If

    'no overlap please
    If iOffset < 0 Then
      If Not blnConnected Then fsx.Close()
      Return Nothing
    End If
    If Not blnConnected Then
      If CLng(iSize) + iOffset > fsx.Length Then fsx.Close() : Return Nothing
    Else
      If CLng(iSize) + iOffset > fsin.Length Then Return Nothing
    End If

    Dim an As Byte() = New Byte(iSize - 1) {}

    Try
      If Not blnConnected Then
        fsx.Seek(iOffset, IO.SeekOrigin.Begin)
        fsx.Read(an, 0, iSize)
        fsx.Close()
      Else
        fsin.Seek(iOffset, IO.SeekOrigin.Begin)
        fsin.Read(an, 0, iSize)
      End If
      tmpThumbData = New Byte(an.Length - 1) {}
      'save imagedata to re-use when saving file
      tmpThumbData = an

      Dim str1 As New IO.MemoryStream(an)
      ReDim an(0)
      Dim functi As Image = Image.FromStream(str1, True, True)
      Return functi
    Catch ex As Exception
      If Not blnConnected Then fsx.Close()
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Decodes one entry record at iOffset in bD into info, returning False if the record or its
  ''' identifier runs past bD. The fixed part is 56 bytes of little-endian fields: hash at 8,
  ''' extension at 16..23, identifier length at 24, extra length at 28, data size at 32, reserved at
  ''' 36, and data and header checksums at 40 and 48. iFileOffset is bD's position in the file and
  ''' is used only for DataOffset.
  ''' </summary>
  Private Function ParseDirectoryEntry(ByVal bD() As Byte, ByVal iOffset As Integer, ByVal iFileOffset As Integer, ByRef info As ImageInfo) As Boolean
    Dim read_byte(7) As Byte
    Dim en As System.Text.Encoding = System.Text.Encoding.Unicode
    Dim Add_nullValue As Boolean = False
    Dim xxp As Integer


    Dim xp As Integer
    Dim xx As Integer

    ' Checked before any fixed field is read.
    If (iOffset + 56) > bD.Length Then Return False
    info.Hash = bD(iOffset + 8) + (CType(bD(iOffset + 9), ULong) << 8) + (CType(bD(iOffset + 10), ULong) << 16) + (CType(bD(iOffset + 11), ULong) << 24) + (CType(bD(iOffset + 12), ULong) << 32) + (CType(bD(iOffset + 13), ULong) << 40) + (CType(bD(iOffset + 14), ULong) << 48) + (CType(bD(iOffset + 15), ULong) << 56)

    ' The extension is up to 8 bytes read as UTF-16, ending at the first even index whose byte is
    ' 0. Example: 6A 00 70 00 67 00 00 00 stops at i = 6 and keeps 6 bytes, or 3 characters. A 0
    ' at i = 0 means no extension, and without any 0 all 8 bytes (4 characters) are used.
    For i As Integer = 0 To 7
      If (i = 0 Or (i = 2) Or (i = 4) Or (i = 6)) AndAlso bD(iOffset + 16 + i) = 0 Then
        If i > 1 Then

          ReDim Preserve read_byte(i - 1)
        Else
          Add_nullValue = True
        End If
        Exit For
      Else
        read_byte(i) = bD(iOffset + 16 + i)
      End If
    Next
    If Not Add_nullValue Then
      info.Extension = en.GetString(read_byte)
    Else
      info.Extension = Helpers.CleanString("")
      Add_nullValue = False
    End If

    ' 32-bit lengths with the top bit of the last byte masked off, so each stays within
    ' 0..2,147,483,647 and cannot overflow Integer.
    xxp = bD(iOffset + 24) + bD(iOffset + 25) * 256 + bD(iOffset + 26) * &H10000 + (bD(iOffset + 27) And &H7F) * 256 * &H10000
    xx = bD(iOffset + 28) + bD(iOffset + 29) * 256 + bD(iOffset + 30) * &H10000 + (bD(iOffset + 31) And &H7F) * 256 * &H10000
    ' The identifier of xxp bytes follows the 56-byte fixed part and is decoded as UTF-16.
    If xxp > 0 Then
      If (CLng(iOffset) + 56 + xxp) > bD.Length Then Return False
      ReDim read_byte(xxp - 1)
      For xp = 0 To xxp - 1
        read_byte(xp) = bD(iOffset + 56 + xp)
      Next
      info.Identifier = en.GetString(read_byte)
    Else
      info.Identifier = Helpers.CleanString("")
    End If

    info.DataSize = bD(iOffset + 32) + bD(iOffset + 33) * 256 + bD(iOffset + 34) * &H10000 + (bD(iOffset + 35) And &H7F) * 256 * &H10000
    info.Reserved = bD(iOffset + 36) + bD(iOffset + 37) * 256 + bD(iOffset + 38) * &H10000 + (bD(iOffset + 39) And &H7F) * 256 * &H10000

    ' Data follows the identifier and xx further bytes. Example: iFileOffset 1000, iOffset 200,
    ' xxp 20 and xx 4 give 1000 + 200 + 56 + 20 + 4 = 1280. Entries without data get -1.
    If info.DataSize > 0 Then
      info.DataOffset = iFileOffset + iOffset + 56 + xxp + xx
    Else
      info.DataOffset = -1
    End If

    info.DataChecksum = bD(iOffset + 40) + (CType(bD(iOffset + 41), ULong) << 8) + (CType(bD(iOffset + 42), ULong) << 16) + (CType(bD(iOffset + 43), ULong) << 24) + (CType(bD(iOffset + 44), ULong) << 32) + (CType(bD(iOffset + 45), ULong) << 40) + (CType(bD(iOffset + 46), ULong) << 48) + (CType(bD(iOffset + 47), ULong) << 56)
    info.HeaderChecksum = bD(iOffset + 48) + (CType(bD(iOffset + 49), ULong) << 8) + (CType(bD(iOffset + 50), ULong) << 16) + (CType(bD(iOffset + 51), ULong) << 24) + (CType(bD(iOffset + 52), ULong) << 32) + (CType(bD(iOffset + 53), ULong) << 40) + (CType(bD(iOffset + 54), ULong) << 48) + (CType(bD(iOffset + 55), ULong) << 56)
    Return True


  End Function

  ''' <summary>
  ''' Decodes the 48-byte record variant: hash at 8, identifier length at 16, extra length at 20,
  ''' data size at 24, reserved at 28, and checksums at 32 and 40, with the identifier right after
  ''' the fixed part. No extension is read from the record; info.Extension is always set from
  ''' Helpers.CleanString(""). Returns False when bD is too short.
  ''' </summary>
  Private Function ParseShortEntry(bD() As Byte, iOffset As Integer, iFileOffset As Integer, ByRef info As ImageInfo) As Boolean
    Dim read_byte() As Byte
    Dim en As System.Text.Encoding = System.Text.Encoding.Unicode
    Dim Add_nullValue As Boolean = False

    Dim xx As Integer
    Dim xxx As Integer


    If (iOffset + 48) > bD.Length Then Return False
    info.Hash = bD(iOffset + 8) + (CType(bD(iOffset + 9), ULong) << 8) + (CType(bD(iOffset + 10), ULong) << 16) + (CType(bD(iOffset + 11), ULong) << 24) + (CType(bD(iOffset + 12), ULong) << 32) + (CType(bD(iOffset + 13), ULong) << 40) + (CType(bD(iOffset + 14), ULong) << 48) + (CType(bD(iOffset + 15), ULong) << 56)

    Add_nullValue = True


    If Not Add_nullValue Then
      info.Extension = en.GetString(read_byte)
    Else
      info.Extension = Helpers.CleanString("")
      Add_nullValue = False
    End If

    Dim xp As Integer

    xx = bD(iOffset + 16) + bD(iOffset + 17) * 256 + bD(iOffset + 18) * &H10000 + (bD(iOffset + 19) And &H7F) * 256 * &H10000

    xxx = bD(iOffset + 20) + bD(iOffset + 21) * 256 + bD(iOffset + 22) * &H10000 + (bD(iOffset + 23) And &H7F) * 256 * &H10000
    If xx > 0 Then
      If (CLng(iOffset) + 48 + xx) > bD.Length Then
        Return False
      End If
      ReDim read_byte(xx - 1)
      For xp = 0 To xx - 1
        read_byte(xp) = bD(iOffset + 48 + xp)
      Next
      info.Identifier = en.GetString(read_byte)
    Else
      info.Identifier = Helpers.CleanString("")
    End If

    info.DataSize = bD(iOffset + 24) + bD(iOffset + 25) * 256 + bD(iOffset + 26) * &H10000 + (bD(iOffset + 27) And &H7F) * 256 * &H10000
    info.Reserved = bD(iOffset + 28) + bD(iOffset + 29) * 256 + bD(iOffset + 30) * &H10000 + (bD(iOffset + 31) And &H7F) * 256 * &H10000

    ' DataOffset is iFileOffset + iOffset + 48 + xx + xxx, or -1 when DataSize is 0; for example,
    ' 0 + 100 + 48 + 10 + 2 = 160.
    If info.DataSize > 0 Then
      info.DataOffset = iFileOffset + iOffset + 48 + xx + xxx
    Else
      info.DataOffset = -1
    End If
    info.DataChecksum = bD(iOffset + 32) + (CType(bD(iOffset + 33), ULong) << 8) + (CType(bD(iOffset + 34), ULong) << 16) + (CType(bD(iOffset + 35), ULong) << 24) + (CType(bD(iOffset + 36), ULong) << 32) + (CType(bD(iOffset + 37), ULong) << 40) + (CType(bD(iOffset + 38), ULong) << 48) + (CType(bD(iOffset + 39), ULong) << 56)
    info.HeaderChecksum = bD(iOffset + 40) + (CType(bD(iOffset + 41), ULong) << 8) + (CType(bD(iOffset + 42), ULong) << 16) + (CType(bD(iOffset + 43), ULong) << 24) + (CType(bD(iOffset + 44), ULong) << 32) + (CType(bD(iOffset + 45), ULong) << 40) + (CType(bD(iOffset + 46), ULong) << 48) + (CType(bD(iOffset + 47), ULong) << 56)
    Return True


  End Function

  ''' <summary>
  ''' Gives each listed control a new 8.25-point regular Font in Helpers.ControlFontName, with AEB
  ''' getting it through its DefaultCellStyle. Each assignment creates a separate Font instance.
  ''' </summary>
  Private Sub ApplyFonts()
    Dim cntrlFontName As String
    cntrlFontName = Helpers.ControlFontName

    Me.ABF.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ABL.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ABI.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFG.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEY.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEX.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEZ.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEJ.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEF.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEE.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEP.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEN.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEL.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFI.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFM.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFL.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFK.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFA.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFJ.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AED.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)

    Me.AEG.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEO.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEM.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEK.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFC.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFD.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFE.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFF.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AFN.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)

    Me.AER.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AET.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEU.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEV.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AES.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)

    Me.ACW.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)

    Me.ADN.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.AEB.DefaultCellStyle.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADV.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADU.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADT.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ACY.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADD.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ACZ.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADB.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADA.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADG.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADS.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADJ.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADQ.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADL.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADC.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADE.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADI.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADH.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADF.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADR.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADM.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADP.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ADK.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)
    Me.ABB.Font = New Drawing.Font(cntrlFontName, 8.25!, Drawing.FontStyle.Regular)

  End Sub

End Class
End Namespace
