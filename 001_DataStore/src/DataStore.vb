Option Strict On
Option Explicit On 

Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Acts as the single root node of the object tree, reached through Instance because the
''' constructor is private, and holds settings shared across the program. WriteToFile and
''' ReadFromFile save and restore the tree with BinaryFormatter. Reading copies the deserialized
''' object's lists into the existing singleton rather than swapping instances, then re-parents each
''' child and raises a change event. RecordScript turns a parameter change into a one-line text
''' command, optionally with elapsed time, and sends it to the shared ScriptRecorder or the console.
''' UpdateTranslation walks a control tree recursively, switching the listed custom controls and
''' form menus into or out of translated text.
''' </summary>
<Serializable()> _
Public Class DataStore
    Inherits ObjectNode

    ''' <summary>
    ''' Stays at zero ticks until the first timed recording sets it, so elapsed times count from
    ''' that first recorded change, not from program start.
    ''' </summary>
    Private Shared mStartTimestamp As DateTime
    Shared mScriptRecorder As ScriptRecorder


    ''' <summary>
    ''' Folder that parameter Export and Import put in front of filenames that contain no backslash.
    ''' </summary>
    Private Shared mDefaultFilepath As String = String.Empty

    Public Shared Property DefaultFilepath() As String
        Get
            Return (mDefaultFilepath)
        End Get
        Set(ByVal value As String)
            mDefaultFilepath = value
        End Set
    End Property

    Private Shared mEnableScriptRecording As Boolean = False

    'Shared property to enable / disable script recording
    Public Shared Property EnableScriptRecording() As Boolean
        Get
            Return (mEnableScriptRecording)
        End Get
        Set(ByVal value As Boolean)
            mEnableScriptRecording = value
        End Set
    End Property

    Private Shared mRecordTimespan As Boolean = False

    'Shared property to enable or disable adding timespan to a move
    Public Shared Property RecordTimespan() As Boolean
        Get
            Return (mRecordTimespan)
        End Get
        Set(ByVal value As Boolean)
            mRecordTimespan = value
        End Set
    End Property

    Public Shared Property ScriptRecorder() As ScriptRecorder
        Get
            Return mScriptRecorder
        End Get
        Set(ByVal value As ScriptRecorder)
            mScriptRecorder = value
        End Set
    End Property

    ''' <summary>
    ''' Created once when the class is first used. Instance always returns this object, and
    ''' ReadFromFile updates it in place, so references held elsewhere stay valid.
    ''' </summary>
    Private Shared mDataStore As New DataStore()
    Private Sub New()
        MyBase.New("DataStore", Nothing)
    End Sub

    Public Shared Function Instance() As DataStore
        Return mDataStore
    End Function

    Public Sub WriteToFile(ByVal _fs As FileStream)
        Dim _bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        ' TypesAlways writes type information for every member, matching the setting ReadFromFile
        ' uses to read it back.
        _bf.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.TypesAlways
        _bf.Serialize(_fs, Me)
    End Sub

    Public Sub ReadFromFile(ByVal _fs As FileStream)
        Dim _bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        _bf.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.TypesAlways
        ' The formatter consults this binder with each assembly and type name recorded in the
        ' stream to choose the type to create.
        _bf.Binder = New StoredTypesBinder()

        Dim _st As DataStore = CType(_bf.Deserialize(_fs), DataStore)

        ' Only these fields are taken from the loaded copy; the loaded DataStore object itself is
        ' not kept.
        Me.mEnableUndoRedo = _st.mEnableUndoRedo

        Me.mObjectList = _st.mObjectList
        Me.mPropertyList = _st.mPropertyList
        Me.mReasonList = _st.mReasonList

        ' The root has no parent. Each child is then pointed at this instance, because the loaded
        ' children were built under the deserialized copy.
        Me.mParent = Nothing

        For Each _obj As ObjectNode In Me.mObjectList
            _obj.ResetParentReferences(Me)
        Next

        ' A single ObjectListChanged event tells listeners that the whole object list was
        ' replaced.
        Me.RaiseObjectChangedEvent(ObjectNode.Reasons.ObjectListChanged)
    End Sub

    Public Overrides Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
        'Add any property specific data into the LAST row as _info.AddValue("tag","data")
        MyBase.GetObjectData(_info, _context)
    End Sub

    ''' <summary>
    ''' Called by the formatter during ReadFromFile; all state comes from the base constructor,
    ''' since GetObjectData adds nothing beyond the base data.
    ''' </summary>
    Public Sub New(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(_info, _context)
        'After parent constructor is called, reverse the calls to _info.AddValue in reverse order to restore 
        'values of the objects and variables.  


    End Sub

    ''' <summary>
    ''' A root is looked up, added or removed only when IsID accepts the id; otherwise Nothing or
    ''' False is returned without touching the list.
    ''' </summary>
    Public Function GetRoot(ByVal _id As String) As ObjectNode
        If (IsID(_id)) Then
            Return (GetObject(_id))
        Else
            Return (Nothing)
        End If
    End Function

    Public Function AddRoot(ByVal _id As String) As ObjectNode
        If (IsID(_id)) Then
            Return (AddObject(_id))
        Else
            Return (Nothing)
        End If
    End Function
    Public Function RemoveRoot(ByVal _id As String) As Boolean
        If (IsID(_id)) Then
            Return (RemoveObject(_id))
        Else
            Return (False)
        End If
    End Function

    Public Function GetProperty(ByVal _path As String) As PropertyNode
        Return (Nothing)
    End Function

    Public Function AddProperty(ByVal _path As String, ByVal _parameter As Parameter) As Boolean
        Return (False)
    End Function

    ''' <summary>
    ''' Builds "&lt;compressed property id&gt; &lt;value&gt;" with spaces removed, e.g. id "A.B"
    ''' with enum text "High Speed" gives "A.B HighSpeed". With RecordTimespan on, 65.5 seconds
    ''' after the first timed record it gives "A.B HighSpeed @ 00:01:05". Nothing is recorded when
    ''' recording is off, the parameter is Nothing or it has no parent property.
    ''' </summary>
    Public Shared Sub RecordScript(ByVal _parameter As Parameter)
        If (mEnableScriptRecording AndAlso Not (_parameter Is Nothing)) Then
            Dim _property As PropertyNode = _parameter.Parent
            If (Not (_property Is Nothing)) Then
                Dim _propertyid As String = _property.MyCompressedID
                Dim _value As String = _parameter.ValueString(True)
                Dim _enumstring As String = _parameter.EnumString
                'always save the property path.property name
                Dim _buf As String = _propertyid & " "
                ' A non-empty enum string is recorded instead of the value string.
                If (Not (String.IsNullOrEmpty(_enumstring))) Then
                    _enumstring = _enumstring.Replace(" ", "")   ' remove spaces
                    _buf &= _enumstring
                Else
                    _value = _value.Replace(" ", "")
                    _buf &= _value
                End If
                If (mRecordTimespan) Then
                    ' Zero ticks means no timed record has happened yet, so the first one starts
                    ' the clock and records 00:00:00.
                    If (mStartTimestamp.Ticks = 0) Then
                        mStartTimestamp = Now
                    End If
                    Dim _timespan As TimeSpan = DateTime.Now - mStartTimestamp
                    Dim _timespanstring As String = _timespan.ToString()
                    ' TimeSpan.ToString puts the fraction after the last dot, e.g.
                    ' "00:01:05.5000000"; cutting there keeps whole seconds, giving "00:01:05".
                    Dim _index As Integer = _timespanstring.LastIndexOf(".")
                    If (-1 < _index) Then
                        _timespanstring = _timespanstring.Substring(0, _index)
                    End If
                    _buf &= " @ " & _timespanstring
                End If

                ' If the recorder is not set, or RecordCommand throws, the line is written to the
                ' console so the command is still output.
                If (Not (mScriptRecorder Is Nothing)) Then
                    Try
                        mScriptRecorder.RecordCommand(_buf)
                    Catch ex As Exception
                        System.Console.WriteLine(_buf)
                    End Try
                Else
                    System.Console.WriteLine(_buf)
                End If
            End If

        End If
    End Sub

    Public Shared Sub UpdateTranslation(ByVal ParentCtrl As Control, _
                                         ByVal language As String, _
                                         Optional ByVal BaseCtrl As String = "")
        ' Only this exact language name restores native text; any other string, including an empty
        ' one, switches to translation.
        If (language = "English (United States)") Then
            StopTranslation(ParentCtrl, BaseCtrl)
        Else
            StartTranslation(ParentCtrl, BaseCtrl)
        End If

    End Sub

    Protected Shared Sub StartTranslation(ByVal ParentCtrl As Control, _
                                          Optional ByVal BaseCtrl As String = "")
        ' save current menu item strings
        ' set menu item pieces to translation previously
        ' stored in the translator.
        For Each _ctrl As Control In ParentCtrl.Controls
            ' Matches exact types only, so a subclass of one of these controls is not translated
            ' itself, though the recursive call still reaches its children.
            If _ctrl.GetType() Is GetType(ctl_Label) Then
                CType(_ctrl, ctl_Label).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_DoubleParameter) Then
                CType(_ctrl, ctl_DoubleParameter).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_IntegerParameter) Then
                CType(_ctrl, ctl_IntegerParameter).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_GroupBox) Then
                CType(_ctrl, ctl_GroupBox).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_Button) Then
                CType(_ctrl, ctl_Button).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_RadioButton) Then
                CType(_ctrl, ctl_RadioButton).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_SelectParameter) Then
                CType(_ctrl, ctl_SelectParameter).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_CheckParameter) Then
                CType(_ctrl, ctl_CheckParameter).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_DataTableParameter) Then
                CType(_ctrl, ctl_DataTableParameter).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_Panel) Then
                CType(_ctrl, ctl_Panel).StartTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_TabControl) Then
                CType(_ctrl, ctl_TabControl).StartTranslation()
            End If
            ' Recursion enters every child whatever its type, so nested panels and tab pages are
            ' reached. BaseCtrl is not passed down, so it affects menus only at the top call.
            StartTranslation(_ctrl)
        Next

        ' Menu handling applies only to a Form or a subclass of Form. A non-empty BaseCtrl is
        ' handed to the translator with the form's menu before the form's own items are handled.
        If ParentCtrl.GetType() Is GetType(Form) _
        Or ParentCtrl.GetType().IsSubclassOf(GetType(Form)) Then
            Dim _form As Form = CType(ParentCtrl, Form)
            Dim _menu As Menu = _form.Menu
            If Not _menu Is Nothing Then
                If BaseCtrl <> "" Then
                    Translator.Instance().StartMenuTranslation(BaseCtrl, _menu)
                End If

                If _menu.MenuItems.Count > 0 Then
                    Translator.Instance().StartMenuTranslation(ParentCtrl, _menu)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Mirrors StartTranslation control by control and for the menu, restoring native text instead
    ''' of translating it.
    ''' </summary>
    Protected Shared Sub StopTranslation(ByVal ParentCtrl As Control, _
                                          Optional ByVal BaseCtrl As String = "")
        For Each _ctrl As Control In ParentCtrl.Controls
            If _ctrl.GetType() Is GetType(ctl_Label) Then
                CType(_ctrl, ctl_Label).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_DoubleParameter) Then
                CType(_ctrl, ctl_DoubleParameter).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_IntegerParameter) Then
                CType(_ctrl, ctl_IntegerParameter).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_GroupBox) Then
                CType(_ctrl, ctl_GroupBox).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_Button) Then
                CType(_ctrl, ctl_Button).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_RadioButton) Then
                CType(_ctrl, ctl_RadioButton).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_SelectParameter) Then
                CType(_ctrl, ctl_SelectParameter).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_CheckParameter) Then
                CType(_ctrl, ctl_CheckParameter).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_DataTableParameter) Then
                CType(_ctrl, ctl_DataTableParameter).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_Panel) Then
                CType(_ctrl, ctl_Panel).StopTranslation()
            ElseIf _ctrl.GetType() Is GetType(ctl_TabControl) Then
                CType(_ctrl, ctl_TabControl).StopTranslation()
            End If
            StopTranslation(_ctrl)
        Next

        If ParentCtrl.GetType() Is GetType(Form) _
        Or ParentCtrl.GetType().IsSubclassOf(GetType(Form)) Then
            Dim _form As Form = CType(ParentCtrl, Form)
            Dim _menu As Menu = _form.Menu
            If Not _menu Is Nothing Then
                If BaseCtrl <> "" Then
                    Translator.Instance().StopMenuTranslation(BaseCtrl, _menu)
                End If

                If _menu.MenuItems.Count > 0 Then
                    Translator.Instance().StopMenuTranslation(ParentCtrl, _menu)
                End If
            End If

        End If
    End Sub
End Class
