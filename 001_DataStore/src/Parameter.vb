''' <summary>
''' Abstract serializable base for a value that hangs off a PropertyNode. Name and Symbol are read
''' from that parent node and are empty while no parent is set. Each instance keeps its own mark
''' level, value source and timestamp. Only those three fields are written by GetObjectData and read
''' back by the serialization constructor. The value, paste and import members return empty strings
''' or False here, so derived classes override them.
''' </summary>
<Serializable()> _
Public MustInherit Class Parameter
    Implements System.Runtime.Serialization.ISerializable

#Region "Declarations"

    ''' <summary>
    ''' Not serialized, so a deserialized parameter has no parent, and therefore an empty Name and
    ''' Symbol, until Parent is assigned.
    ''' </summary>
    Protected mParentNode As PropertyNode = Nothing

    Private Const sMaxMarkLevel As String = "MaxMarkLevel"
    ''' <summary>
    ''' The copy constructor does not copy this field, so a copy starts at Integer.MaxValue.
    ''' </summary>
    Private mMaxMarkLevel As Integer = Integer.MaxValue
    Private Const sSource As String = "Source"
    Private mSource As Globals.ValueSources = Globals.ValueSources.Defaulted
    Private Const sTimestamp As String = "Timestamp"
    Private mTimestamp As Date = Nothing

#End Region

    ' must be defined in derived classes
    Public MustOverride Sub Copy()

#Region "Properties"

    Protected Friend Property Parent() As PropertyNode
        Get
            Return mParentNode
        End Get
        Set(ByVal Value As PropertyNode)
            mParentNode = Value
        End Set
    End Property

    Public ReadOnly Property Name() As String
        Get
            If Parent Is Nothing Then
                Return String.Empty
            Else
                Return Parent.MyID
            End If
        End Get
    End Property

    Public ReadOnly Property Symbol() As String
        Get
            If Parent Is Nothing Then
                Return String.Empty
            Else
                Return Parent.Symbol
            End If
        End Get
    End Property

    Protected Friend Property MaxMarkLevel() As Integer
        Get
            Return mMaxMarkLevel
        End Get
        Set(ByVal Value As Integer)
            mMaxMarkLevel = Value
        End Set
    End Property

    Public Property Source() As Globals.ValueSources
        Get
            Return mSource
        End Get
        Set(ByVal Value As Globals.ValueSources)
            ' Values outside 0 to 6 are silently ignored and the previous source is kept. For
            ' example, assigning 7 leaves mSource unchanged.
            If 0 <= Value And Value <= 6 Then mSource = Value
        End Set
    End Property

    Public Property Timestamp() As Date
        Get
            Return mTimestamp
        End Get
        Set(ByVal Value As Date)
            mTimestamp = Value
        End Set
    End Property

#End Region

#Region "New"

    Public Sub New()
    End Sub

    Protected Friend Sub New(ByVal _parameter As Parameter)
        Me.New()
        ' The copy is attached to the same parent node, so it reports the same Name and Symbol.
        Parent = _parameter.Parent
        ' Goes through the Source setter, so the 0 to 6 range check applies again.
        Source = _parameter.Source
        Timestamp = _parameter.Timestamp
    End Sub

#End Region

#Region "Serialization and Deserialization"

    Public Overridable Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, _
                                         ByVal _context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' The handler reports the error and then resumes at the statement after the one that
        ' failed. The remaining AddValue calls still run.
        On Error GoTo L0
        With _info
            ' These keys must match the ones the deserialization constructor reads.
            .AddValue(Parameter.sMaxMarkLevel, mMaxMarkLevel, GetType(Integer))
            .AddValue(Parameter.sSource, mSource, GetType(Globals.ValueSources))
            .AddValue(Parameter.sTimestamp, mTimestamp, GetType(Date))
        End With
        Exit Sub
L0:
        ErrorHandler.SerializationError(Me, Err)
        Resume Next
    End Sub

    Public Sub New(ByVal _info As System.Runtime.Serialization.SerializationInfo, _
                   ByVal _context As System.Runtime.Serialization.StreamingContext)
        ' The defaults are set first. If a GetValue fails, the error is reported and that field
        ' keeps its default while the rest are still read.
        Me.New()
        On Error GoTo L0
        With _info
            mMaxMarkLevel = CInt(.GetValue(Parameter.sMaxMarkLevel, GetType(Integer)))
            mSource = CType(.GetValue(Parameter.sSource, GetType(Globals.ValueSources)), Globals.ValueSources)
            mTimestamp = CDate(.GetValue(Parameter.sTimestamp, GetType(Date)))
        End With
        Exit Sub
L0:
        ErrorHandler.DeserializationError(Me, Err)
        Resume Next
    End Sub

#End Region

#Region "Value Handling"

    ''' <summary>
    ''' The base class always returns an empty string and ignores WithUnits.
    ''' </summary>
    Public Overridable Function ValueString(Optional ByVal WithUnits As Boolean = True) As String
        Return String.Empty
    End Function

    Public Overridable Function UnitsString() As String
        Return String.Empty
    End Function

    Public Overridable Function TypeString() As String
        Return String.Empty
    End Function

    Public Overridable Function EnumString() As String
        Return String.Empty
    End Function

#End Region

#Region "Paste and Import"

    ''' <summary>
    ''' False is the base answer for paste, import, export and parse alike. A derived class must
    ''' override these to support them.
    ''' </summary>
    Public Overridable Function Paste() As Boolean
        Return False
    End Function

    Public Overridable Function Import(ByVal fileName As String) As Boolean
        Return False
    End Function

    Public Overridable Function Export(ByVal fileName As String) As Boolean
        Return False
    End Function

    Public Overridable Function ParseAndSetValue(ByVal value As String) As Boolean
        Return False
    End Function

#End Region

End Class
