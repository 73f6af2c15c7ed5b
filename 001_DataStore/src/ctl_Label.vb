''' <summary>
''' Label whose Text and accessible texts can be switched between native and translated values.
''' </summary>
Public Class ctl_Label

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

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

            'no translation for labels whose name ends with "Control"
            If Not Me.Name.EndsWith("Control") Then
                ' The first Text assigned becomes the base, and the accessible values at that
                ' moment become native; ones set later are not captured. An empty first Text makes
                ' the next one the base.
                If mBaseText = String.Empty Then
                    'we haven't recorded the first native text before so it must be the base text
                    mBaseText = Value
                    'and the first native accName and accDesc values are the base values for these as well
                    mNativeAccName = Me.AccessibleName
                    mNativeAccDesc = Me.AccessibleDescription
                Else
                    'we have recored some native text before so lets look for base text within this new native text
                    Dim baseIndex As Integer = If(mNativeText Is Nothing, -1, mNativeText.IndexOf(mBaseText))
                    ' Example: base "Size", native "Size:" gives Text = translation + ":". Without
                    ' a match the value is shown untranslated.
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
    ''' MyBase.Text bypasses the setter, so the native text is shown untranslated.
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

End Class
