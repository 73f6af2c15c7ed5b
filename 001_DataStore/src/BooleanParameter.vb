' Holds a single Boolean value as a Parameter and adds serialization, text parsing and clipboard
' copy for it. ParseAndSetValue first asks the parent node to map the text to an enum value, and
' falls back to Boolean.Parse only when that gives nothing.
Imports DataStore.ErrorHandler
Imports System.Runtime.Serialization

<Serializable()> Public Class BooleanParameter
    Inherits Parameter

#Region " Class Member Declarations "

    ''' <summary>
    ''' Serialization key for the value; GetObjectData and the deserializing constructor must agree
    ''' on it.
    ''' </summary>
    Private Const sValue As String = "BooleanValue"

    Private mValue As Boolean = False

#End Region 'Class Member Declarations

#Region " Class Property Declarations "

    Public Property Value() As Boolean
        Get
            Value = mValue
        End Get
        Set(ByVal Value As Boolean)
            mValue = Value
        End Set
    End Property

#End Region 'Class Property Declarations

#Region " Constructors "

    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal _default As Boolean)
        MyBase.New()
        Me.mValue = _default
    End Sub

    Protected Friend Sub New(ByVal _parameter As BooleanParameter)
        MyBase.New(_parameter)
        Me.mValue = _parameter.Value
    End Sub

    ''' <summary>
    ''' Base state is written first, so the deserializing constructor reads it back in the same
    ''' order through MyBase.New.
    ''' </summary>
    Public Overrides Sub GetObjectData(
            ByVal _info As SerializationInfo,
            ByVal _context As StreamingContext)

        MyBase.GetObjectData(_info, _context)

        On Error GoTo hError

        With _info
            .AddValue(sValue, mValue, GetType(Boolean))
        End With

        Exit Sub
hError:
        ErrorHandler.SerializationError(Me, Err)


        Resume Next

    End Sub

    Sub New(
            ByVal _info As SerializationInfo,
            ByVal _context As StreamingContext)

        MyBase.New(_info, _context)

        ' Set before reading so that, if GetValue fails and the handler resumes, the parameter is
        ' left False rather than unset.
        mValue = False

        On Error GoTo hError

        With _info
            Me.mValue = CBool(.GetValue(sValue, GetType(Boolean)))
        End With
        Exit Sub
hError:
        ErrorHandler.DeserializationError(Me, Err)


        Resume Next

    End Sub

#End Region 'CLass Constructors

#Region " Class Method Declarations "

    ''' <summary>
    ''' Gives "True" or "False"; WithUnits has no effect for a Boolean.
    ''' </summary>
    Overrides Function ValueString(Optional ByVal WithUnits As Boolean = True) As String

        ValueString = Me.Value.ToString

    End Function

    Overrides Function TypeString() As String

        TypeString = "boolean"

    End Function

    ''' <summary>
    ''' Returns True for every input, because a failed parse is turned into False rather than
    ''' reported.
    ''' </summary>
    Overrides Function ParseAndSetValue(ByVal _value As String) As Boolean

        Dim _parsedValue As Object = Nothing
        ' Without a parent node the enum lookup is skipped, and the text goes straight to
        ' Boolean.Parse.
        If Not Me.mParentNode Is Nothing Then
            _parsedValue = Me.mParentNode.EnumValue(_value)
        End If

        If _parsedValue Is Nothing Then
            'no parent node, or unable to find an Enum value in the parent node
            'try to convert the string into a boolean value
            Try
                ' Boolean.Parse accepts "True" or "False" in any letter case, with surrounding
                ' white space. Any other text, such as "1" or "yes", lands in the Catch and sets
                ' False.
                Me.Value = Boolean.Parse(_value)
            Catch ex As Exception
                Me.Value = False
            End Try
        Else
            'got an enumvalue, set me to that value
            Me.Value = CType(_parsedValue, Boolean)
        End If

        ParseAndSetValue = True

    End Function

    Overrides Sub Copy()

        Utilities.CopyToClipboard(Me.Value)

    End Sub

#End Region

End Class
