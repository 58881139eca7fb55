''' <summary>Preferences set through the Preferences tab, kept by SaveSettings/LoadSettings across a
''' restart and used; help mode through the toolbar's help item; the layout on resize.</summary>
Public Class PreferenceTests
    ''' <summary>Runs a click; when a help popup opens (modal), records its text and closes it. Nothing when none opened.</summary>
    Private Shared Function TipOf(ByVal click As Action) As String
        Dim shown As String = Nothing
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each frm As Form In Application.OpenForms
                                   If TypeOf frm Is frmToolTip Then
                                       shown = CType(frm, frmToolTip).TextLabel.Text
                                       frm.Close()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            click()
        Finally
            t.Dispose()
        End Try
        Return shown
    End Function

    Private Shared Sub Pick(ByVal r As RadioButton)
        r.Checked = True
    End Sub

    <Fact>
    Public Sub PreferencesHoldAfterRestartAndAreUsed()
        Dim stamp As String = Now.Ticks.ToString()
        Dim f = Program.Start()
        Dim zoom As Boolean, scrolls As Boolean, tdata As Boolean, comments As Boolean, autoClose As Boolean, freeSpace As Boolean
        Dim factor As Decimal, openMode As Integer, saveMode As Integer, thumbsMode As Integer
        Try
            f.TabC.SelectedTab = f.TabPage3
            zoom = Not f.chkShowZoom.Checked : f.chkShowZoom.Checked = zoom
            scrolls = Not f.chkShowScrolls.Checked : f.chkShowScrolls.Checked = scrolls
            tdata = Not f.chkShowTData.Checked : f.chkShowTData.Checked = tdata
            comments = Not f.chkShowComments.Checked : f.chkShowComments.Checked = comments
            autoClose = Not f.chkAutoClose.Checked : f.chkAutoClose.Checked = autoClose
            freeSpace = Not f.chkSearchFreespace.Checked : f.chkSearchFreespace.Checked = freeSpace
            factor = If(f.UDPres.Value = 3.75D, 4D, 3.75D) : f.UDPres.Value = factor
            openMode = If(AppGlobals.PrefOpenLocation = 2, 3, 2) : Pick(If(openMode = 2, f.radMyDocs, f.radLastPath))
            saveMode = If(AppGlobals.PrefSaveLocation = 2, 3, 2) : Pick(If(saveMode = 2, f.radSaveMyDocs, f.radLastSavePath))
            thumbsMode = If(AppGlobals.PrefThumbsMode = 2, 1, 2) : Pick(If(thumbsMode = 2, f.radThumbsSeparate, f.radThumbsStore))
            f.txtPrefPreparedBy.Text = "By " & stamp
            f.txtPrefSubject.Text = "Subject " & stamp
            f.txtPrefRef1.Text = "Case " & stamp
            f.txtPrefRef2.Text = "Exhibit " & stamp
            Assert.True(f.btnUpdateReferences.Enabled)
            f.btnUpdateReferences.PerformClick()
            ' used where the program reads them
            Assert.Equal(openMode, AppCore.OpenDirMode)
            Assert.Equal(openMode = 3, f.txtLastPath.Enabled)
            Assert.Equal(saveMode, AppGlobals.SaveFolderMode)
            Assert.Equal(thumbsMode, AppGlobals.ReportUserSettings)
            Assert.Equal("By " & stamp, AppGlobals.ReportPreparedBy)
            Assert.Equal("Subject " & stamp, AppGlobals.ReportSubject)
            Assert.Equal("Case " & stamp, AppGlobals.ReportPrefRef1)
            Assert.Equal(freeSpace, AppGlobals.SearchFreespace)
            Assert.Equal(zoom, f.UDPres.Enabled)
        Finally
            f.Close()
        End Try
        ' start again with other values in memory: LoadSettings brings back what SaveSettings kept
        AppGlobals.PrefRef1 = "" : AppGlobals.PrefRef2 = "" : AppGlobals.PrefPreparedBy = "" : AppGlobals.PrefSubject = ""
        AppGlobals.PrefShowZoom = Not zoom : AppGlobals.PrefZoomFactor = 2.5 : AppGlobals.PrefShowScrolls = Not scrolls
        AppGlobals.PrefShowTData = Not tdata : AppGlobals.PrefShowComments = Not comments : AppGlobals.PrefAutoClose = Not autoClose
        AppGlobals.PrefOpenLocation = 1 : AppGlobals.PrefSaveLocation = 1
        f = Program.Start()
        Try
            Assert.Equal("By " & stamp, f.txtPrefPreparedBy.Text)
            Assert.Equal("Subject " & stamp, AppGlobals.ReportSubject)
            Assert.Equal("Case " & stamp, f.txtPrefRef1.Text)
            Assert.Equal("Exhibit " & stamp, AppGlobals.ReportPrefRef2)
            Assert.False(f.btnUpdateReferences.Enabled)
            Assert.Equal(zoom, f.chkShowZoom.Checked)
            Assert.Equal(factor, f.UDPres.Value)
            Assert.Equal(scrolls, AppGlobals.PrefShowScrolls)
            Assert.Equal(tdata, f.chkShowTData.Checked)
            Assert.Equal(comments, f.chkShowComments.Checked)
            Assert.Equal(autoClose, f.chkAutoClose.Checked)
            Assert.Equal(openMode, AppCore.OpenDirMode)
            Assert.Equal(saveMode, AppGlobals.SaveFolderMode)
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub HelpItemSwitchesHelpModeWhereAClickShowsATip()
        Dim f = Program.Start()
        Dim down = Sub(c As Control) Program.Run(c, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Dim click = Sub(c As Control) Program.Run(c, "OnClick", EventArgs.Empty)
        Try
            Assert.Null(TipOf(Sub() down(f.btnZoomIn)))
            Assert.Null(TipOf(Sub() click(f.txtHash)))
            f.TS1.ourBtnHelp.PerformClick()
            Assert.Same(Cursors.Help, f.lvwReports.Cursor)
            For Each c As Control In New Control() {f.btnZoomIn, f.btnZoomOut, f.btnSave, f.btnRotateLeft, f.btnRotateRight, f.grpOptions, f.rad32, f.rad1024, f.lstResults, f.lblPicThumb, f.lvwCacheThumbs, f.lvwCacheDetails, f.lvwReports}
                Assert.NotNull(TipOf(Sub() down(c)))
            Next
            Program.Run(f.dgv1, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 30, 30, 0))   ' Mono's grid resets its cursor
            For Each c As Control In New Control() {f.txtFilename, f.txtFileType, f.txtThumbCount, f.txtCreationDate, f.txtHash, f.dgv1, f.txtSubject}
                Assert.NotNull(TipOf(Sub() click(c)))
            Next
            ' the trial's registration notice closes the tip
            Assert.EndsWith(vbCrLf & vbCrLf & AppGlobals.ye, TipOf(Sub() down(f.btnSave)))
            f.TS1.ourBtnHelp.PerformClick()
            Assert.NotSame(Cursors.Help, f.btnSave.Cursor)
            Assert.Null(TipOf(Sub() down(f.btnSave)))
        Finally
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ResizeGivesTheListsTheRoomAndMovesThePreviewColumn()
        Dim f = Program.Start()
        Try
            Dim thumbs As Size = f.lvwCacheThumbs.Size, grid As Size = f.dgv1.Size, panel As Integer = f.picPanel.Left, hash As Integer = f.txtHash.Left
            f.Size = New Size(f.Width + 100, f.Height + 40)
            Assert.Equal(New Size(thumbs.Width + 100, thumbs.Height + 40), f.lvwCacheThumbs.Size)
            Assert.Equal(New Size(grid.Width + 100, grid.Height + 40), f.dgv1.Size)
            Assert.Equal(panel + 100, f.picPanel.Left)
            Assert.Equal(hash + 100, f.txtHash.Left)
            Assert.True(f.picPanel.Right <= f.TabPage1.ClientSize.Width)
        Finally
            f.Close()
        End Try
    End Sub
End Class
