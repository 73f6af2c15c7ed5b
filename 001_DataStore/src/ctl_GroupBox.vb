'----------------------------------------------------------------------------------------
' Class:  ctl_GroupBox
'   Instance of a windows groupbox class on the form
'----------------------------------------------------------------------------------------
''' <summary>
''' GroupBox whose caption keeps a base text and translates the part that matches it. The first
''' non-empty Text assignment becomes the base; later ones are treated as native text containing it.
''' </summary>
Public Class ctl_GroupBox

    ' Strings allowing the translation on a group of controls
    Protected mBaseText As String = String.Empty
    Protected mNativeText As String = String.Empty
    Protected mNativeAccName As String = String.Empty
    Protected mNativeAccDesc As String = String.Empty

    '*     Method: New
    '*   Purpose: [Constructor]
    '*
    '*      Notes: Performs one-time setup or initialization.

    Public Sub New()

        ' Required for Windows.Forms Class Composition Designer support.
        InitializeComponent()

    End Sub

    '*    Method: BaseText
    '*   Purpose: return the base text used for translation
    '*    Inputs:
    '*   Outputs: none
    Public ReadOnly Property BaseText() As String
        Get
            Return mBaseText
        End Get
    End Property

    '*    Method: NativeText
    '*   Purpose: return the native language value of the text
    '*    Inputs:
    '*   Outputs: none
    Public ReadOnly Property NativeText() As String
        Get
            Return mNativeText
        End Get
    End Property

    '*    Method: NativeAccName
    '*   Purpose: return the native language value of the AccessibleName
    '*    Inputs:
    '*   Outputs: none
    Public ReadOnly Property NativeAccName() As String
        Get
            Return mNativeAccName
        End Get
    End Property

    '*    Method: NativeAccDesc
    '*   Purpose: return the native language value of the AccessibleDescription
    '*    Inputs:
    '*   Outputs: none
    Public ReadOnly Property NativeAccDesc() As String
        Get
            Return mNativeAccDesc
        End Get
    End Property

    '*    Method: Text
    '*   Purpose: Replace the base text string with the native language version
    '*            of the base text string.
    '*    Inputs: _text as String - replaces native language version
    '*   Outputs: Base Text
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            '   Save the new text and initialize if not yet done
            mNativeText = Value
            Dim tValue As String = Value    'temporary version of value
            '   If this is the first update there is no base to check against
            '   thus convert it to the base.
            If mBaseText = String.Empty Then
                ' Also captures the accessible name and description at this moment; values set
                ' after the first Text assignment are not captured. Empty text leaves the base
                ' empty, so the next assignment is again treated as the first.
                mBaseText = Value
                mNativeAccName = AccessibleName
                mNativeAccDesc = AccessibleDescription
            Else
                '   Perform native language translation for pieces that match the base
                Dim idx As Integer = If(mNativeText Is Nothing, -1, mNativeText.IndexOf(mBaseText))
                '   If the base text is a substring in the native language text
                '   then replace it with the native language version of the baase text
                If 0 <= idx Then
                    ' Only the first occurrence is replaced. For example, base "Inputs" and text
                    ' "Inputs (2)" give an empty left part, the translated base, and " (2)".
                    Dim leftString As String = mNativeText.Substring(0, idx)
                    Dim midString As String = _
                        Translator.Instance.TranslateText(Me, _
                                                          mBaseText)
                    Dim rightString As String = _
                        mNativeText.Substring(idx + mBaseText.Length)
                    tValue = leftString & midString & rightString
                End If
            End If
            ' The getter returns this displayed text, not mNativeText.
            MyBase.Text = tValue
        End Set
    End Property

    '*    Method: StartTranslation
    '*   Purpose: Passes the Translator.TranslateAccName and 
    '*            Translator.TranslateAccDesc methods to translate AccessibleName
    '*            and AccessibleDescription properties.  Refreshes the control
    '*            and all the child controls.
    '*    Inputs: none
    '*   Outputs: none
    Public Sub StartTranslation()
        ' Reassigning through the overridden setter splices the translated base back into the
        ' native text.
        Text = mNativeText
        Dim translatorInstance As Translator = Translator.Instance()
        Dim tName As String = translatorInstance.TranslateAccName(Me, mNativeAccName)
        MyBase.AccessibleName = tName
        Dim tDesc As String = translatorInstance.TranslateAccDesc(Me, mNativeAccDesc)
        MyBase.AccessibleDescription = tDesc
        Me.Refresh()
    End Sub

    '*    Method: StopTranslation
    '*   Purpose: Replaces the text, AccessibleName and AccessibleDescription with 
    '*            their native language values
    '*    Inputs: none
    '*   Outputs: none
    Public Sub StopTranslation()
        ' MyBase bypasses the setter, so no translation runs and mNativeText stays unchanged.
        MyBase.Text = mNativeText
        MyBase.AccessibleName = mNativeAccName
        MyBase.AccessibleDescription = mNativeAccDesc
        Me.Refresh()
    End Sub

End Class
