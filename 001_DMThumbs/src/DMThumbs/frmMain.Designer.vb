Namespace DMThumbs
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.OFD1 = New System.Windows.Forms.OpenFileDialog()
        Me.TabC = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.btnPreviousPage = New System.Windows.Forms.Button()
        Me.ILGen = New System.Windows.Forms.ImageList(Me.components)
        Me.btnNextPage = New System.Windows.Forms.Button()
        Me.picPanel = New System.Windows.Forms.Panel()
        Me.hs1 = New System.Windows.Forms.HScrollBar()
        Me.vs1 = New System.Windows.Forms.VScrollBar()
        Me.lblPicThumb = New System.Windows.Forms.Label()
        Me.picBlock = New System.Windows.Forms.PictureBox()
        Me.picThumb = New System.Windows.Forms.PictureBox()
        Me.grpOptions = New System.Windows.Forms.GroupBox()
        Me.rad1024 = New System.Windows.Forms.RadioButton()
        Me.rad256 = New System.Windows.Forms.RadioButton()
        Me.rad96 = New System.Windows.Forms.RadioButton()
        Me.rad32 = New System.Windows.Forms.RadioButton()
        Me.btnRotateLeft = New System.Windows.Forms.Button()
        Me.btnRotateRight = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnZoomOut = New System.Windows.Forms.Button()
        Me.btnZoomIn = New System.Windows.Forms.Button()
        Me.lblResults = New System.Windows.Forms.Label()
        Me.lstResults = New System.Windows.Forms.ListBox()
        Me.lblLoadIndex = New System.Windows.Forms.Label()
        Me.PB1 = New DMThumbs.GSProgressBar()
        Me.lblPage = New System.Windows.Forms.Label()
        Me.lblThumbPreview = New System.Windows.Forms.Label()
        Me.lvwCacheThumbs = New System.Windows.Forms.ListView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lvwCacheDetails = New System.Windows.Forms.ListView()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.dgv1 = New System.Windows.Forms.DataGridView()
        Me.Thumb = New System.Windows.Forms.DataGridViewImageColumn()
        Me.FileIDCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FileRefCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ThumbDateCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FileTypeCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ThumbSize = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ThumbOffsetCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TData1Col = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TData2Col = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CommentsCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VistaFilename = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnCreateReport = New System.Windows.Forms.Button()
        Me.btnUpdateReport = New System.Windows.Forms.Button()
        Me.btnDeleteReport = New System.Windows.Forms.Button()
        Me.txtCreationDate = New System.Windows.Forms.TextBox()
        Me.lblRepCreationDate = New System.Windows.Forms.Label()
        Me.txtHash = New System.Windows.Forms.TextBox()
        Me.lblRepMD5 = New System.Windows.Forms.Label()
        Me.lblRepComments = New System.Windows.Forms.Label()
        Me.txtComments = New System.Windows.Forms.TextBox()
        Me.txtThumbCount = New System.Windows.Forms.TextBox()
        Me.lblRepThumbs = New System.Windows.Forms.Label()
        Me.txtFileType = New System.Windows.Forms.TextBox()
        Me.lblRepFileType = New System.Windows.Forms.Label()
        Me.txtFilename = New System.Windows.Forms.TextBox()
        Me.lblRepFilename = New System.Windows.Forms.Label()
        Me.txtRef2 = New System.Windows.Forms.TextBox()
        Me.txtRef1 = New System.Windows.Forms.TextBox()
        Me.lblRepRef2 = New System.Windows.Forms.Label()
        Me.lblRepRef1 = New System.Windows.Forms.Label()
        Me.txtPreparedBy = New System.Windows.Forms.TextBox()
        Me.lblRepPreparedBy = New System.Windows.Forms.Label()
        Me.txtSubject = New System.Windows.Forms.TextBox()
        Me.DTPicker1 = New System.Windows.Forms.DateTimePicker()
        Me.lblRepSubject = New System.Windows.Forms.Label()
        Me.lblRepDate = New System.Windows.Forms.Label()
        Me.lblReports = New System.Windows.Forms.Label()
        Me.lvwReports = New System.Windows.Forms.ListView()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkSearchFreespace = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtLastSavePath = New System.Windows.Forms.TextBox()
        Me.radLastSavePath = New System.Windows.Forms.RadioButton()
        Me.radSaveMyDocs = New System.Windows.Forms.RadioButton()
        Me.radSaveMyPictures = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkAutoClose = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtLastPath = New System.Windows.Forms.TextBox()
        Me.radLastPath = New System.Windows.Forms.RadioButton()
        Me.radMyDocs = New System.Windows.Forms.RadioButton()
        Me.radCache = New System.Windows.Forms.RadioButton()
        Me.grpPrefPres = New System.Windows.Forms.GroupBox()
        Me.chkShowComments = New System.Windows.Forms.CheckBox()
        Me.chkShowTData = New System.Windows.Forms.CheckBox()
        Me.chkShowScrolls = New System.Windows.Forms.CheckBox()
        Me.lblZoomFactor = New System.Windows.Forms.Label()
        Me.UDPres = New System.Windows.Forms.NumericUpDown()
        Me.chkShowZoom = New System.Windows.Forms.CheckBox()
        Me.grpPrefReports = New System.Windows.Forms.GroupBox()
        Me.radThumbsAsk = New System.Windows.Forms.RadioButton()
        Me.radThumbsSeparate = New System.Windows.Forms.RadioButton()
        Me.radThumbsStore = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblPrefSubject = New System.Windows.Forms.Label()
        Me.txtPrefSubject = New System.Windows.Forms.TextBox()
        Me.lblPrefPreparedBy = New System.Windows.Forms.Label()
        Me.txtPrefPreparedBy = New System.Windows.Forms.TextBox()
        Me.lblOtherDefaults = New System.Windows.Forms.Label()
        Me.btnUpdateReferences = New System.Windows.Forms.Button()
        Me.lblRefDescriptions = New System.Windows.Forms.Label()
        Me.txtPrefRef2 = New System.Windows.Forms.TextBox()
        Me.txtPrefRef1 = New System.Windows.Forms.TextBox()
        Me.lblRef2 = New System.Windows.Forms.Label()
        Me.lblRef1 = New System.Windows.Forms.Label()
        Me.IL1 = New System.Windows.Forms.ImageList(Me.components)
        Me.picPopup = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuZoomIn = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuZoomOut = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSaveThumb = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSaveCached = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSaveCurrent = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRotateLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRotateRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.SFD1 = New System.Windows.Forms.SaveFileDialog()
        Me.ILGen16 = New System.Windows.Forms.ImageList(Me.components)
        Me.thumbPopup = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCreateReport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddToReport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveFromReport = New System.Windows.Forms.ToolStripMenuItem()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.reportsPopup = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDeleteReport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAddComment = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteComment = New System.Windows.Forms.ToolStripMenuItem()
        Me.TS1 = New DMThumbs.GSToolStrip()
        Me.folderB = New System.Windows.Forms.FolderBrowserDialog()
        Me.TabC.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.picPanel.SuspendLayout()
        CType(Me.picBlock, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picThumb, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpOptions.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.dgv1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.grpPrefPres.SuspendLayout()
        CType(Me.UDPres, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpPrefReports.SuspendLayout()
        Me.picPopup.SuspendLayout()
        Me.thumbPopup.SuspendLayout()
        Me.reportsPopup.SuspendLayout()
        Me.SuspendLayout()
        '
        'OFD1
        '
        Me.OFD1.FileName = "OpenFileDialog1"
        '
        'TabC
        '
        Me.TabC.Controls.Add(Me.TabPage1)
        Me.TabC.Controls.Add(Me.TabPage2)
        Me.TabC.Controls.Add(Me.TabPage3)
        Me.TabC.Cursor = System.Windows.Forms.Cursors.Default
        Me.TabC.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabC.Location = New System.Drawing.Point(10, 50)
        Me.TabC.Name = "TabC"
        Me.TabC.SelectedIndex = 0
        Me.TabC.Size = New System.Drawing.Size(858, 616)
        Me.TabC.TabIndex = 4
        '
        'TabPage1
        '
        Me.TabPage1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TabPage1.Controls.Add(Me.btnPreviousPage)
        Me.TabPage1.Controls.Add(Me.btnNextPage)
        Me.TabPage1.Controls.Add(Me.picPanel)
        Me.TabPage1.Controls.Add(Me.grpOptions)
        Me.TabPage1.Controls.Add(Me.btnRotateLeft)
        Me.TabPage1.Controls.Add(Me.btnRotateRight)
        Me.TabPage1.Controls.Add(Me.btnSave)
        Me.TabPage1.Controls.Add(Me.btnZoomOut)
        Me.TabPage1.Controls.Add(Me.btnZoomIn)
        Me.TabPage1.Controls.Add(Me.lblResults)
        Me.TabPage1.Controls.Add(Me.lstResults)
        Me.TabPage1.Controls.Add(Me.lblLoadIndex)
        Me.TabPage1.Controls.Add(Me.PB1)
        Me.TabPage1.Controls.Add(Me.lblPage)
        Me.TabPage1.Controls.Add(Me.lblThumbPreview)
        Me.TabPage1.Controls.Add(Me.lvwCacheThumbs)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.lvwCacheDetails)
        Me.TabPage1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(850, 590)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Thumbcaches and Thumbs.db Files"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'btnPreviousPage
        '
        Me.btnPreviousPage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPreviousPage.ImageList = Me.ILGen
        Me.btnPreviousPage.Location = New System.Drawing.Point(509, 218)
        Me.btnPreviousPage.Name = "btnPreviousPage"
        Me.btnPreviousPage.Size = New System.Drawing.Size(26, 26)
        Me.btnPreviousPage.TabIndex = 7
        Me.btnPreviousPage.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnPreviousPage.UseVisualStyleBackColor = True
        '
        'ILGen
        '
        Me.ILGen.ImageStream = CType(resources.GetObject("ILGen.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ILGen.TransparentColor = System.Drawing.Color.Black
        Me.ILGen.Images.SetKeyName(0, "in.bmp")
        Me.ILGen.Images.SetKeyName(1, "out.bmp")
        Me.ILGen.Images.SetKeyName(2, "floppy.bmp")
        Me.ILGen.Images.SetKeyName(3, "right.bmp")
        Me.ILGen.Images.SetKeyName(4, "left.bmp")
        '
        'btnNextPage
        '
        Me.btnNextPage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnNextPage.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnNextPage.ImageList = Me.ILGen
        Me.btnNextPage.Location = New System.Drawing.Point(541, 218)
        Me.btnNextPage.Name = "btnNextPage"
        Me.btnNextPage.Size = New System.Drawing.Size(26, 26)
        Me.btnNextPage.TabIndex = 8
        Me.btnNextPage.UseVisualStyleBackColor = True
        '
        'picPanel
        '
        Me.picPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picPanel.Controls.Add(Me.hs1)
        Me.picPanel.Controls.Add(Me.vs1)
        Me.picPanel.Controls.Add(Me.lblPicThumb)
        Me.picPanel.Controls.Add(Me.picBlock)
        Me.picPanel.Controls.Add(Me.picThumb)
        Me.picPanel.Location = New System.Drawing.Point(574, 211)
        Me.picPanel.Name = "picPanel"
        Me.picPanel.Size = New System.Drawing.Size(264, 264)
        Me.picPanel.TabIndex = 28
        '
        'hs1
        '
        Me.hs1.LargeChange = 246
        Me.hs1.Location = New System.Drawing.Point(0, 246)
        Me.hs1.Maximum = 246
        Me.hs1.Name = "hs1"
        Me.hs1.Size = New System.Drawing.Size(246, 17)
        Me.hs1.TabIndex = 31
        Me.hs1.Visible = False
        '
        'vs1
        '
        Me.vs1.LargeChange = 246
        Me.vs1.Location = New System.Drawing.Point(246, 0)
        Me.vs1.Maximum = 246
        Me.vs1.Name = "vs1"
        Me.vs1.Size = New System.Drawing.Size(17, 246)
        Me.vs1.TabIndex = 30
        Me.vs1.Value = 246
        Me.vs1.Visible = False
        '
        'lblPicThumb
        '
        Me.lblPicThumb.AutoSize = True
        Me.lblPicThumb.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPicThumb.ForeColor = System.Drawing.Color.Red
        Me.lblPicThumb.Location = New System.Drawing.Point(51, 119)
        Me.lblPicThumb.Name = "lblPicThumb"
        Me.lblPicThumb.Size = New System.Drawing.Size(15, 13)
        Me.lblPicThumb.TabIndex = 28
        Me.lblPicThumb.Text = "N"
        '
        'picBlock
        '
        Me.picBlock.Location = New System.Drawing.Point(246, 246)
        Me.picBlock.Name = "picBlock"
        Me.picBlock.Size = New System.Drawing.Size(17, 17)
        Me.picBlock.TabIndex = 33
        Me.picBlock.TabStop = False
        Me.picBlock.Visible = False
        '
        'picThumb
        '
        Me.picThumb.Location = New System.Drawing.Point(-1, -1)
        Me.picThumb.Name = "picThumb"
        Me.picThumb.Size = New System.Drawing.Size(264, 264)
        Me.picThumb.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picThumb.TabIndex = 12
        Me.picThumb.TabStop = False
        '
        'grpOptions
        '
        Me.grpOptions.Controls.Add(Me.rad1024)
        Me.grpOptions.Controls.Add(Me.rad256)
        Me.grpOptions.Controls.Add(Me.rad96)
        Me.grpOptions.Controls.Add(Me.rad32)
        Me.grpOptions.Location = New System.Drawing.Point(574, 527)
        Me.grpOptions.Name = "grpOptions"
        Me.grpOptions.Size = New System.Drawing.Size(264, 54)
        Me.grpOptions.TabIndex = 26
        Me.grpOptions.TabStop = False
        Me.grpOptions.Text = "Choose Thumbnail Record"
        '
        'rad1024
        '
        Me.rad1024.AutoSize = True
        Me.rad1024.CheckAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rad1024.Location = New System.Drawing.Point(192, 18)
        Me.rad1024.Name = "rad1024"
        Me.rad1024.Size = New System.Drawing.Size(70, 30)
        Me.rad1024.TabIndex = 18
        Me.rad1024.TabStop = True
        Me.rad1024.Text = "1024 x 1024"
        Me.rad1024.UseVisualStyleBackColor = True
        '
        'rad256
        '
        Me.rad256.AutoSize = True
        Me.rad256.CheckAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rad256.Location = New System.Drawing.Point(122, 18)
        Me.rad256.Name = "rad256"
        Me.rad256.Size = New System.Drawing.Size(58, 30)
        Me.rad256.TabIndex = 17
        Me.rad256.TabStop = True
        Me.rad256.Text = "256 x 256"
        Me.rad256.UseVisualStyleBackColor = True
        '
        'rad96
        '
        Me.rad96.AutoSize = True
        Me.rad96.CheckAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rad96.Location = New System.Drawing.Point(64, 18)
        Me.rad96.Name = "rad96"
        Me.rad96.Size = New System.Drawing.Size(46, 30)
        Me.rad96.TabIndex = 16
        Me.rad96.TabStop = True
        Me.rad96.Text = "96 x 96"
        Me.rad96.UseVisualStyleBackColor = True
        '
        'rad32
        '
        Me.rad32.AutoSize = True
        Me.rad32.CheckAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rad32.Location = New System.Drawing.Point(6, 18)
        Me.rad32.Name = "rad32"
        Me.rad32.Size = New System.Drawing.Size(46, 30)
        Me.rad32.TabIndex = 15
        Me.rad32.TabStop = True
        Me.rad32.Text = "32 x 32"
        Me.rad32.UseVisualStyleBackColor = True
        '
        'btnRotateLeft
        '
        Me.btnRotateLeft.ImageList = Me.ILGen
        Me.btnRotateLeft.Location = New System.Drawing.Point(794, 481)
        Me.btnRotateLeft.Name = "btnRotateLeft"
        Me.btnRotateLeft.Size = New System.Drawing.Size(44, 40)
        Me.btnRotateLeft.TabIndex = 14
        Me.btnRotateLeft.UseVisualStyleBackColor = True
        '
        'btnRotateRight
        '
        Me.btnRotateRight.ImageList = Me.ILGen
        Me.btnRotateRight.Location = New System.Drawing.Point(739, 481)
        Me.btnRotateRight.Name = "btnRotateRight"
        Me.btnRotateRight.Size = New System.Drawing.Size(44, 40)
        Me.btnRotateRight.TabIndex = 13
        Me.btnRotateRight.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.ImageList = Me.ILGen
        Me.btnSave.Location = New System.Drawing.Point(684, 481)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(44, 40)
        Me.btnSave.TabIndex = 12
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnZoomOut
        '
        Me.btnZoomOut.ImageList = Me.ILGen
        Me.btnZoomOut.Location = New System.Drawing.Point(629, 481)
        Me.btnZoomOut.Name = "btnZoomOut"
        Me.btnZoomOut.Size = New System.Drawing.Size(44, 40)
        Me.btnZoomOut.TabIndex = 11
        Me.btnZoomOut.UseVisualStyleBackColor = True
        '
        'btnZoomIn
        '
        Me.btnZoomIn.ImageList = Me.ILGen
        Me.btnZoomIn.Location = New System.Drawing.Point(574, 481)
        Me.btnZoomIn.Name = "btnZoomIn"
        Me.btnZoomIn.Size = New System.Drawing.Size(44, 40)
        Me.btnZoomIn.TabIndex = 10
        Me.btnZoomIn.UseVisualStyleBackColor = True
        '
        'lblResults
        '
        Me.lblResults.AutoSize = True
        Me.lblResults.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblResults.Location = New System.Drawing.Point(570, 19)
        Me.lblResults.Name = "lblResults"
        Me.lblResults.Size = New System.Drawing.Size(49, 13)
        Me.lblResults.TabIndex = 19
        Me.lblResults.Text = "Results"
        '
        'lstResults
        '
        Me.lstResults.ForeColor = System.Drawing.Color.Black
        Me.lstResults.FormattingEnabled = True
        Me.lstResults.HorizontalScrollbar = True
        Me.lstResults.Location = New System.Drawing.Point(574, 35)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.lstResults.Size = New System.Drawing.Size(264, 134)
        Me.lstResults.TabIndex = 18
        Me.lstResults.TabStop = False
        '
        'lblLoadIndex
        '
        Me.lblLoadIndex.AutoSize = True
        Me.lblLoadIndex.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoadIndex.ForeColor = System.Drawing.Color.Blue
        Me.lblLoadIndex.Location = New System.Drawing.Point(178, 16)
        Me.lblLoadIndex.Name = "lblLoadIndex"
        Me.lblLoadIndex.Size = New System.Drawing.Size(74, 13)
        Me.lblLoadIndex.TabIndex = 16
        Me.lblLoadIndex.Text = "Loading Index"
        Me.lblLoadIndex.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblLoadIndex.Visible = False
        '
        'PB1
        '
        Me.PB1.BackColor = System.Drawing.Color.White
        Me.PB1.ColorScheme = DMThumbs.GSProgressBar.ColorSchemes.Standard
        Me.PB1.GSBackcolor = System.Drawing.Color.White
        Me.PB1.Location = New System.Drawing.Point(258, 16)
        Me.PB1.Maximum = 100
        Me.PB1.Minimum = 0
        Me.PB1.Name = "PB1"
        Me.PB1.Size = New System.Drawing.Size(305, 13)
        Me.PB1.TabIndex = 15
        Me.PB1.TabStop = False
        Me.PB1.Value = 0
        Me.PB1.Visible = False
        '
        'lblPage
        '
        Me.lblPage.AutoSize = True
        Me.lblPage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPage.Location = New System.Drawing.Point(6, 231)
        Me.lblPage.Name = "lblPage"
        Me.lblPage.Size = New System.Drawing.Size(44, 13)
        Me.lblPage.TabIndex = 10
        Me.lblPage.Text = "Page :"
        '
        'lblThumbPreview
        '
        Me.lblThumbPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblThumbPreview.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblThumbPreview.Location = New System.Drawing.Point(574, 185)
        Me.lblThumbPreview.Name = "lblThumbPreview"
        Me.lblThumbPreview.Size = New System.Drawing.Size(264, 23)
        Me.lblThumbPreview.TabIndex = 9
        Me.lblThumbPreview.Text = "T"
        Me.lblThumbPreview.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lvwCacheThumbs
        '
        Me.lvwCacheThumbs.HideSelection = False
        Me.lvwCacheThumbs.Location = New System.Drawing.Point(9, 247)
        Me.lvwCacheThumbs.Name = "lvwCacheThumbs"
        Me.lvwCacheThumbs.ShowItemToolTips = True
        Me.lvwCacheThumbs.Size = New System.Drawing.Size(558, 335)
        Me.lvwCacheThumbs.TabIndex = 9
        Me.lvwCacheThumbs.UseCompatibleStateImageBehavior = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(6, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Content Details"
        '
        'lvwCacheDetails
        '
        Me.lvwCacheDetails.FullRowSelect = True
        Me.lvwCacheDetails.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwCacheDetails.HideSelection = False
        Me.lvwCacheDetails.Location = New System.Drawing.Point(9, 34)
        Me.lvwCacheDetails.MultiSelect = False
        Me.lvwCacheDetails.Name = "lvwCacheDetails"
        Me.lvwCacheDetails.ShowItemToolTips = True
        Me.lvwCacheDetails.Size = New System.Drawing.Size(558, 178)
        Me.lvwCacheDetails.TabIndex = 6
        Me.lvwCacheDetails.UseCompatibleStateImageBehavior = False
        Me.lvwCacheDetails.View = System.Windows.Forms.View.Details
        '
        'TabPage2
        '
        Me.TabPage2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TabPage2.Controls.Add(Me.dgv1)
        Me.TabPage2.Controls.Add(Me.btnCreateReport)
        Me.TabPage2.Controls.Add(Me.btnUpdateReport)
        Me.TabPage2.Controls.Add(Me.btnDeleteReport)
        Me.TabPage2.Controls.Add(Me.txtCreationDate)
        Me.TabPage2.Controls.Add(Me.lblRepCreationDate)
        Me.TabPage2.Controls.Add(Me.txtHash)
        Me.TabPage2.Controls.Add(Me.lblRepMD5)
        Me.TabPage2.Controls.Add(Me.lblRepComments)
        Me.TabPage2.Controls.Add(Me.txtComments)
        Me.TabPage2.Controls.Add(Me.txtThumbCount)
        Me.TabPage2.Controls.Add(Me.lblRepThumbs)
        Me.TabPage2.Controls.Add(Me.txtFileType)
        Me.TabPage2.Controls.Add(Me.lblRepFileType)
        Me.TabPage2.Controls.Add(Me.txtFilename)
        Me.TabPage2.Controls.Add(Me.lblRepFilename)
        Me.TabPage2.Controls.Add(Me.txtRef2)
        Me.TabPage2.Controls.Add(Me.txtRef1)
        Me.TabPage2.Controls.Add(Me.lblRepRef2)
        Me.TabPage2.Controls.Add(Me.lblRepRef1)
        Me.TabPage2.Controls.Add(Me.txtPreparedBy)
        Me.TabPage2.Controls.Add(Me.lblRepPreparedBy)
        Me.TabPage2.Controls.Add(Me.txtSubject)
        Me.TabPage2.Controls.Add(Me.DTPicker1)
        Me.TabPage2.Controls.Add(Me.lblRepSubject)
        Me.TabPage2.Controls.Add(Me.lblRepDate)
        Me.TabPage2.Controls.Add(Me.lblReports)
        Me.TabPage2.Controls.Add(Me.lvwReports)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(850, 590)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Reports"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'dgv1
        '
        Me.dgv1.AllowUserToAddRows = False
        Me.dgv1.AllowUserToDeleteRows = False
        Me.dgv1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Thumb, Me.FileIDCol, Me.FileRefCol, Me.ThumbDateCol, Me.FileTypeCol, Me.ThumbSize, Me.ThumbOffsetCol, Me.TData1Col, Me.TData2Col, Me.CommentsCol, Me.VistaFilename})
        Me.dgv1.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.dgv1.Location = New System.Drawing.Point(9, 371)
        Me.dgv1.MultiSelect = False
        Me.dgv1.Name = "dgv1"
        Me.dgv1.RowHeadersVisible = False
        Me.dgv1.RowTemplate.Height = 76
        Me.dgv1.RowTemplate.ReadOnly = True
        Me.dgv1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgv1.ShowCellErrors = False
        Me.dgv1.ShowEditingIcon = False
        Me.dgv1.ShowRowErrors = False
        Me.dgv1.Size = New System.Drawing.Size(825, 211)
        Me.dgv1.TabIndex = 9
        '
        'Thumb
        '
        Me.Thumb.Frozen = True
        Me.Thumb.HeaderText = "  Thumb"
        Me.Thumb.MinimumWidth = 72
        Me.Thumb.Name = "Thumb"
        Me.Thumb.ReadOnly = True
        Me.Thumb.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Thumb.Width = 76
        '
        'FileIDCol
        '
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FileIDCol.DefaultCellStyle = DataGridViewCellStyle1
        Me.FileIDCol.HeaderText = "File ID"
        Me.FileIDCol.Name = "FileID"
        Me.FileIDCol.ReadOnly = True
        Me.FileIDCol.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FileIDCol.Width = 120
        '
        'FileRefCol
        '
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FileRefCol.DefaultCellStyle = DataGridViewCellStyle3
        Me.FileRefCol.HeaderText = "File Ref"
        Me.FileRefCol.Name = "FileRef"
        Me.FileRefCol.ReadOnly = True
        Me.FileRefCol.Width = 120
        '
        'ThumbDateCol
        '
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ThumbDateCol.DefaultCellStyle = DataGridViewCellStyle4
        Me.ThumbDateCol.HeaderText = "Date"
        Me.ThumbDateCol.Name = "ThumbDate"
        Me.ThumbDateCol.ReadOnly = True
        Me.ThumbDateCol.Width = 120
        '
        'FileTypeCol
        '
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FileTypeCol.DefaultCellStyle = DataGridViewCellStyle5
        Me.FileTypeCol.HeaderText = "File Type"
        Me.FileTypeCol.Name = "FileType"
        Me.FileTypeCol.ReadOnly = True
        Me.FileTypeCol.Width = 40
        '
        'ThumbSize
        '
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ThumbSize.DefaultCellStyle = DataGridViewCellStyle6
        Me.ThumbSize.HeaderText = "Thumb Size"
        Me.ThumbSize.Name = "ThumbSize"
        Me.ThumbSize.ReadOnly = True
        Me.ThumbSize.Width = 80
        '
        'ThumbOffsetCol
        '
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ThumbOffsetCol.DefaultCellStyle = DataGridViewCellStyle7
        Me.ThumbOffsetCol.HeaderText = "File Offset"
        Me.ThumbOffsetCol.Name = "ThumbOffset"
        Me.ThumbOffsetCol.ReadOnly = True
        Me.ThumbOffsetCol.Width = 80
        '
        'TData1Col
        '
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TData1Col.DefaultCellStyle = DataGridViewCellStyle8
        Me.TData1Col.HeaderText = "TData1"
        Me.TData1Col.Name = "TData1Col"
        Me.TData1Col.ReadOnly = True
        Me.TData1Col.Width = 120
        '
        'TData2Col
        '
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TData2Col.DefaultCellStyle = DataGridViewCellStyle9
        Me.TData2Col.HeaderText = "TData2"
        Me.TData2Col.Name = "TData2Col"
        Me.TData2Col.ReadOnly = True
        Me.TData2Col.Width = 120
        '
        'CommentsCol
        '
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommentsCol.DefaultCellStyle = DataGridViewCellStyle10
        Me.CommentsCol.HeaderText = "Comments"
        Me.CommentsCol.Name = "CommentsCol"
        Me.CommentsCol.ReadOnly = True
        Me.CommentsCol.Width = 240
        '
        'VistaFilename
        '
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VistaFilename.DefaultCellStyle = DataGridViewCellStyle2
        Me.VistaFilename.HeaderText = "Vista Filemapping"
        Me.VistaFilename.Name = "VistaFilename"
        Me.VistaFilename.ReadOnly = True
        Me.VistaFilename.Width = 240
        '
        'btnCreateReport
        '
        Me.btnCreateReport.ImageList = Me.ILGen
        Me.btnCreateReport.Location = New System.Drawing.Point(498, 34)
        Me.btnCreateReport.Name = "btnCreateReport"
        Me.btnCreateReport.Size = New System.Drawing.Size(102, 20)
        Me.btnCreateReport.TabIndex = 1
        Me.btnCreateReport.Text = "Create Report"
        Me.btnCreateReport.UseVisualStyleBackColor = True
        '
        'btnUpdateReport
        '
        Me.btnUpdateReport.ImageList = Me.ILGen
        Me.btnUpdateReport.Location = New System.Drawing.Point(732, 34)
        Me.btnUpdateReport.Name = "btnUpdateReport"
        Me.btnUpdateReport.Size = New System.Drawing.Size(102, 20)
        Me.btnUpdateReport.TabIndex = 3
        Me.btnUpdateReport.Text = "Update Report"
        Me.btnUpdateReport.UseVisualStyleBackColor = True
        '
        'btnDeleteReport
        '
        Me.btnDeleteReport.ImageList = Me.ILGen
        Me.btnDeleteReport.Location = New System.Drawing.Point(617, 34)
        Me.btnDeleteReport.Name = "btnDeleteReport"
        Me.btnDeleteReport.Size = New System.Drawing.Size(102, 20)
        Me.btnDeleteReport.TabIndex = 2
        Me.btnDeleteReport.Text = "Delete Report"
        Me.btnDeleteReport.UseVisualStyleBackColor = True
        '
        'txtCreationDate
        '
        Me.txtCreationDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCreationDate.Location = New System.Drawing.Point(588, 246)
        Me.txtCreationDate.MaxLength = 50
        Me.txtCreationDate.Name = "txtCreationDate"
        Me.txtCreationDate.ReadOnly = True
        Me.txtCreationDate.Size = New System.Drawing.Size(246, 20)
        Me.txtCreationDate.TabIndex = 24
        Me.txtCreationDate.TabStop = False
        '
        'lblRepCreationDate
        '
        Me.lblRepCreationDate.AutoSize = True
        Me.lblRepCreationDate.Location = New System.Drawing.Point(494, 249)
        Me.lblRepCreationDate.Name = "lblRepCreationDate"
        Me.lblRepCreationDate.Size = New System.Drawing.Size(85, 13)
        Me.lblRepCreationDate.TabIndex = 23
        Me.lblRepCreationDate.Text = "Creation Time"
        Me.lblRepCreationDate.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtHash
        '
        Me.txtHash.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtHash.Location = New System.Drawing.Point(588, 304)
        Me.txtHash.MaxLength = 16
        Me.txtHash.Name = "txtHash"
        Me.txtHash.ReadOnly = True
        Me.txtHash.Size = New System.Drawing.Size(246, 20)
        Me.txtHash.TabIndex = 22
        Me.txtHash.TabStop = False
        '
        'lblRepMD5
        '
        Me.lblRepMD5.AutoSize = True
        Me.lblRepMD5.Location = New System.Drawing.Point(513, 307)
        Me.lblRepMD5.Name = "lblRepMD5"
        Me.lblRepMD5.Size = New System.Drawing.Size(66, 13)
        Me.lblRepMD5.TabIndex = 21
        Me.lblRepMD5.Text = "MD5 Hash"
        Me.lblRepMD5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblRepComments
        '
        Me.lblRepComments.AutoSize = True
        Me.lblRepComments.Location = New System.Drawing.Point(6, 215)
        Me.lblRepComments.Name = "lblRepComments"
        Me.lblRepComments.Size = New System.Drawing.Size(109, 13)
        Me.lblRepComments.TabIndex = 20
        Me.lblRepComments.Text = "Detailed Comment"
        Me.lblRepComments.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtComments
        '
        Me.txtComments.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtComments.Location = New System.Drawing.Point(9, 231)
        Me.txtComments.Multiline = True
        Me.txtComments.Name = "txtComments"
        Me.txtComments.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtComments.Size = New System.Drawing.Size(464, 122)
        Me.txtComments.TabIndex = 8
        '
        'txtThumbCount
        '
        Me.txtThumbCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtThumbCount.Location = New System.Drawing.Point(588, 333)
        Me.txtThumbCount.MaxLength = 10
        Me.txtThumbCount.Name = "txtThumbCount"
        Me.txtThumbCount.ReadOnly = True
        Me.txtThumbCount.Size = New System.Drawing.Size(117, 20)
        Me.txtThumbCount.TabIndex = 18
        Me.txtThumbCount.TabStop = False
        '
        'lblRepThumbs
        '
        Me.lblRepThumbs.AutoSize = True
        Me.lblRepThumbs.Location = New System.Drawing.Point(528, 336)
        Me.lblRepThumbs.Name = "lblRepThumbs"
        Me.lblRepThumbs.Size = New System.Drawing.Size(51, 13)
        Me.lblRepThumbs.TabIndex = 17
        Me.lblRepThumbs.Text = "Thumbs"
        Me.lblRepThumbs.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtFileType
        '
        Me.txtFileType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFileType.Location = New System.Drawing.Point(588, 275)
        Me.txtFileType.MaxLength = 50
        Me.txtFileType.Name = "txtFileType"
        Me.txtFileType.ReadOnly = True
        Me.txtFileType.Size = New System.Drawing.Size(246, 20)
        Me.txtFileType.TabIndex = 16
        Me.txtFileType.TabStop = False
        '
        'lblRepFileType
        '
        Me.lblRepFileType.AutoSize = True
        Me.lblRepFileType.Location = New System.Drawing.Point(489, 278)
        Me.lblRepFileType.Name = "lblRepFileType"
        Me.lblRepFileType.Size = New System.Drawing.Size(90, 13)
        Me.lblRepFileType.TabIndex = 15
        Me.lblRepFileType.Text = "Type of Cache"
        Me.lblRepFileType.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtFilename
        '
        Me.txtFilename.BackColor = System.Drawing.SystemColors.Control
        Me.txtFilename.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFilename.Location = New System.Drawing.Point(588, 217)
        Me.txtFilename.MaxLength = 255
        Me.txtFilename.Name = "txtFilename"
        Me.txtFilename.ReadOnly = True
        Me.txtFilename.Size = New System.Drawing.Size(246, 20)
        Me.txtFilename.TabIndex = 14
        Me.txtFilename.TabStop = False
        '
        'lblRepFilename
        '
        Me.lblRepFilename.AutoSize = True
        Me.lblRepFilename.Location = New System.Drawing.Point(522, 220)
        Me.lblRepFilename.Name = "lblRepFilename"
        Me.lblRepFilename.Size = New System.Drawing.Size(57, 13)
        Me.lblRepFilename.TabIndex = 13
        Me.lblRepFilename.Text = "Filename"
        Me.lblRepFilename.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtRef2
        '
        Me.txtRef2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRef2.Location = New System.Drawing.Point(588, 188)
        Me.txtRef2.MaxLength = 50
        Me.txtRef2.Name = "txtRef2"
        Me.txtRef2.Size = New System.Drawing.Size(246, 20)
        Me.txtRef2.TabIndex = 7
        '
        'txtRef1
        '
        Me.txtRef1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRef1.Location = New System.Drawing.Point(588, 159)
        Me.txtRef1.MaxLength = 50
        Me.txtRef1.Name = "txtRef1"
        Me.txtRef1.Size = New System.Drawing.Size(246, 20)
        Me.txtRef1.TabIndex = 6
        '
        'lblRepRef2
        '
        Me.lblRepRef2.AutoSize = True
        Me.lblRepRef2.Location = New System.Drawing.Point(502, 191)
        Me.lblRepRef2.Name = "lblRepRef2"
        Me.lblRepRef2.Size = New System.Drawing.Size(77, 13)
        Me.lblRepRef2.TabIndex = 10
        Me.lblRepRef2.Text = "Reference 2"
        Me.lblRepRef2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblRepRef1
        '
        Me.lblRepRef1.AutoSize = True
        Me.lblRepRef1.Location = New System.Drawing.Point(502, 162)
        Me.lblRepRef1.MaximumSize = New System.Drawing.Size(100, 13)
        Me.lblRepRef1.Name = "lblRepRef1"
        Me.lblRepRef1.Size = New System.Drawing.Size(77, 13)
        Me.lblRepRef1.TabIndex = 9
        Me.lblRepRef1.Text = "Reference 1"
        Me.lblRepRef1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtPreparedBy
        '
        Me.txtPreparedBy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPreparedBy.Location = New System.Drawing.Point(588, 101)
        Me.txtPreparedBy.MaxLength = 50
        Me.txtPreparedBy.Name = "txtPreparedBy"
        Me.txtPreparedBy.Size = New System.Drawing.Size(246, 20)
        Me.txtPreparedBy.TabIndex = 4
        '
        'lblRepPreparedBy
        '
        Me.lblRepPreparedBy.AutoSize = True
        Me.lblRepPreparedBy.Location = New System.Drawing.Point(503, 104)
        Me.lblRepPreparedBy.Name = "lblRepPreparedBy"
        Me.lblRepPreparedBy.Size = New System.Drawing.Size(76, 13)
        Me.lblRepPreparedBy.TabIndex = 7
        Me.lblRepPreparedBy.Text = "Prepared By"
        Me.lblRepPreparedBy.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtSubject
        '
        Me.txtSubject.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSubject.Location = New System.Drawing.Point(588, 130)
        Me.txtSubject.MaxLength = 50
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(246, 20)
        Me.txtSubject.TabIndex = 5
        '
        'DTPicker1
        '
        Me.DTPicker1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DTPicker1.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DTPicker1.Location = New System.Drawing.Point(717, 72)
        Me.DTPicker1.MinDate = New Date(2007, 1, 1, 0, 0, 0, 0)
        Me.DTPicker1.Name = "DTPicker1"
        Me.DTPicker1.Size = New System.Drawing.Size(117, 20)
        Me.DTPicker1.TabIndex = 3
        '
        'lblRepSubject
        '
        Me.lblRepSubject.AutoSize = True
        Me.lblRepSubject.Location = New System.Drawing.Point(529, 133)
        Me.lblRepSubject.Name = "lblRepSubject"
        Me.lblRepSubject.Size = New System.Drawing.Size(50, 13)
        Me.lblRepSubject.TabIndex = 5
        Me.lblRepSubject.Text = "Subject"
        Me.lblRepSubject.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblRepDate
        '
        Me.lblRepDate.AutoSize = True
        Me.lblRepDate.Location = New System.Drawing.Point(614, 76)
        Me.lblRepDate.Name = "lblRepDate"
        Me.lblRepDate.Size = New System.Drawing.Size(91, 13)
        Me.lblRepDate.TabIndex = 4
        Me.lblRepDate.Text = "Date of Report"
        Me.lblRepDate.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblReports
        '
        Me.lblReports.AutoSize = True
        Me.lblReports.Location = New System.Drawing.Point(6, 18)
        Me.lblReports.Name = "lblReports"
        Me.lblReports.Size = New System.Drawing.Size(92, 13)
        Me.lblReports.TabIndex = 2
        Me.lblReports.Text = "Stored Reports"
        '
        'lvwReports
        '
        Me.lvwReports.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwReports.FullRowSelect = True
        Me.lvwReports.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwReports.HideSelection = False
        Me.lvwReports.Location = New System.Drawing.Point(9, 34)
        Me.lvwReports.MultiSelect = False
        Me.lvwReports.Name = "lvwReports"
        Me.lvwReports.Size = New System.Drawing.Size(464, 171)
        Me.lvwReports.TabIndex = 0
        Me.lvwReports.UseCompatibleStateImageBehavior = False
        Me.lvwReports.View = System.Windows.Forms.View.Details
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.GroupBox4)
        Me.TabPage3.Controls.Add(Me.GroupBox3)
        Me.TabPage3.Controls.Add(Me.GroupBox2)
        Me.TabPage3.Controls.Add(Me.GroupBox1)
        Me.TabPage3.Controls.Add(Me.grpPrefPres)
        Me.TabPage3.Controls.Add(Me.grpPrefReports)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(850, 590)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Preferences"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkSearchFreespace)
        Me.GroupBox4.Location = New System.Drawing.Point(9, 463)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(405, 64)
        Me.GroupBox4.TabIndex = 7
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Vista File Mappings"
        '
        'chkSearchFreespace
        '
        Me.chkSearchFreespace.AutoSize = True
        Me.chkSearchFreespace.Location = New System.Drawing.Point(28, 25)
        Me.chkSearchFreespace.Name = "chkSearchFreespace"
        Me.chkSearchFreespace.Size = New System.Drawing.Size(253, 17)
        Me.chkSearchFreespace.TabIndex = 14
        Me.chkSearchFreespace.Text = "Include search for deleted in free space"
        Me.chkSearchFreespace.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.txtLastSavePath)
        Me.GroupBox3.Controls.Add(Me.radLastSavePath)
        Me.GroupBox3.Controls.Add(Me.radSaveMyDocs)
        Me.GroupBox3.Controls.Add(Me.radSaveMyPictures)
        Me.GroupBox3.Location = New System.Drawing.Point(9, 207)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(405, 161)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "File Save Folder"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(28, 25)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(231, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "When saving individual thumbnails use:"
        '
        'txtLastSavePath
        '
        Me.txtLastSavePath.Location = New System.Drawing.Point(48, 125)
        Me.txtLastSavePath.Name = "txtLastSavePath"
        Me.txtLastSavePath.ReadOnly = True
        Me.txtLastSavePath.Size = New System.Drawing.Size(326, 20)
        Me.txtLastSavePath.TabIndex = 3
        '
        'radLastSavePath
        '
        Me.radLastSavePath.AutoSize = True
        Me.radLastSavePath.Location = New System.Drawing.Point(28, 100)
        Me.radLastSavePath.Name = "radLastSavePath"
        Me.radLastSavePath.Size = New System.Drawing.Size(173, 17)
        Me.radLastSavePath.TabIndex = 2
        Me.radLastSavePath.TabStop = True
        Me.radLastSavePath.Text = "Last used File Save folder"
        Me.radLastSavePath.UseVisualStyleBackColor = True
        '
        'radSaveMyDocs
        '
        Me.radSaveMyDocs.AutoSize = True
        Me.radSaveMyDocs.Location = New System.Drawing.Point(28, 75)
        Me.radSaveMyDocs.Name = "radSaveMyDocs"
        Me.radSaveMyDocs.Size = New System.Drawing.Size(108, 17)
        Me.radSaveMyDocs.TabIndex = 1
        Me.radSaveMyDocs.TabStop = True
        Me.radSaveMyDocs.Text = "My Documents"
        Me.radSaveMyDocs.UseVisualStyleBackColor = True
        '
        'radSaveMyPictures
        '
        Me.radSaveMyPictures.AutoSize = True
        Me.radSaveMyPictures.Location = New System.Drawing.Point(28, 50)
        Me.radSaveMyPictures.Name = "radSaveMyPictures"
        Me.radSaveMyPictures.Size = New System.Drawing.Size(91, 17)
        Me.radSaveMyPictures.TabIndex = 0
        Me.radSaveMyPictures.TabStop = True
        Me.radSaveMyPictures.Text = "My Pictures"
        Me.radSaveMyPictures.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.chkAutoClose)
        Me.GroupBox2.Location = New System.Drawing.Point(9, 385)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(405, 61)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Help"
        '
        'chkAutoClose
        '
        Me.chkAutoClose.AutoSize = True
        Me.chkAutoClose.Location = New System.Drawing.Point(28, 25)
        Me.chkAutoClose.Name = "chkAutoClose"
        Me.chkAutoClose.Size = New System.Drawing.Size(166, 17)
        Me.chkAutoClose.TabIndex = 13
        Me.chkAutoClose.Text = "Auto-close help windows"
        Me.chkAutoClose.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtLastPath)
        Me.GroupBox1.Controls.Add(Me.radLastPath)
        Me.GroupBox1.Controls.Add(Me.radMyDocs)
        Me.GroupBox1.Controls.Add(Me.radCache)
        Me.GroupBox1.Location = New System.Drawing.Point(9, 29)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(405, 161)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "File Open Folder"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(28, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(231, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "When opening a cache start looking in:"
        '
        'txtLastPath
        '
        Me.txtLastPath.Location = New System.Drawing.Point(48, 125)
        Me.txtLastPath.Name = "txtLastPath"
        Me.txtLastPath.ReadOnly = True
        Me.txtLastPath.Size = New System.Drawing.Size(326, 20)
        Me.txtLastPath.TabIndex = 3
        '
        'radLastPath
        '
        Me.radLastPath.AutoSize = True
        Me.radLastPath.Location = New System.Drawing.Point(28, 100)
        Me.radLastPath.Name = "radLastPath"
        Me.radLastPath.Size = New System.Drawing.Size(174, 17)
        Me.radLastPath.TabIndex = 2
        Me.radLastPath.TabStop = True
        Me.radLastPath.Text = "Last used File Open folder"
        Me.radLastPath.UseVisualStyleBackColor = True
        '
        'radMyDocs
        '
        Me.radMyDocs.AutoSize = True
        Me.radMyDocs.Location = New System.Drawing.Point(28, 75)
        Me.radMyDocs.Name = "radMyDocs"
        Me.radMyDocs.Size = New System.Drawing.Size(108, 17)
        Me.radMyDocs.TabIndex = 1
        Me.radMyDocs.TabStop = True
        Me.radMyDocs.Text = "My Documents"
        Me.radMyDocs.UseVisualStyleBackColor = True
        '
        'radCache
        '
        Me.radCache.AutoSize = True
        Me.radCache.Location = New System.Drawing.Point(28, 50)
        Me.radCache.Name = "radCache"
        Me.radCache.Size = New System.Drawing.Size(154, 17)
        Me.radCache.TabIndex = 0
        Me.radCache.TabStop = True
        Me.radCache.Text = "Default cache location"
        Me.radCache.UseVisualStyleBackColor = True
        '
        'grpPrefPres
        '
        Me.grpPrefPres.Controls.Add(Me.chkShowComments)
        Me.grpPrefPres.Controls.Add(Me.chkShowTData)
        Me.grpPrefPres.Controls.Add(Me.chkShowScrolls)
        Me.grpPrefPres.Controls.Add(Me.lblZoomFactor)
        Me.grpPrefPres.Controls.Add(Me.UDPres)
        Me.grpPrefPres.Controls.Add(Me.chkShowZoom)
        Me.grpPrefPres.Location = New System.Drawing.Point(430, 360)
        Me.grpPrefPres.Name = "grpPrefPres"
        Me.grpPrefPres.Size = New System.Drawing.Size(405, 192)
        Me.grpPrefPres.TabIndex = 6
        Me.grpPrefPres.TabStop = False
        Me.grpPrefPres.Text = "Presentations"
        '
        'chkShowComments
        '
        Me.chkShowComments.AutoSize = True
        Me.chkShowComments.Location = New System.Drawing.Point(26, 150)
        Me.chkShowComments.Name = "chkShowComments"
        Me.chkShowComments.Size = New System.Drawing.Size(259, 17)
        Me.chkShowComments.TabIndex = 5
        Me.chkShowComments.Text = "Show Comments for individual thumbnails"
        Me.chkShowComments.UseVisualStyleBackColor = True
        '
        'chkShowTData
        '
        Me.chkShowTData.AutoSize = True
        Me.chkShowTData.Location = New System.Drawing.Point(26, 120)
        Me.chkShowTData.Name = "chkShowTData"
        Me.chkShowTData.Size = New System.Drawing.Size(261, 17)
        Me.chkShowTData.TabIndex = 4
        Me.chkShowTData.Text = "Show TData values on thumbnail screens"
        Me.chkShowTData.UseVisualStyleBackColor = True
        '
        'chkShowScrolls
        '
        Me.chkShowScrolls.AutoSize = True
        Me.chkShowScrolls.Location = New System.Drawing.Point(26, 90)
        Me.chkShowScrolls.Name = "chkShowScrolls"
        Me.chkShowScrolls.Size = New System.Drawing.Size(271, 17)
        Me.chkShowScrolls.TabIndex = 3
        Me.chkShowScrolls.Text = "Show scrolls on first screen of presentation"
        Me.chkShowScrolls.UseVisualStyleBackColor = True
        '
        'lblZoomFactor
        '
        Me.lblZoomFactor.AutoSize = True
        Me.lblZoomFactor.Location = New System.Drawing.Point(123, 60)
        Me.lblZoomFactor.Name = "lblZoomFactor"
        Me.lblZoomFactor.Size = New System.Drawing.Size(215, 13)
        Me.lblZoomFactor.TabIndex = 2
        Me.lblZoomFactor.Text = "Maximum magnification to be applied"
        '
        'UDPres
        '
        Me.UDPres.DecimalPlaces = 2
        Me.UDPres.Increment = New Decimal(New Integer() {25, 0, 0, 131072})
        Me.UDPres.Location = New System.Drawing.Point(53, 58)
        Me.UDPres.Maximum = New Decimal(New Integer() {50, 0, 0, 65536})
        Me.UDPres.Minimum = New Decimal(New Integer() {125, 0, 0, 131072})
        Me.UDPres.Name = "UDPres"
        Me.UDPres.Size = New System.Drawing.Size(64, 20)
        Me.UDPres.TabIndex = 1
        Me.UDPres.Value = New Decimal(New Integer() {125, 0, 0, 131072})
        '
        'chkShowZoom
        '
        Me.chkShowZoom.AutoSize = True
        Me.chkShowZoom.Location = New System.Drawing.Point(26, 30)
        Me.chkShowZoom.Name = "chkShowZoom"
        Me.chkShowZoom.Size = New System.Drawing.Size(280, 17)
        Me.chkShowZoom.TabIndex = 0
        Me.chkShowZoom.Text = "Show magnified images of smaller thumbnails"
        Me.chkShowZoom.UseVisualStyleBackColor = True
        '
        'grpPrefReports
        '
        Me.grpPrefReports.Controls.Add(Me.radThumbsAsk)
        Me.grpPrefReports.Controls.Add(Me.radThumbsSeparate)
        Me.grpPrefReports.Controls.Add(Me.radThumbsStore)
        Me.grpPrefReports.Controls.Add(Me.Label2)
        Me.grpPrefReports.Controls.Add(Me.lblPrefSubject)
        Me.grpPrefReports.Controls.Add(Me.txtPrefSubject)
        Me.grpPrefReports.Controls.Add(Me.lblPrefPreparedBy)
        Me.grpPrefReports.Controls.Add(Me.txtPrefPreparedBy)
        Me.grpPrefReports.Controls.Add(Me.lblOtherDefaults)
        Me.grpPrefReports.Controls.Add(Me.btnUpdateReferences)
        Me.grpPrefReports.Controls.Add(Me.lblRefDescriptions)
        Me.grpPrefReports.Controls.Add(Me.txtPrefRef2)
        Me.grpPrefReports.Controls.Add(Me.txtPrefRef1)
        Me.grpPrefReports.Controls.Add(Me.lblRef2)
        Me.grpPrefReports.Controls.Add(Me.lblRef1)
        Me.grpPrefReports.Location = New System.Drawing.Point(430, 29)
        Me.grpPrefReports.Name = "grpPrefReports"
        Me.grpPrefReports.Size = New System.Drawing.Size(405, 314)
        Me.grpPrefReports.TabIndex = 5
        Me.grpPrefReports.TabStop = False
        Me.grpPrefReports.Text = "Reports"
        '
        'radThumbsAsk
        '
        Me.radThumbsAsk.AutoSize = True
        Me.radThumbsAsk.Location = New System.Drawing.Point(44, 278)
        Me.radThumbsAsk.Name = "radThumbsAsk"
        Me.radThumbsAsk.Size = New System.Drawing.Size(338, 17)
        Me.radThumbsAsk.TabIndex = 14
        Me.radThumbsAsk.TabStop = True
        Me.radThumbsAsk.Text = "Ask where to store thumbnails when creating the report"
        Me.radThumbsAsk.UseVisualStyleBackColor = True
        '
        'radThumbsSeparate
        '
        Me.radThumbsSeparate.AutoSize = True
        Me.radThumbsSeparate.Location = New System.Drawing.Point(44, 253)
        Me.radThumbsSeparate.Name = "radThumbsSeparate"
        Me.radThumbsSeparate.Size = New System.Drawing.Size(230, 17)
        Me.radThumbsSeparate.TabIndex = 13
        Me.radThumbsSeparate.TabStop = True
        Me.radThumbsSeparate.Text = "Always store as separate image files"
        Me.radThumbsSeparate.UseVisualStyleBackColor = True
        '
        'radThumbsStore
        '
        Me.radThumbsStore.AutoSize = True
        Me.radThumbsStore.Location = New System.Drawing.Point(44, 228)
        Me.radThumbsStore.Name = "radThumbsStore"
        Me.radThumbsStore.Size = New System.Drawing.Size(166, 17)
        Me.radThumbsStore.TabIndex = 12
        Me.radThumbsStore.TabStop = True
        Me.radThumbsStore.Text = "Always store in database"
        Me.radThumbsStore.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 207)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(113, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Thumbnail Images:"
        '
        'lblPrefSubject
        '
        Me.lblPrefSubject.AutoSize = True
        Me.lblPrefSubject.Location = New System.Drawing.Point(16, 174)
        Me.lblPrefSubject.Name = "lblPrefSubject"
        Me.lblPrefSubject.Size = New System.Drawing.Size(50, 13)
        Me.lblPrefSubject.TabIndex = 10
        Me.lblPrefSubject.Text = "Subject"
        '
        'txtPrefSubject
        '
        Me.txtPrefSubject.Location = New System.Drawing.Point(136, 171)
        Me.txtPrefSubject.MaxLength = 50
        Me.txtPrefSubject.Name = "txtPrefSubject"
        Me.txtPrefSubject.Size = New System.Drawing.Size(231, 20)
        Me.txtPrefSubject.TabIndex = 9
        '
        'lblPrefPreparedBy
        '
        Me.lblPrefPreparedBy.AutoSize = True
        Me.lblPrefPreparedBy.Location = New System.Drawing.Point(16, 148)
        Me.lblPrefPreparedBy.Name = "lblPrefPreparedBy"
        Me.lblPrefPreparedBy.Size = New System.Drawing.Size(76, 13)
        Me.lblPrefPreparedBy.TabIndex = 8
        Me.lblPrefPreparedBy.Text = "Prepared By"
        '
        'txtPrefPreparedBy
        '
        Me.txtPrefPreparedBy.Location = New System.Drawing.Point(136, 145)
        Me.txtPrefPreparedBy.MaxLength = 50
        Me.txtPrefPreparedBy.Name = "txtPrefPreparedBy"
        Me.txtPrefPreparedBy.Size = New System.Drawing.Size(231, 20)
        Me.txtPrefPreparedBy.TabIndex = 7
        '
        'lblOtherDefaults
        '
        Me.lblOtherDefaults.AutoSize = True
        Me.lblOtherDefaults.Location = New System.Drawing.Point(16, 123)
        Me.lblOtherDefaults.Name = "lblOtherDefaults"
        Me.lblOtherDefaults.Size = New System.Drawing.Size(93, 13)
        Me.lblOtherDefaults.TabIndex = 6
        Me.lblOtherDefaults.Text = "Other Defaults:"
        '
        'btnUpdateReferences
        '
        Me.btnUpdateReferences.Enabled = False
        Me.btnUpdateReferences.Location = New System.Drawing.Point(250, 99)
        Me.btnUpdateReferences.Name = "btnUpdateReferences"
        Me.btnUpdateReferences.Size = New System.Drawing.Size(117, 21)
        Me.btnUpdateReferences.TabIndex = 5
        Me.btnUpdateReferences.Text = "Update Report"
        Me.btnUpdateReferences.UseVisualStyleBackColor = True
        '
        'lblRefDescriptions
        '
        Me.lblRefDescriptions.AutoSize = True
        Me.lblRefDescriptions.Location = New System.Drawing.Point(16, 25)
        Me.lblRefDescriptions.Name = "lblRefDescriptions"
        Me.lblRefDescriptions.Size = New System.Drawing.Size(220, 13)
        Me.lblRefDescriptions.TabIndex = 4
        Me.lblRefDescriptions.Text = "Bespoke names for report references:"
        '
        'txtPrefRef2
        '
        Me.txtPrefRef2.Location = New System.Drawing.Point(136, 73)
        Me.txtPrefRef2.MaxLength = 30
        Me.txtPrefRef2.Name = "txtPrefRef2"
        Me.txtPrefRef2.Size = New System.Drawing.Size(231, 20)
        Me.txtPrefRef2.TabIndex = 3
        '
        'txtPrefRef1
        '
        Me.txtPrefRef1.Location = New System.Drawing.Point(136, 47)
        Me.txtPrefRef1.MaxLength = 30
        Me.txtPrefRef1.Name = "txtPrefRef1"
        Me.txtPrefRef1.Size = New System.Drawing.Size(231, 20)
        Me.txtPrefRef1.TabIndex = 2
        '
        'lblRef2
        '
        Me.lblRef2.AutoSize = True
        Me.lblRef2.Location = New System.Drawing.Point(16, 76)
        Me.lblRef2.Name = "lblRef2"
        Me.lblRef2.Size = New System.Drawing.Size(77, 13)
        Me.lblRef2.TabIndex = 1
        Me.lblRef2.Text = "Reference 2"
        '
        'lblRef1
        '
        Me.lblRef1.AutoSize = True
        Me.lblRef1.Location = New System.Drawing.Point(16, 50)
        Me.lblRef1.Name = "lblRef1"
        Me.lblRef1.Size = New System.Drawing.Size(77, 13)
        Me.lblRef1.TabIndex = 0
        Me.lblRef1.Text = "Reference 1"
        '
        'IL1
        '
        Me.IL1.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.IL1.ImageSize = New System.Drawing.Size(64, 64)
        Me.IL1.TransparentColor = System.Drawing.Color.Black
        '
        'picPopup
        '
        Me.picPopup.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuZoomIn, Me.mnuZoomOut, Me.ToolStripMenuItem1, Me.mnuSaveThumb, Me.ToolStripMenuItem2, Me.mnuRotateLeft, Me.mnuRotateRight})
        Me.picPopup.Name = "picPopup"
        Me.picPopup.Size = New System.Drawing.Size(136, 126)
        '
        'mnuZoomIn
        '
        Me.mnuZoomIn.Name = "mnuZoomIn"
        Me.mnuZoomIn.Size = New System.Drawing.Size(135, 22)
        Me.mnuZoomIn.Text = "Zoom In"
        '
        'mnuZoomOut
        '
        Me.mnuZoomOut.Name = "mnuZoomOut"
        Me.mnuZoomOut.Size = New System.Drawing.Size(135, 22)
        Me.mnuZoomOut.Text = "Zoom Out"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(132, 6)
        '
        'mnuSaveThumb
        '
        Me.mnuSaveThumb.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileSaveCached, Me.mnuFileSaveCurrent})
        Me.mnuSaveThumb.Name = "mnuSaveThumb"
        Me.mnuSaveThumb.Size = New System.Drawing.Size(135, 22)
        Me.mnuSaveThumb.Text = "Save To File"
        '
        'mnuFileSaveCached
        '
        Me.mnuFileSaveCached.Name = "mnuFileSaveCached"
        Me.mnuFileSaveCached.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileSaveCached.Text = "Exact Copy Of Cached Image"
        '
        'mnuFileSaveCurrent
        '
        Me.mnuFileSaveCurrent.Name = "mnuFileSaveCurrent"
        Me.mnuFileSaveCurrent.Size = New System.Drawing.Size(216, 22)
        Me.mnuFileSaveCurrent.Text = "Copy Of Curent View"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(132, 6)
        '
        'mnuRotateLeft
        '
        Me.mnuRotateLeft.Name = "mnuRotateLeft"
        Me.mnuRotateLeft.Size = New System.Drawing.Size(135, 22)
        Me.mnuRotateLeft.Text = "Rotate Left"
        '
        'mnuRotateRight
        '
        Me.mnuRotateRight.Name = "mnuRotateRight"
        Me.mnuRotateRight.Size = New System.Drawing.Size(135, 22)
        Me.mnuRotateRight.Text = "Rotate Right"
        '
        'ILGen16
        '
        Me.ILGen16.ImageStream = CType(resources.GetObject("ILGen16.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ILGen16.TransparentColor = System.Drawing.Color.Black
        Me.ILGen16.Images.SetKeyName(0, "rightarrow16.bmp")
        Me.ILGen16.Images.SetKeyName(1, "leftarrow16.bmp")
        Me.ILGen16.Images.SetKeyName(2, "close16.bmp")
        Me.ILGen16.Images.SetKeyName(3, "print16.bmp")
        '
        'thumbPopup
        '
        Me.thumbPopup.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCreateReport, Me.mnuAddToReport, Me.mnuRemoveFromReport})
        Me.thumbPopup.Name = "thumbPopup"
        Me.thumbPopup.Size = New System.Drawing.Size(200, 70)
        '
        'mnuCreateReport
        '
        Me.mnuCreateReport.Name = "mnuCreateReport"
        Me.mnuCreateReport.Size = New System.Drawing.Size(199, 22)
        Me.mnuCreateReport.Text = "Create Report for this File"
        '
        'mnuAddToReport
        '
        Me.mnuAddToReport.Name = "mnuAddToReport"
        Me.mnuAddToReport.Size = New System.Drawing.Size(199, 22)
        Me.mnuAddToReport.Text = "Add to Report"
        '
        'mnuRemoveFromReport
        '
        Me.mnuRemoveFromReport.Name = "mnuRemoveFromReport"
        Me.mnuRemoveFromReport.Size = New System.Drawing.Size(199, 22)
        Me.mnuRemoveFromReport.Text = "Remove from Report"
        '
        'Timer1
        '
        Me.Timer1.Interval = 250
        '
        'reportsPopup
        '
        Me.reportsPopup.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDeleteReport, Me.mnuSep, Me.mnuAddComment, Me.mnuDeleteComment})
        Me.reportsPopup.Name = "reportsPopup"
        Me.reportsPopup.Size = New System.Drawing.Size(154, 98)
        '
        'mnuDeleteReport
        '
        Me.mnuDeleteReport.Name = "mnuDeleteReport"
        Me.mnuDeleteReport.Size = New System.Drawing.Size(153, 22)
        Me.mnuDeleteReport.Text = "Delete Report"
        '
        'mnuSep
        '
        Me.mnuSep.Name = "mnuSep"
        Me.mnuSep.Size = New System.Drawing.Size(150, 6)
        '
        'mnuAddComment
        '
        Me.mnuAddComment.Name = "mnuAddComment"
        Me.mnuAddComment.Size = New System.Drawing.Size(153, 22)
        Me.mnuAddComment.Text = "Add Comment"
        '
        'mnuDeleteComment
        '
        Me.mnuDeleteComment.Name = "mnuDeleteComment"
        Me.mnuDeleteComment.Size = New System.Drawing.Size(153, 22)
        Me.mnuDeleteComment.Text = "Delete Comment"
        '
        'TS1
        '
        Me.TS1.Btn1CloseEnabled = True
        Me.TS1.Btn1Enabled = True
        Me.TS1.Btn1ExitEnabled = True
        Me.TS1.Btn1LoadEnabled = True
        Me.TS1.Btn1OpenEnabled = True
        Me.TS1.Btn2Enabled = True
        Me.TS1.ColorScheme = DMThumbs.GSToolStrip.ColorSchemes.Standard
        Me.TS1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TS1.Location = New System.Drawing.Point(0, 0)
        Me.TS1.Name = "TS1"
        Me.TS1.Size = New System.Drawing.Size(875, 44)
        Me.TS1.TabIndex = 5
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(875, 674)
        Me.Controls.Add(Me.TS1)
        Me.Controls.Add(Me.TabC)
        Me.MinimumSize = New System.Drawing.Size(883, 708)
        Me.Name = "frmMain"
        Me.Text = "RENRITIA Thumbs"
        Me.TabC.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.picPanel.ResumeLayout(False)
        Me.picPanel.PerformLayout()
        CType(Me.picBlock, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picThumb, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpOptions.ResumeLayout(False)
        Me.grpOptions.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        CType(Me.dgv1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.grpPrefPres.ResumeLayout(False)
        Me.grpPrefPres.PerformLayout()
        CType(Me.UDPres, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpPrefReports.ResumeLayout(False)
        Me.grpPrefReports.PerformLayout()
        Me.picPopup.ResumeLayout(False)
        Me.thumbPopup.ResumeLayout(False)
        Me.reportsPopup.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
