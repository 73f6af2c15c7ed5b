''' <summary>
''' Records serialization and deserialization failures in one shared list, merging repeats so each
''' distinct failure appears once with a count. AddError looks for an entry with the same error
''' type, the same runtime type of source object and the same description, and bumps its count,
''' otherwise it appends a new entry. Two instances of one class that report the same message
''' therefore share an entry. ErrorCount sums all counts, and ClearErrors empties the list.
''' </summary>
Public Module ErrorHandler
    ''' <summary>
    ''' Created on first read of ErrorStack, so other code should go through that property rather
    ''' than this field.
    ''' </summary>
    Private mErrorStack As ArrayList

    Sub ClearErrors()
        Call ErrorStack.Clear()
    End Sub

    ReadOnly Property ErrorStack() As ArrayList
        Get
            If mErrorStack Is Nothing Then
                mErrorStack = New ArrayList
            End If
            Return mErrorStack
        End Get
    End Property

    Public ReadOnly Property ErrorCount As Integer
        Get
            Dim _count As Integer = 0
            ' Counts occurrences, not entries: entries with counts 3 and 1 give 4.
            For Each _err As ErrorDetail In ErrorStack
                _count += _err.Count
            Next
            Return _count
        End Get
    End Property

    Function GetError(ByVal _type As ErrorType, _
                ByVal _source As Object, _
                ByVal _description As String) As ErrorDetail

        For Each _item As ErrorDetail In ErrorStack
            If (_item.Type = _type) AndAlso _
                    (_item.Source.GetType() Is _source.GetType()) AndAlso _
                    (_item.Description = _description) Then
                Return _item
            End If
        Next

        Return Nothing

    End Function

    Sub AddError( _
    ByVal _type As ErrorType, _
            ByVal _source As Object, _
            ByVal _description As String)

        ' On a match, Source keeps the first instance that reported it; later reporters only raise
        ' Count.
        Dim _item As ErrorDetail = GetError(_type, _source, _description)
        If _item Is Nothing Then
            _item = New ErrorDetail
            _item.Type = _type
            _item.Source = _source
            _item.Description = _description
            _item.Count = 1
            ErrorStack.Add(_item)
        Else
            _item.Count += 1
        End If

    End Sub

    Enum ErrorType
        SerializationError
        DeserializationError
    End Enum

    Class ErrorDetail
        Public Type As ErrorType
        Public Source As Object
        Public Description As String
        Public Count As Integer
    End Class

    Sub SerializationError(ByVal _source As Object, ByVal _err As ErrObject)
        AddError(ErrorType.SerializationError, _source, _err.Description)
    End Sub
    Sub SerializationError(ByVal _source As Object, ByVal _error As String)
        AddError(ErrorType.SerializationError, _source, _error)
    End Sub

    ''' <summary>
    ''' Takes the message text from the ErrObject's Description.
    ''' </summary>
    Sub DeserializationError(ByVal _source As Object, ByVal _err As ErrObject)
        AddError(ErrorType.DeserializationError, _source, _err.Description)
    End Sub
    Sub DeserializationError(ByVal _source As Object, ByVal _error As String)
        AddError(ErrorType.DeserializationError, _source, _error)
    End Sub

End Module
