' Holds a Date as a Parameter value, initialised to the current time unless a default is passed.
' It supports copy construction, serialization under "DateTimeValue", text display through
' Date.ToString, and clipboard copy.
Imports System.Runtime.Serialization

<Serializable()> Public Class DateTimeParameter
    Inherits Parameter

    Private Const sValue As String = "DateTimeValue"
    ''' <summary>
    ''' This initializer runs in every constructor. The Date overload then overwrites it, and the
    ''' copy constructor replaces it with the source's value.
    ''' </summary>
    Private mValue As Date = Date.Now
    Public Property Value() As Date
        Get
            Return mValue
        End Get
        Set(ByVal Value As Date)
            mValue = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal _default As Date)
        MyBase.New()
        mValue = _default
    End Sub

    Protected Friend Sub New(ByVal _parameter As DateTimeParameter)
        MyBase.New(_parameter)
        mValue = _parameter.Value
    End Sub

    Public Overrides Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(_info, _context)
        On Error GoTo SerializeFailed
        With _info
            .AddValue(sValue, mValue, GetType(Date))
        End With
        Exit Sub
SerializeFailed:
        ErrorHandler.SerializationError(Me, Err())
        Resume Next
    End Sub

    Public Sub New(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(_info, _context)
        ' Reset to the current time so that a failed GetValue, after the handler and Resume Next,
        ' leaves a valid Date.
        mValue = Date.Now
        On Error GoTo DeserializeFailed
        With _info
            mValue = CDate(.GetValue(sValue, GetType(Date)))
        End With
        Exit Sub
DeserializeFailed:
        ErrorHandler.DeserializationError(Me, Err())
        Resume Next
    End Sub

    Public Overrides Function ValueString(Optional ByVal WithUnits As Boolean = True) As String
        ' Ignores WithUnits and formats the date with the current culture's default pattern.
        Return (Value.ToString())
    End Function

    Public Overrides Sub Copy()
        Utilities.CopyToClipboard(Value)
    End Sub

End Class
