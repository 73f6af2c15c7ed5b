' Holds a time series as a DataTable whose first column is the Double time column added by the
' constructor, with further value columns added by callers. Validate checks that rows start at
' time 0.0 and strictly increase, and reports through the shared SrfrErrorMsg and SrfrErrorCode.
' RowAtTime and AverageRow build detached rows from the data and cache them. The row-change,
' row-delete and table-clear overrides empty those caches through ClearCache and reset the
' Validated flag, so row edits drop stale results. The shared Interpolate blends two tables into a
' new one, row by row.
Option Explicit On
Option Strict On

Imports Srfr.SrfrAPI
Imports Srfr.SrfrAPI.SrfrErrorCodes

Public Class VaryByTime

  Inherits DataTable

  Public Const sVaryByTime As String = "VaryByTime"
  Public Const sTimeS As String = "Time (s)"

  '** Caching  
  Private mRowAtTime As DataRow = Nothing
  ''' <summary>
  ''' -Double.Epsilon is the "no cached time" value. RowAtTime also needs mRowAtTime to be
  ''' non-Nothing before it trusts the cache, so a real request for this time is still computed.
  ''' </summary>
  Private mAtTime As Double = -Double.Epsilon
  Private mAverageRow As DataRow = Nothing

  '** This should be a read-only property.
  Protected mValidated As Boolean

  ''' <summary>
  ''' The time column is added before any other column, so it is column 0. AverageRow relies on this
  ''' when it skips column 0.
  ''' </summary>
  Friend Sub New()
    MyBase.New()

    mValidated = False
    Columns.Add(sTimeS, GetType(Double))
  End Sub

  ''' <summary>
  ''' Returns Nothing rather than an empty collection when there are no rows. Otherwise it returns a
  ''' snapshot of the times in row order.
  ''' </summary>
  Public Function Times() As Global.System.Collections.ObjectModel.ReadOnlyCollection(Of Double)

    If 0 < Me.Rows.Count Then
      Dim newList As New System.Collections.Generic.List(Of Double)
      For Each rowT As DataRow In Me.Rows
        newList.Add(CDbl(rowT(sTimeS)))
      Next
      Return newList.AsReadOnly
    End If

    Return Nothing
  End Function

  Public Function FirstTime() As Double
    If 0 < Me.Rows.Count Then
      Return CDbl(Me.Rows(0).Item(sTimeS))
    End If

    ' On an empty table this value stays distinct from 0.0, which is the only first time a valid
    ' table can have.
    Return -Double.Epsilon
  End Function

  Public Function LastTime() As Double
    If 0 < Me.Rows.Count Then
      Return CDbl(Me.Rows(Me.Rows.Count - 1).Item(sTimeS))
    End If

    Return -Double.Epsilon
  End Function

  ''' <summary>
  ''' The row joins Rows before the caller fills it, so the Add fires OnRowChanged and clears the
  ''' caches. Each later item edit fires it again.
  ''' </summary>
  Public Function AddRow() As DataRow
    AddRow = Me.NewRow
    Me.Rows.Add(AddRow)
  End Function

  ''' <summary>
  ''' Assumes rows are sorted by time, as Validate requires. A time before the first row returns the
  ''' first row, and an exact match returns the stored row. A time past the last row lets the loop
  ''' run out, which leaves the last row in the loop variable and returns it. An empty table returns
  ''' Nothing.
  ''' </summary>
  Public Function RowAtTime(ByVal time As Double) As DataRow

    If mAtTime = time AndAlso Not mRowAtTime Is Nothing Then
      Return mRowAtTime
    End If

    mAtTime = time
    mRowAtTime = Nothing

    Dim rowPrevious As DataRow = Nothing

    ' mRowAtTime is itself the loop variable, so every exit path leaves the answer in the cache
    ' field.
    For Each mRowAtTime In Me.Rows
      Dim timeRowAt As Double = CDbl(mRowAtTime(sTimeS))

      If (time < timeRowAt) Then
        If (rowPrevious Is Nothing) Then
          Exit For ' will return mRowAtTime
        End If

        Dim timePrevious As Double = CDbl(rowPrevious(sTimeS))
        ' Example: rows at 10 s and 20 s with time 15 give ratio (15 - 10) / (20 - 10) = 0.5. The
        ' time column is Double, so it is interpolated as well.
        Dim ratio As Double = (time - timePrevious) / (timeRowAt - timePrevious)

        ' NewRow gives a detached row. It is returned and cached but never added to Rows.
        Dim rowInterpolate As DataRow = Me.NewRow
        For iColumn As Integer = 0 To Me.Columns.Count - 1
          Dim valueObject As Object = rowPrevious(iColumn)

          ' The type is taken from the previous row's value. DBNull and other non-numeric values
          ' fall through to the Else branch and are copied from the previous row.
          If valueObject.GetType Is GetType(Double) Then
            Dim valuePrevious As Double = CDbl(rowPrevious(iColumn))
            Dim valueNext As Double = CDbl(mRowAtTime(iColumn))
            rowInterpolate(iColumn) = Utilities.Interpolate(valuePrevious, valueNext, ratio)
          ElseIf valueObject.GetType Is GetType(Single) Then
            Dim valuePrevious As Single = CSng(rowPrevious(iColumn))
            Dim valueNext As Single = CSng(mRowAtTime(iColumn))
            rowInterpolate(iColumn) = Utilities.Interpolate(valuePrevious, valueNext, ratio)
          ElseIf valueObject.GetType Is GetType(Integer) Then
            Dim valuePrevious As Integer = CInt(rowPrevious(iColumn))
            Dim valueNext As Integer = CInt(mRowAtTime(iColumn))
            rowInterpolate(iColumn) = Utilities.Interpolate(valuePrevious, valueNext, ratio)
          Else
            rowInterpolate(iColumn) = valueObject
          End If
        Next

        mRowAtTime = rowInterpolate
        Exit For

      ElseIf (time = timeRowAt) Then
        Exit For

      End If

      rowPrevious = mRowAtTime
    Next

    Return mRowAtTime
  End Function

  ''' <summary>
  ''' Returns Nothing when Validate fails or the table has no rows, and nothing is cached in those
  ''' cases. Like RowAtTime, the result is a detached row.
  ''' </summary>
  Public Function AverageRow() As DataRow

    If mAverageRow IsNot Nothing Then
      Return mAverageRow
    End If

    If (Validate(Me)) Then
      Dim rowCount As Integer = Me.Rows().Count

      If 0 < rowCount Then
        mAverageRow = Me.NewRow
        ' Copying row 0 makes it the starting sum. Column 0, the time, is never summed or divided,
        ' so it keeps the first time, which is 0.0 for a valid table.
        mAverageRow.ItemArray = Me.Rows(0).ItemArray

        For iRow As Integer = 1 To rowCount - 1
          Dim row As DataRow = Me.Rows(iRow)

          For iColumn As Integer = 1 To Me.Columns.Count - 1
            Dim value As Object = row(iColumn)
            If value.GetType Is GetType(Integer) Then
              Dim sum As Integer = CInt(mAverageRow(iColumn))
              mAverageRow(iColumn) = sum + CInt(value)
            ElseIf value.GetType Is GetType(Single) Then
              Dim sum As Single = CSng(mAverageRow(iColumn))
              mAverageRow(iColumn) = sum + CSng(value)
            ElseIf value.GetType Is GetType(Double) Then
              Dim sum As Double = CDbl(mAverageRow(iColumn))
              mAverageRow(iColumn) = sum + CDbl(value)
            End If
          Next
        Next

        ' Example: Double values 2, 4 and 9 sum to 15, and dividing by 3 rows gives 5.
        For iColumn As Integer = 1 To Me.Columns.Count - 1
          Dim value As Object = mAverageRow(iColumn)
          If value.GetType Is GetType(Integer) Then
            Dim sum As Integer = CInt(mAverageRow(iColumn))
            mAverageRow(iColumn) = sum / rowCount
          ElseIf value.GetType Is GetType(Single) Then
            Dim sum As Single = CSng(mAverageRow(iColumn))
            mAverageRow(iColumn) = sum / rowCount
          ElseIf value.GetType Is GetType(Double) Then
            Dim sum As Double = CDbl(mAverageRow(iColumn))
            mAverageRow(iColumn) = sum / rowCount
          End If
        Next
      End If
    End If

    Return mAverageRow
  End Function

  ''' <summary>
  ''' Rows are paired by index, not by time. The result has table1's row count, and any extra rows
  ''' in table2 are ignored. Each column's handling follows the type of table1's value. Values of
  ''' other types keep what was copied from table1, and the time column is blended like any other
  ''' Double.
  ''' </summary>
  Public Shared Function Interpolate(ByVal table1 As VaryByTime, ByVal table2 As VaryByTime, ByVal ratio As Double) As VaryByTime

    If Not (Validate(table1)) Then
      SrfrErrorMsg = "table1 - " & SrfrErrorMsg
      Return Nothing
    End If

    If Not (Validate(table2)) Then
      SrfrErrorMsg = "table2 - " & SrfrErrorMsg
      Return Nothing
    End If

    If ((ratio < 0.0) Or (1.0 < ratio)) Then
      SrfrErrorMsg = "ratio outside [0.0, 1.0] range"
      SrfrErrorCode = InvalidParameter
      Return Nothing
    End If

    If (table2.Rows.Count < table1.Rows.Count) Then
      SrfrErrorMsg = "table2 has fewer rows than table1"
      SrfrErrorCode = InvalidParameter
      Return Nothing
    End If

    Dim result As VaryByTime = CType(table1.Copy(), VaryByTime)

    For iRow As Integer = 0 To result.Rows.Count - 1
      Dim row1 As DataRow = table1.Rows(iRow)
      Dim row2 As DataRow = table2.Rows(iRow)
      Dim rowInterp As DataRow = result.Rows(iRow)

      For iColumn As Integer = 0 To result.Columns.Count - 1
        Dim columnType1 As Type = row1(iColumn).GetType
        Dim columnType2 As Type = row2(iColumn).GetType

        If (columnType1 Is GetType(Integer)) Then
          Dim int1 As Integer = CInt(row1(iColumn))
          Dim int2 As Integer = CInt(row2(iColumn))
          ' CInt rounds half to even. For example, 10 to 20 at ratio 0.25 gives 10 + CInt(2.5) =
          ' 10 + 2 = 12.
          Dim intI As Integer = int1 + CInt((int2 - int1) * ratio)
          rowInterp(iColumn) = intI
        ElseIf (columnType1 Is GetType(Single)) Then
          Dim single1 As Single = CSng(row1(iColumn))
          Dim single2 As Single = CSng(row2(iColumn))
          Dim singleI As Single = single1 + CSng((single2 - single1) * ratio)
          rowInterp(iColumn) = singleI
        ElseIf (columnType1 Is GetType(Double)) Then
          Dim double1 As Double = CDbl(row1(iColumn))
          Dim double2 As Double = CDbl(row2(iColumn))
          Dim doubleI As Double = double1 + CDbl((double2 - double1) * ratio)
          rowInterp(iColumn) = doubleI
        End If
      Next
    Next

    Return result
  End Function

  ''' <summary>
  ''' The error code is set first, so each False return carries InvalidVaryByTime along with its
  ''' message, and success clears both. An empty table passes. Validate does not set the Validated
  ''' flag.
  ''' </summary>
  Public Shared Function Validate(ByVal dataTable As DataTable) As Boolean
    SrfrErrorCode = InvalidVaryByTime

    If dataTable Is Nothing Then
      SrfrErrorMsg = "DataTable is Nothing"
      Return False
    End If

    If Not (TypeOf dataTable Is VaryByTime) Then
      SrfrErrorMsg = "DataTable is not VaryByTime"
      Return False
    End If

    If Not (dataTable.Columns.Contains(sTimeS)) Then
      SrfrErrorMsg = "Time column is missing"
      Return False
    End If

    Dim timeColumn As DataColumn = dataTable.Columns.Item(sTimeS)

    If timeColumn.DataType IsNot GetType(Double) Then
      SrfrErrorMsg = "Time column is not Double"
      Return False
    End If

    Dim rowCount As Integer = dataTable.Rows.Count

    If 0 < rowCount Then
      Dim row As DataRow = dataTable.Rows(0)
      Dim previousTime As Double = CDbl(row(sTimeS))

      If (previousTime <> 0.0) Then
        SrfrErrorMsg = "1st time must be 0.0"
        Return False
      End If

      For iRow As Integer = 1 To rowCount - 1
        row = dataTable.Rows(iRow)

        ' Equal times fail as well, so times must strictly increase.
        If CDbl(row(sTimeS)) <= previousTime Then
          SrfrErrorMsg = "Times do not increase monotonically"
          Return False
        End If

        previousTime = CDbl(row(sTimeS))
      Next
    End If

    ClearSrfrErrors()
    Return True
  End Function

  Public Sub ClearCache()
    mRowAtTime = Nothing
    mAtTime = -Double.Epsilon
    mAverageRow = Nothing

    ' GetType Is tests the exact type, so a DataSet derived from VaryByLocTime is not passed the
    ' clear.
    If (DataSet IsNot Nothing) AndAlso DataSet.GetType Is GetType(VaryByLocTime) Then
      Dim LocTimeDS As VaryByLocTime = CType(DataSet, VaryByLocTime)
      LocTimeDS.ClearCache()
    End If
  End Sub

  ''' <summary>
  ''' Every row add or edit lands here and drops cached rows and averages built from the old data.
  ''' </summary>
  Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
    MyBase.OnRowChanged(e)

    ' clear the cache
    ClearCache()

    ' Could change the data so tables are no longer validated.
    Me.Validated = False
  End Sub

  Protected Overrides Sub OnRowDeleted(ByVal e As System.Data.DataRowChangeEventArgs)
    MyBase.OnRowDeleted(e)

    ClearCache()
    Me.Validated = False
  End Sub

  Protected Overrides Sub OnTableCleared(ByVal e As System.Data.DataTableClearEventArgs)
    MyBase.OnTableCleared(e)

    ClearCache()
    Me.Validated = False
  End Sub

  ' Make sure subclasses can see this property
  Friend Property Validated() As Boolean
    Get
      Return mValidated
    End Get
    Set(ByVal newValue As Boolean)
      mValidated = newValue
    End Set
  End Property

End Class
