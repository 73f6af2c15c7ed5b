<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StreamViewer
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(StreamViewer))
        Me.ToolStrip = New System.Windows.Forms.ToolStrip
        Me.NextStreamButton = New System.Windows.Forms.ToolStripButton
        Me.PrevStreamButton = New System.Windows.Forms.ToolStripButton
        Me.ToolTipsButton = New System.Windows.Forms.ToolStripButton
        Me.StatusStrip = New System.Windows.Forms.StatusStrip
        Me.StatusStripMsg = New System.Windows.Forms.ToolStripStatusLabel
        Me.StatusStripErrCode = New System.Windows.Forms.ToolStripStatusLabel
        Me.StatusStripErrMsg = New System.Windows.Forms.ToolStripStatusLabel
        Me.StreamPanel = New System.Windows.Forms.Panel
        Me.SplitContainer = New System.Windows.Forms.SplitContainer
        Me.RMtotalValue = New System.Windows.Forms.Label
        Me.RMtotalLabel = New System.Windows.Forms.Label
        Me.RCtotalValue = New System.Windows.Forms.Label
        Me.RCtotalLabel = New System.Windows.Forms.Label
        Me.KlbKrbValues = New System.Windows.Forms.Label
        Me.KlbKrbLabel = New System.Windows.Forms.Label
        Me.PsiEquation = New System.Windows.Forms.Label
        Me.DxaValue = New System.Windows.Forms.Label
        Me.DxaLabel = New System.Windows.Forms.Label
        Me.WavefrontAdvancePanel = New System.Windows.Forms.Panel
        Me.RSMAXvalue = New System.Windows.Forms.Label
        Me.RSvalue = New System.Windows.Forms.Label
        Me.RSlabel = New System.Windows.Forms.Label
        Me.DRSDPSvalue = New System.Windows.Forms.Label
        Me.DRSDPSlabel = New System.Windows.Forms.Label
        Me.DRSDQRvalue = New System.Windows.Forms.Label
        Me.DRSDQRlabel = New System.Windows.Forms.Label
        Me.DRSDYRvalue = New System.Windows.Forms.Label
        Me.DRSDYRlabel = New System.Windows.Forms.Label
        Me.PsiValue = New System.Windows.Forms.Label
        Me.PsiLabel = New System.Windows.Forms.Label
        Me.StreamGridView = New System.Windows.Forms.DataGridView
        Me.DxValue = New System.Windows.Forms.Label
        Me.DxLabel = New System.Windows.Forms.Label
        Me.AtXrValue = New System.Windows.Forms.Label
        Me.AtXrLabel = New System.Windows.Forms.Label
        Me.RbflgValue = New System.Windows.Forms.Label
        Me.RbflgLabel = New System.Windows.Forms.Label
        Me.AtXlValue = New System.Windows.Forms.Label
        Me.AtXlLabel = New System.Windows.Forms.Label
        Me.LbflgValue = New System.Windows.Forms.Label
        Me.LbflgLabel = New System.Windows.Forms.Label
        Me.DtValue = New System.Windows.Forms.Label
        Me.DtLabel = New System.Windows.Forms.Label
        Me.PreviousValue = New System.Windows.Forms.Label
        Me.TimeValue = New System.Windows.Forms.Label
        Me.PreviousLabel = New System.Windows.Forms.Label
        Me.TimeLabel = New System.Windows.Forms.Label
        Me.ModeValue = New System.Windows.Forms.Label
        Me.ModeLabel = New System.Windows.Forms.Label
        Me.SolmodValue = New System.Windows.Forms.Label
        Me.SolmodLabel = New System.Windows.Forms.Label
        Me.SecondGraphGroup = New System.Windows.Forms.GroupBox
        Me.GraphVelocity = New System.Windows.Forms.RadioButton
        Me.GraphInfiltrationZwp = New System.Windows.Forms.RadioButton
        Me.GraphFlowRates = New System.Windows.Forms.RadioButton
        Me.GraphInfiltrationZ = New System.Windows.Forms.RadioButton
        Me.SurfaceFlowGroup = New System.Windows.Forms.GroupBox
        Me.ByElevation = New System.Windows.Forms.RadioButton
        Me.ByDepth = New System.Windows.Forms.RadioButton
        Me.IterationsGroup = New System.Windows.Forms.GroupBox
        Me.IterationLabel = New System.Windows.Forms.Label
        Me.IterationControl = New System.Windows.Forms.NumericUpDown
        Me.GraphicsFrame = New System.Windows.Forms.PictureBox
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ViewerContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyGraphDataContextItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyDataContextItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyCellFValuesContextItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExportDataContextItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExportCellFValuesContextItem = New System.Windows.Forms.ToolStripMenuItem
        Me.VZvalue = New System.Windows.Forms.Label
        Me.VZlabel = New System.Windows.Forms.Label
        Me.VYvalue = New System.Windows.Forms.Label
        Me.VYlabel = New System.Windows.Forms.Label
        Me.ToolStrip.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.StreamPanel.SuspendLayout()
        Me.SplitContainer.Panel1.SuspendLayout()
        Me.SplitContainer.Panel2.SuspendLayout()
        Me.SplitContainer.SuspendLayout()
        Me.WavefrontAdvancePanel.SuspendLayout()
        CType(Me.StreamGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SecondGraphGroup.SuspendLayout()
        Me.SurfaceFlowGroup.SuspendLayout()
        Me.IterationsGroup.SuspendLayout()
        CType(Me.IterationControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GraphicsFrame, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ViewerContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip
        '
        Me.ToolStrip.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NextStreamButton, Me.PrevStreamButton, Me.ToolTipsButton})
        Me.ToolStrip.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(1227, 25)
        Me.ToolStrip.TabIndex = 0
        Me.ToolStrip.Text = "ToolStrip"
        '
        'NextStreamButton
        '
        Me.NextStreamButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NextStreamButton.Image = My.Resources.Resources.UpArrow
        Me.NextStreamButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NextStreamButton.Name = "NextStreamButton"
        Me.NextStreamButton.Size = New System.Drawing.Size(23, 22)
        Me.NextStreamButton.Text = "Next Stream"
        '
        'PrevStreamButton
        '
        Me.PrevStreamButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PrevStreamButton.Image = My.Resources.Resources.DownArrow
        Me.PrevStreamButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PrevStreamButton.Name = "PrevStreamButton"
        Me.PrevStreamButton.Size = New System.Drawing.Size(23, 22)
        Me.PrevStreamButton.Text = "Previous Stream"
        '
        'ToolTipsButton
        '
        Me.ToolTipsButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolTipsButton.Image = CType(resources.GetObject("ToolTipsButton.Image"), System.Drawing.Image)
        Me.ToolTipsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolTipsButton.Name = "ToolTipsButton"
        Me.ToolTipsButton.Size = New System.Drawing.Size(97, 22)
        Me.ToolTipsButton.Text = "Show Tooltips"
        '
        'StatusStrip
        '
        Me.StatusStrip.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusStripMsg, Me.StatusStripErrCode, Me.StatusStripErrMsg})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 548)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(1227, 25)
        Me.StatusStrip.TabIndex = 1
        Me.StatusStrip.Text = "StatusStrip"
        '
        'StatusStripMsg
        '
        Me.StatusStripMsg.AutoSize = False
        Me.StatusStripMsg.Name = "StatusStripMsg"
        Me.StatusStripMsg.Size = New System.Drawing.Size(500, 20)
        Me.StatusStripMsg.Text = "Status"
        Me.StatusStripMsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.StatusStripMsg.ToolTipText = "Stream Status"
        '
        'StatusStripErrCode
        '
        Me.StatusStripErrCode.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.StatusStripErrCode.BorderStyle = System.Windows.Forms.Border3DStyle.Bump
        Me.StatusStripErrCode.Name = "StatusStripErrCode"
        Me.StatusStripErrCode.Size = New System.Drawing.Size(62, 20)
        Me.StatusStripErrCode.Text = "ErrCode"
        Me.StatusStripErrCode.ToolTipText = "Error Code"
        '
        'StatusStripErrMsg
        '
        Me.StatusStripErrMsg.Name = "StatusStripErrMsg"
        Me.StatusStripErrMsg.Size = New System.Drawing.Size(51, 20)
        Me.StatusStripErrMsg.Text = "ErrMsg"
        Me.StatusStripErrMsg.ToolTipText = "Error Message"
        '
        'StreamPanel
        '
        Me.StreamPanel.Controls.Add(Me.SplitContainer)
        Me.StreamPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StreamPanel.Location = New System.Drawing.Point(0, 25)
        Me.StreamPanel.Name = "StreamPanel"
        Me.StreamPanel.Size = New System.Drawing.Size(1227, 523)
        Me.StreamPanel.TabIndex = 2
        '
        'SplitContainer
        '
        Me.SplitContainer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer.Name = "SplitContainer"
        Me.SplitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer.Panel1
        '
        Me.SplitContainer.Panel1.Controls.Add(Me.VZvalue)
        Me.SplitContainer.Panel1.Controls.Add(Me.VZlabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.VYvalue)
        Me.SplitContainer.Panel1.Controls.Add(Me.VYlabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.RMtotalValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.RMtotalLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.RCtotalValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.RCtotalLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.KlbKrbValues)
        Me.SplitContainer.Panel1.Controls.Add(Me.KlbKrbLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.PsiEquation)
        Me.SplitContainer.Panel1.Controls.Add(Me.DxaValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.DxaLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.WavefrontAdvancePanel)
        Me.SplitContainer.Panel1.Controls.Add(Me.PsiValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.PsiLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.StreamGridView)
        Me.SplitContainer.Panel1.Controls.Add(Me.DxValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.DxLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.AtXrValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.AtXrLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.RbflgValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.RbflgLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.AtXlValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.AtXlLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.LbflgValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.LbflgLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.DtValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.DtLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.PreviousValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.TimeValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.PreviousLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.TimeLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.ModeValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.ModeLabel)
        Me.SplitContainer.Panel1.Controls.Add(Me.SolmodValue)
        Me.SplitContainer.Panel1.Controls.Add(Me.SolmodLabel)
        Me.SplitContainer.Panel1MinSize = 230
        '
        'SplitContainer.Panel2
        '
        Me.SplitContainer.Panel2.Controls.Add(Me.SecondGraphGroup)
        Me.SplitContainer.Panel2.Controls.Add(Me.SurfaceFlowGroup)
        Me.SplitContainer.Panel2.Controls.Add(Me.IterationsGroup)
        Me.SplitContainer.Panel2.Controls.Add(Me.GraphicsFrame)
        Me.SplitContainer.Panel2MinSize = 150
        Me.SplitContainer.Size = New System.Drawing.Size(1227, 523)
        Me.SplitContainer.SplitterDistance = 230
        Me.SplitContainer.TabIndex = 0
        '
        'RMtotalValue
        '
        Me.RMtotalValue.AutoSize = True
        Me.RMtotalValue.Location = New System.Drawing.Point(1140, 72)
        Me.RMtotalValue.Name = "RMtotalValue"
        Me.RMtotalValue.Size = New System.Drawing.Size(74, 17)
        Me.RMtotalValue.TabIndex = 44
        Me.RMtotalValue.Text = "1.234E-10"
        '
        'RMtotalLabel
        '
        Me.RMtotalLabel.AutoSize = True
        Me.RMtotalLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RMtotalLabel.Location = New System.Drawing.Point(1056, 72)
        Me.RMtotalLabel.Name = "RMtotalLabel"
        Me.RMtotalLabel.Size = New System.Drawing.Size(73, 17)
        Me.RMtotalLabel.TabIndex = 43
        Me.RMtotalLabel.Text = "RM total:"
        '
        'RCtotalValue
        '
        Me.RCtotalValue.AutoSize = True
        Me.RCtotalValue.Location = New System.Drawing.Point(1140, 53)
        Me.RCtotalValue.Name = "RCtotalValue"
        Me.RCtotalValue.Size = New System.Drawing.Size(74, 17)
        Me.RCtotalValue.TabIndex = 42
        Me.RCtotalValue.Text = "1.234E-10"
        '
        'RCtotalLabel
        '
        Me.RCtotalLabel.AutoSize = True
        Me.RCtotalLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RCtotalLabel.Location = New System.Drawing.Point(1056, 53)
        Me.RCtotalLabel.Name = "RCtotalLabel"
        Me.RCtotalLabel.Size = New System.Drawing.Size(71, 17)
        Me.RCtotalLabel.TabIndex = 41
        Me.RCtotalLabel.Text = "RC total:"
        '
        'KlbKrbValues
        '
        Me.KlbKrbValues.AutoSize = True
        Me.KlbKrbValues.Location = New System.Drawing.Point(92, 46)
        Me.KlbKrbValues.Name = "KlbKrbValues"
        Me.KlbKrbValues.Size = New System.Drawing.Size(52, 17)
        Me.KlbKrbValues.TabIndex = 36
        Me.KlbKrbValues.Text = "56:830"
        '
        'KlbKrbLabel
        '
        Me.KlbKrbLabel.AutoSize = True
        Me.KlbKrbLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.KlbKrbLabel.Location = New System.Drawing.Point(13, 46)
        Me.KlbKrbLabel.Name = "KlbKrbLabel"
        Me.KlbKrbLabel.Size = New System.Drawing.Size(79, 17)
        Me.KlbKrbLabel.TabIndex = 35
        Me.KlbKrbLabel.Text = "KLB-KRB:"
        '
        'PsiEquation
        '
        Me.PsiEquation.AutoSize = True
        Me.PsiEquation.Location = New System.Drawing.Point(139, 76)
        Me.PsiEquation.Name = "PsiEquation"
        Me.PsiEquation.Size = New System.Drawing.Size(414, 17)
        Me.PsiEquation.TabIndex = 34
        Me.PsiEquation.Text = "= [ DQ(KRB) - E_ES(KRB)*DY(KRB) - F_ES(KRB) ] / H_ES(KRB)"
        '
        'DxaValue
        '
        Me.DxaValue.AutoSize = True
        Me.DxaValue.Location = New System.Drawing.Point(730, 46)
        Me.DxaValue.Name = "DxaValue"
        Me.DxaValue.Size = New System.Drawing.Size(51, 17)
        Me.DxaValue.TabIndex = 33
        Me.DxaValue.Text = "0.53 m"
        '
        'DxaLabel
        '
        Me.DxaLabel.AutoSize = True
        Me.DxaLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DxaLabel.Location = New System.Drawing.Point(680, 46)
        Me.DxaLabel.Name = "DxaLabel"
        Me.DxaLabel.Size = New System.Drawing.Size(44, 17)
        Me.DxaLabel.TabIndex = 32
        Me.DxaLabel.Text = "DXA:"
        '
        'WavefrontAdvancePanel
        '
        Me.WavefrontAdvancePanel.Controls.Add(Me.RSMAXvalue)
        Me.WavefrontAdvancePanel.Controls.Add(Me.RSvalue)
        Me.WavefrontAdvancePanel.Controls.Add(Me.RSlabel)
        Me.WavefrontAdvancePanel.Controls.Add(Me.DRSDPSvalue)
        Me.WavefrontAdvancePanel.Controls.Add(Me.DRSDPSlabel)
        Me.WavefrontAdvancePanel.Controls.Add(Me.DRSDQRvalue)
        Me.WavefrontAdvancePanel.Controls.Add(Me.DRSDQRlabel)
        Me.WavefrontAdvancePanel.Controls.Add(Me.DRSDYRvalue)
        Me.WavefrontAdvancePanel.Controls.Add(Me.DRSDYRlabel)
        Me.WavefrontAdvancePanel.Location = New System.Drawing.Point(799, 2)
        Me.WavefrontAdvancePanel.Name = "WavefrontAdvancePanel"
        Me.WavefrontAdvancePanel.Size = New System.Drawing.Size(423, 48)
        Me.WavefrontAdvancePanel.TabIndex = 22
        '
        'RSMAXvalue
        '
        Me.RSMAXvalue.AutoSize = True
        Me.RSMAXvalue.Location = New System.Drawing.Point(326, 25)
        Me.RSMAXvalue.Name = "RSMAXvalue"
        Me.RSMAXvalue.Size = New System.Drawing.Size(66, 17)
        Me.RSMAXvalue.TabIndex = 9
        Me.RSMAXvalue.Text = "(RSMAX)"
        '
        'RSvalue
        '
        Me.RSvalue.AutoSize = True
        Me.RSvalue.Location = New System.Drawing.Point(247, 25)
        Me.RSvalue.Name = "RSvalue"
        Me.RSvalue.Size = New System.Drawing.Size(65, 17)
        Me.RSvalue.TabIndex = 8
        Me.RSvalue.Text = "RS value"
        '
        'RSlabel
        '
        Me.RSlabel.AutoSize = True
        Me.RSlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RSlabel.Location = New System.Drawing.Point(207, 25)
        Me.RSlabel.Name = "RSlabel"
        Me.RSlabel.Size = New System.Drawing.Size(34, 17)
        Me.RSlabel.TabIndex = 6
        Me.RSlabel.Text = "RS:"
        '
        'DRSDPSvalue
        '
        Me.DRSDPSvalue.AutoSize = True
        Me.DRSDPSvalue.Location = New System.Drawing.Point(323, 6)
        Me.DRSDPSvalue.Name = "DRSDPSvalue"
        Me.DRSDPSvalue.Size = New System.Drawing.Size(61, 17)
        Me.DRSDPSvalue.TabIndex = 5
        Me.DRSDPSvalue.Text = "dRSdPS"
        '
        'DRSDPSlabel
        '
        Me.DRSDPSlabel.AutoSize = True
        Me.DRSDPSlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DRSDPSlabel.Location = New System.Drawing.Point(207, 6)
        Me.DRSDPSlabel.Name = "DRSDPSlabel"
        Me.DRSDPSlabel.Size = New System.Drawing.Size(110, 17)
        Me.DRSDPSlabel.TabIndex = 4
        Me.DRSDPSlabel.Text = "DRSDPS / FS:"
        '
        'DRSDQRvalue
        '
        Me.DRSDQRvalue.AutoSize = True
        Me.DRSDQRvalue.Location = New System.Drawing.Point(125, 25)
        Me.DRSDQRvalue.Name = "DRSDQRvalue"
        Me.DRSDQRvalue.Size = New System.Drawing.Size(64, 17)
        Me.DRSDQRvalue.TabIndex = 3
        Me.DRSDQRvalue.Text = "dRSdQR"
        '
        'DRSDQRlabel
        '
        Me.DRSDQRlabel.AutoSize = True
        Me.DRSDQRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DRSDQRlabel.Location = New System.Drawing.Point(5, 25)
        Me.DRSDQRlabel.Name = "DRSDQRlabel"
        Me.DRSDQRlabel.Size = New System.Drawing.Size(114, 17)
        Me.DRSDQRlabel.TabIndex = 2
        Me.DRSDQRlabel.Text = "DRSDQR / ZS:"
        '
        'DRSDYRvalue
        '
        Me.DRSDYRvalue.AutoSize = True
        Me.DRSDYRvalue.Location = New System.Drawing.Point(125, 6)
        Me.DRSDYRvalue.Name = "DRSDYRvalue"
        Me.DRSDYRvalue.Size = New System.Drawing.Size(62, 17)
        Me.DRSDYRvalue.TabIndex = 1
        Me.DRSDYRvalue.Text = "dRSdYR"
        '
        'DRSDYRlabel
        '
        Me.DRSDYRlabel.AutoSize = True
        Me.DRSDYRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DRSDYRlabel.Location = New System.Drawing.Point(7, 6)
        Me.DRSDYRlabel.Name = "DRSDYRlabel"
        Me.DRSDYRlabel.Size = New System.Drawing.Size(112, 17)
        Me.DRSDYRlabel.TabIndex = 0
        Me.DRSDYRlabel.Text = "DRSDYR / VS:"
        '
        'PsiValue
        '
        Me.PsiValue.AutoSize = True
        Me.PsiValue.Location = New System.Drawing.Point(50, 76)
        Me.PsiValue.Name = "PsiValue"
        Me.PsiValue.Size = New System.Drawing.Size(76, 17)
        Me.PsiValue.TabIndex = 21
        Me.PsiValue.Text = "0:00:00.00"
        '
        'PsiLabel
        '
        Me.PsiLabel.AutoSize = True
        Me.PsiLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PsiLabel.Location = New System.Drawing.Point(13, 76)
        Me.PsiLabel.Name = "PsiLabel"
        Me.PsiLabel.Size = New System.Drawing.Size(37, 17)
        Me.PsiLabel.TabIndex = 20
        Me.PsiLabel.Text = "PSI:"
        '
        'StreamGridView
        '
        Me.StreamGridView.AllowUserToAddRows = False
        Me.StreamGridView.AllowUserToDeleteRows = False
        Me.StreamGridView.AllowUserToResizeRows = False
        Me.StreamGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.StreamGridView.Location = New System.Drawing.Point(12, 96)
        Me.StreamGridView.Name = "StreamGridView"
        Me.StreamGridView.ReadOnly = True
        Me.StreamGridView.Size = New System.Drawing.Size(1200, 126)
        Me.StreamGridView.TabIndex = 23
        '
        'DxValue
        '
        Me.DxValue.AutoSize = True
        Me.DxValue.Location = New System.Drawing.Point(557, 46)
        Me.DxValue.Name = "DxValue"
        Me.DxValue.Size = New System.Drawing.Size(51, 17)
        Me.DxValue.TabIndex = 15
        Me.DxValue.Text = "0.53 m"
        '
        'DxLabel
        '
        Me.DxLabel.AutoSize = True
        Me.DxLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DxLabel.Location = New System.Drawing.Point(517, 46)
        Me.DxLabel.Name = "DxLabel"
        Me.DxLabel.Size = New System.Drawing.Size(34, 17)
        Me.DxLabel.TabIndex = 14
        Me.DxLabel.Text = "DX:"
        '
        'AtXrValue
        '
        Me.AtXrValue.AutoSize = True
        Me.AtXrValue.Location = New System.Drawing.Point(730, 27)
        Me.AtXrValue.Name = "AtXrValue"
        Me.AtXrValue.Size = New System.Drawing.Size(51, 17)
        Me.AtXrValue.TabIndex = 19
        Me.AtXrValue.Text = "8.30 m"
        '
        'AtXrLabel
        '
        Me.AtXrLabel.AutoSize = True
        Me.AtXrLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AtXrLabel.Location = New System.Drawing.Point(670, 27)
        Me.AtXrLabel.Name = "AtXrLabel"
        Me.AtXrLabel.Size = New System.Drawing.Size(54, 17)
        Me.AtXrLabel.TabIndex = 18
        Me.AtXrLabel.Text = "at (X):"
        '
        'RbflgValue
        '
        Me.RbflgValue.AutoSize = True
        Me.RbflgValue.Location = New System.Drawing.Point(730, 8)
        Me.RbflgValue.Name = "RbflgValue"
        Me.RbflgValue.Size = New System.Drawing.Size(63, 17)
        Me.RbflgValue.TabIndex = 17
        Me.RbflgValue.Text = "Advance"
        '
        'RbflgLabel
        '
        Me.RbflgLabel.AutoSize = True
        Me.RbflgLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RbflgLabel.Location = New System.Drawing.Point(660, 8)
        Me.RbflgLabel.Name = "RbflgLabel"
        Me.RbflgLabel.Size = New System.Drawing.Size(64, 17)
        Me.RbflgLabel.TabIndex = 16
        Me.RbflgLabel.Text = "RBFLG:"
        '
        'AtXlValue
        '
        Me.AtXlValue.AutoSize = True
        Me.AtXlValue.Location = New System.Drawing.Point(557, 27)
        Me.AtXlValue.Name = "AtXlValue"
        Me.AtXlValue.Size = New System.Drawing.Size(51, 17)
        Me.AtXlValue.TabIndex = 13
        Me.AtXlValue.Text = "3.27 m"
        '
        'AtXlLabel
        '
        Me.AtXlLabel.AutoSize = True
        Me.AtXlLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AtXlLabel.Location = New System.Drawing.Point(497, 27)
        Me.AtXlLabel.Name = "AtXlLabel"
        Me.AtXlLabel.Size = New System.Drawing.Size(54, 17)
        Me.AtXlLabel.TabIndex = 12
        Me.AtXlLabel.Text = "at (X):"
        '
        'LbflgValue
        '
        Me.LbflgValue.AutoSize = True
        Me.LbflgValue.Location = New System.Drawing.Point(557, 8)
        Me.LbflgValue.Name = "LbflgValue"
        Me.LbflgValue.Size = New System.Drawing.Size(72, 17)
        Me.LbflgValue.TabIndex = 11
        Me.LbflgValue.Text = "Drainback"
        '
        'LbflgLabel
        '
        Me.LbflgLabel.AutoSize = True
        Me.LbflgLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LbflgLabel.Location = New System.Drawing.Point(489, 8)
        Me.LbflgLabel.Name = "LbflgLabel"
        Me.LbflgLabel.Size = New System.Drawing.Size(62, 17)
        Me.LbflgLabel.TabIndex = 10
        Me.LbflgLabel.Text = "LBFLG:"
        '
        'DtValue
        '
        Me.DtValue.AutoSize = True
        Me.DtValue.Location = New System.Drawing.Point(394, 46)
        Me.DtValue.Name = "DtValue"
        Me.DtValue.Size = New System.Drawing.Size(76, 17)
        Me.DtValue.TabIndex = 9
        Me.DtValue.Text = "0:00:00.00"
        '
        'DtLabel
        '
        Me.DtLabel.AutoSize = True
        Me.DtLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DtLabel.Location = New System.Drawing.Point(354, 46)
        Me.DtLabel.Name = "DtLabel"
        Me.DtLabel.Size = New System.Drawing.Size(34, 17)
        Me.DtLabel.TabIndex = 8
        Me.DtLabel.Text = "DT:"
        '
        'PreviousValue
        '
        Me.PreviousValue.AutoSize = True
        Me.PreviousValue.Location = New System.Drawing.Point(394, 27)
        Me.PreviousValue.Name = "PreviousValue"
        Me.PreviousValue.Size = New System.Drawing.Size(76, 17)
        Me.PreviousValue.TabIndex = 7
        Me.PreviousValue.Text = "0:00:00.00"
        '
        'TimeValue
        '
        Me.TimeValue.AutoSize = True
        Me.TimeValue.Location = New System.Drawing.Point(394, 8)
        Me.TimeValue.Name = "TimeValue"
        Me.TimeValue.Size = New System.Drawing.Size(76, 17)
        Me.TimeValue.TabIndex = 5
        Me.TimeValue.Text = "0:00:00.00"
        '
        'PreviousLabel
        '
        Me.PreviousLabel.AutoSize = True
        Me.PreviousLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PreviousLabel.Location = New System.Drawing.Point(313, 27)
        Me.PreviousLabel.Name = "PreviousLabel"
        Me.PreviousLabel.Size = New System.Drawing.Size(76, 17)
        Me.PreviousLabel.TabIndex = 6
        Me.PreviousLabel.Text = "Previous:"
        '
        'TimeLabel
        '
        Me.TimeLabel.AutoSize = True
        Me.TimeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TimeLabel.Location = New System.Drawing.Point(313, 8)
        Me.TimeLabel.Name = "TimeLabel"
        Me.TimeLabel.Size = New System.Drawing.Size(75, 17)
        Me.TimeLabel.TabIndex = 4
        Me.TimeLabel.Text = "Time (T):"
        '
        'ModeValue
        '
        Me.ModeValue.AutoSize = True
        Me.ModeValue.Location = New System.Drawing.Point(92, 27)
        Me.ModeValue.Name = "ModeValue"
        Me.ModeValue.Size = New System.Drawing.Size(78, 17)
        Me.ModeValue.TabIndex = 3
        Me.ModeValue.Text = "In Advance"
        '
        'ModeLabel
        '
        Me.ModeLabel.AutoSize = True
        Me.ModeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ModeLabel.Location = New System.Drawing.Point(34, 27)
        Me.ModeLabel.Name = "ModeLabel"
        Me.ModeLabel.Size = New System.Drawing.Size(58, 17)
        Me.ModeLabel.TabIndex = 2
        Me.ModeLabel.Text = "MODE:"
        '
        'SolmodValue
        '
        Me.SolmodValue.AutoSize = True
        Me.SolmodValue.Location = New System.Drawing.Point(92, 8)
        Me.SolmodValue.Name = "SolmodValue"
        Me.SolmodValue.Size = New System.Drawing.Size(109, 17)
        Me.SolmodValue.TabIndex = 1
        Me.SolmodValue.Text = "Kinematic Wave"
        '
        'SolmodLabel
        '
        Me.SolmodLabel.AutoSize = True
        Me.SolmodLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SolmodLabel.Location = New System.Drawing.Point(13, 8)
        Me.SolmodLabel.Name = "SolmodLabel"
        Me.SolmodLabel.Size = New System.Drawing.Size(79, 17)
        Me.SolmodLabel.TabIndex = 0
        Me.SolmodLabel.Text = "SOLMOD:"
        '
        'SecondGraphGroup
        '
        Me.SecondGraphGroup.Controls.Add(Me.GraphVelocity)
        Me.SecondGraphGroup.Controls.Add(Me.GraphInfiltrationZwp)
        Me.SecondGraphGroup.Controls.Add(Me.GraphFlowRates)
        Me.SecondGraphGroup.Controls.Add(Me.GraphInfiltrationZ)
        Me.SecondGraphGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SecondGraphGroup.Location = New System.Drawing.Point(12, 91)
        Me.SecondGraphGroup.Name = "SecondGraphGroup"
        Me.SecondGraphGroup.Size = New System.Drawing.Size(142, 111)
        Me.SecondGraphGroup.TabIndex = 1
        Me.SecondGraphGroup.TabStop = False
        Me.SecondGraphGroup.Text = "Second Graph"
        '
        'GraphVelocity
        '
        Me.GraphVelocity.AutoSize = True
        Me.GraphVelocity.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GraphVelocity.Location = New System.Drawing.Point(15, 85)
        Me.GraphVelocity.Name = "GraphVelocity"
        Me.GraphVelocity.Size = New System.Drawing.Size(66, 19)
        Me.GraphVelocity.TabIndex = 3
        Me.GraphVelocity.TabStop = True
        Me.GraphVelocity.Text = "Velocity"
        Me.GraphVelocity.UseVisualStyleBackColor = True
        '
        'GraphInfiltrationZwp
        '
        Me.GraphInfiltrationZwp.AutoSize = True
        Me.GraphInfiltrationZwp.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GraphInfiltrationZwp.Location = New System.Drawing.Point(15, 42)
        Me.GraphInfiltrationZwp.Name = "GraphInfiltrationZwp"
        Me.GraphInfiltrationZwp.Size = New System.Drawing.Size(111, 19)
        Me.GraphInfiltrationZwp.TabIndex = 1
        Me.GraphInfiltrationZwp.TabStop = True
        Me.GraphInfiltrationZwp.Text = "Infiltration - Zwp"
        Me.GraphInfiltrationZwp.UseVisualStyleBackColor = True
        '
        'GraphFlowRates
        '
        Me.GraphFlowRates.AutoSize = True
        Me.GraphFlowRates.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GraphFlowRates.Location = New System.Drawing.Point(15, 63)
        Me.GraphFlowRates.Name = "GraphFlowRates"
        Me.GraphFlowRates.Size = New System.Drawing.Size(86, 19)
        Me.GraphFlowRates.TabIndex = 2
        Me.GraphFlowRates.TabStop = True
        Me.GraphFlowRates.Text = "Flow Rates"
        Me.GraphFlowRates.UseVisualStyleBackColor = True
        '
        'GraphInfiltrationZ
        '
        Me.GraphInfiltrationZ.AutoSize = True
        Me.GraphInfiltrationZ.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GraphInfiltrationZ.Location = New System.Drawing.Point(15, 21)
        Me.GraphInfiltrationZ.Name = "GraphInfiltrationZ"
        Me.GraphInfiltrationZ.Size = New System.Drawing.Size(95, 19)
        Me.GraphInfiltrationZ.TabIndex = 0
        Me.GraphInfiltrationZ.TabStop = True
        Me.GraphInfiltrationZ.Text = "Infiltration - Z"
        Me.GraphInfiltrationZ.UseVisualStyleBackColor = True
        '
        'SurfaceFlowGroup
        '
        Me.SurfaceFlowGroup.Controls.Add(Me.ByElevation)
        Me.SurfaceFlowGroup.Controls.Add(Me.ByDepth)
        Me.SurfaceFlowGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SurfaceFlowGroup.Location = New System.Drawing.Point(12, 8)
        Me.SurfaceFlowGroup.Name = "SurfaceFlowGroup"
        Me.SurfaceFlowGroup.Size = New System.Drawing.Size(142, 72)
        Me.SurfaceFlowGroup.TabIndex = 0
        Me.SurfaceFlowGroup.TabStop = False
        Me.SurfaceFlowGroup.Text = "Surface Flow"
        '
        'ByElevation
        '
        Me.ByElevation.AutoSize = True
        Me.ByElevation.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ByElevation.Location = New System.Drawing.Point(17, 42)
        Me.ByElevation.Name = "ByElevation"
        Me.ByElevation.Size = New System.Drawing.Size(111, 19)
        Me.ByElevation.TabIndex = 1
        Me.ByElevation.TabStop = True
        Me.ByElevation.Text = "By Elevation (H)"
        Me.ByElevation.UseVisualStyleBackColor = True
        '
        'ByDepth
        '
        Me.ByDepth.AutoSize = True
        Me.ByDepth.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ByDepth.Location = New System.Drawing.Point(17, 21)
        Me.ByDepth.Name = "ByDepth"
        Me.ByDepth.Size = New System.Drawing.Size(92, 19)
        Me.ByDepth.TabIndex = 0
        Me.ByDepth.TabStop = True
        Me.ByDepth.Text = "By Depth (Y)"
        Me.ByDepth.UseVisualStyleBackColor = True
        '
        'IterationsGroup
        '
        Me.IterationsGroup.Controls.Add(Me.IterationLabel)
        Me.IterationsGroup.Controls.Add(Me.IterationControl)
        Me.IterationsGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.IterationsGroup.Location = New System.Drawing.Point(12, 212)
        Me.IterationsGroup.Name = "IterationsGroup"
        Me.IterationsGroup.Size = New System.Drawing.Size(142, 63)
        Me.IterationsGroup.TabIndex = 2
        Me.IterationsGroup.TabStop = False
        Me.IterationsGroup.Text = "N Iterations"
        '
        'IterationLabel
        '
        Me.IterationLabel.AutoSize = True
        Me.IterationLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.IterationLabel.Location = New System.Drawing.Point(6, 29)
        Me.IterationLabel.Name = "IterationLabel"
        Me.IterationLabel.Size = New System.Drawing.Size(63, 17)
        Me.IterationLabel.TabIndex = 2
        Me.IterationLabel.Text = "&Iteration:"
        '
        'IterationControl
        '
        Me.IterationControl.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.IterationControl.Location = New System.Drawing.Point(71, 27)
        Me.IterationControl.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.IterationControl.Name = "IterationControl"
        Me.IterationControl.Size = New System.Drawing.Size(49, 23)
        Me.IterationControl.TabIndex = 3
        Me.IterationControl.Value = New Decimal(New Integer() {999, 0, 0, 0})
        '
        'GraphicsFrame
        '
        Me.GraphicsFrame.Location = New System.Drawing.Point(160, 5)
        Me.GraphicsFrame.Name = "GraphicsFrame"
        Me.GraphicsFrame.Size = New System.Drawing.Size(1051, 270)
        Me.GraphicsFrame.TabIndex = 52
        Me.GraphicsFrame.TabStop = False
        '
        'ViewerContextMenu
        '
        Me.ViewerContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyGraphDataContextItem, Me.CopyDataContextItem, Me.ExportDataContextItem})
        Me.ViewerContextMenu.Name = "CellContextMenu"
        Me.ViewerContextMenu.Size = New System.Drawing.Size(169, 70)
        '
        'CopyGraphDataContextItem
        '
        Me.CopyGraphDataContextItem.Name = "CopyGraphDataContextItem"
        Me.CopyGraphDataContextItem.Size = New System.Drawing.Size(168, 22)
        Me.CopyGraphDataContextItem.Text = "Copy Graph Data"
        '
        'CopyDataContextItem
        '
        Me.CopyDataContextItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyCellFValuesContextItem})
        Me.CopyDataContextItem.Name = "CopyDataContextItem"
        Me.CopyDataContextItem.Size = New System.Drawing.Size(168, 22)
        Me.CopyDataContextItem.Text = "Copy Data"
        '
        'CopyCellFValuesContextItem
        '
        Me.CopyCellFValuesContextItem.Name = "CopyCellFValuesContextItem"
        Me.CopyCellFValuesContextItem.Size = New System.Drawing.Size(172, 22)
        Me.CopyCellFValuesContextItem.Text = "Cell F(.) Values ..."
        '
        'ExportDataContextItem
        '
        Me.ExportDataContextItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportCellFValuesContextItem})
        Me.ExportDataContextItem.Name = "ExportDataContextItem"
        Me.ExportDataContextItem.Size = New System.Drawing.Size(168, 22)
        Me.ExportDataContextItem.Text = "Export Data"
        '
        'ExportCellFValuesContextItem
        '
        Me.ExportCellFValuesContextItem.Name = "ExportCellFValuesContextItem"
        Me.ExportCellFValuesContextItem.Size = New System.Drawing.Size(172, 22)
        Me.ExportCellFValuesContextItem.Text = "Cell F(.) Values ..."
        '
        'VZvalue
        '
        Me.VZvalue.AutoSize = True
        Me.VZvalue.Location = New System.Drawing.Point(966, 72)
        Me.VZvalue.Name = "VZvalue"
        Me.VZvalue.Size = New System.Drawing.Size(74, 17)
        Me.VZvalue.TabIndex = 40
        Me.VZvalue.Text = "1.234E-10"
        '
        'VZlabel
        '
        Me.VZlabel.AutoSize = True
        Me.VZlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VZlabel.Location = New System.Drawing.Point(934, 72)
        Me.VZlabel.Name = "VZlabel"
        Me.VZlabel.Size = New System.Drawing.Size(33, 17)
        Me.VZlabel.TabIndex = 39
        Me.VZlabel.Text = "VZ:"
        '
        'VYvalue
        '
        Me.VYvalue.AutoSize = True
        Me.VYvalue.Location = New System.Drawing.Point(966, 53)
        Me.VYvalue.Name = "VYvalue"
        Me.VYvalue.Size = New System.Drawing.Size(74, 17)
        Me.VYvalue.TabIndex = 38
        Me.VYvalue.Text = "1.234E-10"
        '
        'VYlabel
        '
        Me.VYlabel.AutoSize = True
        Me.VYlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VYlabel.Location = New System.Drawing.Point(934, 53)
        Me.VYlabel.Name = "VYlabel"
        Me.VYlabel.Size = New System.Drawing.Size(33, 17)
        Me.VYlabel.TabIndex = 37
        Me.VYlabel.Text = "VY:"
        '
        'StreamViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1227, 573)
        Me.Controls.Add(Me.StreamPanel)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.ToolStrip)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "StreamViewer"
        Me.Text = "SRFR Stream Viewer"
        Me.ToolStrip.ResumeLayout(False)
        Me.ToolStrip.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.StreamPanel.ResumeLayout(False)
        Me.SplitContainer.Panel1.ResumeLayout(False)
        Me.SplitContainer.Panel1.PerformLayout()
        Me.SplitContainer.Panel2.ResumeLayout(False)
        Me.SplitContainer.ResumeLayout(False)
        Me.WavefrontAdvancePanel.ResumeLayout(False)
        Me.WavefrontAdvancePanel.PerformLayout()
        CType(Me.StreamGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SecondGraphGroup.ResumeLayout(False)
        Me.SecondGraphGroup.PerformLayout()
        Me.SurfaceFlowGroup.ResumeLayout(False)
        Me.SurfaceFlowGroup.PerformLayout()
        Me.IterationsGroup.ResumeLayout(False)
        Me.IterationsGroup.PerformLayout()
        CType(Me.IterationControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GraphicsFrame, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ViewerContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents StreamPanel As System.Windows.Forms.Panel
    Friend WithEvents ToolTipsButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents ViewerContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SplitContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents WavefrontAdvancePanel As System.Windows.Forms.Panel
    Friend WithEvents RSMAXvalue As System.Windows.Forms.Label
    Friend WithEvents RSvalue As System.Windows.Forms.Label
    Friend WithEvents RSlabel As System.Windows.Forms.Label
    Friend WithEvents DRSDPSvalue As System.Windows.Forms.Label
    Friend WithEvents DRSDPSlabel As System.Windows.Forms.Label
    Friend WithEvents DRSDQRvalue As System.Windows.Forms.Label
    Friend WithEvents DRSDQRlabel As System.Windows.Forms.Label
    Friend WithEvents DRSDYRvalue As System.Windows.Forms.Label
    Friend WithEvents DRSDYRlabel As System.Windows.Forms.Label
    Friend WithEvents PsiValue As System.Windows.Forms.Label
    Friend WithEvents PsiLabel As System.Windows.Forms.Label
    Friend WithEvents StreamGridView As System.Windows.Forms.DataGridView
    Friend WithEvents DxValue As System.Windows.Forms.Label
    Friend WithEvents DxLabel As System.Windows.Forms.Label
    Friend WithEvents AtXrValue As System.Windows.Forms.Label
    Friend WithEvents AtXrLabel As System.Windows.Forms.Label
    Friend WithEvents RbflgValue As System.Windows.Forms.Label
    Friend WithEvents RbflgLabel As System.Windows.Forms.Label
    Friend WithEvents AtXlValue As System.Windows.Forms.Label
    Friend WithEvents AtXlLabel As System.Windows.Forms.Label
    Friend WithEvents LbflgValue As System.Windows.Forms.Label
    Friend WithEvents LbflgLabel As System.Windows.Forms.Label
    Friend WithEvents DtValue As System.Windows.Forms.Label
    Friend WithEvents DtLabel As System.Windows.Forms.Label
    Friend WithEvents PreviousValue As System.Windows.Forms.Label
    Friend WithEvents TimeValue As System.Windows.Forms.Label
    Friend WithEvents PreviousLabel As System.Windows.Forms.Label
    Friend WithEvents TimeLabel As System.Windows.Forms.Label
    Friend WithEvents ModeValue As System.Windows.Forms.Label
    Friend WithEvents ModeLabel As System.Windows.Forms.Label
    Friend WithEvents SolmodValue As System.Windows.Forms.Label
    Friend WithEvents SolmodLabel As System.Windows.Forms.Label
    Friend WithEvents IterationsGroup As System.Windows.Forms.GroupBox
    Friend WithEvents IterationControl As System.Windows.Forms.NumericUpDown
    Friend WithEvents GraphicsFrame As System.Windows.Forms.PictureBox
    Friend WithEvents IterationLabel As System.Windows.Forms.Label
    Friend WithEvents StatusStripMsg As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents NextStreamButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PrevStreamButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents StatusStripErrCode As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStripErrMsg As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents DxaValue As System.Windows.Forms.Label
    Friend WithEvents DxaLabel As System.Windows.Forms.Label
    Friend WithEvents SurfaceFlowGroup As System.Windows.Forms.GroupBox
    Friend WithEvents ByElevation As System.Windows.Forms.RadioButton
    Friend WithEvents ByDepth As System.Windows.Forms.RadioButton
    Friend WithEvents PsiEquation As System.Windows.Forms.Label
    Friend WithEvents KlbKrbValues As System.Windows.Forms.Label
    Friend WithEvents KlbKrbLabel As System.Windows.Forms.Label
    Friend WithEvents SecondGraphGroup As System.Windows.Forms.GroupBox
    Friend WithEvents GraphFlowRates As System.Windows.Forms.RadioButton
    Friend WithEvents GraphInfiltrationZ As System.Windows.Forms.RadioButton
    Friend WithEvents CopyGraphDataContextItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GraphInfiltrationZwp As System.Windows.Forms.RadioButton
    Friend WithEvents RMtotalValue As System.Windows.Forms.Label
    Friend WithEvents RMtotalLabel As System.Windows.Forms.Label
    Friend WithEvents RCtotalValue As System.Windows.Forms.Label
    Friend WithEvents RCtotalLabel As System.Windows.Forms.Label
    Friend WithEvents ExportDataContextItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportCellFValuesContextItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyDataContextItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyCellFValuesContextItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GraphVelocity As System.Windows.Forms.RadioButton
    Friend WithEvents VZvalue As System.Windows.Forms.Label
    Friend WithEvents VZlabel As System.Windows.Forms.Label
    Friend WithEvents VYvalue As System.Windows.Forms.Label
    Friend WithEvents VYlabel As System.Windows.Forms.Label
End Class
