''' <summary>
''' Shows an irrigation one frame at a time. A frame is one table of AnimationData (one timestep);
''' Graph1 is drawn above Graph2 over the X column, each in its fixed range, with XYmultiGraph.
''' </summary>
Public Class AnimationViewer
    Inherits Form

    ''' <summary>
    ''' A graphed column: its name in the frame tables and its fixed Y range.
    ''' </summary>
    Public Class Graph
        ''' <summary>
        ''' This must match a column name in every frame table, or ToTable in UpdateUI throws.
        ''' </summary>
        Public Name As String
        Public Min As Decimal
        Public Max As Decimal

        Public Sub New(ByVal name As String, ByVal min As Decimal, ByVal max As Decimal)
            Me.Name = name
            Me.Min = min
            Me.Max = max
        End Sub
    End Class

    Public AnimationData As DataSet
    Public XMin As Decimal
    Public XMax As Decimal
    Public Graph1 As Graph
    Public Graph2 As Graph
    ''' <summary>
    ''' Frames count from 1; frame 1 is the first table of AnimationData.
    ''' </summary>
    Public FrameNumber As Integer = 1

    Friend GraphicsFrame As New PictureBox
    Friend FramePanel As New Panel
    Friend WithEvents PrevFrameButton As New Button
    Friend WithEvents NextFrameButton As New Button
    Friend FrameLabel As New Label

    Public Sub New()
        Me.ClientSize = New Size(640, 480)
        PrevFrameButton.Text = "<"
        PrevFrameButton.SetBounds(4, 4, 40, 24)
        NextFrameButton.Text = ">"
        NextFrameButton.SetBounds(48, 4, 40, 24)
        FrameLabel.SetBounds(96, 8, 400, 20)
        FramePanel.Height = 32
        FramePanel.Dock = DockStyle.Bottom
        FramePanel.Controls.AddRange(New Control() {PrevFrameButton, NextFrameButton, FrameLabel})
        ' GraphicsFrame is added before FramePanel, so the panel takes its bottom strip first and
        ' the picture fills what remains.
        GraphicsFrame.Dock = DockStyle.Fill
        Me.Controls.Add(GraphicsFrame)
        Me.Controls.Add(FramePanel)
    End Sub

    Public Sub InitializeAnimationViewer(ByVal title As String)
        Me.Text = title
    End Sub

    Public Sub UpdateUI()
        ' There is nothing to draw before data is set, or while the picture has no area, for
        ' example when the window is minimized. A zero-sized Bitmap would throw.
        If AnimationData Is Nothing OrElse AnimationData.Tables.Count = 0 Then Exit Sub
        If GraphicsFrame.Width < 1 Or GraphicsFrame.Height < 1 Then Exit Sub
        ' Frames are clamped at both ends. With 5 tables, FrameNumber 6 becomes 5 and 0 becomes 1,
        ' so pressing past either end leaves the last frame showing.
        FrameNumber = Math.Max(1, Math.Min(FrameNumber, AnimationData.Tables.Count))
        Dim frame As DataTable = AnimationData.Tables(FrameNumber - 1)
        Dim xName As String = Globals.NodeProperyNameUnits("X", Nothing, Nothing)

        ' Each call draws onto a new bitmap sized to the current picture area.
        Dim multiGraph As New XYmultiGraph(New Bitmap(GraphicsFrame.Width, GraphicsFrame.Height))
        multiGraph.Title = frame.TableName
        multiGraph.Graphs = New List(Of XYmultiGraph.Graph)
        For Each frameGraph As Graph In New Graph() {Graph1, Graph2}
            ' ToTable copies only the X column and the graphed column into a new table.
            Dim graphTable As DataTable = frame.DefaultView.ToTable(False, xName, frameGraph.Name)
            ' Graph1's window is added before Graph2's. For example, XMin 0, XMax 100, Min -1 and
            ' Max 5 give a window at (0, -1) that is 100 wide and 6 high, so every frame keeps the
            ' same scale.
            Dim window As New RectangleF(XMin, frameGraph.Min, XMax - XMin, frameGraph.Max - frameGraph.Min)
            multiGraph.Graphs.Add(New XYmultiGraph.Graph(graphTable, window))
        Next
        multiGraph.DrawGraphs()

        ' The previous frame's bitmap is released before it is replaced, since each update makes a
        ' new one.
        If GraphicsFrame.Image IsNot Nothing Then GraphicsFrame.Image.Dispose()
        GraphicsFrame.Image = multiGraph.Canvas
        FrameLabel.Text = "Frame " & FrameNumber & " of " & AnimationData.Tables.Count
    End Sub

    Private Sub PrevFrameButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PrevFrameButton.Click
        FrameNumber -= 1
        UpdateUI()
    End Sub

    Private Sub NextFrameButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NextFrameButton.Click
        FrameNumber += 1
        UpdateUI()
    End Sub

    ''' <summary>
    ''' The frame is redrawn at the new size. During construction this exits early, because
    ''' AnimationData is still Nothing.
    ''' </summary>
    Private Sub AnimationViewer_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        UpdateUI()
    End Sub
End Class
