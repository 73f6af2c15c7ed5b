' Holds a DataTable as a Parameter value, together with a current grid cell. The copy constructor
' clones the table. Serialization stores only the table. Typed cell readers return Nothing or NaN
' on any failure. The display variants convert stored SI doubles into display units, taking the
' units from the column name or from an AltUnitSet extended property on the column. Export and
' Import move the table through text files via Utilities, and a filename without a backslash is
' resolved against DataStore.DefaultFilepath.
Imports System.Runtime.Serialization

<Serializable()> Public Class DataTableParameter
    Inherits Parameter

    Private Const sValue As String = "DataTableValue"
    Private mValue As DataTable = Nothing

    Private Const sCurrentCell As String = "CurrentCell"
    ''' <summary>
    ''' The copy constructor carries this field over, but serialization neither writes nor reads it,
    ''' so a deserialized instance holds the default DataGridCell.
    ''' </summary>
    Private mCurrentCell As DataGridCell

    Public Property Value() As DataTable
        Get
            Return mValue
        End Get
        Set(ByVal Value As DataTable)
            mValue = Value
        End Set
    End Property

    Public Property CurrentCell() As DataGridCell
        Get
            Return mCurrentCell
        End Get
        Set(ByVal Value As DataGridCell)
            mCurrentCell = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        mValue = Nothing
    End Sub

    ''' <summary>
    ''' DataTable.Copy clones both structure and rows, so edits to the new parameter's table leave
    ''' the source untouched. DataGridCell is a structure, so assigning it copies it.
    ''' </summary>
    Protected Friend Sub New(ByVal _parameter As DataTableParameter)
        MyBase.New(_parameter)
        If (_parameter.Value Is Nothing) Then
            mValue = Nothing
        Else
            mValue = _parameter.Value.Copy()
        End If
        mCurrentCell = _parameter.CurrentCell
    End Sub

    Public Overrides Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(_info, _context)
        ' The handler is armed after the base call, so only adding the table is covered. A failure
        ' is reported to ErrorHandler, and Resume Next continues to Exit Sub.
        On Error GoTo SerializeFailed
        With _info
            .AddValue(sValue, mValue, GetType(DataTable))
        End With
        Exit Sub
SerializeFailed:
        ErrorHandler.SerializationError(Me, Err())
        Resume Next
    End Sub

    Public Sub New(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(_info, _context)
        ' Reset before reading, so a failed GetValue goes through the handler and leaves the table
        ' as Nothing.
        mValue = Nothing
        On Error GoTo DeserializeFailed
        With _info
            mValue = CType(.GetValue(sValue, GetType(DataTable)), DataTable)
        End With
        Exit Sub
DeserializeFailed:
        ErrorHandler.DeserializationError(Me, Err())
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the cell only when its runtime type is exactly String. DBNull or any other type
    ''' gives Nothing, and so does a bad row index or column name, because that exception is caught.
    ''' </summary>
    Public Function GetString(ByVal _rowNo As Integer, ByVal _colName As String) As String
        Dim result As String
        Dim row As DataRow

        result = Nothing
        Try
            If Not (Value Is Nothing) Then
                row = Value.Rows(_rowNo)
                If row(_colName).GetType() Is GetType(String) Then
                    result = CType(row(_colName), String)
                End If
            End If
        Catch ex As Exception
            result = Nothing
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Same rules as GetString, with NaN as the failure value. A DBNull or Integer cell gives NaN.
    ''' </summary>
    Public Function GetDoubleSI(ByVal _rowNo As Integer, ByVal _colName As String) As Double
        Dim result As Double
        Dim row As DataRow

        result = Double.NaN
        Try
            If Not (Value Is Nothing) Then
                row = Value.Rows(_rowNo)
                If row(_colName).GetType() Is GetType(Double) Then
                    result = CType(row(_colName), Double)
                End If
            End If
        Catch ex As Exception
            result = Double.NaN
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Reads the SI value and parses the column's units from its name. If the column carries an
    ''' "AltUnitSet" whose type derives from UnitSet, that set's DisplayUnits are used instead. A
    ''' plain UnitSet instance does not qualify, because IsSubclassOf excludes the type itself. The
    ''' units are mapped through the current UnitsSystem display units and the value is converted;
    ''' NaN is returned without conversion.
    ''' </summary>
    Public Function GetDoubleDisplay(ByVal _rowNo As Integer, ByVal _colName As String) As Double
        Dim result As Double
        Dim valSI As Double
        Dim colUnits As UnitsDefinition.Units
        Dim dataCol As DataColumn, altUnitSet As Object
        Dim displaySet As UnitsSystem.UnitSet

        result = Double.NaN
        Try
            valSI = GetDoubleSI(_rowNo, _colName)
            If Not Double.IsNaN(valSI) Then
                dataCol = Value.Columns(_colName)
                colUnits = UnitsDefinition.UnitsFromString(Utilities.ParseUnits(_colName))
                If (dataCol.ExtendedProperties.Contains("AltUnitSet")) Then
                    altUnitSet = dataCol.ExtendedProperties("AltUnitSet")
                    If altUnitSet.GetType().IsSubclassOf(GetType(UnitsSystem.UnitSet)) Then
                        displaySet = CType(altUnitSet, UnitsSystem.UnitSet)
                        colUnits = displaySet.DisplayUnits()
                    End If
                End If
                result = UnitsDefinition.UnitValue(valSI, UnitsSystem.Instance().DisplayUnits(colUnits))
            End If
        Catch ex As Exception
            result = Double.NaN
        End Try

        Return result

    End Function

    ''' <summary>
    ''' The column's DataType must be Double. Starting from Double.MinValue means an empty table
    ''' returns Double.MinValue rather than NaN, and any DBNull cell makes CType throw, giving NaN.
    ''' For example, rows 3.0, 7.5, 1.2 give 7.5.
    ''' </summary>
    Public Function GetMaxDoubleSI(ByVal _colName As String) As Double
        Dim result As Double
        Dim row As DataRow

        result = Double.NaN
        Try
            If Not (Value Is Nothing) Then
                If Value.Columns(_colName).DataType Is GetType(Double) Then
                    result = Double.MinValue
                    For Each row In Value.Rows
                        If result < CType(row(_colName), Double) Then
                            result = CType(row(_colName), Double)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            result = Double.NaN
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Applies the same unit resolution as GetDoubleDisplay to the column maximum. The
    ''' Double.MinValue from an empty table is not NaN, so it is converted as well.
    ''' </summary>
    Public Function GetMaxDoubleDisplay(ByVal _colName As String) As Double
        Dim result As Double
        Dim valSI As Double
        Dim colUnits As UnitsDefinition.Units
        Dim dataCol As DataColumn, altUnitSet As Object
        Dim displaySet As UnitsSystem.UnitSet

        result = Double.NaN
        Try
            valSI = GetMaxDoubleSI(_colName)
            If Not Double.IsNaN(valSI) Then
                dataCol = Value.Columns(_colName)
                colUnits = UnitsDefinition.UnitsFromString(Utilities.ParseUnits(_colName))
                If (dataCol.ExtendedProperties.Contains("AltUnitSet")) Then
                    altUnitSet = dataCol.ExtendedProperties("AltUnitSet")
                    If altUnitSet.GetType().IsSubclassOf(GetType(UnitsSystem.UnitSet)) Then
                        displaySet = CType(altUnitSet, UnitsSystem.UnitSet)
                        colUnits = displaySet.DisplayUnits()
                    End If
                End If
                result = UnitsDefinition.UnitValue(valSI, UnitsSystem.Instance().DisplayUnits(colUnits))
            End If
        Catch ex As Exception
            result = Double.NaN
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Uses DataTable.ToString, which yields the table's name rather than its contents, and ignores
    ''' WithUnits.
    ''' </summary>
    Public Overrides Function ValueString(Optional ByVal WithUnits As Boolean = True) As String
        If (Not (Value Is Nothing)) Then
            Return (Value.ToString())
        Else
            Return MyBase.ValueString(WithUnits)
        End If
    End Function

    Public Overrides Sub Copy()
        Utilities.CopyToClipboard(Value)
    End Sub

    'function which exports the data in the current display units system
    Public Overrides Function Export(ByVal filename As String) As Boolean
        Dim table As DataTable
        Dim result As Boolean

        ' Any exception leaves result False. The Finally block closes the writer on both the
        ' success and the failure path.
        result = False
        Dim streamWriter As System.IO.StreamWriter = Nothing
        Try
            If Not (Value Is Nothing) Then
                ' The conversion runs on a copy, so the stored table keeps its SI values.
                table = Value.Copy()
                Utilities.ConvertDataTableToDisplayUnits(table)
                ' A bare filename such as "run.txt" becomes DefaultFilepath + "\run.txt"; any name
                ' containing a backslash is used as given.
                If Not (filename.Contains("\")) Then
                    filename = DataStore.DefaultFilepath + "\" + filename
                End If
                streamWriter = New System.IO.StreamWriter(filename)
                If Not (streamWriter Is Nothing) Then
                    Utilities.ExportToFile(table, streamWriter)
                    result = True
                End If
            End If
        Catch ex As Exception

        Finally
            If Not (streamWriter Is Nothing) Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Imports into the existing table in place, so a parameter whose Value is Nothing returns
    ''' False without opening the file. Errors are swallowed and also return False.
    ''' </summary>
    Public Overrides Function Import(ByVal filename As String) As Boolean
        Dim result As Boolean
        Dim table As DataTable
        Dim sr As System.IO.StreamReader

        result = False
        sr = Nothing
        Try
            If Not (Value Is Nothing) Then
                table = Value
                If Not (filename.Contains("\")) Then
                    filename = DataStore.DefaultFilepath + "\" + filename
                End If
                sr = New System.IO.StreamReader(filename)
                If Not (sr Is Nothing) Then
                    Utilities.ImportFromFile(table, sr)
                    result = True
                End If
            End If

        Catch ex As Exception

        Finally
            If Not (sr Is Nothing) Then
                sr.Close()
                sr = Nothing
            End If
        End Try

        Return result
    End Function

End Class
