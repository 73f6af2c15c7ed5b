Imports Srfr

Public Class SrfrViewerTests

    ' A Friend control or Private field of a form, by name
    Private Shared Function Member(Of T)(ByVal owner As Object, ByVal name As String) As T
        ' NonPublic with Instance finds Friend and Private instance members, and a property of
        ' that name is tried before a field; a name that matches neither makes GetField return
        ' Nothing, so the test fails with an exception instead of getting a default value.
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim prop As Reflection.PropertyInfo = owner.GetType().GetProperty(name, flags)
        If prop IsNot Nothing Then Return CType(prop.GetValue(owner, Nothing), T)
        Return CType(owner.GetType().GetField(name, flags).GetValue(owner), T)
    End Function

    ' Raises a mouse event on a control as Windows Forms does
    Private Shared Sub Mouse(ByVal control As Control, ByVal onEvent As String, ByVal button As MouseButtons, ByVal pt As Point)
        ' The method is looked up on Control, where the protected OnMouse methods are declared,
        ' and Invoke dispatches virtually on the given control, so any override and any subscribed
        ' handler run as they would for real input.
        Dim method As Reflection.MethodInfo = GetType(Control).GetMethod(onEvent, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' One click and a wheel delta of 0; the point is in the control's client coordinates.
        method.Invoke(control, New Object() {New MouseEventArgs(button, 1, pt.X, pt.Y, 0)})
    End Sub

    Private Shared Function OpenForm(Of T As Form)() As T
        ' Last picks the most recently opened form of that type; it throws if none is open.
        Return Application.OpenForms.OfType(Of T)().Last()
    End Function

    ' Pixels of each colour (by ARGB) in an image
    Private Shared Function ColourCounts(ByVal image As Image) As Dictionary(Of Integer, Integer)
        ' Copying into a new Bitmap lets GetPixel work whatever kind of Image was drawn.
        Dim bmp As New Bitmap(image)
        Dim counts As New Dictionary(Of Integer, Integer)
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                Dim argb As Integer = bmp.GetPixel(x, y).ToArgb()
                Dim n As Integer = 0
                ' When the colour is new, TryGetValue leaves n at 0, so the entry starts at 1.
                counts.TryGetValue(argb, n)
                counts(argb) = n + 1
            Next
        Next
        Return counts
    End Function

    <Fact>
    Public Sub IrrigationViewerDrawsTheIrrigation()
        ' The viewer is never shown, so the drawing checked below comes from setting Irrigation
        ' alone.
        Dim viewer As New IrrigationViewer()
        viewer.Irrigation = StreamCellAnimationViewerTests.FinishedRun()
        Dim counts As Dictionary(Of Integer, Integer) = ColourCounts(Member(Of PictureBox)(viewer, "GraphicsFrame").Image)
        ' The cells in dark grey, the advance line in dark blue and the recession line in brown
        For Each colour As Color In {Color.DarkGray, Color.DarkBlue, Color.Brown}
            ' Each colour must cover more than 100 pixels, so a stray pixel of that shade does not
            ' pass.
            Assert.True(counts.ContainsKey(colour.ToArgb()) AndAlso 100 < counts(colour.ToArgb()), colour.Name)
        Next
        viewer.Dispose()
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub HydrographAndProfileViewersDrawTheChosenProperty(ByVal hydrograph As Boolean)
        Dim viewer As New IrrigationViewer()
        viewer.Irrigation = StreamCellAnimationViewerTests.FinishedRun()
        viewer.Show()
        Dim graphViewer As Form
        If hydrograph Then
            viewer.ShowHydrographViewer()
            graphViewer = OpenForm(Of HydrographViewer)()
        Else
            viewer.ShowProfileViewer()
            graphViewer = OpenForm(Of ProfileViewer)()
        End If
        Dim curves As New List(Of Integer)
        ' Each selection redraws the graph, and the dark blue pixel count is recorded for Z and
        ' then for Q.
        For Each symbol As String In {"Z", "Q"}
            Member(Of ComboBox)(graphViewer, "NodeProperties").SelectedItem = symbol
            Dim counts As Dictionary(Of Integer, Integer) = ColourCounts(Member(Of PictureBox)(graphViewer, "GraphicsFrame").Image)
            ' The curve is drawn in dark blue
            Assert.True(counts.ContainsKey(Color.DarkBlue.ToArgb()), symbol)
            curves.Add(counts(Color.DarkBlue.ToArgb()))
        Next
        ' Equal counts would mean the graph ignored the chosen property.
        Assert.NotEqual(curves(0), curves(1))
        viewer.Close()
    End Sub

    <Fact>
    Public Sub ViewInputsFillsTheFourGrids()
        Dim viewer As New IrrigationViewer()
        viewer.Irrigation = StreamCellAnimationViewerTests.FinishedRun()
        viewer.Show()
        Member(Of ToolStripMenuItem)(viewer, "ViewInputsToolStripMenuItem").PerformClick()
        For Each grid As String In {"CrossSectionGridView", "InfiltrationGridView", "RoughnessGridView", "VariationsGridView"}
            ' Each grid must have at least one row after the menu click; the grids are read from
            ' the viewer's InputsEditor.
            Assert.True(0 < Member(Of DataGridView)(viewer.InputsEditor, grid).Rows.Count, grid)
        Next
        viewer.Close()
    End Sub

    <Fact>
    Public Sub MouseMoveAndClickSelectTheCellUnderTheMouse()
        Dim irrigation As Irrigation = StreamCellAnimationViewerTests.FinishedRun()
        Dim viewer As New IrrigationViewer()
        viewer.Irrigation = irrigation
        viewer.Show()
        viewer.ShowProfileViewer()
        Dim frame As PictureBox = Member(Of PictureBox)(viewer, "GraphicsFrame")
        Dim view As Viewport = Member(Of Viewport)(viewer, "mView")
        ' Cell distances are matched against the last timestep's node positions, because the
        ' hydrograph's Distances index is looked up in this list; IndexOf gives -1 if the X is
        ' absent.
        Dim lastX As List(Of Double) = irrigation.LastTimestep.Nodes.Select(Function(n) n.X).ToList()

        ' A left click in a cell of timestep k: the profile viewer lists the times after the
        ' initial one, so it shows item k - 1, and View > Hydrograph opens at the cell's distance
        Dim k As Integer = irrigation.Timesteps.Count \ 2
        Dim ts As Timestep = irrigation.Timesteps(k)
        Dim j As Integer = ts.Nodes.Count \ 2
        ' The point is the middle of the cell, halfway between nodes j and j + 1 in distance and
        ' halfway between the times of timesteps k - 1 and k; for k = 10 it lies between the times
        ' of timesteps 9 and 10, and WorldToBitmap turns it into a pixel of the frame.
        Dim pt As Point = view.WorldToBitmap(New PointF((ts.Nodes(j).X + ts.Nodes(j + 1).X) / 2, (irrigation.Timesteps(k - 1).T + ts.T) / 2))
        ' The move comes first so the cell under the mouse is known before the button goes down.
        Mouse(frame, "OnMouseMove", MouseButtons.None, pt)
        Mouse(frame, "OnMouseDown", MouseButtons.Left, pt)
        Assert.Equal(k - 1, Member(Of ComboBox)(OpenForm(Of ProfileViewer)(), "Times").SelectedIndex)
        Member(Of ToolStripMenuItem)(viewer, "ViewHydrographItem").PerformClick()
        Assert.Equal(lastX.IndexOf(ts.Nodes(j).X), Member(Of ComboBox)(OpenForm(Of HydrographViewer)(), "Distances").SelectedIndex)

        ' A right click in another cell, then View Hydrograph... in the context menu
        j = ts.Nodes.Count \ 4
        pt = view.WorldToBitmap(New PointF((ts.Nodes(j).X + ts.Nodes(j + 1).X) / 2, (irrigation.Timesteps(k - 1).T + ts.T) / 2))
        Mouse(frame, "OnMouseMove", MouseButtons.None, pt)
        Mouse(frame, "OnMouseDown", MouseButtons.Right, pt)
        Member(Of ToolStripMenuItem)(viewer, "ViewHydrographContextItem").PerformClick()
        ' The right click opened this menu; it is closed so it does not stay over later steps.
        Member(Of ContextMenuStrip)(viewer, "ViewerContextMenu").Close()
        Assert.Equal(lastX.IndexOf(ts.Nodes(j).X), Member(Of ComboBox)(OpenForm(Of HydrographViewer)(), "Distances").SelectedIndex)
        viewer.Close()
    End Sub

End Class
