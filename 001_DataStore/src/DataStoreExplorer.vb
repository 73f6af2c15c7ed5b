' Shows an ObjectNode hierarchy as a read-only TreeView snapshot. DisplayObjectNode stores the
' root and calls RefreshDisplay, which clears the tree and rebuilds it by recursing through
' AddObjectNode, AddPropertyNode and AddParameterNode, with GetValueString formatting each value.
' The tree is not updated when the data changes, so the Refresh menu item rebuilds it from the
' stored root. Instance hands out one shared form, and Closing hides that form instead of closing
' it, so the shared instance stays usable.
Imports System.ComponentModel

Public Class DataStoreExplorer

    Private Shared mDataStoreExplorer As DataStoreExplorer = Nothing

    ''' <summary>
    ''' Creates the form on the first call and returns that same object on every later call.
    ''' </summary>
    Public Shared Function Instance() As DataStoreExplorer
        If mDataStoreExplorer Is Nothing Then
            mDataStoreExplorer = New DataStoreExplorer
        End If
        Return mDataStoreExplorer
    End Function

    Public Sub New()
        MyBase.New()

        '
        'The Windows Form Designer requires the following call
        '
        Me.InitializeComponent()

        '
        'Add any Constructor code after InitializeComponent call
    End Sub

    ''' <summary>
    ''' Root of the displayed hierarchy, kept so that a refresh can rebuild the tree from the node's
    ''' current state.
    ''' </summary>
    Private mObjectNode As ObjectNode

    Public Sub DisplayObjectNode(ByVal _objectNode As ObjectNode)
        mObjectNode = _objectNode
        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' Adds four leaf lines under the given tree node: source, max mark level, creation timestamp
    ''' and formatted value.
    ''' </summary>
    Private Sub AddParameterNode(ByVal _treeNode As TreeNode, ByVal _parameter As Parameter)
        Dim displayValue As String = GetValueString(_parameter)

        Dim parameterNode As New TreeNode("Source = " + _parameter.Source.ToString())
        _treeNode.Nodes.Add(parameterNode)

        parameterNode = New TreeNode("MaxMarkLevel = " + _parameter.MaxMarkLevel.ToString())
        _treeNode.Nodes.Add(parameterNode)

        parameterNode = New TreeNode("Created = " + _parameter.Timestamp.ToString())
        _treeNode.Nodes.Add(parameterNode)

        parameterNode = New TreeNode("Value = " + displayValue)
        _treeNode.Nodes.Add(parameterNode)

    End Sub

    ''' <summary>
    ''' A Nothing property adds no children. Otherwise it adds the mark-level and event lines, then
    ''' a "Parameter List" branch with one child per parameter, named by param.Name and filled by
    ''' AddParameterNode.
    ''' </summary>
    Private Sub AddPropertyNode(ByVal _treeNode As TreeNode, ByVal _propertyNode As PropertyNode)
        Dim newNode As TreeNode
        Dim paramNode As TreeNode
        Dim param As Parameter

        If Not (_propertyNode Is Nothing) Then
            newNode = New TreeNode("MarkLevel = " + _propertyNode.MarkLevel.ToString())
            _treeNode.Nodes.Add(newNode)

            newNode = New TreeNode("AddMarkLevel = " + _propertyNode.AddMarkLevel.ToString())
            _treeNode.Nodes.Add(newNode)

            newNode = New TreeNode("RemoveMarkLevel = " + _propertyNode.RemoveMarkLevel.ToString())
            _treeNode.Nodes.Add(newNode)

            newNode = New TreeNode("EventsEnabled = " + _propertyNode.EventsEnabled.ToString())
            _treeNode.Nodes.Add(newNode)

            paramNode = New TreeNode("Parameter List")
            _treeNode.Nodes.Add(paramNode)
            For Each param In _propertyNode.mParameterList
                newNode = New TreeNode(param.Name())
                paramNode.Nodes.Add(newNode)
                AddParameterNode(newNode, param)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Nothing adds nothing, which is what leaves the placeholder root empty. Child objects are
    ''' attached directly under _treeNode, as siblings of the "Properties" branch, and recursed
    ''' into, so the tree depth follows the object nesting.
    ''' </summary>
    Private Sub AddObjectNode(ByVal _treeNode As TreeNode, ByVal _objectNode As ObjectNode)
        Dim newNode As TreeNode
        Dim propNode As TreeNode
        Dim param As Parameter
        Dim valueStr As String
        Dim childNode As ObjectNode
        Dim childPropNode As PropertyNode

        If Not (_objectNode Is Nothing) Then
            newNode = New TreeNode("MarkLevel = " + _objectNode.MarkLevel.ToString())
            _treeNode.Nodes.Add(newNode)

            newNode = New TreeNode("AddMarkLevel = " + _objectNode.AddMarkLevel.ToString())
            _treeNode.Nodes.Add(newNode)

            newNode = New TreeNode("RemoveMarkLevel = " + _objectNode.RemoveMarkLevel.ToString())
            _treeNode.Nodes.Add(newNode)

            newNode = New TreeNode("EventsEnabled = " + _objectNode.EventsEnabled.ToString())
            _treeNode.Nodes.Add(newNode)

            propNode = New TreeNode("Properties")
            _treeNode.Nodes.Add(propNode)
            For Each childPropNode In _objectNode.mPropertyList
                ' Properties whose GetParameter returns Nothing are labelled "ID = N/A".
                valueStr = "N/A"
                param = childPropNode.GetParameter()
                If Not (param Is Nothing) Then
                    valueStr = GetValueString(param)
                End If
                newNode = New TreeNode(childPropNode.MyID + " = " + valueStr)
                propNode.Nodes.Add(newNode)
                AddPropertyNode(newNode, childPropNode)
            Next

            For Each childNode In _objectNode.mObjectList
                newNode = New TreeNode(childNode.MyID())
                _treeNode.Nodes.Add(newNode)
                AddObjectNode(newNode, childNode)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Starts from the parameter's own ValueString. The exact-type tests (GetType() Is) do not
    ''' match subclasses. For an IntegerParameter, the parent property's EnumName for the value
    ''' replaces the text when it is not Nothing. For a DoubleParameter, the raw Value is appended
    ''' in brackets after the formatted string.
    ''' </summary>
    Private Function GetValueString(ByVal _parameter As Parameter) As String
        Dim parentNode As PropertyNode
        Dim enumName As String
        Dim valueStr As String
        Dim intParam As IntegerParameter
        Dim dblParam As DoubleParameter

        parentNode = _parameter.Parent
        valueStr = _parameter.ValueString()
        If _parameter.GetType() Is GetType(IntegerParameter) Then
            intParam = CType(_parameter, IntegerParameter)
            enumName = parentNode.EnumName(CObj(intParam.Value))
            If Not (enumName Is Nothing) Then
                valueStr = enumName
            End If
        End If
        If _parameter.GetType() Is GetType(DoubleParameter) Then
            dblParam = CType(_parameter, DoubleParameter)
            ' Double.ToString never returns Nothing, so the bracketed raw value is appended every
            ' time.
            enumName = dblParam.Value.ToString
            If Not (enumName Is Nothing) Then
                valueStr = valueStr + " [" + enumName + "]"
            End If
        End If
        Return valueStr

    End Function

    Private Sub RefreshDisplay()
        Dim rootNode As TreeNode

        ' The tree is cleared first so that repeated refreshes do not stack duplicate roots.
        DataStoreTreeView.Nodes.Clear()
        If Not (mObjectNode Is Nothing) Then
            rootNode = New TreeNode(mObjectNode.MyID)
        Else
            rootNode = New TreeNode("The ObjectNode reference is Nothing")
        End If
        DataStoreTreeView.Nodes.Add(rootNode)
        AddObjectNode(rootNode, mObjectNode)

    End Sub

    Private Sub ViewRefreshItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewRefreshItem.Click
        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' Cancelling the close and hiding the form keeps the object alive for Instance to return
    ''' again.
    ''' </summary>
    Private Sub Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        e.Cancel = True
        Me.Hide()
    End Sub

End Class
