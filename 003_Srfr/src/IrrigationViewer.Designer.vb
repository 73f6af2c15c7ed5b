<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IrrigationViewer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(IrrigationViewer))
        Me.MenuStrip = New System.Windows.Forms.MenuStrip
        Me.FileMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.FileExitItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewInputsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AnimationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewHydrographItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewProfileItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DebugMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.DebugBreakpointToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStrip = New System.Windows.Forms.ToolStrip
        Me.ToolTipsButton = New System.Windows.Forms.ToolStripButton
        Me.PelroliaLabel = New System.Windows.Forms.ToolStripLabel
        Me.StatusStrip = New System.Windows.Forms.StatusStrip
        Me.VolumeValues = New System.Windows.Forms.ToolStripStatusLabel
        Me.IrrigationPanel = New System.Windows.Forms.Panel
        Me.GraphicsFrame = New System.Windows.Forms.PictureBox
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ViewerContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ViewHydrographContextItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewProfileContextItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewStreamContextMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewCellContextItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyStreamDataItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyStreamCellFvaluesItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyStreamCellEquationValuesItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyTimestepDataItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyTimestepCellEquationValuesItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuStrip.SuspendLayout()
        Me.ToolStrip.SuspendLayout()
        Me.StatusStrip.SuspendLayout()
        Me.IrrigationPanel.SuspendLayout()
        CType(Me.GraphicsFrame, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ViewerContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenu, Me.ViewMenu, Me.DebugMenu})
        Me.MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Size = New System.Drawing.Size(592, 24)
        Me.MenuStrip.TabIndex = 0
        Me.MenuStrip.Text = "MenuStrip"
        '
        'FileMenu
        '
        Me.FileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileExitItem})
        Me.FileMenu.Name = "FileMenu"
        Me.FileMenu.Size = New System.Drawing.Size(42, 20)
        Me.FileMenu.Text = "&File"
        '
        'FileExitItem
        '
        Me.FileExitItem.Name = "FileExitItem"
        Me.FileExitItem.Size = New System.Drawing.Size(152, 22)
        Me.FileExitItem.Text = "E&xit"
        '
        'ViewMenu
        '
        Me.ViewMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ViewInputsToolStripMenuItem, Me.AnimationToolStripMenuItem, Me.ViewHydrographItem, Me.ViewProfileItem})
        Me.ViewMenu.Name = "ViewMenu"
        Me.ViewMenu.Size = New System.Drawing.Size(49, 20)
        Me.ViewMenu.Text = "&View"
        '
        'ViewInputsToolStripMenuItem
        '
        Me.ViewInputsToolStripMenuItem.Name = "ViewInputsToolStripMenuItem"
        Me.ViewInputsToolStripMenuItem.Size = New System.Drawing.Size(161, 22)
        Me.ViewInputsToolStripMenuItem.Text = "&Inputs..."
        '
        'AnimationToolStripMenuItem
        '
        Me.AnimationToolStripMenuItem.Name = "AnimationToolStripMenuItem"
        Me.AnimationToolStripMenuItem.Size = New System.Drawing.Size(161, 22)
        Me.AnimationToolStripMenuItem.Text = "&Animation..."
        '
        'ViewHydrographItem
        '
        Me.ViewHydrographItem.Name = "ViewHydrographItem"
        Me.ViewHydrographItem.Size = New System.Drawing.Size(161, 22)
        Me.ViewHydrographItem.Text = "&Hydrograph..."
        '
        'ViewProfileItem
        '
        Me.ViewProfileItem.Name = "ViewProfileItem"
        Me.ViewProfileItem.Size = New System.Drawing.Size(161, 22)
        Me.ViewProfileItem.Text = "&Profile..."
        '
        'DebugMenu
        '
        Me.DebugMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DebugBreakpointToolStripMenuItem})
        Me.DebugMenu.Name = "DebugMenu"
        Me.DebugMenu.Size = New System.Drawing.Size(61, 20)
        Me.DebugMenu.Text = "&Debug"
        '
        'DebugBreakpointToolStripMenuItem
        '
        Me.DebugBreakpointToolStripMenuItem.Name = "DebugBreakpointToolStripMenuItem"
        Me.DebugBreakpointToolStripMenuItem.Size = New System.Drawing.Size(154, 22)
        Me.DebugBreakpointToolStripMenuItem.Text = "&Breakpoint..."
        '
        'ToolStrip
        '
        Me.ToolStrip.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolTipsButton, Me.PelroliaLabel})
        Me.ToolStrip.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip.Name = "ToolStrip"
        Me.ToolStrip.Size = New System.Drawing.Size(592, 25)
        Me.ToolStrip.TabIndex = 1
        Me.ToolStrip.Text = "ToolStrip"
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
        'PelroliaLabel
        '
        Me.PelroliaLabel.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.PelroliaLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PelroliaLabel.Name = "PelroliaLabel"
        Me.PelroliaLabel.Size = New System.Drawing.Size(156, 22)
        Me.PelroliaLabel.Text = "PELROLIA / Field Lab / CYRARA"
        '
        'StatusStrip
        '
        Me.StatusStrip.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.VolumeValues})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 621)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(592, 22)
        Me.StatusStrip.TabIndex = 2
        Me.StatusStrip.Text = "StatusStrip"
        '
        'VolumeValues
        '
        Me.VolumeValues.Name = "VolumeValues"
        Me.VolumeValues.Size = New System.Drawing.Size(0, 17)
        '
        'IrrigationPanel
        '
        Me.IrrigationPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.IrrigationPanel.Controls.Add(Me.GraphicsFrame)
        Me.IrrigationPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.IrrigationPanel.Location = New System.Drawing.Point(0, 49)
        Me.IrrigationPanel.Name = "IrrigationPanel"
        Me.IrrigationPanel.Size = New System.Drawing.Size(592, 572)
        Me.IrrigationPanel.TabIndex = 3
        '
        'GraphicsFrame
        '
        Me.GraphicsFrame.Location = New System.Drawing.Point(17, 21)
        Me.GraphicsFrame.Name = "GraphicsFrame"
        Me.GraphicsFrame.Size = New System.Drawing.Size(560, 560)
        Me.GraphicsFrame.TabIndex = 0
        Me.GraphicsFrame.TabStop = False
        '
        'ViewerContextMenu
        '
        Me.ViewerContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ViewHydrographContextItem, Me.ViewProfileContextItem, Me.ViewStreamContextMenuItem, Me.ViewCellContextItem, Me.CopyStreamDataItem, Me.CopyTimestepDataItem})
        Me.ViewerContextMenu.Name = "TimestepContextMenu"
        Me.ViewerContextMenu.Size = New System.Drawing.Size(183, 136)
        '
        'ViewHydrographContextItem
        '
        Me.ViewHydrographContextItem.Name = "ViewHydrographContextItem"
        Me.ViewHydrographContextItem.Size = New System.Drawing.Size(182, 22)
        Me.ViewHydrographContextItem.Text = "View Hydrograph ..."
        '
        'ViewProfileContextItem
        '
        Me.ViewProfileContextItem.Name = "ViewProfileContextItem"
        Me.ViewProfileContextItem.Size = New System.Drawing.Size(182, 22)
        Me.ViewProfileContextItem.Text = "View Profile ..."
        '
        'ViewStreamContextMenuItem
        '
        Me.ViewStreamContextMenuItem.Name = "ViewStreamContextMenuItem"
        Me.ViewStreamContextMenuItem.Size = New System.Drawing.Size(182, 22)
        Me.ViewStreamContextMenuItem.Text = "View Stream ..."
        '
        'ViewCellContextItem
        '
        Me.ViewCellContextItem.Name = "ViewCellContextItem"
        Me.ViewCellContextItem.Size = New System.Drawing.Size(182, 22)
        Me.ViewCellContextItem.Text = "View Cell ..."
        '
        'CopyStreamDataItem
        '
        Me.CopyStreamDataItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyStreamCellFvaluesItem, Me.CopyStreamCellEquationValuesItem})
        Me.CopyStreamDataItem.Name = "CopyStreamDataItem"
        Me.CopyStreamDataItem.Size = New System.Drawing.Size(182, 22)
        Me.CopyStreamDataItem.Text = "Copy Stream Data"
        '
        'CopyStreamCellFvaluesItem
        '
        Me.CopyStreamCellFvaluesItem.Name = "CopyStreamCellFvaluesItem"
        Me.CopyStreamCellFvaluesItem.Size = New System.Drawing.Size(196, 22)
        Me.CopyStreamCellFvaluesItem.Text = "Cell F(.) Values ..."
        '
        'CopyStreamCellEquationValuesItem
        '
        Me.CopyStreamCellEquationValuesItem.Name = "CopyStreamCellEquationValuesItem"
        Me.CopyStreamCellEquationValuesItem.Size = New System.Drawing.Size(196, 22)
        Me.CopyStreamCellEquationValuesItem.Text = "Cell Equation Values ..."
        '
        'CopyTimestepDataItem
        '
        Me.CopyTimestepDataItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyTimestepCellEquationValuesItem})
        Me.CopyTimestepDataItem.Name = "CopyTimestepDataItem"
        Me.CopyTimestepDataItem.Size = New System.Drawing.Size(182, 22)
        Me.CopyTimestepDataItem.Text = "Copy Timestep Data"
        '
        'CopyTimestepCellEquationValuesItem
        '
        Me.CopyTimestepCellEquationValuesItem.Name = "CopyTimestepCellEquationValuesItem"
        Me.CopyTimestepCellEquationValuesItem.Size = New System.Drawing.Size(196, 22)
        Me.CopyTimestepCellEquationValuesItem.Text = "Cell Equation Values ..."
        '
        'IrrigationViewer
        '
        Me.AccessibleName = "SRFR Diagnostics Irrigation Viewer"
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(592, 643)
        Me.Controls.Add(Me.IrrigationPanel)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.ToolStrip)
        Me.Controls.Add(Me.MenuStrip)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainMenuStrip = Me.MenuStrip
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimumSize = New System.Drawing.Size(600, 400)
        Me.Name = "IrrigationViewer"
        Me.Text = "SRFR Diagnostics Irrigation Viewer"
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.ToolStrip.ResumeLayout(False)
        Me.ToolStrip.PerformLayout()
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.IrrigationPanel.ResumeLayout(False)
        CType(Me.GraphicsFrame, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ViewerContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents FileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents IrrigationPanel As System.Windows.Forms.Panel
    Friend WithEvents GraphicsFrame As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents ToolTipsButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ViewerContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents VolumeValues As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ViewMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewInputsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DebugMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DebugBreakpointToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AnimationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewHydrographContextItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewProfileContextItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewStreamContextMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewCellContextItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewHydrographItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewProfileItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyStreamDataItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyTimestepDataItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyStreamCellFvaluesItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyStreamCellEquationValuesItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyTimestepCellEquationValuesItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PelroliaLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents FileExitItem As System.Windows.Forms.ToolStripMenuItem
End Class
