''' <summary>
''' Sets the timestep breakpoint that the irrigation's timestep loop checks.
''' </summary>
Public Class BreakpointDialog
    Inherits Form

    Private EnabledCheck As New CheckBox
    Private TimestepLabel As New Label
    Private TimestepControl As New NumericUpDown
    Private WithEvents OkButton As New Button

    ''' <summary>
    ''' The dialog opens showing the current SrfrAPI settings. Maximum is raised before Value is
    ''' set, because the default upper limit is 100.
    ''' </summary>
    Public Sub New()
        Me.Text = "Breakpoint"
        Me.ClientSize = New Size(260, 100)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        EnabledCheck.Text = "Breakpoints enabled"
        EnabledCheck.SetBounds(8, 8, 240, 24)
        EnabledCheck.Checked = SrfrAPI.BreakpointsEnabled
        TimestepLabel.Text = "Timestep #"
        TimestepLabel.SetBounds(8, 40, 90, 24)
        TimestepControl.SetBounds(100, 38, 100, 24)
        TimestepControl.Maximum = Integer.MaxValue
        TimestepControl.Value = SrfrAPI.TimestepBreakpoint
        OkButton.Text = "OK"
        OkButton.SetBounds(172, 68, 80, 26)
        Me.Controls.AddRange(New Control() {EnabledCheck, TimestepLabel, TimestepControl, OkButton})
        ' Enter presses OK; the dialog has no Cancel button.
        Me.AcceptButton = OkButton
    End Sub

    ''' <summary>
    ''' Both settings are written back only here; closing the dialog any other way leaves SrfrAPI
    ''' unchanged. CInt fits, because Maximum is Integer.MaxValue.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkButton.Click
        SrfrAPI.BreakpointsEnabled = EnabledCheck.Checked
        SrfrAPI.TimestepBreakpoint = CInt(TimestepControl.Value)
        Me.Close()
    End Sub
End Class
