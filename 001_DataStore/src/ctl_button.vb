''' <summary>
''' A button with the same translatable caption scheme as the check control. The first text assigned
''' becomes the base string, and later texts have that base replaced by its translation.
''' StartTranslation and StopTranslation switch between translated and native text and accessibility
''' values, using a Translator reference the button keeps itself.
''' </summary>
Public Class ctl_Button

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Methods"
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

    ''' <summary>
    ''' Translator.Instance is captured once when the field initializes, so every later translation
    ''' here uses that same instance.
    ''' </summary>
    Protected mTranslator As Translator = Translator.Instance
    Protected mBaseText As String = String.Empty
    Protected mNativeText As String = String.Empty
    Protected mNativeAccName As String = String.Empty
    Protected mNativeAccDesc As String = String.Empty
    Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            mNativeText = Value
            ' The raw value is shown first and stays shown unless the base text is found in it, in
            ' which case the assignment below replaces it with the partly translated string.
            MyBase.Text = Value

            If mBaseText = String.Empty Then
                mBaseText = Value
                mNativeAccName = MyBase.AccessibleName
                mNativeAccDesc = MyBase.AccessibleDescription
            Else
                Dim i As Integer = If(mNativeText Is Nothing, -1, mNativeText.IndexOf(mBaseText))
                If i >= 0 Then
                    Dim nativePreText As String = mNativeText.Substring(0, i)
                    Dim translatedText As String = mTranslator.TranslateText(Me, mBaseText)
                    Dim nativePostText As String = mNativeText.Substring(i + mBaseText.Length)

                    MyBase.Text = nativePreText + translatedText + nativePostText
                End If
            End If


        End Set
    End Property


    Public Sub StartTranslation()
        Text = mNativeText

        Dim translatedAccName As String = mTranslator.TranslateAccName(Me, mNativeAccName)
        MyBase.AccessibleName = translatedAccName

        Dim translatedAccDesc As String = mTranslator.TranslateAccDesc(Me, mNativeAccDesc)
        MyBase.AccessibleDescription = translatedAccDesc

        Refresh()

    End Sub
    ''' <summary>
    ''' Restores the native text directly on the base, bypassing the setter so no translation runs.
    ''' </summary>
    Public Sub StopTranslation()
        MyBase.Text = mNativeText
        MyBase.AccessibleName = mNativeAccName
        MyBase.AccessibleDescription = mNativeAccDesc
        Refresh()
    End Sub
#End Region

End Class
