Option Explicit On 
Option Strict On

Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization
Imports System.Data
Imports System.Windows.Forms

''' <summary>
''' Holds a DataSet as a parameter value and carries it through binary serialization, copying, the
''' clipboard and text-file export and import. The value is stored under a single key in
''' SerializationInfo. The copy constructor takes its own DataSet via DataSet.Copy, so two
''' parameters do not share one instance. Export writes a unit-converted copy, leaving the held data
''' unchanged. Import fills the first table in place, renaming it to the parameter's Name while it
''' reads. Both file methods resolve a bare filename against DataStore.DefaultFilepath and return
''' False instead of throwing.
''' </summary>
<Serializable()> _
Public Class DataSetParameter
    Inherits Parameter

    ''' <summary>
    ''' Key for the DataSet in SerializationInfo; GetObjectData and the deserializing constructor
    ''' must use the same key.
    ''' </summary>
    Const sValue As String = "DataSetValue"
    Dim mValue As DataSet = Nothing
    Public Property Value() As DataSet
        Get
            Return mValue
        End Get
        Set(ByVal _dataset As DataSet)
            mValue = _dataset
        End Set
    End Property

    Public Sub New()
        MyBase.New()

    End Sub

    Public Sub New(ByVal _default As DataSet)
        MyBase.New()
        mValue = _default
    End Sub

    Protected Friend Sub New(ByVal _parameter As DataSetParameter)
        MyBase.New(_parameter)
        If (_parameter.Value Is Nothing) Then
            mValue = Nothing
        Else
            ' DataSet.Copy copies both schema and rows, so edits to the new parameter's data do
            ' not reach the source parameter.
            mValue = _parameter.Value.Copy()
        End If
    End Sub


    Public Overrides Sub GetObjectData(ByVal _info As SerializationInfo, ByVal _context As StreamingContext)
        MyBase.GetObjectData(_info, _context)
        ' A failure in AddValue is passed to ErrorHandler, then Resume Next continues after the
        ' failing statement, so the base data already added is kept.
        On Error GoTo No_Data
        With (_info)
            .AddValue(sValue, mValue, GetType(DataSet))

        End With
        Exit Sub
No_Data:
        ErrorHandler.SerializationError(Me, Err())
        Resume Next
    End Sub


    Public Sub New(ByVal _info As SerializationInfo, ByVal _context As StreamingContext)
        MyBase.New(_info, _context)
        ' If GetValue fails, the handler resumes past the assignment and Value stays Nothing, not
        ' a partial value.
        mValue = Nothing
        On Error GoTo No_Data
        With (_info)
            mValue = DirectCast(.GetValue(sValue, GetType(DataSet)), DataSet)

        End With
        Exit Sub
No_Data:
        ErrorHandler.DeserializationError(Me, Err())
        Resume Next
    End Sub

    ''' <summary>
    ''' With a DataSet present, its ToString is returned and WithUnits is ignored; with none, the
    ''' base class formats the value.
    ''' </summary>
    Public Overrides Function ValueString(Optional ByVal WithUnits As Boolean = True) As String
        If Not (Me.Value Is Nothing) Then
            Return Me.Value.ToString()
        Else
            Return (MyBase.ValueString(WithUnits))
        End If
    End Function

    Public Overrides Sub Copy()
        Utilities.CopyToClipboard(Me.Value)
    End Sub

    Public Overrides Function Export(ByVal filename As String) As Boolean
        Dim _success As Boolean = False
        Dim _sw As System.IO.StreamWriter = Nothing
        Try
            If (Not (Me.Value Is Nothing)) Then

                ' Make a copy before changing units so the copy's units can be changed without affecting this parameter
                Dim _displayUnitDS As DataSet = Me.Value.Copy()

                ' Convert the copied unit to be read in display units
                Utilities.ConvertDataSetToDisplayUnits(_displayUnitDS)

                ' A name without a backslash is treated as relative, e.g. "data.txt" becomes
                ' DefaultFilepath & "\data.txt"; a name containing any backslash is used as given.
                If (Not filename.Contains("\")) Then
                    filename = DataStore.DefaultFilepath & "\" & filename
                End If

                _sw = New System.IO.StreamWriter(filename)
                If (Not (_sw Is Nothing)) Then
                    Utilities.ExportToFile(_displayUnitDS, _sw)
                    ' Success is set only after ExportToFile returns; if it throws, the result
                    ' stays False and the writer is still closed in Finally.
                    _success = True
                End If
            End If
        Catch ex As Exception
            'do nothing

        Finally
            If (Not (_sw Is Nothing)) Then
                _sw.Close()
                _sw = Nothing
            End If
        End Try
        Return (_success)
    End Function


    Public Overrides Function Import(ByVal filename As String) As Boolean
        Dim _success As Boolean = False
        Dim _sr As System.IO.StreamReader = Nothing
        Try
            If (Not (Me.Value Is Nothing)) Then
                ' Only the first table is filled; a DataSet with no tables imports nothing and
                ' returns False.
                If (0 < Me.Value.Tables.Count) Then
                    Dim _dt As DataTable = Me.Value.Tables(0)
                    Dim _existingName As String = _dt.TableName
                    ' The table carries the parameter's Name only for the import call; the inner
                    ' Finally restores the old name even if reading throws.
                    _dt.TableName = Me.Name
                    Try
                        If (Not filename.Contains("\")) Then
                            filename = DataStore.DefaultFilepath & "\" & filename
                        End If
                        _sr = New System.IO.StreamReader(filename)
                        If (Not (_sr Is Nothing)) Then
                            Utilities.ImportFromFile(_dt, _sr)
                            _success = True
                        End If
                    Finally
                        _dt.TableName = _existingName
                    End Try
                End If
            End If
        Catch ex As Exception
            'do nothing

        Finally
            If (Not (_sr Is Nothing)) Then
                _sr.Close()
                _sr = Nothing
            End If
        End Try
        Return (_success)
    End Function

End Class
