Public Class StartTests
    <Fact>
    Public Sub MainWindowHasToolbarTabsListsAndButtons()
        Dim f = Program.Start()
        Try
            Assert.NotNull(f.TS1)
            Assert.Equal(3, f.TabC.TabPages.Count)
            Assert.True(f.TS1.Btn1Close.Owner IsNot Nothing)
            For Each c As Control In New Control() {f.lvwCacheThumbs, f.lvwCacheDetails, f.lvwReports, f.dgv1, f.btnZoomIn, f.btnCreateReport, f.btnNextPage}
                Assert.NotNull(c)
            Next
            Assert.Equal(5, f.ILGen.Images.Count)
        Finally
            f.Close()
        End Try
    End Sub
End Class
