Namespace DMThumbs
''' <summary>
''' The licence block file (licence.dat in the data folder) and the small routines of the licence
''' re-check. Offsets the re-check reads: 5-29 user, 30-33 install day (hex), 41-55 code ended by
''' "0", 62-64 expiry marker, 65-72 volume serial (hex, 8), 73-76 state, 86-89 last day (hex).
''' </summary>
Public Module Licence

    ''' <summary>Bytes a licence block holds at least (offsets 0 to 89 are read).</summary>
    Private Const RegBlockSize As Integer = 90

    Private ReadOnly Property RegBlockPath As String
        Get
            Return System.IO.Path.Combine(AppGlobals.AppDataFolder, "licence.dat")
        End Get
    End Property

    ''' <summary>Reads the licence block into buf; False when the file is missing or too short to be one.</summary>
    Public Function ReadRegBlock(ByRef buf() As Byte) As Boolean
        If String.IsNullOrEmpty(AppGlobals.AppDataFolder) OrElse Not System.IO.File.Exists(RegBlockPath) Then Return False
        Dim data() As Byte = System.IO.File.ReadAllBytes(RegBlockPath)
        If data.Length < RegBlockSize Then Return False
        buf = data
        Return True
    End Function

    ''' <summary>Licence state at start: the user name (bytes 5-29) and code (from 41, ended by "0") of the
    ''' licence block, checked by the validator; False when there is no block.</summary>
    Public Function StartLicState() As Boolean
        Dim buf() As Byte = Nothing
        If Not ReadRegBlock(buf) Then Return False
        Dim user As String = "", code As String = ""
        For i As Integer = 5 To 29 : user &= Chr(buf(i)) : Next
        For i As Integer = 41 To 55
            If buf(i) = 48 Then Exit For
            code &= Chr(buf(i))
        Next
        Return RegCheck.IsValidRegCode(user, code)
    End Function

    ''' <summary>Writes buf as the licence block.</summary>
    Public Sub WriteRegBlock(ByVal buf() As Byte)
        System.IO.File.WriteAllBytes(RegBlockPath, buf)
    End Sub

    ''' <summary>Left-pads s with pad up to width characters.</summary>
    Public Sub PadString(ByRef s As String, ByVal pad As String, ByVal width As Integer)
        s = s.PadLeft(width, pad.Chars(0))
    End Sub

    ''' <summary>Hex text to Integer ("AFC8" gives 45000).</summary>
    Public Function HexToInt(ByVal s As String) As Integer
        Return Convert.ToInt32(s, 16)
    End Function

    ''' <summary>MD5 of the text (UTF-8) as 32 upper-case hex digits.</summary>
    Public Function BuildCode(ByVal s As String) As String
        Dim md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        Try
            Dim hash() As Byte = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(s))
            Dim sb As New System.Text.StringBuilder(hash.Length * 2)
            For Each b As Byte In hash
                sb.Append(b.ToString("X2"))
            Next
            Return sb.ToString()
        Finally
            If md5 IsNot Nothing Then md5.Dispose()
        End Try
    End Function

End Module
End Namespace
