''' <summary>
''' Integer entry box bound to a PropertyNode's IntegerParameter. Typed text is saved on Enter,
''' Leave or LostFocus, and the box colour shows where the value came from.
''' </summary>
Public Class ctl_IntegerParameter

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Properties "

    Private mMyStore As ObjectNode = Nothing
    Private WithEvents mProperty As PropertyNode = Nothing
    ''' <summary>
    ''' Text last written by UpdateUI. SaveNewValue saves only when the box no longer matches it, so
    ''' redrawn text is never taken for a user edit.
    ''' </summary>
    Private mTextBoxText As String = String.Empty
    Protected mErrMsg As String = String.Empty
    Protected mNativeAccName As String = String.Empty
    Protected mNativeAccDesc As String = String.Empty
    Protected mIsCalculated As Boolean = False
    ''' <summary>
    ''' Set while SaveNewValue runs, so calls raised during it (such as focus changes while the
    ''' message box is shown) return at once instead of saving twice.
    ''' </summary>
    Protected mSavingNewValue As Boolean = False

    ''' <summary>
    ''' CheckError already redraws through SetError, and UpdateUI redraws again. Nothing for either
    ''' argument leaves the current link unchanged.
    ''' </summary>
    Public Sub LinkToModel(ByVal _myDataStore As ObjectNode, ByVal _property As PropertyNode)
        If _myDataStore IsNot Nothing Then
            mMyStore = _myDataStore
            If _property IsNot Nothing Then
                mProperty = _property
                Me.CheckError()
                Me.UpdateUI()
            End If
        End If
    End Sub

#End Region

#Region " Translation Support "

    Public ReadOnly Property NativeAccName() As String
        Get
            Return mNativeAccName
        End Get
    End Property

    ''' <summary>
    ''' Overloads shadows by name, so only sets through this type record the first non-empty value
    ''' as native. A set through a Control reference is not recorded.
    ''' </summary>
    Public Overloads Property AccessibleName() As String
        Get
            Return MyBase.AccessibleName
        End Get
        Set(ByVal Value As String)
            If mNativeAccName = String.Empty Then
                mNativeAccName = Value
            End If
            MyBase.AccessibleName = Value
        End Set
    End Property

    Public ReadOnly Property NativeAccDesc() As String
        Get
            Return mNativeAccDesc
        End Get
    End Property

    Public Overloads Property AccessibleDescription() As String
        Get
            Return MyBase.AccessibleDescription
        End Get
        Set(ByVal Value As String)
            If mNativeAccDesc = String.Empty Then
                mNativeAccDesc = Value
            End If
            MyBase.AccessibleDescription = Value
        End Set
    End Property

    Public Sub StartTranslation()
        Dim accDesc As String
        Dim accName As String
        With Translator.Instance
            accName = .TranslateAccName(Me, mNativeAccName)
            ' MyBase bypasses the recording setter, so a translation never becomes the native
            ' value.
            MyBase.AccessibleName = accName
            accDesc = .TranslateAccDesc(Me, mNativeAccDesc)
            MyBase.AccessibleDescription = accDesc
        End With
        Me.Refresh()
    End Sub

    Public Sub StopTranslation()
        MyBase.AccessibleName = mNativeAccName
        MyBase.AccessibleDescription = mNativeAccDesc
        Me.Refresh()
    End Sub

#End Region

#Region " HumanInterface "

    ''' <summary>
    ''' Throws if no property has been linked.
    ''' </summary>
    Public ReadOnly Property Value() As Integer
        Get
            Return mProperty.GetIntegerParameter().Value
        End Get
    End Property

    Public Property ValueText() As String
        Get
            Return TextBox.Text
        End Get
        Set(ByVal Value As String)
            TextBox.Text = Value
        End Set
    End Property

    Public Property ValueBackColor() As System.Drawing.Color
        Get
            Return TextBox.BackColor
        End Get
        Set(ByVal Value As Color)
            TextBox.BackColor = Value
        End Set
    End Property

    Public Property ValueForeColor() As System.Drawing.Color
        Get
            Return TextBox.ForeColor
        End Get
        Set(ByVal Value As Color)
            TextBox.ForeColor = Value
        End Set
    End Property

    Private Function Parsable() As Boolean
        Try
            ' Int32.Parse uses the current culture, accepts surrounding white space and a sign,
            ' and throws on overflow, so "3000000000" is not parsable.
            Dim iVal As Integer = System.Int32.Parse(TextBox.Text)
            Parsable = True
        Catch ex As Exception
            Parsable = False
        End Try
    End Function

    Private Function ParsedValue() As Integer
        Try
            Dim iVal As Integer = System.Int32.Parse(TextBox.Text)
            ParsedValue = iVal
        Catch ex As Exception
            ' 0 only on failure. SaveNewValue calls this only after Parsable succeeds.
            ParsedValue = 0
        End Try
    End Function

    Public Overridable Property IsCalculated() As Boolean
        Get
            Return mIsCalculated
        End Get
        Set(ByVal Value As Boolean)
            mIsCalculated = Value
        End Set
    End Property

#End Region

#Region " Model Property Changed Event Handler "

    ''' <summary>
    ''' StateChanged only redraws. Any other reason rechecks the error, and SetError redraws too, so
    ''' every notification refreshes the box.
    ''' </summary>
    Private Sub Property_Changed(ByVal _reason As PropertyNode.Reasons) _
    Handles mProperty.PropertyChanged
        Select Case _reason
            Case PropertyNode.Reasons.StateChanged
                UpdateUI()
            Case Else
                CheckError()
        End Select
    End Sub

#End Region

#Region " Saving New Value "

    Protected Overridable Sub SaveNewValue()
        'only if we have a Property and we aren't already saving a new value
        If mProperty IsNot Nothing AndAlso Not mSavingNewValue Then
            'set the flag so we don't re-enter this method
            mSavingNewValue = True

            'get the Parameter from the Property by GetIntegerParameter()
            Dim param As IntegerParameter = mProperty.GetIntegerParameter
            'make a note of the current value
            Dim value As Integer
            value = param.Value

            'if this value is constant text can't be entered
            If param.Source <> ValueSources.Constant Then
                'if the user has entered a new string value we need to save it
                If TextBox.Text.Length = 0 AndAlso TextBox.Text <> mTextBoxText Then
                    'if the user has cleared the value, set it to zero and make it undefined
                    param.Value = 0
                    ' A cleared box becomes 0 with an Undefined source, which UpdateUI then shows
                    ' as empty.
                    param.Source = ValueSources.Undefined
                    mMyStore.MarkForUndo(Translator.Instance().tClearValue.Translated(0))
                    'save the new Parameter by calling SetParameter() in the Property
                    'when it says its value has been changed
                    'the Controller will update everything, so no need to update anything here
                    mProperty.SetParameter(param)
                    SetError("")
                    RaiseValueUpdatedEvent()
                ElseIf TextBox.Text = mTextBoxText Then
                    'the text hasn't changed, so there is nothing to save
                Else
                    'user has changed the value - check it is a legal integer
                    If Parsable() Then
                        value = ParsedValue()
                        param.Value = value
                        param.Source = ValueSources.UserEntered
                        mMyStore.MarkForUndo(Translator.Instance().tSetValue.Translated(0))
                        'save the new Parameter by calling SetParameter() in the Property
                        'when it says its value has been changed
                        'the Controller will update everything, so no need to update anything here
                        mProperty.SetParameter(param)
                        RecordScript(param)
                        RaiseValueUpdatedEvent()
                    Else
                        ' UpdateUI puts back the model's value and colour, discarding the rejected
                        ' text.
                        MsgBox("'" + TextBox.Text + "' is not a valid value", MsgBoxStyle.Exclamation)
                        'set right colour and value string and get out ...
                        Me.UpdateUI()
                    End If
                End If
            End If
            'we've finished saving the new value so clear the flag
            mSavingNewValue = False
        End If
    End Sub

#End Region

#Region " Update UI State "

    Public Sub UpdateUI()
        'ask the Property for its Value string and set the new value displayed
        If mProperty IsNot Nothing Then
            'get the Parameter by GetIntegerParameter() again
            Dim myParam As IntegerParameter = mProperty.GetIntegerParameter
            Dim value As String = myParam.ValueString(True)

            'Make up the background colour, leaving it Undefined if it is undefined or error case
            Dim color As System.Drawing.Color
            color = BackColor_Undefined()

            'set the backcolor depending on Parameter's Type and don't let empty textboxes go undefined color
            If myParam.Source = ValueSources.Constant Or Me.IsCalculated Then
                Me.TextBox.ReadOnly = True
                Me.TextBox.BorderStyle = BorderStyle.None
                Me.TextBox.Top = 4
                color = BackColor_Constant()
            Else
                Me.TextBox.ReadOnly = False
                Me.TextBox.BorderStyle = BorderStyle.Fixed3D
                Me.TextBox.Top = 0
                Select Case myParam.Source
                    Case ValueSources.Calculated
                        color = BackColor_Calculated()
                    Case ValueSources.Defaulted
                        color = BackColor_Defaulted()
                    Case ValueSources.UserEntered
                        color = BackColor_UserEntered()
                    Case ValueSources.Errored
                        color = BackColor_Errored()
                    Case ValueSources.Remote
                        color = BackColor_Remote()
                    Case Else
                        ' Undefined and unlisted sources show an empty box in the undefined
                        ' colour.
                        value = String.Empty
                End Select
            End If

            'are we in an error state?
            If mErrMsg <> String.Empty Then
                ' An error overrides the source colour, but the TBD step below can override it
                ' again.
                color = BackColor_Errored()
            End If

            'allow user edits by default
            TextBox.Enabled = True

            'do we have a TBD flag? if so set TBD in textbox and calculated back colour
            If mProperty.ToBeCalculated Then
                ' TBD disables editing; a value already Calculated keeps its own text and colour.
                TextBox.Enabled = False
                If myParam.Source <> ValueSources.Calculated Then
                    color = BackColor_Calculated()
                    value = "TBD"
                End If
            End If

            'change the textbox colour and its value
            TextBox.BackColor = color
            TextBox.Text = value
            ' Recorded after writing the text, so this change is not mistaken for typing.
            mTextBoxText = value
        End If
    End Sub

#End Region

#Region " Check Error States "

    Public Sub CheckError()
        'do we need to change the error state?
        If mProperty IsNot Nothing Then
            Dim myParam As IntegerParameter = mProperty.GetIntegerParameter
            Dim errMsg As String = String.Empty
            'does it have a bad value..
            If Not myParam.ValidateValue Then
                'if out of bounds
                If myParam.Value < myParam.MinValue Then
                    ' Bound errors read as inequalities: below MinValue 5 gives the translated
                    ' word then " < 5"; above MaxValue 10 gives "10 < " then the word.
                    errMsg = String.Format(Translator.Instance().tValue.Translated(0) + " < {0}", myParam.MinValue)
                ElseIf myParam.MaxValue < myParam.Value Then
                    errMsg = String.Format("{0} < " + Translator.Instance().tValue.Translated(0), myParam.MaxValue)
                Else
                    errMsg = Translator.Instance().tValueInvalid.Translated(0)
                End If
            End If
            'set it to this
            SetError(errMsg)
        End If
    End Sub

    ''' <summary>
    ''' An empty message clears the ErrorProvider icon and the error colour. Every call ends with a
    ''' redraw.
    ''' </summary>
    Public Sub SetError(ByVal _errMsg As String)
        mErrMsg = _errMsg
        Me.ErrorProvider.SetError(TextBox, mErrMsg)
        'now update appearance
        UpdateUI()
    End Sub

#End Region

#Region " Control Events "

    Private Sub KeyPress_Handler(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
    Handles TextBox.KeyPress
        ' Swallows the Enter character so the single-line TextBox does not act on it; the save is
        ' done in KeyDown.
        If e.KeyChar = ChrW(13) Then
            e.Handled = True
        End If
    End Sub

    Private Sub Control_ReturnKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles TextBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            Me.SaveNewValue()
            ' Refocus and select all so the next typing replaces the saved value.
            TextBox.Focus()
            TextBox.SelectAll()
        End If
    End Sub

    Private Sub Control_Leave(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles Me.Leave
        ' Leave and LostFocus both save; a repeat call writes only if the text still differs from
        ' mTextBoxText.
        Me.SaveNewValue()
    End Sub

    Private Sub Control_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles Me.LostFocus
        Me.SaveNewValue()
    End Sub

#End Region

#Region " ValueUpdated event "

    ' declare a ValueUpdated event for this control
    Public Delegate Sub ValueUpdatedEventHandler()
    Public Event ValueUpdated As ValueUpdatedEventHandler

    Protected Sub RaiseValueUpdatedEvent()
        RaiseEvent ValueUpdated()
    End Sub

#End Region
End Class
