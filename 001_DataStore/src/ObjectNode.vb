' Keeps a tree of child ObjectNodes and PropertyNodes, addressed by dot-separated ID paths, with
' level-based undo/redo and a small text command and query parser on top. A child counts as
' present only while AddMarkLevel <= MarkLevel <= RemoveMarkLevel, so removal and undo hide
' children rather than delete them; MarkForUndo, DeleteObjects and ClearUndoRedo later compact the
' list. The node with EnableUndoRedo set keeps the reason list and drives MarkForUndo, Undo and
' Redo, which recurse into children through MarkUndoLevel, UndoLevel and RedoLevel. A child with
' its own EnableUndoRedo set still has its properties handled but stops the recursion into its own
' children. Changes are reported through ObjectChanged and PropertyChanged while EventsEnabled is
' set.
Imports System
Imports System.Collections
Imports System.Runtime.Serialization
Imports System.Data
Imports System.Windows.Forms

''' <summary>
''' Container for a collection of objects and properties
''' </summary>
<Serializable()> Public Class ObjectNode

	Inherits Node

#Region "Constructors"
	Sub New()

		MyBase.New()

	End Sub

	''' <summary>
	''' Used by AddObject(path) to create a child bound to this node; other callers can build a node
	''' with New and hand it to AddObject(node).
	''' </summary>
	Protected Sub New(ByVal _id As String, ByVal _parentNode As ObjectNode)

		MyBase.New(_id, _parentNode)

	End Sub

#End Region

#Region "Enable Undo/Redo"
	''' <summary>
	''' Key names under which GetObjectData and the serialization constructor store each field;
	''' renaming one stops previously written streams from being read.
	''' </summary>
	Protected Const sEnableUndoRedo As String = "EnableUndoRedo"
	Protected mEnableUndoRedo As Boolean = False

	''' <summary>
	''' When True this node keeps its own MarkLevel history and reason list, and MarkForUndo, Undo
	''' and Redo act on it; when False its MarkLevel is set by the ancestor that calls
	''' MarkUndoLevel, UndoLevel or RedoLevel on it.
	''' </summary>
	Public Property EnableUndoRedo() As Boolean
		Get
			Return mEnableUndoRedo
		End Get
		Set(ByVal _enable As Boolean)
			' Only a real change clears the history, so assigning the current value keeps all undo
			' steps, while switching either way discards them through ClearUndoRedo.
			If mEnableUndoRedo <> _enable Then
				mEnableUndoRedo = _enable
				ClearUndoRedo()
			End If
		End Set
	End Property

#End Region

#Region "Lists for sub-Objects, Properties and Undo/Redo Reason"
	Protected Const sObjectList As String = "ObjectList"
	''' <summary>
	''' Children in insertion order; entries hidden by RemoveObject or Undo stay here until
	''' compaction, so code that wants only present children must test the mark levels, as
	''' GetNextObject and DataHasChangedSince do.
	''' </summary>
	Protected Friend mObjectList As New ArrayList
	Protected Const sPropertyList As String = "PropertyList"
	''' <summary>
	''' Properties of this node; replacing and deleting act on this list directly, without
	''' add/remove marks.
	''' </summary>
	Protected Friend mPropertyList As New ArrayList
	Protected Const sReasonList As String = "ReasonList"
	''' <summary>
	''' One description per undo step: entry k names the step from level k to k+1, so entries below
	''' MarkLevel can be undone and entries at or above it can be redone.
	''' </summary>
	Protected mReasonList As New ArrayList()
#End Region

#Region "Serialization"

	''' <summary>
	''' Base data is written first, outside the error handler, so a failure there propagates; after
	''' that, each failing AddValue is reported through ErrorHandler.SerializationError and Resume
	''' Next carries on with the next field.
	''' </summary>
	Public Overloads Overrides Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, _
	ByVal _context As System.Runtime.Serialization.StreamingContext)

		MyBase.GetObjectData(_info, _context)
		On Error GoTo Error_Handler
		With _info
			.AddValue(sEnableUndoRedo, mEnableUndoRedo, GetType(Boolean))
			.AddValue(sObjectList, mObjectList, GetType(ArrayList))
			.AddValue(sPropertyList, mPropertyList, GetType(ArrayList))
			.AddValue(sReasonList, mReasonList, GetType(ArrayList))
		End With

		Exit Sub

Error_Handler:

		ErrorHandler.SerializationError(Me, Err)

		Resume Next

	End Sub

	''' <summary>
	''' Mirrors GetObjectData with the same keys; a field that cannot be read is reported through
	''' DeserializationError and keeps its initializer value (False or an empty list), while Resume
	''' Next lets the remaining fields still load.
	''' </summary>
	Public Sub New(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)

		MyBase.New(_info, _context)
		On Error GoTo Error_Handler
		With _info

			mEnableUndoRedo = CBool(.GetValue(sEnableUndoRedo, GetType(Boolean)))
			mObjectList = CType(.GetValue(sObjectList, GetType(ArrayList)), ArrayList)
			mPropertyList = CType(.GetValue(sPropertyList, GetType(ArrayList)), ArrayList)
			mReasonList = CType(.GetValue(sReasonList, GetType(ArrayList)), ArrayList)

		End With

		Exit Sub

Error_Handler:

		ErrorHandler.DeserializationError(Me, Err)

		Resume Next

	End Sub

#End Region

#Region "Object management"

	''' <summary>
	''' Depth-first search by ID over all children, hidden ones included; the result is prefixed
	''' with each ancestor's ID. Example: searching "c" from root "r" whose child "a" holds "c"
	''' gives "r.a.c". With repeated IDs the first match in list order wins; Nothing means no match.
	''' </summary>
	Public Function FindObjectPath(ByVal _id As String) As String

		If _id = MyID Then Return _id

		Dim o As ObjectNode
		Dim path As String
		For Each o In mObjectList
			path = o.FindObjectPath(_id)
			If path IsNot Nothing Then
				Return MyID + "." + path
			End If
		Next

		Return Nothing

	End Function

	''' <summary>
	''' Resolves a path one segment at a time, SplitFirst giving the leading ID and the rest. A
	''' leading segment equal to this node's own ID is skipped, so "r.a.b" and "a.b" both work from
	''' root "r". Mark levels are not checked, so hidden children are found too.
	''' </summary>
	Public Function GetObject(ByVal _path As String) As ObjectNode

		Dim id As String = Nothing
		Dim subpath As String = Nothing
		SplitFirst(_path, id, subpath)

		If id = MyID Then
			Return GetObject(subpath)
		Else
			Dim o As ObjectNode
			For Each o In mObjectList
				If id = o.MyID Then
					If subpath Is String.Empty Then
						Return o
					Else
						Return o.GetObject(subpath)
					End If
				End If
			Next
		End If

		Return Nothing

	End Function

	''' <summary>
	''' Creates only the last segment; every earlier segment must already exist, otherwise Nothing
	''' is returned and nothing is added. An existing node is returned rather than duplicated:
	''' AddObject("a.b") with "a" present calls a.AddObject("b"), which creates "b" only if it is
	''' missing.
	''' </summary>
	Public Function AddObject(ByVal _path As String) As ObjectNode

		Dim id As String = Nothing
		Dim subpath As String = Nothing
		SplitFirst(_path, id, subpath)

		' GetObject also finds hidden children, so an ID removed at the current level yields that
		' hidden node here instead of a new one.
		Dim o As ObjectNode = GetObject(id)

		If subpath = String.Empty Then
			If o Is Nothing Then
				o = New ObjectNode(id, Me)
				AddObject(o)
			End If
			Return o
		Else
			If o IsNot Nothing Then
				Return o.AddObject(subpath)
			End If
		End If

		Return Nothing

	End Function

	''' <summary>
	''' Adopts an existing node: it repoints the node's parent references, aligns its undo state
	''' with this node, then appends it and raises ObjectListChanged.
	''' </summary>
	Public Sub AddObject(ByVal _objectNode As ObjectNode)

		_objectNode.ResetParentReferences(Me)
		' A node with its own undo history has that history cleared; otherwise it takes this
		' node's MarkLevel, so later UndoLevel and RedoLevel calls compare on the same scale.
		If _objectNode.EnableUndoRedo Then
			_objectNode.ClearUndoRedo()
		Else
			_objectNode.MarkLevel = MarkLevel
		End If
		' Present from the current level on and not removed; if an Undo brings MarkLevel below
		' this AddMarkLevel before the next MarkForUndo, that call deletes the node for good.
		_objectNode.AddMarkLevel = MarkLevel
		_objectNode.RemoveMarkLevel = Integer.MaxValue
		mObjectList.Add(_objectNode)

		RaiseObjectChangedEvent(Reasons.ObjectListChanged)

	End Sub

	''' <summary>
	''' Logical removal: the node stays in mObjectList with RemoveMarkLevel one below the current
	''' MarkLevel, so it is absent now and returns after an Undo. Example: at MarkLevel 3 it gets
	''' RemoveMarkLevel 2, and after Undo to level 2 the test 2 &lt;= 2 makes it present again.
	''' </summary>
	Public Function RemoveObject(ByVal _path As String) As Boolean

		Dim id As String = Nothing
		Dim subpath As String = Nothing
		SplitFirst(_path, id, subpath)

		Dim o As ObjectNode = GetObject(id)

		If subpath = String.Empty Then
			If o IsNot Nothing Then
				o.RemoveMarkLevel = MarkLevel - 1
				RaiseObjectChangedEvent(Reasons.ObjectListChanged)
				Return True
			End If
		Else
			If o IsNot Nothing Then
				Return o.RemoveObject(subpath)
			End If
		End If

		Return False

	End Function

	''' <summary>
	''' Physically deletes every child that is not present at the current MarkLevel, which makes
	''' pending hidden adds and removes permanent.
	''' </summary>
	Public Sub DeleteObjects()

		Dim i As ObjectNode
compact:
		For Each i In mObjectList
			If Not (i.AddMarkLevel <= MarkLevel And MarkLevel <= i.RemoveMarkLevel) Then
				mObjectList.Remove(i)
				' Removing from an ArrayList invalidates its enumerator, so the scan starts over
				' after each removal.
				GoTo compact
			End If
		Next i

	End Sub

	' Curious but correct approach to enumerating over mObjectList, skipping over objects that are not valid for this undo/redo level.
	' The ObjectEnum must not be used and shared with other For Each... code loops
	' (GetFirst and GetNext must be used in a seamless while-loop)
	Private mObjectEnum As IEnumerator

	''' <summary>
	''' Starts a fresh walk over the children and returns the first present one; GetNextObject
	''' continues it. MoveNext throws if mObjectList changes during the walk.
	''' </summary>
	Public Function GetFirstObject() As ObjectNode

		mObjectEnum = mObjectList.GetEnumerator
		Return GetNextObject()

	End Function

	''' <summary>
	''' Returns the next child present at this node's MarkLevel, skipping hidden ones by recursion,
	''' and Nothing once the list is exhausted.
	''' </summary>
	Public Function GetNextObject() As ObjectNode

		If mObjectEnum.MoveNext Then
			Dim o As Object = mObjectEnum.Current
			' Exact type test: an element of a type derived from ObjectNode fails it, and the walk
			' returns Nothing there instead of skipping the element.
			If o.GetType Is GetType(ObjectNode) Then
				Dim oNode As ObjectNode = CType(o, ObjectNode)
				If oNode.AddMarkLevel <= MarkLevel And MarkLevel <= oNode.RemoveMarkLevel Then
					Return oNode
				Else
					Return GetNextObject()
				End If
			End If
		End If

		Return Nothing

	End Function

#End Region

#Region "Property Management"

	''' <summary>
	''' At each node the search checks its own properties by ID ignoring case, then, only if
	''' _checkCompressed, by CompressedSymbol or MyCompressedID, and only then goes depth-first into
	''' children. The result has the form "r.a.p", and hidden children are searched as well.
	''' </summary>
	Public Function FindPropertyPath(ByVal _id As String, Optional ByVal _checkCompressed As Boolean = False) As String

		For Each po As PropertyNode In mPropertyList
			If _id.ToLower = po.MyID.ToLower Then
				Return MyID + "." + po.MyID
			End If
		Next

		If _checkCompressed Then
			For Each pn As PropertyNode In mPropertyList
				If _id.ToLower = pn.CompressedSymbol.ToLower Or _
				_id.ToLower = pn.MyCompressedID.ToLower Then
					Return MyID + "." + pn.MyID
				End If
			Next
		End If

		Dim path As String
		For Each o As ObjectNode In mObjectList
			path = o.FindPropertyPath(_id, _checkCompressed)
			If path IsNot Nothing Then
				Return MyID + "." + path
			End If
		Next

		Return Nothing

	End Function

	' The only routine to be used to find a propery node
	Public Function GetProperty(ByVal _path As String) As PropertyNode

		' A path is split at its last segment: the front names the object through GetObject and
		' the last segment names the property, so "a.b.p" looks up "p" on object "a.b". A bare ID
		' is compared with = against each MyID.
		If IsPath(_path) Then
			Dim id As String = Nothing
			Dim subpath As String = Nothing
			SplitLast(_path, subpath, id)
			Dim o As ObjectNode = GetObject(subpath)
			If o IsNot Nothing Then
				Return o.GetProperty(id)
			End If
		ElseIf IsID(_path) Then
			Dim p As PropertyNode
			For Each p In mPropertyList
				If _path = p.MyID Then
					Return p
				End If
			Next
		End If

		Return Nothing

	End Function

	''' <summary>
	''' Uses the same path split as GetProperty. For a bare ID, an existing property with that ID is
	''' removed and a new PropertyNode is appended at the end, so replacing one moves it to the end
	''' of the list and drops the old node. Returns False when the object part of the path is
	''' missing.
	''' </summary>
	Public Function AddProperty(ByVal _path As String, ByVal _symbol As String, ByVal _parameter As Parameter, Optional ByVal _queryOnly As Boolean = False) As Boolean
		'System.String, System.String, DataStore.Parameter
		If IsPath(_path) Then
			Dim id As String = Nothing
			Dim subpath As String = Nothing
			SplitLast(_path, subpath, id)
			Dim o As ObjectNode = GetObject(subpath)
			If o IsNot Nothing Then
				Return o.AddProperty(id, _symbol, _parameter, _queryOnly)
			End If
		ElseIf IsID(_path) Then
			Dim p As PropertyNode = GetProperty(_path)
			If p IsNot Nothing Then
				mPropertyList.Remove(p)
			End If
			p = New PropertyNode(_path, _symbol, Me, _parameter)
			mPropertyList.Add(p)
			p.EventsEnabled = True
			p.QueryOnly = _queryOnly
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' For callers that have no symbol; forwards String.Empty as the symbol.
	''' </summary>
	Public Function AddProperty(ByVal _path As String, ByVal _parameter As Parameter, Optional ByVal _queryOnly As Boolean = False) As Boolean
		' Load in old file version, hence no _symbol is given here
		Return AddProperty(_path, String.Empty, _parameter, _queryOnly)
	End Function

	''' <summary>
	''' Accepts only a bare ID on this node, never a path, and removes the property at once, outside
	''' the undo marks.
	''' </summary>
	Public Function DeleteProperty(ByVal _path As String) As Boolean
		If IsID(_path) Then
			Dim p As PropertyNode = GetProperty(_path)
			If p IsNot Nothing Then
				mPropertyList.Remove(p)
				Return True
			End If
		End If
		Return False
	End Function

	''' <summary>
	''' Resolves the path with GetProperty and delegates to the PropertyNode. The typed getters
	''' below follow the same pattern and return Nothing when the path does not resolve.
	''' </summary>
	Public Function SetParameter(ByVal _path As String, ByVal _parameter As Parameter) As Boolean

		Dim p As PropertyNode = Me.GetProperty(_path)
		If p IsNot Nothing Then
			p.SetParameter(_parameter)
			Return True
		End If

		Return False

	End Function

	Public Function GetParameter(ByVal _path As String) As Parameter

		Dim p As PropertyNode = Me.GetProperty(_path)
		If p IsNot Nothing Then
			Return p.GetParameter
		End If

		Return Nothing

	End Function

	Public Function GetBooleanParameter(ByVal _path As String) As BooleanParameter

		Dim p As PropertyNode = Me.GetProperty(_path)
		If p IsNot Nothing Then
			Return p.GetBooleanParameter
		End If

		Return Nothing

	End Function

	Public Function GetIntegerParameter(ByVal _path As String) As IntegerParameter

		Dim p As PropertyNode = Me.GetProperty(_path)
		If p IsNot Nothing Then
			Return p.GetIntegerParameter
		End If

		Return Nothing

	End Function

	Public Function GetDoubleParameter(ByVal _path As String) As DoubleParameter

		Dim p As PropertyNode = Me.GetProperty(_path)
		If p IsNot Nothing Then
			Return p.GetDoubleParameter
		End If

		Return Nothing

	End Function

	Public Function GetStringParameter(ByVal _path As String) As StringParameter

		Dim p As PropertyNode = Me.GetProperty(_path)
		If p IsNot Nothing Then
			Return p.GetStringParameter
		End If

		Return Nothing

	End Function

	Public Function GetDateTimeParameter(ByVal _path As String) As DateTimeParameter

		Dim p As PropertyNode = Me.GetProperty(_path)
		If p IsNot Nothing Then
			Return p.GetDateTimeParameter
		End If

		Return Nothing

	End Function

	Public Function GetRectangleParameter(ByVal _path As String) As RectangleParameter

		Dim p As PropertyNode = Me.GetProperty(_path)
		If p IsNot Nothing Then
			Return p.GetRectangleParameter
		End If

		Return Nothing

	End Function

	Public Function GetArrayListParameter(ByVal _path As String) As ArrayListParameter

		Dim p As PropertyNode = Me.GetProperty(_path)
		If p IsNot Nothing Then
			Return p.GetArrayListParameter
		End If

		Return Nothing

	End Function

#End Region

#Region "Undo / Redo"

	' Note: Undo/redo is done on objects and properties that are MarkedForUndo
	Public Sub MarkForUndo(ByVal _reason As String)

		' Does nothing unless this node keeps its own history. It cuts off the redo tail, records
		' the reason, drops children added in undone steps, makes undone removals permanent, marks
		' every remaining child and advances MarkLevel. Example: at MarkLevel 2 with reasons
		' [A,B,C], MarkForUndo("D") leaves [A,B,D] and MarkLevel 3.
		If EnableUndoRedo Then

			' Clear previously done undo code
			If MarkLevel < mReasonList.Count Then
				mReasonList.RemoveRange(MarkLevel, mReasonList.Count - MarkLevel)
			End If
			mReasonList.Add(_reason)

			' Undo-marks with AddMarkLevel >= MarkLevel have been done after the previous MarkForUndo.
			' Since these updates are dropped at this point, they must be removed.
compact1:
			' Children whose AddMarkLevel is above the current level were added in steps that are
			' undone and can no longer be redone, so they are deleted outright.
			For Each i As ObjectNode In mObjectList
				If MarkLevel < i.AddMarkLevel Then
					mObjectList.Remove(i)
					GoTo compact1
				End If
			Next

			' Remove objects that were removed after the previous MarkForUndo.
			For Each i As ObjectNode In mObjectList
				' RemoveObject stores MarkLevel - 1, so a value at or above the current level
				' means that removal was undone; Integer.MaxValue keeps the child present now that
				' redo is gone.
				If MarkLevel <= i.RemoveMarkLevel Then
					i.RemoveMarkLevel = Integer.MaxValue
				End If
			Next

			' At this Undo/Redo level, all objects/properties need to be MarkedForUndo 
			For Each i As ObjectNode In mObjectList
				' Each child gets the level being closed: it records its properties' state and, if
				' it has no history of its own, compacts its children and sets its MarkLevel to
				' this level + 1.
				i.MarkUndoLevel(MarkLevel)
			Next

			MarkLevel = MarkLevel + 1

		End If

	End Sub

	' "Public" since it should be used outside this class
	' Only used by the client
	Public Overloads Function CanUndo(ByRef _reason As String) As Boolean

		' The reason returned is the step Undo would revert, at index MarkLevel - 1; when nothing
		' can be undone the reason is String.Empty.
		If EnableUndoRedo AndAlso 0 < MarkLevel Then
			_reason = CStr(mReasonList(MarkLevel - 1))
			Return True
		Else
			_reason = String.Empty
			Return False
		End If

	End Function

	' "Public" since it should be used outside this class
	' Only used by the client
	Public Overloads Function CanUndo() As Boolean

		If EnableUndoRedo AndAlso 0 < MarkLevel Then
			Return True
		Else
			Return False
		End If

	End Function

	' "Public" since it should be used outside this class
	' Only used by the client
	Public Overloads Function CanRedo(ByRef _reason As String) As Boolean

		' The step Redo would reapply sits at index MarkLevel; such entries exist only after Undo,
		' because MarkForUndo leaves MarkLevel equal to the list count.
		If EnableUndoRedo AndAlso MarkLevel < mReasonList.Count Then
			_reason = CStr(mReasonList(MarkLevel))
			Return True
		Else
			_reason = String.Empty
			Return False
		End If

	End Function

	' "Public" since it should be used outside this class
	' Only used by the client
	Public Overloads Function CanRedo() As Boolean

		If EnableUndoRedo AndAlso MarkLevel < mReasonList.Count Then
			Return True
		Else
			Return False
		End If

	End Function

	' "Public" since it should be used outside this class
	' Only used by the client
	Public Function UndoList() As ArrayList

		' Undoable reasons, most recent first; Nothing rather than an empty list when nothing can
		' be undone.
		Dim l As ArrayList = Nothing

		If EnableUndoRedo AndAlso 0 < MarkLevel Then
			l = New ArrayList
			Dim s As String
			Dim j As Integer
			For j = MarkLevel - 1 To 0 Step -1
				s = CStr(mReasonList(j))
				l.Add(s)
			Next
		End If

		Return l

	End Function

	' "Public" since it should be used outside this class
	' Only used by the client
	Public Function RedoList() As ArrayList

		Dim l As ArrayList = Nothing

		' Redoable reasons in the order Redo would apply them; Nothing when nothing can be redone.
		If EnableUndoRedo AndAlso MarkLevel < mReasonList.Count Then
			l = New ArrayList
			Dim s As String
			Dim j As Integer
			For j = MarkLevel To mReasonList.Count - 1
				s = CStr(mReasonList(j))
				l.Add(s)
			Next
		End If

		Return l

	End Function

	' "Public" since it should be used outside this class
	' Only used by the client
	Public Sub Undo()

		' MarkLevel is lowered before the children are called, so each child compares its marks
		' against the already lowered level of this node.
		If EnableUndoRedo AndAlso 0 < MarkLevel Then
			MarkLevel = MarkLevel - 1
			Dim o As ObjectNode
			For Each o In mObjectList
				o.UndoLevel(MarkLevel)
			Next
		End If

	End Sub

	' "Public" since it should be used outside this class
	' Only used by the client
	Public Sub Redo()

		' Mirrors Undo: it raises MarkLevel first, then replays the new level on each child.
		If EnableUndoRedo AndAlso MarkLevel < mReasonList.Count Then
			MarkLevel = MarkLevel + 1
			Dim o As ObjectNode
			For Each o In mObjectList
				o.RedoLevel(MarkLevel)
			Next
		End If

	End Sub

	' Will be called recursively
	Public Overrides Sub ClearUndoRedo()

		' Clears property undo data, deletes children not present now, resets the remaining
		' children through ClearChildUndoRedo, empties the reason list and finally lets the base
		' class clear its part.
		For Each p As PropertyNode In mPropertyList
			p.ClearUndoRedo()
		Next
		DeleteObjects()
		For Each o As ObjectNode In mObjectList
			o.ClearChildUndoRedo()
		Next
		mReasonList.Clear()
		MyBase.ClearUndoRedo()

	End Sub

	''' <summary>
	''' Properties always lose their undo data, but children of this node are compacted and recursed
	''' into only when it has no history of its own. AddMarkLevel 0 and RemoveMarkLevel
	''' Integer.MaxValue make it present at every parent level from 0 up.
	''' </summary>
	Private Sub ClearChildUndoRedo()

		' First, clear all property undo info
		For Each p As PropertyNode In mPropertyList
			p.ClearUndoRedo()
		Next

		If EnableUndoRedo = False Then
			DeleteObjects()
			For Each o As ObjectNode In mObjectList
				o.ClearChildUndoRedo()
			Next
			MyBase.ClearUndoRedo()
		End If
		AddMarkLevel = 0
		RemoveMarkLevel = Integer.MaxValue

	End Sub

	''' <summary>
	''' A timestamp equal to Date's default value counts as changed. Otherwise only properties and
	''' children present at the current MarkLevel are asked, the first True ends the search, and the
	''' base class is checked last.
	''' </summary>
	Public Overrides Function DataHasChangedSince(ByVal _checkingSave As Boolean, ByVal _timestamp As Date) As Boolean

		If _timestamp = Nothing Then
			Return True
		End If

		For Each p As PropertyNode In mPropertyList
			If p.AddMarkLevel <= MarkLevel And MarkLevel <= p.RemoveMarkLevel Then
				If p.DataHasChangedSince(_checkingSave, _timestamp) Then
					Return True
				End If
			End If
		Next
		For Each o As ObjectNode In mObjectList
			If o.AddMarkLevel <= MarkLevel And MarkLevel <= o.RemoveMarkLevel Then
				If o.DataHasChangedSince(_checkingSave, _timestamp) Then
					Return True
				End If
			End If
		Next

		' Do not check "PrvModifiedTimestamp" since that is not considered a data change here
		' (Date stamps with the same date but different time are not considered different)

		Return MyBase.DataHasChangedSince(_checkingSave, _timestamp)

	End Function

	''' <summary>
	''' _level is the level the parent is closing. Property marks are always taken; the child list
	''' is compacted as in MarkForUndo but against _level, and only when this node has no history of
	''' its own, after which MarkLevel becomes _level + 1 to match the parent.
	''' </summary>
	Protected Friend Overrides Sub MarkUndoLevel(ByVal _level As Integer)
		' Called recursively. _level always >= AddMarkLevel

		' First, mark all properties
		For Each p As PropertyNode In mPropertyList
			p.MarkUndoLevel(_level)
		Next

		If EnableUndoRedo = False Then
			' Remove all objects "added" after _level since the last MarkForUndo call
			' Any such objects have AddMarkLevel >= (MarkLevel-1) <= _level
compact1:
			For Each o As ObjectNode In mObjectList
				If _level < o.AddMarkLevel Then
					mObjectList.Remove(o)
					GoTo compact1
				End If
			Next
			' Remove marks (set to integer.MaxValue) for all objects removed after _level (during any operation after the last MarkForUndo)
			' Note that the _level objects have not yet been marked for removal
			For Each o As ObjectNode In mObjectList
				If _level <= o.RemoveMarkLevel Then
					o.RemoveMarkLevel = Integer.MaxValue
				End If
			Next

			' For all objects that remain at this level, do verious other UndoMarks
			For Each o As ObjectNode In mObjectList
				o.MarkUndoLevel(_level)
			Next

			MarkLevel = _level + 1
		End If

	End Sub

	''' <summary>
	''' Properties revert first; if this node has no history of its own, every child reverts and
	''' ObjectListChanged is raised when any child's presence changed. The result tells the parent
	''' whether this node itself appears or disappears: true when its add or remove mark lies
	''' between _level and the parent's MarkLevel.
	''' </summary>
	Protected Friend Overrides Function UndoLevel(ByVal _level As Integer) As Boolean
		' Called recursively

		' First, undo all properties
		For Each p As PropertyNode In mPropertyList
			p.UndoLevel(_level)
		Next

		' Undo Add/Remove shound check against Parent level.
		' This will undo the correct Add/Remove state for objects that have different add/remove undo-level than its parents.
		Dim objectChange As Boolean = False
		If AddMarkLevel <= Parent.MarkLevel AndAlso _level < AddMarkLevel Then
			objectChange = True
		End If
		If RemoveMarkLevel < Parent.MarkLevel AndAlso _level <= RemoveMarkLevel Then
			objectChange = True
		End If

		If EnableUndoRedo = False Then
			' Now, undo all objects if EnableUndoRedo = false
			Dim objectListChanged As Boolean = False
			For Each o As ObjectNode In mObjectList
				If o.UndoLevel(_level) Then
					objectListChanged = True
				End If
			Next
			' Set only after the children ran, so while they run their Parent.MarkLevel is still
			' this node's previous level.
			MarkLevel = _level
			If objectListChanged Then
				RaiseObjectChangedEvent(Reasons.ObjectListChanged)
			End If
		End If

		Return objectChange

	End Function

	''' <summary>
	''' True when AddMarkLevel is above the parent's level but at or below _level, or
	''' RemoveMarkLevel is at or above the parent's level but below _level, i.e. this node's
	''' presence flips on the way up.
	''' </summary>
	Protected Friend Overrides Function RedoLevel(ByVal _level As Integer) As Boolean
		' Called recursively

		For Each p As PropertyNode In mPropertyList
			p.RedoLevel(_level)
		Next

		Dim objectChange As Boolean = False
		If Parent.MarkLevel < AddMarkLevel AndAlso AddMarkLevel <= _level Then
			objectChange = True
		End If
		If Parent.MarkLevel <= RemoveMarkLevel AndAlso RemoveMarkLevel < _level Then
			objectChange = True
		End If

		If EnableUndoRedo = False Then

			' If EnableUndoRedo = false
			Dim objectListChanged As Boolean = False
			For Each o As ObjectNode In mObjectList
				If o.RedoLevel(_level) Then
					objectListChanged = True
				End If
			Next
			MarkLevel = _level
			If objectListChanged Then
				RaiseObjectChangedEvent(Reasons.ObjectListChanged)
			End If

		End If

		Return objectChange

	End Function

#End Region

#Region "Parse commands and queries"

	''' <summary>
	''' Runs one text command; tokens split at the first space or dot, a leading "'" marks a
	''' comment, and a leading token equal to this node's compressed ID is skipped. The next token
	''' is matched, ignoring case, against children's compressed IDs, then properties' compressed
	''' IDs or symbols. Example: "a.p 5" calls a.ParseCommand("p 5"), then p.SetValue("5").
	''' </summary>
	Public Function ParseCommand(ByVal command As String, Optional ByVal drilldown As Boolean = False) As Globals.ParseError

		command = command.Trim

		' allow comments
		If command.StartsWith("'") Then Return Globals.ParseError.ParseOK

		Dim original As String = command
		Dim e As Globals.ParseError = Globals.ParseError.ParseOK
		Dim id As String
		' Split with a count of 2 keeps everything after the first separator intact, so a value
		' may itself contain spaces or dots.
		Dim c() As String = command.Split(" .".ToCharArray, 2)

		' A single token has no value part and is rejected.
		If c.Length > 1 Then

			id = c(0).ToLower

			command = c(1)

			If String.Equals(id, MyCompressedID.ToLower) Then

				c = command.Split(" .".ToCharArray, 2)

				If c.Length > 1 Then
					id = c(0).ToLower
					command = c(1)
				Else
					Return Globals.ParseError.NotEnoughTokens
				End If

			End If

			For Each o As ObjectNode In Me.mObjectList
				If String.Equals(id, o.MyCompressedID.ToLower) Then
					e = o.ParseCommand(command)
					Return e
				End If
			Next

			For Each p As PropertyNode In Me.mPropertyList
				If String.Equals(id, p.MyCompressedID.ToLower) _
				Or String.Equals(id, p.CompressedSymbol.ToLower) Then
					e = p.SetValue(command)
					Return e
				End If
			Next

			' With drilldown the whole command is offered to each child in turn; the first ParseOK
			' wins, and any other child error becomes UnknownProperty.
			If drilldown Then
				For Each o As ObjectNode In mObjectList
					e = o.ParseCommand(original, drilldown)
					If e = Globals.ParseError.ParseOK Then
						Return e
					End If
				Next
			End If

			Return Globals.ParseError.UnknownProperty

		Else

			Return Globals.ParseError.NotEnoughTokens

		End If

	End Function

	''' <summary>
	''' Reads a property as text with the same routing as ParseCommand. A single token names a
	''' property of this node; otherwise the first token, after this node's own compressed ID is
	''' skipped, must be a child's compressed ID, and the rest is passed down. Example: "a.p" ends
	''' as a.ParseStringQuery("p"), which fills reply through GetStringValue.
	''' </summary>
	Public Function ParseStringQuery(ByVal query As String, ByRef reply As String) As Globals.ParseError

		query = query.Trim

		Dim e As Globals.ParseError
		Dim id As String
		Dim c() As String = query.Split(" .".ToCharArray, 2)

		If c.Length = 1 Then

			id = c(0).ToLower
			For Each p As PropertyNode In Me.mPropertyList
				If String.Equals(id, p.MyCompressedID.ToLower) _
				Or String.Equals(id, p.CompressedSymbol.ToLower) Then
					e = p.GetStringValue(reply)
					Return e
				End If
			Next

			Return Globals.ParseError.UnknownProperty

		ElseIf c.Length > 1 Then

			id = c(0).ToLower

			query = c(1)

			If String.Equals(id, MyCompressedID.ToLower) Then

				c = query.Split(" .".ToCharArray, 2)

				If c.Length = 1 Then

					id = c(0).ToLower

					' After the own ID is removed a single token is left, which the recursive call
					' treats as a property of this node.
					Return ParseStringQuery(id, reply)

				ElseIf c.Length > 1 Then

					id = c(0).ToLower
					query = c(1)

				Else

					Return Globals.ParseError.NotEnoughTokens

				End If

			End If

			For Each o As ObjectNode In mObjectList
				If String.Equals(id, o.MyCompressedID.ToLower) Then
					e = o.ParseStringQuery(query, reply)
					Return e
				End If
			Next

			' Unlike ParseCommand, a multi-token query is never matched against properties, so "p
			' x" gives UnknownObject.
			Return Globals.ParseError.UnknownObject

		Else

			Return Globals.ParseError.NotEnoughTokens

		End If

	End Function

	''' <summary>
	''' Integer version of ParseStringQuery with the same routing; when no child matches, the result
	''' is UnknownObject and reply is not assigned here.
	''' </summary>
	Public Function ParseIntegerQuery(ByVal query As String, ByRef reply As Integer) As Globals.ParseError

		query = query.Trim

		Dim e As Globals.ParseError
		Dim id As String
		Dim c() As String = query.Split(" .".ToCharArray, 2)

		If c.Length = 1 Then

			id = c(0).ToLower
			For Each p As PropertyNode In Me.mPropertyList
				If String.Equals(id, p.MyCompressedID.ToLower) _
				Or String.Equals(id, p.CompressedSymbol.ToLower) Then
					e = p.GetIntegerValue(reply)
					Return e
				End If
			Next

			Return Globals.ParseError.UnknownProperty

		ElseIf c.Length > 1 Then

			id = c(0).ToLower

			query = c(1)

			If String.Equals(id, MyCompressedID.ToLower) Then

				c = query.Split(" .".ToCharArray, 2)

				If c.Length = 1 Then

					id = c(0).ToLower

					Return ParseIntegerQuery(id, reply)

				ElseIf c.Length > 1 Then

					id = c(0).ToLower
					query = c(1)

				Else

					Return Globals.ParseError.NotEnoughTokens

				End If

			End If

			For Each o As ObjectNode In Me.mObjectList
				If String.Equals(id, o.MyCompressedID.ToLower) Then
					e = o.ParseIntegerQuery(query, reply)
					Return e
				End If
			Next

		End If

		Return Globals.ParseError.UnknownObject

	End Function

	''' <summary>
	''' Single-precision version, routed the same way as ParseIntegerQuery.
	''' </summary>
	Public Function ParseSingleQuery(ByVal query As String, ByRef reply As Single) As Globals.ParseError

		query = query.Trim

		Dim e As Globals.ParseError
		Dim id As String
		Dim c() As String = query.Split(" .".ToCharArray, 2)

		If c.Length = 1 Then

			id = c(0).ToLower
			For Each p As PropertyNode In Me.mPropertyList
				If String.Equals(id, p.MyCompressedID.ToLower) _
				Or String.Equals(id, p.CompressedSymbol.ToLower) Then
					e = p.GetSingleValue(reply)
					Return e
				End If
			Next

			Return Globals.ParseError.UnknownProperty

		ElseIf c.Length > 1 Then

			id = c(0).ToLower

			query = c(1)

			If String.Equals(id, MyCompressedID.ToLower) Then

				c = query.Split(" .".ToCharArray, 2)

				If c.Length = 1 Then

					id = c(0).ToLower

					Return ParseSingleQuery(id, reply)

				ElseIf c.Length > 1 Then

					id = c(0).ToLower
					query = c(1)

				Else

					Return Globals.ParseError.NotEnoughTokens

				End If

			End If

			For Each o As ObjectNode In Me.mObjectList
				If String.Equals(id, o.MyCompressedID.ToLower) Then
					e = o.ParseSingleQuery(query, reply)
					Return e
				End If
			Next

		End If

		Return Globals.ParseError.UnknownObject

	End Function

	''' <summary>
	''' Double-precision version, routed the same way as ParseIntegerQuery.
	''' </summary>
	Public Function ParseDoubleQuery(ByVal query As String, ByRef reply As Double) As Globals.ParseError

		query = query.Trim

		Dim e As Globals.ParseError

		Dim id As String
		Dim c() As String = query.Split(" .".ToCharArray, 2)

		If c.Length = 1 Then

			id = c(0).ToLower
			For Each p As PropertyNode In Me.mPropertyList
				If String.Equals(id, p.MyCompressedID.ToLower) _
				Or String.Equals(id, p.CompressedSymbol.ToLower) Then
					e = p.GetDoubleValue(reply)
					Return e
				End If
			Next

			Return Globals.ParseError.UnknownProperty

		ElseIf c.Length > 1 Then

			id = c(0).ToLower

			query = c(1)

			If String.Equals(id, MyCompressedID.ToLower) Then

				c = query.Split(" .".ToCharArray, 2)

				If c.Length = 1 Then

					id = c(0).ToLower

					Return ParseDoubleQuery(id, reply)

				ElseIf c.Length > 1 Then

					id = c(0).ToLower
					query = c(1)

				Else

					Return Globals.ParseError.NotEnoughTokens

				End If

			End If

			For Each o As ObjectNode In Me.mObjectList
				If String.Equals(id, o.MyCompressedID.ToLower) Then
					e = o.ParseDoubleQuery(query, reply)
					Return e
				End If
			Next

		End If

		Return Globals.ParseError.UnknownObject

	End Function

#End Region

	''' <summary>
	''' Sets mParent here, then recursively makes each child and property point at its own
	''' container; a Nothing parent changes nothing.
	''' </summary>
	Protected Friend Sub ResetParentReferences(ByVal _parent As Node)
		If _parent IsNot Nothing Then
			mParent = _parent
			Dim o As ObjectNode
			For Each o In mObjectList
				o.ResetParentReferences(Me)
			Next
			Dim p As PropertyNode
			For Each p In mPropertyList
				p.ResetParentReferences(Me)
			Next
		End If
	End Sub

#Region "Notification of data change"
	''' <summary>
	''' Raised with ObjectListChanged by AddObject and RemoveObject, and during Undo or Redo by a
	''' node whose children's presence changed.
	''' </summary>
	Public Event ObjectChanged(ByVal _reason As Reasons)

	Public Enum Reasons
		ObjectListChanged = 0
	End Enum

	''' <summary>
	''' Utilities.DataChangeEvent is True while the handlers run and False afterwards, so code
	''' called from a handler can tell it is inside a change notification; nothing is raised while
	''' EventsEnabled is off.
	''' </summary>
	Protected Sub RaiseObjectChangedEvent(ByVal _reason As Reasons)

		If EventsEnabled Then
			Utilities.DataChangeEvent = True
			RaiseEvent ObjectChanged(_reason)
			Utilities.DataChangeEvent = False
		End If

	End Sub

	Public Event PropertyChanged(ByVal _id As String, ByVal _reason As PropertyNode.Reasons)

	Protected Sub RaisePropertyChangedEvent(ByVal _id As String, ByVal _reason As PropertyNode.Reasons)

		If EventsEnabled Then
			Utilities.DataChangeEvent = True
			RaiseEvent PropertyChanged(_id, _reason)
			Utilities.DataChangeEvent = False
		End If

	End Sub

	''' <summary>
	''' Re-raises a property's change as PropertyChanged, keyed by the property's MyID and subject
	''' to EventsEnabled on this node.
	''' </summary>
	Protected Friend Sub PropertyUpdated(ByVal _property As PropertyNode, _
	ByVal _reason As PropertyNode.Reasons)

		RaisePropertyChangedEvent(_property.MyID, _reason)

	End Sub
#End Region
End Class
