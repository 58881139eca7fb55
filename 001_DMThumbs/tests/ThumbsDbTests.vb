''' <summary>A Thumbs.db (compound file) opened the way a file named on the command line is, and its listing.</summary>
Public Class ThumbsDbTests
    Private Shared ReadOnly Stamp As New Date(2021, 3, 4, 5, 6, 0, DateTimeKind.Local)

    ''' <summary>JPEG of w x h pixels of colour c plus up to noise - 1 per channel (noise makes it large: out of the mini stream).</summary>
    Private Shared Function Jpeg(ByVal w As Integer, ByVal h As Integer, ByVal c As Color, ByVal noise As Integer) As Byte()
        Dim r As New Random(w)
        Using bmp As New Bitmap(w, h), ms As New MemoryStream
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    bmp.SetPixel(x, y, Color.FromArgb(Math.Min(255, c.R + r.Next(noise)), Math.Min(255, c.G + r.Next(noise)), Math.Min(255, c.B + r.Next(noise))))
                Next
            Next
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Writes a Thumbs.db: streams names(i) in layout B (12-byte header, JPEG from +12); stream 0 is a big
    ''' red JPEG, the others small blue ones (mini stream); a Catalog naming item k "img<k>.jpg" at Stamp + k hours.
    ''' With dib, stream 0 is instead a 40 x 40 bitmap in the 24-bit layout (header 24, width at 12, height at 16, pixel
    ''' bytes at 20, rows from 28), each pixel stored R, G, B = 200, 40, 0. With bare, every stream holds its JPEG in the
    ''' 28-byte layout (length at 16, width at 20, height at 24), without the segments before its frame header, and
    ''' stream 2 is big as well.</summary>
    Friend Shared Function WriteDb(ByVal dir As String, ByVal names() As String, Optional ByVal ver As OpenMcdf.Version = OpenMcdf.Version.V3, Optional ByVal dib As Boolean = False, Optional ByVal bare As Boolean = False) As String
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "Thumbs.db")
        Dim cat As New MemoryStream, bw As New BinaryWriter(cat)
        bw.Write(CUShort(16)) : bw.Write(CUShort(7)) : bw.Write(names.Length) : bw.Write(96) : bw.Write(96)
        Using root = OpenMcdf.RootStorage.Create(file, ver)
            For i As Integer = 0 To names.Length - 1
                Dim img() As Byte = If(i = 0, Jpeg(200, 150, Color.FromArgb(190, 0, 0), 60), Jpeg(16, 12, Color.Blue, 1))
                Using s = root.CreateStream(names(i))
                    If dib AndAlso i = 0 Then
                        Dim head(27) As Byte, pixels(40 * 40 * 3 - 1) As Byte
                        head(0) = 24 : head(12) = 40 : head(16) = 40
                        BitConverter.GetBytes(pixels.Length).CopyTo(head, 20)
                        For p As Integer = 0 To pixels.Length - 1 Step 3
                            pixels(p) = 200 : pixels(p + 1) = 40
                        Next
                        s.Write(head, 0, 28) : s.Write(pixels, 0, pixels.Length)
                    ElseIf bare Then
                        If i = 2 Then img = Jpeg(200, 150, Color.FromArgb(190, 0, 0), 60)
                        Dim pos As Integer = 2
                        Do While img(pos + 1) <> &HC0
                            pos += 2 + img(pos + 2) * 256 + img(pos + 3)
                        Loop
                        img = New Byte() {&HFF, &HD8}.Concat(img.Skip(pos)).ToArray()
                        Dim head(27) As Byte
                        Dim size As Size = If(i Mod 2 = 0, New Size(200, 150), New Size(16, 12))
                        BitConverter.GetBytes(img.Length).CopyTo(head, 16)
                        BitConverter.GetBytes(size.Width).CopyTo(head, 20) : BitConverter.GetBytes(size.Height).CopyTo(head, 24)
                        s.Write(head, 0, 28) : s.Write(img, 0, img.Length)
                    Else
                        s.Write(BitConverter.GetBytes(12), 0, 4) : s.Write(BitConverter.GetBytes(1), 0, 4)
                        s.Write(BitConverter.GetBytes(img.Length), 0, 4) : s.Write(img, 0, img.Length)
                    End If
                End Using
                Dim name() As Byte = Text.Encoding.Unicode.GetBytes("img" & (i + 1) & ".jpg" & ChrW(0))
                bw.Write(16 + name.Length + 4) : bw.Write(i + 1) : bw.Write(Stamp.AddHours(i + 1).ToFileTime()) : bw.Write(name) : bw.Write(0)
            Next
            Using s = root.CreateStream("Catalog")
                s.Write(cat.ToArray(), 0, CInt(cat.Length))
            End Using
        End Using
        Return file
    End Function

    Private Shared boxes As Boxes

    ''' <summary>Starts the window as MyApplication does with file named on the command line (Load keeps CommandLineFile/CommandLineFilePending, the
    ''' first Shown/Activated runs tbStart); shown collects the boxes.</summary>
    Private Shared Function Open(ByVal file As String, ByVal shown As List(Of String)) As DMThumbs.frmMain
        boxes = New Boxes(shown, MsgBoxResult.Ok)
        Const fl = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim app As Object = Program.MyApplication()
        app.GetType().GetMethod("OnCreateMainForm", fl).Invoke(app, Nothing)
        Dim f As DMThumbs.frmMain = app.GetType().GetProperty("MainForm", fl Or Reflection.BindingFlags.Public).GetValue(app)
        GetType(DMThumbs.frmMain).GetField("CommandLineFile", fl).SetValue(f, file)
        GetType(DMThumbs.frmMain).GetField("CommandLineFilePending", fl).SetValue(f, True)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Shared Sub Cleanup(ByVal f As DMThumbs.frmMain, ByVal dir As String)
        boxes.Dispose()
        f.Close()
        Try
            Directory.Delete(dir, True)
        Catch
        End Try
    End Sub

    Private Shared Function NewDir() As String
        Return Path.Combine(Path.GetTempPath(), "tdb-" & Guid.NewGuid.ToString("N"))
    End Function

    Private Shared Function CentrePixel(ByVal f As DMThumbs.frmMain, ByVal key As String) As Color
        Return CType(f.IL1.Images(key), Bitmap).GetPixel(32, 32)
    End Function

    <Fact>
    Public Sub OpenListsNamesDatesAndImagesOfBigAndMiniStreams()
        Dim dir As String = NewDir()
        Dim file = WriteDb(dir, {"1", "2", "3", "4", "5", "6", "7"})
        Dim shown As New List(Of String), f = Open(file, shown)
        Try
            Assert.Empty(shown)
            Assert.True(DMThumbs.AppGlobals.DirectorySlots(1).lStreamSize >= 4096 AndAlso DMThumbs.AppGlobals.DirectorySlots(2).lStreamSize < 4096)
            Assert.Equal(7, f.lvwCacheDetails.Items.Count)
            For k As Integer = 1 To 7
                Dim row = f.lvwCacheDetails.Items(k - 1), d = Stamp.AddHours(k)
                Assert.Equal({CStr(k), "img" & k & ".jpg", d.ToShortDateString & " " & d.ToShortTimeString}, {row.Text, row.SubItems(1).Text, row.SubItems(2).Text})
            Next
            Assert.Equal(7, f.lvwCacheThumbs.Items.Count)
            For i As Integer = 0 To 5
                Assert.Equal("img" & (i + 1) & ".jpg", f.lvwCacheThumbs.Items(i).Text)
                Assert.Equal("th" & i, f.lvwCacheThumbs.Items(i).ImageKey)
            Next
            Dim big = CentrePixel(f, "th0"), mini = CentrePixel(f, "th1")
            Assert.True(big.R > 150 AndAlso big.B < 100, big.ToString)
            Assert.True(mini.B > 150 AndAlso mini.R < 100, mini.ToString)
            Assert.Equal("RJKK", CStr(f.lvwCacheThumbs.Items(6).Tag)) ' trial: no image after the allowance
        Finally
            Cleanup(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub UnsupportedVersionShowsTheCodesMessage()
        Dim dir As String = NewDir()
        Dim file = WriteDb(dir, {"1", "2"}, OpenMcdf.Version.V4)
        Dim shown As New List(Of String), f = Open(file, shown)
        Try
            Assert.Single(shown)
            Assert.Contains("$9;FOK;IKBIIWLDZ4IWPFXoKJdS^g[]ckdgcddhk]](", shown(0))
            Assert.Equal(0, f.lvwCacheDetails.Items.Count)
        Finally
            Cleanup(f, dir)
        End Try
    End Sub

    ''' <summary>LoadThumbsDbFile/RenumberEntries: names all tens are divided by ten, other gaps renumbered 1..n; a name out of place rejects the file.</summary>
    <Theory>
    <InlineData("10,20,30", True)>
    <InlineData("3,5,9", True)>
    <InlineData("1,3,2", False)>
    Public Sub NamesAreRenumberedOrTheFileRejected(ByVal names As String, ByVal listed As Boolean)
        Dim dir As String = NewDir()
        Dim file = WriteDb(dir, names.Split(","c))
        Dim shown As New List(Of String), f = Open(file, shown)
        Try
            Assert.Equal(If(listed, 0, 1), shown.Count)
            Assert.Equal(If(listed, 3, 0), f.lvwCacheDetails.Items.Count)
            If listed Then
                Assert.Equal({"img1.jpg", "img2.jpg", "img3.jpg"}, f.lvwCacheThumbs.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                Assert.True(CentrePixel(f, "th2").B > 150)
            End If
        Finally
            Cleanup(f, dir)
        End Try
    End Sub

    ''' <summary>Renumbered names let the readers take the bitmap layout: its R and B bytes are swapped, G stays.</summary>
    <Fact>
    Public Sub BitmapThumbnailKeepsItsColours()
        Dim dir As String = NewDir()
        Dim shown As New List(Of String), f = Open(WriteDb(dir, {"10", "20", "30"}, dib:=True), shown)
        Try
            Assert.Equal(3, f.lvwCacheDetails.Items.Count)
            Dim c As Color = CentrePixel(f, "th0")
            Assert.True(c.R > 150 AndAlso c.G < 100 AndAlso c.B < 60, c.ToString)
        Finally
            Cleanup(f, dir)
        End Try
    End Sub
End Class
