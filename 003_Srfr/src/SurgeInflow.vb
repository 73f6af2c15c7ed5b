Imports System.Collections.ObjectModel

''' <summary>
''' Surge inflows represent water applied intermittently.  Surges can be
''' defined by on and off times, or by cutoff distances that end a surge when
''' the advance reaches them.  While a surge is on, the inflow rate is the
''' surge's inflow rate; while it is off, the inflow rate is zero.
''' </summary>
Public Class SurgeInflow
    Inherits Inflow   '    Inherits from the inflow class.
    Public Const sSurgeInflow As String = "Surge Inflow"
    ''' <summary>
    ''' sOnTime, sOffTime and sQin are the column names of every surge table, and all reads and
    ''' writes look columns up by these strings.
    ''' </summary>
    Public Const sOnTime As String = "On Time (s)"
    Public Const sOffTime As String = "Off Time (s)"
    Public Const sQin As String = "Qin (m³/s)"

    ''' <summary>
    ''' Time that the next surge will switch from off to on.
    ''' </summary>
    Private mNextSurgeOnTime As Double
    ''' <summary>
    ''' Length in seconds of each surge repeated after the cutoff-distance surges are used up.
    ''' TimestepComplete also uses it as the off period between those repeated surges.
    ''' </summary>
    Private mSurgeOnTime As Double
    ''' <summary>
    ''' TimestepComplete builds this table during the run, with one row per surge in on-time
    ''' order. An off time of Double.MaxValue marks a surge whose cutoff distance has not been
    ''' reached yet.
    ''' </summary>
    Private mSimulationSurgeTable As VaryByTime
    Private mSurgeTimeTable As VaryByTime
    Private mSurgeDistanceTable As VaryByLoc

    Public Property SurgeOnTime() As Double
        Get
            Return mSurgeOnTime
        End Get
        Set(ByVal Value As Double)
            mSurgeOnTime = Value
        End Set
    End Property

    Public ReadOnly Property SimulationSurgeTable() As VaryByTime
        Get
            Return mSimulationSurgeTable
        End Get
    End Property

    Protected ReadOnly Property SurgeTimeTable() As VaryByTime
        Get
            Return mSurgeTimeTable
        End Get
    End Property

    Protected ReadOnly Property SurgeDistanceTable() As VaryByLoc
        Get
            Return mSurgeDistanceTable
        End Get
    End Property

    '    Removes all defined surge times.
    '-------------------------------------------------------------------------
    Public Sub ClearSurgeTimeTable()
        ' Setting the field to Nothing matters: AddSurgeTimeEntry builds the columns only when
        ' the table is Nothing, so the next entry starts a fresh table.
        If Not mSurgeTimeTable Is Nothing Then
            mSurgeTimeTable.Clear()
            mSurgeTimeTable.Dispose()
            mSurgeTimeTable = Nothing
        End If
    End Sub

    '    Removes all defined surge distances.
    '-------------------------------------------------------------------------
    Public Sub ClearSurgeDistanceTable()
        ' AddSurgeDistanceEntry likewise rebuilds its table and columns only when this field
        ' is Nothing.
        If Not mSurgeDistanceTable Is Nothing Then
            mSurgeDistanceTable.Clear()
            mSurgeDistanceTable.Dispose()
            mSurgeDistanceTable = Nothing
        End If
    End Sub

    '    Adds a surge defined by its on time, off time and inflow rate.
    '-------------------------------------------------------------------------
    Public Sub AddSurgeTimeEntry(ByVal OnTime As Double, ByVal OffTime As Double, ByVal Qin As Double)
        Dim dr As DataRow

        ' Reject negative times, non-positive inflows or an off time before the on time.
        If 0 <= OnTime And OnTime < OffTime And 0 < Qin Then
            ' The first accepted entry creates the table, and column 0 of VaryByTime is
            ' renamed to hold the on time.
            If mSurgeTimeTable Is Nothing Then
                mSurgeTimeTable = New VaryByTime
                mSurgeTimeTable.Columns(0).ColumnName = sOnTime
                mSurgeTimeTable.Columns.Add(sOffTime, GetType(Double))
                mSurgeTimeTable.Columns.Add(sQin, GetType(Double))
                ' A distance table takes precedence for mQ0. AddSurgeDistanceEntry sets mQ0
                ' whenever it creates its table, so here mQ0 is set only when no distance
                ' table exists.
                If mSurgeDistanceTable Is Nothing Then
                    '           Make the default initial inflow the same as the first Qin in the table.
                    mQ0 = Qin
                End If
            End If

            'create new datarow and add it as a row to this instances datatable
            dr = mSurgeTimeTable.NewRow
            dr.Item(sOnTime) = OnTime
            dr.Item(sOffTime) = OffTime
            dr.Item(sQin) = Qin
            mSurgeTimeTable.Rows.Add(dr)
        End If
        ' The count is rebuilt from both tables on every call, even when the entry was
        ' rejected, so it equals the total rows in both tables.
        mNumberOfSurges = 0
        If Not mSurgeDistanceTable Is Nothing Then mNumberOfSurges += mSurgeDistanceTable.Rows.Count
        If Not mSurgeTimeTable Is Nothing Then mNumberOfSurges += mSurgeTimeTable.Rows.Count
    End Sub

    '    Adds a surge defined by its cutoff distance and inflow rate.
    '-------------------------------------------------------------------------
    Public Sub AddSurgeDistanceEntry(ByVal Distance As Double, ByVal Qin As Double)
        Dim dr As DataRow

        ' An entry with a zero or negative distance or inflow is dropped without an error.
        If 0 < Distance And 0 < Qin Then
            If mSurgeDistanceTable Is Nothing Then
                mSurgeDistanceTable = New VaryByLoc(VaryByLoc.LocTypes.ByDist)
                mSurgeDistanceTable.Columns.Add(sQin, GetType(Double))
                '    Make the default initial inflow the same as the first Qin in the table.
                mQ0 = Qin
            End If

            'create new datarow and add it as a row to this instances datatable
            dr = mSurgeDistanceTable.NewRow
            dr.Item("Dist (m)") = Distance
            dr.Item(sQin) = Qin
            mSurgeDistanceTable.Rows.Add(dr)
        End If

        mNumberOfSurges = 0
        If Not mSurgeDistanceTable Is Nothing Then
            mNumberOfSurges += mSurgeDistanceTable.Rows.Count
        End If
        If Not mSurgeTimeTable Is Nothing Then
            mNumberOfSurges += mSurgeTimeTable.Rows.Count
        End If
    End Sub

    '    Builds a time / inflow rate table from the simulation surge table.
    '    Each surge gives a point at its on time, a point just before its
    '    off time and a zero inflow point at its off time.
    '-------------------------------------------------------------------------
    Public Overrides Function SimulationInflowTable() As VaryByTime
        ' This is rebuilt on each call from SimulationSurgeTable, so it holds only the surges
        ' TimestepComplete has added so far.
        Dim surgetimedata As New VaryByTime
        surgetimedata.Columns.Add(sQ0, GetType(Double))
        Dim On_time As Double
        Dim OffTime As Double
        Dim Q As Double
        For Each dr1 As DataRow In SimulationSurgeTable.Rows
            On_time = CDbl(dr1.Item(sOnTime))
            OffTime = CDbl(dr1.Item(sOffTime))
            Q = CDbl(dr1.Item(sQin))

            Dim dr2 As DataRow = surgetimedata.NewRow
            dr2.Item("Time (s)") = On_time
            dr2.Item(sQ0) = Q
            surgetimedata.Rows.Add(dr2)

            dr2 = surgetimedata.NewRow
            ' The point one second before the off time keeps the rate flat through the surge,
            ' so linear interpolation gives a near-step drop instead of a ramp. For on 0, off
            ' 600 and Qin 0.05 the points are (0, 0.05), (599, 0.05) and (600, 0).
            dr2.Item("Time (s)") = OffTime - 1
            dr2.Item(sQ0) = Q
            surgetimedata.Rows.Add(dr2)

            dr2 = surgetimedata.NewRow
            dr2.Item("Time (s)") = OffTime
            dr2.Item(sQ0) = 0
            surgetimedata.Rows.Add(dr2)

        Next
        Return surgetimedata
    End Function

    '    Calculates the inflow rate at time T.  The values in the surge
    '    tables are in seconds and m^3/s.
    '-------------------------------------------------------------------------
    Public Overrides Function InflowRate(ByVal T As Double) As Double
        Dim Qin As Double = 0

        ' Surges already placed in the simulation table are checked before the user tables.
        ' The first row whose interval holds T gives the rate.
        If Not mSimulationSurgeTable Is Nothing Then
            For Each Dr As DataRow In mSimulationSurgeTable.Rows
                Dim t_on As Double = CDbl(Dr.Item(sOnTime))
                Dim Toff As Double = CDbl(Dr.Item(sOffTime))
                Dim Q = CDbl(Dr.Item(sQin))
                Dim TSurge As Double = Toff - t_on
                ' The interval is half-open, so at exactly the off time this row no longer
                ' applies.
                If t_on <= T And T < Toff Then
                    Qin = Q
                    Return Qin
                End If
            Next
        End If
        '    If in an on time period then give it as Q

        If Not mSurgeTimeTable Is Nothing Then
            For Each Dr As DataRow In mSurgeTimeTable.Rows
                With Dr
                    Dim t_on As Double = CDbl(Dr.Item(sOnTime))
                    Dim Toff As Double = CDbl(Dr.Item(sOffTime))
                    Dim Q = CDbl(Dr.Item(sQin))
                    Dim TSurge As Double = Toff - t_on

                    If t_on <= T And T < Toff Then
                        Qin = Q
                        Return Qin
                    End If
                End With 'dr
            Next 'dr
        End If

        ' With cutoff distances, a time outside every listed surge gives mQ0 only at T = 0 and
        ' zero otherwise.
        If Not mSurgeDistanceTable Is Nothing Then
            If 0 = T Then
                Qin = mQ0
            ElseIf mTco < T Then
                Qin = 0
            End If
        End If
        Return Qin
    End Function

    '    Calculates the volume of water that has been applied up to time T.
    '-------------------------------------------------------------------------
    Public Overrides Function AppliedVolume(ByVal T As Double) As Double
        Dim V As Double = 0

        If Not mSimulationSurgeTable Is Nothing Then
            ' The SimulationSurgeTable holds the surges as they are used in
            ' the simulation, ordered by their on times.
            For Each dr As DataRow In mSimulationSurgeTable.Rows
                Dim On_time As Double = CDbl(dr.Item(sOnTime))
                Dim OffTime As Double = CDbl(dr.Item(sOffTime))
                Dim Q As Double = CDbl(dr.Item(sQin))

                ' Rows must be in on-time order, because the walk stops at the first surge
                ' that has not started. Surges of 0–600 s and 1200–1800 s at 0.05 m³/s give 30
                ' + 15 = 45 m³ at T = 1500.
                If T <= On_time Then
                    Exit For
                ElseIf T < OffTime Then
                    ' A surge still open, with an off time of Double.MaxValue, is counted up
                    ' to T.
                    V += (T - On_time) * Q
                    Exit For
                Else
                    V += (OffTime - On_time) * Q
                End If
            Next
        End If
        Return V
    End Function

    '    Counts the number of surges that have switched on by the time T.
    '-------------------------------------------------------------------------
    Public Overrides Function SurgeNumber(ByVal T As Double) As Integer
        Dim Surges As Integer = 0

        If Not mSimulationSurgeTable Is Nothing Then
            For Each dr As DataRow In mSimulationSurgeTable.Rows
                Dim On_time As Double = CDbl(dr.Item(sOnTime))
                Dim OffTime As Double = CDbl(dr.Item(sOffTime))
                Dim Q As Double = CDbl(dr.Item(sQin))

                ' Look for the current surge and save the order as the number of
                ' surges.
                If T < On_time Then
                    Exit For
                ElseIf T < OffTime Then
                    Surges += 1
                    Exit For
                Else
                    Surges += 1
                End If
            Next
        End If
        Return Surges
    End Function

    Friend Overrides Function InflowDists(ByVal CellWidth As Double) As ReadOnlyCollection(Of Double)
        Dim InflowDistsList As ReadOnlyCollection(Of Double) = Nothing
        Dim distList As New List(Of Double)

        ' Cutoff distances come first, in table order, followed by extra points inside the
        ' first cell.
        If Not mSurgeDistanceTable Is Nothing AndAlso (0 < mSurgeDistanceTable.Rows.Count) Then

            For Each dr As DataRow In mSurgeDistanceTable.Rows
                Dim d As Double = CDbl(dr.Item("Dist (m)"))
                distList.Add(d)
            Next

        End If
        Dim UniformCellCount As Integer = 0
        If 0 < mL Then
            ' Coarse grids get extra points inside the first cell. mL = 100 and CellWidth = 5
            ' give 20 nodes, so the cell is split into 4 parts with points at 1.25, 2.5 and
            ' 3.75. Above 80 nodes no points are added.
            Dim Nodes As Integer = CInt(mL / CellWidth)
            Select Case Nodes
                Case Is <= 40
                    UniformCellCount = 4
                Case Is <= 60
                    UniformCellCount = 3
                Case Is <= 80
                    UniformCellCount = 2
            End Select
        End If
        If 0 < UniformCellCount Then
            For c As Integer = 1 To UniformCellCount - 1
                distList.Add(CellWidth * c / UniformCellCount)
            Next
        End If

        InflowDistsList = distList.AsReadOnly
        Return InflowDistsList
    End Function

    '	Match the distance to a surge cutoff distance and return that tooltip.
    '------------------------------------------------------------------------------------------
    Friend Overrides Function DistTooltip(ByVal dist As Double) As String
        Dim tooltip As String = String.Empty

        If Not mSurgeDistanceTable Is Nothing AndAlso (0 < mSurgeDistanceTable.Rows.Count) Then
            Dim i As Integer = 1
            For Each dr As DataRow In mSurgeDistanceTable.Rows
                ' The match is an exact Double comparison, so dist must be a value taken from
                ' the table. i is the 1-based row number, and no match gives an empty string.
                If dist = CDbl(dr.Item("Dist (m)")) Then
                    tooltip = "Cutoff for Surge #" & i.ToString
                    Exit For
                Else
                    i += 1
                End If
            Next
        End If
        Return tooltip
    End Function

    '	Finds all times that are needed in the Selection interface.
    '------------------------------------------------------------------------------------------
    Friend Overrides Function InflowTimes(ByVal width As Double) As ReadOnlyCollection(Of Double)
        Dim InflowTimesList As ReadOnlyCollection(Of Double) = Nothing
        Dim timeList As New List(Of Double)

        If Not mSurgeTimeTable Is Nothing AndAlso 0 < mSurgeTimeTable.Rows.Count Then
            ' Each time row gives its on and off time. Duplicates are kept, and mTco is
            ' appended last when positive.
            For Each dr As DataRow In mSurgeTimeTable.Rows
                Dim t As Double
                t = CDbl(dr.Item(sOnTime))
                timeList.Add(t)
                t = CDbl(dr.Item(sOffTime))
                timeList.Add(t)
            Next
        End If
        If 0 < mTco Then timeList.Add(mTco)
        InflowTimesList = timeList.AsReadOnly
        Return InflowTimesList
    End Function

    '**************************************************************** TimestepComplete
    '	Updates the simulation surge table at the end of a timestep, using
    '	either the surge distance table or the surge time table.
    '-------------------------------------------------------------------------
    Friend Overrides Function TimestepComplete(ByVal timestep As Timestep) As List(Of Double)
        Dim Ton_time As Double
        Dim ToffTime As Double
        Dim Qexisting As Double
        Dim T As Double
        Dim x As Double
        Dim Q0 As Double
        Dim NewTorF As DataRow
        Dim timedifference As Double
        Dim TimeList As List(Of Double)

        TimeList = MyBase.TimestepComplete(timestep)
        T = timestep.T
        x = timestep.XA
        Q0 = timestep.Qin
        NewTorF = Nothing

        '	If there are surge cutoff distances, end each surge when the advance
        '	reaches its cutoff distance.
        '------------------------------------------------------------------------------
        If Not mSurgeDistanceTable Is Nothing Then

            ' The table is created on the first timestep, and mNextSurgeOnTime = 0 makes the
            ' first distance surge start at time zero.
            If mSimulationSurgeTable Is Nothing Then
                mSimulationSurgeTable = New VaryByTime
                mSimulationSurgeTable.Columns(0).ColumnName = sOnTime
                mSimulationSurgeTable.Columns.Add(sOffTime, GetType(Double))
                mSimulationSurgeTable.Columns.Add(sQin, GetType(Double))
                mNextSurgeOnTime = 0
            End If

            ' Row i of the simulation table pairs with row i of the distance table while
            ' distance surges are being run.
            If mSimulationSurgeTable.Rows.Count <= mSurgeDistanceTable.Rows.Count Then
                Dim row_index As Integer = 0
                For row_index = 0 To mSimulationSurgeTable.Rows.Count - 1
                    NewTorF = mSimulationSurgeTable.Rows(row_index)
                    Ton_time = CDbl(NewTorF.Item(sOnTime))
                    ToffTime = CDbl(NewTorF.Item(sOffTime))
                    ' The next surge has not started yet, so nothing changes this timestep.
                    If T < Ton_time Then Return TimeList
                    'A surge that is on and has no off time yet is the one to be cut off.
                    If Ton_time <= T And ToffTime = Double.MaxValue Then
                        If T < mTco Then

                            Dim Ld_row As DataRow = mSurgeDistanceTable.Rows(row_index)
                            Dim Ld As Double = CDbl(Ld_row.Item("Dist (m)"))
                            '	Surge cutoff distance reached.
                            If Ld <= x Then
                                ToffTime = T
                                timedifference = ToffTime - Ton_time
                                ' The off period equals the surge's on period. A surge on at 0
                                ' that reaches its distance at 900 s turns off at 900, and the
                                ' next starts at 1800.
                                mNextSurgeOnTime = ToffTime + timedifference
                                NewTorF.Item(sOffTime) = ToffTime
                                TimeList.Add(ToffTime)
                                If mNextSurgeOnTime < mTco Then TimeList.Add(mNextSurgeOnTime)

                            End If
                        Else
                            ' At or past mTco the open surge is closed at mTco, whatever the
                            ' advance.
                            ToffTime = mTco
                            timedifference = ToffTime - Ton_time
                            mNextSurgeOnTime = ToffTime + timedifference
                            NewTorF.Item(sOffTime) = ToffTime
                        End If
                        Return TimeList
                    End If
                Next

                ' Add another surge if the cutoff time is not reached and a surge distance remains.
                If T < mTco And row_index < mSurgeDistanceTable.Rows.Count Then
                    Dim SurgeRow As DataRow = mSurgeDistanceTable.Rows(row_index)
                    Qexisting = CDbl(SurgeRow.Item(sQin))
                    NewTorF = mSimulationSurgeTable.NewRow
                    ' The new surge may start later than T. The row walk above then returns
                    ' early until T reaches its on time.
                    NewTorF.Item(sOnTime) = mNextSurgeOnTime
                    'The off time is not known yet.
                    NewTorF.Item(sOffTime) = Double.MaxValue
                    NewTorF.Item(sQin) = Qexisting
                    mSimulationSurgeTable.Rows.Add(NewTorF)
                    Return TimeList
                End If
            End If
            'When all distance surges have been added, repeat surges until the cutoff time.
            If mSimulationSurgeTable.Rows.Count = mSurgeDistanceTable.Rows.Count Then

                Ton_time = mNextSurgeOnTime
                ToffTime = Ton_time + mSurgeOnTime
                While 0 < mSurgeOnTime And ToffTime < mTco
                    NewTorF = mSimulationSurgeTable.NewRow
                    NewTorF.Item(sOnTime) = Ton_time
                    NewTorF.Item(sOffTime) = ToffTime
                    NewTorF.Item(sQin) = mQ0
                    mSimulationSurgeTable.Rows.Add(NewTorF)
                    Ton_time = ToffTime + mSurgeOnTime
                    ToffTime = Ton_time + mSurgeOnTime

                    TimeList.Add(Ton_time)

                    If ToffTime < mTco Then
                        TimeList.Add(ToffTime)
                    End If
                    mNumberOfSurges += 1
                End While

                If Ton_time < Tco Then
                    ' A last surge that would run past the cutoff is cut short at mTco.
                    NewTorF = mSimulationSurgeTable.NewRow
                    NewTorF.Item(sOnTime) = Ton_time
                    NewTorF.Item(sOffTime) = mTco
                    NewTorF.Item(sQin) = mQ0
                    mSimulationSurgeTable.Rows.Add(NewTorF)
                    TimeList.Add(Ton_time)
                    If ToffTime < mTco Then
                        TimeList.Add(ToffTime)
                    End If
                    mNumberOfSurges += 1
                End If
                ' Once rows are added here, the row count exceeds the distance count, so later
                ' timesteps skip both distance blocks.
                Return TimeList
            End If
        End If
        '------------------------------------
        '	If there is a surge time table, find the surge that corresponds to
        '	the current time and add it to the simulation surge table unless it
        '	is already there.
        '------------------------------------------------------------------------------
        Dim simulationsurgerow As DataRow

        If Not mSurgeTimeTable Is Nothing Then
            If mSimulationSurgeTable Is Nothing Then
                mSimulationSurgeTable = New VaryByTime
                mSimulationSurgeTable.Columns(0).ColumnName = sOnTime
                mSimulationSurgeTable.Columns.Add(sOffTime, GetType(Double))
                mSimulationSurgeTable.Columns.Add(sQin, GetType(Double))
                ' Default start time.
                mNextSurgeOnTime = 0.0R
            End If

            simulationsurgerow = Nothing
            Dim surgeMatched As Boolean = False
            ' A row matches when T lies between its on time and its off time plus an equal off
            ' period, so on 0 and off 600 match T from 0 to 1200. With no match, nothing is
            ' added.
            For Each simulationsurgerow In mSurgeTimeTable.Rows
                Ton_time = CDbl(simulationsurgerow.Item(sOnTime))
                ToffTime = CDbl(simulationsurgerow.Item(sOffTime))
                timedifference = ToffTime - Ton_time
                Qexisting = CDbl(simulationsurgerow.Item(sQin))

                If (Ton_time <= T) And (T <= ToffTime + timedifference) Then
                    surgeMatched = True
                    Exit For
                End If
            Next
            If Not surgeMatched Then Return TimeList
            ' A surge already copied, matched by exact on and off time, is not added again.
            For Each surgerow As DataRow In mSimulationSurgeTable.Rows
                If Ton_time = CDbl(surgerow.Item(sOnTime)) And ToffTime = CDbl(surgerow.Item(sOffTime)) Then
                    Return TimeList
                End If
            Next
            NewTorF = mSimulationSurgeTable.NewRow

            NewTorF.Item(sOnTime) = Ton_time
            NewTorF.Item(sOffTime) = ToffTime
            NewTorF.Item(sQin) = Qexisting
            mSimulationSurgeTable.Rows.Add(NewTorF)
        End If
        Return TimeList
    End Function

    '	When the parent validate function returns true and this function overrides the
    '	parent, be sure to repeat the base class test.
    '------------------------------------------------------------------------------------------
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties() Then Return False
        ' mQ0 is checked here because it takes its value from the first surge entry.
        If Not SrfrAPI.ValidateQ(mQ0) Then
            SrfrAPI.SrfrErrorMsg = "Q0 - " + SrfrAPI.SrfrErrorMsg
            Return False
        End If
        Return True
    End Function
End Class
