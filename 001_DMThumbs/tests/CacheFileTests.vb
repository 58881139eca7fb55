''' <summary>Open a thumbcache index or size file, page through it, jump from the details list, close it.</summary>
Public Class CacheFileTests
    Implements IDisposable
    Private ReadOnly shown As New List(Of String)
    Private ReadOnly dirs As New List(Of String)
    Private Shared boxes As Boxes

    Private Function NewDir() As String
        dirs.Add(Path.Combine(Path.GetTempPath(), "dmt-" & Guid.NewGuid.ToString("N")))
        Return dirs.Last()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each d As String In dirs
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
    End Sub

    ''' <summary>Starts the window and opens the file as the command line does (Load sets CommandLineFile/CommandLineFilePending, the first Activated runs tbStart).</summary>
    Private Function Open(ByVal file As String, Optional ByVal answer As MsgBoxResult = MsgBoxResult.Yes) As DMThumbs.frmMain
        boxes = New Boxes(shown, answer)
        Dim f = Program.Start()
        Dim fl As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        f.GetType().GetField("CommandLineFile", fl).SetValue(f, file)
        f.GetType().GetField("CommandLineFilePending", fl).SetValue(f, True)
        Program.Run(f, "tbStart")
        Settle(f)
        Return f
    End Function

    ''' <summary>Lets MatchFileToReports (the thread an open starts) report back on this thread and end.</summary>
    Private Shared Sub Settle(ByVal f As DMThumbs.frmMain)
        Dim t As Date = Now.AddSeconds(20)
        Do
            Application.DoEvents()
        Loop While f.TS1.Btn1Close.Enabled AndAlso CBool(Program.Field(f, "p_ThumbLoadYes")) AndAlso Now < t
    End Sub

    Private Shared Sub Done(ByVal f As Form)
        boxes.Dispose()
        f.Close()
    End Sub

    Private Shared Function Page(ByVal f As DMThumbs.frmMain) As String()
        Return f.lvwCacheThumbs.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "|" & CStr(i.Tag)).ToArray()
    End Function

    Private Shared Sub Jump(ByVal f As DMThumbs.frmMain, ByVal entry As Integer)
        f.lvwCacheDetails.SelectedItems.Clear()
        f.lvwCacheDetails.Items(entry).Selected = True
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub IndexFileListsPagesJumpsAndCloses()
        Dim idx As String = CacheFiles.WriteIndexSet(NewDir(), 18)
        Dim f = Open(idx)
        Try
            Assert.Empty(shown)
            Assert.Equal(18, f.lvwCacheDetails.Items.Count)
            Dim d As ListViewItem = f.lvwCacheDetails.Items(17)
            Assert.Equal({Hex(CacheFiles.Hash(17)), "Yes", CacheFiles.EntryTime(17).ToShortDateString, CacheFiles.EntryTime(17).ToLongTimeString},
                         d.SubItems.Cast(Of ListViewItem.ListViewSubItem).Take(4).Select(Function(s) s.Text).ToArray())
            Assert.Equal("0x18", f.lvwCacheDetails.Items(0).SubItems(4).Text)
            Assert.True(f.TS1.Btn1Close.Enabled)
            ' page 1: five thumbnails from the 256 file, then the trial marker (the code's hidden form of NEED)
            Assert.Equal("Wipo+F-1 of 2", f.lblPage.Text)
            Dim p1 = Page(f)
            Assert.Equal(15, p1.Length)
            For i As Integer = 0 To 14
                Assert.Equal(If(i < 5, CacheFiles.EntryName(i) & "|256", Hex(CacheFiles.Hash(i)) & "|RJKK"), p1(i))
            Next
            Using bmp As New Bitmap(f.IL1.Images("th3"))
                Dim want As Color = New Bitmap(New MemoryStream(CacheFiles.ImageBytes(3, 256))).GetPixel(128, 128)
                Dim got As Color = bmp.GetPixel(32, 32)
                Assert.True(Math.Abs(CInt(want.R) - got.R) + Math.Abs(CInt(want.G) - got.G) + Math.Abs(CInt(want.B) - got.B) < 30, got.ToString)
            End Using
            Assert.False(f.btnPreviousPage.Enabled)
            ' Next / Previous
            Program.Run(f, "btnNextPage_Click", f.btnNextPage, EventArgs.Empty)
            Assert.Equal("Wipo+F-2 of 2", f.lblPage.Text)
            Assert.Equal({Hex(CacheFiles.Hash(15)) & "|RJKK", Hex(CacheFiles.Hash(16)) & "|RJKK", Hex(CacheFiles.Hash(17)) & "|RJKK"}, Page(f))
            Assert.False(f.btnNextPage.Enabled)
            Assert.True(f.btnPreviousPage.Enabled)
            Program.Run(f, "btnPreviousPage_Click", f.btnPreviousPage, EventArgs.Empty)
            Assert.Equal("Wipo+F-1 of 2", f.lblPage.Text)
            Assert.Equal(p1, Page(f))
            ' the timer selects the first thumbnail once nothing is selected
            Program.Run(f, "Timer1_Tick", f.Timer1, EventArgs.Empty)
            Assert.Equal({0}, f.lvwCacheThumbs.SelectedIndices.Cast(Of Integer).ToArray())
            Assert.False(f.Timer1.Enabled)
            ' jump from the details list: to the other page and back
            Jump(f, 16)
            Assert.Equal("Wipo+F-2 of 2", f.lblPage.Text)
            Assert.Equal({1}, f.lvwCacheThumbs.SelectedIndices.Cast(Of Integer).ToArray())
            Jump(f, 3)
            Assert.Equal("Wipo+F-1 of 2", f.lblPage.Text)
            Assert.Equal({3}, f.lvwCacheThumbs.SelectedIndices.Cast(Of Integer).ToArray())
            ' close
            f.TS1.Btn1Close.PerformClick()
            Assert.Equal(0, f.lvwCacheDetails.Items.Count)
            Assert.Equal(0, f.lvwCacheThumbs.Items.Count)
            Assert.False(f.TS1.Btn1Close.Enabled)
            Assert.Empty(shown)
        Finally
            Done(f)
        End Try
    End Sub

    <Fact>
    Public Sub SizeFileOpenedDirectlyListsItsEntries()
        Dim dir As String = NewDir()
        CacheFiles.WriteIndexSet(dir, 17)
        Dim f = Open(Path.Combine(dir, "t_96.db"))
        Try
            Assert.Empty(shown)
            Assert.Equal(17, f.lvwCacheDetails.Items.Count)
            Dim d As ListViewItem = f.lvwCacheDetails.Items(2)
            Assert.Equal(Hex(CacheFiles.Hash(2)), d.Text)
            Assert.Equal(CacheFiles.EntryName(2), d.SubItems(2).Text)
            Dim p1 = Page(f)
            Assert.Equal(15, p1.Length)
            For i As Integer = 0 To 14
                Assert.Equal(CacheFiles.EntryName(i) & If(i < 5, "|96", "|NEED"), p1(i))
            Next
            Program.Run(f, "btnNextPage_Click", f.btnNextPage, EventArgs.Empty)
            Assert.Equal("Wipo+F-2$tl'2", f.lblPage.Text)
            Assert.Equal({CacheFiles.EntryName(15) & "|NEED", CacheFiles.EntryName(16) & "|NEED"}, Page(f))
            Jump(f, 4)
            Assert.Equal("Wipo+F-1$tl'2", f.lblPage.Text)
            Assert.Equal({4}, f.lvwCacheThumbs.SelectedIndices.Cast(Of Integer).ToArray())
        Finally
            Done(f)
        End Try
    End Sub

    <Fact>
    Public Sub OpenButtonReplacesTheOpenFile()
        Dim first As String = CacheFiles.WriteIndexSet(NewDir(), 18)
        Dim dir As String = NewDir()
        CacheFiles.WriteIndexSet(dir, 3)
        Dim f = Open(first)
        ' completes the open dialog (Mono's managed FileDialog) with the second set's 256 file
        Dim fl As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim tm As New Timer With {.Interval = 200}
        AddHandler tm.Tick, Sub()
                                If Not CType(GetType(FileDialog).GetField("form", fl).GetValue(f.OFD1), Form).Visible Then Return
                                tm.Stop()
                                CType(GetType(FileDialog).GetField("fileNameComboBox", fl).GetValue(f.OFD1), ComboBox).Text = Path.Combine(dir, "t_256.db")
                                CType(GetType(FileDialog).GetField("openSaveButton", fl).GetValue(f.OFD1), Button).PerformClick()
                            End Sub
        Try
            tm.Start()
            f.TS1.Btn1Open.PerformClick()
            Settle(f)
            Assert.Empty(shown)
            Assert.Equal(3, f.lvwCacheDetails.Items.Count)
            Assert.Equal({CacheFiles.EntryName(0) & "|256", CacheFiles.EntryName(1) & "|256", CacheFiles.EntryName(2) & "|256"}, Page(f))
            Assert.Equal(dir, f.txtLastPath.Text)
        Finally
            tm.Dispose()
            Done(f)
        End Try
    End Sub

    ''' <summary>A 96 size file of count entries of size bytes each (name of nameChars characters, a 32 x 32 JPEG and
    ''' zeros as data), laid out as CacheFiles writes them.</summary>
    Private Function WriteSizeFile(ByVal count As Integer, ByVal nameChars As Integer, ByVal size As Integer) As String
        Dim file As String = Path.Combine(NewDir(), "t_96.db")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write(&H4D4D4D43) : w.Write(20) : w.Write(1) : w.Write(0) : w.Write(0) : w.Write(count)
            For i As Integer = 0 To count - 1
                Dim name() As Byte = Text.Encoding.Unicode.GetBytes(CacheFiles.EntryName(i).PadRight(nameChars, "x"c))
                Dim data(size - 56 - name.Length - 1) As Byte
                CacheFiles.ImageBytes(i, 32).CopyTo(data, 0)
                w.Write(&H4D4D4D43) : w.Write(size) : w.Write(CacheFiles.Hash(i))
                w.Write(Text.Encoding.Unicode.GetBytes("jpg")) : w.Write(CShort(0))
                w.Write(name.Length) : w.Write(0) : w.Write(data.Length) : w.Write(0) : w.Write(0L) : w.Write(0L)
                w.Write(name) : w.Write(data)
            Next
        End Using
        Return file
    End Function

    ''' <summary>The 64 KB read buffer: entries whose names cross its end (one in each buffer here) are read again from
    ''' their start, and a file over 21 MB with 200 entries counts its progress past Integer range.</summary>
    <Theory>
    <InlineData(120, 40, 1768)>
    <InlineData(200, 8, 110000)>
    Public Sub SizeFileEntriesAcrossBufferEndsAreAllListed(ByVal count As Integer, ByVal nameChars As Integer, ByVal size As Integer)
        Dim f = Open(WriteSizeFile(count, nameChars, size))
        Try
            Assert.Empty(shown)
            Assert.Equal(count, f.lvwCacheDetails.Items.Count)
            Assert.Equal(Hex(CacheFiles.Hash(count - 1)), f.lvwCacheDetails.Items(count - 1).Text)
        Finally
            Done(f)
        End Try
    End Sub

    <Fact>
    Public Sub IndexWithoutCompanionsListsEntriesWithoutThumbnails()
        Dim dir As String = NewDir()
        Dim idx As String = CacheFiles.WriteIndexSet(dir, 6)
        For Each s As Integer In CacheFiles.Sizes
            File.Delete(Path.Combine(dir, "t_" & s & ".db"))
        Next
        Dim f = Open(idx)
        Try
            Assert.Empty(shown)
            Assert.Equal(6, f.lvwCacheDetails.Items.Count)
            Assert.Equal({"|XX", "|XX", "|XX", "|XX", "|XX", Hex(CacheFiles.Hash(5)) & "|RJKK"}, Page(f))
            Assert.Equal("wrong", f.lvwCacheThumbs.Items(0).ImageKey)
            Jump(f, 2)
            Assert.Equal({2}, f.lvwCacheThumbs.SelectedIndices.Cast(Of Integer).ToArray())
        Finally
            Done(f)
        End Try
    End Sub

    <Fact>
    Public Sub EmptyDamagedAndForeignFilesGiveTheCodesMessages()
        Dim dir As String = NewDir()
        Dim idx As String = CacheFiles.WriteIndexSet(dir, 3)
        Dim empty As String = Path.Combine(dir, "empty.db")
        File.WriteAllBytes(empty, File.ReadAllBytes(idx).Take(24).Select(Function(b, i) If(i = 12, CByte(0), b)).ToArray())
        Dim damaged As String = Path.Combine(dir, "t_idx.db")
        Dim bytes() As Byte = File.ReadAllBytes(idx)
        bytes(12) = 5
        File.WriteAllBytes(damaged, bytes)
        Dim other As String = Path.Combine(dir, "other.bin")
        File.WriteAllBytes(other, Enumerable.Repeat(CByte(7), 600).ToArray())
        ' an index with no entries: the code's "no data" message, nothing loaded
        Dim f = Open(empty)
        Try
            Assert.Equal({" 57BK7;?9P:F=LUIKQYBOOVDMSaHVbePZa`XUd "}, shown)
            Assert.Equal(0, f.lvwCacheDetails.Items.Count + f.lvwCacheThumbs.Items.Count)
            Assert.False(f.TS1.Btn1Close.Enabled)
        Finally
            Done(f)
        End Try
        ' an index declaring more entries than it holds: the code asks; No leaves it closed
        shown.Clear()
        f = Open(damaged, MsgBoxResult.No)
        Try
            Assert.Single(shown)
            Assert.StartsWith("CXVm\bY[os_cgaxwnu", shown(0))
            Assert.Equal(0, f.lvwCacheDetails.Items.Count)
            Assert.False(f.TS1.Btn1Close.Enabled)
        Finally
            Done(f)
        End Try
        ' neither an index nor a size file: the code's alert (its text is hidden: blank), nothing loaded
        shown.Clear()
        f = Open(other)
        Try
            Assert.Equal({""}, shown)
            Assert.Equal(0, f.lvwCacheDetails.Items.Count)
            Assert.False(f.TS1.Btn1Close.Enabled)
        Finally
            Done(f)
        End Try
        ' a file another program holds locked: the code's open error with its name, nothing loaded
        shown.Clear()
        Using held As New FileStream(idx, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            f = Open(idx)
        End Using
        Try
            Assert.Single(shown)
            Assert.StartsWith(idx & ".", shown(0))
            Assert.Equal(0, f.lvwCacheDetails.Items.Count)
            Assert.False(f.TS1.Btn1Close.Enabled)
        Finally
            Done(f)
        End Try
    End Sub
End Class
