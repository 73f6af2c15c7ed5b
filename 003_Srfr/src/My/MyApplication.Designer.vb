Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Simulates the engine's default irrigation (border strip, Manning n, Kostiakov
        ''' infiltration, a standard hydrograph cut off at its default time, zero inertia) and
        ''' shows it in the IrrigationViewer, the main window. Diagnostics keep each stream's
        ''' iterations for the StreamViewer.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Dim viewer As New IrrigationViewer()
            viewer.Irrigation = SimulateDefaultIrrigation()
            Me.MainForm = viewer
        End Sub

        Friend Shared Function SimulateDefaultIrrigation() As Irrigation
            Dim api As New SrfrAPI()
            api.CrossSection = New BorderStrip()
            api.Roughness = New ManningN()
            api.Infiltration = New KostiakovFormula()
            Dim inflow As New StandardHydrograph()
            inflow.Tco = StandardHydrograph.DefaultTco
            api.Inflow = inflow
            api.Simulate(New ZeroInertia() With {.EnableDiagnostics = True}, "Default Irrigation")
            Return SrfrAPI.Irrigation
        End Function

    End Class

End Namespace
