Partial Class ctl_DoubleParameter
    Inherits System.Windows.Forms.UserControl

    '*     Method: Dispose
    '*   Purpose: Cleans up any resources being used by the object.
    '*
    '*      Notes: This is the final opportunity to setup or clear
    '*             anything because the object had been terminated.

    Protected Overloads Overrides Sub Dispose( _
        ByVal disposing As Boolean)

        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Protected Friend WithEvents ErrorProvider As System.Windows.Forms.ErrorProvider
    Protected Friend WithEvents UnitsMenu As System.Windows.Forms.ContextMenu
    Protected Friend WithEvents UnitsLabel As System.Windows.Forms.Label
    Protected Friend WithEvents TextBox As System.Windows.Forms.TextBox

    '*     Method: InitializeComponent
    '*   Purpose: Initializes the components when the form/control is created
    '*            before any other form/control activity.  The Windows Forms 
    '*            Class Composition Designer assumes control of the code 
    '*            within this method.

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.TextBox = New System.Windows.Forms.TextBox
        Me.UnitsLabel = New System.Windows.Forms.Label
        Me.ErrorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.UnitsMenu = New System.Windows.Forms.ContextMenu
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TextBox
        '
        Me.TextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox.Location = New System.Drawing.Point(0, 0)
        Me.TextBox.Name = "TextBox"
        Me.TextBox.Size = New System.Drawing.Size(64, 23)
        Me.TextBox.TabIndex = 0
        Me.TextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'UnitsLabel
        '
        Me.UnitsLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UnitsLabel.Location = New System.Drawing.Point(64, 0)
        Me.UnitsLabel.Name = "UnitsLabel"
        Me.UnitsLabel.Size = New System.Drawing.Size(96, 23)
        Me.UnitsLabel.TabIndex = 1
        Me.UnitsLabel.Text = "Units"
        Me.UnitsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ErrorProvider
        '
        Me.ErrorProvider.ContainerControl = Me
        '
        'ctl_DoubleParameter
        '
        Me.Controls.Add(Me.TextBox)
        Me.Controls.Add(Me.UnitsLabel)
        Me.Name = "ctl_DoubleParameter"
        Me.Size = New System.Drawing.Size(160, 24)
        CType(Me.ErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
