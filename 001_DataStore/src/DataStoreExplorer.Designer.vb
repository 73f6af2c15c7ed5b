Partial Class DataStoreExplorer
    Inherits System.Windows.Forms.Form

    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents MainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents ViewMenu As System.Windows.Forms.MenuItem
    Friend WithEvents ViewRefreshItem As System.Windows.Forms.MenuItem
    Friend WithEvents DataStoreTreeView As System.Windows.Forms.TreeView
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.ViewMenu = New System.Windows.Forms.MenuItem
        Me.ViewRefreshItem = New System.Windows.Forms.MenuItem
        Me.DataStoreTreeView = New System.Windows.Forms.TreeView
        Me.SuspendLayout()
        '
        'MainMenu
        '
        Me.MainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.ViewMenu})
        '
        'ViewMenu
        '
        Me.ViewMenu.Index = 0
        Me.ViewMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.ViewRefreshItem})
        Me.ViewMenu.Text = "&View"
        '
        'ViewRefreshItem
        '
        Me.ViewRefreshItem.Index = 0
        Me.ViewRefreshItem.Shortcut = System.Windows.Forms.Shortcut.F5
        Me.ViewRefreshItem.Text = "&Refresh"
        '
        'DataStoreTreeView
        '
        Me.DataStoreTreeView.AccessibleDescription = "Displays the hierarchical structure of the Data Store."
        Me.DataStoreTreeView.AccessibleName = "Data Store Tree View"
        Me.DataStoreTreeView.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataStoreTreeView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataStoreTreeView.ImageIndex = -1
        Me.DataStoreTreeView.Location = New System.Drawing.Point(0, 0)
        Me.DataStoreTreeView.Name = "DataStoreTreeView"
        Me.DataStoreTreeView.SelectedImageIndex = -1
        Me.DataStoreTreeView.Size = New System.Drawing.Size(392, 556)
        Me.DataStoreTreeView.TabIndex = 0
        '
        'DataStoreExplorer
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 16)
        Me.ClientSize = New System.Drawing.Size(392, 556)
        Me.Controls.Add(Me.DataStoreTreeView)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Menu = Me.MainMenu
        Me.Name = "DataStoreExplorer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Data Store Explorer"
        Me.ResumeLayout(False)

    End Sub

End Class
