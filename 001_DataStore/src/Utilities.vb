Option Strict On
Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' Shared helpers that move DataTables and DataSets between tables and text in display units,
''' through files and the clipboard, and that compare them.
''' </summary>
Public Module Utilities

    Public Const sDataChangeEventErrmsg As String = _
        "This call cannot be made in data change event handler"

    ''' <summary>
    ''' The flag is module-level, so one value is shared by the whole program; in this module only
    ''' the property reads or sets it.
    ''' </summary>
    Private mDataChangeEvent As Boolean = False
    Public Property DataChangeEvent() As Boolean
        Get
            Return mDataChangeEvent
        End Get
        Set(ByVal value As Boolean)
            mDataChangeEvent = value
        End Set
    End Property

    Public Sub ExportToFile(ByVal _dataSet As DataSet, _
                            ByVal _stream As System.IO.StreamWriter)

        If (_dataSet Is Nothing) Then Return

        ' make an array of strings for the rows in the 
        ' data set, allocate empty strings to the array
        '
        Dim stringArray As ArrayList = New ArrayList
        Dim dataTable As DataTable
        Dim i As Integer
        Dim n As Integer = 0
        For Each dataTable In _dataSet.Tables
            If (n < dataTable.Rows.Count) Then
                n = dataTable.Rows.Count
            End If
        Next
        ' Two extra lines hold the title and headings. With tables of 3 and 5 rows the array holds
        ' 7 lines, and the shorter table leaves its tail lines unchanged.
        n += 2
        For i = 0 To n - 1
            stringArray.Add(String.Empty)
        Next

        ' copy each table to the array
        '
        Dim table As DataTable
        For i = 0 To _dataSet.Tables.Count - 1
            table = _dataSet.Tables(i)
            ' The earlier tables only append to the shared lines. The last one, given vbCrLf,
            ' makes the private overload write all of them.
            If (i < _dataSet.Tables.Count - 1) Then
                ExportToFile(table, _stream, stringArray, vbTab)
            Else
                ExportToFile(table, _stream, stringArray, vbCrLf)
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Writes one table: a title line, a heading line, then one line per row.
    ''' </summary>
    Public Sub ExportToFile(ByVal _dataTable As DataTable, _
                            ByVal _stream As System.IO.StreamWriter)

        If (_dataTable Is Nothing) Then Return

        ' make an array of strings for the rows in the 
        ' data table, allocate empty strings to the array
        '
        Dim stringArray As ArrayList = New ArrayList
        Dim rows As Integer = _dataTable.Rows.Count + 2
        Dim i As Integer
        For i = 0 To rows - 1
            stringArray.Add(String.Empty)
        Next

        ' copy the table to the array, with a
        ' <cr><lf> terminator for each line
        '
        ExportToFile(_dataTable, _stream, stringArray, vbCrLf)

    End Sub

    ''' <summary>
    ''' Appends _dataTable's title, headings and cells to the strings in _stringArray, which must
    ''' hold at least Rows.Count + 2 entries. Columns within a table are joined by tabs. The
    ''' terminator ends each line of this table unless it is CrLf, which makes the lines be written.
    ''' </summary>
    Private Sub ExportToFile(ByVal _dataTable As DataTable, _
                             ByVal _stream As System.IO.StreamWriter, _
                             ByVal _stringArray As ArrayList, _
                             ByVal _terminator As String)

        ' initialize the first two lines of stringArray
        ' with the title and the column names
        '
        Dim titleString As String = CStr(_stringArray.Item(0))
        Dim headingString As String
        Dim column As Integer
        Dim dataColumn As DataColumn
        Dim str As String
        ' The title is followed by Columns.Count - 1 tabs so that it spans the table's columns,
        ' then by the terminator unless it is CrLf; a three-column table named T gives T plus two
        ' tabs when it is the last table.
        titleString += _dataTable.TableName
        For column = 0 To _dataTable.Columns.Count - 1
            If (column < _dataTable.Columns.Count - 1) Then
                titleString += vbTab
            ElseIf (_terminator <> vbCrLf) Then
                titleString += _terminator
            End If
        Next column
        _stringArray.Item(0) = titleString
        headingString = CStr(_stringArray.Item(1))
        For column = 0 To _dataTable.Columns.Count - 1
            dataColumn = _dataTable.Columns.Item(column)
            headingString += dataColumn.ColumnName
            If (column < _dataTable.Columns.Count - 1) Then
                headingString += vbTab
            ElseIf (_terminator <> vbCrLf) Then
                headingString += _terminator
            End If
        Next column
        _stringArray.Item(1) = headingString

        ' add data to each string in stringArray
        '
        Dim row As Integer
        Dim dataRow As DataRow
        Dim rowString As String
        For row = 0 To _dataTable.Rows.Count - 1
            dataRow = _dataTable.Rows.Item(row)
            rowString = CStr(_stringArray.Item(row + 2))
            For column = 0 To dataRow.ItemArray.Length - 1
                Dim obj As Object = dataRow.Item(column)
                ' A DBNull cell falls to the last branch and contributes an empty field.
                If (obj.GetType Is GetType(String)) Then
                    Dim objString As String = CStr(obj)
                    rowString += objString
                ElseIf (obj.GetType Is GetType(System.Double)) Then
                    Dim objDouble As System.Double = CDbl(obj)
                    ' Doubles are rounded to six decimals, so 1.23456789 is written as 1.234568,
                    ' in the current culture's format.
                    rowString += (Math.Round(objDouble, 6)).ToString
                Else
                    rowString += obj.ToString
                End If
                If (column < dataRow.ItemArray.Length - 1) Then
                    rowString += vbTab
                ElseIf (_terminator <> vbCrLf) Then
                    rowString += _terminator
                End If
            Next column
            _stringArray.Item(row + 2) = rowString
        Next row

        ' write the array to the stream, if the
        ' terminator is <cr><lf>
        '
        If (_terminator = vbCrLf) Then
            Dim i As Integer
            For i = 0 To _stringArray.Count - 1
                str = CStr(_stringArray.Item(i))
                _stream.WriteLine(str)
            Next i
        End If

    End Sub

    ''' <summary>
    ''' Returns the next non-empty line, or Nothing at end of stream or on a read error.
    ''' </summary>
    Private Function ReadLineFromFile(ByVal _stream As System.IO.StreamReader) As String

        Try
            ' At end of stream ReadLine returns Nothing, and Trim then throws; the Catch turns
            ' that, and any read error, into Nothing.
            Dim line As String = _stream.ReadLine().Trim
            Do While line IsNot Nothing
                If line <> String.Empty Then Exit Do
                line = _stream.ReadLine()
            Loop
            Return line
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads a table written as text with tab or comma separators into _siDataTable, converting
    ''' Double columns to SI units. The layout is an optional title line, an optional heading line
    ''' carrying units, then data lines. Empty lines are skipped.
    ''' </summary>
    Public Function ImportFromFile(ByVal _siDataTable As DataTable, _
                                   ByVal _stream As System.IO.StreamReader) As Boolean

        If (_siDataTable Is Nothing) Then Return False

        ' read the title and column headings
        '
        Dim columns As Integer = _siDataTable.Columns.Count
        If (0 >= columns) Then Return False
        Dim readStr As String = ReadLineFromFile(_stream)
        Dim readTokens() As String
        If (readStr IsNot Nothing) Then
            readTokens = readStr.Split((vbTab + ",").ToCharArray)
            If (0 < readTokens.Length) Then
                ' The first line is taken as a title, and skipped, when the table name begins with
                ' its first token. Otherwise it is read again below as a heading or data line.
                If (_siDataTable.TableName.StartsWith(readTokens(0))) Then
                    readStr = ReadLineFromFile(_stream)
                End If
            End If
        End If

        ' read the display units for each column, if available
        '
        Dim siUnits(columns - 1) As UnitsDefinition.Units
        Dim displayUnits(columns - 1) As UnitsDefinition.Units
        Dim parsedUnits As UnitsDefinition.Units
        Dim displayUnitsStr As String
        For column As Integer = 0 To columns - 1
            siUnits(column) = UnitsDefinition.Units.None
            displayUnits(column) = UnitsDefinition.Units.None
        Next column
        If (readStr IsNot Nothing) Then
            readTokens = readStr.Split((vbTab + ",").ToCharArray)
            ' A heading line is considered only when it has at least one token per table column; a
            ' shorter line goes straight to the data checks.
            If (columns <= readTokens.Length) Then
                Dim numColUnits As Integer = 0
                For column As Integer = 0 To columns - 1
                    Dim dataColumn As DataColumn = _siDataTable.Columns.Item(column)
                    Dim heading As String = dataColumn.ColumnName
                    siUnits(column) = UnitsDefinition.HeadingUnits(heading)
                    Dim columnUnitsText() As String = UnitsDefinition.UnitStrings(siUnits(column))
                    If (dataColumn.ExtendedProperties.Contains("AltUnitSet")) Then
                        Dim obj As Object = dataColumn.ExtendedProperties("AltUnitSet")
                        If (obj.GetType.IsSubclassOf(GetType(UnitsSystem.UnitSet))) Then
                            Dim altUnitSet As UnitsSystem.UnitSet = CType(obj, UnitsSystem.UnitSet)
                            columnUnitsText = altUnitSet.UnitsText
                        End If
                    End If
                    ' A token such as "Depth (mm)", whose first word begins the column name, loses
                    ' that word and leaves "(mm)". The name match alone counts toward numColUnits,
                    ' even when no units follow it.
                    displayUnitsStr = readTokens(column).Trim
                    If (displayUnitsStr.Contains(" ")) Then
                        Dim headingStr As String = displayUnitsStr.Substring(0, displayUnitsStr.IndexOf(" "))
                        If (heading.StartsWith(headingStr)) Then
                            numColUnits += 1
                            displayUnitsStr = displayUnitsStr.Substring(headingStr.Length).Trim
                        End If
                    End If
                    ' One opening and one closing bracket of any of the three kinds are removed
                    ' independently, so "(mm)" and "[mm" both give "mm".
                    If ((displayUnitsStr.StartsWith("(")) Or _
                        (displayUnitsStr.StartsWith("{")) Or _
                        (displayUnitsStr.StartsWith("["))) Then
                        displayUnitsStr = displayUnitsStr.Substring(1, displayUnitsStr.Length - 1)
                    End If
                    If ((displayUnitsStr.EndsWith(")")) Or _
                        (displayUnitsStr.EndsWith("}")) Or _
                        (displayUnitsStr.EndsWith("]"))) Then
                        displayUnitsStr = displayUnitsStr.Substring(0, displayUnitsStr.Length - 1)
                    End If
                    parsedUnits = UnitsDefinition.UnitsFromString(displayUnitsStr, columnUnitsText)
                    ' Text is the result for unrecognised text. Such a column stays None and gets
                    ' the current display units below.
                    If (parsedUnits <> UnitsDefinition.Units.Text) Then
                        displayUnits(column) = parsedUnits
                        numColUnits += 1
                    End If
                Next column
                ' When nothing on the line was recognised, it is treated as the first data line
                ' rather than a heading.
                If (0 < numColUnits) Then
                    readStr = ReadLineFromFile(_stream)
                End If
            End If
        End If

        ' test data type in first line of data
        '
        If (readStr IsNot Nothing) Then
            ' Only the first data line is type-checked. A failure here returns False before the
            ' rows are cleared, so a rejected file leaves the table as it was. String columns and
            ' other types are not checked.
            Dim tokens() As String = readStr.Split((vbTab + ",").ToCharArray)
            For i As Integer = 0 To Math.Min(tokens.Length, columns) - 1
                Dim col As DataColumn = _siDataTable.Columns(i)
                If (col.DataType Is GetType(Boolean)) Then
                    Try
                        Dim b As Boolean = Boolean.Parse(tokens(i))
                    Catch ex As Exception
                        Return False
                    End Try
                ElseIf (col.DataType Is GetType(Integer)) Then
                    Try
                        Dim intValue As Integer = Integer.Parse(tokens(i))
                    Catch ex As Exception
                        Return False
                    End Try
                ElseIf (col.DataType Is GetType(Double)) Then
                    Try
                        Dim doubleValue As Double = Double.Parse(tokens(i))
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            Next i
        End If

        ' if any column is missing a unit string, assume that it
        ' is in the current display units
        '
        Dim system_ As UnitsSystem = UnitsSystem.Instance
        ' Columns without units in the file are read in the current display units for their SI
        ' units. AltUnitSet is not consulted here.
        For column As Integer = 0 To columns - 1
            If (displayUnits(column) = UnitsDefinition.Units.None) Then
                displayUnits(column) = system_.DisplayUnits(siUnits(column))
            End If
        Next column

        ' read the data, converting to SI units
        '
        _siDataTable.Rows.Clear()
        Dim readValue As Double
        Dim siResult As Double
        Dim row As Integer = 0
        Dim hasData As Boolean = False
        Do While readStr IsNot Nothing
            Dim dataRow As DataRow = NewDataRow(_siDataTable)
            Dim validRow As Boolean = True
            readTokens = readStr.Trim.Split((vbTab + ",").ToCharArray)
            For column As Integer = 0 To Math.Min(readTokens.Length, columns) - 1
                Dim dataColumn As DataColumn = _siDataTable.Columns.Item(column)
                ' Double cells accept a value followed by unit text through ParseDouble. The value
                ' is converted from the column's display units, whatever that text says.
                If (dataColumn.DataType Is GetType(Double)) Then
                    If (ParseDouble(readTokens(column), readValue)) Then
                        parsedUnits = displayUnits(column)
                        siResult = UnitsDefinition.SiValue(readValue, parsedUnits)
                        dataRow.Item(column) = siResult
                    ElseIf (readTokens(column) = "NaN") Then
                        dataRow.Item(column) = Double.NaN
                    Else
                        ' One bad Double cell drops the whole line, and reading goes on with the
                        ' next line.
                        validRow = False
                        Exit For
                    End If
                ElseIf (dataColumn.DataType Is GetType(String)) Then
                    dataRow.Item(column) = readTokens(column)
                End If
            Next column
            If (validRow) Then
                _siDataTable.Rows.Add(dataRow)
                row += 1
            End If
            readStr = ReadLineFromFile(_stream)
        Loop
        If (0 < row) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Each scalar overload puts the value's text and a trailing CrLf on the clipboard. Passing
    ''' True keeps the data available after the program exits.
    ''' </summary>
    Public Sub CopyToClipboard(ByVal _boolean As Boolean)

        Dim clipString As String = _boolean.ToString + vbCrLf
        Clipboard.SetDataObject(clipString, True)

    End Sub

    Public Sub CopyToClipboard(ByVal _integer As Integer)

        Dim clipString As String = _integer.ToString + vbCrLf
        Clipboard.SetDataObject(clipString, True)

    End Sub

    Public Sub CopyToClipboard(ByVal _single As Single)

        ' Rounded to six decimals, as in the table exports.
        Dim clipString As String = (Math.Round(_single, 6)).ToString + vbCrLf
        Clipboard.SetDataObject(clipString, True)

    End Sub

    Public Sub CopyToClipboard(ByVal _double As Double)

        Dim clipString As String = (Math.Round(_double, 6)).ToString + vbCrLf
        Clipboard.SetDataObject(clipString, True)

    End Sub

    Public Sub CopyToClipboard(ByVal _rectangle As System.Drawing.Rectangle)

        Dim clipString As String = _rectangle.ToString + vbCrLf
        Clipboard.SetDataObject(clipString, True)

    End Sub

    ''' <summary>
    ''' _string must not be Nothing, since calling ToString on it throws.
    ''' </summary>
    Public Sub CopyToClipboard(ByVal _string As String)

        Dim clipString As String = _string.ToString + vbCrLf
        Clipboard.SetDataObject(clipString, True)

    End Sub

    Public Sub CopyToClipboard(ByVal _dateTime As DateTime)

        Dim clipString As String = _dateTime.ToString + vbCrLf
        Clipboard.SetDataObject(clipString, True)

    End Sub

    ''' <summary>
    ''' Copies one line per item holding the item's type name, not its value; a Nothing item gives
    ''' an empty line.
    ''' </summary>
    Public Sub CopyToClipboard(ByVal _arrayList As ArrayList)

        If (_arrayList Is Nothing) Then Return

        ' copy each of the objects in the list to the clipboard
        '
        Dim clipString As String
        Dim str As String = Nothing
        Dim strArray As String = Nothing
        Dim i As Object
        For Each i In _arrayList
            If (i Is Nothing) Then
                str = String.Empty
            Else
                str = i.GetType.ToString
            End If
            ' Concatenating onto Nothing starts from an empty string.
            strArray += str + vbCrLf
        Next
        clipString = strArray
        Clipboard.SetDataObject(clipString, True)

    End Sub

    ''' <summary>
    ''' Puts all tables side by side in the same line layout as the file export. Here each table's
    ''' lines end with its terminator, so tables are separated by a tab and each line ends in CrLf.
    ''' </summary>
    Public Sub CopyToClipboard(ByVal _dataSet As DataSet)

        If (_dataSet Is Nothing) Then Return

        ' make an array of strings for the rows in the 
        ' data set, allocate empty strings to the array
        '
        Dim stringArray As ArrayList = New ArrayList
        Dim dataTable As DataTable
        Dim i As Integer
        Dim n As Integer = 0
        For Each dataTable In _dataSet.Tables
            If (n < dataTable.Rows.Count) Then
                n = dataTable.Rows.Count
            End If
        Next
        n += 2
        For i = 0 To n - 1
            stringArray.Add(String.Empty)
        Next

        ' copy each of the data tables to the array, with
        ' tabs as terminators, except the last
        '
        Dim table As DataTable
        For i = 0 To _dataSet.Tables.Count - 1
            table = _dataSet.Tables(i)
            If (i < _dataSet.Tables.Count - 1) Then
                CopyToClipboard(table, stringArray, vbTab)
            Else
                CopyToClipboard(table, stringArray, vbCrLf)
            End If
        Next i

    End Sub

    Public Sub CopyToClipboard(ByVal _dataTable As DataTable)

        If (_dataTable Is Nothing) Then Return

        ' make an array of strings for the rows in the 
        ' data table, allocate empty strings to the array
        '
        Dim stringArray As ArrayList = New ArrayList
        Dim rows As Integer = _dataTable.Rows.Count + 2
        Dim row As Integer
        For row = 0 To rows - 1
            stringArray.Add(String.Empty)
        Next

        ' copy the table to the array, with
        ' <cr><lf> terminators
        '
        CopyToClipboard(_dataTable, stringArray, vbCrLf)

    End Sub

    ''' <summary>
    ''' Appends _dataTable to the lines in _stringArray, which must hold at least Rows.Count + 2
    ''' entries, and ends each line of this table with _terminator.
    ''' </summary>
    Private Sub CopyToClipboard(ByVal _dataTable As DataTable, _
                                ByVal _stringArray As ArrayList, _
                                ByVal _terminator As String)

        ' initialize the first two lines of stringArray
        ' with the title and the column names
        '
        Dim titleString As String = _dataTable.TableName
        Dim heading As String
        Dim headingString As String
        Dim column As Integer
        Dim dataColumn As DataColumn
        ' The title, plus Columns.Count - 1 tabs, plus the terminator keeps the next table's title
        ' over its own first column. Three columns and a tab terminator give the name followed by
        ' three tabs.
        headingString = CStr(_stringArray.Item(0)) + titleString
        For column = 0 To _dataTable.Columns.Count - 1
            If (column < _dataTable.Columns.Count - 1) Then
                headingString += vbTab
            Else
                headingString += _terminator
            End If
        Next column
        _stringArray.Item(0) = headingString
        titleString = CStr(_stringArray.Item(1))
        For column = 0 To _dataTable.Columns.Count - 1
            dataColumn = _dataTable.Columns.Item(column)
            heading = dataColumn.ColumnName
            If (column < _dataTable.Columns.Count - 1) Then
                titleString += heading + vbTab
            Else
                titleString += heading + _terminator
            End If
        Next column
        _stringArray.Item(1) = titleString

        ' add data to each string in stringArray
        '
        Dim row As Integer
        Dim dataRow As DataRow
        Dim rowString As String
        For row = 0 To _dataTable.Rows.Count - 1
            dataRow = _dataTable.Rows.Item(row)
            rowString = CStr(_stringArray.Item(row + 2))
            For column = 0 To dataRow.ItemArray.Length - 1
                Dim obj As Object = dataRow.Item(column)
                If (obj.GetType Is GetType(String)) Then
                    Dim objString As String = CStr(obj)
                    heading = objString
                ElseIf (obj.GetType Is GetType(System.Double)) Then
                    Dim objDouble As System.Double = CDbl(obj)
                    heading = (Math.Round(objDouble, 6)).ToString
                Else
                    heading = obj.ToString
                End If
                If (column < dataRow.ItemArray.Length - 1) Then
                    rowString += heading + vbTab
                Else
                    rowString += heading + _terminator
                End If
            Next column
            _stringArray.Item(row + 2) = rowString
        Next row

        ' put the array on the clipboard, if the
        ' terminator is <cr><lf>
        '
        If (_terminator = vbCrLf) Then
            ' The lines already end in CrLf, so they are joined directly; the extra CrLf leaves a
            ' blank line at the end.
            Dim clipString As String = Nothing
            For column = 0 To _stringArray.Count - 1
                Dim obj As Object = _stringArray.Item(column)
                If (obj.GetType Is GetType(String)) Then
                    Dim objString As String = CStr(obj)
                    clipString += objString
                End If
            Next
            clipString += vbCrLf
            Clipboard.SetDataObject(clipString, True)
        End If

    End Sub

    ''' <summary>
    ''' Appends the table to _string as text for display. Column 0 is converted to _xUnits and every
    ''' other column to _yUnits. Fields are separated by tabs, and lines end in LF, not CrLf. Every
    ''' cell must convert with CDbl; a DBNull or non-numeric cell throws.
    ''' </summary>
    Public Sub CopyDataTableToString(ByVal _dataTable As DataTable, _
                                     ByRef _string As String, _
                                     ByVal _xUnits As UnitsDefinition.Units, _
                                     ByVal _yUnits As UnitsDefinition.Units)

        ' convert the table name and column names, and copy 
        ' them to the string, using the stored precision
        '
        _string += _dataTable.TableName + vbLf
        For column As Integer = 0 To _dataTable.Columns.Count - 1
            Dim dataColumn As DataColumn = _dataTable.Columns.Item(column)
            Dim heading As String = dataColumn.ColumnName
            If (column = 0) Then
                _string += UnitsDefinition.LabelUnits(heading, _xUnits) + vbTab
            ElseIf (column < _dataTable.Columns.Count - 1) Then
                _string += UnitsDefinition.LabelUnits(heading, _yUnits) + vbTab
            Else
                _string += UnitsDefinition.LabelUnits(heading, _yUnits) + vbLf
            End If
        Next column

        ' convert the data and copy it to the string, using
        ' the stored precision (for SiUnits) and one more digit
        ' (for _displayUnits)
        '
        For Each dataRow As DataRow In _dataTable.Rows
            For column As Integer = 0 To dataRow.ItemArray.Length - 1
                Dim obj As Object = dataRow.ItemArray(column)
                Dim val As Double = CDbl(obj)
                Dim valueStr As String
                If (column = 0) Then
                    val = UnitsDefinition.UnitValue(val, _xUnits)
                    ' Values below 0.1, zero and negatives included, use exponent form, so 0.0123
                    ' shows as 1.23e-02. Other values show two to four decimals: 3.14159 as 3.1416
                    ' and 12.5 as 12.50.
                    If (val < 0.1) Then
                        valueStr = Format(val, "0.00##e+00")
                    Else
                        valueStr = Format(val, "0.00##")
                    End If
                    valueStr += vbTab
                ElseIf (column < _dataTable.Columns.Count - 1) Then
                    val = UnitsDefinition.UnitValue(val, _yUnits)
                    If (val < 0.1) Then
                        valueStr = Format(val, "0.00##e+00")
                    Else
                        valueStr = Format(val, "0.00##")
                    End If
                    valueStr += vbTab
                Else
                    val = UnitsDefinition.UnitValue(val, _yUnits)
                    If (val < 0.1) Then
                        valueStr = Format(val, "0.00##e+00")
                    Else
                        valueStr = Format(val, "0.00##")
                    End If
                    valueStr += vbLf
                End If
                _string += valueStr
            Next column
        Next dataRow

        ' add a linefeed to separate from the next table
        '
        _string += vbLf

    End Sub

    ''' <summary>
    ''' Fills _dataTable from the clipboard, trying CSV first and plain text second. With _doPaste
    ''' False, the chosen reader only checks the clipboard and returns before the table is changed.
    ''' Any exception yields False; if it comes after a reader has cleared the rows, the table keeps
    ''' only the rows added so far.
    ''' </summary>
    Public Function PasteFromClipboard(ByVal _dataTable As DataTable, _
                                       ByVal _doPaste As Boolean) As Boolean

        If (_dataTable Is Nothing) Then Return False

        Dim pasteColumns As Integer = _dataTable.Columns.Count
        If (0 >= pasteColumns) Then Return False

        ' get the clipboard object
        '
        Dim dataObject As IDataObject = Clipboard.GetDataObject
        If (dataObject Is Nothing) Then Return False

        Try
            ' A False from the CSV reader falls through to the text reader rather than ending the
            ' paste.
            If ((dataObject.GetDataPresent(DataFormats.CommaSeparatedValue)) AndAlso _
                (PasteCsvFromClipboard(_dataTable, _doPaste))) Then Return True
            If ((dataObject.GetDataPresent(DataFormats.Text)) AndAlso _
                (PasteTextFromClipboard(_dataTable, _doPaste))) Then Return True
        Catch ex As Exception
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reads comma-separated clipboard data. The first non-empty line after an optional title
    ''' supplies the column units. Every line, that one included, is then read as data, and a line
    ''' is kept when at least one of its cells parses.
    ''' </summary>
    Private Function PasteCsvFromClipboard(ByVal _dataTable As DataTable, _
                                           ByVal _doPaste As Boolean) As Boolean

        ' get the number of columns in <table>
        '
        If (_dataTable Is Nothing) Then Return False
        Dim pasteColumns As Integer = _dataTable.Columns.Count
        Dim activationColumn As Integer = -1
        If (0 >= pasteColumns) Then Return False

        ' get the clipboard object
        '
        Dim dataObject As IDataObject = Clipboard.GetDataObject
        If (dataObject Is Nothing) Then Return False
        If (Not dataObject.GetDataPresent(DataFormats.CommaSeparatedValue)) Then Return False
        ' The CSV format is expected as a MemoryStream; any other type makes CType throw, which
        ' the caller turns into False.
        Dim stream As System.IO.StreamReader = New System.IO.StreamReader(CType(dataObject.GetData(DataFormats.CommaSeparatedValue), System.IO.MemoryStream))

        ' read the table name and column headings, if available.
        '
        Dim line As String = stream.ReadLine
        Dim lineTrimmed As String
        Dim tokens() As String
        Dim pasteTokens As Integer
        ' TrimEnd drops trailing empty cells, so "Depth,,," becomes "Depth".
        lineTrimmed = line.TrimEnd(",".ToCharArray)
        If (lineTrimmed Is Nothing) Then Return False
        If (lineTrimmed = String.Empty) Then Return False
        ' Unlike the text reader, the title must equal the table name exactly.
        If (lineTrimmed = _dataTable.TableName) Then
            lineTrimmed = stream.ReadLine.TrimEnd(",".ToCharArray)
        End If
        tokens = lineTrimmed.Split(",".ToCharArray)
        pasteTokens = tokens.Length
        Do While (0 = pasteTokens)
            lineTrimmed = stream.ReadLine.TrimEnd(",".ToCharArray)
            If (lineTrimmed Is Nothing) Then Return False
            tokens = lineTrimmed.Split(",".ToCharArray)
            pasteTokens = tokens.Length
        Loop
        Dim headings As String = tokens(0)

        ' read the number of tokens on the first non-empty line, and
        ' test whether the heading in each column agrees with the
        ' clipboard object; if not, record the units, if available,
        ' and fill the column heading with the column name, based on 
        ' the units, otherwise assume that the units are the default
        '
        Dim siUnits(pasteTokens - 1) As UnitsDefinition.Units
        Dim displayUnits(pasteTokens - 1) As UnitsDefinition.Units
        Dim parsedUnits As UnitsDefinition.Units
        For column As Integer = 0 To pasteTokens - 1
            displayUnits(column) = UnitsDefinition.Units.None
        Next column
        Do While (lineTrimmed IsNot Nothing)
            If (0 < lineTrimmed.Length) Then
                tokens = lineTrimmed.Split(",".ToCharArray)
                pasteTokens = tokens.Length
                For column As Integer = 0 To pasteTokens - 1
                    Dim dataColumn As DataColumn = _dataTable.Columns.Item(column)
                    Dim heading As String = dataColumn.ColumnName
                    siUnits(column) = UnitsDefinition.HeadingUnits(heading)
                    Dim columnUnitsText() As String = UnitsDefinition.UnitStrings(siUnits(column))
                    If (dataColumn.ExtendedProperties.Contains("AltUnitSet")) Then
                        Dim obj As Object = dataColumn.ExtendedProperties("AltUnitSet")
                        If (obj.GetType.IsSubclassOf(GetType(UnitsSystem.UnitSet))) Then
                            Dim altUnitSet As UnitsSystem.UnitSet = CType(obj, UnitsSystem.UnitSet)
                            columnUnitsText = altUnitSet.UnitsText
                        End If
                    End If
                    ' A column named "a" supplies the activation value that the Kostiakov unit
                    ' kinds need when rows are converted.
                    If (heading = "a") Then
                        activationColumn = column
                    End If
                    If (column < tokens.Length) Then
                        headings = tokens(column)
                        ' Each space-separated word of the heading is tried as units. A word
                        ' recognised as units in general, but not in the column's own unit list,
                        ' rejects the whole paste. Words not recognised at all are ignored.
                        Dim columnTokens() As String = headings.Split(" ".ToCharArray)
                        For Each str As String In columnTokens
                            If ((str.StartsWith("(")) Or (str.StartsWith("{")) Or (str.StartsWith("["))) Then
                                ' The first and last characters are both removed, so "(mm)" gives
                                ' "mm".
                                str = str.Substring(1, str.Length - 2)
                            End If
                            str = str.Trim
                            If (str <> String.Empty) Then
                                parsedUnits = UnitsDefinition.UnitsFromString(str)
                                If (parsedUnits <> UnitsDefinition.Units.Text) Then
                                    parsedUnits = UnitsDefinition.UnitsFromString(str, columnUnitsText)
                                    If (parsedUnits <> UnitsDefinition.Units.Text) Then
                                        displayUnits(column) = parsedUnits
                                    Else
                                        Return False
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next column
                ' Only the first non-empty line is examined for units; the loop only serves to
                ' skip empty lines.
                Exit Do
            End If
            lineTrimmed = stream.ReadLine
        Loop

        ' if _doPaste == False, return True
        '
        If (Not _doPaste) Then Return True

        ' if any column is missing a unit string, use the current
        ' display units for that column 
        '
        Dim system_ As UnitsSystem = UnitsSystem.Instance
        For column As Integer = 0 To pasteTokens - 1
            If (displayUnits(column) = UnitsDefinition.Units.None) Then
                ' Fallback units come from the current display units, and an AltUnitSet on the
                ' column overrides them.
                displayUnits(column) = system_.DisplayUnits(siUnits(column))
                Dim dataColumn As DataColumn = _dataTable.Columns(column)
                If (dataColumn.ExtendedProperties.Contains("AltUnitSet")) Then
                    Dim obj As Object = dataColumn.ExtendedProperties("AltUnitSet")
                    If (obj.GetType.IsSubclassOf(GetType(UnitsSystem.UnitSet))) Then
                        Dim altUnitSet As UnitsSystem.UnitSet = CType(obj, UnitsSystem.UnitSet)
                        displayUnits(column) = altUnitSet.DisplayUnits
                    End If
                End If
            End If
        Next column

        ' read the clipboard, converting to SI units
        '
        _dataTable.Rows.Clear()
        Dim pasteValue As Double
        Dim siResult As Double
        Dim rows As Integer = 1
        Dim hasData As Boolean = False
        ' Reading restarts at the heading line itself. Its word cells fail to parse, and it is
        ' kept only if one of its cells holds a number.
        tokens = lineTrimmed.Split(",".ToCharArray)
        pasteTokens = tokens.Length
        Do While (0 = pasteTokens)
            lineTrimmed = stream.ReadLine.TrimEnd(",".ToCharArray)
            If (lineTrimmed Is Nothing) Then Return False
            tokens = lineTrimmed.Split(",".ToCharArray)
            pasteTokens = tokens.Length
        Loop
        Do While lineTrimmed IsNot Nothing

            ' create a new data row for the table
            '
            If (0 < lineTrimmed.Length) Then
                tokens = lineTrimmed.Split(",".ToCharArray)
                Dim dataRow As DataRow = NewDataRow(_dataTable)
                ' A row is kept when any cell parses. Cells that do not parse are stored as 0, and
                ' tokens past pasteTokens are not read.
                Dim validRow As Boolean = False

                ' copy each token to the clipboard copy of the data table
                ' after converting it to SI units, as appropriate
                '
                For column As Integer = 0 To pasteTokens - 1
                    If (column < tokens.Length) Then
                        headings = tokens(column)
                        If (ParseDouble(headings, pasteValue)) Then
                            Select Case (displayUnits(column))
                                ' These unit kinds are converted with the row's activation value,
                                ' read raw from the "a" column in pasted units. With no such
                                ' column, or an unparsable cell there, the value used is 0.
                                Case UnitsDefinition.Units.KostiakovLow, UnitsDefinition.Units.MillimetersPerHour_A, UnitsDefinition.Units.InchesPerHour_A
                                    Dim activationValue As Double = 0
                                    If (0 <= activationColumn) Then
                                        headings = tokens(activationColumn)
                                        ParseDouble(headings, activationValue)
                                    End If
                                    siResult = UnitsDefinition.SiKostiakovK(pasteValue, activationValue, displayUnits(column))
                                Case Else
                                    siResult = UnitsDefinition.SiValue(pasteValue, displayUnits(column))
                            End Select
                            dataRow.Item(column) = siResult
                            validRow = True
                        Else
                            dataRow.Item(column) = CDbl(0)
                        End If
                    End If
                Next column

                ' add the new row to the table, if it is valid
                '
                If (validRow) Then
                    _dataTable.Rows.Add(dataRow)
                    rows += 1
                End If
            End If
            lineTrimmed = stream.ReadLine
        Loop
        If (0 < rows) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Reads tab- or comma-separated clipboard text. The layout is an optional title, an optional
    ''' heading with units, then data. The first data line is type-checked before anything changes.
    ''' Every line is then tried as data, and a line is kept when it has a field for each column
    ''' and all its Double cells parse.
    ''' </summary>
    Private Function PasteTextFromClipboard(ByVal _dataTable As DataTable, _
                                            ByVal _doPaste As Boolean) As Boolean

        ' get the number of columns in <table>
        '
        If (_dataTable Is Nothing) Then Return False
        Dim pasteColumns As Integer = _dataTable.Columns.Count
        Dim activationColumn As Integer = -1
        If (0 >= pasteColumns) Then Return False

        ' get the clipboard object
        '
        Dim dataObject As IDataObject = Clipboard.GetDataObject
        If (dataObject Is Nothing) Then Return False
        If (Not dataObject.GetDataPresent(DataFormats.Text)) Then Return False

        Dim text As String = dataObject.GetData(DataFormats.Text).ToString.Trim
        If (text = String.Empty) Then Return False
        Dim lines As Integer = 0
        ' Line ends are reduced to CR, and one empty line between two lines is removed. Text with
        ' bare LF line ends stays one piece and is rejected below.
        text = text.Replace(vbCrLf, vbCr)
        text = text.Replace(vbCr + vbCr, vbCr)
        ' Split stops at 1000 pieces, so everything after the 999th line break stays in the last
        ' piece.
        Dim textLines() As String = text.Split(vbCr.ToCharArray, 1000)
        If (textLines.Length < 2) Then Return False

        ' read the table name and column headings, if available.
        '
        Dim headings() As String = textLines(lines).Trim.Split((vbTab + ",").ToCharArray)
        If (0 < headings.Length) Then
            ' The first line is skipped as a title when the table name begins with its first
            ' token, or when its token count differs from the column count.
            If (_dataTable.TableName.StartsWith(headings(0))) Then
                lines += 1
            ElseIf (pasteColumns <> headings.Length) Then
                lines += 1
            End If
        End If
        headings = textLines(lines).Trim.Split((vbTab + ",").ToCharArray)

        ' test whether the heading in each column agrees with the
        ' clipboard object; if not, record the units, if available,
        ' and fill the column heading with the column name, based on 
        ' the units, otherwise assume that the units are the default
        '
        Dim siUnits(pasteColumns - 1) As UnitsDefinition.Units
        Dim displayUnits(pasteColumns - 1) As UnitsDefinition.Units
        Dim parsedUnits As UnitsDefinition.Units
        For column As Integer = 0 To pasteColumns - 1
            siUnits(column) = UnitsDefinition.Units.None
            displayUnits(column) = UnitsDefinition.Units.None
        Next column
        ' The heading is parsed as in ImportFromFile. The line is skipped when any first word
        ' matched a column name, or when any units were recognised.
        If (pasteColumns <= headings.Length) Then
            Dim numColUnits As Integer = 0
            For column As Integer = 0 To pasteColumns - 1
                Dim dataColumn As DataColumn = _dataTable.Columns.Item(column)
                Dim heading As String = dataColumn.ColumnName
                siUnits(column) = UnitsDefinition.HeadingUnits(heading)
                Dim columnUnitsText() As String = UnitsDefinition.UnitStrings(siUnits(column))
                If (dataColumn.ExtendedProperties.Contains("AltUnitSet")) Then
                    Dim obj As Object = dataColumn.ExtendedProperties("AltUnitSet")
                    If (obj.GetType.IsSubclassOf(GetType(UnitsSystem.UnitSet))) Then
                        Dim altUnitSet As UnitsSystem.UnitSet = CType(obj, UnitsSystem.UnitSet)
                        columnUnitsText = altUnitSet.UnitsText
                    End If
                End If
                If (heading = "a") Then
                    activationColumn = column
                End If
                Dim headingString As String = headings(column).Trim
                If (headingString.Contains(" ")) Then
                    Dim headingStr As String = headingString.Substring(0, headingString.IndexOf(" "))
                    If (heading.StartsWith(headingStr)) Then
                        numColUnits += 1
                        headingString = headingString.Substring(headingStr.Length).Trim
                    End If
                End If
                If ((headingString.StartsWith("(")) Or _
                    (headingString.StartsWith("{")) Or _
                    (headingString.StartsWith("["))) Then
                    headingString = headingString.Substring(1, headingString.Length - 1)
                End If
                If ((headingString.EndsWith(")")) Or _
                    (headingString.EndsWith("}")) Or _
                    (headingString.EndsWith("]"))) Then
                    headingString = headingString.Substring(0, headingString.Length - 1)
                End If
                parsedUnits = UnitsDefinition.UnitsFromString(headingString, columnUnitsText)
                If (parsedUnits <> UnitsDefinition.Units.Text) Then
                    displayUnits(column) = parsedUnits
                    numColUnits += 1
                End If
            Next column
            If (0 < numColUnits) Then
                lines += 1
            End If
        End If
        ' headings now holds the first data line, used only for the type check below.
        headings = textLines(lines).Trim.Split((vbTab + ",").ToCharArray)

        ' in the first line of data, test the type of data in each column
        '
        For column As Integer = 0 To pasteColumns - 1
            Dim dataColumn As DataColumn = _dataTable.Columns.Item(column)
            If (dataColumn.DataType Is GetType(Boolean)) Then
                Try
                    Dim b As Boolean = Boolean.Parse(headings(column))
                Catch ex As Exception
                    Return False
                End Try
            ElseIf (dataColumn.DataType Is GetType(Integer)) Then
                Try
                    Dim intValue As Integer = Integer.Parse(headings(column))
                Catch ex As Exception
                    Return False
                End Try
            ElseIf (dataColumn.DataType Is GetType(Double)) Then
                Try
                    Dim doubleValue As Double = Double.Parse(headings(column))
                Catch ex As Exception
                    Return False
                End Try
            End If
        Next column

        ' if _doPaste == False, return True
        '
        If (Not _doPaste) Then Return True

        ' if any column is missing a unit string, use the current
        ' display units
        '
        Dim system_ As UnitsSystem = UnitsSystem.Instance
        For column As Integer = 0 To pasteColumns - 1
            If (displayUnits(column) = UnitsDefinition.Units.None) Then
                displayUnits(column) = system_.DisplayUnits(siUnits(column))
                Dim dataColumn As DataColumn = _dataTable.Columns(column)
                If (dataColumn.ExtendedProperties.Contains("AltUnitSet")) Then
                    Dim obj As Object = dataColumn.ExtendedProperties("AltUnitSet")
                    If (obj.GetType.IsSubclassOf(GetType(UnitsSystem.UnitSet))) Then
                        Dim altUnitSet As UnitsSystem.UnitSet = CType(obj, UnitsSystem.UnitSet)
                        displayUnits(column) = altUnitSet.DisplayUnits
                    End If
                End If
            End If
        Next column

        ' read the data, converting to SI units
        '
        lines = 0
        _dataTable.Rows.Clear()
        Dim pasteValue As Double
        Dim siResult As Double
        Dim rows As Integer = 1
        Dim hasData As Boolean = False
        ' Every line, title and heading included, is tried as data. A line is dropped when it has
        ' fewer fields than the table has columns, or when a Double cell fails to parse.
        For Each textLine As String In textLines

            ' create a new data row for the table
            '
            headings = textLine.Trim.Split((vbTab + ",").ToCharArray)
            If (headings.Length < pasteColumns) Then Continue For
            Dim dataRow As DataRow = NewDataRow(_dataTable)
            ' Unlike the CSV reader, one unparsable Double cell drops the row.
            Dim validRow As Boolean = True

            ' copy each token to the clipboard copy of the data table
            ' after converting it to SI units, as appropriate
            '
            For column As Integer = 0 To pasteColumns - 1
                Dim dataColumn As DataColumn = _dataTable.Columns.Item(column)
                If (dataColumn.DataType Is GetType(Double)) Then
                    Dim heading As String = headings(column)
                    If (ParseDouble(heading, pasteValue)) Then
                        Select Case (displayUnits(column))
                            ' These unit kinds use the row's activation value, read raw from the
                            ' "a" column in pasted units; without that column, or on a parse
                            ' failure, 0 is used.
                            Case UnitsDefinition.Units.KostiakovLow, UnitsDefinition.Units.MillimetersPerHour_A, UnitsDefinition.Units.InchesPerHour_A
                                Dim activationValue As Double = 0
                                If (0 <= activationColumn) Then
                                    heading = headings(activationColumn)
                                    ParseDouble(heading, activationValue)
                                End If
                                siResult = UnitsDefinition.SiKostiakovK(pasteValue, activationValue, displayUnits(column))
                            Case Else
                                siResult = UnitsDefinition.SiValue(pasteValue, displayUnits(column))
                        End Select
                        dataRow.Item(column) = siResult
                    Else
                        validRow = False
                        Exit For
                    End If
                ElseIf (dataColumn.DataType Is GetType(String)) Then
                    dataRow.Item(column) = headings(column)
                End If
            Next column

            ' add the new row to the table, if it is valid
            '
            If (validRow) Then
                _dataTable.Rows.Add(dataRow)
                rows += 1
            End If
        Next
        If (0 < rows) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Trims token and removes one double quote from each end, in place, so "abc" with its quotes
    ''' becomes abc. An empty result reports NotEnoughTokens. token must not be Nothing.
    ''' </summary>
    Public Function ParseParameter(ByRef token As String) As Globals.ParseError

        token = token.Trim()
        Dim result As Globals.ParseError = Globals.ParseError.ParseOK
        If ((0 < token.Length) AndAlso (token(0) = """")) Then
            token = token.Substring(1)
        End If
        If ((0 < token.Length) AndAlso (token(token.Length - 1) = """")) Then
            token = token.Substring(0, token.Length - 1)
        End If
        If (0 = token.Length) Then result = Globals.ParseError.NotEnoughTokens
        Return result

    End Function

    Public Function ParseDouble(ByVal _string As String, _
                                ByRef _double As Double) As Boolean

        ' returns True and returns the double
        '
        If (_string Is Nothing) Then Return False
        If (_string = String.Empty) Then Return False
        _string = _string.Trim

        ' if there is a space in the string, assume that
        ' it separates the value from the units, take the
        ' string before the last space, and trim it; the 
        ' number is the string after the last space, 
        ' otherwise assume that the string is a number
        '
        Dim spaceIndex As Integer = _string.LastIndexOf(" ")
        Dim numberString As String = String.Empty
        ' With a space, the last word is taken as units and dropped, and the number is the word
        ' before it. "Depth 12.5 mm" gives 12.5, and so does "12.5 mm". A spaced string without
        ' units, such as "Depth 12.5", leaves "Depth" and fails to parse.
        If (0 < spaceIndex) Then
            _string = _string.Substring(0, spaceIndex).Trim
            spaceIndex = _string.Trim.LastIndexOf(" ")
            If (0 < spaceIndex) Then
                numberString = _string.Substring(spaceIndex + 1).Trim
            Else
                numberString = _string.Trim
            End If

            ' if the string doesn't have a space, assume that the
            ' units were meant, if any, and strip them off
            '
        Else
            ' Without a space, a string that starts with a digit or a point loses the longest unit
            ' text from UnitsText that it ends with, matched without regard to case. If both "m"
            ' and "mm" were listed, "12.5mm" would lose "mm" rather than "m".
            If ((Char.IsDigit(_string(0))) Or (_string(0) = ".")) Then
                Dim maxUnits As String = String.Empty
                For Each unitText As String In UnitsDefinition.UnitsText
                    If ((0 < unitText.Length) AndAlso _
                        (_string.EndsWith(unitText, True, Nothing)) AndAlso _
                        (maxUnits.Length < unitText.Length)) Then
                        maxUnits = unitText
                    End If
                Next
                If (maxUnits <> String.Empty) Then
                    _string = _string.Substring(0, _string.Length - maxUnits.Length)
                End If
            End If
            ' Whatever remains is cut after its last digit, which also drops unit text the list
            ' did not match. "-3mm" keeps -3, because a leading sign skips the list lookup but not
            ' this cut. A string with no digit leaves numberString empty, and the parse fails.
            For chr As Integer = _string.Length - 1 To 0 Step -1
                If (Char.IsDigit(_string, chr)) Then
                    numberString = _string.Substring(0, chr + 1).Trim
                    Exit For
                End If
            Next chr
        End If

        ' convert the remaining number string to a double:
        '
        Try
            ' Double.Parse follows the current culture's number format. On failure, _double keeps
            ' the value it had on entry.
            _double = Double.Parse(numberString)
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Returns the unit text of a value string, or an empty string when none is found.
    ''' </summary>
    Public Function ParseUnits(ByVal _string As String) As String

        Dim unitString As String = String.Empty

        ' if there is no space in the string, this must be a value followed
        ' by units, and the units are the part of the string starting with
        ' the first character that is not a digit
        '
        If (_string Is Nothing) Then
            Return unitString
        ElseIf (_string = String.Empty) Then
            Return unitString
        End If
        _string = _string.Trim
        ' A string starting with a digit or a point returns the longest unit text from UnitsText
        ' that it ends with, ignoring case.
        If ((Char.IsDigit(_string(0))) Or (_string(0) = ".")) Then
            Dim maxUnits As String = String.Empty
            For Each unitString In UnitsDefinition.UnitsText
                If ((0 < unitString.Length) AndAlso _
                    (_string.EndsWith(unitString, True, Nothing)) AndAlso _
                    (maxUnits.Length < unitString.Length)) Then
                    maxUnits = unitString
                End If
            Next
            If (maxUnits <> String.Empty) Then
                Return maxUnits
            End If
        End If

        ' if the string has a space and no digits, assume that the
        ' units were meant; take the string after the last space, 
        ' trim it and remove the parentheses, if any; if there is
        ' nothing but a space and perhaps parentheses, assume that
        ' the string doesn't contain units text
        '
        Dim spaceIndex As Integer = _string.Trim.LastIndexOf(" ")
        ' With a space, the last word is the units, with one pair of round brackets removed, so
        ' "12.5 (mm)" gives "mm". Braces and square brackets are kept.
        If (0 < spaceIndex) Then
            unitString = _string.Substring(spaceIndex).Trim
            If (0 < unitString.Length) Then
                If ((unitString.Substring(0, 1) = "(") And (unitString.Substring(unitString.Length - 1, 1) = ")")) Then
                    unitString = unitString.Substring(1, unitString.Length - 2)
                End If
            End If
        Else
            ' Without a space, the units are whatever follows the last digit, so "-3mm" gives
            ' "mm". A string ending in a digit gives an empty string.
            For chr As Integer = _string.Length - 1 To 0 Step -1
                If (Char.IsDigit(_string, chr)) Then
                    If (chr = _string.Length - 1) Then
                        Return String.Empty
                    Else
                        unitString = _string.Substring(chr + 1)
                    End If
                    Return unitString
                End If
            Next chr
        End If

        Return unitString

    End Function

    ''' <summary>
    ''' Returns the value in SI units when unit text is present. Without unit text, the number is
    ''' returned as written and _units is None.
    ''' </summary>
    Public Function ParseValueWithUnits(ByVal _string As String, _
                        ByRef _double As Double, _
                        ByRef _units As UnitsDefinition.Units) As Boolean

        Dim strUnits As String = ParseUnits(_string)
        If (strUnits = String.Empty) Then
            _units = UnitsDefinition.Units.None
            If (ParseDouble(_string, _double)) Then
                Return True
            End If
        Else
            _units = UnitsDefinition.UnitsFromString(strUnits)
            If (ParseDouble(_string, _double)) Then
                _double = UnitsDefinition.SiValue(_double, _units)
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Accepts only m and ft, so 10 ft gives 3.048 m. For other units the result is False, but
    ''' _double already holds the unconverted number; the same holds for the Parse functions below.
    ''' </summary>
    Public Function ParseLength(ByVal _string As String, _
                                ByRef _double As Double) As Boolean

        ' return True and return the _double in meters, if it
        ' can be parsed
        Dim unitString As String = ParseUnits(_string)
        If (ParseDouble(_string, _double)) Then
            Select Case (unitString)
                Case ("m"), ("M")
                Case ("ft"), ("Ft"), ("FT")
                    _double = (_double / 3.280839895013123)
                Case Else
                    Return False
            End Select
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Converts mm or in to meters, so 1 in gives 0.0254 m.
    ''' </summary>
    Public Function ParseDepth(ByVal _string As String, _
                               ByRef _double As Double) As Boolean

        ' return True and return the _double in meters, if it
        ' can be parsed
        Dim unitString As String = ParseUnits(_string)
        If (ParseDouble(_string, _double)) Then
            Select Case (unitString)
                Case ("mm"), ("Mm"), ("MM")
                    _double = (_double / 1000.0)
                Case ("in"), ("In"), ("IN")
                    _double = (_double / 39.37007874015748)
                Case Else
                    Return False
            End Select
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Only lower-case "microns" is accepted; 50 microns gives 5e-5 m.
    ''' </summary>
    Public Function ParseParticle(ByVal _string As String, _
                                  ByRef _double As Double) As Boolean

        ' return True and return the _double in meters, if it
        ' can be parsed
        Dim unitString As String = ParseUnits(_string)
        If (ParseDouble(_string, _double)) Then
            Select Case (unitString)
                Case ("microns")
                    _double = (_double / 1000000.0)
                Case Else
                    Return False
            End Select
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Converts to seconds, so 2 min gives 120 s and 1.5 hr gives 5400 s.
    ''' </summary>
    Public Function ParseTime(ByVal _string As String, _
                              ByRef _double As Double) As Boolean

        ' return True and return the _double in seconds, if it
        ' can be parsed
        Dim unitString As String = ParseUnits(_string)
        If (ParseDouble(_string, _double)) Then
            Select Case (unitString)
                Case ("s"), ("S"), ("sec"), ("Sec"), ("SEC")
                Case ("min"), ("Min"), ("MIN")
                    _double = (_double * 60.0)
                Case ("hr"), ("Hr"), ("HR")
                    _double = (_double * 3600.0)
                Case Else
                    Return False
            End Select
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Converts to cubic meters per second: 60 lpm gives 0.001, 1 cfs about 0.02832, and 1 gpm
    ''' about 6.309e-5, using 264.172 US gallons per cubic meter. The slash forms are matched in
    ''' lower case only.
    ''' </summary>
    Public Function ParseFlowRate(ByVal _string As String, _
                                  ByRef _double As Double) As Boolean

        ' return True and return the _double in cubic meters per second, 
        ' if it can be parsed
        Dim unitString As String = ParseUnits(_string)
        If (ParseDouble(_string, _double)) Then
            Select Case (unitString)
                Case ("cms"), ("Cms"), ("CMS")
                Case ("lps"), ("Lps"), ("LPS"), ("l/s")
                    _double = (_double / 1000.0)
                Case ("lpm"), ("Lpm"), ("LPM"), ("l/m")
                    _double = (_double / 1000.0) / (60.0)
                Case ("cfs"), ("Cfs"), ("CFS")
                    _double = (_double / 35.31466672148858)
                Case ("gpm"), ("Gpm"), ("GPM"), ("g/m")
                    _double = (_double / 264.1720651989337) / (60.0)
                Case Else
                    Return False
            End Select
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Converts fps to meters per second, so 1 fps gives 0.3048.
    ''' </summary>
    Public Function ParseVelocity(ByVal _string As String, _
                                  ByRef _double As Double) As Boolean

        ' return True and _double in meters per second, if it
        ' can be parsed
        Dim unitString As String = ParseUnits(_string)
        If (ParseDouble(_string, _double)) Then
            Select Case (unitString)
                Case ("mps"), ("Mps"), ("MPS"), ("m/s")
                Case ("fps"), ("Fps"), ("FPS"), ("f/s")
                    _double = _double / 3.280839895013123
                Case Else
                    Return False
            End Select
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' A table with three or more columns becomes one two-column table per column after the first.
    ''' Each new table pairs column 0 with that column, is named after it, and holds copies of the
    ''' cell values. A table with one or two columns is added itself, not copied. It must then not
    ''' already belong to another DataSet, or ADO.NET throws.
    ''' </summary>
    Public Function ConvertDataTableToDataSet(ByVal _dataTable As DataTable) As DataSet

        Dim dataSet As DataSet = New DataSet(_dataTable.TableName)

        ' if the data table has three or more columns, make one data
        ' table for each column to the right of the first, with the
        ' name of the data table set to the column name and the name
        ' of each column in the data table set to the name of the first
        ' column in the original data table or to the column name for
        ' the new table; if the data table is a function table, just
        ' add it
        '
        If (2 < _dataTable.Columns.Count) Then
            For i As Integer = 1 To _dataTable.Columns.Count - 1
                Dim newTable As DataTable = New DataTable(_dataTable.Columns(i).ColumnName)
                newTable.Columns.Add(_dataTable.Columns(0).ColumnName, _dataTable.Columns(0).DataType)
                newTable.Columns.Add(_dataTable.Columns(i).ColumnName, _dataTable.Columns(i).DataType)
                For j As Integer = 0 To _dataTable.Rows.Count - 1
                    Dim newRow As DataRow = newTable.NewRow
                    newRow(0) = _dataTable.Rows(j)(0)
                    newRow(1) = _dataTable.Rows(j)(i)
                    newTable.Rows.Add(newRow)
                Next j
                dataSet.Tables.Add(newTable)
            Next i
        Else
            dataSet.Tables.Add(_dataTable)
        End If

        Return dataSet

    End Function

    Public Sub ConvertDataSetToDisplayUnits(ByVal _dataSet As DataSet)

        If (_dataSet IsNot Nothing) Then
            Dim dataTable As DataTable
            For Each dataTable In _dataSet.Tables
                ConvertDataTableToDisplayUnits(dataTable)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Converts Double columns in place from SI to display units and renames them. A title ending
    ''' in a value with units is rewritten in display units.
    ''' </summary>
    Public Sub ConvertDataTableToDisplayUnits(ByVal _dataTable As DataTable)

        If (_dataTable IsNot Nothing) Then

            ' if the title is a function title, convert the data table name to
            ' display units, using the display units text for <x> and <y>, as appropriate.
            '
            Dim tableTitle As String = _dataTable.TableName.Trim
            Dim xUnits As UnitsDefinition.Units = UnitsDefinition.UnitsFromString(ParseUnits(tableTitle))
            Dim xValue As Double = 0
            Dim xString As String = Nothing
            Dim yValue As Double = 0
            ' Only these unit kinds are recognised in the title here; ConvertDataTableToSiUnits
            ' accepts more.
            Select Case (xUnits)
                Case (UnitsDefinition.Units.TimeLow)
                    If (ParseTime(tableTitle, xValue)) Then
                        xString = UnitsDefinition.TimeString(xValue, 0)
                    End If
                Case (UnitsDefinition.Units.LengthLow)
                    If (ParseLength(tableTitle, xValue)) Then
                        xString = UnitsDefinition.LengthString(xValue, 0)
                    End If
                Case (UnitsDefinition.Units.DepthLow)
                    If (ParseDepth(tableTitle, xValue)) Then
                        xString = UnitsDefinition.DepthString(xValue, 0)
                    End If
                Case (UnitsDefinition.Units.FlowRateLow)
                    If (ParseFlowRate(tableTitle, xValue)) Then
                        xString = UnitsDefinition.FlowRateString(xValue, 0)
                    End If
            End Select
            If (xString IsNot Nothing) Then
                ' The two cuts drop the last two words, the value and its units, so "Depth at 120
                ' <units>" becomes "Depth at". The formatted value is then appended.
                tableTitle = tableTitle.Substring(0, tableTitle.LastIndexOf(" ") + 1).Trim
                tableTitle = tableTitle.Substring(0, tableTitle.LastIndexOf(" ") + 1).Trim
                tableTitle += " " + xString
            End If
            _dataTable.TableName = tableTitle
            For Each c As DataColumn In _dataTable.Columns
                If (c.DataType Is GetType(Double)) Then

                    ' set the column name according to the column display units
                    '
                    Dim heading As String = c.ColumnName
                    c.ColumnName = UnitsDefinition.DataColumnUnitHeading(c)

                    ' siUnits are the units given by the column name; displayUnits
                    ' are the display units of the column
                    '
                    Dim siUnits As UnitsDefinition.Units = UnitsDefinition.HeadingUnits(heading)
                    Dim displayUnits As UnitsDefinition.Units = DataColumnDisplayUnits(c)

                    ' convert the column values
                    '
                    For Each dataRow As DataRow In _dataTable.Rows
                        Dim value As Double = 0
                        ' Cells that are not Double, such as DBNull, are written back as the
                        ' converted 0.
                        If (dataRow(c).GetType Is GetType(Double)) Then
                            value = CDbl(dataRow(c))
                        End If
                        Select Case (siUnits)
                            Case (UnitsDefinition.Units.KostiakovLow)
                                ' The Kostiakov kind needs the row's "a" column, which must exist
                                ' and hold a number.
                                Dim k As Double = CDbl(dataRow.Item("a"))
                                yValue = UnitsDefinition.UnitKostiakovK(value, k, displayUnits)
                            Case Else
                                yValue = UnitsDefinition.UnitValue(value, displayUnits)
                        End Select
                        dataRow(c) = yValue
                    Next
                End If
            Next c
        End If

    End Sub

    Public Sub ConvertDataSetToSiUnits(ByVal _dataSet As DataSet)

        If (_dataSet IsNot Nothing) Then
            Dim dataTable As DataTable
            For Each dataTable In _dataSet.Tables
                ConvertDataTableToSiUnits(dataTable)
            Next
        End If

    End Sub

    Public Sub ConvertDataTableToSiUnits(ByVal _dataTable As DataTable)

        If (_dataTable Is Nothing) Then Return

        ' if the title is a function title, convert the _dataTable name to SI
        ' units using the SI units text for <x> and <y>, as appropriate.
        '
        Dim tableTitle As String = _dataTable.TableName.Trim
        Dim xUnits As UnitsDefinition.Units = UnitsDefinition.UnitsFromString(ParseUnits(tableTitle))
        Dim xSi As UnitsDefinition.Units = UnitsDefinition.Units.None
        Dim xValue As Double = 0
        Select Case (xUnits)
            ' Both SI and display unit kinds are accepted in the title. The value is parsed to SI
            ' and rewritten with the SI units text.
            Case UnitsDefinition.Units.TimeLow, UnitsDefinition.Units.SystemTimeLow, UnitsDefinition.Units.Hours
                If (ParseTime(tableTitle, xValue)) Then
                    xSi = UnitsDefinition.Units.TimeLow
                End If
            Case UnitsDefinition.Units.LengthLow, UnitsDefinition.Units.Feet
                If (ParseLength(tableTitle, xValue)) Then
                    xSi = UnitsDefinition.Units.LengthLow
                End If
            Case UnitsDefinition.Units.DepthLow, UnitsDefinition.Units.Centimeters, UnitsDefinition.Units.Inches
                If (ParseDepth(tableTitle, xValue)) Then
                    xSi = UnitsDefinition.Units.DepthLow
                End If
            Case UnitsDefinition.Units.ParticleLow
                If (ParseParticle(tableTitle, xValue)) Then
                    xSi = UnitsDefinition.Units.ParticleLow
                End If
            Case UnitsDefinition.Units.FlowRateLow, UnitsDefinition.Units.Lps, UnitsDefinition.Units.Lpm, _
                 UnitsDefinition.Units.FlowRateEnglishLow, UnitsDefinition.Units.Gpm
                If (ParseFlowRate(tableTitle, xValue)) Then
                    xSi = UnitsDefinition.Units.FlowRateLow
                End If
        End Select
        If (xSi <> UnitsDefinition.Units.None) Then
            tableTitle = tableTitle.Substring(0, tableTitle.LastIndexOf(" ") + 1).Trim
            tableTitle = tableTitle.Substring(0, tableTitle.LastIndexOf(" ") + 1).Trim
            tableTitle += " " + UnitsDefinition.UnitTextWithUnits(xValue, xSi, 0)
        End If
        _dataTable.TableName = tableTitle
        For Each dataColumn As DataColumn In _dataTable.Columns
            If (dataColumn.DataType Is GetType(Double)) Then
                Dim heading As String = dataColumn.ColumnName
                Dim newHeading As String = UnitsDefinition.SiHeading(heading)
                ' An AltUnitSet subclass supplies the SI heading in place of the default.
                If (dataColumn.ExtendedProperties.Contains("AltUnitSet")) Then
                    Dim obj As Object = dataColumn.ExtendedProperties("AltUnitSet")
                    If (obj.GetType.IsSubclassOf(GetType(UnitsSystem.UnitSet))) Then
                        Dim altUnitSet As UnitsSystem.UnitSet = CType(obj, UnitsSystem.UnitSet)
                        newHeading = altUnitSet.SiHeading(heading)
                    End If
                End If
                dataColumn.ColumnName = newHeading
                ' Units are looked up from the heading as it was before renaming.
                Dim siUnits As UnitsDefinition.Units = UnitsDefinition.HeadingUnits(heading)
                For Each dataRow As DataRow In _dataTable.Rows
                    Dim value As Double = 0
                    If (dataRow(dataColumn).GetType Is GetType(Double)) Then
                        value = CDbl(dataRow(dataColumn))
                    End If
                    Select Case (siUnits)
                        Case UnitsDefinition.Units.MillimetersPerHour_A, UnitsDefinition.Units.InchesPerHour_A
                            Dim k As Double = CDbl(dataRow.Item("a"))
                            xValue = UnitsDefinition.SiKostiakovK(value, k, siUnits)
                        Case Else
                            xValue = UnitsDefinition.SiValue(value, siUnits)
                    End Select
                    dataRow(dataColumn) = xValue
                Next
            End If
        Next

    End Sub

    Public Function DataTableHasData(ByVal _dataTable As DataTable) As Boolean

        ' return True if <dataTable> is non-null and has more than one row
        '
        Dim result As Boolean = False
        If (_dataTable Is Nothing) Then Return False
        ' A single-row table counts as having no data, which also empties the result of
        ' GetDataColumn.
        If (1 < _dataTable.Rows.Count) Then result = True
        Return result

    End Function

    Public Function DataSetHasData(ByVal _dataSet As DataSet) As Boolean

        ' return True if <dataSet> is non-null and has more than zero tables
        '
        Dim result As Boolean = False
        If (_dataSet Is Nothing) Then Return False
        If (0 < _dataSet.Tables.Count) Then result = True
        Return result

    End Function

    Public Function DataColumnIsDouble(ByVal _dataTable As DataTable, ByVal _col As String) As Boolean

        ' if <_dataTable> is non-null, True is returned only if
        ' <col> is in <_dataTable> and it is a double or a string
        '
        Dim result As Boolean = False
        If (_dataTable Is Nothing) Then Return result
        If (_dataTable.Columns.Contains(_col)) Then
            If (_dataTable.Columns(_col).DataType Is GetType(Double)) Then
                result = True
            ElseIf (_dataTable.Columns(_col).DataType Is GetType(String)) Then
                result = True
            End If
        End If
        Return result

    End Function

    Public Function DataColumnIsString(ByVal _dataTable As DataTable, ByVal _col As String) As Boolean

        ' if <_dataTable> is non-null, True is returned only if
        ' <_col> is in <_dataTable> and it is a string
        '
        Dim result As Boolean = False
        If (_dataTable Is Nothing) Then Return result
        If (_dataTable.Columns.Contains(_col)) Then
            If (_dataTable.Columns(_col).DataType Is GetType(String)) Then
                result = True
            End If
        End If
        Return result

    End Function

    Public Function GetDataColumn(ByVal _table As DataTable, ByVal _col As Integer) As ArrayList

        ' returns an ArrayList with the data in column <_col>, or
        ' an empty ArrayList
        ' 
        Dim arrayList As ArrayList = New ArrayList
        If (DataTableHasData(_table)) Then
            ' By index, any column from 0 to Columns.Count - 1 is returned, as with the name
            ' overload.
            If ((0 <= _col) And (_col < _table.Columns.Count)) Then
                For Each dataRow As DataRow In _table.Rows
                    arrayList.Add(dataRow(_col))
                Next
            End If
        End If
        Return arrayList

    End Function

    Public Function GetDataColumn(ByVal _table As DataTable, ByVal _col As String) As ArrayList

        ' returns an ArrayList with the data in column <_col>, or
        ' an empty ArrayList
        ' 
        Dim arrayList As ArrayList = New ArrayList
        If (DataTableHasData(_table)) Then
            If (_table.Columns.Contains(_col)) Then
                For Each dataRow As DataRow In _table.Rows
                    arrayList.Add(dataRow(_col))
                Next
            End If
        End If
        Return arrayList

    End Function

    Public Function DataColumnMin(ByVal _table As DataTable, _
                                  ByVal _col As Integer) As Double

        ' test _table
        '
        Dim result As Double = Double.NaN
        If (_table Is Nothing) Then Return result
        If (_table.Rows.Count <= 0) Then Return result

        ' find the minimum; iterate through the rows of
        ' _col, skipping cell values with type other than double
        '
        result = Double.MaxValue
        For Each dataRow As DataRow In _table.Rows
            Try
                Dim cellValue As Double = CDbl(dataRow(_col))
                If (result > cellValue) Then result = cellValue
            Catch ex As Exception
            End Try
        Next

        Return result

    End Function

    Public Function DataColumnMin(ByVal _table As DataTable, _
                                  ByVal _col As String) As Double

        ' test _table
        '
        Dim result As Double = Double.NaN
        If (_table Is Nothing) Then Return result
        If (_table.Rows.Count <= 0) Then Return result

        ' find the minimum; iterate through the rows of
        ' _col, skipping cell values with type other than double
        '
        result = Double.MaxValue
        For Each dataRow As DataRow In _table.Rows
            Try
                Dim cellValue As Double = CDbl(dataRow(_col))
                If (result > cellValue) Then result = cellValue
            Catch ex As Exception
            End Try
        Next

        Return result

    End Function

    Public Function DataColumnMax(ByVal _table As DataTable, _
                                  ByVal _col As Integer) As Double

        ' test _table
        '
        Dim result As Double = Double.NaN
        If (_table Is Nothing) Then Return result
        If (_table.Rows.Count <= 0) Then Return result

        ' find the maximum; iterate through the rows of
        ' _col, skipping cell values with type other than double
        '
        result = Double.MinValue
        For Each dataRow As DataRow In _table.Rows
            Try
                Dim cellValue As Double = CDbl(dataRow(_col))
                If (result < cellValue) Then result = cellValue
            Catch ex As Exception
            End Try
        Next

        Return result

    End Function

    Public Function DataColumnMax(ByVal _table As DataTable, _
                                  ByVal _col As String) As Double

        ' test _table
        '
        Dim result As Double = Double.NaN
        If (_table Is Nothing) Then Return result
        If (_table.Rows.Count <= 0) Then Return result

        ' find the maximum; iterate through the rows of
        ' _col, skipping cell values with type other than double
        '
        result = Double.MinValue
        For Each dataRow As DataRow In _table.Rows
            Try
                Dim cellValue As Double = CDbl(dataRow(_col))
                If (result < cellValue) Then result = cellValue
            Catch ex As Exception
            End Try
        Next

        Return result

    End Function

    ''' <summary>
    ''' Gives the current display units for the SI units named by the column heading. An AltUnitSet
    ''' is used only when its type is a subclass of UnitSet; an object of type UnitSet itself is
    ''' ignored.
    ''' </summary>
    Public Function DataColumnDisplayUnits(ByVal _siDataColumn As DataColumn) As UnitsDefinition.Units

        Dim heading As String = _siDataColumn.ColumnName
        Dim siUnits As UnitsDefinition.Units = UnitsDefinition.HeadingUnits(heading)
        Dim displayUnits As UnitsDefinition.Units = UnitsSystem.Instance.DisplayUnits(siUnits)

        ' if the column has specified alternate units, use them, if possible
        '
        If (_siDataColumn.ExtendedProperties.Contains("AltUnitSet")) Then
            Dim obj As Object = _siDataColumn.ExtendedProperties("AltUnitSet")
            If (obj.GetType.IsSubclassOf(GetType(UnitsSystem.UnitSet))) Then
                Dim altUnitSet As UnitsSystem.UnitSet = CType(obj, UnitsSystem.UnitSet)
                displayUnits = altUnitSet.DisplayUnits()
            End If
        End If

        Return displayUnits

    End Function

    Public Function DataRowsAreDifferent(ByVal _row1 As DataRow, _
                                         ByVal _row2 As DataRow) As Boolean

        Return (Not DataRowsAreEqual(_row1, _row2))

    End Function

    ''' <summary>
    ''' Two Nothing rows are equal. Cells must have identical runtime types. Integer and String
    ''' cells compare exactly, and Double cells within a tolerance. Any other type, DBNull included,
    ''' matches once the types agree.
    ''' </summary>
    Public Function DataRowsAreEqual(ByVal _row1 As DataRow, _
                                     ByVal _row2 As DataRow) As Boolean

        ' compare the names of the data row, to test whether they
        ' are the same row
        '
        If (_row1 Is Nothing) Then
            If (_row2 Is Nothing) Then
                Return True
            End If
            Return False
        End If
        If (_row2 Is Nothing) Then
            Return False
        End If
        If (_row1.ItemArray.Length <> _row2.ItemArray.Length) Then
            Return False
        End If

        ' if the row names are the same, compare the items
        '
        For column As Integer = 0 To _row1.ItemArray.Length - 1

            ' test whether the data types for the items are the same
            '
            Dim o1 As Object = _row1(column)
            Dim o2 As Object = _row2(column)
            If (o1.GetType IsNot o2.GetType) Then Return False

            If (o1.GetType Is GetType(Integer)) Then

                ' if the item is int, compare the values
                '
                Dim i1, i2 As Integer
                i1 = CInt(o1)
                i2 = CInt(o2)
                If (i1 <> i2) Then Return False

            ElseIf (o1.GetType Is GetType(Double)) Then

                ' if the value is double, compare the ratio to
                ' precision with the maximum possible round-off
                ' error
                '
                Dim d1, d2 As Double
                d1 = CDbl(o1)
                d2 = CDbl(o2)
                Dim col As DataColumn = _row1.Table.Columns(column)
                ' The tolerance is half the SI precision of the column's display units, taken from
                ' _row1's table. With a precision of 0.001, values 0.0005 or more apart differ.
                ' Two NaN cells count as equal.
                Dim u As UnitsDefinition.Units = DataColumnDisplayUnits(col)
                Dim maxError As Double = UnitsDefinition.SiPrecision(u)
                If (Double.IsNaN(d1)) Then
                    If (Not Double.IsNaN(d2)) Then
                        Return False
                    End If
                ElseIf (Double.IsNaN(d2)) Then
                    Return False
                ElseIf ((maxError / 2) <= Math.Abs(d1 - d2)) Then
                    Return False
                End If

            ElseIf (o1.GetType Is GetType(String)) Then

                ' if the item is a string, compare the string values for
                ' equality
                '
                Dim str1, str2 As String
                str1 = CStr(o1)
                str2 = CStr(o2)
                If (str1 <> str2) Then Return False

            End If

        Next column

        Return True

    End Function

    Public Function DataColumnsAreDifferent(ByVal _col1 As DataColumn, _
                                            ByVal _col2 As DataColumn) As Boolean

        Return (Not DataColumnsAreEqual(_col1, _col2))

    End Function

    Public Function DataColumnsAreEqual(ByVal _col1 As DataColumn, _
                                        ByVal _col2 As DataColumn) As Boolean

        ' returns True if _col1 and _col2 have the same names 
        ' and the same data types
        '
        If (_col1 Is Nothing) Then
            If (_col2 Is Nothing) Then
                Return True
            End If
            Return False
        End If
        If (_col2 Is Nothing) Then
            Return False
        End If
        If (_col1.ColumnName <> _col2.ColumnName) Then Return False
        If (Not _col1.DataType.Equals(_col2.DataType)) Then Return False

        Return True

    End Function

    Public Function DataTablesAreDifferent(ByVal _table1 As DataTable, _
                                           ByVal _table2 As DataTable) As Boolean

        Return (Not DataTablesAreEqual(_table1, _table2))

    End Function

    ''' <summary>
    ''' Tables are equal when names, column names and types, and row contents all match position by
    ''' position, so row order matters.
    ''' </summary>
    Public Function DataTablesAreEqual(ByVal _table1 As DataTable, _
                                       ByVal _table2 As DataTable) As Boolean

        ' compare the names of the data tables, to test whether they
        ' are the same table
        '
        If (_table1 Is Nothing) Then
            If (_table2 Is Nothing) Then
                Return True
            End If
            Return False
        End If
        If (_table2 Is Nothing) Then
            Return False
        End If
        ' String.Compare here is case-sensitive and uses the current culture.
        If (Not 0 = String.Compare(_table1.TableName, _table2.TableName)) Then
            Return False
        End If

        ' compare the number of columns
        '
        If (_table1.Columns.Count <> _table2.Columns.Count) Then
            Return False
        End If

        ' compare the number of rows
        '
        If (_table1.Rows.Count <> _table2.Rows.Count) Then
            Return False
        End If

        ' compare the columns
        '
        For i As Integer = 0 To _table1.Columns.Count - 1
            Dim col1 As DataColumn = _table1.Columns(i)
            Dim col2 As DataColumn = _table2.Columns(i)
            If (DataColumnsAreDifferent(col1, col2)) Then
                Return False
            End If
        Next i

        ' if the column names and types are the same, compare the rows
        '
        For rowIndex As Integer = 0 To _table1.Rows.Count - 1
            Dim row1 As DataRow = _table1.Rows(rowIndex)
            Dim row2 As DataRow = _table2.Rows(rowIndex)
            If (DataRowsAreDifferent(row1, row2)) Then
                Return False
            End If
        Next rowIndex

        Return True

    End Function

    Public Function DataSetsAreDifferent(ByVal _set1 As DataSet, _
                                         ByVal _set2 As DataSet) As Boolean

        Return (Not DataSetsAreEqual(_set1, _set2))

    End Function

    ''' <summary>
    ''' Two Nothing sets are equal; tables are compared by position.
    ''' </summary>
    Public Function DataSetsAreEqual(ByVal _set1 As DataSet, _
                                     ByVal _set2 As DataSet) As Boolean

        ' compare the names of the data sets, to test whether they
        ' are the same set
        '
        If (_set1 Is Nothing) Then
            If (_set2 Is Nothing) Then
                Return True
            End If
            Return False
        End If
        If (_set2 Is Nothing) Then
            Return False
        End If
        If (_set1.DataSetName <> _set2.DataSetName) Then
            Return False
        End If

        ' if the set names are the same, compare the data tables
        '
        If (_set1.Tables.Count <> _set2.Tables.Count) Then Return False
        For table As Integer = 0 To _set1.Tables.Count - 1
            Dim table1 As DataTable = _set1.Tables(table)
            Dim table2 As DataTable = _set2.Tables(table)
            If (DataTablesAreDifferent(table1, table2)) Then
                Return False
            End If
        Next table

        Return True

    End Function

    ''' <summary>
    ''' Returns a row not yet added to the table, with Double, Single and Integer cells set to 0 and
    ''' String cells empty. Other types keep their column default. The caller must add the row with
    ''' Rows.Add.
    ''' </summary>
    Public Function NewDataRow(ByVal _dataTable As DataTable) As DataRow

        Dim result As DataRow = Nothing
        If (_dataTable Is Nothing) Then Return result
        result = _dataTable.NewRow
        For column As Integer = 0 To _dataTable.Columns.Count - 1
            Dim col As DataColumn = _dataTable.Columns.Item(column)
            If (col.DataType Is GetType(Double)) Then
                result(column) = CDbl(0)
            ElseIf (col.DataType Is GetType(Single)) Then
                result(column) = CInt(0)
            ElseIf (col.DataType Is GetType(Integer)) Then
                result(column) = CInt(0)
            ElseIf (col.DataType Is GetType(String)) Then
                result(column) = String.Empty
            End If
        Next column
        Return result

    End Function

End Module
