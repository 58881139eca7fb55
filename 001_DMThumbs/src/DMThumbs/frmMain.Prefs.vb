Namespace DMThumbs
''' <summary>
''' frmMain's Preferences tab (each control sets its preference; SaveSettings keeps them when the window
''' closes), help mode (the toolbar's help item; in help mode a click shows the control's tip) and the
''' window's layout on resize.
''' </summary>
Partial Public Class frmMain

#Region "Preferences"
    Private Sub UDPres_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UDPres.ValueChanged
        PrefZoomFactor = CDbl(UDPres.Value)
    End Sub
    Private Sub chkShowZoom_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowZoom.CheckedChanged
        PrefShowZoom = chkShowZoom.Checked
        UDPres.Enabled = PrefShowZoom
    End Sub
    Private Sub chkShowScrolls_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowScrolls.CheckedChanged
        PrefShowScrolls = chkShowScrolls.Checked
    End Sub
    Private Sub chkShowTData_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowTData.CheckedChanged
        PrefShowTData = chkShowTData.Checked
    End Sub
    Private Sub chkShowComments_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowComments.CheckedChanged
        PrefShowComments = chkShowComments.Checked
    End Sub
    Private Sub chkAutoClose_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAutoClose.CheckedChanged
        PrefAutoClose = chkAutoClose.Checked
    End Sub
    Private Sub chkSearchFreespace_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSearchFreespace.CheckedChanged
        PrefSearchFreespace = chkSearchFreespace.Checked
    End Sub

    ''' <summary>Open folder: 1 default cache location, 2 My Documents, 3 last used folder.</summary>
    Private Sub radOpen_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radCache.CheckedChanged, radMyDocs.CheckedChanged, radLastPath.CheckedChanged
        If Not CType(sender, RadioButton).Checked Then Exit Sub
        PrefOpenLocation = Array.IndexOf(New RadioButton() {radCache, radMyDocs, radLastPath}, sender) + 1
        txtLastPath.Enabled = (PrefOpenLocation = 3)
    End Sub
    ''' <summary>Save folder: 1 My Pictures, 2 My Documents, 3 last used folder.</summary>
    Private Sub radSave_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radSaveMyPictures.CheckedChanged, radSaveMyDocs.CheckedChanged, radLastSavePath.CheckedChanged
        If Not CType(sender, RadioButton).Checked Then Exit Sub
        PrefSaveLocation = Array.IndexOf(New RadioButton() {radSaveMyPictures, radSaveMyDocs, radLastSavePath}, sender) + 1
        txtLastSavePath.Enabled = (PrefSaveLocation = 3)
    End Sub
    ''' <summary>Thumbnails of a new report: 1 in the store, 2 separate files, 3 ask.</summary>
    Private Sub radThumbs_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radThumbsStore.CheckedChanged, radThumbsSeparate.CheckedChanged, radThumbsAsk.CheckedChanged
        If Not CType(sender, RadioButton).Checked Then Exit Sub
        PrefThumbsMode = Array.IndexOf(New RadioButton() {radThumbsStore, radThumbsSeparate, radThumbsAsk}, sender) + 1
    End Sub

    Private Sub txtPrefPreparedBy_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPrefPreparedBy.TextChanged
        PrefPreparedBy = txtPrefPreparedBy.Text
    End Sub
    Private Sub txtPrefSubject_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPrefSubject.TextChanged
        PrefSubject = txtPrefSubject.Text
    End Sub

    ''' <summary>The reference captions are typed while the reports store is open and take effect with btnUpdateReferences.</summary>
    Private Sub txtPrefRef_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPrefRef1.KeyPress, txtPrefRef2.KeyPress
        If DatabaseIsOpen = False Then e.KeyChar = Nothing : Exit Sub
    End Sub
    Private Sub txtPrefRef_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPrefRef1.TextChanged, txtPrefRef2.TextChanged
        btnUpdateReferences.Enabled = DatabaseIsOpen AndAlso (txtPrefRef1.Text <> PrefRef1 OrElse txtPrefRef2.Text <> PrefRef2)
    End Sub
    ''' <summary>New reference captions: shown on the Reports tab where the caption is the preference's, and saved.</summary>
    Private Sub btnUpdateReferences_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateReferences.Click
        If lblRepRef1.Text = ReportPrefRef1 Then lblRepRef1.Text = txtPrefRef1.Text
        If lblRepRef2.Text = ReportPrefRef2 Then lblRepRef2.Text = txtPrefRef2.Text
        lblRepRef1.Left = lblRepPreparedBy.Left + lblRepPreparedBy.Width - lblRepRef1.Width
        lblRepRef2.Left = lblRepPreparedBy.Left + lblRepPreparedBy.Width - lblRepRef2.Width
        ReportPrefRef1 = txtPrefRef1.Text
        ReportPrefRef2 = txtPrefRef2.Text
        btnUpdateReferences.Enabled = False
        StoreSettings()
    End Sub
#End Region

#Region "Help mode"
    ''' <summary>The toolbar's help item: every control of the window gets the help cursor (the controls' handlers then
    ''' show tips), or, when in help mode, its own cursor back.</summary>
    Private Sub TS1_BtnHelpClick() Handles TS1.BtnHelpClick
        Dim helpMode As Boolean = Not TS1.ourBtnHelp.Checked
        SetHelpCursor(Me, helpMode)
        TS1.ourBtnHelp.Checked = helpMode
    End Sub
    Private Sub SetHelpCursor(ByVal parent As Control, ByVal helpMode As Boolean)
        If helpMode Then parent.Cursor = Cursors.Help Else parent.ResetCursor()
        For Each c As Control In parent.Controls
            SetHelpCursor(c, helpMode)
        Next
    End Sub

    ''' <summary>Help popup below a control: its tip and, in the trial, the registration notice.</summary>
    Private Sub ShowControlTip(ByVal ctl As Control, ByVal tip As String)
        Dim heightAdjust As Integer = 0
        Dim pos As Point = ctl.PointToScreen(New Point(0, ctl.Height))
        With frmToolTip
            .TextLabel.Text = modGlobals.Translate(tip)
            If wm = False Then
                .TextLabel.Text = .TextLabel.Text & vbCrLf & vbCrLf & ye
            Else
                heightAdjust = -30
            End If
            .Left = pos.X
            .Top = pos.Y
            .Height = 110 + heightAdjust
            PlaceToolTipPopup()
            .ShowDialog()
        End With
    End Sub

    Private Sub btnPreview_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnZoomIn.MouseDown, btnZoomOut.MouseDown, btnSave.MouseDown, btnRotateLeft.MouseDown, btnRotateRight.MouseDown
        Dim btn As Control = CType(sender, Control)
        If btn.Cursor IsNot Cursors.Help Then Exit Sub
        If btn Is btnZoomIn Then
            ShowControlTip(btn, "Zoom in: shows the thumbnail in the preview larger.")
        ElseIf btn Is btnZoomOut Then
            ShowControlTip(btn, "Zoom out: shows the thumbnail in the preview smaller.")
        ElseIf btn Is btnSave Then
            ShowControlTip(btn, "Save the thumbnail in the preview as an image file.")
        ElseIf btn Is btnRotateLeft Then
            ShowControlTip(btn, "Rotate the thumbnail in the preview a quarter turn to the left.")
        Else
            ShowControlTip(btn, "Rotate the thumbnail in the preview a quarter turn to the right.")
        End If
    End Sub
    Private Sub grpOptions_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grpOptions.MouseDown, rad32.MouseDown, rad96.MouseDown, rad256.MouseDown, rad1024.MouseDown
        If CType(sender, Control).Cursor Is Cursors.Help Then
            ShowControlTip(grpOptions, "Choose which record of the selected thumbnail the preview shows: the 32, 96, 256 or 1024 pixel cache file.")
        End If
    End Sub
    Private Sub lstResults_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstResults.MouseDown
        If lstResults.Cursor Is Cursors.Help Then
            ShowControlTip(lstResults, "Results: what the cache file holds for the selected thumbnail.")
        End If
    End Sub
    ''' <summary>The label lies on the preview picture: a click on it is a click on the picture.</summary>
    Private Sub lblPicThumb_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblPicThumb.MouseDown
        picThumb_MouseDown(sender, e)
    End Sub

    Private Sub txtReportFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilename.Click, txtFileType.Click, txtThumbCount.Click, txtCreationDate.Click, txtHash.Click
        Dim txt As Control = CType(sender, Control)
        If txt.Cursor IsNot Cursors.Help Then Exit Sub
        If txt Is txtFilename Then
            ShowControlTip(txt, "Filename: the cache file the report was made from.")
        ElseIf txt Is txtFileType Then
            ShowControlTip(txt, "Type of cache: the kind of cache file the report was made from.")
        ElseIf txt Is txtThumbCount Then
            ShowControlTip(txt, "Thumbs: the number of thumbnails in the cache file.")
        ElseIf txt Is txtCreationDate Then
            ShowControlTip(txt, "Creation time: when the cache file was created.")
        Else
            ShowControlTip(txt, "MD5 hash of the cache file when the report was made.")
        End If
    End Sub
    ''' <summary>Help mode as the toolbar sets it: Mono's grid sets its own cursor back when the mouse moves over it.</summary>
    Private Sub dgv1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgv1.Click
        If TS1.ourBtnHelp.Checked Then
            ShowControlTip(dgv1, "The thumbnails added to the report, with their details and comments.")
        End If
    End Sub
#End Region

#Region "Layout"
    ''' <summary>On resize the lists and the details grid take the new room; the columns right of them move with the edge.</summary>
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If LastFormWidth = 0 OrElse Me.WindowState = FormWindowState.Minimized Then Exit Sub
        Dim dw As Integer = Me.Width - LastFormWidth
        Dim dh As Integer = Me.Height - LastFormHeight
        LastFormWidth = Me.Width
        LastFormHeight = Me.Height
        TabC.Size = New Size(TabC.Width + dw, TabC.Height + dh)
        For Each page As TabPage In New TabPage() {TabPage1, TabPage2}
            For Each c As Control In page.Controls
                If c Is lvwCacheThumbs OrElse c Is dgv1 Then
                    c.Size = New Size(c.Width + dw, c.Height + dh)
                ElseIf c Is lvwCacheDetails OrElse c Is PB1 OrElse c Is lvwReports OrElse c Is txtComments Then
                    c.Width += dw
                ElseIf c.Left >= 480 Then
                    c.Left += dw
                End If
            Next
        Next
    End Sub
#End Region

End Class
End Namespace
