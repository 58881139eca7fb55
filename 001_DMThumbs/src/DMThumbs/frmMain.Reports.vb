Namespace DMThumbs
''' <summary>
''' The report grid's context menu (delete the report or the selected entry, add or delete an entry's comment)
''' and Remove from Report of the thumbnail menu.
''' </summary>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub dgv1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgv1.MouseUp
        If My.Computer.Mouse.ButtonsSwapped = False Then
            If e.Button = MouseButtons.Right Then
                PrepareReportsPopup(False)
                reportsPopup.Show(dgv1, e.Location)
            End If
        Else
            If e.Button = MouseButtons.Right Then
                PrepareReportsPopup(False)
                reportsPopup.Show(dgv1, e.Location)
            End If
        End If
    End Sub

    ' PrepareReportsPopup(False) prepared the menu for the grid (its comment items shown): the item deletes the selected entry.
    Private Sub mnuDeleteReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDeleteReport.Click
        If mnuAddComment.Available Then
            If dgv1.SelectedRows.Count = 0 Then mnuDeleteReport.Enabled = False : Exit Sub
            UpdateReportEntry(CInt(dgv1.SelectedRows(0).Tag), Nothing)
        Else
            btnDeleteReport_Click(sender, e)
        End If
    End Sub

    Private Sub mnuAddComment_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAddComment.Click
        Dim comment As String
        If dgv1.SelectedRows.Count = 0 Then mnuAddComment.Enabled = False : Exit Sub
        comment = InputBox(mnuAddComment.Text, "RENRITIA Thumbs", CStr(dgv1.SelectedRows(0).Cells(9).Value))
        If comment <> "" Then UpdateReportEntry(CInt(dgv1.SelectedRows(0).Tag), comment)
    End Sub

    Private Sub mnuDeleteComment_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDeleteComment.Click
        If dgv1.SelectedRows.Count = 0 Then mnuDeleteComment.Enabled = False : Exit Sub
        UpdateReportEntry(CInt(dgv1.SelectedRows(0).Tag), "")
    End Sub

    Private Sub mnuRemoveFromReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRemoveFromReport.Click
        Dim DirInfo As New cDirectoryInfo
        Dim thumbTMP As cDirectoryInfo.sThumbInfo
        Dim thumbId As Integer
        Dim found As New Dictionary(Of ListViewItem, Integer)

        If ReportStoreAvailable = False Or lvwCacheThumbs.SelectedItems.Count = 0 Or selectedReport.ReportSourceHash = "" Then
            mnuRemoveFromReport.Enabled = False
            Exit Sub
        End If
        If Not DirInfo.OpenDatabase(ReverseString(GetReversedStoreKey())) Then ShowMessage() : Exit Sub
        For Each li As ListViewItem In lvwCacheThumbs.SelectedItems
            If funclist_getSelectedFile((PageNumber - 1) * 15 + li.Index, 0, thumbTMP) Then
                If DirInfo.FindThumb(thumbTMP.sEntryKeyHex, 0, selectedReport.ReportID, thumbId, False, Nothing) Then found.Add(li, thumbId)
            End If
        Next
        DirInfo.CloseDatabase()

        For Each li As ListViewItem In found.Keys
            If Not UpdateReportEntry(found(li), Nothing) Then Exit For
            li.ForeColor = Color.Black
        Next
    End Sub

    ''' <summary>Removes the report thumbnail thumbId (comment Nothing) or sets its comment, and updates its grid row.</summary>
    Private Function UpdateReportEntry(ByVal thumbId As Integer, ByVal comment As String) As Boolean
        Dim DirInfo As New cDirectoryInfo
        Dim done As Boolean = DirInfo.OpenDatabase(ReverseString(GetReversedStoreKey()))
        If done And comment Is Nothing Then
            done = DirInfo.RemoveFileFromReport(thumbId)
        ElseIf done Then
            done = DirInfo.SetFileComment(thumbId, comment)
        End If
        If Not done Then
            If DirInfo.InternalError = cDirectoryInfo.ErrorNumbers.ERR_NUM_CLEAN_DIR_CRITICAL_VAL Then
                ShowException(DirInfo.InternalException, Handle, getResourceString(""))
            Else
                ShowMessage()
            End If
        End If
        DirInfo.CloseDatabase()
        If Not done Then Return False

        For Each row As DataGridViewRow In dgv1.Rows
            If CInt(row.Tag) = thumbId Then
                If comment Is Nothing Then dgv1.Rows.Remove(row) Else row.Cells(9).Value = comment
                Exit For
            End If
        Next
        Return True
    End Function

End Class
End Namespace
