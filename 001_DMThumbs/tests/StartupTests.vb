''' <summary>Start-up: Load, the background report loader and the reports list.</summary>
Public Class StartupTests
    ' The program's own key and value names: with pass-through decoders they are the literals of LoadReportsInBackground.
    Private Const ProgKey As String = "s5-<@+=1)pA56@FDDJ3w&U/DRKAS=olr", NewInstall As String = "Xp(V!')r#$"

    Private Shared Function NewDir() As String
        Return Path.Combine(Path.GetTempPath(), "i4-" & Guid.NewGuid.ToString("N"))
    End Function

    ''' <summary>Writes the store of data folder dir through ReportStore: report i (from 1) has the subject subjects(i - 1)
    ''' and one thumbnail kept in the store whose key and bytes are that subject.</summary>
    Private Shared Sub WriteStore(dir As String, ParamArray subjects() As String)
        AppGlobals.LastRunInfo = dir
        Dim s As New ReportStore
        Assert.True(s.CreateStore("") AndAlso s.OpenStore(""))
        For i = 1 To subjects.Length
            Dim r As New ReportStore.ReportHeader With {.Id = i, .ReportDate = New Date(2020, 1, i), .PreparedBy = "by" & i, .Subject = subjects(i - 1), .ThumbCount = 10 * i, .ThumbsInStore = True}
            Assert.True(s.AddReport(r) AndAlso s.AddThumbToReport(New ReportStore.ReportThumb With {.OwnerReportId = i, .EntryKeyHex = subjects(i - 1), .pData = Text.Encoding.ASCII.GetBytes(subjects(i - 1))}, r))
        Next
        s.CloseStore()
    End Sub

    ''' <summary>Pumps messages until done holds and the loader thread LoadReportsInBackground has ended (ReportStoreBusy False), twice in a row.</summary>
    Private Shared Sub WaitLoader(f As frmMain, done As Func(Of Boolean))
        Dim n = 0, stable = 0
        Do While stable < 2 AndAlso n < 300
            Application.DoEvents() : Threading.Thread.Sleep(20) : n += 1
            stable = If(done() AndAlso Not CBool(Program.Field(f, "ReportStoreBusy")), stable + 1, 0)
        Loop
    End Sub

    Private Shared Function Rows(f As frmMain) As String()
        Return f.lvwReports.Items.Cast(Of ListViewItem).Select(Function(it) String.Join("|", it.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text)) & "|" & CStr(it.Tag)).ToArray()
    End Function

    Private Shared Function Row(day As Integer, subject As String, id As Integer) As String
        Return New Date(2020, 1, day).ToShortDateString & "|" & subject & "|by" & day & "|" & 10 * day & "|" & id
    End Function

    <Fact>
    Public Sub StartShowsTrialStateAndStoredReports()
        Dim dir = NewDir()
        WriteStore(dir, "Case A", "Case B")
        File.WriteAllBytes(Path.Combine(dir, "licence.dat"), Enumerable.Repeat(CByte(49), 90).ToArray())
        Dim f = Program.Start()
        Try
            WaitLoader(f, Function() f.lvwReports.Items.Count = 2)
            Assert.False(AppGlobals.vc)
            Assert.False(CBool(Program.Field(f, "bgp")))
            Assert.Equal({Row(1, "Case A", 1), Row(2, "Case B", 2)}, Rows(f))
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub StartWithoutStoreCreatesIt()
        Dim dir = NewDir()
        AppGlobals.LastRunInfo = dir
        Dim prompts As New List(Of String)
        Dim boxes As New Boxes(prompts, MsgBoxResult.Ok)
        Dim f = Program.Start()
        Try
            WaitLoader(f, Function() File.Exists(Path.Combine(dir, "dmthreps.gdb")))
            Assert.Empty(prompts)
            Dim s As New ReportStore, reports() As ReportStore.ReportListItem = Nothing
            Assert.True(s.OpenStore("") AndAlso s.GetReportList(reports))
            s.CloseStore()
            Assert.Empty(reports)
            Assert.Empty(f.lvwReports.Items)
        Finally
            boxes.Dispose()
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub StartImportsEarlierStoreWhenNewInstall()
        Dim dir = NewDir()
        ' The earlier store is looked for at the data folder minus its last character (its file name is hidden).
        WriteStore(Path.Combine(dir, "old"), "Old case")
        File.Move(Path.Combine(dir, "old", "dmthreps.gdb"), Path.Combine(dir, "data"))
        WriteStore(Path.Combine(dir, "data1"), "New case")
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ProgKey)
            key.SetValue(NewInstall, "True")
            key.DeleteValue("", False)
        End Using
        Dim prompts As New List(Of String)
        Dim boxes As New Boxes(prompts, MsgBoxResult.Yes)
        Dim f = Program.Start()
        Try
            WaitLoader(f, Function() f.lvwReports.Items.Count = 2)
            Assert.Single(prompts)
            Assert.Equal(0, boxes.OffThread)   ' the loader's question, on the window's thread
            Assert.Equal({Row(1, "New case", 1), Row(1, "Old case", 2)}, Rows(f))
            Dim s As New ReportStore, ids() As Integer = Nothing, t As ReportStore.ReportThumb
            Assert.True(s.OpenStore("") AndAlso s.GetReportThumbIds(2, ids) AndAlso ids.Length = 1 AndAlso s.GetReportThumb(ids(0), True, True, t))
            s.CloseStore()
            Assert.Equal("Old case", Text.Encoding.ASCII.GetString(t.pData))
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ProgKey)
                Assert.Null(key.GetValue(NewInstall))
                Assert.Equal(2, key.GetValue(""))
            End Using
        Finally
            boxes.Dispose()
            f.Close()
            Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ProgKey)
                key.DeleteValue(NewInstall, False)
                key.DeleteValue("", False)
            End Using
        End Try
    End Sub
    ''' <summary>My.Application.DoEvents, which the start-up loader LoadReportsInBackground calls on its own thread, pumps messages on the
    ''' window's thread only: on another thread it leaves even that thread's own messages alone, as Windows does.</summary>
    <Fact>
    Public Sub DoEventsPumpsOnlyOnTheWindowsThread()
        Dim f = Program.Start()
        Dim doEvents As MethodInfo = Program.MyApplication().GetType().GetMethod("DoEvents", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
        Try
            Dim ranHere As Boolean = False, ranThere As Boolean = False
            f.BeginInvoke(New MethodInvoker(Sub() ranHere = True))
            doEvents.Invoke(Program.MyApplication(), Nothing)
            Assert.True(ranHere)
            Dim worker As New Threading.Thread(Sub()
                                                   Dim c As New Control
                                                   c.CreateControl()
                                                   c.BeginInvoke(New MethodInvoker(Sub() ranThere = True))
                                                   doEvents.Invoke(Program.MyApplication(), Nothing)
                                                   c.Dispose()
                                               End Sub)
            worker.Start()
            worker.Join()
            Assert.False(ranThere)
        Finally
            f.Close()
        End Try
    End Sub
End Class
