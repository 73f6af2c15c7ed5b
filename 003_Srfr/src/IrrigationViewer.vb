''' <summary>
''' Shows a computed irrigation as a distance-time chart and keeps a set of companion windows in
''' step with what the user picks on it. GraphIrrigation paints every timestep once onto a base
''' bitmap. AddHighlights paints the current selection onto a fresh copy of that bitmap and shows
''' the copy, so it needs GraphIrrigation to have run first. Mouse moves record the timestep, stream
''' and cell under the pointer, and clicks or context-menu items turn that mouse state into the
''' selected state. The selection is then pushed to the stream, cell, hydrograph and profile viewers
''' and to the status bar, and highlights are drawn only for viewers whose fields are still set.
''' </summary>
Public Class IrrigationViewer

    ''' <summary>
    ''' Window caption prefix; the Irrigation setter appends the irrigation's name to it.
    ''' </summary>
    Public sIrrigationViewer As String = "SRFR Irrigation Viewer"
    ''' <summary>
    ''' The three labels below start the Timestep, Stream and Cell sections of the mouse-move
    ''' tooltip.
    ''' </summary>
    Public sTimestep As String = "Timestep"
    Public sStream As String = "Stream"
    Public sCell As String = "Cell"

    Public Sub New()
        InitializeComponent()
        ' The mouse-move handler has no Handles clause, so it is attached here, after
        ' InitializeComponent has created GraphicsFrame.
        AddHandler GraphicsFrame.MouseMove, AddressOf GraphicsFrame_MouseMove
    End Sub

#Region " CloneCanvas "

    ''' <summary>
    ''' Each call disposes the previous highlighted copy and clones the base canvas again.
    ''' AddHighlights therefore always starts from the plain chart, and old highlights never build
    ''' up.
    ''' </summary>
    Private Function CloneCanvas() As Bitmap
        If mCanvas2 IsNot Nothing Then
            mCanvas2.Dispose()
            mCanvas2 = Nothing
        End If
        mCanvas2 = mCanvas.Clone
        Return mCanvas2
    End Function

#End Region

#Region " Variables "

    ''' <summary>
    ''' Last pointer position in GraphicsFrame pixels; the context menu opens here and the context
    ''' items replay a click at it.
    ''' </summary>
    Private mMousePoint As Point

#Region " Variables - Mouse "

    ''' <summary>
    ''' What lies under the pointer, refreshed on every mouse move. Any of the three may be Nothing
    ''' when the pointer is off the chart or outside a stream.
    ''' </summary>
    Private mMouseTimestep As Timestep
    Private mMouseStream As Stream
    Private mMouseCell As Cell

#End Region

#Region " Variables - Selected "

    ''' <summary>
    ''' The committed selection, changed only by clicks, context items or the Friend Display
    ''' methods; AddHighlights and UpdateStatusBar read it.
    ''' </summary>
    Private mSelectedTimestep As Timestep
    Private mSelectedStream As Stream
    Private mSelectedCell As Cell

#End Region

#Region " Variables - Graphics "

    ''' <summary>
    ''' Pixel margins around the plotted area. For a 760 by 560 canvas, GraphIrrigation's view
    ''' rectangle starts at (60, 40) and is 690 wide (760 - 60 - 10) and 510 tall (560 - 10 - 40).
    ''' </summary>
    Private Const mLeftMargin As Integer = 60
    Private Const mRightMargin As Integer = 10
    Private Const mTopMargin As Integer = 10
    Private Const mBottomMargin As Integer = 40

    Private mXtitle As String = "Distance X"
    Private mTtitle As String = "Time T"

    ''' <summary>
    ''' Base chart drawn by GraphIrrigation; it is only cloned, never shown directly.
    ''' </summary>
    Private mCanvas As Bitmap
    ''' <summary>
    ''' Highlighted copy made by CloneCanvas; this is the bitmap put into GraphicsFrame.
    ''' </summary>
    Private mCanvas2 As Bitmap
    ''' <summary>
    ''' Draws on the base canvas only; it is replaced each time GraphIrrigation makes a new canvas.
    ''' </summary>
    Private mGraphics As Graphics
    ''' <summary>
    ''' World extent: X from 0 to the field length, T from 0 to the last timestep's time.
    ''' </summary>
    Private mWinRectF As RectangleF
    Private mViewRect As Rectangle
    ''' <summary>
    ''' Converts between world coordinates and canvas pixels for every drawing and hit test; it
    ''' stays Nothing until the first GraphIrrigation run, and the mouse-move handler checks for
    ''' that.
    ''' </summary>
    Private mView As Viewport

#End Region

#Region " Pens, Brushes and Formats "

    Private PenBlack1 As New Pen(Color.Black, 1)
    Private PenBlack2 As New Pen(Color.Black, 2)
    Private PenBrown1 As New Pen(Color.Brown, 1)
    Private PenBrown2 As New Pen(Color.Brown, 2)
    Private PenDarkGray1 As New Pen(Color.DarkGray, 1)
    Private PenDarkGray2 As New Pen(Color.DarkGray, 2)
    Private PenDarkBlue1 As New Pen(Color.DarkBlue, 1)
    Private PenDarkBlue2 As New Pen(Color.DarkBlue, 2)

    Private BrushBlack As Brush = New SolidBrush(Color.Black)
    Private BrushDarkGray As Brush = New SolidBrush(Color.DarkGray)
    Private BrushLightGray As Brush = New SolidBrush(Color.LightGray)
    Private BrushStreamBlue As Brush = New SolidBrush(Color.CornflowerBlue)
    Private BrushLightPink As Brush = New SolidBrush(Color.LightPink)
    Private BrushLightCoral As Brush = New SolidBrush(Color.LightCoral)

    Private Vertical As New StringFormat(StringFormatFlags.DirectionVertical)

#End Region

#Region " Variables - Viewers "

    ''' <summary>
    ''' These two fields are set only by the Show methods and context items, and are cleared when
    ''' this form is hidden or closed.
    ''' </summary>
    Private mHydrographViewer As HydrographViewer
    Private mProfileViewer As ProfileViewer

#End Region

    ''' <summary>
    ''' Declared WithEvents so the Closing handlers below can clear the stream and cell viewer
    ''' fields when those windows close.
    ''' </summary>
    Private WithEvents mInputsEditor As InputsEditor
    Private WithEvents mStreamViewer As StreamViewer
    Private WithEvents mCellViewer As CellViewer
    Private WithEvents mAnimationViewer As AnimationViewer

    Private mIrrigation As Irrigation
    ''' <summary>
    ''' World T of the horizontal profile line that AddHighlights draws when a profile viewer is
    ''' open.
    ''' </summary>
    Private mProfileTime As Double
    ''' <summary>
    ''' World X of the vertical hydrograph line that AddHighlights draws when a hydrograph viewer is
    ''' open.
    ''' </summary>
    Private mHydrographDist As Double

    ''' <summary>
    ''' Research level shows the two copy-data items in the chart's context menu; the other levels
    ''' hide them.
    ''' </summary>
    Private mUserLevel As UserLevels = UserLevels.Standard
    Private mShowTooltips As Boolean = False

    Private mTitle As String = sIrrigationViewer
    Private mSubtitle As String = String.Empty
    ''' <summary>
    ''' The font fields start from the form's own font family at size 10, and FontName and FontSize
    ''' rebuild them.
    ''' </summary>
    Protected mFontName As String = MyBase.Font.FontFamily.Name
    Protected mFontSize As Single = 10
    Protected mFont As Font = New Font(mFontName, mFontSize)
    Protected mBold As Font = New Font(mFont, FontStyle.Bold)
    Protected mCourier As Font = New Font("Courier New", mFontSize)

    Private mHandlingMouse As Boolean = False

#End Region

#Region " Properties "

    ''' <summary>
    ''' Only Research is tested in this class, in GraphicsFrame_MouseDown.
    ''' </summary>
    Public Enum UserLevels
        Standard
        Advanced
        Research
    End Enum

    Public Property InputsEditor() As InputsEditor
        Get
            Return mInputsEditor
        End Get
        Set(ByVal value As InputsEditor)
            mInputsEditor = value
        End Set
    End Property

#Region " Properties - Viewers "

    Public Property StreamViewer() As StreamViewer
        Get
            Return mStreamViewer
        End Get
        Set(ByVal value As StreamViewer)
            mStreamViewer = value
        End Set
    End Property

    Public Property CellViewer() As CellViewer
        Get
            Return mCellViewer
        End Get
        Set(ByVal value As CellViewer)
            mCellViewer = value
        End Set
    End Property

    Public Property AnimationViewer() As AnimationViewer
        Get
            Return mAnimationViewer
        End Get
        Set(ByVal value As AnimationViewer)
            mAnimationViewer = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Setting a non-null irrigation retitles the window and redraws the whole chart. Setting
    ''' Nothing clears the field but leaves the old picture and title in place.
    ''' </summary>
    Public Property Irrigation() As Irrigation
        Get
            Return mIrrigation
        End Get
        Set(ByVal value As Irrigation)
            mIrrigation = value
            If mIrrigation IsNot Nothing Then
                Me.Text = sIrrigationViewer & " - " & mIrrigation.IrrigationName
                UpdateUI()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter moves the profile line at once through AddHighlights, so it needs the chart to
    ''' have been drawn already.
    ''' </summary>
    Public Property ProfileTime() As Double
        Get
            Return mProfileTime
        End Get
        Set(ByVal value As Double)
            mProfileTime = value
            AddHighlights()
        End Set
    End Property

    ''' <summary>
    ''' As with ProfileTime, the setter redraws the highlights so the hydrograph line follows the
    ''' new distance.
    ''' </summary>
    Public Property HydrographDist() As Double
        Get
            Return mHydrographDist
        End Get
        Set(ByVal value As Double)
            mHydrographDist = value
            AddHighlights()
        End Set
    End Property

    Public Property UserLevel() As UserLevels
        Get
            Return mUserLevel
        End Get
        Set(ByVal Value As UserLevels)
            mUserLevel = Value
        End Set
    End Property

    Public Property ShowTooltips() As Boolean
        Get
            Return mShowTooltips
        End Get
        Set(ByVal value As Boolean)
            mShowTooltips = value
        End Set
    End Property

    ''' <summary>
    ''' A null value is ignored, so Title never becomes Nothing; Subtitle behaves the same way.
    ''' </summary>
    Public Property Title() As String
        Get
            Return mTitle
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then mTitle = value
        End Set
    End Property

    Public Property Subtitle() As String
        Get
            Return mSubtitle
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then mSubtitle = value
        End Set
    End Property

    ''' <summary>
    ''' The three fonts are disposed and rebuilt together. Courier keeps its face and only follows
    ''' the new size, as in FontSize below.
    ''' </summary>
    Public Property FontName() As String
        Get
            Return mFontName
        End Get
        Set(ByVal Value As String)
            mFontName = Value
            mFont.Dispose()
            mBold.Dispose()
            mCourier.Dispose()
            mFont = New Font(mFontName, mFontSize)
            mBold = New Font(mFont, FontStyle.Bold)
            mCourier = New Font("Courier New", mFontSize)
        End Set
    End Property

    Public Property FontSize() As Single
        Get
            Return mFontSize
        End Get
        Set(ByVal Value As Single)
            mFontSize = Value
            mFont.Dispose()
            mBold.Dispose()
            mCourier.Dispose()
            mFont = New Font(mFontName, mFontSize)
            mBold = New Font(mFont, FontStyle.Bold)
            mCourier = New Font("Courier New", mFontSize)
        End Set
    End Property

#End Region

#Region " Methods - Viewers "

#Region " Methods - StreamViewer "

    ''' <summary>
    ''' The cell viewer is made first because a new stream viewer is given a reference to it. A cell
    ''' viewer made here is wired up but not shown. An existing stream viewer is only shown again
    ''' and keeps the Irrigation it was given when it was created.
    ''' </summary>
    Private Sub ShowStreamViewer()
        If mCellViewer Is Nothing Then
            mCellViewer = New CellViewer
            mCellViewer.IrrigationViewer = Me
        End If
        If mStreamViewer Is Nothing Then
            mStreamViewer = New StreamViewer
            mStreamViewer.IrrigationViewer = Me
            mStreamViewer.CellViewer = mCellViewer
            mStreamViewer.Irrigation = mIrrigation
        End If
        mStreamViewer.Show()
        mStreamViewer.UpdateUI()
    End Sub

    ''' <summary>
    ''' Does nothing unless a stream viewer is open. The selected timestep is taken from the
    ''' selected stream. The viewer's maximums are set before StreamCell hands it the stream and
    ''' cell, and the flow-depth maximum comes from the timestep at index 1 of Timesteps.
    ''' </summary>
    Private Sub DisplaySelectedStream()
        If mStreamViewer IsNot Nothing Then
            If mSelectedStream IsNot Nothing Then
                mSelectedTimestep = mSelectedStream.Timestep()
                Dim endTimestep As Timestep = mIrrigation.Timesteps(1)
                With mStreamViewer
                    .MaxFlowDepth = endTimestep.MaxFlowDepth()
                    .MaxFlowElevation = mIrrigation.MaxFlowElevation()
                    .MaxInfiltratedDepth = mIrrigation.MaxInfiltratedDepth()
                    .StreamCell(mSelectedStream, mSelectedCell)
                End With
            End If
            If mCellViewer IsNot Nothing Then
                mCellViewer.SelectedCell = mSelectedCell
            End If
            AddHighlights()
            UpdateStatusBar()
        End If
    End Sub

    ''' <summary>
    ''' Clearing the field makes the next ShowStreamViewer build a new window, and it stops
    ''' AddHighlights from drawing stream highlights.
    ''' </summary>
    Private Sub StreamViewer_Closing(ByVal sender As Object, ByVal e As System.EventArgs) Handles mStreamViewer.Closing
        If sender.GetType Is GetType(StreamViewer) Then
            mStreamViewer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' For callers that already hold a stream and cell. It updates the selection, the chart and the
    ''' status bar, but pushes nothing to the stream or cell viewers. A null stream leaves
    ''' everything unchanged.
    ''' </summary>
    Friend Sub DisplayStream(ByVal curStream As Stream, ByVal curCell As Cell)
        If curStream IsNot Nothing Then
            mSelectedCell = curCell
            mSelectedStream = curStream
            mSelectedTimestep = mSelectedStream.Timestep
            AddHighlights()
            UpdateStatusBar()
        End If
    End Sub

    ''' <summary>
    ''' Hit-tests a world point in the given timestep. The cell comes from the stream found there,
    ''' or from the timestep itself when no stream contains the point. In both cases it falls back
    ''' to the last cell, so a point past the cells still selects something. The result becomes both
    ''' the mouse state and the selection.
    ''' </summary>
    Friend Sub DisplayStream(ByVal curTimestep As Timestep, ByVal worldPoint As PointF)
        If curTimestep IsNot Nothing Then
            mMouseTimestep = curTimestep
            mMouseStream = StreamAtWorldPoint(mMouseTimestep, worldPoint)
            If mMouseStream IsNot Nothing Then
                mMouseCell = Cell.CellInStream(mMouseStream, worldPoint)
                If mMouseCell Is Nothing Then
                    mMouseCell = mMouseStream.LastCell
                End If
            Else
                mMouseCell = Cell.CellInTimestep(mMouseTimestep, worldPoint)
                If mMouseCell Is Nothing Then
                    mMouseCell = mMouseTimestep.LastCell
                End If
            End If
            mSelectedTimestep = mMouseTimestep
            mSelectedStream = mMouseStream
            mSelectedCell = mMouseCell
            DisplaySelectedStream()
        End If
    End Sub

#End Region

#Region " Methods - CellViewer "

    ''' <summary>
    ''' Creates the cell viewer on first use. After that it only shows and refreshes the same
    ''' window.
    ''' </summary>
    Private Sub DisplayCellViewer()
        If mCellViewer Is Nothing Then
            mCellViewer = New CellViewer
            mCellViewer.IrrigationViewer = Me
        End If
        mCellViewer.Show()
        mCellViewer.UpdateUI()
    End Sub

    ''' <summary>
    ''' A null cell is ignored, so the current selection survives.
    ''' </summary>
    Friend Sub DisplayCell(ByVal curCell As Cell)
        If curCell IsNot Nothing Then
            mSelectedCell = curCell
            DisplaySelectedCell()
        End If
    End Sub

    ''' <summary>
    ''' Sends the cell to whichever of the stream and cell viewers are open, then redraws the
    ''' highlights. The selected stream and timestep are left as they are.
    ''' </summary>
    Private Sub DisplaySelectedCell()
        If mSelectedCell IsNot Nothing Then
            If mStreamViewer IsNot Nothing Then
                mStreamViewer.SelectedCell = mSelectedCell
            End If
            If mCellViewer IsNot Nothing Then
                mCellViewer.SelectedCell = mSelectedCell
            End If
            AddHighlights()
        End If
    End Sub

    ''' <summary>
    ''' Same role as StreamViewer_Closing: later highlights skip the cell, and DisplayCellViewer
    ''' will build a new window.
    ''' </summary>
    Private Sub CellViewer_Closing(ByVal sender As Object, ByVal e As System.EventArgs) Handles mCellViewer.Closing
        If sender.GetType Is GetType(CellViewer) Then
            mCellViewer = Nothing
        End If
    End Sub

#End Region

#Region " Methods - HydrographViewer "

    ''' <summary>
    ''' Always replaces any existing hydrograph window. Position is used only when X and Y are both
    ''' above 0, and size only when Width and Height both are. For example X = 0, Y = 100 gives the
    ''' default location. The new window then shows the selected cell's distance.
    ''' </summary>
    Public Sub ShowHydrographViewer(Optional ByVal X As Integer = 0, Optional ByVal Y As Integer = 0, Optional ByVal Width As Integer = 0, Optional ByVal Height As Integer = 0)
        If mHydrographViewer IsNot Nothing Then
            mHydrographViewer.Dispose()
            mHydrographViewer = Nothing
        End If
        mHydrographViewer = New HydrographViewer
        If (0 < X) And (0 < Y) Then
            mHydrographViewer.StartPosition = FormStartPosition.Manual
            mHydrographViewer.SetDesktopLocation(X, Y)
        Else
            mHydrographViewer.StartPosition = FormStartPosition.WindowsDefaultLocation
        End If
        If (0 < Width) And (0 < Height) Then
            mHydrographViewer.Size = New Size(Width, Height)
        End If
        mHydrographViewer.Irrigation = mIrrigation
        mHydrographViewer.IrrigationViewer = Me
        mHydrographViewer.Show()
        DisplaySelectedHydrograph()
        UpdateStatusBar()
    End Sub

    ''' <summary>
    ''' The distance is matched by its text. The cell's X is formatted by DistString with 0 and
    ''' assigned as SelectedItem of the Distances list.
    ''' </summary>
    Private Sub DisplaySelectedHydrograph()
        If (mHydrographViewer IsNot Nothing) AndAlso (mSelectedCell IsNot Nothing) Then
            Dim distString As String = Utilities.DistString(mSelectedCell.L.X, 0)
            With mHydrographViewer.Distances
                .SelectedItem = distString
                .Refresh()
            End With
        End If
    End Sub

#End Region

#Region " Methods - ProfileViewer "

    ''' <summary>
    ''' Mirrors ShowHydrographViewer, with the same rules for position and size.
    ''' </summary>
    Public Sub ShowProfileViewer(Optional ByVal X As Integer = 0, Optional ByVal Y As Integer = 0, Optional ByVal Width As Integer = 0, Optional ByVal Height As Integer = 0)
        If mProfileViewer IsNot Nothing Then
            mProfileViewer.Dispose()
            mProfileViewer = Nothing
        End If
        mProfileViewer = New ProfileViewer
        If (0 < X) And (0 < Y) Then
            mProfileViewer.StartPosition = FormStartPosition.Manual
            mProfileViewer.SetDesktopLocation(X, Y)
        Else
            mProfileViewer.StartPosition = FormStartPosition.WindowsDefaultLocation
        End If
        If (0 < Width) And (0 < Height) Then
            mProfileViewer.Size = New Size(Width, Height)
        End If
        mProfileViewer.Irrigation = mIrrigation
        mProfileViewer.IrrigationViewer = Me
        mProfileViewer.Show()
        DisplaySelectedProfile()
        UpdateStatusBar()
    End Sub

    ''' <summary>
    ''' The time is matched by its text. The cell's T is formatted by TimeString with 0 and assigned
    ''' as SelectedItem of the Times list.
    ''' </summary>
    Private Sub DisplaySelectedProfile()
        If (mProfileViewer IsNot Nothing) AndAlso (mSelectedCell IsNot Nothing) Then
            Dim timeString As String = Utilities.TimeString(mSelectedCell.L.T, 0)
            With mProfileViewer.Times
                .SelectedItem = timeString
                .Refresh()
            End With
        End If
    End Sub

#End Region

#End Region

#Region " Methods - UI Updating "

    ''' <summary>
    ''' The chart is rebuilt only when an irrigation is loaded. The status bar is updated either
    ''' way.
    ''' </summary>
    Private Sub UpdateUI()
        UpdateStatusBar()
        If mIrrigation IsNot Nothing Then
            GraphIrrigation()
            AddHighlights()
        End If
    End Sub

    ''' <summary>
    ''' Draws the irrigation on a new base canvas the size of the frame: every timestep's cells in
    ''' the distance-time plane (X from 0 to the field length, T from 0 to the last time, inside
    ''' the margins), then the advance and recession lines, the frame and the axis labels. The
    ''' canvas itself is never shown; AddHighlights shows a copy of it.
    ''' </summary>
    Private Sub GraphIrrigation()
        ' A zero width or height occurs when the frame is collapsed, and a Bitmap can't be created
        ' with a zero size, so nothing is redrawn.
        If GraphicsFrame.Width < 1 Or GraphicsFrame.Height < 1 Then Exit Sub
        mCanvas = New Bitmap(GraphicsFrame.Width, GraphicsFrame.Height)
        ' The old Graphics is disposed before a new one is bound to the new canvas. The old canvas
        ' itself is not disposed here.
        If mGraphics IsNot Nothing Then mGraphics.Dispose()
        mGraphics = Graphics.FromImage(mCanvas)
        mGraphics.Clear(Color.White)
        mWinRectF = New RectangleF(0, 0, mIrrigation.Plat.Length, mIrrigation.LastTimestep.T)
        mViewRect = New Rectangle(mLeftMargin, mBottomMargin, mCanvas.Width - mLeftMargin - mRightMargin, mCanvas.Height - mTopMargin - mBottomMargin)
        mView = New Viewport(mCanvas, mWinRectF, mViewRect)
        ' All cells are filled in a first pass and the lines are drawn in a second pass. That way
        ' a later timestep's fill can't cover an earlier timestep's advance or recession line.
        For Each tStep As Timestep In mIrrigation.Timesteps
            tStep.Draw(PenDarkGray1, BrushLightCoral, mView)
        Next
        For Each tStep As Timestep In mIrrigation.Timesteps
            tStep.DrawAdvance(PenDarkBlue2, mView)
            tStep.DrawRecession(PenBrown2, mView)
        Next
        mView.DrawFrame(PenBlack1)
        ' Labels: 0 and the length under the ends of the X axis, 0 and the last time beside the
        ' ends of the T axis, and the axis titles in the middle.
        Dim frame As Rectangle = mView.WorldToBitmap(mWinRectF)
        Dim xMax As String = Utilities.DistString(mWinRectF.Width, 0)
        ' The T axis maximum is formatted as hours, minutes and seconds, and the X axis maximum as
        ' a distance.
        Dim tMax As String = Utilities.HHMMSS(mWinRectF.Height, 0)
        Dim xSize As SizeF = mGraphics.MeasureString(mXtitle, mFont)
        mGraphics.DrawString("0", mFont, BrushBlack, frame.Left, frame.Bottom + 2)
        mGraphics.DrawString(xMax, mFont, BrushBlack, frame.Right - mGraphics.MeasureString(xMax, mFont).Width, frame.Bottom + 2)
        mGraphics.DrawString(mXtitle, mFont, BrushBlack, frame.Left + (frame.Width - xSize.Width) / 2, frame.Bottom + 2)
        ' The T axis "0" sits beside the bottom of the frame, raised by one text height. The X
        ' title's height serves as the line height here and for the T title.
        mGraphics.DrawString("0", mFont, BrushBlack, frame.Left - mGraphics.MeasureString("0", mFont).Width - 2, frame.Bottom - xSize.Height)
        mGraphics.DrawString(tMax, mFont, BrushBlack, frame.Left - mGraphics.MeasureString(tMax, mFont).Width - 2, frame.Top)
        mGraphics.DrawString(mTtitle, mFont, BrushBlack, 2, frame.Top + (frame.Height - xSize.Height) / 2)
    End Sub

    ''' <summary>
    ''' Layers on the clone in this order: the selected stream's cells and nodes, the selected cell,
    ''' the green hydrograph line, then the blue profile line. Each layer is drawn only when its
    ''' viewer field is set and a selection exists. It needs mCanvas and mView from GraphIrrigation.
    ''' </summary>
    Private Sub AddHighlights()
        mView.Canvas = CloneCanvas()
        If mStreamViewer IsNot Nothing Then
            If mSelectedStream IsNot Nothing Then
                mSelectedStream.HighlightCells(BrushStreamBlue, BrushLightPink, mView)
                mSelectedStream.HighlightNodes(PenBlack1, mView)
                ' While the stream is in advance or readvance, a dotted line drops from its last
                ' node straight down to T = 0.
                If (mSelectedStream.RBFLG = SolutionModel.RBFLGS.Advance) Or (mSelectedStream.RBFLG = SolutionModel.RBFLGS.Readvance) Then
                    Dim lastNode As Node = mSelectedStream.LastNode
                    If lastNode IsNot Nothing Then
                        Dim x As Single = lastNode.X
                        Dim t As Single = lastNode.T
                        Dim startPoint As New PointF(x, t)
                        Dim endPoint As New PointF(x, 0)
                        Dim linePen As New Pen(Color.DarkBlue, 1)
                        linePen.DashStyle = Drawing2D.DashStyle.Dot
                        mView.DrawLine(linePen, startPoint, endPoint)
                        linePen.Dispose()
                    End If
                End If
            End If
        End If
        If mCellViewer IsNot Nothing Then
            If mSelectedCell IsNot Nothing Then
                ' Converged cells are filled dark gray and the others light coral; both get the
                ' same thick node outline.
                If mSelectedCell.Converged Then
                    mSelectedCell.Highlight(BrushDarkGray, mView)
                    mSelectedCell.DrawNodes(PenBlack2, mView)
                Else
                    mSelectedCell.Highlight(BrushLightCoral, mView)
                    mSelectedCell.DrawNodes(PenBlack2, mView)
                End If
            End If
        End If
        If mHydrographViewer IsNot Nothing Then
            If mSelectedCell IsNot Nothing Then
                ' Vertical line at the hydrograph distance, spanning T from 0 to the last time.
                Dim distX As Single = mHydrographDist
                Dim lastTime As Single = mIrrigation.LastTimestep.T
                Dim startPoint As New PointF(distX, 0)
                Dim endPoint As New PointF(distX, lastTime)
                Dim linePen As New Pen(Color.Green, 2)
                mView.DrawLine(linePen, startPoint, endPoint)
                linePen.Dispose()
            End If
        End If
        If mProfileViewer IsNot Nothing Then
            If mSelectedCell IsNot Nothing Then
                ' Horizontal line at the profile time, spanning X from 0 to the field length.
                Dim lastDist As Single = mIrrigation.Plat.Length
                Dim selectedTime As Single = mProfileTime
                Dim startPoint As New PointF(0, selectedTime)
                Dim endPoint As New PointF(lastDist, selectedTime)
                Dim linePen As New Pen(Color.Blue, 2)
                mView.DrawLine(linePen, startPoint, endPoint)
                linePen.Dispose()
            End If
        End If
        ' The previous image is released before the new highlighted canvas is shown.
        If GraphicsFrame.Image IsNot Nothing Then
            GraphicsFrame.Image.Dispose()
            GraphicsFrame.Image = Nothing
        End If
        GraphicsFrame.Image = mView.Canvas
        GraphicsFrame.Refresh()
    End Sub

    ''' <summary>
    ''' While a hydrograph or profile viewer is referenced, only a hint can appear, and only if that
    ''' viewer is visible. The volume balance is shown only when neither viewer field is set.
    ''' Otherwise the text is left unchanged.
    ''' </summary>
    Private Sub UpdateStatusBar()
        If mHydrographViewer IsNot Nothing Then
            If mHydrographViewer.Visible = True Then
                VolumeValues.Text = "Click grid point to update graphs or press 'Ctrl' key while moving mouse over network."
            End If
        ElseIf mProfileViewer IsNot Nothing Then
            If mProfileViewer.Visible = True Then
                VolumeValues.Text = "Click grid point to update graphs or press 'Ctrl' key while moving mouse over network."
            End If
        ElseIf mSelectedTimestep IsNot Nothing Then
            Dim vInput As Inflow = mSelectedTimestep.Inflow
            Dim vPlat As Plat = mSelectedTimestep.Plat
            Dim vTime As Double = mSelectedTimestep.T
            Dim vInflow As Double = 0
            Dim vRunoff As Double = 0
            Dim vDeltaBank As Double = 0
            Dim vStreams As Double = 0
            Dim sInput As String = Nothing
            Dim tStep As Timestep

            tStep = mSelectedTimestep
            ' Walks back through EarlierTimestep from the selected timestep, so inflow, runoff and
            ' bank change are running totals up to that time.
            Do While tStep IsNot Nothing
                vInflow += tStep.Vin
                vRunoff += tStep.Vro
                vDeltaBank += tStep.Vdbk
                tStep = tStep.EarlierTimestep
            Loop
            ' Inflow is counted net of the accumulated bank change before it is compared with the
            ' stored volumes.
            vInflow -= vDeltaBank
            Dim vY As Double = mSelectedTimestep.VY
            Dim sY As String
            Dim vZ As Double = mSelectedTimestep.VZ
            Dim sZ As String
            ' Vy + Vz is the volume held at the selected time; the error is what this volume, plus
            ' runoff, misses of the net inflow.
            vStreams = vY + vZ
            sInput = "Vin = " + Utilities.VolumeString(vInflow, 0)
            sY = "Vy (" + Utilities.VolumeString(vY, 0) + ")"
            sZ = "Vz (" + Utilities.VolumeString(vZ, 0) + ")"
            If 0 < vRunoff Then
                Dim sRo As String = "Vro (" + Utilities.VolumeString(vRunoff, 0) + ")"
                ' Example: Vin 1000, Vy 600, Vz 350, Vro 40 gives error -10 and -1 percent. With
                ' runoff only the percentage is shown. If Vin is 0, the Double division gives
                ' infinity or NaN rather than an error.
                Dim vError As Double = vStreams + vRunoff - vInflow
                Dim percentErr As Double = vError * 100 / vInflow
                Dim sPercentErr As String = "[" + Utilities.PercentString(percentErr, 0) + "]"
                VolumeValues.Text = sInput + " ;  " + sY + " + " + sZ + " + " + sRo + " = " + Utilities.VolumeString(vStreams + vRunoff, 0) + " ;  " + sPercentErr
            Else
                ' Example: Vin 1000, Vy 600, Vz 390 gives Err = -10 and -1 percent.
                Dim vError As Double = vStreams - vInflow
                Dim percentErr As Double = vError * 100 / vInflow
                Dim sError As String = "Err = " + Utilities.VolumeString(vError, 0) + " [" + Utilities.PercentString(percentErr, 0) + "]"
                VolumeValues.Text = sInput + " ;  " + sY + " + " + sZ + " = " + Utilities.VolumeString(vStreams, 0) + " ;  " + sError
            End If

        End If
    End Sub

    ''' <summary>
    ''' The button text alone carries the state. Checked is set False in both branches, and
    ''' ToolTipsButton_Click reads the text to decide the new state.
    ''' </summary>
    Private Sub UpdateShowTooltips()
        If mShowTooltips = True Then
            ToolTipsButton.Checked = False
            ToolTipsButton.Text = "Hide Tooltips"
        Else
            ToolTipsButton.Checked = False
            ToolTipsButton.Text = "Show Tooltips"
        End If
    End Sub

#End Region

#Region " Methods - Selection Objects "

    Private Function TimestepAtMousePoint(ByVal MousePoint As Point) As Timestep
        Dim worldPoint As PointF = mView.BitmapToWorld(MousePoint)
        Return TimestepAtWorldPoint(worldPoint)
    End Function

    ''' <summary>
    ''' Returns the first timestep in collection order that contains the point, or Nothing if none
    ''' contains it.
    ''' </summary>
    Private Function TimestepAtWorldPoint(ByVal WorldPoint As PointF) As Timestep
        Dim tStep As Timestep = Nothing
        For Each checkStep As Timestep In mIrrigation.Timesteps
            If checkStep.Contains(WorldPoint) Then
                tStep = checkStep
                Exit For
            End If
        Next
        Return tStep
    End Function

    Private Function StreamAtMousePoint(ByVal tStep As Timestep, ByVal MousePoint As Point) As Stream
        Dim worldPoint As PointF = mView.BitmapToWorld(MousePoint)
        Return StreamAtWorldPoint(tStep, worldPoint)
    End Function

    ''' <summary>
    ''' A null timestep gives Nothing. Otherwise it returns the first stream that contains the
    ''' point.
    ''' </summary>
    Private Function StreamAtWorldPoint(ByVal tStep As Timestep, ByVal WorldPoint As PointF) As Stream
        Dim tStream As Stream = Nothing
        If tStep IsNot Nothing Then
            For Each checkStream As Stream In tStep.Streams
                If checkStream.Contains(WorldPoint) Then
                    tStream = checkStream
                    Exit For
                End If
            Next
        End If
        Return tStream
    End Function

    ''' <summary>
    ''' Unlike DisplayStream, there is no fallback to the last cell, so Nothing means no cell of the
    ''' stream holds the point.
    ''' </summary>
    Private Function CellAtMousePoint(ByVal tStream As Stream, ByVal MousePoint As Point) As Cell
        Dim worldPoint As PointF = mView.BitmapToWorld(MousePoint)
        Return Cell.CellInStream(tStream, worldPoint)
    End Function

#End Region

#Region " Event Handlers "

    Private Sub IrrigationViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UpdateShowTooltips()
        ' The debug menu appears only while a debugger is attached.
        If Debugger.IsAttached = True Then
            DebugMenu.Visible = True
        Else
            DebugMenu.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Both sides shrink by the 40-pixel bottom margin; a 800 by 600 panel gives a 760 by 560
    ''' frame. The chart is then fully redrawn at the new size.
    ''' </summary>
    Private Sub MyBase_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        GraphicsFrame.Width = IrrigationPanel.Width - mBottomMargin
        GraphicsFrame.Height = IrrigationPanel.Height - mBottomMargin
        UpdateUI()
    End Sub

#Region " Event Handlers - File Menu "

    Private Sub FileExitItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileExitItem.Click
        Me.Close()
    End Sub

#End Region

#Region " Event Handlers - View Menu "

    ''' <summary>
    ''' Always opens a new inputs editor, wired to the solution model's API of the current
    ''' irrigation.
    ''' </summary>
    Private Sub ViewInputsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewInputsToolStripMenuItem.Click
        If mInputsEditor IsNot Nothing Then
            mInputsEditor.Dispose()
            mInputsEditor = Nothing
        End If
        mInputsEditor = New InputsEditor
        mInputsEditor.SrfrAPI = mIrrigation.SOLMOD.SrfrAPI
        mInputsEditor.Show()
        mInputsEditor.UpdateUI()
    End Sub

    ''' <summary>
    ''' Stamps Min and Max extended properties on every column, in any table, whose name matches the
    ''' default X, Y or Z name. It then opens a new animation viewer with graph 1 on Y and graph 2
    ''' on Z, starting at frame 1.
    ''' </summary>
    Private Sub AnimationToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AnimationToolStripMenuItem.Click
        Dim animData As DataSet = mIrrigation.IrrigationDataSet
        Dim xName As String = String.Empty
        Dim xUnits As String = String.Empty
        Dim defaultXname As String = Globals.NodeProperyNameUnits("X", xName, xUnits)
        Dim defaultXminimum As Decimal = 0
        Dim defaultXmaximum As Decimal = mIrrigation.Plat.Length
        Dim yName As String = String.Empty
        Dim yUnits As String = String.Empty
        Dim defaultYname As String = Globals.NodeProperyNameUnits("Y", yName, yUnits)
        Dim defaultYminimum As Decimal = 0
        ' Y and Z upper limits are the plot's maximum depth and the inflow's Dreq, each multiplied
        ' by 1000.
        Dim defaultYmaximum As Decimal = mIrrigation.Plat.MaxDepth * 1000
        Dim zName As String = String.Empty
        Dim zUnits As String = String.Empty
        Dim defaultZname As String = Globals.NodeProperyNameUnits("Z", zName, zUnits)
        Dim defaultZminimum As Decimal = 0
        Dim defaultZmaximum As Decimal = mIrrigation.Inflow.Dreq * 1000
        For Each animTable As DataTable In animData.Tables
            For Each animColumn As DataColumn In animTable.Columns
                ' Columns are matched by the exact name string returned from NodeProperyNameUnits.
                If animColumn.ColumnName = defaultXname Then
                    animColumn.ExtendedProperties.Add("Min", defaultXminimum)
                    animColumn.ExtendedProperties.Add("Max", defaultXmaximum)
                ElseIf animColumn.ColumnName = defaultYname Then
                    animColumn.ExtendedProperties.Add("Min", defaultYminimum)
                    animColumn.ExtendedProperties.Add("Max", defaultYmaximum)
                ElseIf animColumn.ColumnName = defaultZname Then
                    animColumn.ExtendedProperties.Add("Min", defaultZminimum)
                    animColumn.ExtendedProperties.Add("Max", defaultZmaximum)
                End If
            Next
        Next
        If mAnimationViewer IsNot Nothing Then
            mAnimationViewer.Dispose()
            mAnimationViewer = Nothing
        End If
        mAnimationViewer = New AnimationViewer
        mAnimationViewer.InitializeAnimationViewer("SRFR Irrigation Animation Viewer - " & mIrrigation.IrrigationName)
        mAnimationViewer.AnimationData = animData
        mAnimationViewer.XMin = 0
        mAnimationViewer.XMax = mIrrigation.Plat.Length
        Dim defaultGraph1 As New AnimationViewer.Graph(defaultYname, defaultYminimum, defaultYmaximum)
        mAnimationViewer.Graph1 = defaultGraph1
        Dim defaultGraph2 As New AnimationViewer.Graph(defaultZname, defaultZminimum, defaultZmaximum)
        mAnimationViewer.Graph2 = defaultGraph2
        mAnimationViewer.FrameNumber = 1
        mAnimationViewer.UpdateUI()
        mAnimationViewer.Show()
    End Sub

    Private Sub DebugBreakpointToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DebugBreakpointToolStripMenuItem.Click
        Dim bdlg As New BreakpointDialog
        bdlg.Show()
    End Sub

    Private Sub ToolTipsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolTipsButton.Click
        ' "Show Tooltips" means tooltips are off now, so the click turns them on; any other text
        ' turns them off.
        If ToolTipsButton.Text = "Show Tooltips" Then
            mShowTooltips = True
        Else
            mShowTooltips = False
        End If
        UpdateShowTooltips()
    End Sub

    Private Sub ViewHydrographItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewHydrographItem.Click
        ShowHydrographViewer()
    End Sub

    Private Sub ViewProfileItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewProfileItem.Click
        ShowProfileViewer()
    End Sub

    ''' <summary>
    ''' Only hiding matters here: the hydrograph and profile windows are closed and dropped, while
    ''' the stream, cell, inputs and animation windows stay.
    ''' </summary>
    Private Sub IrrigationViewer_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible = False Then
            If mHydrographViewer IsNot Nothing Then
                mHydrographViewer.Close()
                mHydrographViewer.Dispose()
                mHydrographViewer = Nothing
            End If
            If mProfileViewer IsNot Nothing Then
                mProfileViewer.Close()
                mProfileViewer.Dispose()
                mProfileViewer = Nothing
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Closes and disposes the animation, inputs, hydrograph and profile windows with this form.
    ''' The stream and cell viewers are not touched here.
    ''' </summary>
    Private Sub IrrigationViewer_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If mAnimationViewer IsNot Nothing Then
            mAnimationViewer.Close()
            mAnimationViewer.Dispose()
            mAnimationViewer = Nothing
        End If
        If mInputsEditor IsNot Nothing Then
            mInputsEditor.Close()
            mInputsEditor.Dispose()
            mInputsEditor = Nothing
        End If
        If mHydrographViewer IsNot Nothing Then
            mHydrographViewer.Close()
            mHydrographViewer.Dispose()
            mHydrographViewer = Nothing
        End If
        If mProfileViewer IsNot Nothing Then
            mProfileViewer.Close()
            mProfileViewer.Dispose()
            mProfileViewer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Keeps the point and the timestep, stream and cell under the mouse for MouseDown and the
    ''' context menu, and shows their tooltips while tooltips are on. Moving with Ctrl held
    ''' selects as a left click does, as the status bar tells.
    ''' </summary>
    Private Sub GraphicsFrame_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Before the first chart is drawn there is no viewport to convert pixels with.
        If mView Is Nothing Then Exit Sub
        mMousePoint = e.Location
        mMouseTimestep = TimestepAtMousePoint(mMousePoint)
        mMouseStream = StreamAtMousePoint(mMouseTimestep, mMousePoint)
        mMouseCell = Nothing
        If mMouseStream IsNot Nothing Then
            mMouseCell = CellAtMousePoint(mMouseStream, mMousePoint)
        ElseIf mMouseTimestep IsNot Nothing Then
            ' Outside every stream, the cell is searched in the timestep itself.
            mMouseCell = Cell.CellInTimestep(mMouseTimestep, mView.BitmapToWorld(mMousePoint))
        End If
        Dim tip As String = String.Empty
        ' With tooltips off, the tip stays empty, which clears any tooltip already set.
        If mShowTooltips And mMouseTimestep IsNot Nothing Then
            tip = sTimestep & ": " & mMouseTimestep.Tooltip
            If mMouseStream IsNot Nothing Then tip &= vbLf & sStream & ": " & mMouseStream.Tooltip
            If mMouseCell IsNot Nothing Then tip &= vbLf & vbLf & sCell & ":" & vbLf & mMouseCell.Tooltip
        End If
        ' The tip is set only when its text changes, so it isn't reset on every pixel of movement.
        If ToolTip.GetToolTip(GraphicsFrame) <> tip Then ToolTip.SetToolTip(GraphicsFrame, tip)
        ' Only Ctrl on its own counts; Ctrl with Shift or Alt does not select.
        If Control.ModifierKeys = Keys.Control Then
            GraphicsFrame_MouseDown(sender, New MouseEventArgs(MouseButtons.Left, 1, e.X, e.Y, 0))
        End If
    End Sub

    ''' <summary>
    ''' Acts only on the mouse state from the last move. Inside a stream a cell is required;
    ''' outside, both a timestep and a cell are. A left click commits the selection and moves both
    ''' lines to the cell. A right click opens the context menu at the recorded point. In every case
    ''' the hydrograph and profile lists are then synced to the selected cell.
    ''' </summary>
    Private Sub GraphicsFrame_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles GraphicsFrame.MouseDown
        If mMouseStream IsNot Nothing Then
            If mMouseCell IsNot Nothing Then
                Select Case e.Button
                    Case MouseButtons.Left
                        mSelectedTimestep = mMouseTimestep
                        mSelectedStream = mMouseStream
                        mSelectedCell = mMouseCell
                        ' The field is set directly, not through ProfileTime, so AddHighlights
                        ' runs once, from the display call below or, with no stream viewer open
                        ' (where that call does nothing), from here.
                        mProfileTime = mSelectedCell.L.T
                        mHydrographDist = mSelectedCell.L.X
                        DisplaySelectedStream()
                        If mStreamViewer Is Nothing Then AddHighlights()
                    Case MouseButtons.Middle
                    Case MouseButtons.Right
                        ' The menu is shown relative to the clicked PictureBox, so the pixel point
                        ' in mMousePoint lines up.
                        Dim pbFrame As PictureBox = CType(sender, PictureBox)
                        Select Case mUserLevel
                            Case UserLevels.Research
                                CopyStreamDataItem.Visible = True
                                CopyTimestepDataItem.Visible = True
                            Case Else
                                CopyStreamDataItem.Visible = False
                                CopyTimestepDataItem.Visible = False
                        End Select
                        ViewerContextMenu.Show(pbFrame, mMousePoint)
                End Select
            End If
        ElseIf (mMouseTimestep IsNot Nothing) AndAlso (mMouseCell IsNot Nothing) Then
            Select Case e.Button
                Case MouseButtons.Left
                    ' Outside any stream the stream selection is cleared, so no stream highlights
                    ' are drawn. DisplaySelectedCell redraws the chart.
                    mSelectedTimestep = mMouseTimestep
                    mSelectedStream = Nothing
                    mSelectedCell = mMouseCell
                    mProfileTime = mSelectedCell.L.T
                    mHydrographDist = mSelectedCell.L.X
                    DisplaySelectedCell()
                Case MouseButtons.Middle
                Case MouseButtons.Right
                    Dim pbFrame As PictureBox = CType(sender, PictureBox)
                    Select Case mUserLevel
                        Case UserLevels.Research
                            CopyStreamDataItem.Visible = True
                            CopyTimestepDataItem.Visible = True
                        Case Else
                            CopyStreamDataItem.Visible = False
                            CopyTimestepDataItem.Visible = False
                    End Select
                    ViewerContextMenu.Show(pbFrame, mMousePoint)
            End Select
        End If
        DisplaySelectedHydrograph()
        DisplaySelectedProfile()
    End Sub

    ''' <summary>
    ''' Ctrl+F and Ctrl+B step to the next or previous stream in an open stream viewer. The key is
    ''' always passed on to the base class as well.
    ''' </summary>
    Protected Overloads Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            Case Keys.Control Or Keys.F
                If mStreamViewer IsNot Nothing Then
                    mStreamViewer.ShowNextStream()
                End If
            Case Keys.Control Or Keys.B
                If mStreamViewer IsNot Nothing Then
                    mStreamViewer.ShowPrevStream()
                End If
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Takes the selection from the mouse state at the right click and opens the stream viewer.
    ''' DisplaySelectedStream feeds that viewer, and DisplaySelectedCell then gives both viewers the
    ''' cell.
    ''' </summary>
    Private Sub ViewStreamContextMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewStreamContextMenuItem.Click
        mSelectedTimestep = mMouseTimestep
        mSelectedStream = mMouseStream
        mSelectedCell = mMouseCell
        ShowStreamViewer()
        DisplaySelectedStream()
        DisplaySelectedCell()
    End Sub

    ''' <summary>
    ''' Same selection as the stream item, but it opens only the cell viewer. DisplaySelectedStream
    ''' does nothing unless a stream viewer is already open.
    ''' </summary>
    Private Sub ViewCellContextItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewCellContextItem.Click
        mSelectedTimestep = mMouseTimestep
        mSelectedStream = mMouseStream
        mSelectedCell = mMouseCell
        DisplayCellViewer()
        DisplaySelectedCell()
        DisplaySelectedStream()
    End Sub

    ''' <summary>
    ''' Unlike ShowHydrographViewer, this sets only Irrigation. IrrigationViewer and the status bar
    ''' are left as they are. Then the right-clicked cell is selected as a left click selects it,
    ''' so the viewer shows its distance. The profile item below does the same for its time.
    ''' </summary>
    Private Sub ViewHydrographContextItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewHydrographContextItem.Click
        If mHydrographViewer IsNot Nothing Then
            mHydrographViewer.Dispose()
            mHydrographViewer = Nothing
        End If
        mHydrographViewer = New HydrographViewer
        mHydrographViewer.Irrigation = mIrrigation
        mHydrographViewer.Show()
        GraphicsFrame_MouseDown(GraphicsFrame, New MouseEventArgs(MouseButtons.Left, 1, mMousePoint.X, mMousePoint.Y, 0))
    End Sub

    ''' <summary>
    ''' Same pattern as the hydrograph item: a new profile viewer gets only Irrigation, then a
    ''' replayed left click at the right-click point selects the cell and sets the profile time.
    ''' </summary>
    Private Sub ViewProfileContextItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewProfileContextItem.Click
        If mProfileViewer IsNot Nothing Then
            mProfileViewer.Dispose()
            mProfileViewer = Nothing
        End If
        mProfileViewer = New ProfileViewer
        mProfileViewer.Irrigation = mIrrigation
        mProfileViewer.Show()
        GraphicsFrame_MouseDown(GraphicsFrame, New MouseEventArgs(MouseButtons.Left, 1, mMousePoint.X, mMousePoint.Y, 0))
    End Sub

    ''' <summary>
    ''' The three copy items act on the stream or timestep under the pointer at the last mouse move,
    ''' not on the selection.
    ''' </summary>
    Private Sub CopyStreamCellFvaluesItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyStreamCellFvaluesItem.Click
        Stream.CopyFsToClipboard(mMouseStream)
    End Sub

    Private Sub CopyStreamCellEquationValuesItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyStreamCellEquationValuesItem.Click
        Stream.CopyCellEquationsToClipboard(mMouseStream)
    End Sub

    Private Sub CopyTimestepCellEquationValuesItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTimestepCellEquationValuesItem.Click
        Timestep.CopyCellEquationsToClipboard(mMouseTimestep)
    End Sub

#End Region

End Class
