''' <summary>
''' Radio button standing for one integer value: it shows checked when the parameter equals mValue
''' and writes mValue back when the user checks it.
''' </summary>
Public Class ctl_RadioButton

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Model "

    Dim mMyStore As ObjectNode = Nothing
    Private WithEvents mProperty As PropertyNode = Nothing
    Private mValue As Integer = -1

#End Region

#Region " Translation Support "

    Protected mBaseText As String = String.Empty
    Protected mNativeText As String = String.Empty
    Protected mNativeAccName As String = String.Empty
    Protected mNativeAccDesc As String = String.Empty

    Public ReadOnly Property BaseText() As String
        Get
            Return mBaseText
        End Get
    End Property

    Public ReadOnly Property NativeText() As String
        Get
            Return mNativeText
        End Get
    End Property

    Public ReadOnly Property NativeAccName() As String
        Get
            Return mNativeAccName
        End Get
    End Property

    Public ReadOnly Property NativeAccDesc() As String
        Get
            Return mNativeAccDesc
        End Get
    End Property

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            mNativeText = Value

            'assume we'll define the control's Text to be the new native value
            Dim textToSet As String = Value

            ' The first Text assigned becomes the base text, and the accessible name and
            ' description at that moment become the native ones; values set later are not
            ' captured. An empty first Text leaves mBaseText empty, so the next assignment becomes
            ' the base.
            If mBaseText = String.Empty Then
                'we haven't recorded the first native text before so it must be the base text
                mBaseText = Value
                'and the first native accName and accDesc values are the base values for these as well
                mNativeAccName = Me.AccessibleName
                mNativeAccDesc = Me.AccessibleDescription
            Else
                'we have recored some native text before so lets look for base text within this new native text
                Dim baseIndex As Integer = If(mNativeText Is Nothing, -1, mNativeText.IndexOf(mBaseText))
                ' Only the base text is translated and surrounding characters are kept. Example:
                ' base "Size", native "Size:" gives prefix "", suffix ":" and Text = translation +
                ' ":". Without a match the value is shown untranslated.
                If 0 <= baseIndex Then
                    'ok, we found some text that needs translating, so lets do that now
                    'are there prefix and suffix characters that need to be included in the control's Text when the base text is translated?
                    Dim prefix As String = mNativeText.Substring(0, baseIndex)
                    'this next bit of code does the translation
                    Dim translation As String = Translator.Instance().TranslateText(Me, mBaseText)
                    'are there suffix characters that need to be included in the control's Text when the base text is translated?
                    Dim suffix As String = mNativeText.Substring(baseIndex + mBaseText.Length)
                    'build up the new control Text value from the constituent pieces
                    textToSet = prefix + translation + suffix
                End If
            End If

            'set the control's Text
            MyBase.Text = textToSet
        End Set
    End Property

    ''' <summary>
    ''' Assigning through Me.Text re-runs the setter, which translates the base text inside the
    ''' native text.
    ''' </summary>
    Public Sub StartTranslation()
        'the control's Text needs changing
        Me.Text = mNativeText
        'as do its accName and accDesc
        Dim accDesc As String
        Dim accName As String
        With Translator.Instance
            accName = .TranslateAccName(Me, mNativeAccName)
            Me.AccessibleName = accName
            accDesc = .TranslateAccDesc(Me, mNativeAccDesc)
            Me.AccessibleDescription = accDesc
        End With
        'and the control has to repaint itself
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' MyBase.Text bypasses the translating setter, so the native text is restored as is.
    ''' </summary>
    Public Sub StopTranslation()
        'reset control's Text and its accName and accDesc values after translation (they might not have been changed by translation)
        MyBase.Text = mNativeText
        Me.AccessibleName = mNativeAccName
        Me.AccessibleDescription = mNativeAccDesc
        'and the control has to repaint itself
        Me.Refresh()
    End Sub

#End Region

#Region " Property "

    ''' <summary>
    ''' Nothing for either argument leaves the property link unchanged; a store without a property
    ''' replaces only mMyStore. Reassigning the WithEvents field moves the PropertyChanged handler.
    ''' </summary>
    Public Sub LinkToModel(ByVal _myDataStore As ObjectNode, ByVal _property As PropertyNode, ByVal _value As Integer)
        If _myDataStore IsNot Nothing Then
            mMyStore = _myDataStore
            If _property IsNot Nothing Then
                mProperty = _property
                mValue = _value
                Me.UpdateUI()
            End If
        End If
    End Sub

    Private Sub UpdateProperty_Handler(ByVal _reason As PropertyNode.Reasons) _
    Handles mProperty.PropertyChanged
        Select Case _reason
            Case PropertyNode.Reasons.ValueChanged
                'the Value has been changed, so call the normal Update method to update the UI
                UpdateUI()
        End Select
    End Sub

    Public Sub UpdateUI()
        If mProperty IsNot Nothing Then
            'get the Parameter by GetIntegerParameter() again
            Dim myParam As IntegerParameter = mProperty.GetIntegerParameter
            ' Only checks, never unchecks; unchecking is left to the other radio buttons in the
            ' group.
            If myParam.Value = mValue Then
                Me.Checked = True
            End If
        End If
    End Sub

#End Region

#Region " Control Event Handlers "

    ''' <summary>
    ''' Fires for both checking and unchecking; only the button that becomes checked writes to the
    ''' model.
    ''' </summary>
    Private Sub CheckBox_CheckChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CheckedChanged
        'did the user get this notifiaction because he checked or unchecked the CheckBox?
        If Me.Checked Then
            'lets get the Property's Parameter by GetIntegerParameter()
            If mProperty IsNot Nothing Then
                Dim ParamToSet As IntegerParameter = mProperty.GetIntegerParameter
                'and set it.
                If ParamToSet.Value <> mValue Then
                    ParamToSet.Value = mValue
                    ParamToSet.Source = ValueSources.UserEntered
                    ' Undo is marked before SetParameter changes the model.
                    mMyStore.MarkForUndo(Translator.Instance().tRadioCheckChange.Translated(0))
                    mProperty.SetParameter(ParamToSet)
                    RecordScript(ParamToSet)
                    RaiseEvent ValueUpdated()
                End If
            End If
        End If
    End Sub

#End Region

#Region " ValueUpdated Event "
    ' declare a ValueUpdated event for this control
    Public Event ValueUpdated()
#End Region

End Class
