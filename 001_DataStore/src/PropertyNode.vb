' Defines a data-store property node whose value lives in a history list of typed Parameter
' objects, together with a rectangle-valued parameter type. Undo and redo work through mark
' levels: each stored parameter has a MaxMarkLevel, and GetParameter picks the first entry whose
' MaxMarkLevel reaches the node's current MarkLevel. SetParameter, MarkUndoLevel, UndoLevel and
' RedoLevel all edit that list or MarkLevel and must stay consistent, because every getter,
' RemoteCommand and SetValue read the value back through GetParameter. An optional list of named
' options maps names to values for text lookups. Value changes raise PropertyChanged and are
' passed on to a parent ObjectNode.
Imports System.Runtime.Serialization

#Region " PropertyNode "

<Serializable()> _
Public Class PropertyNode
    Inherits Node

#Region " Declarations "
    ''' <summary>
    ''' Key under which the parameter history list is stored in the serialization stream.
    ''' </summary>
    Protected Const sParameterList As String = "ParameterList"
    ''' <summary>
    ''' Parameter history, oldest first. The tail is the newest value and carries MaxMarkLevel
    ''' Integer.MaxValue until an undo mark freezes it. Elements are expected to be Parameter
    ''' instances; ResetParentReferences clears the whole list if one is not.
    ''' </summary>
    Protected Friend mParameterList As New ArrayList
    Protected Const sSymbol As String = "Symbol"
    Protected mSymbol As String = String.Empty

    ''' <summary>
    ''' Set only through ToBeCalculated, so that a StateChanged event fires only on a real change.
    ''' It is not serialized.
    ''' </summary>
    Private mToBeCalculated As Boolean = False

    ''' <summary>
    ''' Friend so that code in the same assembly can set it directly and skip the property. It is
    ''' not serialized, and changing it raises no event.
    ''' </summary>
    Friend mQueryOnly As Boolean = False

    ''' <summary>
    ''' Unit set applied when parsing Double and Single values in SetValue, and copied onto the
    ''' copies that GetDoubleParameter returns. It is not serialized by this class.
    ''' </summary>
    Protected mAltUnitSet As UnitsSystem.UnitSet

#End Region

#Region " Methods "

#Region " Property "

    Public Property Symbol() As String
        Get
            Return mSymbol
        End Get
        Set(ByVal Value As String)
            mSymbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Removes only space characters; tabs and other whitespace are kept.
    ''' </summary>
    Public ReadOnly Property CompressedSymbol() As String
        Get
            Return mSymbol.Replace(" ", "")
        End Get
    End Property

    Public Property ToBeCalculated() As Boolean
        Get
            Return mToBeCalculated
        End Get
        Set(ByVal value As Boolean)
            ' The guard means that assigning the same value again raises no StateChanged event.
            If mToBeCalculated <> value Then
                mToBeCalculated = value
                RaisePropertyUpdatedEvent(Reasons.StateChanged)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A plain flag with no event and no check, unlike ToBeCalculated.
    ''' </summary>
    Public Property QueryOnly() As Boolean
        Get
            Return mQueryOnly
        End Get
        Set(ByVal value As Boolean)
            mQueryOnly = value
        End Set
    End Property

#Region " BUGBUG - OOP - Violation in Property Node "
    ''' <summary>
    ''' Holds a reference only; the unit set is neither copied nor validated here.
    ''' </summary>
    Public Property AltUnitSet() As UnitsSystem.UnitSet
        Get
            Return mAltUnitSet
        End Get
        Set(ByVal Value As UnitsSystem.UnitSet)
            mAltUnitSet = Value
        End Set
    End Property
#End Region
#End Region

#Region " Enumerator Manipulation "

#Region "EnumItem inner class"

    ''' <summary>
    ''' One named option: its name with spaces removed, its value, and whether it is currently
    ''' valid.
    ''' </summary>
    Friend Class EnumItem
        Public mName As String
        Public mValue As Object
        Public mValid As Boolean

        Public Sub New(ByVal name As String, ByVal value As Object, ByVal valid As Boolean)
            ' Spaces are stripped at insertion, so "Low Gain" is stored as "LowGain". Name lookups
            ' compare case-insensitively against this stripped form.
            mName = name.Replace(" ", "")
            mValue = value
            mValid = valid
        End Sub

    End Class

#End Region

    ''' <summary>
    ''' Returns Nothing, not an empty list, when no options exist or the list was cleared. Callers
    ''' must test for Nothing before iterating.
    ''' </summary>
    Friend Function EnumList() As ArrayList
        Dim List As ArrayList = Nothing

        If mEnumList IsNot Nothing AndAlso 0 < mEnumList.Count Then
            List = mEnumList
        End If

        Return List
    End Function

    ''' <summary>
    ''' Created lazily by AddEnumItem or ClearEnums. It stays Nothing until one of them runs.
    ''' </summary>
    Private mEnumList As ArrayList

    ''' <summary>
    ''' Always leaves an empty list allocated, so EnumList still returns Nothing afterwards and
    ''' AddEnumItem appends to a fresh list.
    ''' </summary>
    Public Sub ClearEnums()
        If mEnumList IsNot Nothing Then
            mEnumList.Clear()
            mEnumList = Nothing
        End If
        mEnumList = New ArrayList
    End Sub

    ''' <summary>
    ''' Duplicates are not rejected. Every lookup returns the first match, so a later item with the
    ''' same name or value is unreachable by that key.
    ''' </summary>
    Public Sub AddEnumItem(ByVal Name As String, ByVal Value As Object, ByVal Valid As Boolean)
        If mEnumList Is Nothing Then
            mEnumList = New ArrayList
        End If

        Dim EnumItem As EnumItem
        EnumItem = New EnumItem(Name, Value, Valid)
        mEnumList.Add(EnumItem)
    End Sub

    ''' <summary>
    ''' Returns the zero-based position of the first item whose name matches, ignoring case. Returns
    ''' -1 when there are no options, no match, or the name is blank or only quotes.
    ''' </summary>
    Friend Function EnumIndex(ByVal Name As String) As Integer
        If mEnumList IsNot Nothing Then
            ' ParseName takes Name ByRef, so the comparison below uses the trimmed and unquoted
            ' name. For example, "\"high\"" matches an item stored as "High".
            Select Case ParseName(Name)
                Case Globals.ParseError.ParseOK
                    Dim Index As Integer
                    Dim EnumItem As EnumItem

                    For Index = 0 To mEnumList.Count - 1
                        EnumItem = mEnumList(Index)
                        ' ToLower runs on both sides for every item; the input name is not
                        ' space-stripped the way stored names are.
                        If EnumItem.mName.ToLower = Name.ToLower Then
                            Return Index
                        End If
                    Next
            End Select
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Looks up by value rather than name. Returns -1 when nothing matches.
    ''' </summary>
    Friend Function EnumIndex(ByVal Value As Object) As Integer
        If mEnumList IsNot Nothing Then
            Dim Index As Integer
            Dim EnumItem As EnumItem

            For Index = 0 To mEnumList.Count - 1
                EnumItem = mEnumList(Index)
                ' The Object operands are compared with Visual Basic's late-bound =, so numeric
                ' values of different boxed types can match when they are equal in value.
                If EnumItem.mValue = Value Then
                    Return Index
                End If
            Next
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Used by GetStringValue to show a named option instead of a number. Nothing tells the caller
    ''' there is no named option for this value.
    ''' </summary>
    Friend Function EnumName(ByVal Value As Object) As String
        If mEnumList IsNot Nothing Then
            Dim Index As Integer
            Dim EnumItem As EnumItem

            For Index = 0 To mEnumList.Count - 1
                EnumItem = mEnumList(Index)
                If EnumItem.mValue = Value Then
                    Return EnumItem.mName
                End If
            Next
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Out-of-range indexes, negative or at least Count, return Nothing rather than throwing.
    ''' </summary>
    Friend Function EnumName(ByVal Index As Integer) As String
        If mEnumList IsNot Nothing Then
            ' Both comparisons are always evaluated because And does not short-circuit; that is
            ' harmless here since neither can fail.
            If Index >= 0 And Index < mEnumList.Count Then
                Dim EnumItem As EnumItem
                EnumItem = mEnumList(Index)
                Return EnumItem.mName
            End If
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing for an unknown or blank name, so callers cannot tell that apart from an item
    ''' whose value is Nothing.
    ''' </summary>
    Friend Function EnumValue(ByVal Name As String) As Object
        If mEnumList IsNot Nothing Then
            Select Case ParseName(Name)
                Case Globals.ParseError.ParseOK
                    Dim Index As Integer
                    Dim EnumItem As EnumItem

                    For Index = 0 To mEnumList.Count - 1
                        EnumItem = mEnumList(Index)
                        If EnumItem.mName.ToLower = Name.ToLower Then
                            Return EnumItem.mValue
                        End If
                    Next
            End Select
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Index-based value lookup with the same bounds rule as EnumName(Integer).
    ''' </summary>
    Friend Function EnumValue(ByVal Index As Integer) As Object
        If mEnumList IsNot Nothing Then
            If Index >= 0 And Index < mEnumList.Count Then
                Dim EnumItem As EnumItem
                EnumItem = mEnumList(Index)
                Return EnumItem.mValue
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False both for an item marked invalid and for an unknown name.
    ''' </summary>
    Friend Function EnumValid(ByVal Name As String) As Boolean
        If mEnumList IsNot Nothing Then
            Select Case ParseName(Name)
                Case Globals.ParseError.ParseOK
                    Dim Index As Integer
                    Dim EnumItem As EnumItem

                    For Index = 0 To mEnumList.Count - 1
                        EnumItem = mEnumList(Index)
                        If EnumItem.mName.ToLower = Name.ToLower Then
                            Return EnumItem.mValid
                        End If
                    Next
            End Select
        End If

        Return False
    End Function

    ''' <summary>
    ''' Out-of-range indexes read as not valid.
    ''' </summary>
    Friend Function EnumValid(ByVal Index As Integer) As Boolean
        If mEnumList IsNot Nothing Then
            If Index >= 0 And Index < mEnumList.Count Then
                Dim EnumItem As EnumItem
                EnumItem = mEnumList(Index)
                Return EnumItem.mValid
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Value-based validity check using the same late-bound equality as EnumIndex(Object); the
    ''' first matching item decides.
    ''' </summary>
    Friend Function EnumValid(ByVal Value As Object) As Boolean
        If mEnumList IsNot Nothing Then
            Dim Index As Integer
            Dim EnumItem As EnumItem

            For Index = 0 To mEnumList.Count - 1
                EnumItem = mEnumList(Index)
                If EnumItem.mValue = Value Then
                    Return EnumItem.mValid
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Normalises a name in place for lookup: trims it and strips at most one leading and one
    ''' trailing double quote. Reports NotEnoughTokens when nothing is left.
    ''' </summary>
    Private Function ParseName(ByRef Name As String) As Globals.ParseError
        Dim ParseError As Globals.ParseError = Globals.ParseError.ParseOK

        Name = Name.Trim()

        ' The length test comes first so that an empty string never reaches the character index.
        If 0 < Name.Length AndAlso Name(0) = Chr(34) Then ' Chr(34) = Double Quote
            Name = Name.Substring(1)
        End If

        If 0 < Name.Length AndAlso Name(Name.Length - 1) = Chr(34) Then ' Chr(34) = Double Quote
            Name = Name.Substring(0, Name.Length - 1)
        End If

        ' For example, "\"\"" trims to two quotes, both are removed, and the length of 0 yields
        ' NotEnoughTokens.
        If Name.Length = 0 Then
            ParseError = Globals.ParseError.NotEnoughTokens
        End If

        Return ParseError
    End Function

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Builds a node that starts with exactly one history entry, the supplied parameter. The caller
    ''' must pass a non-null parameter, because it is dereferenced at once.
    ''' </summary>
    Friend Sub New(ByVal _id As String, ByVal _symbol As String, ByVal _parentNode As ObjectNode, ByVal _parameter As Parameter)
        MyBase.New(_id, CType(_parentNode, Node))

        ' Taking ownership: the parameter's Parent points back here, and MaxMarkLevel MaxValue
        ' marks it as an unmarked, current value that the next SetParameter may replace.
        _parameter.Parent = Me
        _parameter.MaxMarkLevel = Integer.MaxValue
        mParameterList.Add(_parameter)

        ' A Nothing symbol leaves the field at String.Empty, so Symbol and CompressedSymbol never
        ' return Nothing from this path.
        If _symbol IsNot Nothing Then
            mSymbol = _symbol
        End If
    End Sub

#End Region

#Region " Serializable Interface "

    ''' <summary>
    ''' Writes the base node state first, then only the parameter history and the symbol. Enum
    ''' options, flags and AltUnitSet are not written.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal _info As SerializationInfo, ByVal _context As StreamingContext)
        MyBase.GetObjectData(_info, _context)
        ' The handler is installed after the base call, so a failure inside MyBase.GetObjectData
        ' is not routed to this handler.
        On Error GoTo PropertyNodeSerializeError

        With _info
            ' The whole history, including entries kept for undo and redo, is serialized, not only
            ' the current value.
            .AddValue(sParameterList, mParameterList, GetType(ArrayList))
            .AddValue(sSymbol, mSymbol, GetType(String))
        End With
        Exit Sub

PropertyNodeSerializeError:
        ErrorHandler.SerializationError(Me, Err)

        Resume Next
    End Sub

    ''' <summary>
    ''' Deserialization constructor. It mirrors GetObjectData and must read the same keys.
    ''' </summary>
    Public Sub New(ByVal _info As SerializationInfo, ByVal _context As StreamingContext)
        MyBase.New(_info, _context)

        On Error GoTo PropertyNodeDeserializationError

        With _info
            ' If GetValue fails, the handler reports it and Resume Next skips this assignment,
            ' leaving the empty list that the field initializer created.
            mParameterList = CType(.GetValue(sParameterList, GetType(ArrayList)), ArrayList)
            mSymbol = CStr(.GetValue(sSymbol, GetType(String)))
        End With
        Exit Sub

PropertyNodeDeserializationError:
        ErrorHandler.DeserializationError(Me, Err)

        Resume Next

    End Sub

#End Region

#Region " Get & Set Parameter Values "

#Region " GetParameter "

    ' return a reference to the parameter
    Public Function GetParameter() As Parameter
        ' Walks the history oldest first and returns the first Parameter whose MaxMarkLevel is at
        ' least MarkLevel. For example, with entries A(2), B(5) and C(MaxValue), MarkLevel 3 gives
        ' B, MarkLevel 7 gives C, and MarkLevel MaxValue gives only C. The returned object is the
        ' stored instance itself, not a copy.
        If 0 < mParameterList.Count Then
            Dim _val As Object
            Dim _parameter As Parameter

            For Each _val In mParameterList
                If _val.GetType Is GetType(Parameter) Or _val.GetType.IsSubclassOf(GetType(Parameter)) Then
                    _parameter = CType(_val, Parameter)
                    ' Entries that are not Parameter instances are skipped silently rather than
                    ' ending the search.
                    If _parameter.MaxMarkLevel >= MarkLevel Then
                        ' found a parameter at current mark level
                        Return _parameter
                    End If
                End If
            Next

            ' if not return the most recent parameter
            _val = mParameterList.Item(mParameterList.Count - 1)
            ' Reached only when no entry satisfies the mark level; it returns Nothing if the tail
            ' is not a Parameter.
            If _val.GetType Is GetType(Parameter) Or _val.GetType.IsSubclassOf(GetType(Parameter)) Then
                _parameter = CType(_val, Parameter)
                Return _parameter
            End If
        End If

        'no parameters are available
        Return Nothing
    End Function

#End Region

#Region " SetParameter "

    ''' <summary>
    ''' Records a new current value. An unmarked tail is overwritten in place, while a tail frozen
    ''' by an undo mark is kept, so that several edits between two marks leave a single history
    ''' entry.
    ''' </summary>
    Public Sub SetParameter(ByVal _parameter As Parameter)
        If 0 < mParameterList.Count Then
            Dim _param As Parameter
            Dim _val As Object = mParameterList.Item(mParameterList.Count - 1)
            _param = CType(_val, Parameter)
            ' A tail with MaxMarkLevel below MaxValue was frozen by MarkUndoLevel. Setting
            ' MarkLevel to MaxValue makes GetParameter skip every frozen entry and land on the
            ' value appended below.
            If _param.MaxMarkLevel < Integer.MaxValue Then
                ' current tail parameter has been saved, freeze property's mark level
                ' and leave last parameter from being saved
                MarkLevel = Integer.MaxValue
            Else
                ' current tail parameter has never been saved
                ' remove it from the list and replace it with this parameter
                mParameterList.RemoveAt(mParameterList.Count - 1)
            End If
        End If

        ' add passed parameter to parameter list
        _parameter.Parent = Me
        ' The new value is unmarked, so the next SetParameter replaces it unless MarkUndoLevel
        ' freezes it first.
        _parameter.MaxMarkLevel = Integer.MaxValue
        ' This timestamp is what DataHasChangedSince compares against.
        _parameter.Timestamp = Date.Now
        mParameterList.Add(_parameter)
        ' Raised after the list is updated, so handlers that call GetParameter already see the new
        ' value.
        RaisePropertyUpdatedEvent(Reasons.ValueChanged)
    End Sub

#End Region

#Region " Get*Parameter "

    ''' <summary>
    ''' Each typed getter accepts the exact type or a subclass, and returns a copy made with the
    ''' named type's copy constructor. A subclass instance therefore comes back as the base type,
    ''' and changes to the copy never touch the stored history.
    ''' </summary>
    Public Function GetBooleanParameter() As BooleanParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(BooleanParameter) Or
                _param.GetType.IsSubclassOf(GetType(BooleanParameter)) Then
                Dim _typeParam As BooleanParameter = CType(_param, BooleanParameter)
                ' The copy isolates the stored history from the caller; pass a modified copy to
                ' SetParameter to commit it.
                Dim _boolParam As New BooleanParameter(_typeParam)
                Return (_boolParam)
            End If
        End If

        ' no parameters are available
        Return Nothing

    End Function

    Public Function GetDateTimeParameter() As DateTimeParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(DateTimeParameter) Or _
                _param.GetType.IsSubclassOf(GetType(DateTimeParameter)) Then
                Dim _typeParam As DateTimeParameter = CType(_param, DateTimeParameter)
                Dim _dateParam As New DateTimeParameter(_typeParam)
                Return (_dateParam)
            End If
        End If

        ' no parameters are available
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no current value or it is not a DoubleParameter.
    ''' </summary>
    Public Function GetDoubleParameter() As DoubleParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(DoubleParameter) Or
                _param.GetType.IsSubclassOf(GetType(DoubleParameter)) Then
                Dim _typeParam As DoubleParameter = CType(_param, DoubleParameter)
                Dim _doubleParam As New DoubleParameter(_typeParam)
                ' The node's alternate unit set is attached to the copy only; the stored parameter
                ' is not changed.
                _doubleParam.AltUnitSet = mAltUnitSet
                Return _doubleParam
            End If
        End If

        ' no parameters are available
        Return Nothing
    End Function

    Public Function GetIntegerParameter() As IntegerParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(IntegerParameter) Or
                _param.GetType.IsSubclassOf(GetType(IntegerParameter)) Then
                Dim _typeParam As IntegerParameter = CType(_param, IntegerParameter)
                Dim _integerParam As New IntegerParameter(_typeParam)
                Return (_integerParam)
            End If
        End If

        ' no parameters are available
        Return Nothing
    End Function

    Public Function GetStringParameter() As StringParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(StringParameter) Or
                _param.GetType.IsSubclassOf(GetType(StringParameter)) Then
                Dim _typeParam As StringParameter = CType(_param, StringParameter)
                Dim _stringParam As New StringParameter(_typeParam)
                Return (_stringParam)
            End If
        End If

        ' no parameters are available
        Return Nothing
    End Function

    Public Function GetRectangleParameter() As RectangleParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(RectangleParameter) Or
                _param.GetType.IsSubclassOf(GetType(RectangleParameter)) Then
                Dim _typeParam As RectangleParameter = CType(_param, RectangleParameter)
                Dim _rectangleParam As New RectangleParameter(_typeParam)
                Return (_rectangleParam)
            End If
        End If

        ' no parameters are available
        Return Nothing
    End Function

    Public Function GetArrayListParameter() As ArrayListParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(ArrayListParameter) Or
                _param.GetType.IsSubclassOf(GetType(ArrayListParameter)) Then
                Dim _typeParam As ArrayListParameter = CType(_param, ArrayListParameter)
                Dim _arrayListParam As New ArrayListParameter(_typeParam)
                Return (_arrayListParam)
            End If
        End If

        ' no parameters are available
        Return Nothing
    End Function

    Public Function GetDataTableParameter() As DataTableParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(DataTableParameter) Or
                _param.GetType.IsSubclassOf(GetType(DataTableParameter)) Then
                Dim _typeParam As DataTableParameter = CType(_param, DataTableParameter)
                Dim _dataTableParam As New DataTableParameter(_typeParam)
                Return (_dataTableParam)
            End If
        End If

        ' no parameters are available
        Return Nothing
    End Function

    Public Function GetDataSetParameter() As DataSetParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(DataSetParameter) Or
                _param.GetType.IsSubclassOf(GetType(DataSetParameter)) Then
                Dim _typeParam As DataSetParameter = CType(_param, DataSetParameter)
                Dim _dataSetParam As New DataSetParameter(_typeParam)
                Return (_dataSetParam)
            End If
        End If

        ' no parameters are available
        Return Nothing
    End Function

    Public Function GetContourParameter() As ContourParameter
        Dim _param As Parameter = GetParameter()

        If _param IsNot Nothing Then
            If _param.GetType Is GetType(ContourParameter) Or
                _param.GetType.IsSubclassOf(GetType(ContourParameter)) Then
                Dim _typeParam As ContourParameter = CType(_param, ContourParameter)
                Dim _contourParam As New ContourParameter(_typeParam)
                Return (_contourParam)
            End If
        End If

        ' no parameters are available
        Return Nothing
    End Function

#End Region

#End Region

#End Region

#Region " IUndoable Interface "

    ' Mark the property node to the mark level specified
    Protected Friend Overrides Sub MarkUndoLevel(ByVal _level As Integer)
        ' Freezes the history at undo level _level. Entries after the first one whose MaxMarkLevel
        ' reaches _level are discarded, and the new tail gets MaxMarkLevel _level. Out-of-range
        ' levels, negative or MaxValue, change nothing, including MarkLevel.
        If 0 <= _level And _level < Integer.MaxValue Then
            Dim _val As Object
            Dim _parameter As Parameter
            Dim _index As Integer
            Dim _retireAfter As Integer = 0

            ' for all parameters in the list beyond the retirement point
            _index = mParameterList.Count
            ' _retireAfter counts entries seen so far and _index counts entries still after the
            ' current one, so RemoveRange(_retireAfter, _index) drops everything behind the
            ' current entry.
            If 0 < _index Then
                For Each _val In mParameterList
                    If _val.GetType Is GetType(Parameter) Or _val.GetType.IsSubclassOf(GetType(Parameter)) Then
                        _parameter = CType(_val, Parameter)
                        _retireAfter += 1
                        _index -= 1
                        ' Example: with A(2), B(5) and C(MaxValue), marking level 3 skips A, stops
                        ' at B with one entry left, and removes C. B then becomes the tail and is
                        ' set to 3 below. Removing inside For Each is only safe because Exit For
                        ' follows at once.
                        If _parameter.MaxMarkLevel >= _level AndAlso 0 < _index Then
                            ' retire parameters which exist only after the undo (redo) point
                            mParameterList.RemoveRange(_retireAfter, _index)
                            Exit For
                        End If
                    End If
                Next

                ' the last parameter has a MaxMarkLevel of at least mark level
                _val = mParameterList.Item(mParameterList.Count - 1)
                ' Assumes the tail is a Parameter; the cast fails otherwise.
                Dim _var As Parameter = CType(_val, Parameter)
                ' For a single unmarked entry, A(MaxValue) marked at 0, nothing is removed and A
                ' becomes A(0). A later SetParameter then keeps A and appends the new value after
                ' it.
                _var.MaxMarkLevel = _level
            End If
            ' Set after the list edit so that GetParameter resolves against the freshly frozen
            ' tail.
            MarkLevel = _level
        End If
    End Sub

    ' initialize the property node after the clearing undo redo queues
    Public Overrides Sub ClearUndoRedo()
        ' Collapses the history to the value currently visible at MarkLevel and unfreezes it, so
        ' the next SetParameter replaces it instead of appending.
        Dim _parameter As Parameter = GetParameter()    ' Get an untyped reference
        If _parameter IsNot Nothing Then
            _parameter.MaxMarkLevel = Integer.MaxValue
            ' The retained parameter is held in a local before Clear, so it survives being removed
            ' and re-added.
            mParameterList.Clear()
            mParameterList.Add(_parameter)
        End If

        ' Call base class
        MyBase.ClearUndoRedo()
    End Sub

    ' Undo the property node, changing the value of it's parameter, if necessary
    Protected Friend Overrides Function UndoLevel(ByVal _level As Integer) As Boolean
        ' Moves back to _level and returns True only if the visible value changes. That happens
        ' when some non-tail entry covers _level but is below the current MarkLevel. Example: with
        ' A(1), B(2) and MarkLevel 2, undoing to 1 matches A, and GetParameter then returns A.
        If 0 <= _level And _level < Integer.MaxValue Then
            Dim _index As Integer = 0
            For Each _val As Object In mParameterList
                If _val.GetType Is GetType(Parameter) Or _val.GetType.IsSubclassOf(GetType(Parameter)) Then
                    Dim _parameter As Parameter = CType(_val, Parameter)
                    _index += 1
                    ' _index counts Parameter entries seen, so the _index < Count test excludes
                    ' the tail and skips entries that are not Parameters.
                    If _parameter.MaxMarkLevel >= _level _
                        AndAlso MarkLevel > _parameter.MaxMarkLevel _
                        AndAlso _index < mParameterList.Count Then

                        MarkLevel = _level
                        RaisePropertyUpdatedEvent(Reasons.ValueChanged)
                        Return True
                    End If
                End If
            Next
            ' MarkLevel moves to _level even when no value change is found, which keeps later
            ' GetParameter calls consistent with the undo stack.
            MarkLevel = _level
        End If

        Return False
    End Function

    ' Redo the property node, changing the value of it's parameter, if necessary
    Protected Friend Overrides Function RedoLevel(ByVal _level As Integer) As Boolean
        ' Only forward moves are accepted: a level below the current MarkLevel, or MaxValue,
        ' leaves the node untouched and returns False.
        If MarkLevel <= _level And _level < Integer.MaxValue Then
            Dim _index As Integer = 0
            For Each _val As Object In mParameterList
                If _val.GetType Is GetType(Parameter) Or _val.GetType.IsSubclassOf(GetType(Parameter)) Then
                    Dim _parameter As Parameter = CType(_val, Parameter)
                    _index += 1
                    ' The change is detected when a non-tail entry lies between the current
                    ' MarkLevel and _level. Example: with A(1), B(2) and MarkLevel 1, redoing to 2
                    ' matches A, because 1 <= 1 < 2, and GetParameter then returns B.
                    If MarkLevel <= _parameter.MaxMarkLevel _
                        AndAlso _level > _parameter.MaxMarkLevel _
                        AndAlso _index < mParameterList.Count Then

                        MarkLevel = _level
                        RaisePropertyUpdatedEvent(Reasons.ValueChanged)
                        Return True
                    End If
                End If
            Next
            MarkLevel = _level
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reports a change when the current value's timestamp lies strictly after _timestamp and
    ''' strictly before the present moment; otherwise the base class decides.
    ''' </summary>
    Public Overrides Function DataHasChangedSince(ByVal _checkingSave As Boolean, ByVal _timestamp As Date) As Boolean
        If 0 < mParameterList.Count Then
            Dim _parameter As Parameter = GetParameter()
            ' Short-circuit AndAlso keeps the timestamp tests from running on a null parameter.
            If _parameter IsNot Nothing _
                AndAlso _parameter.Timestamp < Date.Now _
                AndAlso _timestamp < _parameter.Timestamp Then
                Return True
            End If
        End If
        Return MyBase.DataHasChangedSince(_checkingSave, _timestamp)
    End Function

#End Region

#Region " IScriptable interface "

    'Return a string representing teh CURRENT setting of the parameter.
    'BugBug - Not sure I like including the object name here - forcing it on callers???
    Public Function RemoteCommand(Optional ByVal IncludeObjectName As Boolean = False) As String
        ' Builds the text form "[parentID ]ID value" from the compressed identifiers and the
        ' current value. When there is no current value it ends with the trailing space after the
        ' ID.
        Dim Command As String = String.Empty
        If IncludeObjectName Then
            Command &= Parent.MyCompressedID & " "
        End If
        Command &= MyCompressedID & " "
        Dim Parameter As Parameter = GetParameter()
        If Parameter IsNot Nothing Then
            Dim ValueString As String
            ' A named option string takes priority; the plain value string is used only when
            ' EnumString is empty.
            ValueString = Parameter.EnumString
            If ValueString = String.Empty Then
                ValueString = Parameter.ValueString        ' Use default value string
            End If
            ' All spaces are removed so that the value stays one token; for example, "1 2 3" is
            ' sent as "123".
            ValueString = ValueString.Replace(" ", "")  ' BugBug - Blanket Parameters can not have spaces
            Command &= ValueString
        End If
        RemoteCommand = Command
        Exit Function
    End Function

    'Set the PropertyNode's parameter using the provided command string
    Public Function SetValue(ByVal command As String) As Globals.ParseError
        ' Applies a text command to the current value and returns a ParseError code. When the node
        ' has no current value it returns ParseOK and changes nothing.
        Dim Args() As String
        Dim ArgumentError As Globals.ParseError
        Dim ArgumentText As String
        Dim VerbText As String

        SetValue = Globals.ParseError.ParseOK
        command = command.Trim
        Dim DoubleParameter As DoubleParameter
        Dim SingleParameter As SingleParameter
        Dim CurrentValue As Parameter = GetParameter()    ' Get an untyped reference
        If CurrentValue IsNot Nothing Then
            ' Splits into at most two pieces at the first space or period. "import a.txt" yields
            ' the verb "import" and the argument "a.txt", while "12.5" yields the verb "12", which
            ' matches no case, so the whole command is parsed as a value below.
            Args = command.Split(" .".ToCharArray, 2)
            If 0 < Args.Length Then
                VerbText = Args(0).Trim.ToLower
                Select Case VerbText
                    ' Copy acts on the stored current value and returns without creating a new
                    ' history entry.
                    Case "copy"         'This is scriptable
                        CurrentValue.Copy()
                        Return Globals.ParseError.ParseOK       'Bug - Return, don't fall through case statement
                    ' Paste has no action of its own, so execution leaves the Select and the text
                    ' "paste" is parsed as a value.
                    Case "paste"        'This is NOT scriptable
                    ' Import and export need an argument that Utilities.ParseParameter accepts. A
                    ' failed operation is reported as BadValueType, and a missing argument as
                    ' NotEnoughTokens.
                    Case "import"
                        If 1 < Args.Length Then
                            ArgumentText = Args(1)
                            ArgumentError = Utilities.ParseParameter(ArgumentText)
                            If ArgumentError = Globals.ParseError.ParseOK Then
                                Dim OK As Boolean = CurrentValue.Import(ArgumentText)
                                If OK Then
                                    Return Globals.ParseError.ParseOK
                                Else
                                    Return Globals.ParseError.BadValueType
                                End If
                            Else
                                Return ArgumentError
                            End If
                        Else
                            'Not enough tokens 
                            Return Globals.ParseError.NotEnoughTokens
                        End If
                    Case "export"
                        If 1 < Args.Length Then
                            ArgumentText = Args(1)
                            ArgumentError = Utilities.ParseParameter(ArgumentText)
                            If ArgumentError = Globals.ParseError.ParseOK Then
                                Dim OK As Boolean = CurrentValue.Export(ArgumentText)
                                If OK Then
                                    Return Globals.ParseError.ParseOK
                                Else
                                    Return Globals.ParseError.BadValueType
                                End If
                            Else
                                Return ArgumentError
                            End If
                        Else
                            'Not enough tokens 
                            Return Globals.ParseError.NotEnoughTokens
                        End If
                End Select
            End If

            ' The value is parsed into a copy made with the parameter's copy constructor, as the
            ' typed getters return, so the history entry it came from is left as it was.
            CurrentValue = Activator.CreateInstance(CurrentValue.GetType, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, New Object() {CurrentValue}, Nothing)
            ' Double and Single are matched by exact type so that they get the node's alternate
            ' unit set when parsing; all other types, subclasses included, use the plain
            ' ParseAndSetValue overload.
            If CurrentValue.GetType Is GetType(DoubleParameter) Then
                DoubleParameter = CType(CurrentValue, DoubleParameter)
                ' On success the copy is stamped as remote and stored through SetParameter, which
                ' raises ValueChanged. On failure the history is left as it was.
                If DoubleParameter.ParseAndSetValue(command, mAltUnitSet) = True Then
                    DoubleParameter.Source = Globals.ValueSources.Remote
                    SetParameter(DoubleParameter)
                Else
                    Return Globals.ParseError.BadValueType
                End If
            ElseIf CurrentValue.GetType Is GetType(SingleParameter) Then
                SingleParameter = CType(CurrentValue, SingleParameter)
                If SingleParameter.ParseAndSetValue(command, mAltUnitSet) = True Then
                    SingleParameter.Source = Globals.ValueSources.Remote
                    SetParameter(SingleParameter)
                Else
                    Return Globals.ParseError.BadValueType
                End If
            Else
                ' setting received from a remote client 
                If CurrentValue.ParseAndSetValue(command) = True Then
                    ' get parameter from list and set source to remote
                    CurrentValue.Source = Globals.ValueSources.Remote
                    SetParameter(CurrentValue)
                Else
                    Return Globals.ParseError.BadValueType
                End If
            End If
        End If
    End Function

    'Record a command script for the parameter
    Public Sub RecordCommand()
        Dim Parameter As Parameter = GetParameter()
        If Parameter IsNot Nothing Then
            DataStore.RecordScript(Parameter)
        End If
    End Sub
#End Region

#Region " GetValue "

#Region " Get*Value "

    ''' <summary>
    ''' Converts the current value to text. Exact-type matching means subclasses of the listed types
    ''' report BadValueType. With no current value it returns ParseOK and leaves value unchanged.
    ''' </summary>
    Public Function GetStringValue(ByRef value As String) As Globals.ParseError
        Dim CurrentValue As Parameter = GetParameter()    ' Get an untyped reference
        If CurrentValue IsNot Nothing Then
            If CurrentValue.GetType Is GetType(StringParameter) Then
                Dim StringParameter As StringParameter = CType(CurrentValue, StringParameter)
                value = StringParameter.Value
            ElseIf CurrentValue.GetType Is GetType(SingleParameter) Then
                Dim SingleParameter As SingleParameter = CType(CurrentValue, SingleParameter)
                'Check if a named option is returned
                value = EnumName(SingleParameter.Value)
                'No named options defined, return the numeric value
                If value Is Nothing Then
                    value = SingleParameter.Value.ToString
                End If
            ElseIf CurrentValue.GetType Is GetType(DoubleParameter) Then
                Dim DoubleParameter As DoubleParameter = CType(CurrentValue, DoubleParameter)
                'Check if a named option is returned
                value = EnumName(DoubleParameter.Value)
                'No named options defined, return the numeric value
                If value Is Nothing Then
                    value = DoubleParameter.Value.ToString
                End If
            ElseIf CurrentValue.GetType Is GetType(IntegerParameter) Then
                Dim IntegerParameter As IntegerParameter = CType(CurrentValue, IntegerParameter)
                'Check if a named option is returned
                value = EnumName(CObj(IntegerParameter.Value))
                'No named options defined, return the numeric value
                If value Is Nothing Then
                    value = IntegerParameter.Value.ToString
                End If
            ElseIf CurrentValue.GetType Is GetType(BooleanParameter) Then
                Dim BooleanParameter As BooleanParameter = CType(CurrentValue, BooleanParameter)
                value = BooleanParameter.Value.ToString
            Else
                Return Globals.ParseError.BadValueType
            End If
        End If
        Return Globals.ParseError.ParseOK
    End Function

    ''' <summary>
    ''' Reads the current value as a Boolean; an IntegerParameter is True for any non-zero value.
    ''' With no current value it returns ParseOK and leaves value unchanged.
    ''' </summary>
    Public Function GetBooleanValue(ByRef value As Boolean) As Globals.ParseError
        Dim CurrentValue As Parameter = GetParameter()    ' Get an untyped reference
        If CurrentValue IsNot Nothing Then
            If CurrentValue.GetType Is GetType(IntegerParameter) Then
                Dim IntegerParameter As IntegerParameter = CType(CurrentValue, IntegerParameter)
                value = (IntegerParameter.Value <> 0)
            ElseIf CurrentValue.GetType Is GetType(BooleanParameter) Then
                Dim BooleanParameter As BooleanParameter = CType(CurrentValue, BooleanParameter)
                value = BooleanParameter.Value
            Else
                Return Globals.ParseError.BadValueType
            End If
        End If
        Return Globals.ParseError.ParseOK
    End Function

    ''' <summary>
    ''' Accepts only exact IntegerParameter or BooleanParameter values; no value leaves the argument
    ''' untouched and still returns ParseOK.
    ''' </summary>
    Public Function GetIntegerValue(ByRef value As Integer) As Globals.ParseError
        Dim CurrentValue As Parameter = GetParameter()    ' Get an untyped reference
        If CurrentValue IsNot Nothing Then
            If CurrentValue.GetType Is GetType(IntegerParameter) Then
                Dim IntegerParameter As IntegerParameter = CType(CurrentValue, IntegerParameter)
                value = IntegerParameter.Value
            ElseIf CurrentValue.GetType Is GetType(BooleanParameter) Then
                Dim BooleanParameter As BooleanParameter = CType(CurrentValue, BooleanParameter)
                ' CInt on a Boolean gives -1 for True and 0 for False, not 1.
                value = CInt(BooleanParameter.Value)
            Else
                Return Globals.ParseError.BadValueType
            End If
        End If
        Return Globals.ParseError.ParseOK
    End Function

    ''' <summary>
    ''' Double values are narrowed with CSng, which can lose precision or overflow to infinity for
    ''' large magnitudes.
    ''' </summary>
    Public Function GetSingleValue(ByRef value As Single) As Globals.ParseError
        Dim CurrentValue As Parameter = GetParameter()    ' Get an untyped reference
        If CurrentValue IsNot Nothing Then
            If CurrentValue.GetType Is GetType(DoubleParameter) Then
                Dim DoubleParameter As DoubleParameter = CType(CurrentValue, DoubleParameter)
                value = CSng(DoubleParameter.Value)
            ElseIf CurrentValue.GetType Is GetType(SingleParameter) Then
                Dim SingleParameter As SingleParameter = CType(CurrentValue, SingleParameter)
                value = SingleParameter.Value
            ElseIf CurrentValue.GetType Is GetType(IntegerParameter) Then
                Dim IntegerParameter As IntegerParameter = CType(CurrentValue, IntegerParameter)
                value = CSng(IntegerParameter.Value)
            ElseIf CurrentValue.GetType Is GetType(BooleanParameter) Then
                Dim BooleanParameter As BooleanParameter = CType(CurrentValue, BooleanParameter)
                ' True becomes -1 here, as in GetIntegerValue.
                value = CInt(BooleanParameter.Value)
            Else
                Return Globals.ParseError.BadValueType
            End If
        End If
        Return Globals.ParseError.ParseOK
    End Function

    ''' <summary>
    ''' Widening reader for Double, Single, Integer and Boolean; True again maps to -1.
    ''' </summary>
    Public Function GetDoubleValue(ByRef value As Double) As Globals.ParseError
        Dim CurrentValue As Parameter = GetParameter()    ' Get an untyped reference
        If CurrentValue IsNot Nothing Then
            If CurrentValue.GetType Is GetType(DoubleParameter) Then
                Dim DoubleParameter As DoubleParameter = CType(CurrentValue, DoubleParameter)
                value = DoubleParameter.Value
            ElseIf CurrentValue.GetType Is GetType(SingleParameter) Then
                Dim SingleParameter As SingleParameter = CType(CurrentValue, SingleParameter)
                value = CDbl(SingleParameter.Value)
            ElseIf CurrentValue.GetType Is GetType(IntegerParameter) Then
                Dim IntegerParameter As IntegerParameter = CType(CurrentValue, IntegerParameter)
                value = CDbl(IntegerParameter.Value)
            ElseIf CurrentValue.GetType Is GetType(BooleanParameter) Then
                Dim BooleanParameter As BooleanParameter = CType(CurrentValue, BooleanParameter)
                value = CInt(BooleanParameter.Value)
            Else
                Return Globals.ParseError.BadValueType
            End If
        End If
        Return Globals.ParseError.ParseOK
    End Function

#End Region

#End Region

#Region " IStateResettable Interface "

    ''' <summary>
    ''' Re-parents the node and claims each stored parameter. Parameters that already have another
    ''' parent are replaced by copies, so that the same history objects are not shared with another
    ''' node. A Nothing argument does nothing.
    ''' </summary>
    Protected Friend Sub ResetParentReferences(ByVal _parent As Node)
        If _parent IsNot Nothing Then
            mParent = _parent
            For _index As Integer = 0 To mParameterList.Count - 1
                Dim _val As Object = mParameterList.Item(_index)
                If _val.GetType Is GetType(Parameter) Or _val.GetType.IsSubclassOf(GetType(Parameter)) Then
                    Dim _parameter As Parameter = CType(_val, Parameter)
                    ' A parameter without a parent, for example one just deserialized, is adopted
                    ' in place.
                    If _parameter.Parent Is Nothing Then
                        _parameter.Parent = Me
                    Else
                        ' The entry is removed and a copy is inserted at the same index, so the
                        ' order of the undo history is kept. Types other than the four listed are
                        ' reinserted as the same object with its Parent changed.
                        mParameterList.RemoveAt(_index)
                        If _parameter.GetType Is GetType(DoubleParameter) Then
                            _parameter = New DoubleParameter(CType(_parameter, DoubleParameter))
                        ElseIf _parameter.GetType Is GetType(SingleParameter) Then
                            _parameter = New SingleParameter(CType(_parameter, SingleParameter))
                        ElseIf _parameter.GetType Is GetType(IntegerParameter) Then
                            _parameter = New IntegerParameter(CType(_parameter, IntegerParameter))
                        ElseIf _parameter.GetType() Is GetType(BooleanParameter) Then
                            _parameter = New BooleanParameter(CType(_parameter, BooleanParameter))
                        End If
                        _parameter.Parent = Me
                        mParameterList.Insert(_index, _parameter)
                    End If
                Else
                    ' Any element that is not a Parameter discards the entire history, leaving the
                    ' node with no current value.
                    mParameterList.Clear()
                    Exit For
                End If
            Next
        End If
    End Sub

#End Region

#Region " IObserver<Reasons> Interface "

    ' observers subscribed to propertynode
    Public Event PropertyChanged(ByVal _reason As Reasons)

    ' state of state or value of property has changed
    ' includes raising update event
    Public Sub RaisePropertyUpdatedEvent(ByVal _reason As Reasons)
        ' Nothing is raised, and the parent is not told, while events are disabled on this node.
        If EventsEnabled Then
            ' The shared flag is True only while PropertyChanged handlers run, so code they
            ' trigger can tell it is inside a data change notification.
            Utilities.DataChangeEvent = True
            RaiseEvent PropertyChanged(_reason)
            Utilities.DataChangeEvent = False
            ' Only value changes are passed up; StateChanged stays local to PropertyChanged
            ' subscribers.
            If _reason = Reasons.ValueChanged Then
                Dim _parent As Node = Parent
                If _parent IsNot Nothing Then
                    ' An exact type test, so a parent whose type derives from ObjectNode is not
                    ' notified.
                    If _parent.GetType() Is GetType(ObjectNode) Then
                        Dim _objectNode As ObjectNode = CType(_parent, ObjectNode)
                        _objectNode.PropertyUpdated(Me, _reason)
                    End If
                End If
            End If
        End If
    End Sub

    ' what happened to cause notification
    Public Enum Reasons As Integer
        ''' <summary>
        ''' StateChanged marks flag changes such as ToBeCalculated; ValueChanged marks a new current
        ''' value, or one reached by undo or redo.
        ''' </summary>
        StateChanged = 0
        ValueChanged
    End Enum

#End Region

End Class

#End Region

#Region " RectangleParameter "
''' <summary>
''' Parameter type holding a System.Drawing.Rectangle value, with copying, serialization, a text
''' form and clipboard copy.
''' </summary>
<Serializable()> _
Public Class RectangleParameter
    Inherits Parameter

    Private Const sValue As String = "RectangleValue"
    Private mValue As System.Drawing.Rectangle

    Public Property Value() As System.Drawing.Rectangle
        Get
            Return mValue
        End Get
        Set(ByVal Value As System.Drawing.Rectangle)
            mValue = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copy constructor used by GetRectangleParameter and, through reflection, by SetValue;
    ''' Rectangle is a value type, so the copy does not share it.
    ''' </summary>
    Protected Friend Sub New(ByVal _parameter As RectangleParameter)
        MyBase.New(_parameter)
        mValue = _parameter.Value
    End Sub

#Region " myInfo Interface "

    ''' <summary>
    ''' Adds the rectangle under its own key after the base parameter data.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal _info As SerializationInfo, ByVal _context As StreamingContext)
        MyBase.GetObjectData(_info, _context)
        On Error GoTo RectangleParameterSerializationError

        With _info
            .AddValue(sValue, mValue, GetType(System.Drawing.Rectangle))
        End With
        Exit Sub

RectangleParameterSerializationError:
        ErrorHandler.SerializationError(Me, Err)

        Resume Next
    End Sub

    ''' <summary>
    ''' On a read failure the handler reports it and mValue stays the empty default Rectangle.
    ''' </summary>
    Public Sub New(ByVal _info As SerializationInfo, ByVal _context As StreamingContext)
        MyBase.New(_info, _context)
        On Error GoTo RectangleParameterDeserializationError

        With _info
            mValue = CType(.GetValue(sValue, GetType(System.Drawing.Rectangle)), System.Drawing.Rectangle)
        End With
        Exit Sub

RectangleParameterDeserializationError:
        ErrorHandler.DeserializationError(Me, Err)

        Resume Next
    End Sub

#End Region

#Region " myValue "

    'BugBug - Need to support localization here
    Public Overrides Function ValueString(Optional ByVal WithUnits As Boolean = True) As String
        ' WithUnits is ignored; the text comes from Rectangle.ToString, so it follows that type's
        ' format.
        Return Value.ToString
    End Function

#End Region

#Region " myParse "

#End Region

#Region " IClipboard "

    ''' <summary>
    ''' Places the current rectangle on the clipboard through the shared utility; the history is not
    ''' changed.
    ''' </summary>
    Public Overrides Sub Copy()
        Utilities.CopyToClipboard(Value)
    End Sub

#End Region

End Class
#End Region
