<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ScriptRecorder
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
        Me.MenuStrip = New System.Windows.Forms.MenuStrip
        Me.FileMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.FileNewItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FileOpenItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FileSaveItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FileSaveAsItem = New System.Windows.Forms.ToolStripMenuItem
        Me.FileExitItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ScriptingMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.ScriptRecordStopItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ScriptPlayItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ScriptingSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ScriptLoadMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.ScriptingSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ViewCommandLanguageItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewQueryLanguageItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StatusStrip = New System.Windows.Forms.StatusStrip
        Me.Script = New System.Windows.Forms.RichTextBox
        Me.HelpMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.CommandLineScriptsItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip
        '
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenu, Me.ScriptingMenu, Me.HelpMenu})
        Me.MenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Padding = New System.Windows.Forms.Padding(8, 2, 0, 2)
        Me.MenuStrip.Size = New System.Drawing.Size(592, 24)
        Me.MenuStrip.TabIndex = 0
        Me.MenuStrip.Text = "MenuStrip"
        '
        'FileMenu
        '
        Me.FileMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileNewItem, Me.FileOpenItem, Me.FileSaveItem, Me.FileSaveAsItem, Me.FileExitItem})
        Me.FileMenu.Name = "FileMenu"
        Me.FileMenu.Size = New System.Drawing.Size(35, 20)
        Me.FileMenu.Text = "&File"
        '
        'FileNewItem
        '
        Me.FileNewItem.Name = "FileNewItem"
        Me.FileNewItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.FileNewItem.Size = New System.Drawing.Size(166, 22)
        Me.FileNewItem.Text = "&New"
        '
        'FileOpenItem
        '
        Me.FileOpenItem.Name = "FileOpenItem"
        Me.FileOpenItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.FileOpenItem.Size = New System.Drawing.Size(166, 22)
        Me.FileOpenItem.Text = "&Open ..."
        '
        'FileSaveItem
        '
        Me.FileSaveItem.Name = "FileSaveItem"
        Me.FileSaveItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.FileSaveItem.Size = New System.Drawing.Size(166, 22)
        Me.FileSaveItem.Text = "&Save"
        '
        'FileSaveAsItem
        '
        Me.FileSaveAsItem.Name = "FileSaveAsItem"
        Me.FileSaveAsItem.Size = New System.Drawing.Size(166, 22)
        Me.FileSaveAsItem.Text = "Save &As ..."
        '
        'FileExitItem
        '
        Me.FileExitItem.Name = "FileExitItem"
        Me.FileExitItem.Size = New System.Drawing.Size(166, 22)
        Me.FileExitItem.Text = "E&xit"
        '
        'ScriptingMenu
        '
        Me.ScriptingMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ScriptRecordStopItem, Me.ScriptPlayItem, Me.ScriptingSeparator1, Me.ScriptLoadMenu, Me.ScriptingSeparator2, Me.ViewCommandLanguageItem, Me.ViewQueryLanguageItem})
        Me.ScriptingMenu.Name = "ScriptingMenu"
        Me.ScriptingMenu.Size = New System.Drawing.Size(60, 20)
        Me.ScriptingMenu.Text = "&Scripting"
        '
        'ScriptRecordStopItem
        '
        Me.ScriptRecordStopItem.Name = "ScriptRecordStopItem"
        Me.ScriptRecordStopItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.R), System.Windows.Forms.Keys)
        Me.ScriptRecordStopItem.Size = New System.Drawing.Size(207, 22)
        Me.ScriptRecordStopItem.Text = "&Record Script"
        '
        'ScriptPlayItem
        '
        Me.ScriptPlayItem.Name = "ScriptPlayItem"
        Me.ScriptPlayItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.P), System.Windows.Forms.Keys)
        Me.ScriptPlayItem.Size = New System.Drawing.Size(207, 22)
        Me.ScriptPlayItem.Text = "&Play Script"
        '
        'ScriptingSeparator1
        '
        Me.ScriptingSeparator1.Name = "ScriptingSeparator1"
        Me.ScriptingSeparator1.Size = New System.Drawing.Size(204, 6)
        '
        'ScriptLoadMenu
        '
        Me.ScriptLoadMenu.Name = "ScriptLoadMenu"
        Me.ScriptLoadMenu.Size = New System.Drawing.Size(207, 22)
        Me.ScriptLoadMenu.Text = "&Load Script"
        '
        'ScriptingSeparator2
        '
        Me.ScriptingSeparator2.Name = "ScriptingSeparator2"
        Me.ScriptingSeparator2.Size = New System.Drawing.Size(204, 6)
        '
        'ViewCommandLanguageItem
        '
        Me.ViewCommandLanguageItem.Name = "ViewCommandLanguageItem"
        Me.ViewCommandLanguageItem.Size = New System.Drawing.Size(207, 22)
        Me.ViewCommandLanguageItem.Text = "View &Command Language"
        '
        'ViewQueryLanguageItem
        '
        Me.ViewQueryLanguageItem.Name = "ViewQueryLanguageItem"
        Me.ViewQueryLanguageItem.Size = New System.Drawing.Size(207, 22)
        Me.ViewQueryLanguageItem.Text = "View &Query Language"
        '
        'StatusStrip
        '
        Me.StatusStrip.Location = New System.Drawing.Point(0, 351)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Padding = New System.Windows.Forms.Padding(1, 0, 19, 0)
        Me.StatusStrip.Size = New System.Drawing.Size(592, 22)
        Me.StatusStrip.TabIndex = 1
        Me.StatusStrip.Text = "StatusStrip"
        '
        'Script
        '
        Me.Script.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Script.Location = New System.Drawing.Point(0, 24)
        Me.Script.Margin = New System.Windows.Forms.Padding(4)
        Me.Script.Name = "Script"
        Me.Script.Size = New System.Drawing.Size(592, 327)
        Me.Script.TabIndex = 2
        Me.Script.Text = ""
        '
        'HelpMenu
        '
        Me.HelpMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CommandLineScriptsItem})
        Me.HelpMenu.Name = "HelpMenu"
        Me.HelpMenu.Size = New System.Drawing.Size(40, 20)
        Me.HelpMenu.Text = "&Help"
        '
        'CommandLineScriptsItem
        '
        Me.CommandLineScriptsItem.Name = "CommandLineScriptsItem"
        Me.CommandLineScriptsItem.Size = New System.Drawing.Size(189, 22)
        Me.CommandLineScriptsItem.Text = "&Command Line Scripts"
        '
        'ScriptRecorder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(592, 373)
        Me.Controls.Add(Me.Script)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.MenuStrip)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.MainMenuStrip = Me.MenuStrip
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "ScriptRecorder"
        Me.Text = "Script Recorder"
        Me.MenuStrip.ResumeLayout(False)
        Me.MenuStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip As System.Windows.Forms.MenuStrip
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents FileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileNewItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileOpenItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ScriptingMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileSaveItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileSaveAsItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ScriptRecordStopItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileExitItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ScriptPlayItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Script As System.Windows.Forms.RichTextBox
    Friend WithEvents ScriptingSeparator1 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents ScriptLoadMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ScriptingSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ViewCommandLanguageItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewQueryLanguageItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CommandLineScriptsItem As System.Windows.Forms.ToolStripMenuItem
End Class
