Namespace DMThumbs
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents OFD1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TabC As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents lvwCacheDetails As System.Windows.Forms.ListView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblThumbPreview As System.Windows.Forms.Label
    Friend WithEvents lvwCacheThumbs As System.Windows.Forms.ListView
    Friend WithEvents lblPage As System.Windows.Forms.Label
    Friend WithEvents PB1 As DMThumbs.CustomProgressBar
    Friend WithEvents lblLoadIndex As System.Windows.Forms.Label
    Friend WithEvents lblResults As System.Windows.Forms.Label
    Friend WithEvents lstResults As System.Windows.Forms.ListBox
    Friend WithEvents IL1 As System.Windows.Forms.ImageList
    Friend WithEvents btnZoomIn As System.Windows.Forms.Button
    Friend WithEvents ILGen As System.Windows.Forms.ImageList
    Friend WithEvents btnZoomOut As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnRotateLeft As System.Windows.Forms.Button
    Friend WithEvents btnRotateRight As System.Windows.Forms.Button
    Friend WithEvents grpOptions As System.Windows.Forms.GroupBox
    Friend WithEvents rad1024 As System.Windows.Forms.RadioButton
    Friend WithEvents rad256 As System.Windows.Forms.RadioButton
    Friend WithEvents rad96 As System.Windows.Forms.RadioButton
    Friend WithEvents rad32 As System.Windows.Forms.RadioButton
    Friend WithEvents picPanel As System.Windows.Forms.Panel
    Friend WithEvents picBlock As System.Windows.Forms.PictureBox
    Friend WithEvents hs1 As System.Windows.Forms.HScrollBar
    Friend WithEvents vs1 As System.Windows.Forms.VScrollBar
    Friend WithEvents lblPicThumb As System.Windows.Forms.Label
    Friend WithEvents picThumb As System.Windows.Forms.PictureBox
    Friend WithEvents picPopup As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuZoomIn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuZoomOut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSaveThumb As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRotateLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRotateRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SFD1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents mnuFileSaveCached As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSaveCurrent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnNextPage As System.Windows.Forms.Button
    Friend WithEvents btnPreviousPage As System.Windows.Forms.Button
    Friend WithEvents ILGen16 As System.Windows.Forms.ImageList

End Class
End Namespace
