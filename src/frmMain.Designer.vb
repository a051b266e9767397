<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.lblArtist = New System.Windows.Forms.Label()
        Me.txtArtist = New System.Windows.Forms.TextBox()
        Me.lblAlbum = New System.Windows.Forms.Label()
        Me.txtAlbum = New System.Windows.Forms.TextBox()
        Me.lblGenre = New System.Windows.Forms.Label()
        Me.txtGenre = New System.Windows.Forms.TextBox()
        Me.lblYear = New System.Windows.Forms.Label()
        Me.txtYear = New System.Windows.Forms.TextBox()
        Me.lblComment = New System.Windows.Forms.Label()
        Me.txtComment = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtTrack = New System.Windows.Forms.TextBox()
        Me.btnEncodeAll = New System.Windows.Forms.Button()
        Me.lblEncoding = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblSrcFile = New System.Windows.Forms.Label()
        Me.txtSrcFile = New System.Windows.Forms.TextBox()
        Me.lblDestFile = New System.Windows.Forms.Label()
        Me.txtDestFile = New System.Windows.Forms.TextBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.chkTagYear = New System.Windows.Forms.CheckBox()
        Me.chkTagAlbum = New System.Windows.Forms.CheckBox()
        Me.chkTagArtist = New System.Windows.Forms.CheckBox()
        Me.chkTagGenre = New System.Windows.Forms.CheckBox()
        Me.chkTagComment = New System.Windows.Forms.CheckBox()
        Me.btnMultiSet = New System.Windows.Forms.Button()
        Me.lblBitrate = New System.Windows.Forms.Label()
        Me.ComboBitrate = New System.Windows.Forms.ComboBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.PanelTag = New System.Windows.Forms.Panel()
        Me.lblFileN = New System.Windows.Forms.Label()
        Me.chkDestFolder = New System.Windows.Forms.CheckBox()
        Me.lblOutputDir = New System.Windows.Forms.Label()
        Me.btnDestFolder = New System.Windows.Forms.Button()
        Me.btnOpenDest = New System.Windows.Forms.Button()
        Me.btnInputFile = New System.Windows.Forms.Button()
        Me.txtDestFolder = New System.Windows.Forms.TextBox()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lblFiles = New System.Windows.Forms.Label()
        Me.btnListOptions = New System.Windows.Forms.Button()
        Me.PanelFiles = New System.Windows.Forms.Panel()
        Me.btnPlaySelected = New System.Windows.Forms.Button()
        Me.btnTree_Collapse = New System.Windows.Forms.Button()
        Me.btnTree_Expand = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.destFolderDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.mnuParentNode = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpenFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRemovefromList = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnEncodeSingleFile = New System.Windows.Forms.Button()
        Me.mnuListOptions = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuClearEncodedFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearList = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuResetEncodedStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.mnuNode = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuItemPlay = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuItemReset = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuItemRemoveFromList = New System.Windows.Forms.ToolStripMenuItem()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.dlgBrowseInput = New System.Windows.Forms.OpenFileDialog()
        Me.LinkLabel3 = New System.Windows.Forms.LinkLabel()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.PanelTag.SuspendLayout()
        Me.PanelFiles.SuspendLayout()
        Me.mnuParentNode.SuspendLayout()
        Me.mnuListOptions.SuspendLayout()
        Me.mnuNode.SuspendLayout()
        Me.SuspendLayout()
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(495, 492)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(171, 13)
        Me.LinkLabel1.TabIndex = 31
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Thanks to Media Foundation .NET"
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(25, 12)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(27, 13)
        Me.lblTitle.TabIndex = 2
        Me.lblTitle.Text = "Title"
        '
        'txtTitle
        '
        Me.txtTitle.Location = New System.Drawing.Point(80, 9)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(313, 20)
        Me.txtTitle.TabIndex = 13
        '
        'lblArtist
        '
        Me.lblArtist.AutoSize = True
        Me.lblArtist.Location = New System.Drawing.Point(25, 38)
        Me.lblArtist.Name = "lblArtist"
        Me.lblArtist.Size = New System.Drawing.Size(30, 13)
        Me.lblArtist.TabIndex = 2
        Me.lblArtist.Text = "Artist"
        '
        'txtArtist
        '
        Me.txtArtist.Location = New System.Drawing.Point(80, 35)
        Me.txtArtist.Name = "txtArtist"
        Me.txtArtist.Size = New System.Drawing.Size(313, 20)
        Me.txtArtist.TabIndex = 15
        '
        'lblAlbum
        '
        Me.lblAlbum.AutoSize = True
        Me.lblAlbum.Location = New System.Drawing.Point(25, 65)
        Me.lblAlbum.Name = "lblAlbum"
        Me.lblAlbum.Size = New System.Drawing.Size(36, 13)
        Me.lblAlbum.TabIndex = 2
        Me.lblAlbum.Text = "Album"
        '
        'txtAlbum
        '
        Me.txtAlbum.Location = New System.Drawing.Point(80, 62)
        Me.txtAlbum.Name = "txtAlbum"
        Me.txtAlbum.Size = New System.Drawing.Size(313, 20)
        Me.txtAlbum.TabIndex = 17
        '
        'lblGenre
        '
        Me.lblGenre.AutoSize = True
        Me.lblGenre.Location = New System.Drawing.Point(25, 121)
        Me.lblGenre.Name = "lblGenre"
        Me.lblGenre.Size = New System.Drawing.Size(36, 13)
        Me.lblGenre.TabIndex = 2
        Me.lblGenre.Text = "Genre"
        '
        'txtGenre
        '
        Me.txtGenre.Location = New System.Drawing.Point(80, 118)
        Me.txtGenre.Name = "txtGenre"
        Me.txtGenre.Size = New System.Drawing.Size(313, 20)
        Me.txtGenre.TabIndex = 22
        '
        'lblYear
        '
        Me.lblYear.AutoSize = True
        Me.lblYear.Location = New System.Drawing.Point(235, 94)
        Me.lblYear.Name = "lblYear"
        Me.lblYear.Size = New System.Drawing.Size(29, 13)
        Me.lblYear.TabIndex = 2
        Me.lblYear.Text = "Year"
        '
        'txtYear
        '
        Me.txtYear.Location = New System.Drawing.Point(285, 91)
        Me.txtYear.Name = "txtYear"
        Me.txtYear.Size = New System.Drawing.Size(108, 20)
        Me.txtYear.TabIndex = 20
        '
        'lblComment
        '
        Me.lblComment.AutoSize = True
        Me.lblComment.Location = New System.Drawing.Point(25, 147)
        Me.lblComment.Name = "lblComment"
        Me.lblComment.Size = New System.Drawing.Size(51, 13)
        Me.lblComment.TabIndex = 2
        Me.lblComment.Text = "Comment"
        '
        'txtComment
        '
        Me.txtComment.Location = New System.Drawing.Point(80, 144)
        Me.txtComment.Multiline = True
        Me.txtComment.Name = "txtComment"
        Me.txtComment.Size = New System.Drawing.Size(313, 74)
        Me.txtComment.TabIndex = 24
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 94)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(35, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Track"
        '
        'txtTrack
        '
        Me.txtTrack.Location = New System.Drawing.Point(80, 91)
        Me.txtTrack.Name = "txtTrack"
        Me.txtTrack.Size = New System.Drawing.Size(111, 20)
        Me.txtTrack.TabIndex = 18
        '
        'btnEncodeAll
        '
        Me.btnEncodeAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnEncodeAll.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEncodeAll.Location = New System.Drawing.Point(428, 459)
        Me.btnEncodeAll.Name = "btnEncodeAll"
        Me.btnEncodeAll.Size = New System.Drawing.Size(114, 27)
        Me.btnEncodeAll.TabIndex = 27
        Me.btnEncodeAll.Text = "Convert all files"
        Me.ToolTip1.SetToolTip(Me.btnEncodeAll, "Encode all files in list")
        Me.btnEncodeAll.UseVisualStyleBackColor = True
        '
        'lblEncoding
        '
        Me.lblEncoding.AutoSize = True
        Me.lblEncoding.Location = New System.Drawing.Point(6, 411)
        Me.lblEncoding.Name = "lblEncoding"
        Me.lblEncoding.Size = New System.Drawing.Size(52, 13)
        Me.lblEncoding.TabIndex = 5
        Me.lblEncoding.Text = "Encoding"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(72, 407)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(337, 21)
        Me.ProgressBar1.TabIndex = 11
        '
        'lblSrcFile
        '
        Me.lblSrcFile.AutoSize = True
        Me.lblSrcFile.Location = New System.Drawing.Point(3, 6)
        Me.lblSrcFile.Name = "lblSrcFile"
        Me.lblSrcFile.Size = New System.Drawing.Size(47, 13)
        Me.lblSrcFile.TabIndex = 5
        Me.lblSrcFile.Text = "Input file"
        Me.ToolTip1.SetToolTip(Me.lblSrcFile, "Input file." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Click the ""..."" button on the right to browse, or dro" & _
        "p a file from the explorer")
        '
        'txtSrcFile
        '
        Me.txtSrcFile.Location = New System.Drawing.Point(69, 3)
        Me.txtSrcFile.Name = "txtSrcFile"
        Me.txtSrcFile.ReadOnly = True
        Me.txtSrcFile.Size = New System.Drawing.Size(314, 20)
        Me.txtSrcFile.TabIndex = 0
        '
        'lblDestFile
        '
        Me.lblDestFile.AutoSize = True
        Me.lblDestFile.Location = New System.Drawing.Point(3, 32)
        Me.lblDestFile.Name = "lblDestFile"
        Me.lblDestFile.Size = New System.Drawing.Size(58, 13)
        Me.lblDestFile.TabIndex = 7
        Me.lblDestFile.Text = "Output File"
        '
        'txtDestFile
        '
        Me.txtDestFile.Location = New System.Drawing.Point(69, 29)
        Me.txtDestFile.Name = "txtDestFile"
        Me.txtDestFile.Size = New System.Drawing.Size(314, 20)
        Me.txtDestFile.TabIndex = 8
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Location = New System.Drawing.Point(5, 100)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(406, 274)
        Me.TabControl1.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.chkTagYear)
        Me.TabPage1.Controls.Add(Me.chkTagAlbum)
        Me.TabPage1.Controls.Add(Me.chkTagArtist)
        Me.TabPage1.Controls.Add(Me.chkTagGenre)
        Me.TabPage1.Controls.Add(Me.chkTagComment)
        Me.TabPage1.Controls.Add(Me.btnMultiSet)
        Me.TabPage1.Controls.Add(Me.lblTitle)
        Me.TabPage1.Controls.Add(Me.lblAlbum)
        Me.TabPage1.Controls.Add(Me.lblGenre)
        Me.TabPage1.Controls.Add(Me.txtTitle)
        Me.TabPage1.Controls.Add(Me.txtComment)
        Me.TabPage1.Controls.Add(Me.txtAlbum)
        Me.TabPage1.Controls.Add(Me.txtTrack)
        Me.TabPage1.Controls.Add(Me.txtGenre)
        Me.TabPage1.Controls.Add(Me.txtYear)
        Me.TabPage1.Controls.Add(Me.lblArtist)
        Me.TabPage1.Controls.Add(Me.lblComment)
        Me.TabPage1.Controls.Add(Me.lblYear)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.txtArtist)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(398, 248)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Tags"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'chkTagYear
        '
        Me.chkTagYear.AutoSize = True
        Me.chkTagYear.Location = New System.Drawing.Point(214, 94)
        Me.chkTagYear.Name = "chkTagYear"
        Me.chkTagYear.Size = New System.Drawing.Size(15, 14)
        Me.chkTagYear.TabIndex = 19
        Me.chkTagYear.UseVisualStyleBackColor = True
        '
        'chkTagAlbum
        '
        Me.chkTagAlbum.AutoSize = True
        Me.chkTagAlbum.Location = New System.Drawing.Point(6, 65)
        Me.chkTagAlbum.Name = "chkTagAlbum"
        Me.chkTagAlbum.Size = New System.Drawing.Size(15, 14)
        Me.chkTagAlbum.TabIndex = 16
        Me.chkTagAlbum.UseVisualStyleBackColor = True
        '
        'chkTagArtist
        '
        Me.chkTagArtist.AutoSize = True
        Me.chkTagArtist.Location = New System.Drawing.Point(6, 38)
        Me.chkTagArtist.Name = "chkTagArtist"
        Me.chkTagArtist.Size = New System.Drawing.Size(15, 14)
        Me.chkTagArtist.TabIndex = 14
        Me.chkTagArtist.UseVisualStyleBackColor = True
        '
        'chkTagGenre
        '
        Me.chkTagGenre.AutoSize = True
        Me.chkTagGenre.Location = New System.Drawing.Point(6, 121)
        Me.chkTagGenre.Name = "chkTagGenre"
        Me.chkTagGenre.Size = New System.Drawing.Size(15, 14)
        Me.chkTagGenre.TabIndex = 21
        Me.chkTagGenre.UseVisualStyleBackColor = True
        '
        'chkTagComment
        '
        Me.chkTagComment.AutoSize = True
        Me.chkTagComment.Location = New System.Drawing.Point(6, 147)
        Me.chkTagComment.Name = "chkTagComment"
        Me.chkTagComment.Size = New System.Drawing.Size(15, 14)
        Me.chkTagComment.TabIndex = 23
        Me.chkTagComment.UseVisualStyleBackColor = True
        '
        'btnMultiSet
        '
        Me.btnMultiSet.Location = New System.Drawing.Point(80, 222)
        Me.btnMultiSet.Name = "btnMultiSet"
        Me.btnMultiSet.Size = New System.Drawing.Size(69, 24)
        Me.btnMultiSet.TabIndex = 25
        Me.btnMultiSet.Text = "Set"
        Me.btnMultiSet.UseVisualStyleBackColor = True
        Me.btnMultiSet.Visible = False
        '
        'lblBitrate
        '
        Me.lblBitrate.AutoSize = True
        Me.lblBitrate.Location = New System.Drawing.Point(6, 383)
        Me.lblBitrate.Name = "lblBitrate"
        Me.lblBitrate.Size = New System.Drawing.Size(37, 13)
        Me.lblBitrate.TabIndex = 5
        Me.lblBitrate.Text = "Bitrate"
        '
        'ComboBitrate
        '
        Me.ComboBitrate.FormattingEnabled = True
        Me.ComboBitrate.Items.AddRange(New Object() {"96 Kbps (Lower quality)", "128 kbps", "160 Kbps", "192 Kbps (Higher quality)"})
        Me.ComboBitrate.Location = New System.Drawing.Point(72, 380)
        Me.ComboBitrate.Name = "ComboBitrate"
        Me.ComboBitrate.Size = New System.Drawing.Size(184, 21)
        Me.ComboBitrate.TabIndex = 26
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(243, 459)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 27)
        Me.btnCancel.TabIndex = 29
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        Me.btnCancel.Visible = False
        '
        'PanelTag
        '
        Me.PanelTag.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelTag.Controls.Add(Me.lblFileN)
        Me.PanelTag.Controls.Add(Me.chkDestFolder)
        Me.PanelTag.Controls.Add(Me.lblOutputDir)
        Me.PanelTag.Controls.Add(Me.btnDestFolder)
        Me.PanelTag.Controls.Add(Me.btnOpenDest)
        Me.PanelTag.Controls.Add(Me.btnInputFile)
        Me.PanelTag.Controls.Add(Me.lblSrcFile)
        Me.PanelTag.Controls.Add(Me.ComboBitrate)
        Me.PanelTag.Controls.Add(Me.txtSrcFile)
        Me.PanelTag.Controls.Add(Me.TabControl1)
        Me.PanelTag.Controls.Add(Me.lblDestFile)
        Me.PanelTag.Controls.Add(Me.ProgressBar1)
        Me.PanelTag.Controls.Add(Me.txtDestFolder)
        Me.PanelTag.Controls.Add(Me.txtDestFile)
        Me.PanelTag.Controls.Add(Me.lblBitrate)
        Me.PanelTag.Controls.Add(Me.lblEncoding)
        Me.PanelTag.Location = New System.Drawing.Point(246, 20)
        Me.PanelTag.Name = "PanelTag"
        Me.PanelTag.Size = New System.Drawing.Size(420, 433)
        Me.PanelTag.TabIndex = 15
        '
        'lblFileN
        '
        Me.lblFileN.AutoSize = True
        Me.lblFileN.Location = New System.Drawing.Point(291, 383)
        Me.lblFileN.Name = "lblFileN"
        Me.lblFileN.Size = New System.Drawing.Size(46, 13)
        Me.lblFileN.TabIndex = 15
        Me.lblFileN.Text = "File: 0/0"
        Me.lblFileN.Visible = False
        '
        'chkDestFolder
        '
        Me.chkDestFolder.AutoSize = True
        Me.chkDestFolder.Checked = True
        Me.chkDestFolder.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDestFolder.Location = New System.Drawing.Point(70, 57)
        Me.chkDestFolder.Name = "chkDestFolder"
        Me.chkDestFolder.Size = New System.Drawing.Size(93, 17)
        Me.chkDestFolder.TabIndex = 9
        Me.chkDestFolder.Text = "Same as input"
        Me.ToolTip1.SetToolTip(Me.chkDestFolder, "This will apply to all files in the list")
        Me.chkDestFolder.UseVisualStyleBackColor = True
        '
        'lblOutputDir
        '
        Me.lblOutputDir.Location = New System.Drawing.Point(4, 58)
        Me.lblOutputDir.Name = "lblOutputDir"
        Me.lblOutputDir.Size = New System.Drawing.Size(63, 32)
        Me.lblOutputDir.TabIndex = 13
        Me.lblOutputDir.Text = "Destination Folder"
        Me.ToolTip1.SetToolTip(Me.lblOutputDir, "This will apply to new files added to the list")
        '
        'btnDestFolder
        '
        Me.btnDestFolder.Location = New System.Drawing.Point(359, 73)
        Me.btnDestFolder.Name = "btnDestFolder"
        Me.btnDestFolder.Size = New System.Drawing.Size(26, 24)
        Me.btnDestFolder.TabIndex = 11
        Me.btnDestFolder.Text = "..."
        Me.ToolTip1.SetToolTip(Me.btnDestFolder, "Browse for destination folder")
        Me.btnDestFolder.UseVisualStyleBackColor = True
        '
        'btnOpenDest
        '
        Me.btnOpenDest.BackgroundImage = CType(resources.GetObject("btnOpenDest.BackgroundImage"), System.Drawing.Image)
        Me.btnOpenDest.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnOpenDest.Location = New System.Drawing.Point(387, 73)
        Me.btnOpenDest.Name = "btnOpenDest"
        Me.btnOpenDest.Size = New System.Drawing.Size(26, 24)
        Me.btnOpenDest.TabIndex = 12
        Me.ToolTip1.SetToolTip(Me.btnOpenDest, "Open destination folder")
        Me.btnOpenDest.UseVisualStyleBackColor = True
        '
        'btnInputFile
        '
        Me.btnInputFile.Location = New System.Drawing.Point(387, 2)
        Me.btnInputFile.Name = "btnInputFile"
        Me.btnInputFile.Size = New System.Drawing.Size(26, 22)
        Me.btnInputFile.TabIndex = 6
        Me.btnInputFile.Text = "..."
        Me.ToolTip1.SetToolTip(Me.btnInputFile, "Browse for input file")
        Me.btnInputFile.UseVisualStyleBackColor = True
        '
        'txtDestFolder
        '
        Me.txtDestFolder.Enabled = False
        Me.txtDestFolder.Location = New System.Drawing.Point(69, 74)
        Me.txtDestFolder.Name = "txtDestFolder"
        Me.txtDestFolder.Size = New System.Drawing.Size(284, 20)
        Me.txtDestFolder.TabIndex = 10
        Me.txtDestFolder.Text = "C:\M4a files"
        '
        'TreeView1
        '
        Me.TreeView1.HideSelection = False
        Me.TreeView1.ImageIndex = 0
        Me.TreeView1.ImageList = Me.ImageList1
        Me.TreeView1.Location = New System.Drawing.Point(6, 17)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.SelectedImageIndex = 0
        Me.TreeView1.ShowNodeToolTips = True
        Me.TreeView1.Size = New System.Drawing.Size(226, 388)
        Me.TreeView1.TabIndex = 0
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "folderClosed.png")
        Me.ImageList1.Images.SetKeyName(1, "folderOpen.png")
        Me.ImageList1.Images.SetKeyName(2, "SmallCircle.png")
        Me.ImageList1.Images.SetKeyName(3, "GreenCircle.png")
        Me.ImageList1.Images.SetKeyName(4, "check.png")
        Me.ImageList1.Images.SetKeyName(5, "error.png")
        '
        'lblFiles
        '
        Me.lblFiles.AutoSize = True
        Me.lblFiles.Location = New System.Drawing.Point(3, 1)
        Me.lblFiles.Name = "lblFiles"
        Me.lblFiles.Size = New System.Drawing.Size(28, 13)
        Me.lblFiles.TabIndex = 17
        Me.lblFiles.Text = "Files"
        '
        'btnListOptions
        '
        Me.btnListOptions.Location = New System.Drawing.Point(155, 410)
        Me.btnListOptions.Name = "btnListOptions"
        Me.btnListOptions.Size = New System.Drawing.Size(79, 24)
        Me.btnListOptions.TabIndex = 4
        Me.btnListOptions.Text = "List options"
        Me.btnListOptions.UseVisualStyleBackColor = True
        '
        'PanelFiles
        '
        Me.PanelFiles.Controls.Add(Me.btnPlaySelected)
        Me.PanelFiles.Controls.Add(Me.btnTree_Collapse)
        Me.PanelFiles.Controls.Add(Me.btnTree_Expand)
        Me.PanelFiles.Controls.Add(Me.lblFiles)
        Me.PanelFiles.Controls.Add(Me.btnListOptions)
        Me.PanelFiles.Controls.Add(Me.TreeView1)
        Me.PanelFiles.Location = New System.Drawing.Point(0, 4)
        Me.PanelFiles.Name = "PanelFiles"
        Me.PanelFiles.Size = New System.Drawing.Size(237, 453)
        Me.PanelFiles.TabIndex = 19
        '
        'btnPlaySelected
        '
        Me.btnPlaySelected.Image = CType(resources.GetObject("btnPlaySelected.Image"), System.Drawing.Image)
        Me.btnPlaySelected.Location = New System.Drawing.Point(64, 410)
        Me.btnPlaySelected.Name = "btnPlaySelected"
        Me.btnPlaySelected.Size = New System.Drawing.Size(25, 24)
        Me.btnPlaySelected.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.btnPlaySelected, "Play")
        Me.btnPlaySelected.UseVisualStyleBackColor = True
        '
        'btnTree_Collapse
        '
        Me.btnTree_Collapse.Location = New System.Drawing.Point(33, 410)
        Me.btnTree_Collapse.Name = "btnTree_Collapse"
        Me.btnTree_Collapse.Size = New System.Drawing.Size(25, 24)
        Me.btnTree_Collapse.TabIndex = 2
        Me.btnTree_Collapse.Text = "-"
        Me.ToolTip1.SetToolTip(Me.btnTree_Collapse, "Collapse all")
        Me.btnTree_Collapse.UseVisualStyleBackColor = True
        '
        'btnTree_Expand
        '
        Me.btnTree_Expand.Location = New System.Drawing.Point(6, 410)
        Me.btnTree_Expand.Name = "btnTree_Expand"
        Me.btnTree_Expand.Size = New System.Drawing.Size(25, 24)
        Me.btnTree_Expand.TabIndex = 1
        Me.btnTree_Expand.Text = "+"
        Me.ToolTip1.SetToolTip(Me.btnTree_Expand, "Expand all")
        Me.btnTree_Expand.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 15000
        Me.ToolTip1.InitialDelay = 500
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ReshowDelay = 100
        '
        'destFolderDialog
        '
        Me.destFolderDialog.Description = "Destination folder"
        Me.destFolderDialog.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'mnuParentNode
        '
        Me.mnuParentNode.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenFolder, Me.ToolStripSeparator1, Me.mnuRemovefromList})
        Me.mnuParentNode.Name = "mnuParentNode"
        Me.mnuParentNode.Size = New System.Drawing.Size(166, 54)
        '
        'mnuOpenFolder
        '
        Me.mnuOpenFolder.Name = "mnuOpenFolder"
        Me.mnuOpenFolder.Size = New System.Drawing.Size(165, 22)
        Me.mnuOpenFolder.Text = "Open Folder"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(162, 6)
        '
        'mnuRemovefromList
        '
        Me.mnuRemovefromList.Name = "mnuRemovefromList"
        Me.mnuRemovefromList.Size = New System.Drawing.Size(165, 22)
        Me.mnuRemovefromList.Text = "Remove from list"
        '
        'btnEncodeSingleFile
        '
        Me.btnEncodeSingleFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnEncodeSingleFile.Location = New System.Drawing.Point(548, 459)
        Me.btnEncodeSingleFile.Name = "btnEncodeSingleFile"
        Me.btnEncodeSingleFile.Size = New System.Drawing.Size(111, 27)
        Me.btnEncodeSingleFile.TabIndex = 28
        Me.btnEncodeSingleFile.Text = "Convert selected file"
        Me.btnEncodeSingleFile.UseVisualStyleBackColor = True
        '
        'mnuListOptions
        '
        Me.mnuListOptions.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClearEncodedFiles, Me.mnuClearList, Me.ToolStripMenuItem1, Me.mnuResetEncodedStatus})
        Me.mnuListOptions.Name = "mnuListOptions"
        Me.mnuListOptions.Size = New System.Drawing.Size(191, 76)
        '
        'mnuClearEncodedFiles
        '
        Me.mnuClearEncodedFiles.Name = "mnuClearEncodedFiles"
        Me.mnuClearEncodedFiles.Size = New System.Drawing.Size(190, 22)
        Me.mnuClearEncodedFiles.Text = "Clear encoded files"
        '
        'mnuClearList
        '
        Me.mnuClearList.Name = "mnuClearList"
        Me.mnuClearList.Size = New System.Drawing.Size(190, 22)
        Me.mnuClearList.Text = "Clear List"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(187, 6)
        '
        'mnuResetEncodedStatus
        '
        Me.mnuResetEncodedStatus.Name = "mnuResetEncodedStatus"
        Me.mnuResetEncodedStatus.Size = New System.Drawing.Size(190, 22)
        Me.mnuResetEncodedStatus.Text = "Reset encoded status"
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Location = New System.Drawing.Point(364, 459)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(58, 27)
        Me.Button1.TabIndex = 20
        Me.Button1.Text = "test 1"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'mnuNode
        '
        Me.mnuNode.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuItemPlay, Me.ToolStripMenuItem2, Me.mnuItemReset, Me.mnuItemRemoveFromList})
        Me.mnuNode.Name = "mnuNode"
        Me.mnuNode.Size = New System.Drawing.Size(166, 76)
        '
        'mnuItemPlay
        '
        Me.mnuItemPlay.Image = My.Resources.Resources.iconPlay
        Me.mnuItemPlay.Name = "mnuItemPlay"
        Me.mnuItemPlay.Size = New System.Drawing.Size(165, 22)
        Me.mnuItemPlay.Text = "Play"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(162, 6)
        '
        'mnuItemReset
        '
        Me.mnuItemReset.Name = "mnuItemReset"
        Me.mnuItemReset.Size = New System.Drawing.Size(165, 22)
        Me.mnuItemReset.Text = "Reset status"
        '
        'mnuItemRemoveFromList
        '
        Me.mnuItemRemoveFromList.Name = "mnuItemRemoveFromList"
        Me.mnuItemRemoveFromList.Size = New System.Drawing.Size(165, 22)
        Me.mnuItemRemoveFromList.Text = "Remove from list"
        '
        'LinkLabel2
        '
        Me.LinkLabel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LinkLabel2.AutoSize = True
        Me.LinkLabel2.Location = New System.Drawing.Point(3, 479)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(182, 26)
        Me.LinkLabel2.TabIndex = 30
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "Copyright ©  2016 Alex Sample" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Audio and music software"
        '
        'dlgBrowseInput
        '
        Me.dlgBrowseInput.Multiselect = True
        Me.dlgBrowseInput.Title = "Select input file"
        '
        'LinkLabel3
        '
        Me.LinkLabel3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LinkLabel3.AutoSize = True
        Me.LinkLabel3.Location = New System.Drawing.Point(637, 4)
        Me.LinkLabel3.Name = "LinkLabel3"
        Me.LinkLabel3.Size = New System.Drawing.Size(29, 13)
        Me.LinkLabel3.TabIndex = 32
        Me.LinkLabel3.TabStop = True
        Me.LinkLabel3.Text = "Help"
        '
        'frmMain
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(669, 507)
        Me.Controls.Add(Me.PanelFiles)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.PanelTag)
        Me.Controls.Add(Me.btnEncodeSingleFile)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnEncodeAll)
        Me.Controls.Add(Me.LinkLabel3)
        Me.Controls.Add(Me.LinkLabel2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(677, 519)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "To M4A converter"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.PanelTag.ResumeLayout(False)
        Me.PanelTag.PerformLayout()
        Me.PanelFiles.ResumeLayout(False)
        Me.PanelFiles.PerformLayout()
        Me.mnuParentNode.ResumeLayout(False)
        Me.mnuListOptions.ResumeLayout(False)
        Me.mnuNode.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents txtTitle As System.Windows.Forms.TextBox
    Friend WithEvents lblArtist As System.Windows.Forms.Label
    Friend WithEvents txtArtist As System.Windows.Forms.TextBox
    Friend WithEvents lblAlbum As System.Windows.Forms.Label
    Friend WithEvents txtAlbum As System.Windows.Forms.TextBox
    Friend WithEvents lblGenre As System.Windows.Forms.Label
    Friend WithEvents txtGenre As System.Windows.Forms.TextBox
    Friend WithEvents lblYear As System.Windows.Forms.Label
    Friend WithEvents txtYear As System.Windows.Forms.TextBox
    Friend WithEvents lblComment As System.Windows.Forms.Label
    Friend WithEvents txtComment As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtTrack As System.Windows.Forms.TextBox
    Friend WithEvents btnEncodeAll As System.Windows.Forms.Button
    Friend WithEvents lblEncoding As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblSrcFile As System.Windows.Forms.Label
    Friend WithEvents txtSrcFile As System.Windows.Forms.TextBox
    Friend WithEvents lblDestFile As System.Windows.Forms.Label
    Friend WithEvents txtDestFile As System.Windows.Forms.TextBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents lblBitrate As System.Windows.Forms.Label
    Friend WithEvents ComboBitrate As System.Windows.Forms.ComboBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents PanelTag As System.Windows.Forms.Panel
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents lblFiles As System.Windows.Forms.Label
    Friend WithEvents btnListOptions As System.Windows.Forms.Button
    Friend WithEvents PanelFiles As System.Windows.Forms.Panel
    Friend WithEvents btnInputFile As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblOutputDir As System.Windows.Forms.Label
    Friend WithEvents txtDestFolder As System.Windows.Forms.TextBox
    Friend WithEvents chkDestFolder As System.Windows.Forms.CheckBox
    Friend WithEvents btnDestFolder As System.Windows.Forms.Button
    Friend WithEvents btnMultiSet As System.Windows.Forms.Button
    Friend WithEvents chkTagYear As System.Windows.Forms.CheckBox
    Friend WithEvents chkTagAlbum As System.Windows.Forms.CheckBox
    Friend WithEvents chkTagArtist As System.Windows.Forms.CheckBox
    Friend WithEvents chkTagComment As System.Windows.Forms.CheckBox
    Friend WithEvents chkTagGenre As System.Windows.Forms.CheckBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents destFolderDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents mnuParentNode As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpenFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRemovefromList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnOpenDest As System.Windows.Forms.Button
    Friend WithEvents btnEncodeSingleFile As System.Windows.Forms.Button
    Friend WithEvents lblFileN As System.Windows.Forms.Label
    Friend WithEvents btnTree_Collapse As System.Windows.Forms.Button
    Friend WithEvents btnTree_Expand As System.Windows.Forms.Button
    Friend WithEvents mnuListOptions As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuClearEncodedFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btnPlaySelected As System.Windows.Forms.Button
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuResetEncodedStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNode As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuItemPlay As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuItemReset As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuItemRemoveFromList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents dlgBrowseInput As System.Windows.Forms.OpenFileDialog
    Friend WithEvents LinkLabel3 As System.Windows.Forms.LinkLabel

End Class
