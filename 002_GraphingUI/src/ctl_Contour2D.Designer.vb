Partial Class ctl_Contour2D

#Region " Windows Form Designer generated code "

    ' Clean up any resources being used.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing AndAlso Not (components Is Nothing) Then

            components.Dispose()

            'Perform any extra disposal pertinent to this application data
            DisposeContour2D()

        End If

        MyBase.Dispose(disposing)

    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'ctl_Contour2D
        '
        Me.components = New System.ComponentModel.Container()

    End Sub

#End Region

End Class
