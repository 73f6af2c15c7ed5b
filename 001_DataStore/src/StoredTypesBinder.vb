Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

''' <summary>
''' Lets the binary formatter build only the types that data store and language files hold: this
''' library's own types and the few framework types they keep. Any other type named in a file is
''' refused with a SerializationException before it is built.
''' </summary>
Friend Class StoredTypesBinder
    Inherits SerializationBinder

    Private Shared ReadOnly mFrameworkTypes() As Type = {GetType(ArrayList), GetType(Version), _
        GetType(DataTable), GetType(DataSet), GetType(SerializationFormat), GetType(Rectangle)}

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        For Each _type As Type In mFrameworkTypes
            If _type.FullName = typeName Then Return _type
        Next
        Dim _own As Reflection.Assembly = GetType(StoredTypesBinder).Assembly
        If assemblyName.StartsWith(_own.GetName().Name & ",") Then
            Dim _type As Type = _own.GetType(typeName)
            If _type IsNot Nothing Then Return _type
        End If
        Throw New SerializationException("The file holds a type it may not hold: " & typeName)
    End Function
End Class
