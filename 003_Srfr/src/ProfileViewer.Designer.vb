<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProfileViewer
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
        Me.MenuStrip = New System.Windows.Forms.MenuStrip
        Me.FileItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FileExitItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EditItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EditCopyDataItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EditCopyAllDataItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EditCopyBitmapItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StatusStrip = New System.Windows.Forms.StatusStrip
        Me.InstructionsPanel = New System.Windows.Forms.Panel
        Me.ControlInstructions = New System.Windows.Forms.Label
        Me.ProfileTitle = New System.Windows.Forms.Label
        Me.ControlPanel = New System.Windows.Forms.Panel
        Me.Times = New System.Windows.Forms.ComboBox
        Me.AtLabel = New System.Windows.Forms.Label
        Me.NodeProperties = New System.Windows.Forms.ComboBox
        Me.ProfileLabel = New System.Windows.Forms.Label
        Me.GraphPanel = New System.Windows.Forms.Panel
        Me.GraphicsFrame = New System.Windows.Forms.PictureBox
        Me.ProfileContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CopyDataItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyBitmapItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StatusLabel = New System.Windows.Forms.ToolStripStatusLabel
        Me.MenuStrip.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.InstructionsPanel.SuspendLayout()
        Me.ControlPanel.SuspendLayout()
        Me.GraphPanel.SuspendLayout()
        CType(Me.GraphicsFrame, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ProfileContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileItem, Me.EditItem})
        Me.MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Size = New System.Drawing.Size(632, 24)
        Me.MenuStrip.TabIndex = 0
        Me.MenuStrip.Text = "MenuStrip"
        '
        'FileItem
        '
        Me.FileItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileExitItem})
        Me.FileItem.Name = "FileItem"
        Me.FileItem.Size = New System.Drawing.Size(40, 20)
        Me.FileItem.Text = "&File"
        '
        'FileExitItem
        '
        Me.FileExitItem.Name = "FileExitItem"
        Me.FileExitItem.Size = New System.Drawing.Size(109, 22)
        Me.FileExitItem.Text = "E&xit"
        '
        'EditItem
        '
        Me.EditItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EditCopyDataItem, Me.EditCopyAllDataItem, Me.EditCopyBitmapItem})
        Me.EditItem.Name = "EditItem"
        Me.EditItem.Size = New System.Drawing.Size(41, 20)
        Me.EditItem.Text = "&Edit"
        '
        'EditCopyDataItem
        '
        Me.EditCopyDataItem.Name = "EditCopyDataItem"
        Me.EditCopyDataItem.Size = New System.Drawing.Size(253, 22)
        Me.EditCopyDataItem.Text = "Copy &Data for Selected Time"
        '
        'EditCopyAllDataItem
        '
        Me.EditCopyAllDataItem.Name = "EditCopyAllDataItem"
        Me.EditCopyAllDataItem.Size = New System.Drawing.Size(253, 22)
        Me.EditCopyAllDataItem.Text = "Copy Data for &All Times"
        '
        'EditCopyBitmapItem
        '
        Me.EditCopyBitmapItem.Name = "EditCopyBitmapItem"
        Me.EditCopyBitmapItem.Size = New System.Drawing.Size(253, 22)
        Me.EditCopyBitmapItem.Text = "Copy &Bitmap"
        '
        'StatusStrip
        '
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusLabel})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 351)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(632, 22)
        Me.StatusStrip.TabIndex = 1
        '
        'InstructionsPanel
        '
        Me.InstructionsPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.InstructionsPanel.Controls.Add(Me.ControlInstructions)
        Me.InstructionsPanel.Controls.Add(Me.ProfileTitle)
        Me.InstructionsPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.InstructionsPanel.Location = New System.Drawing.Point(0, 24)
        Me.InstructionsPanel.Name = "InstructionsPanel"
        Me.InstructionsPanel.Size = New System.Drawing.Size(632, 50)
        Me.InstructionsPanel.TabIndex = 2
        '
        'ControlInstructions
        '
        Me.ControlInstructions.Dock = System.Windows.Forms.DockStyle.Top
        Me.ControlInstructions.Location = New System.Drawing.Point(0, 17)
        Me.ControlInstructions.Name = "ControlInstructions"
        Me.ControlInstructions.Size = New System.Drawing.Size(630, 27)
        Me.ControlInstructions.TabIndex = 1
        Me.ControlInstructions.Text = "Select a Node Property and Time from the lists below."
        Me.ControlInstructions.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ProfileTitle
        '
        Me.ProfileTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.ProfileTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProfileTitle.Location = New System.Drawing.Point(0, 0)
        Me.ProfileTitle.Name = "ProfileTitle"
        Me.ProfileTitle.Size = New System.Drawing.Size(630, 17)
        Me.ProfileTitle.TabIndex = 0
        Me.ProfileTitle.Text = "Profile of a Node Property at a Time vs. Distance"
        Me.ProfileTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ControlPanel
        '
        Me.ControlPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ControlPanel.Controls.Add(Me.Times)
        Me.ControlPanel.Controls.Add(Me.AtLabel)
        Me.ControlPanel.Controls.Add(Me.NodeProperties)
        Me.ControlPanel.Controls.Add(Me.ProfileLabel)
        Me.ControlPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ControlPanel.Location = New System.Drawing.Point(0, 74)
        Me.ControlPanel.Name = "ControlPanel"
        Me.ControlPanel.Size = New System.Drawing.Size(632, 37)
        Me.ControlPanel.TabIndex = 3
        '
        'Times
        '
        Me.Times.FormattingEnabled = True
        Me.Times.Location = New System.Drawing.Point(359, 8)
        Me.Times.Name = "Times"
        Me.Times.Size = New System.Drawing.Size(121, 24)
        Me.Times.TabIndex = 3
        '
        'AtLabel
        '
        Me.AtLabel.AutoSize = True
        Me.AtLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AtLabel.Location = New System.Drawing.Point(286, 7)
        Me.AtLabel.Name = "AtLabel"
        Me.AtLabel.Size = New System.Drawing.Size(67, 17)
        Me.AtLabel.TabIndex = 2
        Me.AtLabel.Text = "at Time "
        Me.AtLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'NodeProperties
        '
        Me.NodeProperties.FormattingEnabled = True
        Me.NodeProperties.Location = New System.Drawing.Point(147, 5)
        Me.NodeProperties.Name = "NodeProperties"
        Me.NodeProperties.Size = New System.Drawing.Size(133, 24)
        Me.NodeProperties.TabIndex = 1
        '
        'ProfileLabel
        '
        Me.ProfileLabel.AutoSize = True
        Me.ProfileLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProfileLabel.Location = New System.Drawing.Point(4, 7)
        Me.ProfileLabel.Name = "ProfileLabel"
        Me.ProfileLabel.Size = New System.Drawing.Size(137, 17)
        Me.ProfileLabel.TabIndex = 0
        Me.ProfileLabel.Text = "Display Profile of "
        Me.ProfileLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GraphPanel
        '
        Me.GraphPanel.Controls.Add(Me.GraphicsFrame)
        Me.GraphPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GraphPanel.Location = New System.Drawing.Point(0, 111)
        Me.GraphPanel.Name = "GraphPanel"
        Me.GraphPanel.Size = New System.Drawing.Size(632, 240)
        Me.GraphPanel.TabIndex = 4
        '
        'GraphicsFrame
        '
        Me.GraphicsFrame.BackColor = System.Drawing.SystemColors.Window
        Me.GraphicsFrame.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GraphicsFrame.Location = New System.Drawing.Point(0, 0)
        Me.GraphicsFrame.Name = "GraphicsFrame"
        Me.GraphicsFrame.Size = New System.Drawing.Size(632, 240)
        Me.GraphicsFrame.TabIndex = 0
        Me.GraphicsFrame.TabStop = False
        '
        'ProfileContextMenu
        '
        Me.ProfileContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyDataItem, Me.CopyBitmapItem})
        Me.ProfileContextMenu.Name = "ContextMenuStrip"
        Me.ProfileContextMenu.Size = New System.Drawing.Size(158, 48)
        '
        'CopyDataItem
        '
        Me.CopyDataItem.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.CopyDataItem.Name = "CopyDataItem"
        Me.CopyDataItem.Size = New System.Drawing.Size(157, 22)
        Me.CopyDataItem.Text = "Copy Data"
        '
        'CopyBitmapItem
        '
        Me.CopyBitmapItem.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.CopyBitmapItem.Name = "CopyBitmapItem"
        Me.CopyBitmapItem.Size = New System.Drawing.Size(157, 22)
        Me.CopyBitmapItem.Text = "Copy &Bitmap"
        '
        'StatusLabel
        '
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(0, 17)
        '
        'ProfileViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(632, 373)
        Me.Controls.Add(Me.GraphPanel)
        Me.Controls.Add(Me.ControlPanel)
        Me.Controls.Add(Me.InstructionsPanel)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.MenuStrip)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainMenuStrip = Me.MenuStrip
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "ProfileViewer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SRFR Profile Viewer"
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.InstructionsPanel.ResumeLayout(False)
        Me.ControlPanel.ResumeLayout(False)
        Me.ControlPanel.PerformLayout()
        Me.GraphPanel.ResumeLayout(False)
        CType(Me.GraphicsFrame, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ProfileContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents InstructionsPanel As System.Windows.Forms.Panel
    Friend WithEvents ControlPanel As System.Windows.Forms.Panel
    Friend WithEvents GraphPanel As System.Windows.Forms.Panel
    Friend WithEvents ProfileTitle As System.Windows.Forms.Label
    Friend WithEvents ControlInstructions As System.Windows.Forms.Label
    Friend WithEvents ProfileLabel As System.Windows.Forms.Label
    Friend WithEvents Times As System.Windows.Forms.ComboBox
    Friend WithEvents AtLabel As System.Windows.Forms.Label
    Friend WithEvents NodeProperties As System.Windows.Forms.ComboBox
    Friend WithEvents GraphicsFrame As System.Windows.Forms.PictureBox
    Friend WithEvents ProfileContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CopyDataItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileExitItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditCopyDataItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditCopyBitmapItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyBitmapItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditCopyAllDataItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusLabel As System.Windows.Forms.ToolStripStatusLabel

End Class
