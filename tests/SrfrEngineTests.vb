Imports Srfr

Public Class SrfrEngineTests

    ' A short field: 100 m, 0.2 % slope, Manning n 0.15, Kostiakov infiltration, 30 min inflow
    Private Shared Function Inputs(ByVal furrow As Boolean) As SrfrAPI
        Dim api As New SrfrAPI()
        Dim section As CrossSection
        Dim kf As New KostiakovFormula()
        kf.k = 0.0008
        kf.a = 0.5
        Dim hydrograph As New StandardHydrograph()
        hydrograph.Tco = 1800.0
        If furrow Then
            Dim trapezoid As New TrapezoidFurrow()
            trapezoid.BW = 0.1
            trapezoid.SS = 1.0
            trapezoid.FurrowSpacing = 1.0
            trapezoid.FurrowsPerSet = 1.0
            section = trapezoid
            hydrograph.Q0 = 0.002
        Else
            section = New BorderStrip()
            section.BorderWidth = 10.0
            section.FurrowsPerSet = 1.0
            kf.WettedPerimeterMethod = Infiltration.WettedPerimeterMethods.BorderWidth
            hydrograph.Q0 = 0.03
        End If
        section.Length = 100.0
        section.S0 = 0.002
        api.CrossSection = section
        Dim n As New ManningN()
        n.n = 0.15
        api.Roughness = n
        api.Infiltration = kf
        api.Inflow = hydrograph
        Return api
    End Function

    ' Vin - Vro - VY - VZ over the run, as a fraction of Vin
    Private Shared Function MassBalance(ByVal irrigation As Irrigation) As Double
        Dim vin, vro As Double
        For Each ts As Timestep In irrigation.Timesteps
            If ts.EarlierTimestep IsNot Nothing Then
                vin += ts.Vin()
                vro += ts.Vro()
            End If
        Next
        Dim last As Timestep = irrigation.LastTimestep
        If Environment.GetEnvironmentVariable("SRFRDBG") = irrigation.IrrigationName Then
            Dim cv As Double = 0
            For Each ts As Timestep In irrigation.Timesteps
                cv += If(ts.EarlierTimestep Is Nothing, 0, ts.Vin() - ts.Vro())
                Console.WriteLine("  {0,4} T {1,9:F1} XA {2,8:F3} L {3} R {4} VY {5,8:F3} VZ {6,8:F3} Vin-Vro {7,8:F3} bal {8,8:F4} nodes {9} Q0 {10:F5}", irrigation.TimestepNumber(ts), ts.T, ts.XA, ts.LBFLG, ts.RBFLG, ts.VY, ts.VZ, cv, cv - ts.VY - ts.VZ, ts.Nodes.Count, ts.Nodes(0).Q)
            Next
        End If
        Console.WriteLine("{7}: steps {0} T {1} XA {2} Vin {3} Vro {4} VY {5} VZ {6} err {8}", irrigation.Timesteps.Count, last.T, last.XA, vin, vro, last.VY, last.VZ, irrigation.IrrigationName, (vin - vro - last.VY - last.VZ) / vin)
        Return (vin - vro - last.VY - last.VZ) / vin
    End Function

    Private Shared Sub Run(ByVal api As SrfrAPI, ByVal solmod As SolutionModel, ByVal name As String)
        Try
            api.Simulate(solmod, name)
        Catch ex As Exception
            Console.WriteLine(name & ": THROWS " & ex.ToString)
            Throw
        End Try
        Console.WriteLine(name & ": " & SrfrAPI.SrfrErrorCode.ToString & " " & SrfrAPI.SrfrErrorMsg)
        If SrfrAPI.Irrigation IsNot Nothing AndAlso SrfrAPI.Irrigation.IrrigationName = name Then MassBalance(SrfrAPI.Irrigation)
    End Sub

    <Theory>
    <InlineData(False, False)>
    <InlineData(False, True)>
    <InlineData(True, False)>
    <InlineData(True, True)>
    Public Sub SectionsAndModels(ByVal furrow As Boolean, ByVal kinematic As Boolean)
        Dim api As SrfrAPI = Inputs(furrow)
        Dim solmod As SolutionModel = If(kinematic, CType(New KinematicWave(), SolutionModel), New ZeroInertia())
        Run(api, solmod, "sec " & furrow & " kw " & kinematic)
    End Sub

    <Theory>
    <InlineData("tab")>
    <InlineData("surge")>
    <InlineData("surgekw")>
    <InlineData("blocked")>
    <InlineData("CnAn")>
    <InlineData("Chezy")>
    <InlineData("Sayre")>
    Public Sub Others(ByVal what As String)
        Dim api As SrfrAPI = Inputs(False)
        Dim solmod As SolutionModel = New ZeroInertia()
        Select Case what
            Case "tab"
                Dim tab As New TabulatedInflow()
                tab.AddInflowChange(0, 0.03)
                tab.AddInflowChange(900, 0.02)
                tab.AddInflowChange(1800, 0.0)
                api.Inflow = tab
            Case "surge", "surgekw"
                Dim surge As New SurgeInflow()
                surge.AddSurgeTimeEntry(0, 900, 0.03)
                surge.AddSurgeTimeEntry(1800, 2700, 0.03)
                api.Inflow = surge
                If what = "surgekw" Then solmod = New KinematicWave()
            Case "blocked"
                api.CrossSection.DownstreamBoundary = CrossSection.DownstreamConditions.BlockedEnd
            Case "CnAn"
                Dim r As New ManningCnAn()
                r.Cn = 0.15
                r.An = 0.0
                api.Roughness = r
            Case "Chezy"
                Dim r As New ChezyC()
                r.d = 10
                api.Roughness = r
            Case "Sayre"
                Dim r As New SayreAlbertsonChi()
                r.Chi = 0.005
                api.Roughness = r
        End Select
        Run(api, solmod, what)
    End Sub

    <Theory>
    <InlineData("MK")>
    <InlineData("BF")>
    <InlineData("TOK")>
    <InlineData("TOB")>
    <InlineData("NRCS")>
    <InlineData("TR")>
    <InlineData("CIT")>
    <InlineData("GA")>
    <InlineData("TabRate")>
    <InlineData("Hydrus")>
    Public Sub Families(ByVal what As String)
        Dim api As SrfrAPI = Inputs(False)
        Dim inf As Infiltration = Nothing
        Select Case what
            Case "MK"
                Dim f As New ModifiedKostiakov() : f.k = 0.0006 : f.a = 0.4 : f.b = 0.000001 : inf = f
            Case "BF"
                Dim f As New BranchFunction() : f.k = 0.0006 : f.a = 0.4 : f.b = 0.000001 : inf = f
            Case "TOK"
                Dim f As New TimeOffsetKostiakov() : f.k = 0.0006 : f.a = 0.4 : f.b = 0.000001 : inf = f
            Case "TOB"
                Dim f As New TimeOffsetBranch() : f.k = 0.0006 : f.a = 0.4 : f.b = 0.000001 : inf = f
            Case "NRCS"
                Dim f As New NrcsIntakeFamily() : f.NrcsFamily = NrcsIntakeFamily.NrcsIntakeFamilies.Family050 : inf = f
            Case "TR"
                Dim f As New TimeRatedIntakeFamily() : f.CorrInfiltrationTime = 3600 : inf = f
            Case "CIT"
                Dim f As New CharacteristicInfiltrationTime() : f.CharInfiltrationTime = 3600 : f.CharInfiltrationDepth = 0.05 : inf = f
            Case "GA"
                Dim f As New GreenAmpt() : f.Phi = 0.436 : f.Theta0 = 0.175 : f.hf = 0.1822 : f.Ks = 0.0000036667 : inf = f
            Case "TabRate", "Hydrus"
                Dim f As TabulatedRate = If(what = "Hydrus", New Hydrus(), New TabulatedRate())
                Dim t As New DataTable()
                t.Columns.Add("Time (s)", GetType(Double))
                t.Columns.Add("Rate (m/s)", GetType(Double))
                t.Rows.Add(0.0, 0.00003)
                t.Rows.Add(600.0, 0.00001)
                t.Rows.Add(3600.0, 0.000004)
                f.InfiltrationRateTable = t
                inf = f
        End Select
        inf.WettedPerimeterMethod = Infiltration.WettedPerimeterMethods.BorderWidth
        api.Infiltration = inf
        Run(api, New ZeroInertia(), what)
    End Sub

End Class
