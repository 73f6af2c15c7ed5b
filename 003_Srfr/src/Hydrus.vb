''' <summary>
''' Tabulated-rate infiltration that also keeps a time-indexed data set of per-location tables. Each
''' table holds a "HYDRUS Project" string column.
''' </summary>
Public Class Hydrus
    Inherits TabulatedRate
    Public Const sHydrus As String = "Hydrus"
    Public Const sHydrusProject As String = "HYDRUS Project"

    Private mHydrusDataSet As VaryByLocTime = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Protected ReadOnly Property HydrusDataSet() As VaryByLocTime
        Get
            Return mHydrusDataSet
        End Get
    End Property

    '' <summary>
    '' AddHydrusTable adds the provided time and creates a VaryByLoc table 
    '' on the VaryByLocTime HydrusDataSet at that time
    '' </summary>
    '' <param name="type">Provide the LocTypes - Node, Edge, etc.</param>
    '' <param name="time">Provide the desired output time in seconds</param>
    '' <remarks>The time value is returned from this function</remarks>
    '' <returns>A VaryByLoc table is returned that specifies a point input at an exact time.</returns>
    '' <seealso cref="AddInfiltrationTable">AddInfiltrationTable</seealso> 
    '' <seealso cref="AddInfiltrationRow">AddInfiltrationRow</seealso> 
    '' <seealso cref="InfiltrationDataSet">InfiltrationDataSet</seealso>
    Public Overridable Overloads Function AddHydrusTable( _
       ByVal [type] As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        ' A negative time is stored as 0. Because time is ByRef, the caller gets the clamped value
        ' back.
        If time < 0.0 Then
            time = 0.0
        End If

        ' The data set is created on the first add. After ClearHydrusDataSet it is Nothing again,
        ' so the next add starts a new one.
        If mHydrusDataSet Is Nothing Then
            mHydrusDataSet = New VaryByLocTime()
            mHydrusDataSet.DataSetName = "Hydrus Project Table"
        End If

        Dim at As New VaryByLoc([type])
        at.Columns.Add(sHydrusProject, GetType(String))
        ' The name is built from the clamped time, so -5 gives "Time 0 sec" and 30.5 gives "Time
        ' 30.5 sec".
        at.TableName = "Time " & time.ToString & " sec"
        mHydrusDataSet.AddVaryByLoc(at, time)

        Return at
    End Function

    '' <summary>
    '' CreateHydrusVariations creates a VaryByLoc table 
    '' on the VaryByLocTime HydrusDataSet
    '' </summary>
    '' <param name="type">Provide the LocTypes - Node, Edge, etc.</param>
    '' <remarks>The Hydrus project files are specified on a node basis.  The variations in time
    '' are done on the infiltration rate tables.</remarks>
    '' <returns>A VaryByLoc table configured for Hydrus projects.</returns>
    Public Overridable Overloads Function CreateHydrusVariations( _
       ByVal [type] As VaryByLoc.LocTypes) As VaryByLoc
        ' Unlike AddHydrusTable, this table is not added to the data set. It is always named for
        ' time 0 and has no rows.
        Dim at As New VaryByLoc([type])

        ' Define columns
        at.Columns.Add(sHydrusProject, GetType(String))
        at.TableName = "Time 0 sec"

        Return at
    End Function

    ''' <summary>
    ''' This does nothing when no data set exists, so it can be called more than once.
    ''' </summary>
    Public Sub ClearHydrusDataSet()
        If Not mHydrusDataSet Is Nothing Then
            mHydrusDataSet.Clear()
            mHydrusDataSet.Tables.Clear()
            mHydrusDataSet.Dispose()
            mHydrusDataSet = Nothing
        End If
    End Sub
    ''   <summary>
    ''   Return all model times over which infiltration is modeled
    ''  </summary>
    Public Overrides Overloads Function InfiltrationTimes() As System.Collections.ObjectModel.ReadOnlyCollection(Of Double)
        Dim times As System.Collections.ObjectModel.ReadOnlyCollection(Of Double) = Nothing
        If Not mHydrusDataSet Is Nothing Then
            times = DirectCast(mHydrusDataSet.Times, System.Collections.ObjectModel.ReadOnlyCollection(Of Double))
        End If

        ' With no data set, or no times from it, callers still get exactly one time, 0.
        If times Is Nothing Then
            Dim tmp As New List(Of Double)
            tmp.Add(0.0)
            times = DirectCast(tmp.AsReadOnly, System.Collections.ObjectModel.ReadOnlyCollection(Of Double))
        End If
        Return times
    End Function
    ''   <summary>
    ''   Return all dists over which infiltration is modeled
    ''  </summary>
    Public Overrides Overloads Function InfiltrationDists() As System.Collections.ObjectModel.ReadOnlyCollection(Of Double)
        Dim dists As System.Collections.ObjectModel.ReadOnlyCollection(Of Double) = Nothing

        If Not mHydrusDataSet Is Nothing Then
            If 0 < mHydrusDataSet.Tables.Count Then
                ' Only the first table supplies the distances, and only when its runtime type is
                ' exactly VaryByLoc. Any other case falls back to a single distance of 0.
                If mHydrusDataSet.Tables(0).GetType Is GetType(VaryByLoc) Then
                    Dim vbldt As VaryByLoc = DirectCast(mHydrusDataSet.Tables(0), VaryByLoc)
                    dists = vbldt.Dists()
                End If
            End If
        End If

        If dists Is Nothing Then
            Dim tmp As New List(Of Double)
            tmp.Add(0.0)
            dists = DirectCast(tmp.AsReadOnly, System.Collections.ObjectModel.ReadOnlyCollection(Of Double))
        End If
        Return dists
    End Function
End Class
