''' <summary>
''' A form hosting a ctl_Graph2D with two curves and a ctl_Contour2D of a small grid.
''' </summary>
Public Class ExampleForm
  Inherits Form

  ''' <summary>
  ''' Application.Run shows the form and returns only when it closes.
  ''' </summary>
  Public Shared Sub Main()
    Application.Run(New ExampleForm)
  End Sub

  Public Sub New()
    Me.Text = "GraphingUI example"
    Me.ClientSize = New Size(1000, 450)

    ' Two infiltration profiles: X in meters, depths in meters shown in the display depth units.
    Dim profiles As New DataSet("Infiltrated depth")
    ' Each irrigation adds one table to the DataSet, and ctl_Graph2D draws one curve per table.
    For Each irrigation As Integer In New Integer() {1, 2}
      Dim table As New DataTable("Irrigation " & irrigation)
      table.Columns.Add("Distance (m)", GetType(Double))
      table.Columns.Add("Depth (mm)", GetType(Double))
      table.ExtendedProperties.Add("Key", True)
      ' Each table gets 11 rows, for x = 0, 20, … 200. The depth is irrigation·0.04 +
      ' 0.06·e^(−x/80). For irrigation 1 that is 0.10 at x = 0 and about 0.04 + 0.06·0.368 ≈ 0.062
      ' at x = 80.
      For x As Double = 0 To 200 Step 20
        table.Rows.Add(x, irrigation * 0.04 + 0.06 * Math.Exp(-x / 80))
      Next
      profiles.Tables.Add(table)
    Next
    Dim graph As New ctl_Graph2D(profiles)
    graph.Name = "Profiles"
    graph.UnitsX = UnitsDefinition.Units.Meters
    graph.UnitsY = UnitsDefinition.Units.Millimeters
    graph.DisplayKey = True
    graph.Dock = DockStyle.Left
    graph.Width = 500

    ' A 6 by 6 grid of depths over length and width, with one contour band per 2 cm.
    Dim grid As New ContourGrid(6, 6)
    grid.ColName = "Length"
    grid.RowName = "Width"
    grid.ValueName(0) = "Depth"
    ' The points lie 40 m apart along X (0 to 200) and 2 m apart along Y (0 to 10). Z is 0.02 +
    ' 0.002·col·row, which runs from 0.02 at the row-0 and column-0 edges to 0.07 at row 5, column
    ' 5.
    For row As Integer = 0 To 5
      For col As Integer = 0 To 5
        Dim point As New ContourPoint
        point.X = New SingleParameter(col * 40, UnitsDefinition.Units.Meters)
        point.Y = New SingleParameter(row * 2, UnitsDefinition.Units.Meters)
        point.Z.Add(New SingleParameter(CSng(0.02 + 0.002 * col * row), UnitsDefinition.Units.Millimeters))
        grid.Point(row, col) = point
      Next
    Next
    ' The 6 by 6 points make 5 by 5 cells. Each cell takes its upper pair of points first, then
    ' its lower pair. CellEdge ORs together a flag for each side that lies on the border of the
    ' grid.
    For row As Integer = 0 To 4
      For col As Integer = 0 To 4
        Dim cell As New ContourCell(row, col, grid.Point(row + 1, col), grid.Point(row + 1, col + 1), _
          grid.Point(row, col), grid.Point(row, col + 1))
        cell.CellEdge = If(row = 0, ContourCell.Edge.Bottom, 0) Or If(row = 4, ContourCell.Edge.Top, 0) _
          Or If(col = 0, ContourCell.Edge.Left, 0) Or If(col = 4, ContourCell.Edge.Right, 0)
        grid.Cell(row, col) = cell
      Next
    Next
    ' Level n traces the band from 0.02·n to 0.02·(n+1): 0.02–0.04, 0.04–0.06 and 0.06–0.08. The
    ' grid's values of 0.02 to 0.07 reach into all three bands.
    For level As Integer = 1 To 3
      grid.MajorContours.Add(grid.BuildValueContours("Depth", "D", 0, 0.02F * level, 0.02F * (level + 1), _
        0, UnitsDefinition.Units.Millimeters, level, True))
    Next
    Dim contour As New ctl_Contour2D(New ContourParameter(grid), "Depth", 0)
    contour.Name = "Depths"
    contour.Dock = DockStyle.Fill

    ' The Fill control is added before the Left-docked graph. Docking lays out the later-added
    ' control first, so the contour takes only the width the graph leaves.
    Me.Controls.Add(contour)
    Me.Controls.Add(graph)
  End Sub

End Class
