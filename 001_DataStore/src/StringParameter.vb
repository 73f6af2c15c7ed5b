' Wraps a plain String parameter that has no units, limits or validation, so any text is accepted
' as its value. The value is serialized under a single key, and ValueString and Copy pass it
' through unchanged.
#Region " Imports "

Imports System.Runtime.Serialization

#End Region

<Serializable()> _
Public Class StringParameter
  Inherits Parameter

#Region " Member Variables "

  Private Const sValue As String = "StringValue"
  Private mValue As String = String.Empty

#End Region

#Region " Properties "

  Public Property Value() As String
    Get
      Return mValue
    End Get
    Set(ByVal Value As String)
      mValue = Value
    End Set
  End Property

#End Region

#Region " Constructors "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal _value As String)
    MyBase.New()
    mValue = _value
  End Sub

  ''' <summary>
  ''' Copies the inherited state through the base constructor and then the string.
  ''' </summary>
  Protected Friend Sub New(ByVal _parameter As StringParameter)
    MyBase.New(_parameter)
    mValue = _parameter.Value
  End Sub

#End Region

#Region " De/Serialization "

  Public Overrides Sub GetObjectData( _
   ByVal _info As SerializationInfo, _
   ByVal _context As StreamingContext)

    MyBase.GetObjectData(_info, _context)
    On Error GoTo ErrorHandler
    With _info
      .AddValue(sValue, mValue, GetType(String))
    End With
    Exit Sub

ErrorHandler:
    ErrorHandler.SerializationError(Me, Err)
    Resume Next
  End Sub

  Public Sub New( _
   ByVal _info As SerializationInfo, _
   ByVal _context As StreamingContext)

    MyBase.New(_info, _context)
    ' The empty default remains if reading the entry fails, because Resume Next skips the failed
    ' assignment.
    mValue = String.Empty
    On Error GoTo ErrorHandler
    With _info
      mValue = CStr(.GetValue(sValue, GetType(String)))
    End With
    Exit Sub

ErrorHandler:
    ErrorHandler.DeserializationError(Me, Err)
    Resume Next

  End Sub

#End Region

#Region " Methods "

  Overrides Function ValueString( _
          Optional ByVal WithUnits As Boolean = True) As String
    Return Value.ToString()
  End Function

  Overrides Function TypeString() As String
    TypeString = "string"
  End Function

  Overrides Function ParseAndSetValue(ByVal _value As String) As Boolean
    ' No parsing or checking is done, so it always returns True.
    Value = _value
    Return True
  End Function

  Overrides Sub Copy()
    CopyToClipboard(Value)
  End Sub

#End Region

End Class
