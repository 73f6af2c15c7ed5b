Imports Srfr

''' <summary>
''' Simulations through SrfrAPI on a short field (100 m, 0.2 % slope, Manning n 0.15,
''' Kostiakov infiltration, 30 min inflow), each a few hundred timesteps at most.
''' </summary>
Public Class SrfrEngineTests

    ''' <summary>
    ''' Builds a fresh 100 m field for each test, so a test can change any input without touching
    ''' the others. The two shapes get the same inflow per unit width: the border's 0.03 over its 10
    ''' m width is 0.003 per metre, which matches the furrow's 0.003 at 1 m spacing.
    ''' </summary>
    Private Shared Function Inputs(ByVal furrow As Boolean) As SrfrAPI
        Dim api As New SrfrAPI()
        Dim section As CrossSection
        Dim kostiakov As New KostiakovFormula()
        kostiakov.k = 0.0008
        kostiakov.a = 0.5
        Dim hydrograph As New StandardHydrograph()
        hydrograph.Tco = 1800.0
        ' Only the border case sets WettedPerimeterMethod to BorderWidth; the furrow keeps the
        ' Kostiakov object's default method.
        If furrow Then
            Dim trapezoid As New TrapezoidFurrow()
            trapezoid.BW = 0.1
            trapezoid.SS = 1.0
            trapezoid.FurrowSpacing = 1.0
            section = trapezoid
            hydrograph.Q0 = 0.003
        Else
            section = New BorderStrip()
            section.BorderWidth = 10.0
            kostiakov.WettedPerimeterMethod = Infiltration.WettedPerimeterMethods.BorderWidth
            hydrograph.Q0 = 0.03
        End If
        ' These are set after the branch, so both the trapezoid and the border strip get the same
        ' length, slope and set size.
        section.FurrowsPerSet = 1.0
        section.Length = 100.0
        section.S0 = 0.002
        api.CrossSection = section
        Dim manning As New ManningN()
        manning.n = 0.15
        api.Roughness = manning
        api.Infiltration = kostiakov
        api.Inflow = hydrograph
        Return api
    End Function

    ' Runs the simulation; it must end without error
    Private Shared Function Run(ByVal api As SrfrAPI, ByVal solmod As SolutionModel) As Irrigation
        ' The result, error code and message are shared members of SrfrAPI, not of this instance,
        ' so they must be read before the next Simulate call overwrites them. A failed run stops
        ' the test with the engine's own message.
        api.Simulate(solmod, "test")
        Assert.True(SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.NoError, SrfrAPI.SrfrErrorMsg)
        Return SrfrAPI.Irrigation
    End Function

    ' (Vin - Vro - VY - VZ) / Vin over the whole run
    Private Shared Function MassBalanceError(ByVal irrigation As Irrigation) As Double
        ' The first timestep has no EarlierTimestep and is skipped, so its Vin and Vro are not
        ' counted. Final surface storage VY and infiltrated volume VZ come from the last step. For
        ' example, a 0.03 inflow for 1800 s gives vin 54; with vro 10, VY 0 and VZ 43.9, the error
        ' is 0.1 / 54 ≈ 0.0019. A run with no inflow divides by zero.
        Dim vin, vro As Double
        For Each ts As Timestep In irrigation.Timesteps
            If ts.EarlierTimestep IsNot Nothing Then
                vin += ts.Vin()
                vro += ts.Vro()
            End If
        Next
        Dim last As Timestep = irrigation.LastTimestep
        Return (vin - vro - last.VY - last.VZ) / vin
    End Function

    ''' <summary>
    ''' Unlike MassBalanceError, this sum includes the first timestep.
    ''' </summary>
    Private Shared Function Vro(ByVal irrigation As Irrigation) As Double
        Dim sum As Double
        For Each ts As Timestep In irrigation.Timesteps
            sum += ts.Vro()
        Next
        Return sum
    End Function

    ''' <summary>
    ''' Runs all four pairs of border or furrow with zero-inertia or kinematic-wave. The front must
    ''' reach the 100 m end and water must leave the free-draining end. The surface must be empty
    ''' when the run ends, and the inflow must balance within half a percent.
    ''' </summary>
    <Theory>
    <InlineData(False, False)>
    <InlineData(False, True)>
    <InlineData(True, False)>
    <InlineData(True, True)>
    Public Sub BorderAndFurrowAdvanceToTheEndAndBalance(ByVal furrow As Boolean, ByVal kinematicWave As Boolean)
        Dim solmod As SolutionModel = New ZeroInertia()
        If kinematicWave Then solmod = New KinematicWave()
        Dim irrigation As Irrigation = Run(Inputs(furrow), solmod)
        ' The largest XA over every step is used, so the check does not depend on what the last
        ' step holds.
        Dim maxXA As Double = 0
        For Each ts As Timestep In irrigation.Timesteps
            maxXA = Math.Max(maxXA, ts.XA)
        Next
        Assert.Equal(100.0, maxXA, 6)
        Assert.True(0 < Vro(irrigation))
        Assert.Equal(0.0, irrigation.LastTimestep.VY, 6)
        Assert.InRange(MassBalanceError(irrigation), -0.005, 0.005)
    End Sub

    ' The second surge readvances into water the first one left on the field
    <Theory>
    <InlineData(False, False)>
    <InlineData(True, False)>
    <InlineData(True, True)>
    Public Sub TabulatedAndSurgeInflowsBalance(ByVal surge As Boolean, ByVal kinematicWave As Boolean)
        ' The surge case applies two 900 s surges at 0.03 with a 900 s gap, 54 in all, the same as
        ' the standard hydrograph. The tabulated case applies 0.03 for 900 s then 0.02 for 900 s,
        ' which is 27 + 18 = 45. The tabulated inflow is run only with zero-inertia.
        Dim api As SrfrAPI = Inputs(False)
        If surge Then
            Dim surges As New SurgeInflow()
            surges.AddSurgeTimeEntry(0, 900, 0.03)
            surges.AddSurgeTimeEntry(1800, 2700, 0.03)
            api.Inflow = surges
        Else
            Dim tabulated As New TabulatedInflow()
            tabulated.AddInflowChange(0, 0.03)
            tabulated.AddInflowChange(900, 0.02)
            tabulated.AddInflowChange(1800, 0.0)
            api.Inflow = tabulated
        End If
        Dim solmod As SolutionModel = New ZeroInertia()
        If kinematicWave Then solmod = New KinematicWave()
        Dim irrigation As Irrigation = Run(api, solmod)
        Assert.InRange(MassBalanceError(irrigation), -0.005, 0.005)
    End Sub

    ' The field drains dry between the surges; the run goes on to apply the second one
    <Fact>
    Public Sub SurgeAfterTheFieldDrainsIsApplied()
        ' The gap from 600 s to 3000 s is long enough for the field to drain. Ending after 3600 s
        ' shows the run did not stop at that dry spell and went on to apply the second surge.
        Dim api As SrfrAPI = Inputs(False)
        Dim surges As New SurgeInflow()
        surges.AddSurgeTimeEntry(0, 600, 0.03)
        surges.AddSurgeTimeEntry(3000, 3600, 0.03)
        api.Inflow = surges
        Dim irrigation As Irrigation = Run(api, New ZeroInertia())
        Assert.True(3600 < irrigation.LastTimestep.T)
        Assert.InRange(MassBalanceError(irrigation), -0.005, 0.005)
    End Sub

    <Theory>
    <InlineData("ManningCnAn")>
    <InlineData("ChezyC")>
    <InlineData("SayreAlbertsonChi")>
    Public Sub EachRoughnessSimulates(ByVal kind As String)
        ' Every case replaces the Manning n from Inputs. A kind not listed would keep n 0.15 and
        ' still pass.
        Dim api As SrfrAPI = Inputs(False)
        Select Case kind
            Case "ManningCnAn"
                Dim r As New ManningCnAn()
                r.Cn = 0.15
                r.An = 0.0
                api.Roughness = r
            Case "ChezyC"
                Dim r As New ChezyC()
                r.d = 10.0
                api.Roughness = r
            Case "SayreAlbertsonChi"
                Dim r As New SayreAlbertsonChi()
                r.Chi = 0.005
                api.Roughness = r
        End Select
        Dim irrigation As Irrigation = Run(api, New ZeroInertia())
        Assert.InRange(MassBalanceError(irrigation), -0.005, 0.005)
    End Sub

    <Theory>
    <InlineData("ModifiedKostiakov")>
    <InlineData("BranchFunction")>
    <InlineData("TimeOffsetKostiakov")>
    <InlineData("TimeOffsetBranch")>
    <InlineData("NrcsIntakeFamily")>
    <InlineData("TimeRatedIntakeFamily")>
    <InlineData("CharacteristicInfiltrationTime")>
    <InlineData("GreenAmpt")>
    <InlineData("TabulatedRate")>
    <InlineData("Hydrus")>
    Public Sub EachInfiltrationFamilySimulates(ByVal kind As String)
        Dim api As SrfrAPI = Inputs(False)
        ' Each InlineData value matches a Case below. A kind with no match would leave this
        ' Nothing and fail at the WettedPerimeterMethod assignment.
        Dim infiltration As Infiltration = Nothing
        Select Case kind
            Case "ModifiedKostiakov"
                Dim f As New ModifiedKostiakov() : f.k = 0.0006 : f.a = 0.4 : f.b = 0.000001 : infiltration = f
            Case "BranchFunction"
                Dim f As New BranchFunction() : f.k = 0.0006 : f.a = 0.4 : f.b = 0.000001 : infiltration = f
            Case "TimeOffsetKostiakov"
                Dim f As New TimeOffsetKostiakov() : f.k = 0.0006 : f.a = 0.4 : f.b = 0.000001 : infiltration = f
            Case "TimeOffsetBranch"
                Dim f As New TimeOffsetBranch() : f.k = 0.0006 : f.a = 0.4 : f.b = 0.000001 : infiltration = f
            Case "NrcsIntakeFamily"
                Dim f As New NrcsIntakeFamily() : f.NrcsFamily = NrcsIntakeFamily.NrcsIntakeFamilies.Family050 : infiltration = f
            Case "TimeRatedIntakeFamily"
                Dim f As New TimeRatedIntakeFamily() : f.CorrInfiltrationTime = 3600.0 : infiltration = f
            Case "CharacteristicInfiltrationTime"
                Dim f As New CharacteristicInfiltrationTime() : f.CharInfiltrationTime = 3600.0 : f.CharInfiltrationDepth = 0.05 : infiltration = f
            Case "GreenAmpt"
                ' Loam
                Dim f As New GreenAmpt() : f.Phi = 0.436 : f.Theta0 = 0.175 : f.hf = 0.1822 : f.Ks = 0.0000036667 : infiltration = f
            Case "TabulatedRate", "Hydrus"
                ' Hydrus is assigned to a TabulatedRate variable, so it fills the same
                ' InfiltrationRateTable. The three rows give a rate falling from 0.00003 m/s at
                ' the start to 0.000004 m/s at 3600 s.
                Dim f As TabulatedRate = New TabulatedRate()
                If kind = "Hydrus" Then f = New Hydrus()
                Dim rates As New DataTable()
                rates.Columns.Add("Time (s)", GetType(Double))
                rates.Columns.Add("Rate (m/s)", GetType(Double))
                rates.Rows.Add(0.0, 0.00003)
                rates.Rows.Add(600.0, 0.00001)
                rates.Rows.Add(3600.0, 0.000004)
                f.InfiltrationRateTable = rates
                infiltration = f
        End Select
        ' Set after the Select so every family infiltrates over the border width, as the border
        ' case in Inputs does.
        infiltration.WettedPerimeterMethod = Infiltration.WettedPerimeterMethods.BorderWidth
        api.Infiltration = infiltration
        Dim irrigation As Irrigation = Run(api, New ZeroInertia())
        ' A positive final VZ shows each family actually infiltrated water, not just that the run
        ' ended.
        Assert.True(0 < irrigation.LastTimestep.VZ)
        Assert.InRange(MassBalanceError(irrigation), -0.005, 0.005)
    End Sub

    <Fact>
    Public Sub BlockedEndKeepsTheWaterOnTheField()
        ' With the end blocked, no runoff may leave the field, so all inflow must end up in VY or
        ' VZ for the balance to hold.
        Dim api As SrfrAPI = Inputs(False)
        api.CrossSection.DownstreamBoundary = CrossSection.DownstreamConditions.BlockedEnd
        Dim irrigation As Irrigation = Run(api, New ZeroInertia())
        Assert.Equal(0.0, Vro(irrigation))
        Assert.InRange(MassBalanceError(irrigation), -0.005, 0.005)
    End Sub

    <Fact>
    Public Sub InvalidInputsAreReported()
        ' A missing input
        Dim api As SrfrAPI = Inputs(False)
        ' Each case starts from a fresh Inputs. The code and message are shared, so each assertion
        ' checks the Simulate call just before it.
        api.Roughness = Nothing
        api.Simulate(New ZeroInertia(), "missing")
        Assert.Equal(SrfrAPI.SrfrErrorCodes.MissingInput, SrfrAPI.SrfrErrorCode)
        Assert.Contains("Roughness object is not defined", SrfrAPI.SrfrErrorMsg)

        ' An invalid value
        api = Inputs(False)
        Dim greenAmpt As New GreenAmpt()
        ' Only Phi is out of range here. The other three values match the loam in
        ' EachInfiltrationFamilySimulates, so the message must name Phi.
        greenAmpt.Phi = 1.5 : greenAmpt.Theta0 = 0.175 : greenAmpt.hf = 0.1822 : greenAmpt.Ks = 0.0000036667
        api.Infiltration = greenAmpt
        api.Simulate(New ZeroInertia(), "invalid")
        Assert.Equal(SrfrAPI.SrfrErrorCodes.InvalidParameter, SrfrAPI.SrfrErrorCode)
        Assert.Contains("Phi", SrfrAPI.SrfrErrorMsg)

        ' A solution model that rejects the inputs
        api = Inputs(False)
        ' Zero-inertia accepts a blocked end, as BlockedEndKeepsTheWaterOnTheField shows.
        ' Kinematic wave refuses it, with this exact message.
        api.CrossSection.DownstreamBoundary = CrossSection.DownstreamConditions.BlockedEnd
        api.Simulate(New KinematicWave(), "rejected")
        Assert.Equal(SrfrAPI.SrfrErrorCodes.InvalidSolutionModel, SrfrAPI.SrfrErrorCode)
        Assert.Equal("Kinematic Wave does not support Blocked Ends", SrfrAPI.SrfrErrorMsg)
    End Sub

    ' A table that doesn't start at 0, or whose times go back, fails VaryByTime's check
    <Fact>
    Public Sub InvalidInflowTablesAreReported()
        ' The first table starts at 300 s instead of 0. The second goes from 1800 s back to 900 s.
        For Each times As Double() In {New Double() {300, 1800, 2400}, New Double() {0, 1800, 900}}
            Dim api As SrfrAPI = Inputs(False)
            Dim tabulated As New TabulatedInflow()
            tabulated.AddInflowChange(times(0), 0.05)
            tabulated.AddInflowChange(times(1), 0.03)
            tabulated.AddInflowChange(times(2), 0.0)
            api.Inflow = tabulated
            api.Simulate(New ZeroInertia(), "table")
            Assert.Equal(SrfrAPI.SrfrErrorCodes.InvalidVaryByTime, SrfrAPI.SrfrErrorCode)
            Assert.NotEqual(String.Empty, SrfrAPI.SrfrErrorMsg)
        Next
        ' No table at all gives a zero rate and no volume
        Dim empty As New TabulatedInflow()
        ' InflowRate of an empty table gives 0, but AppliedVolume gives NaN, not 0, so callers
        ' must not add it in unchecked.
        Assert.Equal(0.0, empty.InflowRate(600.0))
        Assert.True(Double.IsNaN(empty.AppliedVolume(600.0)))
        ' A time cutback's flow ratio is checked
        Dim hydrograph As New StandardHydrograph()
        ' ValidateProperties can be called without Simulate. It still writes the shared
        ' SrfrErrorMsg, which must begin with the rejected property's name.
        hydrograph.CutbackMethod = StandardHydrograph.CutbackMethods.TimeBased
        hydrograph.RQcb = -0.5
        Assert.False(hydrograph.ValidateProperties())
        Assert.StartsWith("RQcb", SrfrAPI.SrfrErrorMsg)
    End Sub

    ' An exception before the first timestep is reported as a failed simulation
    <Fact>
    Public Sub FailureBeforeTheFirstTimestepIsReported()
        Dim api As SrfrAPI = Inputs(False)
        ' A TabulatedRate with no rate table is not caught as a missing input. The run fails
        ' instead, and it is reported as SimulationFailed with a non-empty message.
        api.Infiltration = New TabulatedRate()
        api.Simulate(New ZeroInertia(), "no rate table")
        Assert.Equal(SrfrAPI.SrfrErrorCodes.SimulationFailed, SrfrAPI.SrfrErrorCode)
        Assert.NotEqual(String.Empty, SrfrAPI.SrfrErrorMsg)
    End Sub

    ' Each derivative agrees with a central difference of its own function below Ymax
    <Theory>
    <InlineData("TrapezoidHydraulicRadius")>
    <InlineData("PowerLawHydraulicRadius")>
    <InlineData("PowerLawPressureForce")>
    <InlineData("ManningConveyance")>
    Public Sub DerivativesMatchTheirFunctions(ByVal name As String)
        Dim f As Func(Of Double, Double), dfdY As Func(Of Double, Double)
        ' Y = 0.08 lies below Ymax 0.2, so every function is checked on the in-bank path.
        Dim Ymax As Double = 0.2, FS As Double = 1.0, BW As Double = 0.2, SS As Double = 1.0, C As Double = 1.5, M As Double = 0.5
        Select Case name
            Case "TrapezoidHydraulicRadius"
                f = Function(Y) SrfrAPI.TrapezoidHydraulicRadius(Y, Ymax, FS, BW, SS)
                dfdY = Function(Y) SrfrAPI.TrapezoidHydraulicRadiusDY(Y, Ymax, FS, BW, SS)
            Case "PowerLawHydraulicRadius"
                f = Function(Y) SrfrAPI.PowerLawHydraulicRadius(Y, Ymax, FS, C, M)
                dfdY = Function(Y) SrfrAPI.PowerLawHydraulicRadiusDY(Y, Ymax, FS, C, M)
            Case "PowerLawPressureForce"
                f = Function(Y) SrfrAPI.PowerLawPressureForce(Y, Ymax, FS, C, M)
                dfdY = Function(Y) SrfrAPI.PowerLawPressureForceDY(Y, Ymax, FS, C, M)
            Case Else
                ' ManningConveyanceDY needs dA/dY by the chain rule. For an open section that is
                ' the top width, so the flow width is passed along with the area, the wetted
                ' perimeter and its derivative.
                f = Function(Y) SrfrAPI.ManningConveyance(SrfrAPI.TrapezoidFlowArea(Y, Ymax, FS, BW, SS), _
                        SrfrAPI.TrapezoidWettedPerimeter(Y, Ymax, FS, BW, SS), 0.04, 0.0, 0.3)
                dfdY = Function(Y) SrfrAPI.ManningConveyanceDY(SrfrAPI.TrapezoidFlowWidth(Y, Ymax, FS, BW, SS), _
                        SrfrAPI.TrapezoidFlowArea(Y, Ymax, FS, BW, SS), SrfrAPI.TrapezoidWettedPerimeter(Y, Ymax, FS, BW, SS), _
                        SrfrAPI.TrapezoidWettedPerimeterDY(Y, Ymax, FS, BW, SS), 0.04, 0.0, 0.3)
        End Select
        ' This is a central difference with a step of 0.000001 on each side, so the divisor is
        ' 0.000002. Agreement to 5 decimals is required.
        Dim expected As Double = (f(0.08 + 0.000001) - f(0.08 - 0.000001)) / 0.000002
        Assert.Equal(expected, dfdY(0.08), 5)
    End Sub

    ' The branch function's time, offset for c, gives back its depth
    <Fact>
    Public Sub BranchFunctionTimeGivesBackItsDepth()
        Dim k As Double = 0.003, a As Double = 0.4, b As Double = 0.000004, c As Double = 0.006
        ' For each depth, InfiltrationTimeBFTO inverts to a time, and InfiltrationDepthBFTO must
        ' give the same depth back from it.
        For Each Z As Double In {0.06, 0.2}
            Dim Tau As Double = SrfrAPI.InfiltrationTimeBFTO(Z, k, a, b, c)
            Assert.Equal(Z, SrfrAPI.InfiltrationDepthBFTO(Tau, k, a, b, c), 5)
        Next
    End Sub

    ''' <summary>
    ''' Counts SrfrStatus events. It is reset before the run it measures.
    ''' </summary>
    Private mStatusCount As Integer

    Private Sub OnStatus(ByVal timestep As Timestep)
        mStatusCount += 1
    End Sub

    <Fact>
    Public Sub StopCriteriaAndStatus()
        ' Each solved timestep raises SrfrStatus
        Dim solmod As New ZeroInertia()
        AddHandler solmod.SrfrStatus, AddressOf OnStatus
        mStatusCount = 0
        Dim irrigation As Irrigation = Run(Inputs(False), solmod)
        ' One event fewer than the timesteps: the first timestep raises none, and each later
        ' solved step raises one.
        Assert.Equal(irrigation.Timesteps.Count - 1, mStatusCount)

        ' Stop when the advance reaches the field end, or at cutoff
        solmod = New ZeroInertia()
        ' StopAtL ends the run on the step where the front reaches 100 m. The step before it must
        ' have no runoff, so the run stopped at arrival and not after water began to leave.
        solmod.StopCriteria = SolutionModel.StopCriterion.StopAtL
        irrigation = Run(Inputs(False), solmod)
        Assert.Equal(100.0, irrigation.LastTimestep.XA, 6)
        Assert.Equal(0.0, irrigation.PrevTimestep(irrigation.LastTimestep).Vro())

        solmod = New ZeroInertia()
        ' StopAtTco ends the run at the 1800 s cutoff, even though the field still holds water
        ' then.
        solmod.StopCriteria = SolutionModel.StopCriterion.StopAtTco
        irrigation = Run(Inputs(False), solmod)
        Assert.Equal(1800.0, irrigation.LastTimestep.T, 6)
    End Sub

    <Fact>
    Public Sub HydrographsAndProfilesOfAFinishedRun()
        Dim irrigation As Irrigation = Run(Inputs(False), New ZeroInertia())
        Dim last As Timestep = irrigation.LastTimestep
        ' A step a third of the way through the run and its middle node give a time and distance
        ' that are both inside the run.
        Dim middle As Timestep = irrigation.Timesteps(irrigation.Timesteps.Count \ 3)
        Dim node As Node = middle.Nodes(middle.Nodes.Count \ 2)

        ' Hydrograph: one row a timestep, time and the property at the distance
        Dim hydrograph As DataTable = irrigation.Hydrographs("Y", node.X)
        Assert.Equal(irrigation.Timesteps.Count, hydrograph.Rows.Count)
        ' TimestepNumber serves as a zero-based row index, so it must match the timestep's
        ' position in Timesteps.
        Dim row As DataRow = hydrograph.Rows(irrigation.TimestepNumber(middle))
        Assert.Equal(middle.T, CDbl(row(0)))
        Assert.Equal(node.Y, CDbl(row(1)), 9)
        ' At time zero the field is dry, so the hydrograph's first depth at that distance is 0.
        Assert.Equal(0.0, CDbl(hydrograph.Rows(0)(1)))

        ' Profile: one row a node of the timestep at that time
        Dim profile As DataTable = irrigation.Profiles("Q", middle.T)
        ' Profiles at middle.T must return that timestep's nodes, one row each, in node order.
        Assert.Equal(middle.Nodes.Count, profile.Rows.Count)
        Assert.Equal(node.X, CDbl(profile.Rows(middle.Nodes.Count \ 2)(0)))
        Assert.Equal(node.Q, CDbl(profile.Rows(middle.Nodes.Count \ 2)(1)), 9)

        ' Animation frames: a fresh data set each call, Y and Z in mm
        Dim frames As DataSet = irrigation.IrrigationDataSet
        ' Each read of IrrigationDataSet builds a new DataSet, so repeated reads cost a full
        ' rebuild.
        Assert.NotSame(frames, irrigation.IrrigationDataSet)
        Assert.Equal(irrigation.Timesteps.Count, frames.Tables.Count)
        Dim frame As DataTable = frames.Tables(irrigation.TimestepNumber(middle))
        ' Z is stored in metres on the node and reported in millimetres in the frame, hence the
        ' factor 1000.
        Assert.Equal(node.Z * 1000.0, CDbl(frame.Rows(middle.Nodes.Count \ 2)("Z (mm)")), 6)

        ' Lower-quarter depth of a two-row profile: its one segment
        Dim flat As New DataTable()
        flat.Columns.Add("X", GetType(Double))
        flat.Columns.Add("Y", GetType(Double))
        flat.Rows.Add(0.0, 0.1)
        flat.Rows.Add(100.0, 0.1)
        ' With only two rows, the lower quarter lies inside the single segment, and a flat 0.1
        ' depth there gives 0.1.
        Assert.Equal(0.1, SrfrAPI.ProfileLQ(flat), 9)
    End Sub

    <Fact>
    Public Sub PowerLawPressureForceAboveYmax()
        ' Both paths agree above the bank and run on from the bank-full value
        Dim Ymax As Double = 0.2, FS As Double = 1.0, C As Double = 1.5, M As Double = 0.6
        Dim B, dBdY, AY, dAYdY, WP, dWPdY, RH, PFfull, PF As Double
        ' B is set to the same value before both calls, so the two calls differ only in depth.
        B = 99.0
        SrfrAPI.PowerLawFlowProperties(Ymax, Ymax, FS, C, M, B, dBdY, AY, dAYdY, WP, dWPdY, RH, PFfull)
        B = 99.0
        SrfrAPI.PowerLawFlowProperties(Ymax + 0.000001, Ymax, FS, C, M, B, dBdY, AY, dAYdY, WP, dWPdY, RH, PF)
        ' A depth 0.000001 above Ymax must give almost the bank-full force, so the above-bank
        ' formula continues on from bank-full without a jump.
        Assert.Equal(PFfull, PF, 6)
        ' At 0.05 above the bank, PowerLawPressureForce and PowerLawFlowProperties must agree to
        ' 12 decimals.
        Assert.Equal(SrfrAPI.PowerLawPressureForce(Ymax + 0.05, Ymax, FS, C, M), _
                     PowerLawPF(Ymax + 0.05, Ymax, FS, C, M), 12)
    End Sub

    ''' <summary>
    ''' Returns only the pressure force from PowerLawFlowProperties and discards its other ByRef
    ''' outputs.
    ''' </summary>
    Private Shared Function PowerLawPF(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, ByVal C As Double, ByVal M As Double) As Double
        Dim B, dBdY, AY, dAYdY, WP, dWPdY, RH, PF As Double
        SrfrAPI.PowerLawFlowProperties(Y, Ymax, FS, C, M, B, dBdY, AY, dAYdY, WP, dWPdY, RH, PF)
        Return PF
    End Function

    ' Chezy C tables pass validation, and a roughness table for a later time applies from then on:
    ' n 0.15 at the start and 0.04 from 60 s advance about as fast as 0.04 throughout
    <Fact>
    Public Sub RoughnessVariationsAreApplied()
        Dim api As SrfrAPI = Inputs(False)
        Dim chezy As New ChezyC()
        chezy.d = 10.0
        ' A Chezy table by distance from time 0, with the same d at both ends. The run only has to
        ' end without error.
        Dim table As VaryByLoc = chezy.AddRoughnessTable(VaryByLoc.LocTypes.ByDist, 0.0)
        table.Rows.Add(0.0, 10.0, 0.0)
        table.Rows.Add(100.0, 10.0, 0.0)
        api.Roughness = chezy
        Run(api, New ZeroInertia())

        Dim advanceTimes As New List(Of Double)
        ' The first pass uses n 0.04 throughout. The second starts at 0.15 and switches to 0.04 at
        ' 60 s. Both passes record the time the front first reaches 100 m.
        For Each useTables As Boolean In {False, True}
            api = Inputs(False)
            Dim manning As New ManningN()
            manning.n = 0.04
            If useTables Then
                table = manning.AddRoughnessTable(VaryByLoc.LocTypes.ByDist, 0.0)
                table.Rows.Add(0.0, 0.15, 0.0)
                table.Rows.Add(100.0, 0.15, 0.0)
                table = manning.AddRoughnessTable(VaryByLoc.LocTypes.ByDist, 60.0)
                table.Rows.Add(0.0, 0.04, 0.0)
                table.Rows.Add(100.0, 0.04, 0.0)
            End If
            api.Roughness = manning
            For Each ts As Timestep In Run(api, New ZeroInertia()).Timesteps
                ' In a one-line If, both statements after Then run only when the condition holds.
                ' If the front never reached 100 m, no time would be added and the indexing below
                ' would throw.
                If 100.0 <= ts.XA Then advanceTimes.Add(ts.T) : Exit For
            Next
        Next
        ' A ±2 % band, for example 980 to 1020 s for a 1000 s baseline. The 0.15 in the first 60 s
        ' may delay the advance only slightly.
        Assert.InRange(advanceTimes(1), advanceTimes(0) * 0.98, advanceTimes(0) * 1.02)
    End Sub

    ' Surges after gaps longer than a surge are applied and counted in turn
    <Fact>
    Public Sub SurgesAfterLongGapsAreCountedInOrder()
        Dim api As SrfrAPI = Inputs(False)
        Dim surges As New SurgeInflow()
        ' Three 300 s surges at 0.03, each followed by a 900 s gap, which is three times the surge
        ' length.
        surges.AddSurgeTimeEntry(0, 300, 0.03)
        surges.AddSurgeTimeEntry(1200, 1500, 0.03)
        surges.AddSurgeTimeEntry(2400, 2700, 0.03)
        api.Inflow = surges
        Run(api, New ZeroInertia())
        ' By 2000 s two surges are done: 2 × 300 × 0.03 = 18. The gap time after the second surge
        ' still counts as surge 2.
        Assert.Equal(18.0, surges.AppliedVolume(2000.0), 6)
        Assert.Equal(2, surges.SurgeNumber(2000.0))

        ' A table starting with no flow: its first rise is the first surge
        Dim tabulated As New TabulatedInflow()
        ' The zero rate at time 0 is not a surge. The rise at 300 s starts surge 1, so the table
        ' has one surge and 450 s falls within it.
        tabulated.AddInflowChange(0, 0.0)
        tabulated.AddInflowChange(300, 0.03)
        tabulated.AddInflowChange(600, 0.0)
        Assert.True(tabulated.ValidateProperties())
        Assert.Equal({1, 1}, {tabulated.NumberOfSurges, tabulated.SurgeNumber(450.0)})
    End Sub

    ' An empty time cell in an infiltration variation table is reported, not thrown
    <Fact>
    Public Sub EmptyVariationTimeCellsAreReported()
        Dim timeRated As New TimeRatedIntakeFamily()
        timeRated.CorrInfiltrationTime = 3600.0
        Dim table As VaryByLoc = timeRated.AddInfiltrationTable(VaryByLoc.LocTypes.ByDist, 0.0)
        ' The second row of each table leaves its time cell empty as DBNull. Simulate must report
        ' this as InvalidVaryByLocTime with a message rather than throwing.
        table.Rows.Add(0.0, 3600.0, 0.0)
        table.Rows.Add(100.0, DBNull.Value, 0.0)
        Dim characteristic As New CharacteristicInfiltrationTime()
        characteristic.CharInfiltrationTime = 3600.0 : characteristic.CharInfiltrationDepth = 0.05
        table = characteristic.AddInfiltrationTable(VaryByLoc.LocTypes.ByDist, 0.0)
        table.Rows.Add(0.0, 0.05, 3600.0, 0.5, 0.0)
        table.Rows.Add(100.0, 0.05, DBNull.Value, 0.5, 0.0)
        For Each family As Infiltration In New Infiltration() {timeRated, characteristic}
            family.WettedPerimeterMethod = Infiltration.WettedPerimeterMethods.BorderWidth
            Dim api As SrfrAPI = Inputs(False)
            api.Infiltration = family
            api.Simulate(New ZeroInertia(), "empty cell")
            Assert.Equal(SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime, SrfrAPI.SrfrErrorCode)
            Assert.Contains("value is missing", SrfrAPI.SrfrErrorMsg)
        Next
    End Sub

    ' With an intake c above the limiting depth, the limit applies as the front wets each node
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub LimitingDepthReachedOnWettingStillAdvances(ByVal kinematicWave As Boolean)
        Dim api As SrfrAPI = Inputs(False)
        ' The intake c of 0.01 is already above the 0.005 limit, so each node reaches the limiting
        ' depth as soon as the front wets it. The advance must still reach the field end under
        ' both solution models.
        Dim kostiakov As New ModifiedKostiakov() : kostiakov.k = 0.0006 : kostiakov.a = 0.4 : kostiakov.c = 0.01
        kostiakov.WettedPerimeterMethod = Infiltration.WettedPerimeterMethods.BorderWidth
        kostiakov.DlimitIsEnabled = True : kostiakov.Dlimit = 0.005
        api.Infiltration = kostiakov
        Dim solmod As SolutionModel = New ZeroInertia()
        If kinematicWave Then solmod = New KinematicWave()
        Dim maxXA As Double = 0
        For Each ts As Timestep In Run(api, solmod).Timesteps
            maxXA = Math.Max(maxXA, ts.XA)
        Next
        Assert.Equal(100.0, maxXA, 6)
    End Sub

End Class
