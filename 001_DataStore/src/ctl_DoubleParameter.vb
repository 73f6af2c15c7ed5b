''' <summary>
''' Numeric entry box bound to a PropertyNode's DoubleParameter, with a units label whose
''' right-click menu picks alternate display units. Edits are saved on Enter, Leave or LostFocus.
''' The box colour shows where the value came from, and an error colour overrides it.
''' </summary>
Public Class ctl_DoubleParameter

    ' Methods:
    '   New
    '   Dispose - Dispose of the object
    '   InitializeComponent - Initialize the components of the control
    '   LinkToModel - Link the control to the model
    '   StartTranslation - Translate the accessible texts
    '   StopTranslation - Restore the native accessible texts
    '   Parsable - Determine if the textbox content can be parsed into a double
    '           returns Boolean
    '   ParsedValue - Get the value in the textbox 
    '           returns Double
    '   Property_Changed - Handle changes in the property value
    '                   _reason As PropertyNode.Reasons given reason for the change
    '   UnitsSystem_UpdateUnits - handle a change in units
    '                           _reason As UnitsSystem.Reason reason the change occurred
    '   SaveNewValue - Save the newly entered value to the property
    '   UpdateUI - Update the user interface with the current state of the data
    '   CheckError - Check if there is an error condition in the value or state
    '   SetError - Set an error message
    '   KeyPress_Handler - Handle key presses used to avoid false beeps for ENTER key
    '   Control_ReturnKeyDown - Handle ENTER key down to save changes made in value
    '   Control_Leave - Handle the control's Leave event to save changes made in value
    '   Control_LostFocus - Handle the control's LostFocus event to save changes made in value
    '   Units_MouseUp - Handle mouse events on the units label
    '   UnitsMenu_Click - Handle clicking on a menu item
    '   RaiseValueUpdatedEvent

    ' Properties
    '   NativeAccName
    '   AccessibleName
    '   NativeAccDesc
    '   AccessibleDescription
    '   AltUnits
    '   ValueUpdated event
    '   DisplayUnits
    '   ValueText - Access TextBox.Text
    '   ValueBackColor - Access TextBox.BackColor
    '   ValueForeColor - Access TextBox.ForeColor
    '   UnitsBackColor - Access UnitsLabel.BackColor
    '   UnitsForeColor - Access UnitsLabel.ForeColor
    '   mMyStore - Reference to datastore for this control
    '   mProperty - Reference to the property
    '   mUnitsSystem - Reference to the unitssystem
    '   mTextBoxText - String name of textbox text
    '   mErrMsg - Error message
    '   mNativeAccName - Native language accessible name
    '   mNativeAccDesc - Native language accessible description
    '   ToBeCalculated - Flag the text box if the property is slated to be calculated
    '   IsCalculated - Flag the text box if the property is calculated by the control
    '   IsInteger - Flag the property as an integer

    ' Link to the model
    Protected mMyStore As ObjectNode = Nothing
    ''' <summary>
    ''' Because this is WithEvents, assigning a new property detaches Property_Changed from the old
    ''' one and attaches it to the new one.
    ''' </summary>
    Protected WithEvents mProperty As PropertyNode = Nothing
    ''' <summary>
    ''' Bound to the singleton at construction, so UpdateUnits can arrive before LinkToModel.
    ''' UpdateUI returns early while mProperty is Nothing.
    ''' </summary>
    Protected WithEvents mUnitsSystem As UnitsSystem = UnitsSystem.Instance()

    ''' <summary>
    ''' Holds the exact text UpdateUI last put in the box, after truncation or TBD/UNDEF.
    ''' SaveNewValue saves only when the box text differs from this.
    ''' </summary>
    Protected mTextBoxText As String = String.Empty
    ' Error message
    Protected mErrMsg As String = String.Empty

    ' Default Language (english) Accessible text/description
    Protected mNativeAccName As String = String.Empty
    ''' <summary>
    ''' Both native strings come from the first non-empty assignment through the shadowing
    ''' properties below.
    ''' </summary>
    Protected mNativeAccDesc As String = String.Empty
    '   Potential replacement units to be displayed on the label
    Protected mAltUnits As UnitsDefinition.Units = UnitsDefinition.Units.None
    '   Flag the text box if the property is slated to be calculated
    Protected mToBeCalculated As Boolean = True
    '   Flag the text box if the property is calculated by the control
    Protected mIsCalculated As Boolean = False
    '   Flag the property value as an integer
    Protected mIsInteger As Boolean = False
    '   Flag placed on event to prevent recursion
    ' if true a NEW value is being saved
    Protected mSavingNewValue As Boolean = False

    '*     Method: New
    '*   Purpose: [Constructor]
    '*
    '*      Notes: Performs one-time setup or initialization.

    Public Sub New()

        ' Required for Windows.Forms Class Composition Designer support.
        InitializeComponent()

    End Sub

    '*    Method: LinkToModel
    '*   Purpose: Link the control to the model
    '*     Inputs: _myDataStore The data store containing the property
    '*             _property The property

    Public Overridable Sub LinkToModel(ByVal _myDataStore As ObjectNode, _
                                       ByVal _property As PropertyNode)
        ' A Nothing store or property leaves the existing link unchanged. CheckError runs first so
        ' mErrMsg is current when the box is painted. It also repaints through SetError, so
        ' UpdateUI runs twice here.
        If Not _myDataStore Is Nothing Then
            mMyStore = _myDataStore
            If Not _property Is Nothing Then
                mProperty = _property
                CheckError()
                UpdateUI()
            End If
        End If
    End Sub

    ' - The native value of the property AccessibleName
    Public ReadOnly Property NativeAccName() As String
        Get
            Return mNativeAccName
        End Get
    End Property
    ' - The AccessibleName proxy property
    Public Shadows Property AccessibleName() As String
        Get
            Return MyBase.AccessibleName
        End Get
        Set(ByVal Value As String)
            ' Only the first non-empty value is kept as native; later sets change the displayed
            ' name only. Because this property Shadows the base one, the capture runs only through
            ' a ctl_DoubleParameter reference. A reference typed as Control sets the base property
            ' and skips it.
            If mNativeAccName = String.Empty Then
                mNativeAccName = Value
            End If
            MyBase.AccessibleName = Value
        End Set
    End Property
    ' - The native value of the property AccessibleDesc
    Public ReadOnly Property NativeAccDesc() As String
        Get
            Return mNativeAccDesc
        End Get
    End Property
    ' - The AccessibleDesc proxy property
    Public Shadows Property AccessibleDescription() As String
        Get
            Return MyBase.AccessibleDescription
        End Get
        Set(ByVal Value As String)
            ' Same first-value capture as AccessibleName.
            If mNativeAccDesc = String.Empty Then
                mNativeAccDesc = Value
            End If
            MyBase.AccessibleDescription = Value
        End Set
    End Property
    '*    Method: StartTranslation
    '*   Purpose: Translate the accessible name and description
    '*    Inputs:
    '*   Outputs:
    Public Sub StartTranslation()
        Dim translatorInstance As Translator = Translator.Instance()
        Dim tName As String = translatorInstance.TranslateAccName(Me, mNativeAccName)
        ' Written through MyBase so the translated text is not captured as the native value.
        MyBase.AccessibleName = tName
        Dim tDesc As String = translatorInstance.TranslateAccDesc(Me, mNativeAccDesc)
        MyBase.AccessibleDescription = tDesc
        Me.Refresh()
    End Sub
    '*    Method: StopTranslation
    '*   Purpose: Restore the native accessible name and description
    '*    Inputs:
    '*   Outputs:
    Public Sub StopTranslation()
        ' Restores the captured native strings, which are empty if none was ever assigned.
        MyBase.AccessibleName = mNativeAccName
        MyBase.AccessibleDescription = mNativeAccDesc
        Me.Refresh()
    End Sub
    '*    Method: AltUnits [Overrideable]
    '*   Purpose: Get/Set the Alternative Units
    '*    Inputs: value
    '*   Outputs: the user interface is updated
    Public Overridable Property AltUnits() As UnitsDefinition.Units
        Get
            Return mAltUnits
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            mAltUnits = Value
            ' Repaints at once so the label and value show in the new units.
            UpdateUI()
        End Set
    End Property
    '*     Property: DisplayUnits [Overrideable]
    '*      Notes: Returns the unit enumeration for the UI display
    '*                The units in the mAltUnits data member gets preference
    '*                Unless it is equal to Units.None (i.e., 0)
    Public Overridable ReadOnly Property DisplayUnits() As UnitsDefinition.Units
        Get
            Dim displayUnit As UnitsDefinition.Units = UnitsDefinition.Units.None
            ' Real units
            If mAltUnits <> UnitsDefinition.Units.None Then
                displayUnit = mAltUnits
            Else
                ' Property defined display units
                Dim p As DoubleParameter
                ' Requires a linked property; mProperty is read here without a Nothing check.
                p = mProperty.GetDoubleParameter()
                If Not p Is Nothing Then
                    displayUnit = p.DisplayUnits()
                End If
            End If
            Return displayUnit
        End Get
    End Property
    '*     Property: ValueText [Overrideable]
    '*      Notes: Returns and sets the text for the Text Box Value Display
    Public Overridable Property ValueText() As String
        Get
            Return Me.TextBox.Text
        End Get
        Set(ByVal Value As String)
            TextBox.Text = Value
        End Set
    End Property
    '*     Property: ValueBackColor [Overrideable]
    '*      Notes: Returns and sets the TextBox background color
    Public Overridable Property ValueBackColor() As System.Drawing.Color
        Get
            Return Me.TextBox.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            TextBox.BackColor = Value
        End Set
    End Property
    '*     Property: ValueForeColor [Overrideable]
    '*      Notes: Returns and sets the TextBox foreground color
    Public Overridable Property ValueForeColor() As System.Drawing.Color
        Get
            Return Me.TextBox.ForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            TextBox.ForeColor = Value
        End Set
    End Property
    '*     Property: UnitsBackColor [Overrideable]
    '*      Notes: Returns and sets the Label background color
    Public Overridable Property UnitsBackColor() As System.Drawing.Color
        Get
            Return Me.UnitsLabel.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            UnitsLabel.BackColor = Value
        End Set
    End Property
    '*     Property: UnitsForeColor [Overrideable]
    '*      Notes: Returns and sets the Label foreground color
    Public Overridable Property UnitsForeColor() As System.Drawing.Color
        Get
            Return Me.UnitsLabel.ForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            UnitsLabel.ForeColor = Value
        End Set
    End Property
    '*    Method: Parsable [Overrideable]
    '*   Purpose: Determine if the text can be parsed to a double value
    '*    Inputs:
    '*   Outputs: Boolean
    '*      Note: Uses base Double class Parse except in extra-ordinary cases
    Protected Overridable Function Parsable() As Boolean
        ' Double.Parse uses the current culture. Empty text, bad format and out-of-range input all
        ' throw and give False.
        Try
            Dim value As Double = Double.Parse(Me.TextBox.Text)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '*    Method: ParsedValue [Overrideable]
    '*   Purpose: Get the text parsed to a double value
    '*    Inputs:
    '*   Outputs: Double (0.0 if the text cannot be parsed)
    '*      Note: Uses base Double class Parse except in extra-ordinary cases
    Protected Overridable Function ParsedValue() As Double
        ' Returns 0.0 on failure, which cannot be told apart from a typed zero, so check Parsable
        ' first.
        Try
            Dim pValue As Double = Double.Parse(Me.TextBox.Text)
            Return pValue
        Catch ex As Exception
            Return 0.0
        End Try
    End Function
    '*     Property: ToBeCalculated [Overrideable]
    '*      Notes: Returns and sets if the property is slated to be calculated
    Public Overridable Property ToBeCalculated() As Boolean
        Get
            Return mToBeCalculated
        End Get
        Set(ByVal Value As Boolean)
            mToBeCalculated = Value
        End Set
    End Property
    '*     Property: IsCalculated [Overrideable]
    '*      Notes: Returns and sets if the property will be calculated by control
    Public Overridable Property IsCalculated() As Boolean
        Get
            Return mIsCalculated
        End Get
        Set(ByVal Value As Boolean)
            mIsCalculated = Value
        End Set
    End Property
    '*     Property: IsInteger[Overrideable]
    '*      Notes: Returns and sets if the property is an integer
    Public Overridable Property IsInteger() As Boolean
        Get
            Return mIsInteger
        End Get
        Set(ByVal Value As Boolean)
            mIsInteger = Value
        End Set
    End Property
    '*    Method: Property_Changed [Overrideable]
    '*   Purpose: Update the UI to reflect a changed property
    '*   Parameter:  _reason as PropertyNode.Reasons value describing why property changed
    '*    If the state has changed - Update UI to new state
    '*    Otherwise - Check if error condition exists
    '*      Called when the datastore property "PropertyChanged" event occurs
    Protected Overridable Sub Property_Changed(ByVal _reason As PropertyNode.Reasons) _
                                              Handles mProperty.PropertyChanged
        ' Every reason ends in a repaint. Reasons other than StateChanged go through CheckError,
        ' which revalidates and then repaints via SetError.
        Select Case _reason
            Case PropertyNode.Reasons.StateChanged
                UpdateUI()
            Case Else
                CheckError()
        End Select
    End Sub
    '*    Method: UnitsSystem_UpdateUnits[Overrideable]
    '*   Purpose: Update the UI to reflect changed units
    '*   Parameter:  _reason = reason for UpdateUnits call
    '*     Called from the units system UpdateUnits event
    Protected Overridable Sub UnitsSystem_UpdateUnits(ByVal _reason As UnitsSystem.Reason) _
                                                     Handles mUnitsSystem.UpdateUnits
        ' The reason is ignored; any units change repaints.
        UpdateUI()
    End Sub
    '*    Method: SaveNewValue [Overrideable]
    '*   Purpose: Save the newly entered value from the TextBox
    '*    Inputs: none
    '*   Outputs: none
    Protected Overridable Sub SaveNewValue()
        If Not mProperty Is Nothing Then
            ' Re-entry guard. The MsgBox below takes focus, which can raise Leave and LostFocus
            ' and call back in here. The nested call then returns without doing anything.
            If Not mSavingNewValue Then
                mSavingNewValue = True

                ' If value is empty this is a clearvalue (discard current value)
                Dim displayUnit As UnitsDefinition.Units = DisplayUnits
                Dim p As DoubleParameter
                p = mProperty.GetDoubleParameter()
                Dim pValue As Double
                ' With no parameter, a fresh one is built from the box text in the displayed
                ' units, and unparsable text gives 0.0. It is stored only by the branches below.
                If p Is Nothing Then
                    ' No parameter on property so set the property value to default
                    pValue = Me.ParsedValue
                    p = New DoubleParameter(pValue, displayUnit)
                End If

                pValue = p.Value
                ' Constant values are never changed from the box.
                If Not p.Source = Globals.ValueSources.Constant Then
                    ' An empty box clears the value to 0.0 with source Undefined, which UpdateUI
                    ' shows as blank. Undo is marked before the parameter is stored.
                    If (Me.TextBox.Text.Length = 0) AndAlso (mTextBoxText.Length <> 0) Then
                        p.SetValue(0.0, displayUnit)
                        p.Source = Globals.ValueSources.Undefined
                        mMyStore.MarkForUndo(Translator.Instance.tClearValue.Translated(0))
                        mProperty.SetParameter(p)
                        SetError("")
                        RaiseValueUpdatedEvent()
                    ElseIf Me.TextBox.Text <> mTextBoxText Then
                        ' Only save if the textbox value is different from the property value
                        If Me.Parsable Then
                            ' This is reached only when the text differs from mTextBoxText, so
                            ' leaving an untouched box never saves the truncated display text. For
                            ' example, a stored 3.14159265 shown as 3.141592 keeps its full value.
                            pValue = Me.ParsedValue
                            ' The number is taken as being in the units shown on the label,
                            ' including any alternate units.
                            p.SetValue(pValue, displayUnit)
                            p.Source = Globals.ValueSources.UserEntered
                            mMyStore.MarkForUndo(Translator.Instance.tSetValue.Translated(0))
                            mProperty.SetParameter(p)
                            ' Only user-entered values are recorded; clears are not.
                            DataStore.RecordScript(p)
                            RaiseValueUpdatedEvent()
                        Else
                            ' The box is modal, and the focus change it causes can re-enter
                            ' SaveNewValue, which the guard turns away. UpdateUI then puts back
                            ' the last displayed text, discarding the bad entry.
                            MsgBox("'" & Me.TextBox.Text & "' is not a valid value", MsgBoxStyle.Exclamation)
                            UpdateUI()
                        End If
                    End If
                End If
                ' Cleared only when the block above completes normally.
                mSavingNewValue = False
            End If
        End If

    End Sub
    '*    Method: UpdateUI [Overrideable]
    '*   Purpose: Update the user interface with the current state of the data
    Public Overridable Sub UpdateUI()
        '   Exit if property has not been defined yet
        If mProperty Is Nothing Then
            Return
        End If

        Dim p As DoubleParameter = mProperty.GetDoubleParameter()

        ' With no parameter, the box shows UNDEF in the error colour. mTextBoxText is set to
        ' match, so leaving the box unedited saves nothing.
        If p Is Nothing Then
            TextBox.BackColor = Globals.BackColor_Errored
            TextBox.Text = "UNDEF"
            mTextBoxText = "UNDEF"
            UnitsLabel.Text = String.Empty
        Else
            Dim sBackColor As System.Drawing.Color
            Dim sUnits As String
            ' The text follows DisplayUnits, so an alternate unit choice changes the number shown.
            Dim sText As String = p.Text(DisplayUnits)
            '   Get the 3 character list units for the UnitLabel
            sUnits = UnitsDefinition.UnitsText(DisplayUnits)
            ' Decided from the parameter's own units, not mAltUnits. Free-text units show the
            ' translated TextUnits instead of the standard units string.
            If p.DisplayUnits() = UnitsDefinition.Units.Text Then
                sUnits = p.TextUnits
                sUnits = Translator.Instance.Translate(sUnits, 0)
            End If

            '   Process the value source to color the textbox background
            ' Assume that the value is defined
            sBackColor = Globals.BackColor_Undefined()
            ' Each branch sets ReadOnly, BorderStyle and Top, so nothing carries over from the
            ' previous repaint. The borderless read-only box sits 4 pixels lower; the editable one
            ' goes back to 0.
            If (p.Source = Globals.ValueSources.Constant) Or Me.IsCalculated Then
                '   Constant or Calculated values
                TextBox.ReadOnly = True
                TextBox.BorderStyle = BorderStyle.None
                TextBox.Top = 4
                sBackColor = Globals.BackColor_Constant()
            Else
                TextBox.ReadOnly = False
                TextBox.BorderStyle = BorderStyle.Fixed3D
                TextBox.Top = 0
                '   Value has been set through an operator interaction of some sort
                '   flag with the backcolor of the setting
                Select Case p.Source
                    Case Globals.ValueSources.Calculated
                        sBackColor = Globals.BackColor_Calculated()

                    Case Globals.ValueSources.Defaulted
                        sBackColor = Globals.BackColor_Defaulted()

                    Case Globals.ValueSources.UserEntered
                        sBackColor = Globals.BackColor_UserEntered()

                    Case Globals.ValueSources.Errored
                        sBackColor = Globals.BackColor_Errored()

                    Case Globals.ValueSources.Remote
                        sBackColor = Globals.BackColor_Remote()

                    ' Any other source, including Undefined after a clear, shows blank text in the
                    ' undefined colour.
                    Case Else
                        '   Value is not set
                        sText = String.Empty
                End Select
            End If

            ' An error message overrides the source colour, but not the TBD display below.
            If mErrMsg <> String.Empty Then
                sBackColor = Globals.BackColor_Errored
            End If

            ' Fractional digits beyond 8 characters are not displayed
            ' If the text is 8 characters or longer, it may use the last
            ' character for special processing
            Dim iDecimal As Integer = sText.IndexOf(System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
            If sText.Length > 8 AndAlso iDecimal >= 0 AndAlso iDecimal < 8 _
                AndAlso sText.ToUpper().IndexOf("E") < 0 Then
                ' Keeps the first 8 characters, so 12345.6789 becomes 12345.67. mTextBoxText
                ' stores the shortened text.
                sText = sText.Substring(0, 8)
            End If

            ' If TBD
            TextBox.Enabled = True
            ' Both the control flag (default True) and the property flag must be set. TBD then
            ' replaces the text and colour, including any error colour, and disables the box.
            If ToBeCalculated And mProperty.ToBeCalculated Then
                TextBox.Enabled = False
                sBackColor = Globals.BackColor_Calculated()
                sText = "TBD"
            End If

            '   Set the product to display
            TextBox.BackColor = sBackColor
            TextBox.Text = sText
            ' Must match the text just set, because SaveNewValue compares against it.
            mTextBoxText = sText
            '   put in the units label
            UnitsLabel.Text = sUnits

        End If
    End Sub
    '*    Method: CheckError
    '*   Purpose: Check if there is an error condition in the value or state
    '*    Inputs:
    '*   Outputs: the error message is set through SetError (empty - no error)
    Public Sub CheckError()

        Dim errMsg As String = String.Empty

        If Not mProperty Is Nothing Then
            Dim p As DoubleParameter = mProperty.GetDoubleParameter()
            If Not p Is Nothing Then
                ' The range checks come first. NaN fails both comparisons, so it reaches the IsNaN
                ' branch.
                If Not p.ValidateValue Then
                    Dim dValue As Double = p.Value
                    If dValue < p.MinValue Then
                        ' For example, MinValue 0 with a value of -5 gives the translated value
                        ' word followed by " < 0".
                        errMsg = String.Format(Translator.Instance.tValue.Translated(0) & " < {0}", p.MinValue)
                    ElseIf p.MaxValue < dValue Then
                        errMsg = String.Format("{0} < " & Translator.Instance.tValue.Translated(0), p.MaxValue)
                    ElseIf Double.IsNaN(dValue) Then
                        errMsg = Translator.Instance.tValueNotNumber.Translated(0)
                    Else
                        errMsg = Translator.Instance.tValueInvalid.Translated(0)
                    End If
                ElseIf IsInteger Then
                    ' Checked only for a valid value. Integer.Parse rejects a decimal point, as in
                    ' 2.5, and anything outside the Int32 range.
                    Try
                        Dim iValue As Integer = Integer.Parse(p.Text)
                    Catch ex As Exception
                        errMsg = Translator.Instance.tValueNotInteger.Translated(0)
                    End Try
                End If
            End If
        End If
        ' Always called, so an empty message clears any earlier error.
        SetError(errMsg)
    End Sub
    '*    Method: SetError [Overrideable]
    '*   Purpose: Set the ctl_error_provider error message and the text box fore/back
    '*            colors based on conditions.
    '*    Inputs:  _errMsg as String - empty string for no error; otherwise string with error
    '*   Outputs: mErrMsg member variable to hold last error message
    Public Overridable Sub SetError(ByVal _errMsg As String)
        ' Save the new error message
        mErrMsg = _errMsg

        ' Set the text and fore/back colors based on the error
        ErrorProvider.SetError(TextBox, mErrMsg)
        ' Every SetError repaints, so both CheckError and SetError("") refresh the display.
        UpdateUI()
    End Sub
    '*    Method: KeyPress_Handler() [Overrideable]
    '*   Purpose: On the keypress event for enter - disables the beep associated
    '*            with the enter key.
    '*    Inputs:
    Protected Overridable Sub KeyPress_Handler(ByVal sender As Object, _
                                              ByVal e As System.Windows.Forms.KeyPressEventArgs) _
                                              Handles TextBox.KeyPress
        ' Swallowing Enter stops the single-line TextBox beep. The save itself happens in the
        ' KeyDown handler.
        If e.KeyChar = CType(ChrW(Keys.Enter), Char) Then
            e.Handled = True
        End If
    End Sub
    '*    Method: Control_ReturnKeyDown [Overrideable]
    '*   Purpose: On the keydown event for enter - saves the value if different
    '*            and set the text select to the value editbox
    '*    Inputs:
    Protected Overridable Sub Control_ReturnKeyDown(ByVal sender As Object, _
                                                    ByVal e As System.Windows.Forms.KeyEventArgs) _
                                                    Handles TextBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Focus and SelectAll afterwards leave the saved text selected for the next entry.
            SaveNewValue()
            TextBox.Focus()
            TextBox.SelectAll()
        End If
    End Sub
    '*    Method: Control_Leave [Overrideable]
    '*   Purpose: On the Leave event - saves the value if different
    '*    Inputs: EventArgs
    Protected Overridable Sub Control_Leave(ByVal sender As Object, _
                                           ByVal e As System.EventArgs) _
                                           Handles MyBase.Leave
        ' Leave and LostFocus can both fire for one focus change. A repeat call saves only if the
        ' text still differs from mTextBoxText.
        SaveNewValue()
    End Sub
    '*    Method: Control_LostFocus [Overrideable]
    '*   Purpose: On the LostFocus event - saves the value if different
    '*    Inputs: EventArgs
    Protected Overridable Sub Control_LostFocus(ByVal sender As Object, _
                                               ByVal e As System.EventArgs) _
                                               Handles MyBase.LostFocus
        SaveNewValue()
    End Sub
    '*    Method: Units_MouseUp [Overrideable]
    '*   Purpose: On the mouse up event with right button - show the context 
    '*            menu for the units
    '*    Inputs:    sender As Object
    '*               e As MouseEventArgs
    Protected Overridable Sub Units_MouseUp(ByVal sender As Object, _
                                           ByVal e As System.Windows.Forms.MouseEventArgs) _
                                           Handles UnitsLabel.MouseUp
        '   Use right mouse click to show units menu
        Dim menuPoint As New System.Drawing.Point(e.X, e.Y)
        Select Case e.Button
            ' Only the right button opens the menu.
            Case Windows.Forms.MouseButtons.Right
                '   get the units for the property
                Dim p As DoubleParameter
                ' As in DisplayUnits, mProperty must already be linked.
                p = mProperty.GetDoubleParameter()
                If Not p Is Nothing Then
                    Dim iPropUnits As UnitsDefinition.Units
                    iPropUnits = p.DisplayUnits()
                    ' The list is built for the units currently shown.
                    If mAltUnits <> UnitsDefinition.Units.None Then
                        iPropUnits = mAltUnits
                    End If
                    Dim sUnitSet() As String = UnitsDefinition.UnitStrings(iPropUnits)
                    ' A parameter-specific alternate unit set replaces the standard list when it
                    ' has unit text.
                    If (Not p.AltUnitSet Is Nothing) AndAlso _
                        (Not p.AltUnitSet.UnitsText Is Nothing) Then
                        sUnitSet = p.AltUnitSet.UnitsText
                    End If
                    Dim n As Integer = sUnitSet.Length
                    ' With one choice or none there is nothing to switch to, so no menu is shown.
                    If 1 < n Then
                        ' Cleared each time so items do not pile up. Menu item indexes then match
                        ' sUnitSet indexes, which the Checked line relies on.
                        UnitsMenu.MenuItems.Clear()
                        Dim i As Integer
                        For i = 0 To n - 1
                            UnitsMenu.MenuItems.Add(sUnitSet(i), _
                                New _
                                EventHandler(AddressOf UnitsMenu_Click))

                            ' Ticks the entry that matches the units currently shown.
                            If UnitsDefinition.UnitsText(iPropUnits) = _
                                sUnitSet(i) Then
                                UnitsMenu.MenuItems.Item(i).Checked = True
                            End If
                        Next
                        ' menuPoint is in label coordinates, so the menu opens at the click.
                        UnitsMenu.Show(UnitsLabel, menuPoint)
                    End If
                End If
        End Select
    End Sub
    '*    Method: UnitsMenu_Click [Overrideable]
    '*   Purpose: On the Click event - set the new units for the property
    '*             and update the UI and raise the event for listeners.
    '*    Inputs: sender As Object
    '*            e As EventArgs
    '*   Outputs: mAltUnits - EMPTY if same as property units;
    '*                      otherwise set to clicked unit enumeration
    Protected Overridable Sub UnitsMenu_Click(ByVal sender As Object, _
                                              ByVal e As EventArgs)
        ' sender is the clicked menu item - convert it to a menu item
        If sender.GetType Is GetType(MenuItem) Then
            Dim item As MenuItem = CType(sender, MenuItem)
            Dim sUnits As String = item.Text
            ' Get the property
            Dim p As DoubleParameter = mProperty.GetDoubleParameter

            'Exit if property is undefined
            If p Is Nothing Then
                Return
            End If

            '   Set the new units and update the UI
            ' mAltUnits is the alternate display units for this control
            mAltUnits = UnitsDefinition.UnitsFromString(sUnits)
            ' Picking the property's own units resets the override to None, so the display follows
            ' the property's units again.
            If mAltUnits = p.DisplayUnits() Then
                mAltUnits = UnitsDefinition.Units.None
            End If
            ' ValueUpdated is raised here even though only the display units changed.
            Me.UpdateUI()
            '   Raise the event for any listeners
            RaiseValueUpdatedEvent()
        End If
    End Sub
    '   CONTROL EVENTS and EVENT DEFINITIONS
    '       New value has been saved (did not correct an error)
    Public Event ValueUpdated()

    '*   Method: RaiseValueUpdatedEvent
    '*  Purpose: Raise an event to listeners that the value has been
    '*           updated and entered into the system (set back to the system)
    Protected Sub RaiseValueUpdatedEvent()
        ' Raised after a value is saved or cleared, and after a units choice.
        RaiseEvent ValueUpdated()
    End Sub

End Class
