' Wraps an ArrayList as a Parameter so that it can be serialized, shown as text and copied to the
' clipboard. The list travels as a single serialization entry, and the base Parameter state is
' written and read before it.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Runtime.Serialization

<Serializable()> Public Class ArrayListParameter
    Inherits Parameter

    ''' <summary>
    ''' Key under which the whole list is stored in the SerializationInfo; writer and reader must
    ''' use the same key.
    ''' </summary>
    Private Const sArray As String = "ArrayListValue"

    Private mArray As New ArrayList
    ReadOnly Property Array() As ArrayList
        Get
            Array = mArray
        End Get
    End Property


    Sub New()

        MyBase.New()

    End Sub
    ''' <summary>
    ''' The copied parameter gets its own list holding the same members, so adding to or removing
    ''' from one parameter's list leaves the other's alone.
    ''' </summary>
    Protected Friend Sub New(ByVal _parameter As ArrayListParameter)

        MyBase.New(_parameter)
        For Each _member As Object In _parameter.Array
            mArray.Add(_member)
        Next

    End Sub

    Public Overrides Sub GetObjectData( _
            ByVal _info As SerializationInfo, _
            ByVal _context As StreamingContext)

        MyBase.GetObjectData(_info, _context)

        ' On failure the error is reported, and Resume Next continues with the statement after the
        ' one that failed.
        On Error GoTo hError

        With _info
            .AddValue(sArray, mArray, GetType(ArrayList))
        End With

        Exit Sub
hError:
        ErrorHandler.SerializationError(Me, Err)


        Resume Next

    End Sub

    Sub New( _
            ByVal _info As SerializationInfo, _
            ByVal _context As StreamingContext)

        MyBase.New(_info, _context)

        On Error GoTo hError

        With _info
            Me.mArray = CType(.GetValue(sArray, GetType(ArrayList)), ArrayList)
        End With
        Exit Sub
hError:
        ErrorHandler.DeserializationError(Me, Err)


        Resume Next

    End Sub

    ''' <summary>
    ''' Shows only the first element and ignores WithUnits; for example, a list of 3 and 7 gives
    ''' "3". An empty list falls back to the base text.
    ''' </summary>
    Overrides Function ValueString(Optional ByVal WithUnits As Boolean = True) As String

        If 0 < Me.Array.Count Then

            ValueString = Me.Array.Item(0).ToString

        Else

            ValueString = MyBase.ValueString(WithUnits)

        End If

    End Function

    Overrides Sub Copy()

        Utilities.CopyToClipboard(Me.Array)

    End Sub

End Class
