<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.headerPanel = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.lblSubtitle = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.accentBar = New System.Windows.Forms.Panel()
        Me.btnWindowMinimize = New System.Windows.Forms.Button()
        Me.btnWindowMaximize = New System.Windows.Forms.Button()
        Me.btnWindowClose = New System.Windows.Forms.Button()
        Me.sourcePanel = New System.Windows.Forms.Panel()
        Me.btnSelectFolder = New System.Windows.Forms.Button()
        Me.txtFolderPath = New System.Windows.Forms.TextBox()
        Me.lblFolder = New System.Windows.Forms.Label()
        Me.splitContainer = New System.Windows.Forms.SplitContainer()
        Me.lstFiles = New _3D_viewer.TechListBox()
        Me.filesScrollBar = New _3D_viewer.TechScrollBar()
        Me.filesHeaderPanel = New System.Windows.Forms.Panel()
        Me.lblFiles = New System.Windows.Forms.Label()
        Me.metricsPanel = New System.Windows.Forms.Panel()
        Me.metricsTable = New System.Windows.Forms.TableLayoutPanel()
        Me.pattern3D = New _3D_viewer.RadiationPattern3DControl()
        Me.lblMetricsHeader = New System.Windows.Forms.Label()
        Me.lblGainValue = New System.Windows.Forms.Label()
        Me.lblGainTitle = New System.Windows.Forms.Label()
        Me.statusStrip = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.headerPanel.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.splitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitContainer.Panel1.SuspendLayout()
        Me.splitContainer.Panel2.SuspendLayout()
        Me.splitContainer.SuspendLayout()
        Me.filesHeaderPanel.SuspendLayout()
        Me.metricsPanel.SuspendLayout()
        Me.statusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'headerPanel
        '
        Me.headerPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(29, Byte), Integer))
        Me.headerPanel.Controls.Add(Me.Panel1)
        Me.headerPanel.Controls.Add(Me.lblSubtitle)
        Me.headerPanel.Controls.Add(Me.lblTitle)
        Me.headerPanel.Controls.Add(Me.accentBar)
        Me.headerPanel.Controls.Add(Me.btnWindowMinimize)
        Me.headerPanel.Controls.Add(Me.btnWindowMaximize)
        Me.headerPanel.Controls.Add(Me.btnWindowClose)
        Me.headerPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.headerPanel.Location = New System.Drawing.Point(0, 0)
        Me.headerPanel.Name = "headerPanel"
        Me.headerPanel.Size = New System.Drawing.Size(1600, 66)
        Me.headerPanel.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(29, Byte), Integer))
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Button1)
        Me.Panel1.Controls.Add(Me.Button2)
        Me.Panel1.Controls.Add(Me.Button3)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(5, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1595, 66)
        Me.Panel1.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft YaHei UI", 9.0!)
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(158, Byte), Integer), CType(CType(190, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(32, 42)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(200, 17)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "三维方向图分析与数据可视化工作台"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft YaHei UI", 17.0!, System.Drawing.FontStyle.Bold)
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(29, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(288, 31)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "3D RADIATION VIEWER"
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(29, Byte), Integer))
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button1.FlatAppearance.BorderSize = 0
        Me.Button1.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(66, Byte), Integer))
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.Font = New System.Drawing.Font("Consolas", 13.0!)
        Me.Button1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(130, Byte), Integer), CType(CType(198, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.Button1.Location = New System.Drawing.Point(1448, 0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(49, 38)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "—"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'Button2
        '
        Me.Button2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button2.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(29, Byte), Integer))
        Me.Button2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button2.FlatAppearance.BorderSize = 0
        Me.Button2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(66, Byte), Integer))
        Me.Button2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button2.Font = New System.Drawing.Font("Consolas", 12.0!)
        Me.Button2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(130, Byte), Integer), CType(CType(198, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.Button2.Location = New System.Drawing.Point(1497, 0)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(49, 38)
        Me.Button2.TabIndex = 4
        Me.Button2.Text = "□"
        Me.Button2.UseVisualStyleBackColor = False
        '
        'Button3
        '
        Me.Button3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button3.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(29, Byte), Integer))
        Me.Button3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button3.FlatAppearance.BorderSize = 0
        Me.Button3.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(190, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(65, Byte), Integer))
        Me.Button3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button3.Font = New System.Drawing.Font("Microsoft YaHei UI", 11.0!)
        Me.Button3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.Button3.Location = New System.Drawing.Point(1546, 0)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(49, 38)
        Me.Button3.TabIndex = 5
        Me.Button3.Text = "×"
        Me.Button3.UseVisualStyleBackColor = False
        '
        'lblSubtitle
        '
        Me.lblSubtitle.AutoSize = True
        Me.lblSubtitle.Font = New System.Drawing.Font("Microsoft YaHei UI", 9.0!)
        Me.lblSubtitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(158, Byte), Integer), CType(CType(190, Byte), Integer))
        Me.lblSubtitle.Location = New System.Drawing.Point(32, 42)
        Me.lblSubtitle.Name = "lblSubtitle"
        Me.lblSubtitle.Size = New System.Drawing.Size(200, 17)
        Me.lblSubtitle.TabIndex = 1
        Me.lblSubtitle.Text = "三维方向图分析与数据可视化工作台"
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft YaHei UI", 17.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblTitle.Location = New System.Drawing.Point(29, 8)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(288, 31)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "3D RADIATION VIEWER"
        '
        'accentBar
        '
        Me.accentBar.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.accentBar.Dock = System.Windows.Forms.DockStyle.Left
        Me.accentBar.Location = New System.Drawing.Point(0, 0)
        Me.accentBar.Name = "accentBar"
        Me.accentBar.Size = New System.Drawing.Size(5, 66)
        Me.accentBar.TabIndex = 2
        '
        'btnWindowMinimize
        '
        Me.btnWindowMinimize.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnWindowMinimize.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(29, Byte), Integer))
        Me.btnWindowMinimize.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnWindowMinimize.FlatAppearance.BorderSize = 0
        Me.btnWindowMinimize.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(66, Byte), Integer))
        Me.btnWindowMinimize.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnWindowMinimize.Font = New System.Drawing.Font("Consolas", 13.0!)
        Me.btnWindowMinimize.ForeColor = System.Drawing.Color.FromArgb(CType(CType(130, Byte), Integer), CType(CType(198, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.btnWindowMinimize.Location = New System.Drawing.Point(1453, 0)
        Me.btnWindowMinimize.Name = "btnWindowMinimize"
        Me.btnWindowMinimize.Size = New System.Drawing.Size(49, 38)
        Me.btnWindowMinimize.TabIndex = 3
        Me.btnWindowMinimize.Text = "—"
        Me.btnWindowMinimize.UseVisualStyleBackColor = False
        '
        'btnWindowMaximize
        '
        Me.btnWindowMaximize.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnWindowMaximize.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(29, Byte), Integer))
        Me.btnWindowMaximize.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnWindowMaximize.FlatAppearance.BorderSize = 0
        Me.btnWindowMaximize.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(66, Byte), Integer))
        Me.btnWindowMaximize.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnWindowMaximize.Font = New System.Drawing.Font("Consolas", 12.0!)
        Me.btnWindowMaximize.ForeColor = System.Drawing.Color.FromArgb(CType(CType(130, Byte), Integer), CType(CType(198, Byte), Integer), CType(CType(222, Byte), Integer))
        Me.btnWindowMaximize.Location = New System.Drawing.Point(1502, 0)
        Me.btnWindowMaximize.Name = "btnWindowMaximize"
        Me.btnWindowMaximize.Size = New System.Drawing.Size(49, 38)
        Me.btnWindowMaximize.TabIndex = 4
        Me.btnWindowMaximize.Text = "□"
        Me.btnWindowMaximize.UseVisualStyleBackColor = False
        '
        'btnWindowClose
        '
        Me.btnWindowClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnWindowClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(29, Byte), Integer))
        Me.btnWindowClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnWindowClose.FlatAppearance.BorderSize = 0
        Me.btnWindowClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(190, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(65, Byte), Integer))
        Me.btnWindowClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnWindowClose.Font = New System.Drawing.Font("Microsoft YaHei UI", 11.0!)
        Me.btnWindowClose.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.btnWindowClose.Location = New System.Drawing.Point(1551, 0)
        Me.btnWindowClose.Name = "btnWindowClose"
        Me.btnWindowClose.Size = New System.Drawing.Size(49, 38)
        Me.btnWindowClose.TabIndex = 5
        Me.btnWindowClose.Text = "×"
        Me.btnWindowClose.UseVisualStyleBackColor = False
        '
        'sourcePanel
        '
        Me.sourcePanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(27, Byte), Integer), CType(CType(42, Byte), Integer))
        Me.sourcePanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.sourcePanel.Location = New System.Drawing.Point(0, 76)
        Me.sourcePanel.Name = "sourcePanel"
        Me.sourcePanel.Padding = New System.Windows.Forms.Padding(22, 15, 22, 15)
        Me.sourcePanel.Size = New System.Drawing.Size(1360, 68)
        Me.sourcePanel.TabIndex = 1
        '
        'btnSelectFolder
        '
        Me.btnSelectFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelectFolder.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(151, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.btnSelectFolder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSelectFolder.FlatAppearance.BorderSize = 0
        Me.btnSelectFolder.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSelectFolder.Font = New System.Drawing.Font("Microsoft YaHei UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.btnSelectFolder.ForeColor = System.Drawing.Color.White
        Me.btnSelectFolder.Location = New System.Drawing.Point(330, 8)
        Me.btnSelectFolder.Name = "btnSelectFolder"
        Me.btnSelectFolder.Size = New System.Drawing.Size(100, 30)
        Me.btnSelectFolder.TabIndex = 2
        Me.btnSelectFolder.Text = "+ 导入文件"
        Me.btnSelectFolder.UseVisualStyleBackColor = False
        '
        'txtFolderPath
        '
        Me.txtFolderPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFolderPath.BackColor = System.Drawing.Color.FromArgb(CType(CType(9, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.txtFolderPath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFolderPath.Font = New System.Drawing.Font("Microsoft YaHei UI", 10.0!)
        Me.txtFolderPath.ForeColor = System.Drawing.Color.FromArgb(CType(CType(155, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(205, Byte), Integer))
        Me.txtFolderPath.Location = New System.Drawing.Point(105, 19)
        Me.txtFolderPath.Name = "txtFolderPath"
        Me.txtFolderPath.ReadOnly = True
        Me.txtFolderPath.Size = New System.Drawing.Size(1080, 24)
        Me.txtFolderPath.TabIndex = 1
        Me.txtFolderPath.Text = "尚未选择文件"
        '
        'lblFolder
        '
        Me.lblFolder.AutoSize = True
        Me.lblFolder.Font = New System.Drawing.Font("Microsoft YaHei UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.lblFolder.ForeColor = System.Drawing.Color.FromArgb(CType(CType(117, Byte), Integer), CType(CType(205, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lblFolder.Location = New System.Drawing.Point(23, 23)
        Me.lblFolder.Name = "lblFolder"
        Me.lblFolder.Size = New System.Drawing.Size(61, 19)
        Me.lblFolder.TabIndex = 0
        Me.lblFolder.Text = "已选文件"
        '
        'splitContainer
        '
        Me.splitContainer.BackColor = System.Drawing.Color.FromArgb(CType(CType(5, Byte), Integer), CType(CType(11, Byte), Integer), CType(CType(20, Byte), Integer))
        Me.splitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitContainer.Location = New System.Drawing.Point(0, 66)
        Me.splitContainer.Name = "splitContainer"
        '
        'splitContainer.Panel1
        '
        Me.splitContainer.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(13, Byte), Integer), CType(CType(23, Byte), Integer), CType(CType(37, Byte), Integer))
        Me.splitContainer.Panel1.Controls.Add(Me.lstFiles)
        Me.splitContainer.Panel1.Controls.Add(Me.filesScrollBar)
        Me.splitContainer.Panel1.Controls.Add(Me.filesHeaderPanel)
        Me.splitContainer.Panel1.Controls.Add(Me.btnSelectFolder)
        '
        'splitContainer.Panel2
        '
        Me.splitContainer.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(13, Byte), Integer), CType(CType(23, Byte), Integer), CType(CType(37, Byte), Integer))
        Me.splitContainer.Panel2.Controls.Add(Me.metricsPanel)
        Me.splitContainer.Panel2.Controls.Add(Me.pattern3D)
        Me.splitContainer.Size = New System.Drawing.Size(1600, 892)
        Me.splitContainer.SplitterDistance = 320
        Me.splitContainer.SplitterWidth = 12
        Me.splitContainer.TabIndex = 2
        '
        'lstFiles
        '
        Me.lstFiles.BackColor = System.Drawing.Color.FromArgb(CType(CType(10, Byte), Integer), CType(CType(19, Byte), Integer), CType(CType(32, Byte), Integer))
        Me.lstFiles.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lstFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstFiles.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lstFiles.Font = New System.Drawing.Font("Consolas", 10.0!)
        Me.lstFiles.ForeColor = System.Drawing.Color.FromArgb(CType(CType(177, Byte), Integer), CType(CType(207, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.lstFiles.FormattingEnabled = True
        Me.lstFiles.ItemHeight = 34
        Me.lstFiles.Location = New System.Drawing.Point(0, 46)
        Me.lstFiles.Name = "lstFiles"
        Me.lstFiles.Size = New System.Drawing.Size(310, 846)
        Me.lstFiles.TabIndex = 1
        '
        'filesScrollBar
        '
        Me.filesScrollBar.BackColor = System.Drawing.Color.FromArgb(CType(CType(10, Byte), Integer), CType(CType(19, Byte), Integer), CType(CType(32, Byte), Integer))
        Me.filesScrollBar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.filesScrollBar.Dock = System.Windows.Forms.DockStyle.Right
        Me.filesScrollBar.LargeChange = 1
        Me.filesScrollBar.Location = New System.Drawing.Point(310, 46)
        Me.filesScrollBar.Maximum = 0
        Me.filesScrollBar.Name = "filesScrollBar"
        Me.filesScrollBar.Size = New System.Drawing.Size(10, 846)
        Me.filesScrollBar.TabIndex = 2
        Me.filesScrollBar.Value = 0
        '
        'filesHeaderPanel
        '
        Me.filesHeaderPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(49, Byte), Integer))
        Me.filesHeaderPanel.Controls.Add(Me.lblFiles)
        Me.filesHeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.filesHeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.filesHeaderPanel.Name = "filesHeaderPanel"
        Me.filesHeaderPanel.Size = New System.Drawing.Size(320, 46)
        Me.filesHeaderPanel.TabIndex = 0
        '
        'lblFiles
        '
        Me.lblFiles.BackColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(31, Byte), Integer), CType(CType(49, Byte), Integer))
        Me.lblFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFiles.Font = New System.Drawing.Font("Microsoft YaHei UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblFiles.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblFiles.Location = New System.Drawing.Point(0, 0)
        Me.lblFiles.Name = "lblFiles"
        Me.lblFiles.Padding = New System.Windows.Forms.Padding(14, 0, 110, 0)
        Me.lblFiles.Size = New System.Drawing.Size(320, 46)
        Me.lblFiles.TabIndex = 0
        Me.lblFiles.Text = "DATA FILES  /  数据文件"
        Me.lblFiles.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'metricsPanel
        '
        Me.metricsPanel.BackColor = System.Drawing.Color.Transparent
        Me.metricsPanel.Controls.Add(Me.metricsTable)
        Me.metricsPanel.Location = New System.Drawing.Point(708, 14)
        Me.metricsPanel.Name = "metricsPanel"
        Me.metricsPanel.Size = New System.Drawing.Size(304, 626)
        Me.metricsPanel.TabIndex = 1
        '
        'metricsTable
        '
        Me.metricsTable.BackColor = System.Drawing.Color.Transparent
        Me.metricsTable.ColumnCount = 2
        Me.metricsTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.metricsTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.metricsTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.metricsTable.Location = New System.Drawing.Point(0, 0)
        Me.metricsTable.Name = "metricsTable"
        Me.metricsTable.RowCount = 8
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.metricsTable.Size = New System.Drawing.Size(304, 626)
        Me.metricsTable.TabIndex = 1
        '
        'pattern3D
        '
        Me.pattern3D.BackColor = System.Drawing.Color.FromArgb(CType(CType(7, Byte), Integer), CType(CType(14, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.pattern3D.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pattern3D.ForeColor = System.Drawing.Color.White
        Me.pattern3D.HorizontalCenterOffset = 0
        Me.pattern3D.Location = New System.Drawing.Point(0, 0)
        Me.pattern3D.Name = "pattern3D"
        Me.pattern3D.RightReservedWidth = 0
        Me.pattern3D.Size = New System.Drawing.Size(1268, 892)
        Me.pattern3D.TabIndex = 0
        '
        'lblMetricsHeader
        '
        Me.lblMetricsHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblMetricsHeader.Font = New System.Drawing.Font("Microsoft YaHei UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblMetricsHeader.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblMetricsHeader.Location = New System.Drawing.Point(12, 12)
        Me.lblMetricsHeader.Name = "lblMetricsHeader"
        Me.lblMetricsHeader.Size = New System.Drawing.Size(396, 42)
        Me.lblMetricsHeader.TabIndex = 0
        Me.lblMetricsHeader.Text = "PATTERN METRICS"
        Me.lblMetricsHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMetricsHeader.Visible = False
        '
        'lblGainValue
        '
        Me.lblGainValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblGainValue.Font = New System.Drawing.Font("Consolas", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblGainValue.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblGainValue.Location = New System.Drawing.Point(166, 0)
        Me.lblGainValue.Name = "lblGainValue"
        Me.lblGainValue.Size = New System.Drawing.Size(71, 37)
        Me.lblGainValue.TabIndex = 1
        Me.lblGainValue.Text = "--"
        Me.lblGainValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblGainTitle
        '
        Me.lblGainTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblGainTitle.Font = New System.Drawing.Font("Microsoft YaHei UI", 8.5!, System.Drawing.FontStyle.Bold)
        Me.lblGainTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(102, Byte), Integer), CType(CType(173, Byte), Integer), CType(CType(202, Byte), Integer))
        Me.lblGainTitle.Location = New System.Drawing.Point(3, 0)
        Me.lblGainTitle.Name = "lblGainTitle"
        Me.lblGainTitle.Size = New System.Drawing.Size(157, 37)
        Me.lblGainTitle.TabIndex = 0
        Me.lblGainTitle.Text = "Gain(dBi)"
        Me.lblGainTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'statusStrip
        '
        Me.statusStrip.BackColor = System.Drawing.Color.FromArgb(CType(CType(11, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(29, Byte), Integer))
        Me.statusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.statusStrip.Location = New System.Drawing.Point(0, 958)
        Me.statusStrip.Name = "statusStrip"
        Me.statusStrip.Padding = New System.Windows.Forms.Padding(14, 0, 1, 0)
        Me.statusStrip.Size = New System.Drawing.Size(1600, 22)
        Me.statusStrip.SizingGrip = False
        Me.statusStrip.TabIndex = 3
        '
        'lblStatus
        '
        Me.lblStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(104, Byte), Integer), CType(CType(185, Byte), Integer), CType(CType(215, Byte), Integer))
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(48, 17)
        Me.lblStatus.Text = "●  就绪"
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(5, 66)
        Me.Panel2.TabIndex = 2
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(5, Byte), Integer), CType(CType(11, Byte), Integer), CType(CType(20, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1600, 980)
        Me.Controls.Add(Me.splitContainer)
        Me.Controls.Add(Me.statusStrip)
        Me.Controls.Add(Me.headerPanel)
        Me.Font = New System.Drawing.Font("Microsoft YaHei UI", 9.0!)
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(205, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(244, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MinimumSize = New System.Drawing.Size(1360, 820)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.headerPanel.ResumeLayout(False)
        Me.headerPanel.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.splitContainer.Panel1.ResumeLayout(False)
        Me.splitContainer.Panel2.ResumeLayout(False)
        CType(Me.splitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainer.ResumeLayout(False)
        Me.filesHeaderPanel.ResumeLayout(False)
        Me.metricsPanel.ResumeLayout(False)
        Me.statusStrip.ResumeLayout(False)
        Me.statusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents headerPanel As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents lblSubtitle As Label
    Friend WithEvents accentBar As Panel
    Friend WithEvents btnWindowMinimize As Button
    Friend WithEvents btnWindowMaximize As Button
    Friend WithEvents btnWindowClose As Button
    Friend WithEvents sourcePanel As Panel
    Friend WithEvents lblFolder As Label
    Friend WithEvents txtFolderPath As TextBox
    Friend WithEvents btnSelectFolder As Button
    Friend WithEvents splitContainer As SplitContainer
    Friend WithEvents lstFiles As TechListBox
    Friend WithEvents filesScrollBar As TechScrollBar
    Friend WithEvents filesHeaderPanel As Panel
    Friend WithEvents lblFiles As Label
    Friend WithEvents pattern3D As RadiationPattern3DControl
    Friend WithEvents metricsPanel As Panel
    Friend WithEvents lblMetricsHeader As Label
    Friend WithEvents metricsTable As TableLayoutPanel
    Friend WithEvents lblGainTitle As Label
    Friend WithEvents lblGainValue As Label
    Friend WithEvents statusStrip As StatusStrip
    Friend WithEvents lblStatus As ToolStripStatusLabel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
End Class
