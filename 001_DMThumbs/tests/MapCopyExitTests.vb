''' <summary>Map file names, copy the thumbcaches, the licence re-check, exit.</summary>
Public Class MapCopyExitTests
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "mce-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly shown As New List(Of String)
    Private ReadOnly boxes As Boxes

    Public Sub New()
        AppGlobals.LastRunInfo = Path.Combine(dir, "data")
        Directory.CreateDirectory(AppGlobals.LastRunInfo)
        boxes = New Boxes(shown)
    End Sub

    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until done() OrElse sw.ElapsedMilliseconds > 10000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Opens a cache of count entries as a command-line file is opened; waits for its MD5 and the store.</summary>
    Private Function OpenCache(ByVal count As Integer) As frmMain
        Dim idx As String = CacheFiles.WriteIndexSet(Path.Combine(dir, "c"), count)
        Dim f As frmMain = Program.Start()
        GetType(frmMain).GetField("CommandLineFile", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, idx)
        GetType(frmMain).GetField("CommandLineFilePending", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, True)
        Program.Run(f, "tbStart")
        WaitFor(Function() CStr(Program.Field(f, "p_MD5HashStr")) <> "" AndAlso Not CBool(Program.Field(f, "ReportStoreBusy")) AndAlso File.Exists(Path.Combine(AppGlobals.AppDataFolder, "dmthreps.gdb")))
        Return f
    End Function

    ''' <summary>Clicks Map File Names; the open dialog it shows gets file (typed in its file name box, then Open).</summary>
    Private Shared Sub Map(ByVal f As frmMain, ByVal file As String)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim dlg As Form = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(o) o.GetType().Name = "DialogForm")
                               If dlg Is Nothing Then Exit Sub
                               t.Stop()
                               dlg.Controls.OfType(Of ComboBox)().First(Function(c) c.Text = "").Text = file
                               dlg.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                           End Sub
        t.Start()
        Try
            f.TS1.btn2Map.PerformClick()
        Finally
            t.Dispose()
        End Try
    End Sub

    ''' <summary>The mapped name of entry i stored under the open file's mapping header (Nothing when none); count gets the header's count.</summary>
    Private Shared Function Stored(ByVal f As frmMain, ByVal i As Integer, ByRef count As Integer) As String
        Dim db As New ReportStore
        Dim hdr As ReportStore.MappingHeader
        Dim name As String = Nothing
        Assert.True(db.OpenStore(""))
        Try
            If Not db.FindMappingHeader(CStr(Program.Field(f, "p_MD5HashStr")), 0, True, hdr) Then Return Nothing
            count = hdr.EntryCount
            If db.GetThumbFileName(hdr.HeaderId, Hex(CacheFiles.Hash(i)), name) Then Return name
            Return Nothing
        Finally
            db.CloseStore()
        End Try
    End Function

    Private Function Lookup(ParamArray lines() As String) As String
        Dim file As String = Path.Combine(dir, "names.txt")
        System.IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    <Fact>
    Public Sub MapFileNamesShowsAndStoresTheNamesOfTheLookupFile()
        Dim f As frmMain = OpenCache(4)
        Try
            Program.Run(f, "btnCreateReport_Click", f, EventArgs.Empty)
            For Each it As ListViewItem In f.lvwCacheThumbs.Items : it.Selected = True : Next
            Program.Run(f, "mnuAddToReport_Click", f, EventArgs.Empty)
            Assert.Equal(4, f.dgv1.Rows.Count)
            shown.Clear()

            Map(f, Lookup(Hex(CacheFiles.Hash(0)) & vbTab & "C:\Users\a\one.jpg", Hex(CacheFiles.Hash(2)) & vbTab & "two.png", "0123" & vbTab & "none.gif"))

            Assert.Equal({vbCrLf & vbCrLf & "2"}, shown)
            Dim grid As Dictionary(Of String, String) = f.dgv1.Rows.Cast(Of DataGridViewRow)().ToDictionary(Function(r) CStr(r.Cells(1).Value), Function(r) CStr(r.Cells(10).Value))
            Assert.Equal("C:\Users\a\one.jpg", grid(Hex(CacheFiles.Hash(0))))
            Assert.Equal("two.png", grid(Hex(CacheFiles.Hash(2))))
            Dim count As Integer
            Assert.Equal("C:\Users\a\one.jpg", Stored(f, 0, count))
            Assert.Null(Stored(f, 1, count))
            Assert.Equal("two.png", Stored(f, 2, count))
            Assert.Equal(2, count)
        Finally
            f.Close()
            boxes.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub MappingAgainAsksAndReplacesTheOldMapping()
        Dim f As frmMain = OpenCache(3)
        Dim count As Integer
        Try
            Map(f, Lookup(Hex(CacheFiles.Hash(0)) & vbTab & "old.jpg"))
            shown.Clear()
            boxes.Answer = MsgBoxResult.No
            Map(f, Lookup(Hex(CacheFiles.Hash(0)) & vbTab & "other.jpg"))
            Assert.Equal(1, shown.Count)
            Assert.Equal("old.jpg", Stored(f, 0, count))

            boxes.Answer = MsgBoxResult.Yes
            Map(f, Lookup(Hex(CacheFiles.Hash(1)) & vbTab & "new1.jpg", Hex(CacheFiles.Hash(2)) & vbTab & "new2.jpg"))
            Assert.Equal(3, shown.Count)
            Assert.Null(Stored(f, 0, count))
            Assert.Equal("new2.jpg", Stored(f, 2, count))
            Assert.Equal(2, count)
        Finally
            f.Close()
            boxes.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CopyIsRefusedInTrial()
        Dim f As frmMain = Program.Start()
        Dim dialogs As Integer = 0
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each dlg As Form In Application.OpenForms.OfType(Of Form)().Where(Function(o) o.GetType().Name = "DialogForm").ToList()
                                   dialogs += 1
                                   dlg.Close()
                               Next
                           End Sub
        Try
            Assert.False(AppGlobals.vc)
            Assert.False(f.TS1.btn1copy.Enabled)
            t.Start()
            Program.Run(f, "OpenReportsDatabase")
            Application.DoEvents()
            Assert.Equal(0, dialogs)
            Assert.Empty(shown)
        Finally
            t.Dispose()
            f.Close()
            boxes.Dispose()
        End Try
    End Sub

    ''' <summary>Runs the re-check as the licence timer does (its Elapsed on a pool thread).</summary>
    Private Sub Recheck(ByVal f As frmMain)
        Dim timer As New System.Timers.Timer(20) With {.AutoReset = False}
        GetType(frmMain).GetProperty("dynTimer", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, timer)
        shown.Clear()
        timer.Start()
        WaitFor(Function() shown.Count > 0)
        Threading.Thread.Sleep(100)
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub LicenceRecheckKeepsTheTrialWithAndWithoutALicenceBlock()
        Dim f As frmMain = Program.Start()
        Try
            Dim title As String = f.Text
            Recheck(f)
            Assert.Single(shown)
            Assert.StartsWith("BL Ujxqgy", shown(0))
            Assert.False(File.Exists(Path.Combine(AppGlobals.AppDataFolder, "licence.dat")))

            Dim block(89) As Byte
            For i As Integer = 0 To 89 : block(i) = 65 + i Mod 26 : Next
            block(50) = 48
            File.WriteAllBytes(Path.Combine(AppGlobals.AppDataFolder, "licence.dat"), block)
            Recheck(f)
            Assert.Single(shown)
            Assert.StartsWith("BL Ujxqgy", shown(0))
            Assert.Equal(block, File.ReadAllBytes(Path.Combine(AppGlobals.AppDataFolder, "licence.dat")))
            Assert.False(AppGlobals.vc)
            Assert.Equal(title, f.Text)
        Finally
            f.Close()
            boxes.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ExitAsksOnlyWhenThereAreUnsavedChangesAndRemovesTheTempFiles()
        Dim temp As String = Path.Combine(Path.GetTempPath(), "gstpr7" & "2ysw")
        Dim f As frmMain = Program.Start()
        Try
            File.WriteAllText(temp, "x")
            Program.Run(f, "set_g_bUpdate", True)
            boxes.Answer = MsgBoxResult.Cancel
            f.TS1.Btn1Exit.PerformClick()
            Assert.Single(shown)
            Assert.StartsWith("=T[bPJ`Pg", shown(0))
            Assert.False(f.IsDisposed)
            Assert.True(File.Exists(temp))

            boxes.Answer = MsgBoxResult.No
            f.TS1.Btn1Exit.PerformClick()
            Assert.Equal(2, shown.Count)
            Assert.True(f.IsDisposed)
            Assert.False(File.Exists(temp))

            shown.Clear()
            File.WriteAllText(temp, "x")
            f = Program.Start()
            f.TS1.Btn1Exit.PerformClick()
            Assert.Empty(shown)
            Assert.True(f.IsDisposed)
            Assert.False(File.Exists(temp))
        Finally
            boxes.Answer = MsgBoxResult.No
            If Not f.IsDisposed Then f.Close()
            boxes.Dispose()
            File.Delete(temp)
        End Try
    End Sub
End Class
