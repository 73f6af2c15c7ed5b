''' <summary>
''' Displays a dialog to allow the entrance of an integer value within a range.
''' </summary>
Public Class db_GetIntegerValue
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The translator supplies only the Cancel caption; the OK caption stays fixed.
    ''' </summary>
    Dim mTranslator As Translator = Translator.Instance

    Private InstructionsLabel As New Label
    Private ValueControl As New NumericUpDown
    Private OkayButton As New Button
    Private CancelItButton As New Button

    ''' <summary>
    ''' The range is widened to the full Integer span before _value is assigned. NumericUpDown
    ''' starts with a range of 0 to 100, so setting Value first with, say, 150 or -3 would throw
    ''' ArgumentOutOfRangeException. Callers narrow the range afterwards through MinValue and
    ''' MaxValue.
    ''' </summary>
    Public Sub New(ByVal _value As Integer)
        MyBase.New()
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(300, 130)
        InstructionsLabel.SetBounds(12, 12, 276, 40)
        ValueControl.SetBounds(12, 56, 120, 23)
        ValueControl.Maximum = Integer.MaxValue
        ValueControl.Minimum = Integer.MinValue
        ValueControl.Value = _value
        OkayButton.SetBounds(108, 95, 85, 23)
        OkayButton.Text = "OK"
        ' Each button's DialogResult closes a dialog shown with ShowDialog and returns that
        ' result, so no click handlers are needed.
        OkayButton.DialogResult = Windows.Forms.DialogResult.OK
        CancelItButton.SetBounds(203, 95, 85, 23)
        CancelItButton.Text = mTranslator.tCancel.Translated(0)
        CancelItButton.DialogResult = Windows.Forms.DialogResult.Cancel
        Controls.AddRange(New Control() {InstructionsLabel, ValueControl, OkayButton, CancelItButton})
        ' Enter presses OK and Escape presses Cancel.
        AcceptButton = OkayButton
        CancelButton = CancelItButton
    End Sub

    Public Property Title() As String
        Get
            Return Text
        End Get
        Set(ByVal Value As String)
            Text = Value
        End Set
    End Property

    Public Property Instructions() As String
        Get
            Return InstructionsLabel.Text
        End Get
        Set(ByVal Value As String)
            InstructionsLabel.Text = Value
        End Set
    End Property

    Public Property MinValue() As Integer
        Get
            ' CInt cannot overflow here, because the limits are only ever set from Integer values.
            Return CInt(ValueControl.Minimum)
        End Get
        Set(ByVal Value As Integer)
            ' Raising Minimum above the current value makes NumericUpDown lift Value to the new
            ' minimum. For example, with a value of 5, setting MinValue to 10 leaves Value at 10.
            ValueControl.Minimum = Value
        End Set
    End Property

    Public Property MaxValue() As Integer
        Get
            Return CInt(ValueControl.Maximum)
        End Get
        Set(ByVal Value As Integer)
            ValueControl.Maximum = Value
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Return CInt(ValueControl.Value)
        End Get
        Set(ByVal Value As Integer)
            ' A value outside the current MinValue to MaxValue range throws, so set the range
            ' before the value.
            ValueControl.Value = Value
        End Set
    End Property

End Class
