Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Data
Imports Srfr.VaryByLoc

''' <summary>
''' A DataSet of VaryByLoc tables, one per time. Tables(i) belongs to Times(i), and AddVaryByLoc
''' keeps the two in step.
''' </summary>
Public Class VaryByLocTime
    Inherits DataSet

#Region " Data Members "

    Public Const sVaryByLocTime As String = "VaryByLocTime" ' also defined in  SRFR.cpp
    Public Const sTimeS As String = "Time (s)" ' also defined in SRFR.cpp

#End Region

#Region " Property Members "

    ''' <summary>
    ''' Describes XS variation type
    ''' </summary>
    Public Enum Variations
        LowLimit = -1 ' minimum identifier
        NoVariation = 0 ' all XS s are same
        VaryWithDistance = 1 ' vary by distance only (submerged culvert with skewed entrance?)
        VaryDistanceAndTime = 2 'vary by both distance and time (used by Unsteady solver)
    End Enum

    ' cache for VaryByLocAtTime
    Private mVaryByLocAtTime As VaryByLoc = Nothing
    ''' <summary>
    ''' -Double.Epsilon marks that nothing is cached. A hit also needs mVaryByLocAtTime to be
    ''' set.
    ''' </summary>
    Private mAtTime As Double = -Double.Epsilon
    ''' <summary>
    ''' Runs parallel to Tables. Adding a table straight to Tables leaves this list short, which
    ''' Validate reports as a count mismatch.
    ''' </summary>
    Private mTimes As List(Of Double)

    ''' <summary>
    ''' ReadOnlyCollection of times
    ''' </summary>
    Public ReadOnly Property Times() As ReadOnlyCollection(Of Double)
        Get
            ' A read-only view over the live list, so it shows later additions.
            ' ClearVaryByLocTime swaps in a new list, so older views keep the old times.
            Return mTimes.AsReadOnly
        End Get
    End Property
#End Region

#Region " Constructors "

    Friend Sub New()
        MyBase.New()
        ClearVaryByLocTime()
    End Sub

    Protected Sub ClearVaryByLocTime()
        MyBase.Tables.Clear()
        mTimes = New List(Of Double)
    End Sub

#End Region

#Region " Methods "

    Public Function FirstTime() As Double
        If 0 < mTimes.Count Then
            ' at least one row exists
            FirstTime = mTimes(0)
        Else
            ' -Double.Epsilon when empty lets AddVaryByLoc accept 0.0 as the first time while
            ' rejecting negative ones such as -1.
            FirstTime = -Double.Epsilon
        End If ' cross sections exist
    End Function

    Public Function LastTime() As Double
        If 0 < mTimes.Count Then
            ' at least one cross section table exists
            LastTime = mTimes(mTimes.Count - 1)
        Else
            LastTime = -Double.Epsilon
        End If ' cross sections exist
    End Function

    ''' <summary>
    ''' assumes Times  is sorted
    ''' </summary>
    ''' <param name="time">math model time</param>
    ''' <returns>VaryByLoc at a time</returns>
    ''' <remarks>SRFR.cpp has similar function</remarks>
    Public Function VaryByLocAtTime(ByVal time As Double) As VaryByLoc
        ' THIS CODE ASSUMES THAT VARIABLES ARE SORTED BY DISATNCE
        If mAtTime = time AndAlso Not mVaryByLocAtTime Is Nothing Then
            ' value from the previous run is the same
            Return mVaryByLocAtTime
        End If
        ' Set before the lookup so that the next call with the same time hits.
        mAtTime = time
        mVaryByLocAtTime = Nothing
        ' The result is the last table whose time is not after the given time, Tables(0) for
        ' earlier times, or Nothing when there are no tables.
        If 0 < MyBase.Tables.Count Then
            Dim index As Integer = 0
            While index + 1 < mTimes.Count AndAlso index + 1 < MyBase.Tables.Count AndAlso mTimes(index + 1) <= time
                index += 1
            End While
            mVaryByLocAtTime = CType(MyBase.Tables(index), VaryByLoc)
        End If
        Return mVaryByLocAtTime
    End Function

    ''' <summary>
    ''' assumes Times and Dists are both sorted
    ''' </summary>
    ''' <param name="dist"></param>
    ''' <param name="time"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RowAtLocTime(ByVal dist As Double, ByVal time As Double) As DataRow
        ' THIS CODE ASSUMES THAT VARIABLES ARE IN CROSS SECTIONS  BY TIME AND DISTANCE
        RowAtLocTime = Nothing
        ' find the tolerable distance findex for the given findex
        Dim aTable As VaryByLoc = VaryByLocAtTime(time)
        ' Nothing when the set holds no tables. Otherwise the row may be a table row or an
        ' unattached interpolated one, as in RowAtLoc.
        If Not aTable Is Nothing Then
            RowAtLocTime = aTable.RowAtLoc(dist)
        End If
    End Function

#End Region

#Region " XS Methods "

    ''' <summary>
    ''' adds a VaryByLoc to the set of VaryByLocs and Times of the VaryByLocTime
    ''' </summary>
    ''' <param name="dataTable">VaryByLoc to be added to the VaryByLoc dictionary for this time step</param>
    ''' <param name="time">time of the VaryByLoc</param>
    ''' <returns>number of DataTables in VaryByLocTime</returns>
    Friend Function AddVaryByLoc(ByVal dataTable As VaryByLoc, ByVal time As Double) As Integer
        ' Returns 0 on any failure, so the success count, always 1 or more, is unambiguous. An
        ' invalid table leaves InvalidVaryByLoc set by Validate.
        If VaryByLoc.Validate(dataTable) Then
            ' Times must rise strictly, so a time equal to the last is rejected.
            If LastTime() < time Then
                ' add VaryByLoc to Tables and its time to Times
                MyBase.Tables.Add(dataTable)
                ' Tables.Add runs first, so if it throws for a table already in another
                ' DataSet, Times is left unchanged and the two lists stay in step.
                mTimes.Add(time)
                ' remove existing cached times
                Me.ClearCache()
                Return MyBase.Tables.Count
            Else
                SrfrAPI.SrfrErrorMsg = "Time not monotonically increasing"
                ' Replaces the code Validate left, since the table itself passed.
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidParameter
                Return 0
            End If ' time is later than previous times
        Else
            Return 0
        End If ' VaryByLoc is valid

    End Function ' AddXSAtTime

    Friend Function GetVaryByLoc(ByVal time As Double) As VaryByLoc
        GetVaryByLoc = Nothing
        ' IndexOf needs an exact Double match, so a time between entries gives Nothing rather
        ' than a nearby table.
        Dim index As Integer = mTimes.IndexOf(time)
        ' Also guards against a Times list longer than Tables.
        If -1 < index AndAlso index < MyBase.Tables.Count Then
            GetVaryByLoc = CType(MyBase.Tables(index), VaryByLoc)
        End If ' index thru all VaryByLocs for this time
    End Function ' VaryByLoc

    ''' <summary>
    ''' tests the DataSet
    ''' </summary>
    ''' <param name="dataSet">DataSet to be tested</param>
    ''' <returns>True if all tests pass</returns>
    ''' <remarks>VaryByLocs are not tested for in VaryWithDistance VaryByLocTimes</remarks>
    Public Overloads Shared Function Validate(ByVal dataSet As DataSet) As Boolean
        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
        If dataSet Is Nothing Then
            SrfrAPI.SrfrErrorMsg = "VaryByLocTime is Nothing"
            Return False
        ElseIf TypeOf dataSet IsNot VaryByLocTime Then
            SrfrAPI.SrfrErrorMsg = "DataSet is not VaryByLocTime"
            Return False
        End If ' not VaryByLocTime

        Dim aSet As VaryByLocTime = CType(dataSet, VaryByLocTime)
        ' validate each table
        Dim aTable As DataTable
        For Each aTable In aSet.Tables
            If Not VaryByLoc.Validate(aTable) Then
                ' Prefixes the table's own message with its name; for example, a table named A
                ' gives "A - 1st distance must be 0.0". The code stays InvalidVaryByLoc.
                SrfrAPI.SrfrErrorMsg = aTable.TableName & " - " & SrfrAPI.SrfrErrorMsg
                Return False
            End If ' table is not valid
        Next ' VaryByLoc

        Dim aTimes As ReadOnlyCollection(Of Double) = aSet.Times
        If aTimes Is Nothing Then
            SrfrAPI.SrfrErrorMsg = "Times list is Nothing"
            Return False
        End If ' no Times list
        If aSet.Tables.Count <> aTimes.Count Then
            SrfrAPI.SrfrErrorMsg = "Table count <> Time count"
            Return False
        Else
            Dim count As Integer = aTimes.Count
            If 0 < count Then
                Dim time As Double = CDbl(aTimes(0))
                ' Unlike distance, the first time need not be 0.0; any non-negative value
                ' passes.
                If time < 0 Then
                    SrfrAPI.SrfrErrorMsg = "1st time is negative"
                    Return False
                End If ' 1st time is negative
                Dim i As Integer
                For i = 1 To count - 1
                    ' Equal times fail as well.
                    If CDbl(aTimes(i)) <= time Then
                        SrfrAPI.SrfrErrorMsg = "Times do not increase monotonically"
                        Return False
                    End If ' decreasing times
                    time = CDbl(aTimes(i))
                Next ' time i
            End If ' multiple times
        End If ' tables match times
        SrfrAPI.ClearSrfrErrors()
        Return True
    End Function

    ''' <summary>
    ''' resets caches to initial condition
    ''' </summary>
    Public Sub ClearCache()
        ' Every member table's ClearCache calls this, so a row change in any table also drops
        ' this cache.
        mVaryByLocAtTime = Nothing
        mAtTime = -Double.Epsilon
    End Sub

#End Region

End Class ' VaryByLocTime
