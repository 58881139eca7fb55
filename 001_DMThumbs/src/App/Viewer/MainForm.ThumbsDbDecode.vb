Imports System.ComponentModel
Imports System.IO

Namespace App.Viewer
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Dynamic Declarations"

    Friend WithEvents _openFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents _tabControl As System.Windows.Forms.TabControl
    Friend WithEvents _nextPageButton As System.Windows.Forms.Button
    Friend WithEvents _lblRepRef2 As System.Windows.Forms.Label
    Friend WithEvents _preparedByTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _filenameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _lblRepThumbs As System.Windows.Forms.Label
    Friend WithEvents _hashTextBox As System.Windows.Forms.TextBox

#End Region

#Region "Declarations"

    Private _entries2() As DateEntry

#End Region

    '2.3.9.9 v2, put all the original code in a condition
    '  moved up here so that the IF statement matches the ThumbHash function
    Private Function LoadThumbnail(ByVal ThumbPos As Integer) As System.Drawing.Image

        Dim MainArray() As Byte
        Dim IsBmp As Boolean
        Dim Vcn() As Integer
        Dim StreamVcn() As Integer
        Dim Buffer() As Byte
        Dim TempByte As Byte
        Dim n2 As Integer
        Dim StrmLenImg As Integer
        Dim EntryPos As Integer

        Dim Bitmap As System.Drawing.Image
        Dim Offset As Integer
        Dim CapiLoc As Integer
        Dim CapiLoc2 As Integer
        Dim ReadSize As Integer
        Dim Padding As Integer
        Dim FirstClu As Integer
        Dim FirstVcn As Integer
        Dim NumToLoop2 As Integer
        Dim StrmLen As Integer
        Dim VcnOffset As Integer
        Dim LenToRead As Integer
        Dim Num As Integer
        Dim MS As MemoryStream
        Dim HdrPos As Integer
        Dim BufSize As Integer
        Dim X As Short
        Dim VcnMax As Integer

        Dim T() As Byte
        Dim DateStamp As DateTime
        Dim Ticks As Long
        Dim UTC As DateTime
        Dim UTCticks As Long

        '--- Determine Capi location -----------------------------------------------------------------------
        EntryPos = FindEntryIndex(ThumbPos)

        If EntryPos = -1 Then
            Helpers.GG()
            Return Nothing '2.3.9.9 v2 was Exit Function
        End If

        '2.3.4.7 bug; after opening VIP and selecting file being examined paints 
        ' all the pics causing error that read head of file that is not relevant
        ' to VIP and so is assuming it is thumbdb1.db thumbs that are written to disk
        ' they are not. They are created in memory from pics found using plugin
        'NEW 2.3.14.4
        If _fileStream Is Nothing Then
            Return Nothing '2.3.9.9 v2 was Exit Function
        End If

        If Helpers.CB(EntryPos).G >= Helpers.BX.E Then '2.3.16.0

            Helpers.HM(Helpers.CB(EntryPos).F, False, Vcn)
            CapiLoc = Helpers.BX.A * Helpers.CB(EntryPos).F + 512
            HdrPos = 12
            CapiLoc2 = CapiLoc + 12 - HdrPos

            If _fileStream.Length < CapiLoc2 + 65536 Then
                BufSize = _fileStream.Length - CapiLoc2 - 1 '2.3.4.6
            Else
                BufSize = 65535 '2.3.4.6
            End If
            If BufSize < HdrPos + 19 Then
                Return Nothing
            End If
            ReDim Buffer(BufSize)
            _fileStream.Seek(CapiLoc2, SeekOrigin.Begin)
            _fileStream.Read(Buffer, 0, BufSize + 1)

            If Buffer(HdrPos + 16) = 255 And Buffer(HdrPos + 17) = 216 And Buffer(HdrPos + 18) = 255 And Buffer(HdrPos + 19) = 192 Then  ' ÿØÿÀ
                Helpers.BO.C = Buffer(HdrPos + 8) + Buffer(HdrPos + 9) * 256
                Helpers.BO.B = Buffer(HdrPos + 12) + Buffer(HdrPos + 13) * 256
                StrmLenImg = Buffer(HdrPos + 4) + Buffer(HdrPos + 5) * &H100 + Buffer(HdrPos + 6) * &H100 * &H100
                LenToRead = StrmLenImg + 28

                If LenToRead Mod Helpers.BX.A <> 0 Then
                    NumToLoop2 = Int(LenToRead / Helpers.BX.A) + 1
                Else
                    NumToLoop2 = LenToRead / Helpers.BX.A
                End If
                ReadSize = Helpers.BX.A - 28
                Offset = 0

                ReDim Helpers.BO.D(StrmLenImg - 1)

                LenToRead = StrmLenImg
                For n2 = 0 To NumToLoop2 - 1
                    If n2 > UBound(Vcn) Then Exit For
                    If n2 > 0 Then
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512
                    Else
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512 + 28
                    End If

                    _fileStream.Seek(CapiLoc, SeekOrigin.Begin)
                    ReadInto(Helpers.BO.D, Offset, ReadSize)
                    Offset = Offset + ReadSize
                    LenToRead = LenToRead - ReadSize

                    If n2 + 1 < NumToLoop2 - 1 Then
                        ReadSize = Helpers.BX.A
                    ElseIf n2 + 1 = NumToLoop2 - 1 Then
                        ReadSize = LenToRead
                    End If
                Next

                Bitmap = Buffers.BO()
                ReDim Helpers.BO.D(0)
                If Bitmap Is Nothing Then
                    Helpers.GG()
                    Return Nothing '2.3.9.9 v2 was Exit Function
                End If

                Return Bitmap '2.3.9.9 v2 

            ElseIf Buffer(HdrPos) = 255 And Buffer(HdrPos + 1) = 216 And Buffer(HdrPos + 2) = 255 And Buffer(HdrPos + 3) = 224 Then
                StrmLenImg = Buffer(HdrPos - 4) + Buffer(HdrPos - 3) * &H100 + Buffer(HdrPos - 2) * &H100 * &H100
                LenToRead = StrmLenImg + 12

                If LenToRead Mod Helpers.BX.A <> 0 Then
                    NumToLoop2 = Int(LenToRead / Helpers.BX.A) + 1
                Else
                    NumToLoop2 = LenToRead / Helpers.BX.A
                End If
                ReadSize = Helpers.BX.A - 12
                Offset = 0

                ReDim Helpers.BO.D(StrmLenImg - 1)

                LenToRead = StrmLenImg
                For n2 = 0 To NumToLoop2 - 1
                    If n2 > UBound(Vcn) Then Exit For
                    If n2 > 0 Then
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512
                    Else
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512 + 12
                    End If

                    _fileStream.Seek(CapiLoc, SeekOrigin.Begin)
                    ReadInto(Helpers.BO.D, Offset, ReadSize)
                    Offset = Offset + ReadSize
                    LenToRead = LenToRead - ReadSize

                    If n2 + 1 < NumToLoop2 - 1 Then
                        ReadSize = Helpers.BX.A
                    ElseIf n2 + 1 = NumToLoop2 - 1 Then
                        ReadSize = LenToRead
                    End If
                Next

                MS = New MemoryStream(Helpers.BO.D)
                Try
                    Bitmap = Image.FromStream(MS)
                Catch
                    Helpers.GG()
                    Return Nothing
                End Try

                ReDim Helpers.BM(Helpers.BO.D.Length - 1)
                Array.Copy(Helpers.BO.D, Helpers.BM, Helpers.BO.D.Length)
                ReDim Helpers.BO.D(0)
                If Bitmap Is Nothing Then
                    Helpers.GG()
                    Return Nothing 'was Exit Function '2.3.9.9 v2
                Else
                    Return Bitmap '2.3.9.9 v2 
                End If

            ElseIf Buffer(HdrPos - 12) = &H18 And DecodeBitmaps Then
                '--- CREATE new bmp image -----------------------------------------------------------------
                Helpers.BO.C = Buffer(HdrPos) + Buffer(HdrPos + 1) * &H100
                Helpers.BO.B = Buffer(HdrPos + 4) + Buffer(HdrPos + 5) * &H100
                StrmLen = Buffer(HdrPos + 8) + Buffer(HdrPos + 9) * &H100 + Buffer(HdrPos + 10) * &H100 * &H100

                'Ensure No Padding of 0 or 240 at end of each line of pixels
                If Helpers.BO.C > (Short.MaxValue - 3) \ 3 Then
                    Return Nothing
                End If
                X = 3 * Helpers.BO.C
                While X Mod 4 <> 0
                    X += 1
                End While

                If StrmLen <> CLng(Helpers.BO.B) * X Then
                    If StrmLen = CLng(Helpers.BO.B) * X + CLng(Helpers.BO.B) * X / 3 Then
                        IsBmp = True
                    Else
                        Return Nothing '2.3.9.9 v2 
                    End If
                End If

                'Capi -> specific sizes
                LenToRead = StrmLen + 28

                If LenToRead Mod Helpers.BX.A <> 0 Then
                    NumToLoop2 = Int(LenToRead / Helpers.BX.A) + 1
                Else
                    NumToLoop2 = LenToRead / Helpers.BX.A
                End If
                ReadSize = Helpers.BX.A - 28
                Offset = 0

                If IsBmp = False Then
                    ReDim Buffers.BC(StrmLen - 1)
                Else
                    ReDim MainArray(StrmLen - 1)
                    Padding = CInt(Helpers.BO.B) * X

                    'Remove Padding of 0's (240) after the end of the rows
                    ReDim Buffers.BC(Padding - 1)
                End If

                LenToRead = StrmLen
                For n2 = 0 To NumToLoop2 - 1
                    If n2 > UBound(Vcn) Then Exit For
                    If n2 > 0 Then
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512
                    Else
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512 + 28
                    End If
                    '2.3.2.0
                    _fileStream.Seek(CapiLoc, SeekOrigin.Begin)
                    If IsBmp = False Then
                        ReadInto(Buffers.BC, Offset, ReadSize)
                    Else
                        ReadInto(MainArray, Offset, ReadSize)
                    End If

                    '2.3.2.0
                    Offset = Offset + ReadSize
                    LenToRead = LenToRead - ReadSize

                    If n2 + 1 < NumToLoop2 - 1 Then
                        ReadSize = Helpers.BX.A
                    ElseIf n2 + 1 = NumToLoop2 - 1 Then
                        ReadSize = LenToRead
                    End If
                Next

                If IsBmp = False Then

                    For n2 = 0 To UBound(Buffers.BC) - 2 Step 3
                        TempByte = Buffers.BC(n2)
                        Buffers.BC(n2) = Buffers.BC(n2 + 2)
                        Buffers.BC(n2 + 2) = TempByte
                    Next

                Else
                    'need to swap a lot of bytes to convert back to a true bitmap...at the moment it is upside down

                    'Strip out padding - Pre Compensated above (09-08-15]
                    For n2 = 1 To UBound(MainArray) + 1
                        If n2 Mod 4 <> 0 Then
                            Num = 3 * Int(n2 / 4) + n2 Mod 4
                            Buffers.BC(Num - 1) = MainArray(n2 - 1)
                        End If
                    Next

                    ReDim MainArray(UBound(Buffers.BC))
                    Array.Copy(Buffers.BC, MainArray, Buffers.BC.Length)

                    For n2 = Helpers.BO.B - 1 To 0 Step -1
                        Num = Helpers.BO.B - 1 - n2
                        For m2 As Integer = 0 To Helpers.BO.C * 3 - 1
                            Buffers.BC(Num * X + m2) = MainArray(n2 * X + m2)
                        Next
                    Next
                End If

                'in theory the Buffers.BC array should now contain the raw data for a image generated from CAPI
                'this code will create a bitmap from the array for checking
                ReDim T(Buffers.BC.Length - 1 + 54)
                T(0) = &H42 'B
                T(1) = &H4D 'M header
                Helpers.HL(Buffers.BC.Length - 1 + 1 + 54, T(5), T(4), T(3), T(2)) 'length of image + 54 for header
                T(10) = 54
                T(14) = 40

                Helpers.HL(Helpers.BO.C, T(21), T(20), T(19), T(18)) 'Width
                Helpers.HL(Helpers.BO.B, T(25), T(24), T(23), T(22)) 'Height
                T(26) = 1
                T(28) = 24

                Helpers.HL(Buffers.BC.Length - 1 + 1, T(37), T(36), T(35), T(34)) 'length of image
                Array.Copy(Buffers.BC, 0, T, 54, Buffers.BC.Length - 1 + 1)

                ReDim Helpers.BM(T.Length - 1)
                Array.Copy(T, Helpers.BM, T.Length)

                MS = New MemoryStream(T)
                Bitmap = System.Drawing.Image.FromStream(MS)
                ReDim Helpers.BO.D(0)
                ReDim Buffers.BC(0)
                ReDim T(0)
                If Bitmap Is Nothing Then
                    Helpers.GG()
                    Return Nothing 'was Exit Function '2.3.9.9 v2
                Else
                    Return Bitmap '2.3.9.9 v2
                End If

            ElseIf Buffer(HdrPos + 12) = 255 And Buffer(HdrPos + 13) = 216 And Buffer(HdrPos + 14) = 255 And Buffer(HdrPos + 15) = 224 Then
                'most common thumb
                StrmLenImg = Buffer(HdrPos - 4) + Buffer(HdrPos - 3) * &H100 + Buffer(HdrPos - 2) * &H100 * &H100
                'date stamped thumbs
                Ticks = BitConverter.ToInt64(Buffer, HdrPos + 4)
                DateStamp = DateTime.FromFileTime(Ticks).ToUniversalTime()

                If DateStamp.Year > 1970 Then '2.3.31.0 was Ref
                    Try
                        _entries2(Helpers.BR).B = DateStamp
                    Catch
                    End Try
                End If

                LenToRead = StrmLenImg + 12 + 12

                If LenToRead Mod Helpers.BX.A <> 0 Then
                    NumToLoop2 = Int(LenToRead / Helpers.BX.A) + 1
                Else
                    NumToLoop2 = LenToRead / Helpers.BX.A
                End If
                ReadSize = Helpers.BX.A - 12 - 12
                Offset = 0

                ReDim Helpers.BO.D(StrmLenImg - 1)

                LenToRead = StrmLenImg
                For n2 = 0 To NumToLoop2 - 1
                    If n2 > UBound(Vcn) Then Exit For
                    If n2 > 0 Then
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512
                    Else
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512 + 12 + 12
                    End If
                    _fileStream.Seek(CapiLoc, SeekOrigin.Begin)
                    ReadInto(Helpers.BO.D, Offset, ReadSize)
                    Offset = Offset + ReadSize
                    LenToRead = LenToRead - ReadSize '2.3.2.0

                    If n2 + 1 < NumToLoop2 - 1 Then
                        ReadSize = Helpers.BX.A
                    ElseIf n2 + 1 = NumToLoop2 - 1 Then
                        ReadSize = LenToRead
                    End If
                Next

                MS = New MemoryStream(Helpers.BO.D)
                Try
                    Bitmap = Image.FromStream(MS)
                Catch
                    Helpers.GG()
                    Return Nothing
                End Try 'needs to come before the IF statement, to load bitmap image
                ReDim Helpers.BM(Helpers.BO.D.Length - 1)
                Array.Copy(Helpers.BO.D, Helpers.BM, Helpers.BO.D.Length)
                ReDim Helpers.BO.D(0)
                If Bitmap Is Nothing Then
                    Helpers.GG()
                    Return Nothing 'was Exit Function '2.3.9.9 v2
                Else
                    Return Bitmap '2.3.9.9 v2
                End If

            ElseIf Buffer(HdrPos + 12) = 137 And Buffer(HdrPos + 13) = 80 And Buffer(HdrPos + 14) = 78 And Buffer(HdrPos + 15) = 71 Then
                StrmLenImg = Buffer(HdrPos - 4) + Buffer(HdrPos - 3) * &H100 + Buffer(HdrPos - 2) * &H100 * &H100
                'date stamped thumbs
                UTCticks = BitConverter.ToInt64(Buffer, HdrPos + 4)
                UTC = DateTime.FromFileTime(UTCticks).ToUniversalTime()

                If UTC.Year > 1970 Then '2.3.31.0 was Ref
                    Try
                        _entries2(Helpers.BR).B = UTC
                    Catch
                    End Try
                End If

                LenToRead = StrmLenImg + 12 + 12

                If LenToRead Mod Helpers.BX.A <> 0 Then
                    NumToLoop2 = Int(LenToRead / Helpers.BX.A) + 1
                Else
                    NumToLoop2 = LenToRead / Helpers.BX.A
                End If
                ReadSize = Helpers.BX.A - 12 - 12
                Offset = 0

                ReDim Helpers.BO.D(StrmLenImg - 1)

                LenToRead = StrmLenImg
                For n2 = 0 To NumToLoop2 - 1
                    If n2 > UBound(Vcn) Then Exit For
                    If n2 > 0 Then
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512
                    Else
                        CapiLoc = Helpers.BX.A * Vcn(n2) + 512 + 12 + 12
                    End If
                    _fileStream.Seek(CapiLoc, SeekOrigin.Begin)
                    ReadInto(Helpers.BO.D, Offset, ReadSize)
                    Offset = Offset + ReadSize
                    LenToRead = LenToRead - ReadSize '2.3.2.0

                    If n2 + 1 < NumToLoop2 - 1 Then
                        ReadSize = Helpers.BX.A
                    ElseIf n2 + 1 = NumToLoop2 - 1 Then
                        ReadSize = LenToRead
                    End If
                Next

                MS = New MemoryStream(Helpers.BO.D)
                Try
                    Bitmap = Image.FromStream(MS)
                Catch
                    Helpers.GG()
                    Return Nothing
                End Try    'needs to come before the IF statement, to load bitmap image
                ReDim Helpers.BM(Helpers.BO.D.Length - 1)
                Array.Copy(Helpers.BO.D, Helpers.BM, Helpers.BO.D.Length)
                ReDim Helpers.BO.D(0)
                If Bitmap Is Nothing Then
                    Helpers.GG()
                    Return Nothing 'was Exit Function '2.3.9.9 v2
                Else
                    Return Bitmap '2.3.9.9 v2
                End If

            Else
                '2.3.9.9 v2
                Return Nothing 'was Exit Function
            End If

        Else  '2.3.16.0

            Helpers.HM(Helpers.CB(EntryPos).F, True, StreamVcn)
            Helpers.HM(Helpers.CB(0).F, False, Vcn)
            VcnMax = UBound(StreamVcn)
            If VcnMax < 0 Then
                Return Nothing
            End If
            VcnOffset = StreamVcn(0) * Helpers.BX.B
            FirstVcn = Int(VcnOffset / Helpers.BX.A)
            If FirstVcn < 0 OrElse FirstVcn > UBound(Vcn) Then
                Return Nothing
            End If
            FirstClu = Vcn(FirstVcn)
            CapiLoc = Helpers.BX.A * FirstClu + 512 + VcnOffset - FirstVcn * Helpers.BX.A
            HdrPos = 12
            CapiLoc2 = CapiLoc + 12 - HdrPos
            '2.3.4.6'BugHunt v3
            If _fileStream.Length < CapiLoc2 + 65536 Then
                BufSize = _fileStream.Length - CapiLoc2 - 1
            Else
                BufSize = 65535
            End If
            If BufSize < HdrPos + 19 Then
                Return Nothing
            End If
            ReDim Buffer(BufSize)
            _fileStream.Seek(CapiLoc2, SeekOrigin.Begin)
            _fileStream.Read(Buffer, 0, BufSize + 1)

            If Buffer(HdrPos + 16) = 255 And Buffer(HdrPos + 17) = 216 And Buffer(HdrPos + 18) = 255 And Buffer(HdrPos + 19) = 192 Then  ' ÿØÿÀ
                Helpers.BO.C = Buffer(HdrPos + 8) + Buffer(HdrPos + 9) * 256
                Helpers.BO.B = Buffer(HdrPos + 12) + Buffer(HdrPos + 13) * 256
                StrmLenImg = Buffer(HdrPos + 4) + Buffer(HdrPos + 5) * &H100 + Buffer(HdrPos + 6) * &H100 * &H100

                ReadSize = Helpers.BX.B - 28
                Offset = 0
                ReDim Helpers.BO.D(StrmLenImg - 1)

                LenToRead = StrmLenImg
                For n2 = 0 To VcnMax

                    If n2 > 0 Then
                        VcnOffset = StreamVcn(n2) * Helpers.BX.B
                        FirstVcn = Int(VcnOffset / Helpers.BX.A)
                        If FirstVcn < 0 OrElse FirstVcn > UBound(Vcn) Then Exit For
                        FirstClu = Vcn(FirstVcn)
                        CapiLoc = Helpers.BX.A * FirstClu + 512 + VcnOffset - FirstVcn * Helpers.BX.A
                    Else
                        CapiLoc = CapiLoc + 28 'skip header
                    End If
                    _fileStream.Seek(CapiLoc, SeekOrigin.Begin)
                    ReadInto(Helpers.BO.D, Offset, ReadSize)

                    Offset = Offset + ReadSize
                    LenToRead = LenToRead - ReadSize

                    If n2 + 1 < VcnMax Then
                        ReadSize = Helpers.BX.B
                    ElseIf n2 + 1 = VcnMax Then
                        ReadSize = LenToRead
                    End If
                Next
                Bitmap = Buffers.BO()
                ReDim Helpers.BO.D(0)
                If Bitmap Is Nothing Then
                    Helpers.GG()
                    Return Nothing '2.3.9.9 v2 was Exit Function
                End If

                Return Bitmap '2.3.9.9 v2

            ElseIf Buffer(HdrPos) = 255 And Buffer(HdrPos + 1) = 216 And Buffer(HdrPos + 2) = 255 And Buffer(HdrPos + 3) = 224 Then
                StrmLenImg = Buffer(HdrPos - 4) + Buffer(HdrPos - 3) * &H100 + Buffer(HdrPos - 2) * &H100 * &H100

                ReadSize = Helpers.BX.B - 12
                Offset = 0

                ReDim Helpers.BO.D(StrmLenImg - 1)

                LenToRead = StrmLenImg
                For n2 = 0 To VcnMax

                    If n2 > 0 Then
                        VcnOffset = StreamVcn(n2) * Helpers.BX.B
                        FirstVcn = Int(VcnOffset / Helpers.BX.A)
                        If FirstVcn < 0 OrElse FirstVcn > UBound(Vcn) Then Exit For
                        FirstClu = Vcn(FirstVcn)
                        CapiLoc = Helpers.BX.A * FirstClu + 512 + VcnOffset - FirstVcn * Helpers.BX.A
                    Else
                        CapiLoc = CapiLoc + 12
                    End If

                    _fileStream.Seek(CapiLoc, SeekOrigin.Begin)
                    ReadInto(Helpers.BO.D, Offset, ReadSize)
                    Offset = Offset + ReadSize
                    LenToRead = LenToRead - ReadSize '2.3.2.0

                    If n2 + 1 < VcnMax Then
                        ReadSize = Helpers.BX.B
                    ElseIf n2 + 1 = VcnMax Then
                        ReadSize = LenToRead
                    End If
                Next

                MS = New MemoryStream(Helpers.BO.D)
                Try
                    Bitmap = Image.FromStream(MS)
                Catch
                    Helpers.GG()
                    Return Nothing
                End Try

                ReDim Helpers.BM(Helpers.BO.D.Length - 1)
                Array.Copy(Helpers.BO.D, Helpers.BM, Helpers.BO.D.Length)
                ReDim Helpers.BO.D(0)
                If Bitmap Is Nothing Then
                    Helpers.GG()
                    Return Nothing '2.3.9.9 v2 was Exit Function
                Else
                    Return Bitmap '2.3.9.9 v2
                End If

            Else
                Return Nothing 'was Exit Function '2.3.9.9 v2
            End If

        End If 'no VCN offset

    End Function

    Private Sub ReadInto(ByVal Target() As Byte, ByVal Offset As Integer, ByVal Count As Integer)
        If Target Is Nothing OrElse Offset < 0 OrElse Offset >= Target.Length Then Return
        If Count > Target.Length - Offset Then Count = Target.Length - Offset
        If Count > 0 Then _fileStream.Read(Target, Offset, Count)
    End Sub

End Class
End Namespace
