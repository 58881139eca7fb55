Namespace DMThumbs
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents TS1 As GSToolStrip
    Friend WithEvents lvwReports As System.Windows.Forms.ListView
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents lblReports As System.Windows.Forms.Label
    Friend WithEvents DTPicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblRepDate As System.Windows.Forms.Label
    Friend WithEvents lblRepSubject As System.Windows.Forms.Label
    Friend WithEvents lblRepRef2 As System.Windows.Forms.Label
    Friend WithEvents lblRepRef1 As System.Windows.Forms.Label
    Friend WithEvents txtPreparedBy As System.Windows.Forms.TextBox
    Friend WithEvents lblRepPreparedBy As System.Windows.Forms.Label
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents txtFilename As System.Windows.Forms.TextBox
    Friend WithEvents lblRepFilename As System.Windows.Forms.Label
    Friend WithEvents txtRef2 As System.Windows.Forms.TextBox
    Friend WithEvents txtRef1 As System.Windows.Forms.TextBox
    Friend WithEvents lblRepFileType As System.Windows.Forms.Label
    Friend WithEvents txtThumbCount As System.Windows.Forms.TextBox
    Friend WithEvents lblRepThumbs As System.Windows.Forms.Label
    Friend WithEvents txtFileType As System.Windows.Forms.TextBox
    Friend WithEvents lblRepComments As System.Windows.Forms.Label
    Friend WithEvents txtComments As System.Windows.Forms.TextBox
    Friend WithEvents txtHash As System.Windows.Forms.TextBox
    Friend WithEvents lblRepMD5 As System.Windows.Forms.Label
    Friend WithEvents txtCreationDate As System.Windows.Forms.TextBox
    Friend WithEvents lblRepCreationDate As System.Windows.Forms.Label
    Friend WithEvents btnUpdateReport As System.Windows.Forms.Button
    Friend WithEvents btnDeleteReport As System.Windows.Forms.Button
    Friend WithEvents btnCreateReport As System.Windows.Forms.Button
    Friend WithEvents thumbPopup As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCreateReport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddToReport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoveFromReport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents dgv1 As System.Windows.Forms.DataGridView
    Friend WithEvents grpPrefReports As System.Windows.Forms.GroupBox
    Friend WithEvents txtPrefRef1 As System.Windows.Forms.TextBox
    Friend WithEvents lblRef2 As System.Windows.Forms.Label
    Friend WithEvents lblRef1 As System.Windows.Forms.Label
    Friend WithEvents txtPrefRef2 As System.Windows.Forms.TextBox
    Friend WithEvents reportsPopup As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuDeleteReport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblRefDescriptions As System.Windows.Forms.Label
    Friend WithEvents btnUpdateReferences As System.Windows.Forms.Button
    Friend WithEvents lblPrefSubject As System.Windows.Forms.Label
End Class
End Namespace
