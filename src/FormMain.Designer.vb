<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LstBoxPcdProbes = New System.Windows.Forms.ListBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.LstBoxEbProbes = New System.Windows.Forms.ListBox()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.DataGvPcdTips = New System.Windows.Forms.DataGridView()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.DataGvEbTips = New System.Windows.Forms.DataGridView()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.TSBtnHexMFConnect = New System.Windows.Forms.ToolStripButton()
        Me.TsBtnPcd = New System.Windows.Forms.ToolStripButton()
        Me.TsBtnCompare = New System.Windows.Forms.ToolStripButton()
        Me.TsBtnEBJsonExport = New System.Windows.Forms.ToolStripButton()
        Me.TsBtnPrint = New System.Windows.Forms.ToolStripButton()
        Me.TsBtnJsonExp = New System.Windows.Forms.ToolStripButton()
        Me.TsBtnPcdImport = New System.Windows.Forms.ToolStripButton()
        Me.TsBtnExportIppProbes = New System.Windows.Forms.ToolStripButton()
        Me.TsBtnJsonImp = New System.Windows.Forms.ToolStripButton()
        Me.TsBtnTipChng = New System.Windows.Forms.ToolStripButton()
        Me.TimerPartClosed = New System.Windows.Forms.Timer(Me.components)
        Me.TimerPartOpened = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.DataGvPcdTips, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        CType(Me.DataGvEbTips, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.SplitContainer1)
        Me.ToolStripContainer1.ContentPanel.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(1924, 873)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(1924, 1011)
        Me.ToolStripContainer1.TabIndex = 1
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip1)
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer3)
        Me.SplitContainer1.Size = New System.Drawing.Size(1924, 873)
        Me.SplitContainer1.SplitterDistance = 300
        Me.SplitContainer1.TabIndex = 0
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.GroupBox1)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.GroupBox3)
        Me.SplitContainer2.Panel2MinSize = 200
        Me.SplitContainer2.Size = New System.Drawing.Size(300, 873)
        Me.SplitContainer2.SplitterDistance = 393
        Me.SplitContainer2.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LstBoxPcdProbes)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GroupBox1.Size = New System.Drawing.Size(300, 393)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "PC-DMIS Probes"
        '
        'LstBoxPcdProbes
        '
        Me.LstBoxPcdProbes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstBoxPcdProbes.FormattingEnabled = True
        Me.LstBoxPcdProbes.Location = New System.Drawing.Point(3, 27)
        Me.LstBoxPcdProbes.Name = "LstBoxPcdProbes"
        Me.LstBoxPcdProbes.Size = New System.Drawing.Size(294, 364)
        Me.LstBoxPcdProbes.TabIndex = 0
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.LstBoxEbProbes)
        Me.GroupBox3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox3.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(300, 476)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "EB Probes"
        '
        'LstBoxEbProbes
        '
        Me.LstBoxEbProbes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstBoxEbProbes.FormattingEnabled = True
        Me.LstBoxEbProbes.Location = New System.Drawing.Point(3, 28)
        Me.LstBoxEbProbes.Name = "LstBoxEbProbes"
        Me.LstBoxEbProbes.Size = New System.Drawing.Size(294, 445)
        Me.LstBoxEbProbes.TabIndex = 0
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.GroupBox2)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.GroupBox4)
        Me.SplitContainer3.Panel2.Controls.Add(Me.StatusStrip1)
        Me.SplitContainer3.Size = New System.Drawing.Size(1620, 873)
        Me.SplitContainer3.SplitterDistance = 323
        Me.SplitContainer3.TabIndex = 1
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.DataGvPcdTips)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.GroupBox2.Size = New System.Drawing.Size(1620, 323)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "PC-DMIS Tips"
        '
        'DataGvPcdTips
        '
        Me.DataGvPcdTips.BackgroundColor = System.Drawing.SystemColors.Control
        Me.DataGvPcdTips.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGvPcdTips.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGvPcdTips.Location = New System.Drawing.Point(3, 27)
        Me.DataGvPcdTips.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.DataGvPcdTips.Name = "DataGvPcdTips"
        Me.DataGvPcdTips.RowHeadersVisible = False
        Me.DataGvPcdTips.RowHeadersWidth = 72
        Me.DataGvPcdTips.Size = New System.Drawing.Size(1614, 294)
        Me.DataGvPcdTips.TabIndex = 0
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.DataGvEbTips)
        Me.GroupBox4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox4.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox4.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(1620, 505)
        Me.GroupBox4.TabIndex = 4
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "EB Tips"
        '
        'DataGvEbTips
        '
        Me.DataGvEbTips.BackgroundColor = System.Drawing.SystemColors.Control
        Me.DataGvEbTips.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGvEbTips.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGvEbTips.Location = New System.Drawing.Point(3, 28)
        Me.DataGvEbTips.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.DataGvEbTips.Name = "DataGvEbTips"
        Me.DataGvEbTips.RowHeadersVisible = False
        Me.DataGvEbTips.RowHeadersWidth = 72
        Me.DataGvEbTips.Size = New System.Drawing.Size(1614, 474)
        Me.DataGvEbTips.TabIndex = 4
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.142858!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(28, 28)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripProgressBar1, Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 505)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(1620, 41)
        Me.StatusStrip1.TabIndex = 2
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.AutoSize = False
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(250, 31)
        Me.ToolStripProgressBar1.Step = 5
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Font = New System.Drawing.Font("Arial", 11.142858!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(116, 32)
        Me.ToolStripStatusLabel1.Text = "Status..."
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(128, 128)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSBtnHexMFConnect, Me.TsBtnPcd, Me.TsBtnCompare, Me.TsBtnEBJsonExport, Me.TsBtnPrint, Me.TsBtnJsonExp, Me.TsBtnPcdImport, Me.TsBtnExportIppProbes, Me.TsBtnJsonImp, Me.TsBtnTipChng})
        Me.ToolStrip1.Location = New System.Drawing.Point(5, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(1341, 138)
        Me.ToolStrip1.TabIndex = 0
        '
        'TSBtnHexMFConnect
        '
        Me.TSBtnHexMFConnect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TSBtnHexMFConnect.Image = CType(resources.GetObject("TSBtnHexMFConnect.Image"), System.Drawing.Image)
        Me.TSBtnHexMFConnect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSBtnHexMFConnect.Name = "TSBtnHexMFConnect"
        Me.TSBtnHexMFConnect.Size = New System.Drawing.Size(132, 132)
        Me.TSBtnHexMFConnect.Text = "HexMF"
        Me.TSBtnHexMFConnect.ToolTipText = "Read probes from HexMF"
        '
        'TsBtnPcd
        '
        Me.TsBtnPcd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsBtnPcd.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.142858!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TsBtnPcd.Image = CType(resources.GetObject("TsBtnPcd.Image"), System.Drawing.Image)
        Me.TsBtnPcd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsBtnPcd.Name = "TsBtnPcd"
        Me.TsBtnPcd.Size = New System.Drawing.Size(132, 132)
        Me.TsBtnPcd.Text = "PC-DMIS"
        Me.TsBtnPcd.ToolTipText = "Read Probes from active measurement routine"
        '
        'TsBtnCompare
        '
        Me.TsBtnCompare.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsBtnCompare.Image = CType(resources.GetObject("TsBtnCompare.Image"), System.Drawing.Image)
        Me.TsBtnCompare.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsBtnCompare.Name = "TsBtnCompare"
        Me.TsBtnCompare.Size = New System.Drawing.Size(132, 132)
        Me.TsBtnCompare.Text = "Compare"
        Me.TsBtnCompare.ToolTipText = "Compare PC-DMIS with HexMF probes"
        '
        'TsBtnEBJsonExport
        '
        Me.TsBtnEBJsonExport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsBtnEBJsonExport.Image = CType(resources.GetObject("TsBtnEBJsonExport.Image"), System.Drawing.Image)
        Me.TsBtnEBJsonExport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsBtnEBJsonExport.Name = "TsBtnEBJsonExport"
        Me.TsBtnEBJsonExport.Size = New System.Drawing.Size(132, 132)
        Me.TsBtnEBJsonExport.Text = "Comp Export"
        Me.TsBtnEBJsonExport.ToolTipText = "Export missing EB probes to JSON"
        '
        'TsBtnPrint
        '
        Me.TsBtnPrint.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsBtnPrint.Image = CType(resources.GetObject("TsBtnPrint.Image"), System.Drawing.Image)
        Me.TsBtnPrint.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsBtnPrint.Name = "TsBtnPrint"
        Me.TsBtnPrint.Size = New System.Drawing.Size(132, 132)
        Me.TsBtnPrint.Text = "Print"
        Me.TsBtnPrint.ToolTipText = "Print probe list"
        '
        'TsBtnJsonExp
        '
        Me.TsBtnJsonExp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsBtnJsonExp.Image = CType(resources.GetObject("TsBtnJsonExp.Image"), System.Drawing.Image)
        Me.TsBtnJsonExp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsBtnJsonExp.Name = "TsBtnJsonExp"
        Me.TsBtnJsonExp.Size = New System.Drawing.Size(132, 132)
        Me.TsBtnJsonExp.Text = "PCD Export"
        Me.TsBtnJsonExp.ToolTipText = "Export PC-DMIS probes to JSON"
        '
        'TsBtnPcdImport
        '
        Me.TsBtnPcdImport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsBtnPcdImport.Image = CType(resources.GetObject("TsBtnPcdImport.Image"), System.Drawing.Image)
        Me.TsBtnPcdImport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsBtnPcdImport.Name = "TsBtnPcdImport"
        Me.TsBtnPcdImport.Size = New System.Drawing.Size(132, 132)
        Me.TsBtnPcdImport.Text = "ToolStripButton1"
        Me.TsBtnPcdImport.ToolTipText = "Import PC-DMIS Probes aus JSON Datei"
        '
        'TsBtnExportIppProbes
        '
        Me.TsBtnExportIppProbes.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsBtnExportIppProbes.Image = CType(resources.GetObject("TsBtnExportIppProbes.Image"), System.Drawing.Image)
        Me.TsBtnExportIppProbes.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsBtnExportIppProbes.Name = "TsBtnExportIppProbes"
        Me.TsBtnExportIppProbes.Size = New System.Drawing.Size(132, 132)
        Me.TsBtnExportIppProbes.Text = "HexMF Export"
        Me.TsBtnExportIppProbes.ToolTipText = "Export HexMF probes to JSON"
        '
        'TsBtnJsonImp
        '
        Me.TsBtnJsonImp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsBtnJsonImp.Image = CType(resources.GetObject("TsBtnJsonImp.Image"), System.Drawing.Image)
        Me.TsBtnJsonImp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsBtnJsonImp.Name = "TsBtnJsonImp"
        Me.TsBtnJsonImp.Size = New System.Drawing.Size(132, 132)
        Me.TsBtnJsonImp.Text = "HexMF Import"
        Me.TsBtnJsonImp.ToolTipText = "Import HexMF probes from JSON"
        '
        'TsBtnTipChng
        '
        Me.TsBtnTipChng.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsBtnTipChng.Image = CType(resources.GetObject("TsBtnTipChng.Image"), System.Drawing.Image)
        Me.TsBtnTipChng.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsBtnTipChng.Name = "TsBtnTipChng"
        Me.TsBtnTipChng.Size = New System.Drawing.Size(132, 132)
        Me.TsBtnTipChng.Text = "Replace in PCD"
        Me.TsBtnTipChng.ToolTipText = "Replace Probe IDs in PC-DMIS"
        '
        'TimerPartClosed
        '
        Me.TimerPartClosed.Interval = 1000
        '
        'TimerPartOpened
        '
        Me.TimerPartOpened.Interval = 3000
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(168.0!, 168.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1924, 1011)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Name = "FormMain"
        Me.Text = "PcdProbeList"
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.Panel2.PerformLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.DataGvPcdTips, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        CType(Me.DataGvEbTips, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ToolStripContainer1 As ToolStripContainer
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents TsBtnPcd As ToolStripButton
    Friend WithEvents DataGvPcdTips As DataGridView
    Friend WithEvents TsBtnTipChng As ToolStripButton
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents LstBoxPcdProbes As ListBox
    Friend WithEvents LstBoxEbProbes As ListBox
    Friend WithEvents TimerPartClosed As Timer
    Friend WithEvents TimerPartOpened As Timer
    Friend WithEvents TsBtnJsonImp As ToolStripButton
    Friend WithEvents SplitContainer3 As SplitContainer
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents ToolStripProgressBar1 As ToolStripProgressBar
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents TsBtnPrint As ToolStripButton
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents DataGvEbTips As DataGridView
    Friend WithEvents TsBtnCompare As ToolStripButton
    Friend WithEvents TsBtnJsonExp As ToolStripButton
    Friend WithEvents TsBtnEBJsonExport As ToolStripButton
    Friend WithEvents TsBtnExportIppProbes As ToolStripButton
    Friend WithEvents TSBtnHexMFConnect As ToolStripButton
    Friend WithEvents TsBtnPcdImport As ToolStripButton

End Class
