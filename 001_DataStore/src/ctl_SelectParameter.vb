Option Explicit On 
Option Strict On

Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Binds a drop-down list to an integer parameter in the data store, mapping between list positions
''' and stored values through the enum table on the linked PropertyNode. LinkToModel attaches the
''' property, and Add should come after it: items added with no property are not recorded as enum
''' entries, and list positions then no longer match the enum table. Changes flow both ways. A
''' ValueChanged notification calls UpdateUI to select and colour the item, and a user selection
''' writes the value back with an undo mark, a script record and an optional pre-save veto. The
''' mSelectedIndexSet flag keeps UpdateUI's own selections from being saved as user edits.
''' </summary>
Public Class ctl_SelectParameter

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Datastore related Code "

    Dim mMyStore As ObjectNode = Nothing
    Dim WithEvents mProperty As PropertyNode = Nothing

    ''' <summary>
    ''' Reading maps the selected position to its enum value when that value is an Integer; with no
    ''' property, or a value that is not an Integer, it returns the raw SelectedIndex. Writing maps
    ''' a value to its position, and any exception clears the selection to -1.
    ''' </summary>
    Public Property ApplicationValue() As Integer
        Get
            If (Not (mProperty Is Nothing)) Then
                Dim _selected As Object = mProperty.EnumValue(Me.SelectedIndex)
                If (Not (_selected Is Nothing)) Then
                    If (_selected.GetType() Is GetType(Integer)) Then
                        Dim _selected_int As Integer = CInt(_selected)
                        Return (_selected_int)
                    End If
                End If
            End If
            Return (Me.SelectedIndex)
        End Get
        Set(ByVal Value As Integer)
            Try
                If (Not (mProperty Is Nothing)) Then
                    Dim _index As Integer = mProperty.EnumIndex(Value)
                    Me.SelectedIndex = _index
                Else
                    Me.SelectedIndex = -1
                End If

            Catch ex As Exception
                Me.SelectedIndex = -1

            End Try
        End Set
    End Property

    'indicates to the SelectedIndexChanged handler that it should not attempt to set the datastore parameter value 
    Dim mSelectedIndexSet As Boolean = False

    Public Property SelectedIndexSet() As Boolean
        Get
            Return (mSelectedIndexSet)
        End Get
        Set(ByVal value As Boolean)
            mSelectedIndexSet = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default, so PreSaveAction is raised only after the owner turns this on.
    ''' </summary>
    Dim mEnableSaveActions As Boolean = False

    'Property to determine whether a selection change triggers the pre save action
    'This property should be true when the user has modified the value and is attempting to save
    'it and should be false when the control is being set by the program.
    Public Property EnableSaveActions() As Boolean
        Get
            Return (mEnableSaveActions)
        End Get
        Set(ByVal value As Boolean)
            mEnableSaveActions = value
        End Set
    End Property

    ''' <summary>
    ''' When True, UpdateUI disables the list and shows it bold in the constant colour, the same as
    ''' a Constant source.
    ''' </summary>
    Protected mIsCalculated As Boolean = False
    Public Overridable Property IsCalculated() As Boolean
        Get
            Return mIsCalculated
        End Get
        Set(ByVal value As Boolean)
            mIsCalculated = value
        End Set
    End Property

#End Region

#Region " Translation methods "
    Protected mNativeAccName As String = String.Empty
    Public ReadOnly Property NativeAccName() As String
        Get
            Return mNativeAccName
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base property so that the first non-empty name assigned is kept as the native
    ''' text StopTranslation restores. Assignments made through a base-class reference skip this
    ''' setter and are not captured.
    ''' </summary>
    Public Shadows Property AccessibleName() As String
        Get
            Return MyBase.AccessibleName
        End Get
        Set(ByVal value As String)
            If mNativeAccName = String.Empty Then
                mNativeAccName = value
            End If
            MyBase.AccessibleName = value
        End Set
    End Property

    Protected mNativeAccDesc As String = String.Empty
    Public ReadOnly Property NativeAccDesc() As String
        Get
            Return mNativeAccDesc
        End Get
    End Property
    Public Shadows Property AccessibleDescription() As String
        Get
            Return MyBase.AccessibleDescription
        End Get
        Set(ByVal value As String)
            If mNativeAccDesc = String.Empty Then
                mNativeAccDesc = value
            End If
            MyBase.AccessibleDescription = value
        End Set
    End Property
    ''' <summary>
    ''' Always translates from the stored native strings, so repeated calls never translate text
    ''' that is already translated.
    ''' </summary>
    Public Sub StartTranslation()
        Dim _translator As Translator = Translator.Instance()
        Dim _accName As String = _translator.TranslateAccName(Me, mNativeAccName)
        MyBase.AccessibleName = _accName
        Dim _accDesc As String = _translator.TranslateAccDesc(Me, mNativeAccDesc)
        MyBase.AccessibleDescription = _accDesc
        Me.Refresh()
    End Sub

    Public Sub StopTranslation()
        MyBase.AccessibleName = mNativeAccName
        MyBase.AccessibleDescription = mNativeAccDesc
        Me.Refresh()
    End Sub
#End Region

#Region " Reset / Populate DropDown "

    'link to a specific parameter, after which changes to 
    'parameter value are reflected back.
    Public Sub LinkToModel(ByVal _myDataStore As ObjectNode, ByVal _property As PropertyNode)
        ' A Nothing store changes nothing. A Nothing property still replaces the store but keeps
        ' the old property and skips the refresh; the store is needed later for MarkForUndo.
        If Not (_myDataStore Is Nothing) Then
            mMyStore = _myDataStore
            If Not (_property Is Nothing) Then
                mProperty = _property
                UpdateUI()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Clears the visible list and the property's enum table together so their positions stay
    ''' aligned.
    ''' </summary>
    Public Sub Clear()
        Me.Items.Clear()
        If (Not (mProperty Is Nothing)) Then
            mProperty.ClearEnums()
        End If
    End Sub

    Public Sub Add(ByVal selection As String, ByVal value As Integer)
        Add(selection, value, True)
    End Sub

    Public Sub Add(ByVal selection As String, ByVal value As Integer, ByVal valid As Boolean)
        Dim _translator As Translator = Translator.Instance()
        ' The translated text is both shown in the list and stored as the enum item's label.
        Dim _translated As String = _translator.Translate(selection, 0)
        Me.Items.Add(_translated)
        If (Not (mProperty Is Nothing)) Then
            mProperty.AddEnumItem(_translated, value, valid)

        End If
    End Sub
#End Region

#Region " update from data store "


    Private Sub UpdateProperty_Handler(ByVal _reason As PropertyNode.Reasons) Handles mProperty.PropertyChanged
        If (_reason = PropertyNode.Reasons.ValueChanged) Then
            UpdateUI()
        End If
    End Sub

    Public Sub UpdateUI()
        If (Not (mProperty Is Nothing)) Then
            Dim _parameter As IntegerParameter = mProperty.GetIntegerParameter()
            ' Clamps to the last item when the enum position is past the end of the list, e.g.
            ' position 5 with 3 items becomes 2.
            Dim _valueIndex As Integer = mProperty.EnumIndex(_parameter.Value)
            If (_valueIndex > (Me.Items.Count - 1)) Then
                _valueIndex = Me.Items.Count - 1
            End If

            Dim _myColour As Color = Globals.BackColor_Undefined
            ' Needs a parent control, because the font is built from Parent.Font. Constant values
            ' and calculated controls are shown read-only in bold.
            If (_parameter.Source = Globals.ValueSources.Constant Or Me.IsCalculated = True) Then
                Me.Enabled = False
                Me.Font = New Font(Me.Parent.Font, FontStyle.Bold)
                _myColour = Globals.BackColor_Constant

            Else
                Me.Enabled = True
                Me.Font = New Font(Me.Parent.Font, FontStyle.Regular)
                Select Case _parameter.Source

                    Case Globals.ValueSources.Calculated
                        _myColour = Globals.BackColor_Calculated

                    Case Globals.ValueSources.Defaulted
                        _myColour = Globals.BackColor_Defaulted

                    Case Globals.ValueSources.UserEntered
                        _myColour = Globals.BackColor_UserEntered

                    Case Globals.ValueSources.Remote
                        _myColour = Globals.BackColor_Remote

                    Case Globals.ValueSources.Errored
                        _myColour = Globals.BackColor_Errored

                    ' A source not listed here clears the selection and keeps the undefined
                    ' colour.
                    Case Else
                        _valueIndex = -1

                End Select
            End If

            ' An entry added with valid set to False gets the warning colour, unless the source is
            ' already Errored.
            If (_parameter.Source <> Globals.ValueSources.Errored) Then
                Dim _valid As Boolean = mProperty.EnumValid(_valueIndex)
                If (Not (_valid)) Then
                    _myColour = Globals.BackColor_Warning
                End If
            End If

            ' An error message from SetError overrides every other colour, then a one-item list
            ' gets the calculated colour. Before any SetError call mErrMsg is Nothing, which VB
            ' compares equal to "".
            If mErrMsg <> "" Then
                _myColour = Globals.BackColor_Errored
            ElseIf Me.Items.Count = 1 Then
                _myColour = Globals.BackColor_Calculated
            End If

            ' The flag makes the SelectedIndexChanged handler ignore this programmatic change. If
            ' the assignment throws, the first item is selected instead.
            mSelectedIndexSet = True
            Try
                Me.BackColor = _myColour
                Me.SelectedIndex = _valueIndex
            Catch ex As Exception
                Me.SelectedIndex = 0
            End Try
            mSelectedIndexSet = False
        End If
    End Sub
#End Region

#Region " Update Datastore on signalling from  combo box "
    'Save actions to allow control of data before storing
    Public Delegate Sub PreSaveActionEventHandler(ByRef _value As Integer, ByRef _saveOK As Boolean)
    ''' <summary>
    ''' Handlers receive the new value and a save flag by reference. Setting the flag to False
    ''' reverts the selection, and changing the value changes what is stored.
    ''' </summary>
    Public Event PreSaveAction As PreSaveActionEventHandler

    'Save actions to allow control of data after storing
    Public Delegate Sub ValueUpdatedEventHandler()
    Public Event ValueUpdated As ValueUpdatedEventHandler
    Dim mErrMsg As String

    ''' <summary>
    ''' Stores the message, passes it to ErrorProvider and recolours at once through UpdateUI; an
    ''' empty message removes the error colour.
    ''' </summary>
    Public Sub SetError(ByVal _errMsg As String)
        mErrMsg = _errMsg
        ErrorProvider.SetError(Me, mErrMsg)
        UpdateUI()
    End Sub

    Private Sub ComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SelectedIndexChanged
        ' Ignored when unlinked, while the flag marks a programmatic change, or when the list has
        ' one item or none, so single-choice lists never write back.
        If (Not (mProperty Is Nothing) AndAlso _
            Not (mSelectedIndexSet) AndAlso _
            (Me.Items.Count > 1)) Then

            Dim _parameter As IntegerParameter = mProperty.GetIntegerParameter()
            Dim _valueIndex As Integer = mProperty.EnumIndex(_parameter.Value)
            If (_valueIndex > (Me.Items.Count - 1)) Then
                _valueIndex = Me.Items.Count - 1
            End If

            'if the new value is not equal to the old value then go on
            Dim _selected As Object = mProperty.EnumValue(Me.SelectedIndex)
            ' If EnumValue returns Nothing, CInt gives 0, so the comparison below uses value 0.
            Dim _selected_int As Integer = CInt(_selected)
            ' Reselecting the stored value writes nothing, adds no undo mark and raises no events.
            If (_parameter.Value <> _selected_int) Then
                'handle presave action event, if any
                If (EnableSaveActions) Then
                    Dim _saveOK As Boolean = True
                    RaiseEvent PreSaveAction(_selected_int, _saveOK)
                    If Not (_saveOK) Then
                        mSelectedIndexSet = True
                        Try
                            ' Goes back to the stored value's position with the flag set, so the
                            ' revert is not itself saved.
                            Me.SelectedIndex = _valueIndex
                        Catch ex As Exception
                            Me.SelectedIndex = 0
                        End Try
                        mSelectedIndexSet = False
                        Exit Sub
                    End If
                End If

                _parameter.Value = _selected_int
                _parameter.Source = Globals.ValueSources.UserEntered

                ' The undo mark is placed before SetParameter stores the new value. The change is
                ' then recorded as a script line, and ValueUpdated fires last.
                mMyStore.MarkForUndo(Translator.Instance().tSelectionChange.Translated(0))
                mProperty.SetParameter(_parameter)
                'record the change
                DataStore.RecordScript(_parameter)


                RaiseEvent ValueUpdated()
            End If
        End If
    End Sub

#End Region

End Class
