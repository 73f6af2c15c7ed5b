''' <summary>
''' Binds a check control to a boolean or integer parameter of a property node and keeps a
''' translatable caption and accessibility text. LinkToModel must be called first: it stores the
''' data store and property, replaces the property's enum items with False and True, and fills the
''' control from the value. Model changes arrive through PropertyChanged and UpdateUI. User clicks
''' arrive through CheckedChanged, which writes the value back, marks an undo step, records a script
''' entry and raises ValueUpdated.
''' </summary>
Public Class ctl_CheckParameter

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Variables"
    Dim mMyStore As ObjectNode = Nothing
    Dim WithEvents mProperty As PropertyNode = Nothing
#End Region


#Region "Methods"
    ' Purpose: generate proper data output for language
    Protected mBaseText As String = String.Empty
    ''' <summary>
    ''' mBaseText is the first text ever assigned and is the part that gets translated. mNativeText
    ''' is the latest untranslated text, and the two accessibility fields keep the values seen at
    ''' that first assignment.
    ''' </summary>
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

    Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            mNativeText = Value
            Dim translatedText As String = Value
            ' The first assignment is stored as the base and shown unchanged. Later values are
            ' searched for the base text, and only that substring is translated. For example, with
            ' base "Enabled", setting "Enabled (2)" gives pre "" and post " (2)", so the control
            ' shows the translation of "Enabled" followed by " (2)". If the base is not found, the
            ' value is shown as given.
            If mBaseText = String.Empty Then
                mBaseText = Value
                mNativeAccName = MyBase.AccessibleName
                mNativeAccDesc = MyBase.AccessibleDescription
            Else
                Dim i As Integer = If(mNativeText Is Nothing, -1, mNativeText.IndexOf(mBaseText))

                If i >= 0 Then
                    Dim nativePreText As String = mNativeText.Substring(0, i)
                    Dim currentTranslator As Translator = Translator.Instance
                    Dim transBaseText As String = currentTranslator.TranslateText(Me, mBaseText)
                    Dim nativePostText As String = mNativeText.Substring(i + mBaseText.Length)

                    translatedText = nativePreText + transBaseText + nativePostText
                End If
            End If

            MyBase.Text = translatedText
        End Set
    End Property

    Public Sub StartTranslation()
        ' Reassigning the native text runs the Text setter again, which swaps in the translated
        ' base text.
        Text = mNativeText
        Dim currentTranslator As Translator = Translator.Instance

        Dim translatedAccName As String = currentTranslator.TranslateAccName(Me, mNativeAccName)
        MyBase.AccessibleName = translatedAccName

        Dim translatedAccDesc As String = currentTranslator.TranslateAccDesc(Me, mNativeAccDesc)
        MyBase.AccessibleDescription = translatedAccDesc

        Refresh()

    End Sub
    Public Sub StopTranslation()
        MyBase.Text = mNativeText
        MyBase.AccessibleName = mNativeAccName
        MyBase.AccessibleDescription = mNativeAccDesc
        Refresh()
    End Sub


    Public Sub LinkToModel(ByVal _myDataStore As ObjectNode, ByVal _property As PropertyNode)
        ' Nothing is linked unless both arguments are given, so mMyStore is always set whenever
        ' mProperty is, which the change handler relies on.
        If Not _myDataStore Is Nothing Then
            mMyStore = _myDataStore
            If Not _property Is Nothing Then
                mProperty = _property
                mProperty.ClearEnums()
                mProperty.AddEnumItem("False", False, True)
                mProperty.AddEnumItem("True", True, True)
                UpdateUI()
            End If
        End If
    End Sub
    Private Sub UpdateProperty_Handler(ByVal _reason As PropertyNode.Reasons) Handles mProperty.PropertyChanged
        If _reason = PropertyNode.Reasons.ValueChanged Then
            UpdateUI()
        End If
    End Sub
    Public Sub UpdateUI()
        If Not mProperty Is Nothing Then
            ' A boolean parameter takes precedence, and an integer one counts as checked for any
            ' non-zero value. Setting Checked here raises CheckedChanged, but the handler then
            ' finds model and control equal and writes nothing back.
            Dim mBooleanParameter As BooleanParameter
            mBooleanParameter = mProperty.GetBooleanParameter()
            If Not mBooleanParameter Is Nothing Then
                Checked = mBooleanParameter.Value
                Return
            End If

            Dim _myIntegerParameter As IntegerParameter
            _myIntegerParameter = mProperty.GetIntegerParameter
            If Not _myIntegerParameter Is Nothing Then
                If _myIntegerParameter.Value = 0 Then
                    Checked = False
                Else
                    Checked = True
                End If
                Return
            End If


        End If
    End Sub

    Private Sub CheckBox_CheckChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CheckedChanged
        If Not mProperty Is Nothing Then
            Dim mBooleanParameter As BooleanParameter = mProperty.GetBooleanParameter()
            If Not mBooleanParameter Is Nothing Then
                ' Only a real difference is written, which stops model-driven updates from looping
                ' back as user edits and adding undo steps.
                If mBooleanParameter.Value <> Checked Then
                    mBooleanParameter.Value = Checked
                    mBooleanParameter.Source = Globals.ValueSources.UserEntered
                    ' The undo mark is taken before SetParameter hands the changed parameter back
                    ' to the property.
                    mMyStore.MarkForUndo(Translator.Instance.tCheckChange.Translated(0))
                    mProperty.SetParameter(mBooleanParameter)
                    DataStore.RecordScript(mBooleanParameter)
                    RaiseEvent ValueUpdated()

                    Return
                End If
            Else
                Dim mIntegerParameter As IntegerParameter = mProperty.GetIntegerParameter()
                If Not mIntegerParameter Is Nothing Then
                    Dim state As Boolean = True
                    If mIntegerParameter.Value = 0 Then
                        state = False
                    End If
                    If state <> Checked Then
                        ' Checking writes 1 and unchecking writes 0, so a stored value such as 5
                        ' becomes 1 after the box is unchecked and checked again.
                        If state Then
                            mIntegerParameter.Value = 0
                        Else
                            mIntegerParameter.Value = 1
                        End If
                        mIntegerParameter.Source = Globals.ValueSources.UserEntered
                        mMyStore.MarkForUndo(Translator.Instance.tCheckChange.Translated(0))
                        mProperty.SetParameter(mIntegerParameter)
                        DataStore.RecordScript(mIntegerParameter)
                        RaiseEvent ValueUpdated()

                        Return
                    End If
                End If
            End If

        End If

    End Sub
#End Region

#Region "Events"
    Public Event ValueUpdated()
#End Region

End Class
