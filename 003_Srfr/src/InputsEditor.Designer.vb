<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InputsEditor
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
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.CrossSectionGridView = New System.Windows.Forms.DataGridView
        Me.CrossSectionLabel = New System.Windows.Forms.Label
        Me.InfiltrationGridView = New System.Windows.Forms.DataGridView
        Me.InfiltrationLabel = New System.Windows.Forms.Label
        Me.RoughnessGridView = New System.Windows.Forms.DataGridView
        Me.RoughnessLabel = New System.Windows.Forms.Label
        Me.VariationsGridView = New System.Windows.Forms.DataGridView
        Me.VariationsLabel = New System.Windows.Forms.Label
        Me.MenuStrip1.SuspendLayout()
        CType(Me.CrossSectionGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.InfiltrationGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RoughnessGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VariationsGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Padding = New System.Windows.Forms.Padding(8, 2, 0, 2)
        Me.MenuStrip1.Size = New System.Drawing.Size(1592, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.ExitToolStripMenuItem.Text = "E&xit"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(1592, 25)
        Me.ToolStrip1.TabIndex = 1
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 751)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Padding = New System.Windows.Forms.Padding(1, 0, 19, 0)
        Me.StatusStrip1.Size = New System.Drawing.Size(1592, 22)
        Me.StatusStrip1.TabIndex = 2
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'CrossSectionGridView
        '
        Me.CrossSectionGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.CrossSectionGridView.Location = New System.Drawing.Point(10, 75)
        Me.CrossSectionGridView.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.CrossSectionGridView.Name = "CrossSectionGridView"
        Me.CrossSectionGridView.Size = New System.Drawing.Size(520, 400)
        Me.CrossSectionGridView.TabIndex = 2
        '
        'CrossSectionLabel
        '
        Me.CrossSectionLabel.AutoSize = True
        Me.CrossSectionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CrossSectionLabel.Location = New System.Drawing.Point(7, 55)
        Me.CrossSectionLabel.Name = "CrossSectionLabel"
        Me.CrossSectionLabel.Size = New System.Drawing.Size(108, 17)
        Me.CrossSectionLabel.TabIndex = 1
        Me.CrossSectionLabel.Text = "Cross Section"
        '
        'InfiltrationGridView
        '
        Me.InfiltrationGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.InfiltrationGridView.Location = New System.Drawing.Point(536, 75)
        Me.InfiltrationGridView.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.InfiltrationGridView.Name = "InfiltrationGridView"
        Me.InfiltrationGridView.Size = New System.Drawing.Size(520, 400)
        Me.InfiltrationGridView.TabIndex = 4
        '
        'InfiltrationLabel
        '
        Me.InfiltrationLabel.AutoSize = True
        Me.InfiltrationLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InfiltrationLabel.Location = New System.Drawing.Point(533, 55)
        Me.InfiltrationLabel.Name = "InfiltrationLabel"
        Me.InfiltrationLabel.Size = New System.Drawing.Size(81, 17)
        Me.InfiltrationLabel.TabIndex = 3
        Me.InfiltrationLabel.Text = "Infiltration"
        '
        'RoughnessGridView
        '
        Me.RoughnessGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.RoughnessGridView.Location = New System.Drawing.Point(1062, 75)
        Me.RoughnessGridView.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.RoughnessGridView.Name = "RoughnessGridView"
        Me.RoughnessGridView.Size = New System.Drawing.Size(520, 400)
        Me.RoughnessGridView.TabIndex = 6
        '
        'RoughnessLabel
        '
        Me.RoughnessLabel.AutoSize = True
        Me.RoughnessLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RoughnessLabel.Location = New System.Drawing.Point(1059, 55)
        Me.RoughnessLabel.Name = "RoughnessLabel"
        Me.RoughnessLabel.Size = New System.Drawing.Size(89, 17)
        Me.RoughnessLabel.TabIndex = 5
        Me.RoughnessLabel.Text = "Roughness"
        '
        'VariationsGridView
        '
        Me.VariationsGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.VariationsGridView.Location = New System.Drawing.Point(12, 508)
        Me.VariationsGridView.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.VariationsGridView.Name = "VariationsGridView"
        Me.VariationsGridView.Size = New System.Drawing.Size(1570, 228)
        Me.VariationsGridView.TabIndex = 8
        '
        'VariationsLabel
        '
        Me.VariationsLabel.AutoSize = True
        Me.VariationsLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VariationsLabel.Location = New System.Drawing.Point(9, 488)
        Me.VariationsLabel.Name = "VariationsLabel"
        Me.VariationsLabel.Size = New System.Drawing.Size(81, 17)
        Me.VariationsLabel.TabIndex = 7
        Me.VariationsLabel.Text = "Variations"
        '
        'InputsEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1592, 773)
        Me.Controls.Add(Me.VariationsGridView)
        Me.Controls.Add(Me.VariationsLabel)
        Me.Controls.Add(Me.RoughnessGridView)
        Me.Controls.Add(Me.RoughnessLabel)
        Me.Controls.Add(Me.InfiltrationGridView)
        Me.Controls.Add(Me.InfiltrationLabel)
        Me.Controls.Add(Me.CrossSectionGridView)
        Me.Controls.Add(Me.CrossSectionLabel)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimumSize = New System.Drawing.Size(1600, 800)
        Me.Name = "InputsEditor"
        Me.Text = "SRFR Inputs Viewer"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.CrossSectionGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.InfiltrationGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RoughnessGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VariationsGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents CrossSectionGridView As System.Windows.Forms.DataGridView
    Friend WithEvents CrossSectionLabel As System.Windows.Forms.Label
    Friend WithEvents InfiltrationGridView As System.Windows.Forms.DataGridView
    Friend WithEvents InfiltrationLabel As System.Windows.Forms.Label
    Friend WithEvents RoughnessGridView As System.Windows.Forms.DataGridView
    Friend WithEvents RoughnessLabel As System.Windows.Forms.Label
    Friend WithEvents VariationsGridView As System.Windows.Forms.DataGridView
    Friend WithEvents VariationsLabel As System.Windows.Forms.Label

End Class
