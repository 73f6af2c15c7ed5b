Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Data

''' <summary>
''' A DataTable whose column 0 holds distance, with rows expected in strictly increasing
''' distance from 0.0 (see Validate). Lookups are cached in the fields below, and any row
''' change, delete or clear drops them.
''' </summary>
Public Class VaryByLoc
    Inherits DataTable

    Public Const sVaryByLoc As String = "VaryByLoc" ' also defined in  SRFR.cpp
    Public Const sDistInterpolation As String = "DistInterpolation" ' also defined in  SRFR.cpp
    Public Const sDistM As String = "Dist (m)" ' also defined in  SRFR.cpp
    Public Const sLocXm As String = "Loc X (m)" ' also defined in  SRFR.cpp
    Public Const sLocYm As String = "Loc Y (m)" ' also defined in  SRFR.cpp
    ''' <summary>
    ''' DistIdx and XLocIdx are both 0, so on a ByLoc table every read through DistIdx gets the
    ''' X location.
    ''' </summary>
    Public Const DistIdx As Integer = 0
    Public Const XLocIdx As Integer = 0
    Public Const YLocIdx As Integer = 1

    Private mRowAtLoc As DataRow = Nothing ' cache for GetValueAtLocTime
    Private mLoRow As DataRow = Nothing    ' cache for GetBoundingRows
    Private mHiRow As DataRow = Nothing    ' cache for GetBoundingRows
    ''' <summary>
    ''' -Double.Epsilon marks that nothing has been looked up yet. RowAtLoc also requires
    ''' mRowAtLoc to be set, so the marker alone never gives a hit.
    ''' </summary>
    Private mAtLoc As Double = -Double.Epsilon  ' cache for GetValueAtLocTime
    ''' <summary>
    ''' With both bounds at -Double.Epsilon, the BoundingRows range check hits only for that
    ''' exact value and returns Nothing rows. ClearCache inverts the range instead, so nothing
    ''' hits.
    ''' </summary>
    Private mLoDist As Double = -Double.Epsilon ' cache for GetBoundingRows
    Private mHiDist As Double = -Double.Epsilon ' cache for GetBoundingRows
    Private mAverageRow As DataRow = Nothing

    ' has Validate method run?
    Protected mValidated As Boolean
    Friend Property Validated() As Boolean
        Get
            Return mValidated
        End Get
        Set(ByVal value As Boolean)
            mValidated = value
        End Set
    End Property

    ''' <summary>
    ''' Describes XS variation
    ''' </summary>
    Public Enum LocTypes
        LowLimit = -1 ' minimum type index
        ByDist = 0  ' cross section is specified by distance 
        ByLoc = 1   ' cross section is specified by XY location
        ''' <summary>
        ''' Takes the next value, 2, one past the last real type.
        ''' </summary>
        HighLimit ' maximum type index
    End Enum

    ''' <summary>
    ''' Interpolation type
    ''' </summary>
    Public Enum Interpolation
        LowLimit = -1
        Upstream = 0
        Downstream = 1
        Linear = 2
        ''' <summary>
        ''' Takes the next value, 3.
        ''' </summary>
        HighLimit
    End Enum

    ''' <summary>
    ''' Adds no columns, so this table fails Validate until a "Dist (m)" column is added first.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        mValidated = False
    End Sub

    ''' <summary>
    ''' Any type other than ByLoc, out-of-range values included, gets the distance column. ByLoc
    ''' tables have no "Dist (m)" column and so never pass Validate.
    ''' </summary>
    Friend Sub New(ByVal type As LocTypes)
        MyBase.New()
        mValidated = False
        Select Case type
            Case LocTypes.ByLoc
                MyBase.Columns.Add(sLocXm, GetType(Double))
                MyBase.Columns.Add(sLocYm, GetType(Double))
            Case Else
                MyBase.Columns.Add(sDistM, GetType(Double))
        End Select
    End Sub ' constructor

    ''' <summary>
    ''' returns ReadOnlyCollection of distances
    ''' </summary>
    Public Function Dists() As ReadOnlyCollection(Of Double)
        ' With no rows the result is Nothing, not an empty collection.
        Dists = Nothing
        If 0 < MyBase.Rows.Count Then
            Dim aDists As New List(Of Double)
            Dim aRow As DataRow
            For Each aRow In MyBase.Rows
                aDists.Add(CDbl(aRow(DistIdx)))
            Next ' aRow
            Dists = aDists.AsReadOnly
        End If ' distances exist
    End Function

    Public Function FirstDist() As Double
        If 0 < MyBase.Rows.Count Then
            Dim aDist As Double = CDbl(MyBase.Rows(0).Item(DistIdx))
            FirstDist = aDist
        Else
            ' -Double.Epsilon for an empty table keeps it apart from a valid first distance of
            ' 0.0.
            FirstDist = -Double.Epsilon
        End If ' cross sections exist
    End Function

    Public Function LastDist() As Double
        If 0 < MyBase.Rows.Count Then
            Dim aDist As Double = CDbl(MyBase.Rows(MyBase.Rows.Count - 1).Item(DistIdx))
            LastDist = aDist
        Else
            LastDist = -Double.Epsilon
        End If ' cross sections exist
    End Function

    ''' <summary>
    ''' calls DataTable.NewRow and adds the returned DataRow to DataTable.Rows
    ''' </summary>
    Public Function AddRow() As DataRow
        ' Rows.Add raises RowChanged, so adding a row clears every cache here and in the
        ' owning VaryByLocTime.
        Dim aDataRow As DataRow = MyBase.NewRow
        MyBase.Rows.Add(aDataRow)
        Return aDataRow
    End Function

    ''' <summary>
    ''' assumes DataTable is sorted
    ''' </summary>
    ''' <param name="dist">distance for which to find bounding dates</param>
    ''' <param name="loRow">row with greatest dist less than parameter dist</param>
    ''' <param name="hiRow">row with least dist greater than parameter dist</param>
    ''' <remarks>Nothing if validation fails</remarks>
    Public Sub BoundingRows(ByVal dist As Double, ByRef loRow As DataRow, ByRef hiRow As DataRow)
        Try
            If 1 < MyBase.Rows.Count Then ' more than one row exist
                ' A hit needs dist inside the range found by the last search, inclusive at
                ' both ends.
                If mLoDist <= dist And dist <= mHiDist Then
                    ' exact match for dist in cache, so do not search for a new loIdx and hiIdx
                Else
                    ' The scan starts at row 0. Every row below dist becomes the low row, and
                    ' the first row at or above dist becomes the high row and ends the search.
                    mLoRow = Nothing
                    mLoDist = Double.MaxValue
                    Dim i As Integer
                    For i = 0 To MyBase.Rows.Count - 1
                        mHiRow = MyBase.Rows(i)
                        mHiDist = CDbl(mHiRow(DistIdx))
                        If mHiDist < dist Then
                            mLoRow = mHiRow
                            mLoDist = mHiDist
                        Else ' hiDist >= dist
                            ' When dist is at or below the first distance the result is rows 0
                            ' and 1, so both bounds sit at or above dist. For a dist below the
                            ' first distance, Linear interpolation then extrapolates.
                            If mLoRow Is Nothing Then
                                ' dist is less than dis in 1st row, so use 2nd row as high row
                                ' do not set low row
                                mLoRow = mHiRow
                                mLoDist = mHiDist
                                mHiRow = MyBase.Rows(1)
                                mHiDist = CDbl(mHiRow(DistIdx))
                            End If ' 1st distance is above dist
                            ' Return still runs Finally, which copies the found rows to loRow
                            ' and hiRow.
                            Return
                        End If ' still searching
                    Next ' index
                    ' if dist is above highest dist, assume value equals that of highest dist
                    mLoRow = mHiRow
                    mLoDist = mHiDist
                End If ' new LoRow not cached
            ElseIf 1 = MyBase.Rows.Count Then
                ' With one row both outputs are that row. Interpolate returns its value for
                ' any dist because hiDist equals loDist.
                mLoRow = MyBase.Rows(0)
                mLoDist = CDbl(mLoRow(DistIdx))
                mHiRow = mLoRow
                mHiDist = mLoDist
            Else
                ' With no rows both outputs are Nothing, and the inverted range (MaxValue
                ' above MinValue) keeps the cache check from matching.
                mLoRow = Nothing
                mLoDist = Double.MaxValue
                mHiRow = Nothing
                mHiDist = Double.MinValue
            End If ' more than 1 row

        Catch ex As Exception
            ' A distance cell that CDbl cannot convert, such as DBNull, lands here and gives
            ' the empty-table result instead of an exception.
            mLoRow = Nothing
            mLoDist = Double.MaxValue
            mHiRow = Nothing
            mHiDist = Double.MinValue
        Finally
            ' Runs on every path, including the early Return and the Catch, so the outputs
            ' always mirror the cache.
            loRow = mLoRow
            hiRow = mHiRow

        End Try
    End Sub ' BoundingRows

    ''' <summary>
    ''' Returns the table row itself for an exact match, below the first distance or past the
    ''' last one. Between rows it returns a new row from NewRow that is not added to Rows, so
    ''' edits to it leave the table unchanged.
    ''' </summary>
    Public Function RowAtLoc(ByVal dist As Double) As DataRow
        ' A hit needs an exact Double match with the previous distance.
        If dist = mAtLoc AndAlso Not mRowAtLoc Is Nothing Then
            ' return cached answer
            Return mRowAtLoc
        End If ' return from cache
        mAtLoc = dist
        mRowAtLoc = Nothing
        Dim loRow As DataRow
        Dim hiRow As DataRow = Nothing
        Dim aDist As Double

        loRow = Nothing
        For Each hiRow In MyBase.Rows
            aDist = CDbl(hiRow(DistIdx))
            If dist < aDist Then
                ' Below the first distance the first row is returned as is.
                If loRow Is Nothing Then
                    mRowAtLoc = hiRow
                    Exit For
                Else
                    ' interpolate
                    mRowAtLoc = MyBase.NewRow

                    ' Each column is filled by its own rule. Column 0, a Double that is Linear
                    ' by default, receives the interpolated distance itself.
                    Dim j As Integer
                    For j = 0 To MyBase.Columns.Count - 1
                        ' types in order of constructor clauses so lower index mor likely
                        Dim aType As Interpolation = VaryByLoc.Interpolation.Linear
                        Dim aColumn As DataColumn = MyBase.Columns(j)

                        ' Changing this property raises no RowChanged, so a cached row keeps
                        ' the old rule until ClearCache.
                        If aColumn.ExtendedProperties.Contains(sDistInterpolation) Then
                            Dim aPropertyObj As Object = aColumn.ExtendedProperties(sDistInterpolation)
                            ' The exact type test accepts only a boxed Interpolation. A plain
                            ' Integer such as 1 is ignored and Linear applies.
                            If aPropertyObj.GetType Is GetType(VaryByLoc.Interpolation) Then
                                aType = CType(aPropertyObj, VaryByLoc.Interpolation)
                            End If ' type is in range
                        End If ' sDistInterpoaltion extended properties
                        Select Case aType
                            Case Interpolation.Upstream
                                ' for upstream interpolation use lower value, else
                                mRowAtLoc(j) = loRow(j)
                            Case Interpolation.Downstream
                                ' for downstream interpolation use higher item, else
                                mRowAtLoc(j) = hiRow(j)
                            Case Else
                                Dim loDist As Double = CDbl(loRow(DistIdx))
                                ' Here loDist < dist < aDist holds, so f lies strictly between
                                ' 0 and 1. For example, loDist 100, aDist 200 and dist 150
                                ' give f = 0.5.
                                Dim f As Double = (dist - loDist) / (aDist - loDist)
                                If aColumn.DataType Is GetType(Double) Then
                                    Dim lo As Double = loRow(j)
                                    Dim hi As Double = hiRow(j)
                                    mRowAtLoc(j) = Utilities.Interpolate(lo, hi, f)
                                ElseIf aColumn.DataType Is GetType(Single) Then
                                    Dim lo As Single = loRow(j)
                                    Dim hi As Single = hiRow(j)
                                    mRowAtLoc(j) = Utilities.Interpolate(lo, hi, f)
                                ElseIf aColumn.DataType Is GetType(Integer) Then
                                    Dim lo As Integer = loRow(j)
                                    Dim hi As Integer = hiRow(j)
                                    mRowAtLoc(j) = Utilities.Interpolate(lo, hi, f)
                                Else
                                    ' don't try to interpolate strings or other types
                                    mRowAtLoc(j) = loRow(j)
                                End If ' typeof
                        End Select ' interpolation
                    Next ' j column
                    Exit For
                End If ' interpolate
            ElseIf dist = aDist Then
                ' return matching row
                mRowAtLoc = hiRow
                Exit For
            Else
                ' continue search
                loRow = hiRow
            End If
        Next ' row
        ' Reached when dist is past the last distance: hiRow still holds the last row from the
        ' loop, so that row is returned. With no rows hiRow is Nothing, and so is the result.
        If Me.mRowAtLoc Is Nothing Then
            ' improbably scenario of no DataRows in DataTable.Rows
            mRowAtLoc = hiRow
        End If

        Return mRowAtLoc

    End Function 'RowAtLoc

    ''' <summary>
    ''' computes the average of the Rows in Me and returns as a DataRow
    ''' </summary>
    Public Function AverageRow() As DataRow
        ' The average stays cached until ClearCache, which any row change triggers.
        If mAverageRow IsNot Nothing Then
            Return mAverageRow
        Else
            ' A table that fails Validate gives Nothing, with the reason left in
            ' SrfrAPI.SrfrErrorMsg.
            If Validate(Me) = False Then
                Return Nothing
            End If

            ' average cross-sections
            Dim tot As Integer = MyBase.Rows.Count

            If 0 < tot Then
                ' at least one row exists
                mAverageRow = MyBase.NewRow
                ' The copy of row 0 seeds the sums. The loops start at column 1, so the
                ' distance column keeps row 0's value, which is 0.0 after Validate.
                mAverageRow.ItemArray = MyBase.Rows(0).ItemArray ' assume all rows have same table schema

                ' sum total
                Dim r As Integer
                For r = 1 To tot - 1
                    Dim row As DataRow = MyBase.Rows(r)
                    Dim c As Integer
                    For c = 1 To MyBase.Columns.Count - 1
                        Dim o As Object = row(c) ' current object
                        ' Cells of other types, strings and DBNull included, keep row 0's
                        ' value and are not averaged.
                        If o.GetType Is GetType(Integer) Then
                            Dim i As Integer = mAverageRow(c)
                            mAverageRow(c) = i + CType(o, Integer)
                        ElseIf o.GetType Is GetType(Single) Then
                            Dim s As Single = mAverageRow(c)
                            mAverageRow(c) = s + CType(o, Single)
                        ElseIf o.GetType Is GetType(Double) Then
                            Dim d As Double = mAverageRow(c)
                            mAverageRow(c) = d + CType(o, Double)
                        End If ' summation
                    Next ' column
                Next ' row

                ' compute average
                Dim j As Integer
                ' Divides by the row count, which is at least 1 here. For example, Double
                ' cells 2, 4 and 9 sum to 15 and average 5.
                For j = 1 To MyBase.Columns.Count - 1
                    Dim ob As Object = mAverageRow(j)
                    If ob.GetType Is GetType(Integer) Then
                        Dim i As Integer = mAverageRow(j)
                        mAverageRow(j) = i / tot
                    ElseIf ob.GetType Is GetType(Single) Then
                        Dim s As Single = mAverageRow(j)
                        mAverageRow(j) = s / tot
                    ElseIf ob.GetType Is GetType(Double) Then
                        Dim d As Double = mAverageRow(j)
                        mAverageRow(j) = d / tot
                    End If ' summation
                Next ' column
            End If ' rows exist
        End If ' cached table

        Return mAverageRow
    End Function ' AverageTable

    ''' <summary>
    ''' val names the column to read. loRow and hiRow normally come from BoundingRows, which
    ''' returns Nothing for an empty table, and Nothing rows make the first reads throw.
    ''' </summary>
    Public Shared Function Interpolate(ByVal dist As Double, ByVal val As String, ByVal type As Interpolation, ByVal loRow As DataRow, ByVal hiRow As DataRow) As Double

        Dim loDist As Double = CDbl(loRow(DistIdx))
        Dim hiDist As Double = CDbl(hiRow(DistIdx))
        Dim value As Double

        Select Case type
            Case Interpolation.Upstream
                ' for upstream interpolation use lower value, else
                If hiDist <= dist Then
                    value = CDbl(hiRow(val))
                Else
                    value = CDbl(loRow(val))
                End If
            Case Interpolation.Downstream
                ' for downstream interpolation use higher item, else
                If dist <= loDist Then
                    value = CDbl(loRow(val))
                Else
                    value = CDbl(hiRow(val))
                End If
            Case Else
                ' default type is interpolate between values
                ' e.g. interpolate CStickRoughness between the hmCoeff and rCoeff for the bounding distances.
                Dim loVal As Double = CDbl(loRow(val))
                Dim hiVal As Double = CDbl(hiRow(val))
                ' Equal distances, as with a one-row table, would divide by zero, so the low
                ' value is used. The result is not clamped: lo 0 m at 1, hi 10 m at 2 and dist
                ' 20 m give f = 2 and value 3.
                If hiDist > loDist Then
                    Dim f As Double = (dist - loDist) / (hiDist - loDist)
                    value = loVal + ((hiVal - loVal) * f)
                Else
                    value = loVal
                End If
        End Select ' type of interpolation

        Return value
    End Function ' Interpolate


    Public Overloads Shared Function Validate(ByVal dataTable As DataTable) As Boolean
        ' The code is set first, so every False return leaves InvalidVaryByLoc with a message.
        ' A True return calls SrfrAPI.ClearSrfrErrors.
        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLoc
        If dataTable Is Nothing Then
            SrfrAPI.SrfrErrorMsg = "VaryByLoc is Nothing"
            Return False
        End If
        If TypeOf dataTable IsNot VaryByLoc Then
            SrfrAPI.SrfrErrorMsg = "DataTable is not VaryByLoc"
            Return False
        End If
        If Not dataTable.Columns.Contains(sDistM) Then
            SrfrAPI.SrfrErrorMsg = "Distance column is missing"
            Return False
        End If
        ' Distance must be first because every lookup reads it through DistIdx. The other
        ' columns may follow in any order.
        If dataTable.Columns(VaryByLoc.DistIdx).ColumnName <> sDistM Then
            SrfrAPI.SrfrErrorMsg = "Distance column not 1st column"
            Return False
        End If
        Dim aColumn As DataColumn = dataTable.Columns(sDistM)
        If aColumn.DataType IsNot GetType(Double) Then
            SrfrAPI.SrfrErrorMsg = "Distance column is not Double"
            Return False
        End If
        Dim count As Integer = dataTable.Rows.Count
        If 0 < count Then
            Dim aRow As DataRow = dataTable.Rows(0)
            Dim dist As Double = CDbl(aRow(DistIdx))
            ' Exactly 0.0 is required, not just a non-negative start.
            If dist <> 0.0 Then
                SrfrAPI.SrfrErrorMsg = "1st distance must be 0.0"
                Return False
            End If ' 1st distance not 0.0
            Dim i As Integer
            For i = 1 To count - 1
                aRow = dataTable.Rows(i)
                ' Equal distances fail too, so rows at 0, 5 and 5 are rejected. An empty table
                ' passes.
                If CDbl(aRow(DistIdx)) <= dist Then
                    SrfrAPI.SrfrErrorMsg = "Distances do not increase monotonically"
                    Return False
                End If ' decreasing times
                dist = CDbl(aRow(DistIdx))
            Next ' row i
        End If ' multiple rows
        SrfrAPI.ClearSrfrErrors()
        Return True
    End Function ' Validate(DataTable)

    ''' <summary>
    ''' for use by classes that wrap this class, renamed from InitCacheVariables
    ''' </summary>
    Public Sub ClearCache()
        mRowAtLoc = Nothing
        mLoRow = Nothing
        mHiRow = Nothing
        mAtLoc = -Double.Epsilon
        ' MaxValue above MinValue is an empty range, so the next BoundingRows call always
        ' searches.
        mLoDist = Double.MaxValue
        mHiDist = Double.MinValue
        mAverageRow = Nothing
        If MyBase.DataSet IsNot Nothing Then
            ' This is an exact type match, so a class derived from VaryByLocTime is not
            ' cleared here.
            If MyBase.DataSet.GetType Is GetType(VaryByLocTime) Then
                Dim aSet As VaryByLocTime = CType(MyBase.DataSet, VaryByLocTime)
                aSet.ClearCache()
            End If ' typeof
        End If ' ds is not Nothing
    End Sub ' ClearCache

    ''' <summary>
    ''' clear cache (if DataSet is VaryByLocTime, also calls its ClearCache)
    ''' </summary>
    ''' <param name="e">data</param>
    Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
        ' call the base method
        MyBase.OnRowChanged(e)

        ' remove the cached results
        ClearCache()
    End Sub

    Protected Overrides Sub OnRowDeleted(ByVal e As System.Data.DataRowChangeEventArgs)
        MyBase.OnRowDeleted(e)

        ClearCache()
    End Sub

    Protected Overrides Sub OnTableCleared(ByVal e As System.Data.DataTableClearEventArgs)
        MyBase.OnTableCleared(e)

        ClearCache()
    End Sub

End Class
