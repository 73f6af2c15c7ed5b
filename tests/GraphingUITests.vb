Imports DataStore
Imports GraphingUI

''' <summary>
''' Exercises the graphing controls by building them from small in-memory tables and grids, drawing
''' them off screen, and checking the produced Image pixel by pixel. The tests also check the axis
''' limits the controls report, their context menus, clipboard output and tooltip, and the GIF
''' helpers. Curve and NewGraph build and draw a 500 by 400 graph. IsRed and the inline pixel
''' lookups probe the image near points computed from GraphRect or ContourRect and the axis limits
''' the data imply. PopupTexts and ClickItem drive the context menu the way a user would.
''' </summary>
Public Class GraphingUITests

  ' One red straight line from (x0, 0) to (x0 + 100, maxY).
  Private Shared Function Curve(ByVal name As String, ByVal x0 As Double, ByVal maxY As Double) As DataTable
    Dim table As New DataTable(name)
    table.Columns.Add("Distance (m)", GetType(Double))
    table.Columns.Add("Depth (mm)", GetType(Double))
    ' The colour travels on the table as an extended property; tests read it back as red pixels,
    ' or remove it to test the default.
    table.ExtendedProperties.Add("Color", Color.Red)
    ' Eleven rows at X offsets 0 to 100 in steps of 10; x0 = -50 and maxY = 0.1 give (-50, 0) to
    ' (50, 0.1), with (0, 0.05) halfway.
    For x As Double = 0 To 100 Step 10
      table.Rows.Add(x0 + x, maxY * x / 100)
    Next
    Return table
  End Function

  Private Shared Function NewGraph(ByVal ParamArray tables() As DataTable) As ctl_Graph2D
    Dim data As New DataSet("Graph")
    ' Tables join one DataSet in the given order; with none, the graph is drawn from an empty set.
    For Each table As DataTable In tables
      data.Tables.Add(table)
    Next
    Dim graph As New ctl_Graph2D(data)
    graph.Size = New Size(500, 400)
    graph.UnitsY = UnitsDefinition.Units.Millimeters
    graph.DrawImage()
    Return graph
  End Function

  ''' <summary>
  ''' Looks in the 5 by 5 square centred on (x, y), so a line a pixel or two off the rounded point
  ''' still counts; the point must be at least 2 pixels inside the bitmap or GetPixel throws.
  ''' </summary>
  Private Shared Function IsRed(ByVal image As Image, ByVal x As Integer, ByVal y As Integer) As Boolean
    Dim bitmap As Bitmap = CType(image, Bitmap)
    For dx As Integer = -2 To 2
      For dy As Integer = -2 To 2
        Dim pixel As Color = bitmap.GetPixel(x + dx, y + dy)
        ' Needs strong red with weak green and blue, so black axes, grid lines or a light
        ' background never match.
        If 200 < pixel.R And pixel.G < 80 And pixel.B < 80 Then Return True
      Next
    Next
    Return False
  End Function

  ' Shows the context menu the way a right click does and returns its item texts.
  Private Shared Function PopupTexts(ByVal control As Control) As String()
    ' OnPopup is not public, so reflection finds it with both visibility flags; invoking it raises
    ' Popup, letting any handler update the items before they are read.
    Dim onPopup As Reflection.MethodInfo = GetType(ContextMenu).GetMethod("OnPopup", _
      Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
    onPopup.Invoke(control.ContextMenu, New Object() {EventArgs.Empty})
    Dim texts As New List(Of String)
    For Each item As MenuItem In control.ContextMenu.MenuItems
      texts.Add(item.Text)
    Next
    Return texts.ToArray()
  End Function

  Private Shared Sub ClickItem(ByVal control As Control, ByVal text As String)
    ' Clicks every item whose text matches exactly; with no match nothing happens, and the later
    ' clipboard check fails instead.
    For Each item As MenuItem In control.ContextMenu.MenuItems
      If item.Text = text Then item.PerformClick()
    Next
  End Sub

  <Theory>
  <InlineData(0.0)>
  <InlineData(-50.0)>
  <InlineData(-200.0)>
  Public Sub GraphDrawsCurveWhereDataSay(ByVal x0 As Double)
    Dim graph As ctl_Graph2D = NewGraph(Curve("Line", x0, 0.1))
    Assert.Equal(x0, graph.MinX)
    Dim plot As Rectangle = graph.GraphRect
    ' Y runs from 0 to 105% of the highest value.
    For Each fraction As Double In New Double() {0.2, 0.5, 0.8}
      Dim x As Integer = CInt(plot.Left + fraction * plot.Width)
      Dim y As Integer = CInt(plot.Bottom - fraction / 1.05 * plot.Height)
      Assert.True(IsRed(graph.Image, x, y), "curve at " & fraction)
      ' Forty pixels higher must not be red, so a line drawn at the wrong scale cannot pass.
      Assert.False(IsRed(graph.Image, x, y - 40), "no curve above " & fraction)
    Next
  End Sub

  <Fact>
  Public Sub GraphRescalesWhenDataAreAddedAndRemoved()
    Dim graph As ctl_Graph2D = NewGraph(Curve("Small", 0, 0.1))
    Dim firstImage As Image = graph.Image
    ' Large spans X 100 to 200 and Y 0 to 0.4, so the limits widen to 200 and 0.42, which is 105%
    ' of 0.4.
    graph.AddData(Curve("Large", 100, 0.4))
    Assert.Equal(200.0, graph.MaxX)
    Assert.Equal(0.42, graph.MaxY, 6)
    Assert.NotSame(firstImage, graph.Image)
    Dim plot As Rectangle = graph.GraphRect
    ' At 0.75 of the width X is 150, where Large is at 0.2, which is 0.2 / 0.42 of the height.
    Assert.True(IsRed(graph.Image, CInt(plot.Left + 0.75 * plot.Width), CInt(plot.Bottom - 0.2 / 0.42 * plot.Height)))
    ' Removing by table name shrinks the limits back to Small's 100 and 0.105.
    graph.RemoveData("Large")
    Assert.Equal(100.0, graph.MaxX)
    Assert.Equal(0.105, graph.MaxY, 6)

    ' A table of another data set is refused at once, not renamed for ever
    Dim other As DataTable = New DataSet().Tables.Add("Other")
    Dim refused As Exception = Nothing
    ' Runs on a background thread joined for at most five seconds, so a hang fails the test
    ' instead of blocking the run.
    Dim adding As New Threading.Thread(Sub()
                                         Try
                                           graph.AddData(other)
                                         Catch ex As Exception
                                           refused = ex
                                         End Try
                                       End Sub)
    adding.IsBackground = True
    adding.Start()
    Assert.True(adding.Join(5000))
    Assert.IsType(Of ArgumentException)(refused)
  End Sub

  ' Each keyed curve has the colour of its key, whether or not an earlier one has its own
  <Fact>
  Public Sub KeyedCurvesTakeTheColoursOfTheirKeys()
    Dim first As DataTable = Curve("First", 0, 0.1)
    Dim second As DataTable = Curve("Second", 0, 0.05)
    ' First keeps red; Second has no colour of its own, and both carry Key.
    second.ExtendedProperties.Remove("Color")
    first.ExtendedProperties.Add("Key", True)
    second.ExtendedProperties.Add("Key", True)
    Dim graph As ctl_Graph2D = NewGraph(first, second)
    Dim plot As Rectangle = graph.GraphRect
    Dim x As Integer = CInt(plot.Left + 0.5 * plot.Width)
    ' At half width Second is at 0.025, against a Y range of 0.105 set by First's 0.1.
    Dim y As Integer = CInt(plot.Bottom - 0.025 / 0.105 * plot.Height)
    Dim near As IEnumerable(Of Color) = From dx In Enumerable.Range(-2, 5) From dy In Enumerable.Range(-2, 5)
                                        Select CType(graph.Image, Bitmap).GetPixel(x + dx, y + dy)
    ' The control's Color(2) must be among the 25 pixels round that point; ARGB values are
    ' compared because Color equality also compares names.
    Assert.Contains(graph.Color(2).ToArgb(), near.Select(Function(c) c.ToArgb()))
  End Sub

  <Fact>
  Public Sub GraphDrawsTheGridAddedAsATable()
    ' X runs from -200 to -100, so the grid line at -150 falls at half width.
    Dim graph As ctl_Graph2D = NewGraph(Curve("Line", -200, 0.1))
    Dim grid As New DataTable("Grid")
    grid.Columns.Add("X", GetType(Double))
    grid.Rows.Add(-150.0)
    graph.AddGrid(grid)
    Dim plot As Rectangle = graph.GraphRect
    ' A black vertical line at half width, above the curve.
    Dim x As Integer = plot.Left + plot.Width \ 2
    ' Three columns allow for rounding; 20 pixels below the top is well above the curve, which is
    ' near half height there, so only the grid can darken it.
    Assert.True(Enumerable.Range(x - 1, 3).Any(Function(n) CType(graph.Image, Bitmap).GetPixel(n, plot.Top + 20).GetBrightness() < 0.5))
  End Sub

  <Fact>
  Public Sub GraphOfNegativeCurveHasHeadroomAboveIt()
    ' Y from -5 to -3.75 cm.
    Dim table As DataTable = Curve("Line", 0, 0.0125)
    ' Curve gives Y from 0 to 0.0125; subtracting 0.05 from every Y makes -0.05 to -0.0375.
    For Each row As DataRow In table.Rows
      row(1) = CDbl(row(1)) - 0.05
    Next
    Dim graph As ctl_Graph2D = NewGraph(table)
    ' A negative maximum gets 5% of its size as headroom toward zero: -0.0375 * 0.95 = -0.035625.
    Assert.Equal(-0.0375 * 0.95, graph.MaxY, 9)
    Dim plot As Rectangle = graph.GraphRect
    ' At 0.9 of the width Y is -0.03875, which is 0.01125 above -0.05; dividing by MaxY + 0.05
    ' takes the axis to start at -0.05.
    Assert.True(IsRed(graph.Image, CInt(plot.Left + 0.9 * plot.Width), CInt(plot.Bottom - 0.01125 / (graph.MaxY + 0.05) * plot.Height)))
    ' The setter applies the same rule, so -0.03 becomes -0.0285.
    graph.MaxY = -0.03
    Assert.Equal(-0.0285, graph.MaxY, 9)
  End Sub

  <Fact>
  Public Sub GraphOfEmptySetShowsOnlyTheNoDataMessage()
    Dim graph As ctl_Graph2D = NewGraph()
    Dim bitmap As Bitmap = CType(graph.Image, Bitmap)
    Dim darkRows As New List(Of Integer)
    ' Skips a 4-pixel border; each dark pixel adds its row, so rows repeat, which Min and Max
    ' ignore.
    For y As Integer = 4 To bitmap.Height - 5
      For x As Integer = 4 To bitmap.Width - 5
        If bitmap.GetPixel(x, y).GetBrightness() < 0.5 Then darkRows.Add(y)
      Next
    Next
    ' The message is one line of text starting at half height; no axes or curves.
    Assert.NotEmpty(darkRows)
    ' For a 400-pixel height the dark rows must lie between 198 and 230.
    Assert.True(bitmap.Height \ 2 - 2 <= darkRows.Min() And darkRows.Max() <= bitmap.Height \ 2 + 30)
  End Sub

  <Fact>
  Public Sub GraphMenuOffersCopyDataOnceDrawnAndCopiesText()
    ' Built without NewGraph, so nothing is added or drawn when the menu is first read.
    Dim graph As New ctl_Graph2D(New DataSet("Graph"))
    Assert.DoesNotContain("Copy data", PopupTexts(graph))
    graph.Size = New Size(500, 400)
    graph.UnitsX = UnitsDefinition.Units.Meters
    graph.UnitsY = UnitsDefinition.Units.Millimeters
    ' AddData alone, without DrawImage, must be enough for the item to appear.
    graph.AddData(Curve("Line", 0, 0.1))
    Assert.Contains("Copy data", PopupTexts(graph))
    ClickItem(graph, "Copy data")
    Dim lines() As String = Clipboard.GetText().Split(ControlChars.Lf)
    Assert.Equal("Line", lines(0))
    Assert.Equal("Distance (m)" & ControlChars.Tab & "Depth (cm)", lines(1))
    Assert.Equal("100.00" & ControlChars.Tab & "10.00", lines(12))
  End Sub

  ' A 4 by 4 grid, X and Y from 0 to 30 m, depth rising with X from 0 to 3 cm, with two
  ' contour levels: from 0 and from 1.5 cm.
  Private Shared Function NewContour() As ctl_Contour2D
    Dim grid As ContourGrid = DataStoreTests.RisingGrid(4, 0.01F, UnitsDefinition.Units.Millimeters)
    grid.ColName = "Length"
    grid.RowName = "Width"
    For level As Integer = 1 To 2
      ' Level n runs from 0.015 (n - 1) to 0.015 n, so 0 to 0.015 for level 1 and 0.015 to 0.03
      ' for level 2.
      grid.MajorContours.Add(grid.BuildValueContours("Depth", "D", 0, 0.015F * (level - 1), 0.015F * level, _
        0, UnitsDefinition.Units.Millimeters, level, True))
    Next
    Dim contour As New ctl_Contour2D(New ContourParameter(grid), "Depth", 0)
    contour.Size = New Size(500, 400)
    Return contour
  End Function

  <Fact>
  Public Sub ContourDrawsItsBandsAndCopiesTheGrid()
    Dim contour As ctl_Contour2D = NewContour()
    contour.DrawImage()
    Dim bitmap As Bitmap = CType(contour.Image, Bitmap)
    Dim plot As Rectangle = contour.ContourRect
    ' Below 1.5 cm (X under 15 m) the band of level 1, above it the band of level 2.
    Dim y As Integer = CInt(plot.Bottom - plot.Height * 15 / 30)
    Assert.Equal(contour.FillColorN(1).ToArgb(), bitmap.GetPixel(CInt(plot.Left + plot.Width * 5 / 30), y).ToArgb())
    Assert.Equal(contour.FillColorN(2).ToArgb(), bitmap.GetPixel(CInt(plot.Left + plot.Width * 25 / 30), y).ToArgb())
    Assert.Contains("Copy grid", PopupTexts(contour))
    ClickItem(contour, "Copy grid")
    Dim lines() As String = Clipboard.GetText().Split(ControlChars.Lf)
    Assert.Equal("Length (m)" & ControlChars.Tab & "Width (m)" & ControlChars.Tab & "Depth (cm)", lines(0))
    ' A header plus one line per node of the 4 by 4 grid gives 17; the empty piece after a final
    ' line feed is not counted.
    Assert.Equal(17, lines.Count(Function(line) line <> ""))
    ' The node at Length 30 m and Width 20 m, where depth reaches its 3 cm maximum.
    Assert.Contains("30" & ControlChars.Tab & "20" & ControlChars.Tab & "3", lines)
  End Sub

  <Fact>
  Public Sub ContourToolTipShowsTheValuesUnderTheCursor()
    Dim contour As ctl_Contour2D = NewContour()
    contour.DrawImage()
    Dim plot As Rectangle = contour.ContourRect
    ' OnMouseMove is protected, so it is called through reflection; half width and one third of
    ' the height map to Length 15 m and Width 10 m.
    GetType(Control).GetMethod("OnMouseMove", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic) _
      .Invoke(contour, New Object() {New MouseEventArgs(MouseButtons.None, 0, plot.Left + plot.Width \ 2, plot.Bottom - plot.Height \ 3, 0)})
    ' The field is declared on ctl_Canvas2D and is not public, so it is looked up on that type.
    Dim toolTip As ToolTip = CType(GetType(ctl_Canvas2D).GetField("ToolTip", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(contour), ToolTip)
    Assert.Equal("Length = 15 m" & ControlChars.Lf & "Width = 10 m", toolTip.GetToolTip(contour))
  End Sub

  <Fact>
  Public Sub MainMenuItemsFindControlsListedByName()
    Dim form As New Form
    form.Menu = New MainMenu
    Dim copyData As MenuItem = form.Menu.MenuItems.Add("Copy data")
    Dim graph As ctl_Graph2D = NewGraph(Curve("Line", 0, 0.1))
    graph.Name = "Profile"
    Dim contour As ctl_Contour2D = NewContour()
    contour.Name = "Contour"
    form.Controls.AddRange(New Control() {graph, contour})
    form.Show()
    Try
      GraphingUI.Utilities.AddCtlGraph2DCopyItems(copyData, form)
      ' The helper must place an item named after the graph's Name first under Copy data.
      Assert.Equal("Profile", copyData.MenuItems(0).Text)
      ' The clipboard is set first so the check below cannot pass on text left by another test.
      Clipboard.SetText("none")
      copyData.MenuItems(0).PerformClick()
      Assert.StartsWith("Line" & ControlChars.Lf, Clipboard.GetText())
      Assert.Same(graph, GraphingUI.Utilities.FindPictureBox("Profile", form))
      Assert.Same(contour, GraphingUI.Utilities.FindCtlContour2D("Contour", form))
    Finally
      ' Runs even when an assertion fails, so no window outlives the test.
      form.Close()
      form.Dispose()
    End Try
  End Sub

  <Fact>
  Public Sub UnitsChangeRedrawsShownGraph()
    Dim form As New Form
    Dim graph As ctl_Graph2D = NewGraph(Curve("Line", 0, 0.1))
    form.Controls.Add(graph)
    form.Show()
    Try
      Dim shown As Image = graph.Image
      ' The setter raises UpdateUnits even when the value stays the same.
      Dim units As UnitsSystem = UnitsSystem.Instance()
      units.MetricDepthUnits = units.MetricDepthUnits
      Assert.NotSame(shown, graph.Image)
    Finally
      form.Close()
      form.Dispose()
    End Try
  End Sub

  <Fact>
  Public Sub GifHelpersWriteWholeGifs()
    ' The first frame has 256 colours, so a full colour table; the others are under 800 bytes.
    Dim frames(2) As Bitmap
    For f As Integer = 0 To 2
      frames(f) = New Bitmap(120, 80)
      Using graphics As Graphics = Graphics.FromImage(frames(f))
        ' Frame 0 paints 256 squares, 5 by 5, in 16 rows of 16, each with a different red value;
        ' frames 1 and 2 paint only the square for n = 0.
        For n As Integer = 0 To If(f = 0, 255, 0)
          Using brush As New SolidBrush(Color.FromArgb(n, 255 - n, (n * 7) Mod 256))
            graphics.FillRectangle(brush, (n Mod 16) * 5, (n \ 16) * 5, 5, 5)
          End Using
        Next
      End Using
    Next
    Dim gif() As Byte = GraphingUI.Utilities.ImageToGif(frames(0))
    Using image As Image = Image.FromStream(New IO.MemoryStream(gif))
      Assert.Equal(New Size(120, 80), image.Size)
    End Using
    Dim animation() As Byte = GraphingUI.Utilities.CreateGifAnimation(frames(0), 50)
    ' Each append takes the bytes returned so far and returns the longer file, which must end with
    ' GifTrailer.
    animation = GraphingUI.Utilities.AppendToGifAnimation(frames(1), 50, animation)
    animation = GraphingUI.Utilities.AppendToGifAnimation(frames(2), 200, animation)
    Assert.Equal(GraphingUI.Utilities.GifTrailer, animation(animation.Length - 1))
    Using image As Image = Image.FromStream(New IO.MemoryStream(animation))
      Assert.Equal(3, image.GetFrameCount(Imaging.FrameDimension.Time))
      Dim delays As New List(Of Integer)
      For f As Integer = 0 To 2
        image.SelectActiveFrame(Imaging.FrameDimension.Time, f)
        Assert.Equal(New Size(120, 80), image.Size)
        ' Reads the first four bytes of that property item for each frame as an Int32; they must
        ' equal the delays passed in, in order.
        delays.Add(BitConverter.ToInt32(image.GetPropertyItem(&H5100).Value, 0))
      Next
      Assert.Equal(New Integer() {50, 50, 200}, delays)
    End Using
  End Sub

End Class
