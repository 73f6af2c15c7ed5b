Imports System.Collections.ObjectModel

''' <summary>
''' Holds the ascending lists of distance and time disturbances that split the simulation into
''' steps. Both lists are Nothing until CoalesceDisturbances or an Add call creates them.
''' </summary>
Friend Class Continuum

    Private mCrossSection As CrossSection
    Private mRoughness As Roughness
    Private mInfiltration As Infiltration
    Private mInflow As Inflow

    Private mSolutionModel As SolutionModel

    Private mDistProximity As Double
    Private mTimeProximity As Double
    ''' <summary>
    ''' Divisor of CellWidth for the distance step, taking the values 1, 2, 4 or 8. Only the
    ''' constructor sets it to 1 and LocateNextDisturbance only raises it, so a later
    ''' CoalesceDisturbances keeps the refinement already reached.
    ''' </summary>
    Private mCellWidthDiv As Double

    ' Each dist can be thought of as an individual continuum
    Private mDists As List(Of Double) = Nothing
    Private mTimes As List(Of Double) = Nothing

    Public Sub New(ByVal crossSection As CrossSection, _
                      ByVal roughness As Roughness, _
                      ByVal infiltration As Infiltration, _
                      ByVal inflow As Inflow, _
                      ByVal solmod As SolutionModel)
        mCrossSection = crossSection
        mRoughness = roughness
        mInfiltration = infiltration
        mInflow = inflow
        mSolutionModel = solmod
        mCellWidthDiv = 1
    End Sub

#Region "Continuum - Dists"

    ''' <summary>
    ''' The list must exist, since AsReadOnly on Nothing throws. The result wraps the live list, so
    ''' later adds and clears show through it.
    ''' </summary>
    Public ReadOnly Property Dists() As ReadOnlyCollection(Of Double)
        Get
            Return mDists.AsReadOnly
        End Get
    End Property
    Public Function FirstDist() As Double
        FirstDist = 0
        If mDists IsNot Nothing AndAlso 0 < mDists.Count Then
            FirstDist = mDists(0)
        End If
    End Function
    Public Function LastDist() As Double
        LastDist = 0
        If mDists IsNot Nothing AndAlso 0 < mDists.Count Then
            LastDist = mDists(mDists.Count - 1)
        End If
    End Function
    Public Function Length() As Double
        Length = mCrossSection.Length
    End Function

#End Region

#Region "Continuum - Times"

    Public ReadOnly Property Times() As ReadOnlyCollection(Of Double)
        Get
            Return mTimes.AsReadOnly
        End Get
    End Property
    Public Function FirstTime() As Double
        FirstTime = 0
        If mTimes IsNot Nothing AndAlso 0 < mTimes.Count Then
            FirstTime = mTimes(0)
        End If
    End Function
    ''' <summary>
    ''' Setting overwrites the largest time without re-sorting, so the new value must not fall below
    ''' the entry before it. With no times the set does nothing.
    ''' </summary>
    Public Property LastTime() As Double
        Get
            LastTime = 0
            If mTimes IsNot Nothing AndAlso 0 < mTimes.Count Then
                LastTime = mTimes(mTimes.Count - 1)
            End If
        End Get
        Set(ByVal value As Double)
            If mTimes IsNot Nothing AndAlso 0 < mTimes.Count Then
                mTimes(mTimes.Count - 1) = value
            End If
        End Set
    End Property

#End Region

#Region "Continuum - Solution Model"

    Public Function CellDensity() As Integer
        CellDensity = mSolutionModel.CellDensity
    End Function
    Public ReadOnly Property CellWidth() As Double
        Get
            ' For example, length 200 with CellDensity 50 gives 4. A CellDensity of zero gives an
            ' infinite or NaN width.
            CellWidth = mCrossSection.Length / mSolutionModel.CellDensity
        End Get
    End Property

#End Region

    '*****************************       CONTINUUM       ********************************

    '**************************************************************
    '* SUB:  CoalesceDisturbances(distProximity, timeProximity)
    '* DOES: Discovers the time-space disturbances of all relevant
    '* DOES: input functions and coalesces them into the least number
    '* DOES: of vertices.
    '* NOTE: Changing the parameters before this routine is called
    '* NOTE: will not affect the discovered disturbances until the
    '* NOTE: next time this routine is called.
    '**************************************************************
    Public Sub CoalesceDisturbances( _
                    ByVal distProximity As Double, _
                    ByVal timeProximity As Double)

        ' The Continuum can now be constructed with great detail
        mDistProximity = distProximity
        mTimeProximity = timeProximity

        ' Reinitialize all disturbance lists
        ClearContinuum()

        ' Add Cross-Sectional elevation disturbances to the continuum.
        Dim dists As ReadOnlyCollection(Of Double) = mCrossSection.ElevationDists
        ' Call order sets precedence. A later distance is dropped when it lies within
        ' distProximity of an interior point already added, so elevation points win.
        AddDists(dists, distProximity)
        ' Add Cross-Sectional geometry disturbances to the continuum.
        dists = mCrossSection.CrossSectionDists()
        AddDists(dists, distProximity)
        ' Add Roughness disturbances to the continuum.
        dists = mRoughness.RoughnessDists()
        AddDists(dists, distProximity)
        ' Add Infiltration disturbances to the continuum.
        dists = mInfiltration.InfiltrationDists()
        AddDists(dists, distProximity)
        ' Add Inflow disturbances to the continuum.
        dists = mInflow.InflowDists(CellWidth)
        AddDists(dists, distProximity)
        ' Add Solution Model disturbances to the continuum.
        dists = mSolutionModel.SolutionModelDists()
        AddDists(dists, distProximity)


        ' Add Cross-Sectional elevation disturbances to the continuum.
        Dim times As ReadOnlyCollection(Of Double) = mCrossSection.ElevationTimes()
        ' Times are not seeded, and earlier sources take precedence here too.
        AddTimes(times, timeProximity)
        ' Add Cross-Sectional geometry disturbances to the continuum.
        times = mCrossSection.CrossSectionTimes()
        AddTimes(times, timeProximity)
        ' Add Roughness disturbances to the continuum.
        times = mRoughness.RoughnessTimes()
        AddTimes(times, timeProximity)
        ' Add Infiltration disturbances to the continuum.
        times = mInfiltration.InfiltrationTimes()
        AddTimes(times, timeProximity)
        ' Add Inflow disturbances to the continuum.
        times = mInflow.InflowTimes(mCrossSection.Width)
        AddTimes(times, timeProximity)
        ' Add Solution Model disturbances to the continuum.
        times = mSolutionModel.SolutionModelTimes()
        AddTimes(times, timeProximity)
        ' These are UNCOALESCED times.
        ' When COALESCED times are added the list will be sorted and new
        ' nodes that coalesce too closely with existing nodes will be prevented.

        ' Coalesce a time disturbance above this for the first time.
        Dim sTimeDisturbance As New List(Of Double)
        ' Double.MaxValue exceeds every real time, so the next-time searches find an entry after
        ' any finite time. AddTimeDisturbance adds it only when a time list already exists.
        sTimeDisturbance.Add(Double.MaxValue)
        AddTimeDisturbance(sTimeDisturbance)
    End Sub

    ''' <summary>
    ''' The interval is open, so a point exactly range away does not count. Returns False when there
    ''' is no list or when range is not positive.
    ''' </summary>
    Public Function NearDistDisturbance(ByVal dist As Double, ByVal range As Double) As Boolean
        NearDistDisturbance = False
        If mDists IsNot Nothing Then
            For Each x As Double In mDists
                ' if within x of a disturbance then return true
                If x - range < dist And dist < x + range Then
                    Return True
                End If
            Next
        End If
    End Function
    Public Function TimeTooltip(ByVal time As Double) As String
        TimeTooltip = mInflow.TimeTooltip(time, mCrossSection.Width)
    End Function
    Public Function DistTooltip(ByVal dist As Double) As String
        DistTooltip = mInflow.DistTooltip(dist)
    End Function

    '*****************************       CONTINUUM       ********************************

    '==========================================================
    '= SUB:  LocateNextDisturbance(DXA, DT, ByRef dist, ByRef time) =
    '= DOES: Locates the next time-space disturbance.         =
    '==========================================================
    Public Sub LocateNextDisturbance(ByVal DXA As Double, ByVal DT As Double, _
                                         ByRef dist As Double, ByRef time As Double)
        ' Advances dist and time in place. Both lists must exist and be sorted. Each search takes
        ' the first entry above the current value, or the last entry when none is larger.
        Dim nextDist As Double
        Dim nextTime As Double

        Dim ar As Double = mInflow.InflowRate(time)
        Dim al As Double = mInflow.InflowRate(time + 1)

        ' Keeps the entry values because dist and time are overwritten before the inflow-cutoff
        ' step, which restarts from them.
        Dim prev = New With {.dist = dist, .time = time}

        For Each x As Double In mDists
            nextDist = x
            If dist < nextDist Then
                Exit For
            End If
        Next

        Dim DX As Double = CellWidth / mCellWidthDiv

        ' When the next disturbance is within one cell, the step lands on it. If both ends are
        ' disturbances it stops halfway instead: dist 10 with next 11 gives 10.5, then 11.
        If nextDist <= (dist + DX) Then
            If ContainsDistDisturbance(dist) Then
                If ContainsDistDisturbance(nextDist) Then
                    dist = dist + (nextDist - dist) / 2 ' Put dist in the center
                Else
                    dist = nextDist                         ' Next to a disturbance
                End If
            Else
                dist = nextDist
            End If
        ElseIf nextDist < (dist + DX * 2) Then
            If nextDist < mDists(mDists.Count - 1) Then
                dist = (dist + nextDist) / 2
            Else
                ' For the downstream-most disturbance
                If nextDist < (dist + DX * 1.5) Then
                    dist = nextDist
                Else
                    dist = (dist + nextDist) / 2
                End If
            End If
        Else
            ' The checks run from finest to coarsest so each call refines at most one level. In
            ' the reverse order a value of 1 would cascade to 8 in one call. At dist 0, time/dist
            ' is infinite or NaN, so no check passes.
            If (DX / 2) < DXA Then
                Const C7 As Double = 15 / 2
                Const C3 As Double = 7 / 2
                Const C1 As Double = 3 / 2

                Dim LHS As Double = (time / dist)
                Dim RHS As Double = (DT / DXA)

                If LHS * C7 < RHS AndAlso mCellWidthDiv = 4 Then
                    mCellWidthDiv = 8
                    DX = DX / 2
                End If

                If LHS * C3 < RHS AndAlso mCellWidthDiv = 2 Then
                    mCellWidthDiv = 4
                    DX = DX / 2
                End If

                If LHS * C1 < RHS AndAlso mCellWidthDiv < 2 Then
                    mCellWidthDiv = 2
                    DX = DX / 2
                End If
            End If

            ' At the coarsest level with inflow on, a halving of inflow within one time unit
            ' refines once. Otherwise the step is capped at 2*DXA, so DX 4 with DXA 1.5 gives 3.
            If 1 = mCellWidthDiv AndAlso 0 < ar Then
                If al <= (ar / 2) Then
                    mCellWidthDiv = 2
                    DX = DX / 2
                ElseIf 0 < DXA And 2 * DXA < DX Then
                    DX = 2 * DXA
                End If
            End If

            dist = dist + DX
        End If

        ' Locate next time
        For Each xTime As Double In mTimes
            nextTime = xTime
            If time < nextTime Then
                Exit For
            End If
        Next

        ' Simulations stop getting the next node due to an impossible time-step when the
        ' advancing inflow changes from positive to zero.
        If ar > 0 AndAlso al <= 0 Then
            ' DT/8 is clamped to the range 5 to 60: DT 200 gives 25 and DT 1000 gives 60. The time
            ' found above is replaced.
            Dim DTf = DT / 8
            If 5 > DTf Then DTf = 5
            If 60 < DTf Then DTf = 60
            nextTime = prev.time + DTf
            ' For example, DXA 2, DT 200 and DTf 25 give a move of 0.015625. When DXA is not
            ' positive, dist keeps the value from the distance step.
            If 0 < DXA Then dist = prev.dist + DXA * DTf / (DT * 16)
        End If

        time = nextTime
    End Sub

    ''' <summary>
    ''' Returns the last entry when none is larger and 0 when the list is empty. Throws when there
    ''' is no list.
    ''' </summary>
    Public Function LocateNextTimeDisturbance(ByVal time As Double) As Double
        Dim nextTime As Double

        ' Locate next time
        For Each xTime As Double In mTimes
            nextTime = xTime
            If time < nextTime Then
                Exit For
            End If
        Next

        Return nextTime
    End Function

    '*****************************       CONTINUUM       ********************************
    Public Sub AddDistDisturbance(ByVal dist As Double)
        ' The first call creates a list holding only dist, without the 0 and Length endpoints. A
        ' dist just below an interior entry moves that entry down and adds nothing.
        If mDists Is Nothing Then
            mDists = New List(Of Double)
        Else
            ' Attempt to replace disturbances within mDistProximity of other disturbances
            For i = 1 To mDists.Count - 2
                If mDists(i) - mDistProximity < dist And dist < mDists(i) Then
                    mDists(i) = dist
                    Exit Sub
                End If
            Next
        End If
        ' Do not add a disturbance that is already contained.
        If Not mDists.Contains(dist) Then
            mDists.Add(dist)
        End If
        ' Keeping disturbances sorted wastes time and can be done only when all disturbances are arranged since
        ' the last traversal.
        mDists.Sort()
    End Sub
    Public Sub RemoveDistDisturbance(ByVal dist As Double)
        If mDists Is Nothing Then Exit Sub
        ' Exit Sub must follow Remove, because continuing a For Each over a modified List throws
        ' InvalidOperationException.
        For Each x As Double In mDists
            If dist = x Then
                mDists.Remove(x)
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Uses exact Double equality, so a stepped midpoint matches only an identical stored value.
    ''' </summary>
    Public Function ContainsDistDisturbance(ByVal dist As Double) As Boolean
        ContainsDistDisturbance = False
        If mDists Is Nothing Then Exit Function
        Return mDists.Contains(dist)
    End Function

    '*****************************       CONTINUUM       ********************************
    Friend Sub AddTimeDisturbance(ByVal times As List(Of Double))
        ' When no list exists, the call only creates an empty one and the given times are not
        ' added. Unlike AddTimes, any existing time, including 0, can suppress a close one.
        If times Is Nothing Then Exit Sub
        If mTimes Is Nothing Then
            mTimes = New List(Of Double)
        Else
            ' Disturbance will not be added if a disturbance exists within mTimeProximity in time.
            For Each timeIn As Double In times
                Dim contains As Boolean = False
                For Each time As Double In mTimes
                    ' If this time is close to another then quit
                    If Utilities.ThisClose(timeIn, time, mTimeProximity) Then
                        contains = True
                        Exit For
                    End If
                Next
                ' Do not add a disturbance that is already contained.
                If Not contains Then
                    If Not mTimes.Contains(timeIn) Then
                        mTimes.Add(timeIn)
                    End If
                End If
            Next
        End If
        ' Ascending order makes the first larger entry the nearest.
        mTimes.Sort()
    End Sub
    Public Sub RemoveTimeDisturbance(ByVal time As Double)
        If mTimes Is Nothing Then Exit Sub
        ' Leave the loop immediately after Remove, as in RemoveDistDisturbance.
        For Each x As Double In mTimes
            If time = x Then
                mTimes.Remove(x)
                Exit Sub
            End If
        Next
    End Sub
    Public Function ContainsTimeDisturbance(ByVal time As Double) As Boolean
        ContainsTimeDisturbance = False
        If mTimes Is Nothing Then Exit Function
        Return mTimes.Contains(time)
    End Function

    Private Sub ClearContinuum()
        ClearDists()
        ClearTimes()
    End Sub
    Private Sub ClearDists()
        ' Clearing also empties collections handed out earlier by Dists.
        If mDists IsNot Nothing Then
            mDists.Clear()
            mDists = Nothing
        End If
    End Sub
    Private Sub ClearTimes()
        If mTimes IsNot Nothing Then
            mTimes.Clear()
            mTimes = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Seeds 0 and Length on first use. The proximity test skips the first and last entries, so
    ''' points near the ends are kept. Points at or beyond Length are dropped.
    ''' </summary>
    Private Sub AddDists(ByVal dists As ReadOnlyCollection(Of Double), ByVal distProximity As Double)
        Dim newD As Double
        If Not dists Is Nothing Then
            ' Before adding dists vertices the simulation band is established
            If mDists Is Nothing Then
                mDists = New List(Of Double)
                mDists.Add(0)
                mDists.Add(Length)
            End If

            ' Disturbance will not be added if a disturbance
            ' already exists within distProximity in d.
            For Each xdist As Double In dists

                newD = xdist
                ' To protect against a crazy situation in CrossSectionDisturbances
                If Utilities.ThisClose(newD, Length, 0.01) Then
                    newD = Length
                Else
                    ' Rounds up to hundredths, so 12.341 becomes 12.35.
                    newD = Math.Ceiling(newD * 100) / 100
                End If

                Dim contains As Boolean = False
                Dim xd As Double
                For i = 1 To mDists.Count - 2
                    xd = mDists(i)
                    ' If this dist is close to another then quit
                    If Utilities.ThisClose(newD, xd, distProximity) Then
                        contains = True
                        Exit For
                    End If
                Next

                ' Do not add a disturbance that is already contained.
                If Not contains Then
                    If Not mDists.Contains(newD) AndAlso newD < Length Then
                        mDists.Add(newD)
                    End If
                End If
            Next

            ' Keeping disturbances sorted wastes time and can be done only when all disturbances are arranged since
            ' the last traversal.
            mDists.Sort()
        End If
    End Sub

    Private Sub AddTimes(ByVal times As ReadOnlyCollection(Of Double), ByVal timeProximity As Double)
        If times IsNot Nothing Then
            If mTimes Is Nothing Then
                mTimes = New List(Of Double)
            End If
            ' Disturbance will not be added if a disturbance exists within timeProximity in time.
            For Each xt As Double In times
                Dim contains As Boolean = False
                For Each x As Double In mTimes
                    ' Times that are not positive suppress nothing. With 0 present and a proximity
                    ' of 5, a time of 2 is still added.
                    If 0 < x Then
                        ' If this time is close to another then quit
                        If Utilities.ThisClose(xt, x, timeProximity) Then
                            contains = True
                            Exit For
                        End If
                    End If
                Next

                ' Do not add a disturbance that is already contained.
                If Not contains Then
                    If Not mTimes.Contains(xt) Then
                        mTimes.Add(xt)
                    End If
                End If

            Next
            ' Keeping disturbances sorted wastes time and can be done only when all disturbances are arranged since
            ' the last traversal.
            mTimes.Sort()
        End If
    End Sub


End Class
