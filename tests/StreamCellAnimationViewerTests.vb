Imports Srfr

''' <summary>
''' The stream, cell and animation viewers over a finished run (the program's default inputs,
''' ZeroInertia with diagnostics so that streams keep their iterations).
''' </summary>
Public Class StreamCellAnimationViewerTests

    ''' <summary>
    ''' Shared by every test in this and other classes through FinishedRun, so the default run is
    ''' simulated once, not per test.
    ''' </summary>
    Private Shared mIrrigation As Irrigation

    ' The program's start, simulated again when another test's Simulate has replaced it
    Friend Shared Function FinishedRun() As Irrigation
        ' The run is simulated again when nothing is cached or when SrfrAPI.Irrigation no longer
        ' holds the cached object.
        If mIrrigation Is Nothing OrElse SrfrAPI.Irrigation IsNot mIrrigation Then
            mIrrigation = Global.Srfr.My.MyApplication.SimulateDefaultIrrigation()
        End If
        Return mIrrigation
    End Function

    ' The pixels of the upper or lower half of an image, as PNG text
    Private Shared Function Half(ByVal image As Image, ByVal upper As Boolean) As String
        Dim bmp As Bitmap = CType(image, Bitmap)
        ' Integer division: with an odd height the last row is in neither half.
        Dim h As Integer = bmp.Height \ 2
        Using part As Bitmap = bmp.Clone(New Rectangle(0, If(upper, 0, h), bmp.Width, h), bmp.PixelFormat), _
              stream As New IO.MemoryStream()
            part.Save(stream, Imaging.ImageFormat.Png)
            Return Convert.ToBase64String(stream.ToArray())
        End Using
    End Function

    <Fact>
    Public Sub StreamViewerDrawsBothGraphsForEachGraphType()
        Using viewer As New StreamViewer()
            viewer.Irrigation = FinishedRun()
            viewer.Show()
            ' A frame cleared to the control colour gives the halves of an undrawn picture, so the
            ' sets count an empty graph as one of their images.
            Dim blank As New Bitmap(viewer.GraphicsFrame.Width, viewer.GraphicsFrame.Height)
            Graphics.FromImage(blank).Clear(SystemColors.Control)
            Dim firsts As New HashSet(Of String) From {Half(blank, True)}
            Dim seconds As New HashSet(Of String) From {Half(blank, False)}
            ' Each second graph type redraws the frame, adding one lower half per type, while the
            ' upper half should keep the same image throughout.
            For Each second As StreamViewer.SecondGraphTypes In [Enum].GetValues(GetType(StreamViewer.SecondGraphTypes))
                viewer.SecondGraphType = second
                firsts.Add(Half(viewer.GraphicsFrame.Image, True))
                seconds.Add(Half(viewer.GraphicsFrame.Image, False))
            Next
            ' Switching the flow graph to elevation must give a new upper half.
            viewer.FlowGraphType = StreamViewer.FlowGraphTypes.ByElevation
            firsts.Add(Half(viewer.GraphicsFrame.Image, True))
            ' blank, depth and elevation; blank and the four second graphs
            Assert.Equal(3, firsts.Count)
            Assert.Equal(5, seconds.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NextAndPreviousStreamMoveToTheNeighbouringStream()
        Using viewer As New StreamViewer()
            viewer.Irrigation = FinishedRun()
            viewer.Show()
            Dim first As Stream = viewer.Stream
            ' Without a following stream, the step forward and back could not be checked.
            Assert.NotNull(first.NextStream)
            viewer.NextStreamButton.PerformClick()
            Assert.Same(first.NextStream, viewer.Stream)
            viewer.PrevStreamButton.PerformClick()
            ' Assert.Same checks identity, so stepping back returns the very stream first shown.
            Assert.Same(first, viewer.Stream)
        End Using
    End Sub

    <Fact>
    Public Sub ContextMenuOpensStreamAndCellViewers()
        Using irrigationViewer As New IrrigationViewer()
            irrigationViewer.Irrigation = FinishedRun()
            irrigationViewer.Show()
            ' The context menu items are clicked directly, without a right click on a cell first.
            irrigationViewer.ViewStreamContextMenuItem.PerformClick()
            Assert.NotNull(irrigationViewer.StreamViewer.Stream)
            irrigationViewer.ViewCellContextItem.PerformClick()
            Assert.True(irrigationViewer.CellViewer.Visible)
            irrigationViewer.StreamViewer.Close()
            irrigationViewer.CellViewer.Close()
        End Using
    End Sub

    <Fact>
    Public Sub CellViewerShowsTheSelectedCellAndStepsToTheNext()
        ' The first stream across all timesteps that has at least two cells, so stepping to a next
        ' cell is possible.
        Dim cells As List(Of Cell) = FinishedRun().Timesteps.SelectMany(Function(t) t.Streams).First(Function(s) 1 < s.Cells.Count).Cells
        Using viewer As New CellViewer()
            viewer.Show()
            viewer.SelectedCell = cells(0)
            ' The title numbers cells from 1, so the first cell of the list is "Cell #1)".
            Assert.Contains("Cell #1)", viewer.Text)
            viewer.NextCellButton.PerformClick()
            Assert.Same(cells(1), viewer.SelectedCell)
            Assert.Contains("Cell #2)", viewer.Text)
        End Using
    End Sub

    ' The graph regions of a multi-graph, as DrawGraphs lays them out
    Private Class RegionsGraph
        Inherits XYmultiGraph
        Public Sub New(ByVal canvas As Bitmap)
            MyBase.New(canvas)
        End Sub
        Public ReadOnly Property Regions() As List(Of Rectangle)
            Get
                Return mGraphRegions
            End Get
        End Property
        Public Function FooterHeight() As Single
            Using g As Graphics = Graphics.FromImage(mCanvas)
                ' The footer is one line of the first graph's first column name measured in the
                ' bold font.
                Return g.MeasureString(mGraphs(0).GraphTable.Columns(0).ColumnName, mBold).Height
            End Using
        End Function
    End Class

    <Fact>
    Public Sub MultiGraphRegionsFillTheHeightBetweenHeaderAndFooter()
        ' Heights 300 to 305, shared between 2 and 3 graphs, leave every remainder of the
        ' division, for example 301 over 2 graphs.
        For graphCount As Integer = 2 To 3
            For height As Integer = 300 To 305
                Dim multiGraph As New RegionsGraph(New Bitmap(400, height))
                multiGraph.Graphs = New List(Of XYmultiGraph.Graph)
                For n As Integer = 1 To graphCount
                    Dim table As New DataTable
                    table.Columns.Add("X (m)", GetType(Double))
                    table.Columns.Add("Y" & n, GetType(Double))
                    table.Rows.Add(0.0, 0.0)
                    table.Rows.Add(100.0, 1.0)
                    multiGraph.Graphs.Add(New XYmultiGraph.Graph(table, New RectangleF(0, 0, 100, 1)))
                Next
                multiGraph.DrawGraphs()
                ' CInt rounds the measured footer height; the region heights must add up to the
                ' rest of the canvas, so no pixel row is lost to rounding.
                Assert.Equal(CInt(height - multiGraph.FooterHeight()), multiGraph.Regions.Sum(Function(r) r.Height))
                ' Each canvas is disposed before the next size is tried.
                multiGraph.Canvas.Dispose()
            Next
        Next
    End Sub

    <Fact>
    Public Sub AnimationStepsToALaterFrameAndOpensTwice()
        Using irrigationViewer As New IrrigationViewer()
            irrigationViewer.Irrigation = FinishedRun()
            ' The menu item opens the animation viewer although the irrigation viewer is not
            ' shown.
            irrigationViewer.AnimationToolStripMenuItem.PerformClick()
            Dim viewer As AnimationViewer = irrigationViewer.AnimationViewer
            Dim frame1 As String = Half(viewer.GraphicsFrame.Image, True)
            For n As Integer = 1 To 20
                viewer.NextFrameButton.PerformClick()
            Next
            ' Frames start at 1, so 20 clicks from the first frame reach frame 21.
            Assert.Equal(21, viewer.FrameNumber)
            Assert.NotEqual(frame1, Half(viewer.GraphicsFrame.Image, True))
            irrigationViewer.AnimationToolStripMenuItem.PerformClick()
            ' A second click creates a new AnimationViewer instead of reusing the first one.
            Assert.NotSame(viewer, irrigationViewer.AnimationViewer)
            irrigationViewer.AnimationViewer.Close()
        End Using
    End Sub

End Class
