''' <summary>
''' Displays a dialog to allow the entrance of a new language.
''' </summary>
''' <remarks>This should typically be called when the Languages in TranslatorLanguages
''' does not list a desired target language.</remarks>
Public Class db_NewLanguage

	Dim mTranslator As Translator = Translator.Instance

    ''' <summary>
    ''' The language family chosen by by the user.
    ''' </summary>
    ''' <remarks>Set to "English" if value is not in Stock option list.</remarks>
    Public Property LanguageFamily As String
        Get
            Return CStr(SelectLanguageFamilyControl.SelectedItem)
        End Get
        Set(ByVal Value As String)
            SelectLanguageFamilyControl.SelectedItem = Value
            ' An unlisted value does not select anything new, so this comparison catches it and
            ' English, which is in the list, is selected instead.
            If Not SelectLanguageFamilyControl.SelectedItem = Value Then
                Value = "English"
                SelectLanguageFamilyControl.SelectedItem = Value
            End If
            ' Called here too because the SelectedIndexChanged handler does not run when the
            ' selection stays the same.
            UpdateUI()
        End Set
    End Property

    ''' <summary>
    ''' The language variant chosen by the user.
    ''' </summary>
    ''' <remarks>This is Read Only and reflects what ever was entered by the user.
    ''' This value is not validated to any list.</remarks>
    Public ReadOnly Property LanguageVariant As String
        Get
            Dim _variant As String = EnterLanguageVariantControl.Text
            Return _variant
        End Get
    End Property

    ''' <summary>
    ''' New language is composed of LanguageFamily (LanguageVariant).
    ''' </summary>
    ''' <remarks>This is Read Only and reflects the concatenation of LanguageFamily (LanguageVariant).</remarks>
    Public ReadOnly Property NewLanguage As String
        Get
            ' For example, family German and variant Swiss give "German (Swiss)". An empty variant
            ' gives "German ()".
            Dim _language As String = LanguageFamily & " (" & LanguageVariant & ")"
            Return _language
        End Get
    End Property

    Private Sub UpdateUI()
        NewLanguageLabel.Text = mTranslator.tNewLanguage.Translated(0) & ":  " & NewLanguage
    End Sub

    Private Sub db_NewLanguage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set translatable text for controls.
        ' Note that controls are defined to Size element with font in German.
        Text = mTranslator.tNewLanguage.Translated(0)
        InstructionsLabel.Text = mTranslator.tNewLanguageInstruction.Translated(0)
        SelectLanguageFamilyLabel.Text = mTranslator.tSelectLanguageFamily.Translated(0)
        EnterLanguageVariantLabel.Text = mTranslator.tEnterLanguageVariant.Translated(0)
        CancelItButton.Text = mTranslator.tCancel.Translated(0)
    End Sub

    Private Sub SelectLanguageFamilyControl_SelectedIndexChanged( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles SelectLanguageFamilyControl.SelectedIndexChanged

        UpdateUI()
    End Sub

    Private Sub EnterLanguageVariantControl_TextChanged( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles EnterLanguageVariantControl.TextChanged

        UpdateUI()
    End Sub

    Private Sub OkayButton_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles OkayButton.Click

        ' Only an empty variant is refused. A variant of only spaces still returns OK, so a caller
        ' sees OK only with a non-empty variant.
        If LanguageVariant = String.Empty Then
            ' This will cause Cancel
            DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            DialogResult = Windows.Forms.DialogResult.OK
        End If
        Close()
    End Sub

End Class
