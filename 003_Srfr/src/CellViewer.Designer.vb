<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CellViewer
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
        Me.ToolStrip = New System.Windows.Forms.ToolStrip
        Me.PrevCellButton = New System.Windows.Forms.ToolStripButton
        Me.NextCellButton = New System.Windows.Forms.ToolStripButton
        Me.StatusStrip = New System.Windows.Forms.StatusStrip
        Me.StatusStripMsg = New System.Windows.Forms.ToolStripStatusLabel
        Me.StatusStripErrCode = New System.Windows.Forms.ToolStripStatusLabel
        Me.StatusStripErrMsg = New System.Windows.Forms.ToolStripStatusLabel
        Me.CellViewerPanel = New System.Windows.Forms.Panel
        Me.FIAZLvalue = New System.Windows.Forms.Label
        Me.FIAZLlabel = New System.Windows.Forms.Label
        Me.FIAYLvalue = New System.Windows.Forms.Label
        Me.FIAYLlabel = New System.Windows.Forms.Label
        Me.THETAvalue = New System.Windows.Forms.Label
        Me.THETAlabel = New System.Windows.Forms.Label
        Me.NodeGridView = New System.Windows.Forms.DataGridView
        Me.NodeLabel = New System.Windows.Forms.Label
        Me.RMMAXvalue = New System.Windows.Forms.Label
        Me.RMvalue = New System.Windows.Forms.Label
        Me.RMMAXlabel = New System.Windows.Forms.Label
        Me.RMlabel = New System.Windows.Forms.Label
        Me.RCMAXvalue = New System.Windows.Forms.Label
        Me.RCvalue = New System.Windows.Forms.Label
        Me.RCMAXlabel = New System.Windows.Forms.Label
        Me.RClabel = New System.Windows.Forms.Label
        Me.DragLRvalue = New System.Windows.Forms.Label
        Me.DragLRlabel = New System.Windows.Forms.Label
        Me.PFLRvalue = New System.Windows.Forms.Label
        Me.PFLRlabel = New System.Windows.Forms.Label
        Me.HLMHRvalue = New System.Windows.Forms.Label
        Me.HLMHRlabel = New System.Windows.Forms.Label
        Me.CDLRvalue = New System.Windows.Forms.Label
        Me.CDLRlabel = New System.Windows.Forms.Label
        Me.QAVLRvalue = New System.Windows.Forms.Label
        Me.QAVLRlabel = New System.Windows.Forms.Label
        Me.DQLRvalue = New System.Windows.Forms.Label
        Me.DQLRlabel = New System.Windows.Forms.Label
        Me.VZLRvalue = New System.Windows.Forms.Label
        Me.VZLRlabel = New System.Windows.Forms.Label
        Me.AZAVLRvalue = New System.Windows.Forms.Label
        Me.AZAVLRlabel = New System.Windows.Forms.Label
        Me.VYLRvalue = New System.Windows.Forms.Label
        Me.VYLRlabel = New System.Windows.Forms.Label
        Me.AYAVLRvalue = New System.Windows.Forms.Label
        Me.AYAVLRlabel = New System.Windows.Forms.Label
        Me.DXLRvalue = New System.Windows.Forms.Label
        Me.DXLRlabel = New System.Windows.Forms.Label
        Me.DTvalue = New System.Windows.Forms.Label
        Me.DTlabel = New System.Windows.Forms.Label
        Me.Tvalue = New System.Windows.Forms.Label
        Me.Tlabel = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.MomentumLabel = New System.Windows.Forms.Label
        Me.MomentumGridView = New System.Windows.Forms.DataGridView
        Me.MassLabel = New System.Windows.Forms.Label
        Me.MassGridView = New System.Windows.Forms.DataGridView
        Me.CellTypeValue = New System.Windows.Forms.Label
        Me.TypeLabel = New System.Windows.Forms.Label
        Me.ToolStrip.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.CellViewerPanel.SuspendLayout()
        CType(Me.NodeGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MomentumGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MassGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStrip
        '
        Me.ToolStrip.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PrevCellButton, Me.NextCellButton})
        Me.ToolStrip.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(1227, 25)
        Me.ToolStrip.TabIndex = 0
        Me.ToolStrip.Text = "ToolStrip"
        '
        'PrevCellButton
        '
        Me.PrevCellButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PrevCellButton.Image = My.Resources.Resources.LeftArrow
        Me.PrevCellButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PrevCellButton.Name = "PrevCellButton"
        Me.PrevCellButton.Size = New System.Drawing.Size(23, 22)
        Me.PrevCellButton.Text = "Upstream Cell"
        '
        'NextCellButton
        '
        Me.NextCellButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NextCellButton.Image = My.Resources.Resources.RightArrow
        Me.NextCellButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NextCellButton.Name = "NextCellButton"
        Me.NextCellButton.Size = New System.Drawing.Size(23, 22)
        Me.NextCellButton.Text = "Downstream Cell"
        '
        'StatusStrip
        '
        Me.StatusStrip.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusStripMsg, Me.StatusStripErrCode, Me.StatusStripErrMsg})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 463)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Padding = New System.Windows.Forms.Padding(1, 0, 13, 0)
        Me.StatusStrip.Size = New System.Drawing.Size(1227, 25)
        Me.StatusStrip.TabIndex = 1
        Me.StatusStrip.Text = "StatusStrip"
        '
        'StatusStripMsg
        '
        Me.StatusStripMsg.AutoSize = False
        Me.StatusStripMsg.Name = "StatusStripMsg"
        Me.StatusStripMsg.Size = New System.Drawing.Size(600, 20)
        Me.StatusStripMsg.Text = "Status"
        Me.StatusStripMsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.StatusStripMsg.ToolTipText = "Cell Status"
        '
        'StatusStripErrCode
        '
        Me.StatusStripErrCode.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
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
        'CellViewerPanel
        '
        Me.CellViewerPanel.Controls.Add(Me.FIAZLvalue)
        Me.CellViewerPanel.Controls.Add(Me.FIAZLlabel)
        Me.CellViewerPanel.Controls.Add(Me.FIAYLvalue)
        Me.CellViewerPanel.Controls.Add(Me.FIAYLlabel)
        Me.CellViewerPanel.Controls.Add(Me.THETAvalue)
        Me.CellViewerPanel.Controls.Add(Me.THETAlabel)
        Me.CellViewerPanel.Controls.Add(Me.NodeGridView)
        Me.CellViewerPanel.Controls.Add(Me.NodeLabel)
        Me.CellViewerPanel.Controls.Add(Me.RMMAXvalue)
        Me.CellViewerPanel.Controls.Add(Me.RMvalue)
        Me.CellViewerPanel.Controls.Add(Me.RMMAXlabel)
        Me.CellViewerPanel.Controls.Add(Me.RMlabel)
        Me.CellViewerPanel.Controls.Add(Me.RCMAXvalue)
        Me.CellViewerPanel.Controls.Add(Me.RCvalue)
        Me.CellViewerPanel.Controls.Add(Me.RCMAXlabel)
        Me.CellViewerPanel.Controls.Add(Me.RClabel)
        Me.CellViewerPanel.Controls.Add(Me.DragLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.DragLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.PFLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.PFLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.HLMHRvalue)
        Me.CellViewerPanel.Controls.Add(Me.HLMHRlabel)
        Me.CellViewerPanel.Controls.Add(Me.CDLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.CDLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.QAVLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.QAVLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.DQLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.DQLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.VZLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.VZLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.AZAVLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.AZAVLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.VYLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.VYLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.AYAVLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.AYAVLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.DXLRvalue)
        Me.CellViewerPanel.Controls.Add(Me.DXLRlabel)
        Me.CellViewerPanel.Controls.Add(Me.DTvalue)
        Me.CellViewerPanel.Controls.Add(Me.DTlabel)
        Me.CellViewerPanel.Controls.Add(Me.Tvalue)
        Me.CellViewerPanel.Controls.Add(Me.Tlabel)
        Me.CellViewerPanel.Controls.Add(Me.Label9)
        Me.CellViewerPanel.Controls.Add(Me.Label8)
        Me.CellViewerPanel.Controls.Add(Me.Label7)
        Me.CellViewerPanel.Controls.Add(Me.Label6)
        Me.CellViewerPanel.Controls.Add(Me.Label5)
        Me.CellViewerPanel.Controls.Add(Me.Label4)
        Me.CellViewerPanel.Controls.Add(Me.Label3)
        Me.CellViewerPanel.Controls.Add(Me.Label2)
        Me.CellViewerPanel.Controls.Add(Me.Label1)
        Me.CellViewerPanel.Controls.Add(Me.MomentumLabel)
        Me.CellViewerPanel.Controls.Add(Me.MomentumGridView)
        Me.CellViewerPanel.Controls.Add(Me.MassLabel)
        Me.CellViewerPanel.Controls.Add(Me.MassGridView)
        Me.CellViewerPanel.Controls.Add(Me.CellTypeValue)
        Me.CellViewerPanel.Controls.Add(Me.TypeLabel)
        Me.CellViewerPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CellViewerPanel.Location = New System.Drawing.Point(0, 25)
        Me.CellViewerPanel.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.CellViewerPanel.Name = "CellViewerPanel"
        Me.CellViewerPanel.Size = New System.Drawing.Size(1227, 438)
        Me.CellViewerPanel.TabIndex = 0
        '
        'FIAZLvalue
        '
        Me.FIAZLvalue.Location = New System.Drawing.Point(526, 74)
        Me.FIAZLvalue.Name = "FIAZLvalue"
        Me.FIAZLvalue.Size = New System.Drawing.Size(76, 17)
        Me.FIAZLvalue.TabIndex = 33
        Me.FIAZLvalue.Text = "PhiAZL"
        '
        'FIAZLlabel
        '
        Me.FIAZLlabel.AutoSize = True
        Me.FIAZLlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FIAZLlabel.Location = New System.Drawing.Point(472, 74)
        Me.FIAZLlabel.Name = "FIAZLlabel"
        Me.FIAZLlabel.Size = New System.Drawing.Size(65, 17)
        Me.FIAZLlabel.TabIndex = 32
        Me.FIAZLlabel.Text = "PhiAZL:"
        '
        'FIAYLvalue
        '
        Me.FIAYLvalue.Location = New System.Drawing.Point(392, 74)
        Me.FIAYLvalue.Name = "FIAYLvalue"
        Me.FIAYLvalue.Size = New System.Drawing.Size(76, 17)
        Me.FIAYLvalue.TabIndex = 31
        Me.FIAYLvalue.Text = "PhiAYL"
        '
        'FIAYLlabel
        '
        Me.FIAYLlabel.AutoSize = True
        Me.FIAYLlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FIAYLlabel.Location = New System.Drawing.Point(338, 74)
        Me.FIAYLlabel.Name = "FIAYLlabel"
        Me.FIAYLlabel.Size = New System.Drawing.Size(65, 17)
        Me.FIAYLlabel.TabIndex = 30
        Me.FIAYLlabel.Text = "PhiAYL:"
        '
        'THETAvalue
        '
        Me.THETAvalue.Location = New System.Drawing.Point(240, 74)
        Me.THETAvalue.Name = "THETAvalue"
        Me.THETAvalue.Size = New System.Drawing.Size(74, 17)
        Me.THETAvalue.TabIndex = 29
        Me.THETAvalue.Text = "Theta"
        '
        'THETAlabel
        '
        Me.THETAlabel.AutoSize = True
        Me.THETAlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.THETAlabel.Location = New System.Drawing.Point(177, 74)
        Me.THETAlabel.Name = "THETAlabel"
        Me.THETAlabel.Size = New System.Drawing.Size(55, 17)
        Me.THETAlabel.TabIndex = 28
        Me.THETAlabel.Text = "Theta:"
        '
        'NodeGridView
        '
        Me.NodeGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.NodeGridView.Location = New System.Drawing.Point(756, 27)
        Me.NodeGridView.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.NodeGridView.Name = "NodeGridView"
        Me.NodeGridView.Size = New System.Drawing.Size(450, 394)
        Me.NodeGridView.TabIndex = 80
        '
        'NodeLabel
        '
        Me.NodeLabel.AutoSize = True
        Me.NodeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NodeLabel.Location = New System.Drawing.Point(753, 7)
        Me.NodeLabel.Name = "NodeLabel"
        Me.NodeLabel.Size = New System.Drawing.Size(145, 17)
        Me.NodeLabel.TabIndex = 79
        Me.NodeLabel.Text = "L && R Node Values"
        '
        'RMMAXvalue
        '
        Me.RMMAXvalue.AutoSize = True
        Me.RMMAXvalue.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RMMAXvalue.Location = New System.Drawing.Point(636, 268)
        Me.RMMAXvalue.Name = "RMMAXvalue"
        Me.RMMAXvalue.Size = New System.Drawing.Size(68, 17)
        Me.RMMAXvalue.TabIndex = 77
        Me.RMMAXvalue.Text = "(RMMAX)"
        '
        'RMvalue
        '
        Me.RMvalue.AutoSize = True
        Me.RMvalue.Location = New System.Drawing.Point(556, 268)
        Me.RMvalue.Name = "RMvalue"
        Me.RMvalue.Size = New System.Drawing.Size(67, 17)
        Me.RMvalue.TabIndex = 76
        Me.RMvalue.Text = "RM value"
        '
        'RMMAXlabel
        '
        Me.RMMAXlabel.AutoSize = True
        Me.RMMAXlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RMMAXlabel.Location = New System.Drawing.Point(507, 268)
        Me.RMMAXlabel.Name = "RMMAXlabel"
        Me.RMMAXlabel.Size = New System.Drawing.Size(51, 17)
        Me.RMMAXlabel.TabIndex = 75
        Me.RMMAXlabel.Text = "(MAX):"
        '
        'RMlabel
        '
        Me.RMlabel.AutoSize = True
        Me.RMlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RMlabel.Location = New System.Drawing.Point(470, 268)
        Me.RMlabel.Name = "RMlabel"
        Me.RMlabel.Size = New System.Drawing.Size(31, 17)
        Me.RMlabel.TabIndex = 74
        Me.RMlabel.Text = "RM"
        '
        'RCMAXvalue
        '
        Me.RCMAXvalue.AutoSize = True
        Me.RCMAXvalue.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RCMAXvalue.Location = New System.Drawing.Point(636, 125)
        Me.RCMAXvalue.Name = "RCMAXvalue"
        Me.RCMAXvalue.Size = New System.Drawing.Size(66, 17)
        Me.RCMAXvalue.TabIndex = 73
        Me.RCMAXvalue.Text = "(RCMAX)"
        '
        'RCvalue
        '
        Me.RCvalue.AutoSize = True
        Me.RCvalue.Location = New System.Drawing.Point(556, 125)
        Me.RCvalue.Name = "RCvalue"
        Me.RCvalue.Size = New System.Drawing.Size(65, 17)
        Me.RCvalue.TabIndex = 72
        Me.RCvalue.Text = "RC value"
        '
        'RCMAXlabel
        '
        Me.RCMAXlabel.AutoSize = True
        Me.RCMAXlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RCMAXlabel.Location = New System.Drawing.Point(505, 125)
        Me.RCMAXlabel.Name = "RCMAXlabel"
        Me.RCMAXlabel.Size = New System.Drawing.Size(51, 17)
        Me.RCMAXlabel.TabIndex = 71
        Me.RCMAXlabel.Text = "(MAX):"
        '
        'RClabel
        '
        Me.RClabel.AutoSize = True
        Me.RClabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RClabel.Location = New System.Drawing.Point(470, 125)
        Me.RClabel.Name = "RClabel"
        Me.RClabel.Size = New System.Drawing.Size(29, 17)
        Me.RClabel.TabIndex = 70
        Me.RClabel.Text = "RC"
        '
        'DragLRvalue
        '
        Me.DragLRvalue.Location = New System.Drawing.Point(661, 41)
        Me.DragLRvalue.Name = "DragLRvalue"
        Me.DragLRvalue.Size = New System.Drawing.Size(86, 17)
        Me.DragLRvalue.TabIndex = 27
        Me.DragLRvalue.Text = "DragLR"
        '
        'DragLRlabel
        '
        Me.DragLRlabel.AutoSize = True
        Me.DragLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DragLRlabel.Location = New System.Drawing.Point(594, 41)
        Me.DragLRlabel.Name = "DragLRlabel"
        Me.DragLRlabel.Size = New System.Drawing.Size(68, 17)
        Me.DragLRlabel.TabIndex = 26
        Me.DragLRlabel.Text = "DragLR:"
        '
        'PFLRvalue
        '
        Me.PFLRvalue.Location = New System.Drawing.Point(661, 24)
        Me.PFLRvalue.Name = "PFLRvalue"
        Me.PFLRvalue.Size = New System.Drawing.Size(86, 17)
        Me.PFLRvalue.TabIndex = 25
        Me.PFLRvalue.Text = "PFLR"
        '
        'PFLRlabel
        '
        Me.PFLRlabel.AutoSize = True
        Me.PFLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PFLRlabel.Location = New System.Drawing.Point(610, 24)
        Me.PFLRlabel.Name = "PFLRlabel"
        Me.PFLRlabel.Size = New System.Drawing.Size(52, 17)
        Me.PFLRlabel.TabIndex = 24
        Me.PFLRlabel.Text = "PFLR:"
        '
        'HLMHRvalue
        '
        Me.HLMHRvalue.Location = New System.Drawing.Point(240, 41)
        Me.HLMHRvalue.Name = "HLMHRvalue"
        Me.HLMHRvalue.Size = New System.Drawing.Size(76, 17)
        Me.HLMHRvalue.TabIndex = 11
        Me.HLMHRvalue.Text = "HLMHR"
        '
        'HLMHRlabel
        '
        Me.HLMHRlabel.AutoSize = True
        Me.HLMHRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HLMHRlabel.Location = New System.Drawing.Point(174, 41)
        Me.HLMHRlabel.Name = "HLMHRlabel"
        Me.HLMHRlabel.Size = New System.Drawing.Size(67, 17)
        Me.HLMHRlabel.TabIndex = 10
        Me.HLMHRlabel.Text = "HLMHR:"
        '
        'CDLRvalue
        '
        Me.CDLRvalue.Location = New System.Drawing.Point(661, 7)
        Me.CDLRvalue.Name = "CDLRvalue"
        Me.CDLRvalue.Size = New System.Drawing.Size(86, 17)
        Me.CDLRvalue.TabIndex = 23
        Me.CDLRvalue.Text = "CDLR"
        '
        'CDLRlabel
        '
        Me.CDLRlabel.AutoSize = True
        Me.CDLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CDLRlabel.Location = New System.Drawing.Point(608, 7)
        Me.CDLRlabel.Name = "CDLRlabel"
        Me.CDLRlabel.Size = New System.Drawing.Size(54, 17)
        Me.CDLRlabel.TabIndex = 22
        Me.CDLRlabel.Text = "CDLR:"
        '
        'QAVLRvalue
        '
        Me.QAVLRvalue.Location = New System.Drawing.Point(392, 41)
        Me.QAVLRvalue.Name = "QAVLRvalue"
        Me.QAVLRvalue.Size = New System.Drawing.Size(76, 17)
        Me.QAVLRvalue.TabIndex = 17
        Me.QAVLRvalue.Text = "QAVLR"
        '
        'QAVLRlabel
        '
        Me.QAVLRlabel.AutoSize = True
        Me.QAVLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAVLRlabel.Location = New System.Drawing.Point(328, 41)
        Me.QAVLRlabel.Name = "QAVLRlabel"
        Me.QAVLRlabel.Size = New System.Drawing.Size(65, 17)
        Me.QAVLRlabel.TabIndex = 16
        Me.QAVLRlabel.Text = "QAVLR:"
        '
        'DQLRvalue
        '
        Me.DQLRvalue.Location = New System.Drawing.Point(240, 24)
        Me.DQLRvalue.Name = "DQLRvalue"
        Me.DQLRvalue.Size = New System.Drawing.Size(74, 17)
        Me.DQLRvalue.TabIndex = 9
        Me.DQLRvalue.Text = "DQLR"
        '
        'DQLRlabel
        '
        Me.DQLRlabel.AutoSize = True
        Me.DQLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DQLRlabel.Location = New System.Drawing.Point(185, 24)
        Me.DQLRlabel.Name = "DQLRlabel"
        Me.DQLRlabel.Size = New System.Drawing.Size(56, 17)
        Me.DQLRlabel.TabIndex = 8
        Me.DQLRlabel.Text = "DQLR:"
        '
        'VZLRvalue
        '
        Me.VZLRvalue.Location = New System.Drawing.Point(526, 24)
        Me.VZLRvalue.Name = "VZLRvalue"
        Me.VZLRvalue.Size = New System.Drawing.Size(76, 17)
        Me.VZLRvalue.TabIndex = 21
        Me.VZLRvalue.Text = "VZLR"
        '
        'VZLRlabel
        '
        Me.VZLRlabel.AutoSize = True
        Me.VZLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VZLRlabel.Location = New System.Drawing.Point(474, 24)
        Me.VZLRlabel.Name = "VZLRlabel"
        Me.VZLRlabel.Size = New System.Drawing.Size(53, 17)
        Me.VZLRlabel.TabIndex = 20
        Me.VZLRlabel.Text = "VZLR:"
        '
        'AZAVLRvalue
        '
        Me.AZAVLRvalue.Location = New System.Drawing.Point(392, 24)
        Me.AZAVLRvalue.Name = "AZAVLRvalue"
        Me.AZAVLRvalue.Size = New System.Drawing.Size(76, 17)
        Me.AZAVLRvalue.TabIndex = 15
        Me.AZAVLRvalue.Text = "AZAVLR"
        '
        'AZAVLRlabel
        '
        Me.AZAVLRlabel.AutoSize = True
        Me.AZAVLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AZAVLRlabel.Location = New System.Drawing.Point(320, 24)
        Me.AZAVLRlabel.Name = "AZAVLRlabel"
        Me.AZAVLRlabel.Size = New System.Drawing.Size(73, 17)
        Me.AZAVLRlabel.TabIndex = 14
        Me.AZAVLRlabel.Text = "AZAVLR:"
        '
        'VYLRvalue
        '
        Me.VYLRvalue.Location = New System.Drawing.Point(526, 7)
        Me.VYLRvalue.Name = "VYLRvalue"
        Me.VYLRvalue.Size = New System.Drawing.Size(76, 17)
        Me.VYLRvalue.TabIndex = 19
        Me.VYLRvalue.Text = "VYLR"
        '
        'VYLRlabel
        '
        Me.VYLRlabel.AutoSize = True
        Me.VYLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VYLRlabel.Location = New System.Drawing.Point(474, 7)
        Me.VYLRlabel.Name = "VYLRlabel"
        Me.VYLRlabel.Size = New System.Drawing.Size(53, 17)
        Me.VYLRlabel.TabIndex = 18
        Me.VYLRlabel.Text = "VYLR:"
        '
        'AYAVLRvalue
        '
        Me.AYAVLRvalue.Location = New System.Drawing.Point(392, 7)
        Me.AYAVLRvalue.Name = "AYAVLRvalue"
        Me.AYAVLRvalue.Size = New System.Drawing.Size(76, 17)
        Me.AYAVLRvalue.TabIndex = 13
        Me.AYAVLRvalue.Text = "AYAVLR"
        '
        'AYAVLRlabel
        '
        Me.AYAVLRlabel.AutoSize = True
        Me.AYAVLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AYAVLRlabel.Location = New System.Drawing.Point(320, 7)
        Me.AYAVLRlabel.Name = "AYAVLRlabel"
        Me.AYAVLRlabel.Size = New System.Drawing.Size(73, 17)
        Me.AYAVLRlabel.TabIndex = 12
        Me.AYAVLRlabel.Text = "AYAVLR:"
        '
        'DXLRvalue
        '
        Me.DXLRvalue.Location = New System.Drawing.Point(240, 7)
        Me.DXLRvalue.Name = "DXLRvalue"
        Me.DXLRvalue.Size = New System.Drawing.Size(74, 17)
        Me.DXLRvalue.TabIndex = 7
        Me.DXLRvalue.Text = "DXLR"
        '
        'DXLRlabel
        '
        Me.DXLRlabel.AutoSize = True
        Me.DXLRlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DXLRlabel.Location = New System.Drawing.Point(187, 7)
        Me.DXLRlabel.Name = "DXLRlabel"
        Me.DXLRlabel.Size = New System.Drawing.Size(54, 17)
        Me.DXLRlabel.TabIndex = 6
        Me.DXLRlabel.Text = "DXLR:"
        '
        'DTvalue
        '
        Me.DTvalue.AutoSize = True
        Me.DTvalue.Location = New System.Drawing.Point(52, 41)
        Me.DTvalue.Name = "DTvalue"
        Me.DTvalue.Size = New System.Drawing.Size(56, 17)
        Me.DTvalue.TabIndex = 5
        Me.DTvalue.Text = "0:00:00"
        '
        'DTlabel
        '
        Me.DTlabel.AutoSize = True
        Me.DTlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DTlabel.Location = New System.Drawing.Point(19, 41)
        Me.DTlabel.Name = "DTlabel"
        Me.DTlabel.Size = New System.Drawing.Size(34, 17)
        Me.DTlabel.TabIndex = 4
        Me.DTlabel.Text = "DT:"
        '
        'Tvalue
        '
        Me.Tvalue.AutoSize = True
        Me.Tvalue.Location = New System.Drawing.Point(52, 24)
        Me.Tvalue.Name = "Tvalue"
        Me.Tvalue.Size = New System.Drawing.Size(56, 17)
        Me.Tvalue.TabIndex = 3
        Me.Tvalue.Text = "0:00:00"
        '
        'Tlabel
        '
        Me.Tlabel.AutoSize = True
        Me.Tlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Tlabel.Location = New System.Drawing.Point(30, 24)
        Me.Tlabel.Name = "Tlabel"
        Me.Tlabel.Size = New System.Drawing.Size(23, 17)
        Me.Tlabel.TabIndex = 2
        Me.Tlabel.Text = "T:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(10, 403)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(17, 17)
        Me.Label9.TabIndex = 66
        Me.Label9.Text = "9"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(10, 380)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(17, 17)
        Me.Label8.TabIndex = 65
        Me.Label8.Text = "8"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(10, 357)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(17, 17)
        Me.Label7.TabIndex = 64
        Me.Label7.Text = "7"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(10, 334)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(17, 17)
        Me.Label6.TabIndex = 63
        Me.Label6.Text = "6"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(10, 312)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(17, 17)
        Me.Label5.TabIndex = 62
        Me.Label5.Text = "5"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(10, 238)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(17, 17)
        Me.Label4.TabIndex = 59
        Me.Label4.Text = "4"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(10, 216)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(17, 17)
        Me.Label3.TabIndex = 58
        Me.Label3.Text = "3"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(10, 193)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(17, 17)
        Me.Label2.TabIndex = 57
        Me.Label2.Text = "2"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(10, 170)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(17, 17)
        Me.Label1.TabIndex = 56
        Me.Label1.Text = "1"
        '
        'MomentumLabel
        '
        Me.MomentumLabel.AutoSize = True
        Me.MomentumLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MomentumLabel.Location = New System.Drawing.Point(25, 268)
        Me.MomentumLabel.Name = "MomentumLabel"
        Me.MomentumLabel.Size = New System.Drawing.Size(209, 17)
        Me.MomentumLabel.TabIndex = 60
        Me.MomentumLabel.Text = "Conservation of Momentum:"
        '
        'MomentumGridView
        '
        Me.MomentumGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.MomentumGridView.Location = New System.Drawing.Point(28, 288)
        Me.MomentumGridView.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.MomentumGridView.Name = "MomentumGridView"
        Me.MomentumGridView.Size = New System.Drawing.Size(709, 133)
        Me.MomentumGridView.TabIndex = 61
        '
        'MassLabel
        '
        Me.MassLabel.AutoSize = True
        Me.MassLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MassLabel.Location = New System.Drawing.Point(25, 125)
        Me.MassLabel.Name = "MassLabel"
        Me.MassLabel.Size = New System.Drawing.Size(169, 17)
        Me.MassLabel.TabIndex = 54
        Me.MassLabel.Text = "Conservation of Mass:"
        '
        'MassGridView
        '
        Me.MassGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.MassGridView.Location = New System.Drawing.Point(28, 145)
        Me.MassGridView.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.MassGridView.Name = "MassGridView"
        Me.MassGridView.Size = New System.Drawing.Size(709, 111)
        Me.MassGridView.TabIndex = 55
        '
        'CellTypeValue
        '
        Me.CellTypeValue.Location = New System.Drawing.Point(52, 7)
        Me.CellTypeValue.Name = "CellTypeValue"
        Me.CellTypeValue.Size = New System.Drawing.Size(119, 17)
        Me.CellTypeValue.TabIndex = 1
        Me.CellTypeValue.Text = "PenulltimateCell"
        '
        'TypeLabel
        '
        Me.TypeLabel.AutoSize = True
        Me.TypeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TypeLabel.Location = New System.Drawing.Point(5, 7)
        Me.TypeLabel.Name = "TypeLabel"
        Me.TypeLabel.Size = New System.Drawing.Size(49, 17)
        Me.TypeLabel.TabIndex = 0
        Me.TypeLabel.Text = "Type:"
        '
        'CellViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1227, 488)
        Me.Controls.Add(Me.CellViewerPanel)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.ToolStrip)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.Name = "CellViewer"
        Me.Text = "SRFR Cell Viewer"
        Me.ToolStrip.ResumeLayout(False)
        Me.ToolStrip.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.CellViewerPanel.ResumeLayout(False)
        Me.CellViewerPanel.PerformLayout()
        CType(Me.NodeGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MomentumGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MassGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents CellViewerPanel As System.Windows.Forms.Panel
    Friend WithEvents CellTypeValue As System.Windows.Forms.Label
    Friend WithEvents TypeLabel As System.Windows.Forms.Label
    Friend WithEvents MassLabel As System.Windows.Forms.Label
    Friend WithEvents MassGridView As System.Windows.Forms.DataGridView
    Friend WithEvents MomentumLabel As System.Windows.Forms.Label
    Friend WithEvents MomentumGridView As System.Windows.Forms.DataGridView
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents DTvalue As System.Windows.Forms.Label
    Friend WithEvents DTlabel As System.Windows.Forms.Label
    Friend WithEvents Tvalue As System.Windows.Forms.Label
    Friend WithEvents Tlabel As System.Windows.Forms.Label
    Friend WithEvents DXLRvalue As System.Windows.Forms.Label
    Friend WithEvents DXLRlabel As System.Windows.Forms.Label
    Friend WithEvents AYAVLRvalue As System.Windows.Forms.Label
    Friend WithEvents AYAVLRlabel As System.Windows.Forms.Label
    Friend WithEvents VZLRvalue As System.Windows.Forms.Label
    Friend WithEvents VZLRlabel As System.Windows.Forms.Label
    Friend WithEvents AZAVLRvalue As System.Windows.Forms.Label
    Friend WithEvents AZAVLRlabel As System.Windows.Forms.Label
    Friend WithEvents VYLRvalue As System.Windows.Forms.Label
    Friend WithEvents VYLRlabel As System.Windows.Forms.Label
    Friend WithEvents PFLRvalue As System.Windows.Forms.Label
    Friend WithEvents PFLRlabel As System.Windows.Forms.Label
    Friend WithEvents HLMHRvalue As System.Windows.Forms.Label
    Friend WithEvents HLMHRlabel As System.Windows.Forms.Label
    Friend WithEvents CDLRvalue As System.Windows.Forms.Label
    Friend WithEvents CDLRlabel As System.Windows.Forms.Label
    Friend WithEvents QAVLRvalue As System.Windows.Forms.Label
    Friend WithEvents QAVLRlabel As System.Windows.Forms.Label
    Friend WithEvents DQLRvalue As System.Windows.Forms.Label
    Friend WithEvents DQLRlabel As System.Windows.Forms.Label
    Friend WithEvents DragLRvalue As System.Windows.Forms.Label
    Friend WithEvents DragLRlabel As System.Windows.Forms.Label
    Friend WithEvents RClabel As System.Windows.Forms.Label
    Friend WithEvents RMMAXvalue As System.Windows.Forms.Label
    Friend WithEvents RMvalue As System.Windows.Forms.Label
    Friend WithEvents RMMAXlabel As System.Windows.Forms.Label
    Friend WithEvents RMlabel As System.Windows.Forms.Label
    Friend WithEvents RCMAXvalue As System.Windows.Forms.Label
    Friend WithEvents RCvalue As System.Windows.Forms.Label
    Friend WithEvents RCMAXlabel As System.Windows.Forms.Label
    Friend WithEvents NodeLabel As System.Windows.Forms.Label
    Friend WithEvents NodeGridView As System.Windows.Forms.DataGridView
    Friend WithEvents FIAZLvalue As System.Windows.Forms.Label
    Friend WithEvents FIAZLlabel As System.Windows.Forms.Label
    Friend WithEvents FIAYLvalue As System.Windows.Forms.Label
    Friend WithEvents FIAYLlabel As System.Windows.Forms.Label
    Friend WithEvents THETAvalue As System.Windows.Forms.Label
    Friend WithEvents THETAlabel As System.Windows.Forms.Label
    Friend WithEvents StatusStripErrCode As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStripErrMsg As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStripMsg As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents PrevCellButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents NextCellButton As System.Windows.Forms.ToolStripButton

End Class
