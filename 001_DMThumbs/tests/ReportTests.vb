''' <summary>Reports created, shown, updated and deleted on the Reports tab, thumbnails added and removed, comments.</summary>
Public Class ReportTests
    Implements IDisposable
    Private dir As String = Path.Combine(Path.GetTempPath(), "rpt-" & Guid.NewGuid.ToString("N"))
    Private shown As New List(Of String)
    Private boxes As Boxes

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
    End Sub

    ''' <summary>Starts the window with its own data folder (store) and the message boxes collected; opens cache if given.</summary>
    Private Function StartWith(ByVal cache As String) As frmMain
        AppGlobals.LastRunInfo = Path.Combine(dir, "data")
        AppGlobals.objTempReport = Nothing : AppGlobals.objCurrentReport = Nothing   ' as in a new process
        shown.Clear()
        boxes = New Boxes(shown)
        Dim f = Program.Start()
        WaitFor(Function() File.Exists(Path.Combine(dir, "data", "dmthreps.gdb")) OrElse shown.Count > 0)
        WaitFor(Function() Not CBool(Program.Field(f, "ReportStoreBusy")))
        If cache IsNot Nothing Then OpenCache(f, cache)
        f.TabC.SelectedIndex = 1
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>Opens cache as a file named on the command line is opened (closing the open one), and waits until its MD5 is known.</summary>
    Private Shared Sub OpenCache(ByVal f As frmMain, ByVal cache As String)
        If CStr(Program.Field(f, "p_FullPath")) <> "" Then Program.Run(f, "CloseFile")   ' Close first
        For Each n In {"CommandLineFile", "CommandLineFilePending", "p_MD5HashStr"}
            f.GetType().GetField(n, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(f, If(n = "CommandLineFile", CObj(cache), If(n = "CommandLineFilePending", CObj(True), "")))
        Next
        Program.Run(f, "tbStart")
        WaitFor(Function() CStr(Program.Field(f, "p_MD5HashStr")) <> "")
    End Sub

    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(10)
        Do While Not done() AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Application.DoEvents()
    End Sub

    Private Shared Sub Reselect(ByVal f As frmMain)
        f.lvwReports.Items(0).Selected = False
        f.lvwReports.Items(0).Selected = True
        Application.DoEvents()
    End Sub

    ''' <summary>Answers the next InputBox with text: a timer fills the dialog's text box and presses OK.</summary>
    Private Shared Sub AnswerInputBox(ByVal main As Form, ByVal text As String)
        Dim t As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x IsNot main AndAlso x.AcceptButton IsNot Nothing)
                               If box Is Nothing Then Return
                               t.Dispose()
                               box.Controls.OfType(Of TextBox).First.Text = text
                               box.AcceptButton.PerformClick()
                           End Sub
        t.Start()
    End Sub

    Private Sub Finish(ByVal f As frmMain)
        If Not f.IsDisposed Then f.Close()
        boxes.Dispose()
        AppGlobals.LastRunInfo = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Tortetro\DM Thumbs\2.3")
    End Sub

    ''' <summary>Creates the open file's report and adds the thumbnails items to it in one selection.</summary>
    Private Shared Sub AddToNewReport(ByVal f As frmMain, ParamArray items() As Integer)
        Program.Run(f, "btnCreateReport_Click", f.btnCreateReport, EventArgs.Empty)
        For Each n In items
            f.lvwCacheThumbs.Items(n).Selected = True
        Next
        Application.DoEvents()
        Program.Run(f, "mnuAddToReport_Click", f.mnuAddToReport, EventArgs.Empty)
    End Sub

    Private Shared Function Cells(ByVal f As frmMain, ByVal col As Integer) As String()
        Return f.dgv1.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(col).Value)).ToArray()
    End Function

    <Fact>
    Public Sub ReportIsCreatedFilledUpdatedCommentedAndDeleted()
        Dim idx As String = CacheFiles.WriteIndexSet(Path.Combine(dir, "c"), 4)
        Dim f = StartWith(idx)
        Try
            Program.Run(f, "btnCreateReport_Click", f.btnCreateReport, EventArgs.Empty)
            Assert.Equal(1, f.lvwReports.Items.Count)
            Assert.Equal("4", f.lvwReports.Items(0).SubItems(3).Text)
            Assert.EndsWith("_idx.db", f.txtFileType.Text)
            Assert.Equal(Program.Field(f, "p_MD5HashStr"), f.txtHash.Text)
            Assert.Equal("t_idx.db", f.txtFilename.Text)
            Assert.True(f.btnDeleteReport.Enabled)

            f.lvwCacheThumbs.Items(0).Selected = True
            f.lvwCacheThumbs.Items(2).Selected = True
            Program.Run(f, "lvwCacheThumbs_MouseUp", f.lvwCacheThumbs, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            Assert.True(f.mnuAddToReport.Enabled)                ' the thumbnail menu offers it
            f.thumbPopup.Close()
            Program.Run(f, "mnuAddToReport_Click", f.mnuAddToReport, EventArgs.Empty)
            Assert.Equal({"pic0.jpg", "pic2.jpg"}, Cells(f, 2))
            Assert.Equal(Color.Red, f.lvwCacheThumbs.Items(2).ForeColor)

            f.dgv1.Rows(1).Selected = True                       ' the grid's menu: add a comment
            Program.Run(f, "dgv1_MouseUp", f.dgv1, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            Assert.True(f.mnuAddComment.Enabled)
            f.reportsPopup.Close()
            AnswerInputBox(f, "seen twice")
            Program.Run(f, "mnuAddComment_Click", f.mnuAddComment, EventArgs.Empty)
            Reselect(f)
            Assert.Equal({"pic0.jpg", "pic2.jpg"}, Cells(f, 2))
            Assert.Equal({CacheFiles.Hash(0).ToString("X"), CacheFiles.Hash(2).ToString("X")}, Cells(f, 1))
            Assert.Equal({"", "seen twice"}, Cells(f, 9))
            Assert.IsAssignableFrom(Of Image)(f.dgv1.Rows(1).Cells(0).Value)

            f.txtSubject.Text = "Case 7"
            Assert.True(f.btnUpdateReport.Enabled)
            Program.Run(f, "btnUpdateReport_Click", f.btnUpdateReport, EventArgs.Empty)
            Assert.Equal("Case 7", f.lvwReports.Items(0).SubItems(1).Text)
            Assert.False(f.btnUpdateReport.Enabled)
            Finish(f)

            f = StartWith(idx)                                   ' after a restart the file's report is found and shown
            WaitFor(Function() f.dgv1.Rows.Count = 2 AndAlso f.lvwCacheThumbs.Items.Count = 4)
            Assert.False(f.btnCreateReport.Enabled)
            Assert.Equal("Case 7", f.txtSubject.Text)
            Assert.Equal({"", "seen twice"}, Cells(f, 9))
            Assert.Equal(Color.Red, f.lvwCacheThumbs.Items(2).ForeColor)

            f.dgv1.Rows(1).Selected = True
            Program.Run(f, "dgv1_MouseUp", f.dgv1, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            Assert.True(f.mnuDeleteComment.Enabled)
            f.reportsPopup.Close()
            Program.Run(f, "mnuDeleteComment_Click", f.mnuDeleteComment, EventArgs.Empty)
            Assert.Equal({"", ""}, Cells(f, 9))

            f.lvwCacheThumbs.Items(0).Selected = True            ' added at the shown size (256)
            Application.DoEvents()
            Program.Run(f, "lvwCacheThumbs_MouseUp", f.lvwCacheThumbs, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            Assert.True(f.mnuRemoveFromReport.Enabled)           ' the thumbnail menu offers it
            f.thumbPopup.Close()
            Program.Run(f, "mnuRemoveFromReport_Click", f.mnuRemoveFromReport, EventArgs.Empty)
            Assert.Equal({"pic2.jpg"}, Cells(f, 2))
            Assert.NotEqual(Color.Red, f.lvwCacheThumbs.Items(0).ForeColor)
            Reselect(f)
            Assert.Equal({"pic2.jpg"}, Cells(f, 2))

            f.dgv1.Rows(0).Selected = True                       ' the grid's menu: delete the entry
            Program.Run(f, "dgv1_MouseUp", f.dgv1, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            Program.Run(f, "mnuDeleteReport_Click", f.mnuDeleteReport, EventArgs.Empty)
            f.reportsPopup.Close()
            Assert.Equal(0, f.dgv1.Rows.Count)

            shown.Clear()                                        ' the list's menu: delete the report
            Program.Run(f, "lvwReports_MouseUp", f.lvwReports, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            Program.Run(f, "mnuDeleteReport_Click", f.mnuDeleteReport, EventArgs.Empty)
            f.reportsPopup.Close()
            Assert.Single(shown)                                 ' the confirmation
            Assert.Equal(0, f.lvwReports.Items.Count)
            Assert.True(f.btnCreateReport.Enabled)               ' the file has no report again
            Dim store As New ReportStore, reports() As ReportStore.ReportListItem = Nothing
            Assert.True(store.OpenStore("") AndAlso store.GetReportList(reports))
            store.CloseStore()
            Assert.Empty(reports)
        Finally
            Finish(f)
        End Try
    End Sub

    Private Shared Function Subjects() As String()
        Dim store As New ReportStore, reports() As ReportStore.ReportListItem = Nothing
        Assert.True(store.OpenStore("") AndAlso store.GetReportList(reports))
        store.CloseStore()
        Return reports.Select(Function(r) r.ItemSubject).ToArray()
    End Function

    <Fact>
    Public Sub EditedReportIsSavedAfterFileCloseAndOnExit()
        Dim f = StartWith(CacheFiles.WriteIndexSet(Path.Combine(dir, "c"), 3))
        Try
            Program.Run(f, "btnCreateReport_Click", f.btnCreateReport, EventArgs.Empty)
            f.txtSubject.Text = "After close"
            f.TS1.Btn1Close.PerformClick()
            f.btnUpdateReport.PerformClick()
            Assert.Equal({"After close"}, Subjects())
            f.txtSubject.Text = "On exit"
            shown.Clear()
            f.TS1.Btn1Exit.PerformClick()                        ' the save question: Yes
            Assert.Single(shown)
            Assert.True(f.IsDisposed)
            Assert.Equal({"On exit"}, Subjects())
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub TrialEntryAddedInASelectionGetsNoPicture()
        Dim f = StartWith(CacheFiles.WriteIndexSet(Path.Combine(dir, "c"), 20))
        Try
            Assert.Equal("RJKK", f.lvwCacheThumbs.Items(6).Tag)
            AddToNewReport(f, 0, 1, 6)
            Reselect(f)
            Assert.Equal({"pic0.jpg", "pic1.jpg", "pic6.jpg"}, Cells(f, 2))
            Assert.Equal({"256 x 256", "1024 x 1024", ""}, Cells(f, 5))    ' the first at the shown size
            Dim store As New ReportStore, ids() As Integer = Nothing, t As New ReportStore.ReportThumb
            Assert.True(store.OpenStore("") AndAlso store.GetReportThumbIds(1, ids) AndAlso store.GetReportThumb(ids(2), True, True, t))
            store.CloseStore()
            Assert.Equal("pic6.jpg", t.LastEntryName)
            Assert.True(t.pData.Length <= 1)
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub EachFileGetsItsOwnReport()
        Dim x As String = CacheFiles.WriteIndexSet(Path.Combine(dir, "x"), 2), y As String = CacheFiles.WriteIndexSet(Path.Combine(dir, "y"), 3)
        Dim f = StartWith(x)
        Try
            Program.Run(f, "btnCreateReport_Click", f.btnCreateReport, EventArgs.Empty)
            Assert.False(f.btnCreateReport.Enabled)
            OpenCache(f, y)
            WaitFor(Function() f.btnCreateReport.Enabled)
            Assert.True(f.btnCreateReport.Enabled)
            Program.Run(f, "btnCreateReport_Click", f.btnCreateReport, EventArgs.Empty)
            Assert.Equal({"2", "3"}, f.lvwReports.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(3).Text))
            OpenCache(f, x)                                      ' its report is found: no second one
            WaitFor(Function() Not f.btnCreateReport.Enabled)
            Assert.False(f.btnCreateReport.Enabled)
            Assert.Equal("2", f.txtThumbCount.Text)
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub ReportsOfTwoFilesGetTheirOwnThumbnails()
        Dim a As String = CacheFiles.WriteIndexSet(Path.Combine(dir, "a"), 8), b As String = CacheFiles.WriteIndexSet(Path.Combine(dir, "b"), 6)
        Dim f = StartWith(a)
        Try
            For Each mode In {3, 2}                              ' pictures in the store, then as separate files
                AppGlobals.PrefThumbsMode = mode
                For Each cache In {a, b}                         ' B's entries have the hashes of A's: none is in B's report
                    If CStr(Program.Field(f, "p_FullPath")) <> cache Then OpenCache(f, cache)
                    AddToNewReport(f, 0, 1)
                    Assert.Equal({"pic0.jpg", "pic1.jpg"}, Cells(f, 2))
                    Assert.Equal({"256 x 256", "1024 x 1024"}, Cells(f, 5))
                Next
                Dim store As New ReportStore, ids() As Integer = Nothing, t As New ReportStore.ReportThumb
                Assert.True(store.OpenStore(""))
                For Each report In {1, 2}                        ' each report holds its own two, with their pictures
                    Assert.True(store.GetReportThumbIds(report, ids))
                    Assert.Equal(2, ids.Length)
                    For Each id In ids
                        Assert.True(store.GetReportThumb(id, True, True, t))
                        Assert.True(If(mode = 3, t.pData.Length > 1, File.Exists(Path.Combine(dir, "data", "Thumbs", t.ImageFileName))))
                    Next
                Next
                store.CloseStore()
                Finish(f)
                If mode = 3 Then File.Delete(Path.Combine(dir, "data", "dmthreps.gdb")) : f = StartWith(a)
            Next
        Finally
            AppGlobals.PrefThumbsMode = 3
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub ReportsNeedAStoreAndALoadedFile()
        Directory.CreateDirectory(Path.Combine(dir, "data"))
        File.WriteAllText(Path.Combine(dir, "data", "dmthreps.gdb"), "not a store")
        Dim idx As String = CacheFiles.WriteIndexSet(Path.Combine(dir, "c"), 2)
        Dim f = StartWith(idx)                                   ' the store cannot be opened
        Try
            Assert.NotEmpty(shown)
            Assert.Equal(0, boxes.OffThread)                     ' the loader's error box, on the window's thread
            Assert.False(f.btnCreateReport.Enabled)
            Program.Run(f, "btnCreateReport_Click", f.btnCreateReport, EventArgs.Empty)
            Assert.Equal(0, f.lvwReports.Items.Count)
            Assert.Equal("not a store", File.ReadAllText(Path.Combine(dir, "data", "dmthreps.gdb")))
            Finish(f)

            File.Delete(Path.Combine(dir, "data", "dmthreps.gdb"))
            f = StartWith(Nothing)                               ' a store, no file loaded
            Assert.False(f.btnCreateReport.Enabled)
            Program.Run(f, "btnCreateReport_Click", f.btnCreateReport, EventArgs.Empty)
            Program.Run(f, "mnuAddToReport_Click", f.mnuAddToReport, EventArgs.Empty)
            Assert.Equal(0, f.lvwReports.Items.Count)
            Dim store As New ReportStore
            Assert.True(store.OpenStore(""))
            Assert.Equal(0, store.GetLastReportId())
            store.CloseStore()
            Finish(f)

            f = StartWith(idx)                                   ' the store is gone when a report is selected
            Program.Run(f, "btnCreateReport_Click", f.btnCreateReport, EventArgs.Empty)
            File.Delete(Path.Combine(dir, "data", "dmthreps.gdb"))
            Reselect(f)
            Assert.Equal(0, f.lvwReports.Items.Count)
        Finally
            Finish(f)
        End Try
    End Sub

    ''' <summary>Thumbs.db pictures in the 28-byte layout, from regular and from mini sectors, go to the decoder.</summary>
    <Fact>
    Public Sub ThumbsDbThumbnailsOfTheBareJpegLayoutAreAdded()
        Dim f = StartWith(ThumbsDbTests.WriteDb(Path.Combine(dir, "t"), {"1", "2", "3"}, bare:=True))
        Try
            AddToNewReport(f, 0, 1, 2)
            Reselect(f)
            Assert.Equal({"200 x 150", "16 x 12", "200 x 150"}, Cells(f, 5))
        Finally
            Finish(f)
        End Try
    End Sub

    <Fact>
    Public Sub ThumbnailsKeptAsFilesThatAreGoneAreReported()
        Dim f = StartWith(CacheFiles.WriteIndexSet(Path.Combine(dir, "c"), 2))
        Try
            AppGlobals.PrefThumbsMode = 2                                ' thumbnails as separate files
            Program.Run(f, "btnCreateReport_Click", f.btnCreateReport, EventArgs.Empty)
            f.lvwCacheThumbs.Items(1).Selected = True
            Application.DoEvents()
            Program.Run(f, "mnuAddToReport_Click", f.mnuAddToReport, EventArgs.Empty)
            Dim kept() As String = Directory.GetFiles(Path.Combine(dir, "data", "Thumbs"))
            Assert.Single(kept)
            Reselect(f)
            Assert.Equal({"pic1.jpg"}, Cells(f, 2))
            shown.Clear()
            File.Delete(kept(0))
            Reselect(f)
            Assert.Equal({"pic1.jpg"}, Cells(f, 2))
            Assert.Single(shown)
            Assert.StartsWith("1NMF]RJ", shown(0))               ' the code's own (hidden) text
        Finally
            AppGlobals.PrefThumbsMode = 3
            Finish(f)
        End Try
    End Sub
End Class


