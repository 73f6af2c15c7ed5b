Imports System.Runtime.Serialization
Imports System.IO
''' <summary>
''' Base for serializable tree nodes: it keeps an ID, a parent link, an events flag, the mark levels
''' used for undo and redo, and a creation timestamp, and it provides helpers for splitting dotted
''' path IDs.
''' </summary>
<Serializable()> Public MustInherit Class Node
    Implements ISerializable

    Public Sub New()
        'Empty Constructor - Used by "Node:New(Serializationinfo, StreamingContext)"
    End Sub
    Protected Sub New(ByVal _myID As String, ByVal _parent As Node)
        Me.New()
        ' A null or empty ID leaves mMyID at its String.Empty initializer.
        If _myID IsNot Nothing AndAlso _myID <> String.Empty Then
            mMyID = _myID
        End If
        mParent = _parent
        ' The deserialization constructor overwrites this with the stored timestamp.
        mTimestamp = DateTime.Now
    End Sub

    Public Overridable Sub GetObjectData(ByVal _info As SerializationInfo, ByVal _context As StreamingContext) Implements ISerializable.GetObjectData
        ' On any failing AddValue the handler reports it and Resume Next continues with the
        ' following statement, so one bad entry does not stop the rest from being written.
        On Error GoTo Finished
        With _info
            ' mParent is not written, so a deserialized node starts with Parent as Nothing.
            .AddValue(sMyID, mMyID, GetType(String))
            .AddValue(sEventsEnabled, mEventsEnabled, GetType(Boolean))
            .AddValue(sMarkLevel, mMarkLevel, GetType(Integer))
            .AddValue(sAddMarkLevel, mAddMarkLevel, GetType(Integer))
            .AddValue(sRemoveMarkLevel, mRemoveMarkLevel, GetType(Integer))
            .AddValue(sTimestamp, mTimestamp, GetType(DateTime))
        End With
        ' Saving records the current mark level as saved, so DataHasChangedSince(True, ...)
        ' returns False until the mark level moves again.
        mSaveLevel = mMarkLevel
        Exit Sub
Finished:
        ErrorHandler.SerializationError(Me, Err)
        Resume Next
    End Sub

    Public Sub New(ByVal _info As SerializationInfo, ByVal _context As StreamingContext)
        Me.New()

        On Error GoTo Finished
        With _info
            ' Keys must match the ones written in GetObjectData; a failed read is reported and the
            ' field keeps its initializer value.
            mMyID = .GetValue(sMyID, GetType(String))
            mEventsEnabled = .GetValue(sEventsEnabled, GetType(Boolean))
            mMarkLevel = .GetValue(sMarkLevel, GetType(Integer))
            mAddMarkLevel = .GetValue(sAddMarkLevel, GetType(Integer))
            mRemoveMarkLevel = .GetValue(sRemoveMarkLevel, GetType(Integer))
            mTimestamp = .GetValue(sTimestamp, GetType(DateTime))
        End With
        ' A freshly loaded node counts as unchanged since its save.
        mSaveLevel = mMarkLevel
        Exit Sub
Finished:
        ErrorHandler.DeserializationError(Me, Err)
        Resume Next
    End Sub

    '*****
    'Accessors
    Protected Friend ReadOnly Property Parent() As Node
        Get
            Return mParent
        End Get
    End Property

    Protected mParent As Node = Nothing

    Public Property MyID() As String
        Get
            Return mMyID
        End Get
        Set(ByVal Value As String)
            mMyID = Value
        End Set
    End Property
    Protected Const sMyID As String = "MyID"
    Protected mMyID As String = String.Empty

    Public ReadOnly Property MyCompressedID() As String
        Get
            ' Removes spaces only, for example "Input Voltage" becomes "InputVoltage".
            Return mMyID.Replace(" ", "")
        End Get
    End Property

    Public Property EventsEnabled() As Boolean
        Get
            Return mEventsEnabled
        End Get
        Set(ByVal Value As Boolean)
            mEventsEnabled = Value
        End Set
    End Property
    Protected Const sEventsEnabled As String = "EventsEnabled"
    Protected mEventsEnabled As Boolean = False

    Protected Friend Property MarkLevel() As Integer
        Get
            Return mMarkLevel
        End Get
        Set(ByVal Value As Integer)
            mMarkLevel = Value
        End Set
    End Property
    Protected Const sMarkLevel As String = "MarkLevel"
    Protected mMarkLevel As Integer = 0
    Protected mSaveLevel As Integer = 0

    Protected Friend Property AddMarkLevel() As Integer
        Get
            Return mAddMarkLevel
        End Get
        Set(ByVal Value As Integer)
            mAddMarkLevel = Value
        End Set
    End Property
    Protected Const sAddMarkLevel As String = "AddMarkLevel"
    Protected mAddMarkLevel As Integer = 0

    Protected Friend Property RemoveMarkLevel() As Integer
        Get
            Return mRemoveMarkLevel
        End Get
        Set(ByVal Value As Integer)
            mRemoveMarkLevel = Value
        End Set
    End Property
    Protected Const sRemoveMarkLevel As String = "RemoveMarkLevel"
    ''' <summary>
    ''' Starts at Integer.MaxValue, while AddMarkLevel starts at 0.
    ''' </summary>
    Protected mRemoveMarkLevel As Integer = Integer.MaxValue

    Public ReadOnly Property Timestamp() As DateTime
        Get
            Return mTimestamp
        End Get
    End Property
    Private Const sTimestamp As String = "Timestamp"
    Private mTimestamp As DateTime = DateTime.MinValue

    '*****
    'Utility procedures for path IDs
    Protected Sub SplitFirst(ByRef _path As String, ByRef _id As String, ByRef _subpath As String)
        ' A null path leaves _id and _subpath untouched. Because _path is ByRef, the caller's
        ' string comes back trimmed. For example "a.b.c" gives _id "a" and _subpath "b.c", and "a"
        ' gives _id "a" and an empty _subpath.
        If _path Is Nothing Then Exit Sub
        TrimPath(_path)
        Dim Pos As Integer = _path.IndexOf(".")
        If Pos = -1 Then
            _id = _path
            _subpath = String.Empty
        Else
            _id = _path.Substring(0, Pos)
            _subpath = _path.Substring(Pos + 1)
        End If
    End Sub

    ''' <summary>
    ''' Splits at the last dot instead of the first: "a.b.c" gives _subpath "a.b" and _id "c".
    ''' </summary>
    Protected Sub SplitLast(ByRef _path As String, ByRef _subpath As String, ByRef _id As String)
        If _path Is Nothing Then Exit Sub
        TrimPath(_path)
        Dim Pos As Integer = _path.LastIndexOf(".")
        If Pos = -1 Then
            _subpath = String.Empty
            _id = _path
        Else
            _subpath = _path.Substring(0, Pos)
            _id = _path.Substring(Pos + 1)
        End If
    End Sub

    ''' <summary>
    ''' Whitespace is trimmed before the dots, so " .a.b. " becomes "a.b", but ". a" becomes " a"
    ''' with its inner space kept.
    ''' </summary>
    Protected Sub TrimPath(ByRef _path As String)
        _path = _path.Trim()
        _path = _path.TrimStart("."c)
        _path = _path.TrimEnd("."c)
    End Sub

    Protected Function IsPath(ByRef _path As String) As Boolean
        If _path Is Nothing Then Return False
        TrimPath(_path)
        If _path = String.Empty Then Return False

        Dim Pos As Integer = _path.IndexOf(".")
        ' Leading dots are already trimmed, so any dot that remains is at a position above zero
        ' and the string holds at least two segments.
        If 0 < Pos Then
            Return True
        End If
        Return False
    End Function

    Protected Function IsID(ByRef _id As String) As Boolean
        If _id Is Nothing Then Return False
        TrimPath(_id)
        If _id = String.Empty Then Return False

        Dim Pos As Integer = _id.IndexOf(".")
        ' After trimming, a non-empty string with no dot counts as a single ID, for example
        ' "..a.." becomes "a".
        If Pos = -1 Then
            Return True
        End If
        Return False
    End Function

    '*****
    'Undo/Redo
    Protected Friend MustOverride Sub MarkUndoLevel(ByVal _level As Integer)

    Protected Friend MustOverride Function UndoLevel(ByVal _level As Integer) As Boolean

    Protected Friend MustOverride Function RedoLevel(ByVal _level As Integer) As Boolean

    ''' <summary>
    ''' Setting both levels to zero makes the node compare as unchanged since its save; AddMarkLevel
    ''' and RemoveMarkLevel are not reset.
    ''' </summary>
    Public Overridable Sub ClearUndoRedo()
        mMarkLevel = 0
        mSaveLevel = 0
    End Sub

    ''' <summary>
    ''' This base version ignores _timestamp and returns False whenever _checkingSave is False.
    ''' </summary>
    Public Overridable Function DataHasChangedSince(ByVal _checkingSave As Boolean, ByVal _timestamp As DateTime) As Boolean
        If _checkingSave Then
            If mSaveLevel <> mMarkLevel Then
                Return True
            End If
        End If
        Return False
    End Function

End Class

''' <summary>
''' Integer parameter with inclusive bounds; setting Value, MinValue or MaxValue revalidates and
''' switches Source to Errored while the value is out of range.
''' </summary>
<Serializable()> Public Class IntegerParameter
    Inherits Parameter

#Region "Instance Management"
    '*****
    'Instance Declaration
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Assigns the field directly, so no validation or change of Source happens here.
    ''' </summary>
    Public Sub New(ByVal _default As Integer)
        mValue = _default
    End Sub

    ''' <summary>
    ''' Copies fields directly, including the last valid source, without running ValidateValue.
    ''' </summary>
    Protected Friend Sub New(ByVal _parameter As IntegerParameter)
        MyBase.New(_parameter)

        mValue = _parameter.Value
        mMinValue = _parameter.MinValue
        mMaxValue = _parameter.MaxValue
        mLastValidSource = _parameter.mLastValidSource
    End Sub

    Public Overrides Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(_info, _context)
        On Error GoTo Finished
        With _info
            .AddValue(sValue, mValue, GetType(Integer))
            .AddValue(sMinValue, mMinValue, GetType(Integer))
            .AddValue(sMaxValue, mMaxValue, GetType(Integer))
        End With
        Exit Sub
Finished:
        ErrorHandler.SerializationError(Me, Err)
        Resume Next
    End Sub

    Public Sub New(ByVal _info As SerializationInfo, ByVal _context As StreamingContext)
        MyBase.New(_info, _context)
        ' These preset values are what remain if a read below fails; Nothing for an Integer is 0,
        ' so the fallback range is 0 to Integer.MaxValue.
        mValue = Nothing
        mMinValue = Nothing
        mMaxValue = Integer.MaxValue

        On Error GoTo Finished
        With _info
            mValue = .GetValue(sValue, GetType(Integer))
            mMinValue = .GetValue(sMinValue, GetType(Integer))
            mMaxValue = .GetValue(sMaxValue, GetType(Integer))
        End With
        Exit Sub
Finished:
        ErrorHandler.DeserializationError(Me, Err)
        Resume Next
    End Sub
#End Region

    '*****
    'Accessors
    Private Const sValue As String = "IntegerValue"
    ''' <summary>
    ''' Nothing gives 0, so by default MinValue is 0 and any negative Value is flagged Errored.
    ''' </summary>
    Private mValue As Integer = Nothing
    Private Const sMinValue As String = "MinValue"
    Protected mMinValue As Integer = Nothing
    Private Const sMaxValue As String = "MaxValue"
    Protected mMaxValue As Integer = Integer.MaxValue

    Public Overloads Property Value() As Integer
        Get
            Return mValue
        End Get
        Set(ByVal Value As Integer)
            ' An out-of-range value is still stored; ValidateValue only changes Source to mark it.
            mValue = Value
            ValidateValue()
        End Set
    End Property

    Public Property MinValue() As Integer
        Get
            Return mMinValue
        End Get
        Set(ByVal Value As Integer)
            mMinValue = Value
            ValidateValue()
        End Set
    End Property

    Public Property MaxValue() As Integer
        Get
            Return mMaxValue
        End Get
        Set(ByVal Value As Integer)
            mMaxValue = Value
            ValidateValue()
        End Set
    End Property

    Public Overloads Function Text() As String
        Return ValueString()
    End Function

    Public Overrides Function ValueString(Optional ByVal WithUnits As Boolean = True) As String
        Return Value.ToString
    End Function

    Public Overrides Function TypeString() As String
        Return "integer"
    End Function

    Public Overrides Function EnumString() As String
        Return Parent.EnumName(CObj(Value))
    End Function

    ''' <summary>
    ''' A name that the parent node recognizes as an enum entry wins over numeric parsing. Otherwise
    ''' "12" parses to 12 and "abc" makes Integer.Parse throw, which returns False with Value
    ''' unchanged. An out-of-range number still returns True, with Source set to Errored.
    ''' </summary>
    Public Overrides Function ParseAndSetValue(ByVal _value As String) As Boolean
        Dim Selector As Object = Nothing
        If Not mParentNode Is Nothing Then
            Selector = mParentNode.EnumValue(_value)
        End If
        If Selector Is Nothing Then
            Try
                Value = Integer.Parse(_value)
            Catch ex As Exception
                Return False
            End Try
        Else
            Value = Selector
        End If
        Return True
    End Function

    '*****
    'Validation
    Private mLastValidSource As ValueSources = ValueSources.LowLimit
    ''' <summary>
    ''' Example with MinValue 0 and MaxValue 10: a UserEntered source and Value 12 record
    ''' UserEntered, set Source to Errored and return False. A later Value of 5 leaves the recorded
    ''' source in place, passes the bounds and puts Source back to UserEntered.
    ''' </summary>
    Public Function ValidateValue() As Boolean
        If Source = ValueSources.Constant Then Return True 'Constant values don't need validation
        If Source <> ValueSources.Errored Then mLastValidSource = Source
        If (Value < MinValue) Or (MaxValue < Value) Then
            Source = ValueSources.Errored
            Return False
        End If
        If Source = ValueSources.Errored Then
            ' If nothing valid was ever recorded, Source stays Errored even after the value comes
            ' back into range.
            If mLastValidSource <> ValueSources.LowLimit Then Source = mLastValidSource
        End If
        Return True
    End Function

    Public Overrides Sub Copy()
        Utilities.CopyToClipboard(Value)
    End Sub
End Class
