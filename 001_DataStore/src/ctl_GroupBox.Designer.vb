Partial Class ctl_GroupBox
    Inherits System.Windows.Forms.GroupBox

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

    '*     Method: InitializeComponent
    '*   Purpose: Initializes the components when the form/control is created
    '*            before any other form/control activity.  The Windows Forms 
    '*            Class Composition Designer assumes control of the code 
    '*            within this method.

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
    End Sub

End Class
