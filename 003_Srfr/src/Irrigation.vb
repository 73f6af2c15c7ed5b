''' <summary>
''' One simulated irrigation event: the list of timesteps solved over the Plat from the Inflow,
''' with the results read from them. Simulate runs the loop over the timesteps.
''' </summary>
Public Class Irrigation

    Public Const sIrrigation As String = "Irrigation"

    Private mPlat As Plat
    Private mInflow As Inflow
    Private mContinuum As Continuum
    Private mSolutionModel As SolutionModel
    Private mName As String = String.Empty

    ' Timesteps(0) is the initial step at T = 0; Timesteps(1) the first solved step
    Private mTimesteps As List(Of Timestep) = New List(Of Timestep)

    ' Average DT of the first advance, while the inflow first runs to the runoff / ponding
    Private mDTavg1stAdvance As Double = 0.0R

    Private mErrCode As SrfrAPI.SrfrErrorCodes = SrfrAPI.SrfrErrorCodes.NoError
    Private mErrMsg As String = String.Empty

    Friend Sub New(ByVal plat As Plat, ByVal inflow As Inflow, ByVal continuum As Continuum)
        mPlat = plat
        mInflow = inflow
        mContinuum = continuum
    End Sub

#Region " Properties "

    Friend ReadOnly Property Plat() As Plat
        Get
            Return mPlat
        End Get
    End Property
    Public ReadOnly Property Inflow() As Inflow
        Get
            Return mInflow
        End Get
    End Property
    Public ReadOnly Property SOLMOD() As SolutionModel
        Get
            Return mSolutionModel
        End Get
    End Property
    Public ReadOnly Property IrrigationName() As String
        Get
            Return mName
        End Get
    End Property
    Public ReadOnly Property ErrCode() As SrfrAPI.SrfrErrorCodes
        Get
            Return mErrCode
        End Get
    End Property
    Public ReadOnly Property ErrMsg() As String
        Get
            Return mErrMsg
        End Get
    End Property
    Public ReadOnly Property Timesteps() As List(Of Timestep)
        Get
            Return mTimesteps
        End Get
    End Property
    Public ReadOnly Property DTavg1stAdvance() As Double
        Get
            Return mDTavg1stAdvance
        End Get
    End Property

#End Region

#Region " Simulate "

    ''' <summary>
    ''' Solves timesteps from T = 0 until the surface is empty with no more inflow, a stop
    ''' criterion is met or the timestep limit is reached and not raised. A timestep that fails
    ''' ends the run with ErrCode and ErrMsg set; the timesteps solved so far are kept.
    ''' </summary>
    Public Sub Simulate(ByVal solmod As SolutionModel, ByVal name As String)
        mSolutionModel = solmod
        mName = name
        mErrCode = SrfrAPI.SrfrErrorCodes.NoError
        mErrMsg = String.Empty

        ' Copies Plat, Inflow and Continuum from solmod.SrfrAPI, so it comes first
        If Not solmod.InitializeAndValidate() Then
            mErrCode = solmod.ErrCode
            mErrMsg = solmod.ErrMsg
            Return
        End If

        Try
            ' Disturbances closer than a quarter cell or one second coalesce
            Dim distProximity As Double = mContinuum.CellWidth / 4.0R
            Dim timeProximity As Double = 1.0R
            mContinuum.CoalesceDisturbances(distProximity, timeProximity)
            mPlat.CoalesceDisturbances(distProximity, timeProximity)

            ' Initial timestep at T = 0
            Dim ts0 As New Timestep(Me, mPlat, mContinuum, mInflow, solmod)
            mTimesteps.Add(ts0)
            mContinuum.AddTimeDisturbance(mInflow.TimestepComplete(ts0))
        Catch ex As Exception
            mErrCode = SrfrAPI.SrfrErrorCodes.SimulationFailed
            mErrMsg = ex.Message
            Return
        End Try

        Dim maxTimesteps As Integer = solmod.MaxTimesteps
        Dim stops As SolutionModel.StopCriterion = solmod.StopCriteria
        Dim firstAdvance As Boolean = True

        Do
            Dim earlier As Timestep = LastTimestep()
            Dim XA As Double = earlier.XA
            Dim T As Double = earlier.T
            mContinuum.LocateNextDisturbance(earlier.DXA, earlier.DT, XA, T)

            ' A new surge starts when inflow resumes after a step without inflow
            Dim newSurge As Boolean = (earlier.Qin() <= 0.0R AndAlso 0.0R < mInflow.InflowRate(earlier.T + 1.0R))
            Dim ts As New Timestep(earlier, newSurge)
            ' Solving reads TimestepNumber and PrevTimestep of the new step
            mTimesteps.Add(ts)

            Dim ok As Boolean
            Try
                ok = ts.SolveTimestep(XA, T)
            Catch ex As Exception
                If ts.ErrCode = Stream.StreamErrorCodes.TooSmallQin Then
                    mErrCode = SrfrAPI.SrfrErrorCodes.QinTooSmall
                Else
                    mErrCode = SrfrAPI.SrfrErrorCodes.SimulationFailed
                End If
                mErrMsg = ts.ErrMsg
                If mErrMsg Is Nothing OrElse mErrMsg = String.Empty Then mErrMsg = ex.Message
                Return
            End Try

            ' The first advance lasts while the front advances under the first inflow
            If firstAdvance Then
                If ts.RBFLG = SolutionModel.RBFLGS.Advance AndAlso ts.LBFLG = SolutionModel.LBFLGS.Inflow Then
                    mDTavg1stAdvance = ts.T / TimestepNumber(ts)
                Else
                    firstAdvance = False
                End If
            End If

            mContinuum.AddTimeDisturbance(mInflow.TimestepComplete(ts))
            solmod.UpdateSrfrStatus(ts)

            If SrfrAPI.BreakpointsEnabled AndAlso TimestepNumber(ts) = SrfrAPI.TimestepBreakpoint Then
                Debugger.Break()
            End If

            ' Natural end: no stream left, no water on the surface and no more inflow, now or at
            ' the next inflow time (a later surge)
            If Not ok AndAlso ts.VY <= 0.0R AndAlso mInflow.InflowRate(ts.T + 1.0R) <= 0.0R _
                AndAlso mInflow.InflowRate(mContinuum.LocateNextTimeDisturbance(ts.T)) <= 0.0R Then Exit Do

            If (stops And SolutionModel.StopCriterion.StopAtL) <> 0 AndAlso mPlat.Length <= ts.XA Then Exit Do
            If (stops And SolutionModel.StopCriterion.StopAtTco) <> 0 AndAlso mInflow.Tco <= ts.T Then Exit Do
            If (stops And SolutionModel.StopCriterion.StopAtTcb) <> 0 AndAlso mInflow.Tcb <= ts.T Then Exit Do
            If (stops And SolutionModel.StopCriterion.StopAtFER) <> 0 AndAlso ts.RBFLG = SolutionModel.RBFLGS.FER Then Exit Do

            If maxTimesteps <= TimestepNumber(ts) Then
                Dim newLimit As Integer = maxTimesteps
                solmod.ThrowTimestepLimitReachedEvent(maxTimesteps, newLimit)
                If newLimit <= maxTimesteps Then
                    mErrCode = SrfrAPI.SrfrErrorCodes.SimulationStopped
                    mErrMsg = "Timestep limit reached: " & maxTimesteps.ToString
                    Exit Do
                End If
                maxTimesteps = newLimit
            End If

            ' The time limit is the Continuum's last time (Double.MaxValue unless set)
            If mContinuum.LastTime <= ts.T Then
                Dim limit As Double = mContinuum.LastTime
                Dim newTimeLimit As Double = limit
                solmod.ThrowTimeLimitReachedEvent(limit, newTimeLimit)
                If newTimeLimit <= limit Then
                    mErrCode = SrfrAPI.SrfrErrorCodes.SimulationStopped
                    mErrMsg = "Time limit reached: " & limit.ToString
                    Exit Do
                End If
                mContinuum.LastTime = newTimeLimit
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Releases the timesteps of the run.
    ''' </summary>
    Public Sub Delete()
        For Each ts As Timestep In mTimesteps
            ts.Delete()
        Next
        mTimesteps.Clear()
    End Sub

#End Region

#Region " Timesteps "

    Public Function LastTimestep() As Timestep
        Dim ts As Timestep = Nothing
        If 0 < mTimesteps.Count Then
            ts = mTimesteps(mTimesteps.Count - 1)
        End If
        Return ts
    End Function
    ''' <summary>
    ''' The index in Timesteps; the initial timestep is 0.
    ''' </summary>
    Public Function TimestepNumber(ByVal ts As Timestep) As Integer
        Return mTimesteps.IndexOf(ts)
    End Function
    Public Function TimestepID(ByVal ts As Timestep) As String
        Return "Timestep #" & TimestepNumber(ts).ToString
    End Function
    Public Function PrevTimestep(ByVal ts As Timestep) As Timestep
        Dim n As Integer = mTimesteps.IndexOf(ts)
        If 0 < n Then Return mTimesteps(n - 1)
        Return Nothing
    End Function
    Public Function NextTimestep(ByVal ts As Timestep) As Timestep
        Dim n As Integer = mTimesteps.IndexOf(ts)
        If 0 <= n AndAlso n < mTimesteps.Count - 1 Then Return mTimesteps(n + 1)
        Return Nothing
    End Function
    ''' <summary>
    ''' The first timestep at or after time t; Nothing past the last one.
    ''' </summary>
    Public Function TimestepAtTime(ByVal t As Double) As Timestep
        For Each ts As Timestep In mTimesteps
            If t <= ts.T Then Return ts
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The advance position at time t, interpolated between the timesteps.
    ''' </summary>
    Public Function XAatTime(ByVal t As Double) As Double
        Dim ts As Timestep = TimestepAtTime(t)
        If ts Is Nothing Then Return LastTimestep.XA
        Dim prev As Timestep = PrevTimestep(ts)
        If prev Is Nothing OrElse ts.T <= prev.T Then Return ts.XA
        Return Interpolate(prev.XA, ts.XA, (t - prev.T) / (ts.T - prev.T))
    End Function
    ''' <summary>
    ''' Time and advance position, one row a timestep.
    ''' </summary>
    Public Function AdvanceCurve() As DataTable
        Dim table As New DataTable("Advance")
        table.Columns.Add(Globals.NodeProperyNameUnits("T", Nothing, Nothing), GetType(Double))
        table.Columns.Add(Globals.NodeProperyNameUnits("X", Nothing, Nothing), GetType(Double))
        For Each ts As Timestep In mTimesteps
            table.Rows.Add(ts.T, ts.XA)
        Next
        Return table
    End Function

    Public Function MaxFlowElevation() As Double
        Dim max As Double = 0.0R
        For Each ts As Timestep In mTimesteps
            max = Math.Max(max, ts.MaxFlowElevation())
        Next
        Return max
    End Function
    Public Function MaxInfiltratedDepth() As Double
        Dim max As Double = 0.0R
        For Each ts As Timestep In mTimesteps
            max = Math.Max(max, ts.MaxInfiltratedDepth())
        Next
        Return max
    End Function

#End Region

#Region " Results "

    ' The node property named by symbol, read through the Node's public getter
    Private Shared Function NodeValue(ByVal node As Node, ByVal symbol As String) As Double
        Dim detail As Globals.PropertyDetail = SrfrAPI.NodeDetail(symbol)
        Return CDbl(detail.Getter.Invoke(node, Nothing))
    End Function

    ' The property at dist in a timestep, interpolated between its nodes; 0 beyond the last node
    Private Shared Function ValueAtDist(ByVal ts As Timestep, ByVal symbol As String, ByVal dist As Double) As Double
        Dim prevNode As Node = Nothing
        For Each node As Node In ts.Nodes
            If dist <= node.X Then
                If prevNode Is Nothing OrElse dist = node.X Then Return NodeValue(node, symbol)
                Return Interpolate(NodeValue(prevNode, symbol), NodeValue(node, symbol), (dist - prevNode.X) / (node.X - prevNode.X))
            End If
            prevNode = node
        Next
        Return 0.0R
    End Function

    ''' <summary>
    ''' The node property named by symbol at distance dist over time: column 0 the time (s),
    ''' column 1 the property (SI units), one row a timestep.
    ''' </summary>
    Public Function Hydrographs(ByVal symbol As String, ByVal dist As Double) As DataTable
        Dim table As New DataTable(symbol & " @ " & dist.ToString)
        table.Columns.Add(Globals.NodeProperyNameUnits("T", Nothing, Nothing), GetType(Double))
        table.Columns.Add(Globals.NodeProperyNameUnits(symbol, Nothing, Nothing), GetType(Double))
        For Each ts As Timestep In mTimesteps
            table.Rows.Add(ts.T, ValueAtDist(ts, symbol, dist))
        Next
        Return table
    End Function

    ''' <summary>
    ''' The node property named by symbol along the field at time: column 0 the distance (m),
    ''' column 1 the property (SI units), one row a node of the timestep at that time.
    ''' </summary>
    Public Function Profiles(ByVal symbol As String, ByVal time As Double) As DataTable
        Dim table As New DataTable(symbol & " @ " & time.ToString)
        table.Columns.Add(Globals.NodeProperyNameUnits("X", Nothing, Nothing), GetType(Double))
        table.Columns.Add(Globals.NodeProperyNameUnits(symbol, Nothing, Nothing), GetType(Double))
        Dim ts As Timestep = TimestepAtTime(time)
        If ts Is Nothing Then ts = LastTimestep()
        If ts IsNot Nothing Then
            For Each node As Node In ts.Nodes
                table.Rows.Add(node.X, NodeValue(node, symbol))
            Next
        End If
        Return table
    End Function

    ''' <summary>
    ''' One table a timestep with a column a node property, named by NodeProperyNameUnits; the
    ''' properties labelled mm are given in mm. A new DataSet on each call.
    ''' </summary>
    Public Function IrrigationDataSet() As DataSet
        Dim dataSet As New DataSet(mName)
        For Each ts As Timestep In mTimesteps
            Dim table As New DataTable(TimestepID(ts))
            For Each detail As Globals.PropertyDetail In Globals.AdvancedPropertyDetails
                table.Columns.Add(Globals.NodeProperyNameUnits(detail.Symbol, Nothing, Nothing), GetType(Double))
            Next
            For Each node As Node In ts.Nodes
                Dim row As DataRow = table.NewRow()
                Dim c As Integer = 0
                For Each detail As Globals.PropertyDetail In Globals.AdvancedPropertyDetails
                    Dim value As Double = NodeValue(node, detail.Symbol)
                    If detail.SiUnits.StartsWith("mm") Then value *= 1000.0R
                    row(c) = value
                    c += 1
                Next
                table.Rows.Add(row)
            Next
            dataSet.Tables.Add(table)
        Next
        Return dataSet
    End Function

#End Region

End Class
