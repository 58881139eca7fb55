''' <summary>
''' Writes small thumbcache files as the program reads them: an index t_idx.db (IMMM,
''' version 20, 40-byte records) and its companions t_32.db, t_96.db, t_256.db, t_1024.db (CMMM, version 20, 56-byte
''' entry headers). Entry i has hash Hash(i), FILETIME EntryTime(i), flags 0, name EntryName(i) and in each size file
''' a JPEG of size x size pixels (ImageBytes(i, size)). Companions are found by Replace("idx", size) on the whole
''' path, so dir must not contain "idx". Each CMMM file also opens directly (type byte and count in its header).
''' </summary>
Public Module CacheFiles
    Public ReadOnly Sizes() As Integer = {32, 96, 256, 1024}
    Private ReadOnly images As New Dictionary(Of String, Byte())

    ''' <summary>Writes the index and its four companions with count entries; returns the index path.</summary>
    Public Function WriteIndexSet(ByVal dir As String, ByVal count As Integer) As String
        Directory.CreateDirectory(dir)
        Dim offsets(count - 1, 3) As Integer
        For k As Integer = 0 To 3
            Using w As New BinaryWriter(File.Create(Path.Combine(dir, "t_" & Sizes(k) & ".db")))
                w.Write(&H4D4D4D43) : w.Write(20) : w.Write(k) : w.Write(0) : w.Write(0) : w.Write(count)
                For i As Integer = 0 To count - 1
                    Dim name() As Byte = Text.Encoding.Unicode.GetBytes(EntryName(i))
                    Dim data() As Byte = ImageBytes(i, Sizes(k))
                    Dim pad As Integer = (8 - (56 + name.Length) Mod 8) Mod 8
                    offsets(i, k) = CInt(w.BaseStream.Position)
                    w.Write(&H4D4D4D43) : w.Write(56 + name.Length + pad + data.Length) : w.Write(Hash(i))
                    w.Write(Text.Encoding.Unicode.GetBytes("jpg")) : w.Write(CShort(0))
                    w.Write(name.Length) : w.Write(pad) : w.Write(data.Length) : w.Write(0)
                    w.Write(Hash(i) Xor CULng(data.Length)) : w.Write(Hash(i) Xor CULng(k))
                    w.Write(name) : w.Write(New Byte(pad - 1) {}) : w.Write(data)
                Next
            End Using
        Next
        Dim idx As String = Path.Combine(dir, "t_idx.db")
        Using w As New BinaryWriter(File.Create(idx))
            w.Write(&H4D4D4D49) : w.Write(20) : w.Write(0) : w.Write(count) : w.Write(0L)
            For i As Integer = 0 To count - 1
                w.Write(Hash(i)) : w.Write(EntryTime(i).ToFileTime()) : w.Write(0)
                For k As Integer = 0 To 3 : w.Write(offsets(i, k)) : Next
                w.Write(0)
            Next
        End Using
        Return idx
    End Function

    ''' <summary>Hash (key) of entry i; never 0.</summary>
    Public Function Hash(ByVal i As Integer) As ULong
        Return &H1234ABCD00000000UL + CULng(i) * &H10001UL + 1UL
    End Function

    ''' <summary>Identifier (name) of entry i in the size files.</summary>
    Public Function EntryName(ByVal i As Integer) As String
        Return "pic" & i & ".jpg"
    End Function

    ''' <summary>Time stamp of entry i in the index.</summary>
    Public Function EntryTime(ByVal i As Integer) As Date
        Return New Date(2020, 3, 4, 5, 6, 7).AddMinutes(i)
    End Function

    ''' <summary>The JPEG bytes of entry i at one size (a square filled with a colour of its own); the same bytes each call.</summary>
    Public Function ImageBytes(ByVal i As Integer, ByVal size As Integer) As Byte()
        Dim key As String = i & "/" & size
        If Not images.ContainsKey(key) Then
            Using bmp As New Bitmap(size, size), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream
                g.Clear(Color.FromArgb((i * 53) Mod 256, (i * 97 + 40) Mod 256, (i * 151 + 80) Mod 256))
                bmp.Save(ms, ImageFormat.Jpeg)
                images(key) = ms.ToArray()
            End Using
        End If
        Return images(key)
    End Function
End Module
