''' <summary>Preview of a selected thumbnail (sizes, zoom, rotate, pan) and saving it, on files CacheFiles writes.</summary>
Public Class PreviewTests
    Private Const Fl = BindingFlags.Instance Or BindingFlags.NonPublic
    Private Shared boxes As Boxes

    ''' <summary>Opens file as one named on the command line (tbStart → OpenImageDatabase); boxes go to shown.</summary>
    Private Shared Function Open(ByVal file As String, ByVal shown As List(Of String)) As DMThumbs.frmMain
        boxes = New Boxes(shown, MsgBoxResult.Yes)
        Dim f = Program.Start()
        GetType(DMThumbs.frmMain).GetField("CommandLineFile", Fl).SetValue(f, file)
        GetType(DMThumbs.frmMain).GetField("CommandLineFilePending", Fl).SetValue(f, True)
        Program.Run(f, "tbStart")
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>Selects thumbnail n alone, as a click does.</summary>
    Private Shared Sub Pick(ByVal f As DMThumbs.frmMain, ByVal n As Integer)
        f.lvwCacheThumbs.SelectedItems.Clear()
        f.lvwCacheThumbs.Items(n).Selected = True
        Application.DoEvents()
    End Sub

    Private Shared Sub Click(ByVal f As DMThumbs.frmMain, ByVal handler As String, ByVal times As Integer)
        For k As Integer = 1 To times
            Program.Run(f, handler, f, EventArgs.Empty)
        Next
        Application.DoEvents()
    End Sub

    ''' <summary>Runs a save handler; a timer types target into SFD1 (Mono's dialog) and presses its Save button.</summary>
    Private Shared Sub SaveAs(ByVal f As DMThumbs.frmMain, ByVal handler As String, ByVal target As String)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim dlg As Form = GetType(CommonDialog).GetField("form", Fl).GetValue(f.SFD1)
                               If dlg Is Nothing OrElse Not dlg.Visible Then Return
                               t.Stop()
                               CType(GetType(FileDialog).GetField("fileNameComboBox", Fl).GetValue(f.SFD1), Control).Text = target
                               CType(GetType(FileDialog).GetField("openSaveButton", Fl).GetValue(f.SFD1), Button).PerformClick()
                           End Sub
        t.Start()
        Program.Run(f, handler, f, EventArgs.Empty)
        t.Dispose()
    End Sub

    ''' <summary>Overwrites bytes of a file at pos.</summary>
    Private Shared Sub Patch(ByVal file As String, ByVal pos As Integer, ByVal data() As Byte)
        Using s As New FileStream(file, FileMode.Open)
            s.Seek(pos, SeekOrigin.Begin)
            s.Write(data, 0, data.Length)
        End Using
    End Sub

    ''' <summary>Puts a w x h JPEG (zero-padded) in place of entry i's image in the 256 file.</summary>
    Private Shared Sub Reshape(ByVal ix As String, ByVal i As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim entry As Integer = BitConverter.ToInt32(File.ReadAllBytes(ix), 24 + 40 * i + 28)
        Dim head() As Byte = File.ReadAllBytes(ix.Replace("idx", "256"))
        Dim data(CacheFiles.ImageBytes(i, 256).Length - 1) As Byte
        Using bmp As New Bitmap(w, h), ms As New MemoryStream
            bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            ms.ToArray().CopyTo(data, 0)
        End Using
        Patch(ix.Replace("idx", "256"), entry + 56 + BitConverter.ToInt32(head, entry + 24) + BitConverter.ToInt32(head, entry + 28), data)
    End Sub

    Private Shared Function NewDir() As String
        Return Path.Combine(Path.GetTempPath(), "pvw-" & Guid.NewGuid.ToString("N"))
    End Function

    Private Shared Sub Done(ByVal f As DMThumbs.frmMain, ByVal dir As String)
        boxes.Dispose()
        f.Close()
        Try
            Directory.Delete(dir, True)
        Catch
        End Try
    End Sub

    Private Shared Function Lines(ByVal f As DMThumbs.frmMain) As String
        Return String.Join("|", f.lstResults.Items.Cast(Of Object).Select(Function(o) o.ToString()))
    End Function

    <Fact>
    Public Sub SelectedEntryShowsItsImageAndDetailsAtEachSize()
        Dim dir = NewDir(), shown As New List(Of String)
        Dim f = Open(CacheFiles.WriteIndexSet(dir, 8), shown)
        Try
            Pick(f, 1)
            Assert.True(f.rad256.Checked)
            Assert.True(f.rad32.Enabled And f.rad96.Enabled And f.rad1024.Enabled)
            Assert.Contains("Size: " & Hex(CacheFiles.Hash(1)), Lines(f))
            Assert.Contains("pic1.jpg", Lines(f))
            For Each r In {f.rad96, f.rad32, f.rad1024, f.rad256}
                Dim size As Integer = CInt(r.Name.Substring(3))
                r.Checked = True
                Application.DoEvents()
                Assert.Equal(New Size(size, size), f.picThumb.Image.Size)
                Assert.Equal(CacheFiles.ImageBytes(1, size), DMThumbs.AppGlobals.g_ImageBytes)
                Assert.Contains(If(size = 32, "pic1.jpg", "jpg"), Lines(f))
            Next
            Assert.Empty(shown)
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub ZoomStopsAtItsLimitsRotateTurnsThePictureAndItPans()
        Dim dir = NewDir(), shown As New List(Of String)
        Dim ix = CacheFiles.WriteIndexSet(dir, 3)
        Reshape(ix, 0, 200, 100)
        Dim f = Open(ix, shown)
        Try
            Pick(f, 0)
            Assert.Equal(New Size(200, 100), f.picThumb.Image.Size)
            Click(f, "btnZoomIn_Click", 12)
            Assert.Equal(New Size(600, 300), f.picThumb.Image.Size)
            Assert.False(f.btnZoomIn.Enabled)
            Assert.True(f.btnZoomOut.Enabled)
            Assert.True(f.hs1.Visible And f.vs1.Visible)
            ' pan: drag 40 pixels left, then the scroll bar back to the start
            Dim left As Integer = f.picThumb.Left
            Program.Run(f, "picThumb_MouseDown", f, New MouseEventArgs(MouseButtons.Left, 1, 100, 10, 0))
            Program.Run(f, "picThumb_MouseMove", f, New MouseEventArgs(MouseButtons.Left, 0, 60, 10, 0))
            Program.Run(f, "picThumb_MouseUp", f, New MouseEventArgs(MouseButtons.Left, 1, 60, 10, 0))
            Assert.Equal(left - 40, f.picThumb.Left)
            f.hs1.Value = 0
            Assert.Equal(0, f.picThumb.Left)
            Click(f, "btnZoomOut_Click", 12)
            Assert.Equal(New Size(50, 25), f.picThumb.Image.Size)
            Assert.True(f.btnZoomIn.Enabled)
            Assert.False(f.btnZoomOut.Enabled)
            Assert.False(f.hs1.Visible Or f.vs1.Visible)
            Click(f, "btnZoomIn_Click", 1)
            Click(f, "btnRotateLeft_Click", 1)
            Assert.Equal(New Size(50, 100), f.picThumb.Image.Size)
            Assert.Equal(New Size(100, 200), DMThumbs.AppGlobals.g_Image.Size)
            Click(f, "btnRotateRight_Click", 1)
            Assert.Equal(New Size(100, 50), f.picThumb.Image.Size)
            Assert.Empty(shown)
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub The1024RecordIsSeenOnScreen()
        Dim dir = NewDir(), shown As New List(Of String)
        Dim f = Open(CacheFiles.WriteIndexSet(dir, 3), shown)
        Try
            Pick(f, 1)
            f.rad1024.Checked = True
            f.Location = Point.Empty   ' each new window opens further down and right: keep the panel on the screen
            f.Refresh()
            Application.DoEvents()
            Dim area As Rectangle = f.picPanel.RectangleToScreen(f.picPanel.ClientRectangle)
            Using shot As New Bitmap(area.Width, area.Height), g = Graphics.FromImage(shot)
                g.CopyFromScreen(area.Location, Point.Empty, area.Size)
                Dim c As Color = shot.GetPixel(area.Width \ 2, area.Height \ 2)
                Assert.True(Math.Abs(c.R - 53) + Math.Abs(c.G - 137) + Math.Abs(c.B - 231) < 30, c.ToString)
            End Using
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub SavesTheCachedBytesAndTheCurrentView()
        Dim dir = NewDir(), shown As New List(Of String)
        Dim f = Open(CacheFiles.WriteIndexSet(dir, 4), shown)
        Try
            Pick(f, 2)
            SaveAs(f, "mnuFileSaveCached_Click", Path.Combine(dir, "cached.jpg"))
            Assert.Equal(CacheFiles.ImageBytes(2, 256), File.ReadAllBytes(Path.Combine(dir, "cached.jpg")))
            Click(f, "btnZoomIn_Click", 1)
            SaveAs(f, "mnuFileSaveCurrent_Click", Path.Combine(dir, "view.bmp"))
            Using img = Image.FromFile(Path.Combine(dir, "view.bmp"))
                Assert.Equal(ImageFormat.Bmp, img.RawFormat)
                Assert.Equal(New Size(320, 320), img.Size)
            End Using
            Assert.Equal(dir, f.txtLastSavePath.Text)
            Assert.Empty(shown)
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub WrongHashShowsNoImageAndAnAbsentRecordFallsBackToAnotherSize()
        Dim dir = NewDir(), shown As New List(Of String)
        Dim ix = CacheFiles.WriteIndexSet(dir, 4)
        Patch(ix, 24 + 40 * 1, BitConverter.GetBytes(&H5555UL))
        Patch(ix, 24 + 40 * 2 + 28, BitConverter.GetBytes(&H7FFFFFFF))
        Dim f = Open(ix, shown)
        Try
            Pick(f, 1)
            Assert.Equal("XX", f.lvwCacheThumbs.Items(1).Tag)
            Assert.Null(f.picThumb.Image)
            Assert.Contains("Key: 5555", Lines(f))
            Assert.Contains("Filename: pic1.jpg", Lines(f))
            Pick(f, 2)
            Assert.False(f.rad256.Enabled)
            Assert.True(f.rad96.Checked)
            Assert.Equal(CacheFiles.ImageBytes(2, 96), DMThumbs.AppGlobals.g_ImageBytes)
            f.rad1024.Checked = True
            Application.DoEvents()
            Assert.Equal(New Size(1024, 1024), f.picThumb.Image.Size)
            Assert.Empty(shown)
        Finally
            Done(f, dir)
        End Try
    End Sub

    <Fact>
    Public Sub SizeFileOpenedAloneShowsItsEntriesAndNoImageForATrialEntry()
        Dim dir = NewDir(), shown As New List(Of String)
        Dim f = Open(CacheFiles.WriteIndexSet(dir, 8).Replace("idx", "256"), shown)
        Try
            Pick(f, 2)
            Assert.True(f.rad256.Checked And Not f.rad96.Enabled)
            Assert.Equal(CacheFiles.ImageBytes(2, 256), DMThumbs.AppGlobals.g_ImageBytes)
            Assert.Contains("Width: " & Hex(CacheFiles.Hash(2) Xor CULng(CacheFiles.ImageBytes(2, 256).Length)), Lines(f))
            Assert.Equal("NEED", f.lvwCacheThumbs.Items(6).Tag)
            Pick(f, 6)
            Assert.Null(f.picThumb.Image)
            Assert.True(f.lblPicThumb.Visible)
            Assert.False(f.rad256.Checked Or f.btnSave.Enabled)
            Assert.Contains("Latitude: " & Hex(CacheFiles.Hash(6) Xor CULng(CacheFiles.ImageBytes(6, 256).Length)), Lines(f))
            Assert.Empty(shown)
        Finally
            Done(f, dir)
        End Try
    End Sub
End Class
