' Shows one stream of a surface-irrigation timestep, and one of its stored iterations, as an
' equation table, a status panel and a profile graph. Setting Irrigation picks the first timestep
' that holds streams. The Timestep setter then picks that timestep's stream, and the Stream setter
' jumps to its last iteration, whose setter fixes the selected cell and calls UpdateUI. UpdateUI
' fills the title, status strip, status panel and table, then calls GraphIteration, which redraws
' on a fresh bitmap through DrawIterationGraph. The selected iteration, selected cell and cell
' index are shared state that every setter keeps in step, and an optional CellViewer and
' IrrigationViewer are updated when the stream or iteration changes.
Option Explicit On
Option Strict On

Partial Public Class StreamViewer
    ''' <summary>
    ''' Base of the window title; UpdateUI appends the timestep, stream and iteration numbers to it.
    ''' </summary>
    Public sStreamViewer As String = "SRFR Diagnostics Stream Viewer"
    ''' <summary>
    ''' Pixel width given to every equation table column in InitStreamViewer.
    ''' </summary>
    Private Const ColumnWidth As Integer = 82
    ''' <summary>
    ''' Numeric formats: three decimals for the table and most status values, four for PSI and its
    ''' formula; e.g. 12345.6 shows as 1.235E+04 with the first and 1.2346E+04 with the second.
    ''' </summary>
    Private OutputFormatE13 As String = "0.000E+00"
    Private OutputFormatE14 As String = "0.0000E+00"
    ''' <summary>
    ''' Equation table bound to StreamGridView; it stays Nothing until InitStreamViewer runs, either
    ''' from Load or from the first UpdateUI, which both test for it.
    ''' </summary>
    Private mEQStable As DataTable

    ''' <summary>
    ''' Each string is both a DataTable column name and the header the grid shows; the fourteen
    ''' added in InitStreamViewer are also the keys UpdateUI writes rows with, so both uses must
    ''' change together.
    ''' </summary>
    Private Const sDRCDYL As String = "DRCDYL | A"
    Private Const sDRCDQL As String = "DRCDQL | B"
    Private Const sDRCDYR As String = "DRCDYR | C"
    Private Const sDRCDQR As String = "DRCDQR | D"
    Private Const sDRCDPS As String = "DRCDPS | EP"
    Private Const sRC As String = "RC | G"

    Private Const sDRMDYL As String = "DRMDYL | P"
    Private Const sDRMDQL As String = "DRMDQL | Q"
    Private Const sDRMDYR As String = "DRMDYR | R"
    Private Const sDRMDQR As String = "DRMDQR | S"
    Private Const sDRMDPS As String = "DRMDPS | UP"
    Private Const sRM As String = "RM | T"

    Private Const sDY As String = "DY | XI"
    Private Const sDQ As String = "DQ | ETA"

    Private Const sDRSDYR As String = "DRSDYR | VS"
    Private Const sDRSDQR As String = "DRSDQR | ZS"
    Private Const sDRSDPS As String = "DRSDPS | FS"
    Private Const sRS As String = "RS"

    Private mTableStyle As DataGridTableStyle
    Private mMousePoint As Point
    ''' <summary>
    ''' Cell under the pointer, found by GraphicsFrame_MouseMove; Nothing when the pointer is over
    ''' no cell of the selected iteration.
    ''' </summary>
    Private mMouseCell As Cell
    Private mMouseNode As Node
    Private mXtitle As String = "Distance X"
    Private mTtitle As String = "Time T"
    ''' <summary>
    ''' Bitmap most recently drawn by GraphIteration; after a successful draw it is also
    ''' GraphicsFrame's image, which is disposed when the next one replaces it.
    ''' </summary>
    Private mCanvas As Bitmap
    Private mCanvas2 As Bitmap
    Private PenBlack1 As Pen = New Pen(Color.Black, 1)
    Private PenBlack2 As Pen = New Pen(Color.Black, 2)
    Private PenDarkGray1 As Pen = New Pen(Color.DarkGray, 1)
    Private PenDarkGray2 As Pen = New Pen(Color.DarkGray, 2)
    Private PenDarkBlue1 As Pen = New Pen(Color.DarkBlue, 1)
    Private PenDarkBlue2 As Pen = New Pen(Color.DarkBlue, 2)
    Private BrushBlack As Brush = New SolidBrush(Color.Black)
    Private BrushDarkGray As Brush = New SolidBrush(Color.DarkGray)
    Private BrushLightGray As Brush = New SolidBrush(Color.LightGray)
    Private BrushStreamBlue As Brush = New SolidBrush(Color.CornflowerBlue)
    Private Vertical As StringFormat = New StringFormat(StringFormatFlags.DirectionVertical)
    ''' <summary>
    ''' Graphics over mCanvas, recreated on each draw and used by DrawIterationGraph to measure
    ''' margin text.
    ''' </summary>
    Private mGraphics As Graphics
    Private mWinRectF As RectangleF
    Private mViewRect As Rectangle
    ''' <summary>
    ''' Canvas width and half its height; the depth graph gets mRegionHeight rows and the second
    ''' graph the remainder.
    ''' </summary>
    Private mRegionWidth As Integer
    Private mRegionHeight As Integer
    Private mFirstRegion As Rectangle
    ''' <summary>
    ''' Kept so mouse moves can map pixel positions back to distance through its viewport.
    ''' </summary>
    Private mFirstGraph As XYGraph
    Private mSecondRegion As Rectangle
    Private mSecondGraph As XYGraph

    Protected mClipboardText As String

    Public Sub New()
        InitializeComponent()
        AddHandler GraphicsFrame.MouseMove, AddressOf GraphicsFrame_MouseMove
        AddHandler GraphicsFrame.MouseDown, AddressOf GraphicsFrame_MouseDown
    End Sub

    ''' <summary>
    ''' Returns a copy of mCanvas, disposing the copy made by the previous call first, so only one
    ''' copy is held at a time.
    ''' </summary>
    Private Function CloneCanvas() As Bitmap
        If mCanvas2 IsNot Nothing Then
            mCanvas2.Dispose()
            mCanvas2 = Nothing
        End If
        mCanvas2 = CType(mCanvas.Clone, Bitmap)
        Return mCanvas2
    End Function

    ''' <summary>
    ''' When set, ShowNextStream and ShowPrevStream ask it to show the new stream and selected cell.
    ''' </summary>
    Private mIrrigationViewer As IrrigationViewer
    Public Property IrrigationViewer() As IrrigationViewer
        Get
            Return mIrrigationViewer
        End Get
        Set(ByVal value As IrrigationViewer)
            mIrrigationViewer = value
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so CellViewer_Closing can drop the reference when that window closes.
    ''' </summary>
    Private WithEvents mCellViewer As CellViewer
    Public Property CellViewer() As CellViewer
        Get
            Return mCellViewer
        End Get
        Set(ByVal value As CellViewer)
            mCellViewer = value
        End Set
    End Property

    ''' <summary>
    ''' Copied from the irrigation; UpdateUI shows it and tests its type, so an Irrigation must be
    ''' set before UpdateUI runs.
    ''' </summary>
    Private mSolutionModel As SolutionModel
    Private mIrrigation As Irrigation
    Public Property Irrigation() As Irrigation
        Get
            Return mIrrigation
        End Get
        Set(ByVal value As Irrigation)
            If value IsNot Nothing Then
                mIrrigation = value
                ' Only Timesteps(1) sets the flow depth scale, while the elevation and
                ' infiltration maxima come from the whole irrigation; these maxima fix the upper y
                ' limits of the graphs.
                Dim currentTimestep As Timestep = mIrrigation.Timesteps(1)
                MaxFlowDepth = currentTimestep.MaxFlowDepth()
                MaxFlowElevation = mIrrigation.MaxFlowElevation()
                MaxInfiltratedDepth = mIrrigation.MaxInfiltratedDepth()
                mSolutionModel = mIrrigation.SOLMOD
                ' Reuses currentTimestep as the loop variable; the first timestep with at least
                ' one stream becomes current, and if none has any, Timestep and Stream stay as
                ' they were.
                For Each currentTimestep In mIrrigation.Timesteps
                    If 0 < currentTimestep.Streams.Count Then
                        Me.Timestep = currentTimestep
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property

    Private mTimestep As Timestep
    Public Property Timestep() As Timestep
        Get
            Return mTimestep
        End Get
        Set(ByVal value As Timestep)
            ' Nothing is ignored; otherwise the timestep's stream 1 is shown through the Stream
            ' setter.
            If value IsNot Nothing Then
                mTimestep = value
                Stream = mTimestep.GetStream(1)
            End If
        End Set
    End Property

    Private mStream As Stream
    Friend Property Stream() As Stream
        Get
            Return mStream
        End Get
        Set(ByVal value As Stream)
            ' Reassigning the same stream does nothing, so no redraw happens.
            If mStream IsNot value Then
                mStream = value
                ' mTimestep follows the stream's own timestep, so assigning a stream from another
                ' timestep also moves the timestep.
                mTimestep = mStream.Timestep

                ' The iteration range is 0 to one less than the number of stored iterations,
                ' floored at 0; e.g. 4 stored iterations allow 0 to 3, and none or one allow only
                ' 0.
                IterationControl.Minimum = CType(0, Decimal)
                If mStream.Iterations Is Nothing Then
                    IterationControl.Maximum = CType(0, Decimal)
                Else
                    IterationControl.Maximum = CType(Math.Max(mStream.Iterations.Count - 1, 0), Decimal)
                End If

                ' Starts on the last iteration; the Iteration setter chooses the selected cell and
                ' calls UpdateUI.
                If mStream.Iterations Is Nothing Then
                    Iteration = 0
                Else
                    Iteration = Math.Max(mStream.Iterations.Count - 1, 0)
                End If
                ' Re-clamps the remembered cell index to the new iteration's cells so the same
                ' position stays selected where possible; e.g. index 9 with 6 cells becomes 5.
                If 0 < mSelectedIteration.Cells.Count Then
                    If mSelectedCellIndex > (mSelectedIteration.Cells.Count - 1) Then mSelectedCellIndex = mSelectedIteration.Cells.Count - 1
                    If mSelectedCellIndex < 0 Then mSelectedCellIndex = 0
                    If 0 <= mSelectedCellIndex Then SelectedCell = mSelectedIteration.Cells(mSelectedCellIndex)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shows a given cell of a given stream. It sets the fields directly rather than through the
    ''' Stream and Iteration setters, so the stream itself, not one of its stored iterations,
    ''' becomes the selected iteration while mIteration points at the last index. Both arguments
    ''' must be non-Nothing or the call does nothing.
    ''' </summary>
    Friend Sub StreamCell(ByVal stream As Stream, ByVal cell As Cell)
        If (stream IsNot Nothing) And (cell IsNot Nothing) Then
            mStream = stream
            mTimestep = stream.Timestep()
            If mStream.Iterations Is Nothing Then
                mIteration = 0
            Else
                mIteration = Math.Max(mStream.Iterations.Count - 1, 0)
            End If
            mSelectedIteration = mStream
            IterationControl.Maximum = CType(mIteration, Decimal)

            ' The SelectedCell setter accepts the cell only if its Stream is mStream, otherwise it
            ' clears the selection; either way it redraws the graph.
            SelectedCell = cell
            ' Recounts the index as the cell's position in mStream.Cells, overriding the setter's
            ' value; a cell not found leaves the index equal to Cells.Count.
            mSelectedCellIndex = 0
            For Each mcell As Cell In mStream.Cells
                If mcell Is mSelectedCell Then Exit For
                mSelectedCellIndex = mSelectedCellIndex + 1
            Next
            UpdateUI()
        End If
    End Sub

    Private mIteration As Integer = 0
    Friend Property Iteration() As Integer
        Get
            Return mIteration
        End Get
        Set(ByVal value As Integer)
            ' Does nothing before a stream is chosen.
            If mStream IsNot Nothing Then
                Dim iterationCount As Integer = 0
                If mStream.Iterations IsNot Nothing Then
                    iterationCount = mStream.Iterations.Count()
                End If
                ' An in-range value selects that stored iteration; any other value, including
                ' every value when the stream has no stored iterations, falls back to index 0 and
                ' the stream itself. E.g. with 3 stored iterations, 2 selects Iterations(2) and 5
                ' selects the stream.
                If (0 <= value) And (value < iterationCount) Then
                    mIteration = value
                    mSelectedIteration = mStream.Iterations(mIteration)
                Else
                    mIteration = 0
                    mSelectedIteration = mStream
                End If

                ' Keeps the cell index inside the new iteration's cell list, or resets it to 0
                ' when the iteration has no cells. The SelectedCell setter redraws only when the
                ' cell actually changes, so UpdateUI follows to refresh everything else.
                If 0 < mSelectedIteration.Cells.Count Then
                    If mSelectedCellIndex > (mSelectedIteration.Cells.Count - 1) Then mSelectedCellIndex = mSelectedIteration.Cells.Count - 1
                    If mSelectedCellIndex < 0 Then mSelectedCellIndex = 0
                    If 0 <= mSelectedCellIndex Then SelectedCell = mSelectedIteration.Cells(mSelectedCellIndex)
                Else
                    mSelectedCellIndex = 0
                    SelectedCell = Nothing
                End If

                UpdateUI()
            End If
        End Set
    End Property

    Private mSelectedIteration As Stream
    Private mSelectedCell As Cell
    ''' <summary>
    ''' Position of the selected cell in the selected iteration's cells; kept across iteration and
    ''' stream changes so the same position can be reselected, and -1 after a cell from another
    ''' stream was rejected.
    ''' </summary>
    Private mSelectedCellIndex As Integer

    ''' <summary>
    ''' Accepts only a cell that belongs to the selected iteration; a cell from another stream or
    ''' iteration clears the selection and sets the index to -1. Nothing and the already selected
    ''' cell are ignored. The stored index is one less than CellNumber's result, floored at 0, so 3
    ''' gives 2 and 0 gives 0. Every accepted change redraws the graph but does not call UpdateUI.
    ''' </summary>
    Friend Property SelectedCell() As Cell
        Get
            Return mSelectedCell
        End Get
        Set(ByVal value As Cell)
            If value IsNot Nothing Then
                If value IsNot mSelectedCell Then
                    If value.Stream Is mSelectedIteration Then
                        mSelectedCell = value
                        Dim index As Integer = mSelectedIteration.CellNumber(mSelectedCell)
                        mSelectedCellIndex = Math.Max(0, index - 1)
                    Else
                        mSelectedCell = Nothing
                        mSelectedCellIndex = -1
                    End If
                    GraphIteration()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read by GraphicsFrame_MouseMove to decide whether a cell's tooltip is shown.
    ''' </summary>
    Private mShowTooltips As Boolean
    Public Property ShowTooltips() As Boolean
        Get
            Return mShowTooltips
        End Get
        Set(ByVal value As Boolean)
            mShowTooltips = value
        End Set
    End Property

    ''' <summary>
    ''' NaN until an Irrigation is assigned; DrawIterationGraph treats a NaN maximum as a request to
    ''' scale from the data.
    ''' </summary>
    Private mMaxFlowDepth As Double = Double.NaN
    Public Property MaxFlowDepth() As Double
        Get
            Return mMaxFlowDepth
        End Get
        Set(ByVal value As Double)
            mMaxFlowDepth = value
        End Set
    End Property

    Private mMaxFlowElevation As Double = Double.NaN
    Public Property MaxFlowElevation() As Double
        Get
            Return mMaxFlowElevation
        End Get
        Set(ByVal value As Double)
            mMaxFlowElevation = value
        End Set

    End Property

    Private mMaxInfiltratedDepth As Double = Double.NaN
    Public Property MaxInfiltratedDepth() As Double
        Get
            Return mMaxInfiltratedDepth
        End Get
        Set(ByVal value As Double)
            mMaxInfiltratedDepth = value
        End Set
    End Property

    ''' <summary>
    ''' ByElevation draws one full-height elevation graph and hides the second-graph choice; ByDepth
    ''' splits the canvas between the depth graph and the graph chosen by SecondGraphType.
    ''' </summary>
    Public Enum FlowGraphTypes
        ByDepth
        ByElevation
    End Enum

    Private mFlowGraphType As FlowGraphTypes = FlowGraphTypes.ByDepth
    Public Property FlowGraphType() As FlowGraphTypes
        Get
            Return mFlowGraphType
        End Get
        Set(ByVal value As FlowGraphTypes)
            ' UpdateUI checks the matching radio button, so a change made in code also shows on
            ' the form, and it redraws.
            mFlowGraphType = value
            UpdateUI()
        End Set
    End Property

    Public Enum SecondGraphTypes
        GraphInfiltrationZ
        GraphInfiltrationZwp
        GraphFlowRates
        GraphVelocity
    End Enum

    Private mSecondGraphType As SecondGraphTypes = SecondGraphTypes.GraphInfiltrationZ
    Public Property SecondGraphType() As SecondGraphTypes
        Get
            Return mSecondGraphType
        End Get
        Set(ByVal value As SecondGraphTypes)
            mSecondGraphType = value
            UpdateUI()
        End Set
    End Property

    '   Graphics requires a font name and size
    Protected mFontName As String = Me.Font.FontFamily.Name
    ''' <summary>
    ''' Changing the name or size rebuilds all three fonts; the setters make mCourier the same size
    ''' as mFontSize, whereas its field initializer makes it one point smaller.
    ''' </summary>
    Public Property FontName() As String
        Get
            Return mFontName
        End Get
        Set(ByVal value As String)
            mFontName = value
            mFont = New Font(mFontName, mFontSize)
            mBold = New Font(mFont, FontStyle.Bold)
            mCourier = New Font("Courier New", mFontSize)
        End Set
    End Property

    Protected mFontSize As Single = 10
    Public Property FontSize() As Single
        Get
            Return mFontSize
        End Get
        Set(ByVal value As Single)
            mFontSize = value
            mFont = New Font(mFontName, mFontSize)
            mBold = New Font(mFont, FontStyle.Bold)
            mCourier = New Font("Courier New", mFontSize)
        End Set
    End Property

    ''' <summary>
    ''' Field initializers run in declaration order, so mFontName and mFontSize already hold values
    ''' when these fonts are built.
    ''' </summary>
    Protected mFont As Font = New Font(mFontName, mFontSize)
    Protected mBold As Font = New Font(mFont, FontStyle.Bold)
    Protected mCourier As Font = New Font("Courier New", mFontSize - 1)

    '   Inter-object communications
    Private mHandlingMouse As Boolean = False

    Private Sub StreamViewer_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The table is built here only if UpdateUI has not already built it.
        If mEQStable Is Nothing Then InitStreamViewer()
        ' Under Mono the Resize events during InitializeComponent can leave the graph frame at
        ' zero size, so the layout is taken again once the form loads.
        ResizeView()
    End Sub

    ''' <summary>
    ''' Builds the equation table with fourteen Double columns and binds it to StreamGridView, then
    ''' makes every grid column read-only, fixed-width, right-aligned and E-formatted. It also
    ''' pushes mIteration into IterationControl. The table is named after the current stream when
    ''' one exists.
    ''' </summary>
    Private Sub InitStreamViewer()
        IterationControl.Value = mIteration

        If mStream Is Nothing Then
            mEQStable = New DataTable
        Else
            mEQStable = New DataTable(mStream.ToString)
        End If

        mEQStable.Columns.Add(sDRCDYL, GetType(Double))
        mEQStable.Columns.Add(sDRCDQL, GetType(Double))
        mEQStable.Columns.Add(sDRCDYR, GetType(Double))
        mEQStable.Columns.Add(sDRCDQR, GetType(Double))
        mEQStable.Columns.Add(sDRCDPS, GetType(Double))
        mEQStable.Columns.Add(sRC, GetType(Double))

        mEQStable.Columns.Add(sDRMDYL, GetType(Double))
        mEQStable.Columns.Add(sDRMDQL, GetType(Double))
        mEQStable.Columns.Add(sDRMDYR, GetType(Double))
        mEQStable.Columns.Add(sDRMDQR, GetType(Double))
        mEQStable.Columns.Add(sDRMDPS, GetType(Double))
        mEQStable.Columns.Add(sRM, GetType(Double))

        mEQStable.Columns.Add(sDY, GetType(Double))
        mEQStable.Columns.Add(sDQ, GetType(Double))

        Me.StreamGridView.DataSource = mEQStable
        Me.StreamGridView.AllowUserToAddRows = False
        Me.StreamGridView.AllowUserToDeleteRows = False
        Me.StreamGridView.AllowUserToOrderColumns = False
        Me.StreamGridView.AllowUserToResizeRows = False
        Me.StreamGridView.AllowUserToResizeColumns = False
        Me.StreamGridView.Font = mCourier

        ' The grid creates its columns from the bound table, so they exist by the time this loop
        ' runs and each gets the same style.
        For Each column As DataGridViewColumn In StreamGridView.Columns
            column.ReadOnly = True
            column.Width = ColumnWidth
            column.DefaultCellStyle.Format = OutputFormatE13
            column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

    End Sub

    ''' <summary>
    ''' Sets the button caption to the action a click will take: Hide while tooltips are on, Show
    ''' while off. ToolTipsButton_Click reads this caption back to decide the new state.
    ''' </summary>
    Private Sub UpdateShowTooltips()
        If mShowTooltips Then
            ToolTipsButton.Checked = False
            ToolTipsButton.Text = "Hide Tooltips"
        Else
            ToolTipsButton.Checked = False
            ToolTipsButton.Text = "Show Tooltips"
        End If
    End Sub

    ''' <summary>
    ''' Reuses an open CellViewer or creates one.
    ''' </summary>
    Private Sub DisplayCellViewer()
        If mCellViewer Is Nothing Then mCellViewer = New CellViewer
        mCellViewer.Show()
    End Sub


    ''' <summary>
    ''' Drops the reference once the viewer closes, so DisplayCellViewer creates a new window next
    ''' time and this form stops updating the closed one.
    ''' </summary>
    Private Sub CellViewer_Closing(ByVal sender As Object, ByVal e As System.EventArgs) Handles mCellViewer.Closing
        If sender.GetType Is GetType(CellViewer) Then
            mCellViewer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Moves to the stream after the current one and brings the CellViewer and IrrigationViewer to
    ''' the new stream and selected cell. With no stream yet, the first stream of the first timestep
    ''' that has one is the starting point, so the first call shows the stream after it. When
    ''' NextStream gives Nothing, nothing changes.
    ''' </summary>
    Friend Sub ShowNextStream()
        If mStream Is Nothing Then
            For Each streamTimestep As Timestep In mIrrigation.Timesteps
                If 0 < streamTimestep.Streams.Count Then
                    ' Assigns the field, not the property, so this starting stream is neither
                    ' shown nor redrawn.
                    mStream = streamTimestep.Streams(0)
                    Exit For
                End If
            Next
        End If

        Dim item As Stream = mStream.NextStream
        If item IsNot Nothing Then
            Stream = item
            If mCellViewer IsNot Nothing Then
                mCellViewer.SelectedCell = mSelectedCell
            End If
            If mIrrigationViewer IsNot Nothing Then
                mIrrigationViewer.DisplayStream(mStream, mSelectedCell)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of ShowNextStream, stepping backward through PrevStream with the same starting rule
    ''' and viewer updates.
    ''' </summary>
    Friend Sub ShowPrevStream()
        If mStream Is Nothing Then
            For Each streamTimestep As Timestep In mIrrigation.Timesteps
                If 0 < streamTimestep.Streams.Count Then
                    mStream = streamTimestep.Streams(0)
                    Exit For
                End If
            Next
        End If

        Dim item As Stream = mStream.PrevStream
        If item IsNot Nothing Then
            Stream = item
            If mCellViewer IsNot Nothing Then
                mCellViewer.SelectedCell = mSelectedCell
            End If
            If mIrrigationViewer IsNot Nothing Then
                mIrrigationViewer.DisplayStream(mStream, mSelectedCell)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes every part of the form from mSelectedIteration: title, status strip, iteration
    ''' control, graph buttons, graph, status panel, equation table, PSI line, wavefront panel and
    ''' totals. It does nothing until an iteration is selected. The status panel reads the
    ''' iteration's timestep, first node, that node's earlier node and last node, so all must exist.
    ''' </summary>
    Friend Sub UpdateUI()
        If mSelectedIteration IsNot Nothing Then
            If mEQStable Is Nothing Then InitStreamViewer()

            Dim index As Integer
            Dim xa As Double
            Dim tL As Double
            Dim xR As Double
            Dim deltaXa As Double
            Dim formula As String
            Dim errMsgDisplaySubscript As Integer
            Dim title As String

            title = sStreamViewer
            Dim streamTimestep As Timestep = mStream.Timestep()
            If streamTimestep IsNot Nothing Then
                title = title & " ("
                title = title & "Timestep #" & streamTimestep.TimestepNumber.ToString & "; "
                title = title & "Stream #" & mStream.StreamNo.ToString & "; "
                title = title & "Iteration #" & mSelectedIteration.IterationNumber().ToString
                title = title & ")"
            End If
            Me.Text = title

            Dim statusText As String = "Iteration " & mIteration.ToString & " - displays Stream's "
            Dim iterations As Integer = 0
            If mStream.Iterations IsNot Nothing Then
                iterations = mStream.Iterations.Count()
            End If
            ' The final check comes first, so with zero or one stored iteration, iteration 0 is
            ' reported as final rather than initial; e.g. with 4 stored iterations, 3 is final, 0
            ' initial and 1 or 2 intermediate.
            If mIteration = Math.Max(iterations - 1, 0) Then
                statusText = statusText & "final values"
            ElseIf mIteration <= 0 Then
                statusText = statusText & "initial values prior to the first call to EQSWP"
            Else
                statusText = statusText & "intermediate values"
            End If
            StatusStripMsg.Text = statusText

            ' A message longer than 80 characters is shown from its end: e.g. 100 characters gives
            ' subscript 20, showing the last 80.
            errMsgDisplaySubscript = 0
            ' No error hides the code label and shows any non-empty message on a yellow
            ' background; an error shows the code on pink and any message with its background left
            ' as it was.
            If mSelectedIteration.ErrCode = Stream.StreamErrorCodes.NoError Then
                StatusStripErrCode.Visible = False
                StatusStripErrMsg.Visible = False
                If mSelectedIteration.ErrMsg IsNot Nothing Then
                    If 80 < mSelectedIteration.ErrMsg.Length Then errMsgDisplaySubscript = mSelectedIteration.ErrMsg.Length - 80
                    If mSelectedIteration.ErrMsg <> String.Empty Then
                        StatusStripErrMsg.Text = mSelectedIteration.ErrMsg.Substring(errMsgDisplaySubscript)
                        StatusStripErrMsg.BackColor = Color.LightGoldenrodYellow
                        StatusStripErrMsg.Visible = True
                    End If
                End If
            Else
                StatusStripErrCode.Text = mSelectedIteration.ErrCode.ToString
                StatusStripErrCode.BackColor = Color.LightPink
                StatusStripErrCode.Visible = True
                If mSelectedIteration.ErrMsg IsNot Nothing Then
                    If 80 < mSelectedIteration.ErrMsg.Length Then errMsgDisplaySubscript = mSelectedIteration.ErrMsg.Length - 80
                    If mSelectedIteration.ErrMsg <> String.Empty Then
                        StatusStripErrMsg.Text = mSelectedIteration.ErrMsg.Substring(errMsgDisplaySubscript)
                        StatusStripErrMsg.Visible = True
                    End If
                End If
            End If

            ' Keeps the control in step when the iteration was chosen in code, such as by the
            ' Stream setter.
            IterationControl.Value = mIteration

            ' When the matching button was not yet checked, checking it raises its CheckedChanged
            ' handler, which sets the same type again and runs UpdateUI once more; once checked,
            ' no further event follows.
            Select Case mFlowGraphType
                Case Is = FlowGraphTypes.ByElevation
                    ByElevation.Checked = True
                    ' Elevation mode fills the whole canvas, so the second-graph choice is hidden.
                    SecondGraphGroup.Visible = False
                Case Else
                    ByDepth.Checked = True
                    SecondGraphGroup.Visible = True
            End Select

            Select Case mSecondGraphType
                Case Is = SecondGraphTypes.GraphFlowRates
                    GraphFlowRates.Checked = True
                Case Is = SecondGraphTypes.GraphVelocity
                    GraphVelocity.Checked = True
                Case Is = SecondGraphTypes.GraphInfiltrationZwp
                    GraphInfiltrationZwp.Checked = True
                Case Else
                    GraphInfiltrationZ.Checked = True
            End Select

            Call GraphIteration()

            '   Get STATUS panel info: solution model, solmod error, mode, should-be time-step and time-step
            Dim node0 As Node
            Dim earlierNode As Node
            Dim lastNode As Node
            Dim tIn As Double
            Dim tEarlier As Double
            Dim tOut As Double
            Dim xIn As Double
            Dim lastCell As Cell

            ' tIn is the timestep's time and tOut the time at the iteration's first node; DtValue
            ' turns pink when they differ and shows tOut minus the earlier node's time.
            Dim iterationTimestep As Timestep = mSelectedIteration.Timestep
            tIn = iterationTimestep.T
            xa = iterationTimestep.XA
            node0 = mSelectedIteration.Node0
            tOut = node0.T
            xIn = node0.X
            earlierNode = node0.EarlierNode
            tEarlier = earlierNode.T
            lastNode = mSelectedIteration.LastNode
            tL = lastNode.T
            xR = lastNode.X

            ' deltaXa stays 0 when the iteration has no last cell.
            deltaXa = 0
            lastCell = mSelectedIteration.LastCell
            If lastCell IsNot Nothing Then deltaXa = lastCell.DXLR

            '  STATUS PANEL - 1st column items
            SolmodValue.Text = mSolutionModel.ToString
            SolmodValue.BackColor = Color.LightBlue
            SolmodValue.Refresh()

            ModeValue.Text = mSelectedIteration.MODE.ToString
            ModeValue.Refresh()

            KlbKrbValues.Text = mSelectedIteration.KLB.ToString & ":" & mSelectedIteration.KRB.ToString
            ' Pri or Sec after the KLB:KRB pair marks whether this is the primary stream.
            If mSelectedIteration.IsPrimaryStream Then
                KlbKrbValues.Text &= " (Pri)"
            Else
                KlbKrbValues.Text &= " (Sec)"
            End If
            KlbKrbValues.Refresh()

            TimeValue.Text = HHMMSSFF(tIn, 0)
            TimeValue.Refresh()

            PreviousValue.Text = HHMMSSFF(tEarlier, 0)
            PreviousValue.Refresh()

            If tIn = tOut Then
                DtValue.BackColor = System.Drawing.SystemColors.Control
            Else
                DtValue.BackColor = Color.LightPink
            End If
            DtValue.Text = HHMMSSFF(tOut - tEarlier, 0)
            DtValue.Refresh()

            '  STATUS PANEL - 2nd column items
            AtXlValue.Text = DistString(xIn, 0)
            LbflgValue.Text = mSelectedIteration.LBFLG.ToString
            ' Green for Inflow, yellow for NoInflow, pink for any other left boundary flag; the
            ' distance and flag labels share the colour.
            Select Case mSelectedIteration.LBFLG
                Case Is = SolutionModel.LBFLGS.Inflow
                    AtXlValue.BackColor = Color.LightGreen
                    LbflgValue.BackColor = Color.LightGreen
                Case Is = SolutionModel.LBFLGS.NoInflow
                    AtXlValue.BackColor = Color.LightYellow
                    LbflgValue.BackColor = Color.LightYellow
                Case Else
                    AtXlValue.BackColor = Color.LightPink
                    LbflgValue.BackColor = Color.LightPink
            End Select
            AtXlValue.Refresh()
            LbflgValue.Refresh()

            AtXrValue.Text = DistString(xR, 0)
            RbflgValue.Text = mSelectedIteration.RBFLG.ToString
            ' Green while advancing or readvancing, yellow for Runoff or Ponding, pink for any
            ' other right boundary flag.
            Select Case mSelectedIteration.RBFLG
                Case Is = SolutionModel.RBFLGS.Advance, SolutionModel.RBFLGS.Readvance
                    AtXrValue.BackColor = Color.LightGreen
                    RbflgValue.BackColor = Color.LightGreen
                Case Is = SolutionModel.RBFLGS.Runoff, SolutionModel.RBFLGS.Ponding
                    AtXrValue.BackColor = Color.LightYellow
                    RbflgValue.BackColor = Color.LightYellow
                Case Else
                    AtXrValue.BackColor = Color.LightPink
                    RbflgValue.BackColor = Color.LightPink
            End Select
            AtXrValue.Refresh()
            RbflgValue.Refresh()

            '  STATUS PANEL - 3rd column items
            DxValue.Text = DistString(xR - xIn, 0)
            DxValue.Refresh()

            DxaValue.Text = DistString(deltaXa, 0)
            DxaValue.Refresh()

            Dim arrayBound As Integer

            '  EQUATION SOLUTION table
            If mSelectedIteration.DRCDYL IsNot Nothing Then

                Dim totalRC As Double = 0
                Dim totalRM As Double = 0
                Dim totalY As Double = 0
                Dim totalQ As Double = 0
                Dim rowRC As Double
                Dim rowRM As Double
                Dim rowY As Double
                Dim rowQ As Double

                ' Rows are rebuilt only when the iteration carries equation arrays; otherwise the
                ' rows of the previously shown iteration remain. Every other array is read at the
                ' indices of DRCDYL, so each must be at least as long.
                mEQStable.Rows.Clear()
                For index = 0 To mSelectedIteration.DRCDYL.Length - 1
                    Dim row As DataRow = mEQStable.NewRow
                    row.Item(sDRCDYL) = mSelectedIteration.DRCDYL(index)
                    row.Item(sDRCDQL) = mSelectedIteration.DRCDQL(index)
                    row.Item(sDRCDYR) = mSelectedIteration.DRCDYR(index)
                    row.Item(sDRCDQR) = mSelectedIteration.DRCDQR(index)
                    row.Item(sDRCDPS) = mSelectedIteration.DRCDPS(index)
                    rowRC = mSelectedIteration.RC(index)
                    row.Item(sRC) = rowRC
                    totalRC += rowRC

                    row.Item(sDRMDYL) = mSelectedIteration.DRMDYL(index)
                    row.Item(sDRMDQL) = mSelectedIteration.DRMDQL(index)
                    row.Item(sDRMDYR) = mSelectedIteration.DRMDYR(index)
                    row.Item(sDRMDQR) = mSelectedIteration.DRMDQR(index)
                    row.Item(sDRMDPS) = mSelectedIteration.DRMDPS(index)
                    rowRM = mSelectedIteration.RM(index)
                    row.Item(sRM) = rowRM
                    totalRM += rowRM

                    rowY = mSelectedIteration.DY(index)
                    row.Item(sDY) = rowY
                    totalY += rowY
                    rowQ = mSelectedIteration.DQ(index)
                    row.Item(sDQ) = rowQ
                    totalQ += rowQ

                    mEQStable.Rows.Add(row)
                Next index
            End If

            ' PSI is shown as a time in the mode where DXA is known and DT unknown, as a distance
            ' in metres in the reverse mode, and as N/A otherwise.
            Select Case CType(mSelectedIteration.MODE, Stream.MODES)
                Case Is = Stream.MODES.DxaKnownDtUnknown
                    PsiValue.Text = HHMMSSFF(mSelectedIteration.PSI, 0)
                    PsiValue.Refresh()
                Case Is = Stream.MODES.DtKnownDxaUnknown
                    PsiValue.Text = Format(mSelectedIteration.PSI, OutputFormatE14) & " m"
                    PsiValue.Refresh()
                Case Else
                    PsiValue.Text = "N/A"
                    PsiValue.Refresh()
            End Select

            ' In the two PSI modes the formula lists the terms that give PSI, taking DQ and DY at
            ' their last element; e.g. arrays of length 10 use index 9. Both arrays must exist in
            ' these modes.
            Select Case mSelectedIteration.MODE
                Case Is = Stream.MODES.DtKnownDxaUnknown, Stream.MODES.DxaKnownDtUnknown
                    arrayBound = mSelectedIteration.DQ.GetUpperBound(0)
                    formula = " = [DQ(" & Format((CDbl(mSelectedIteration.DQ(arrayBound))), OutputFormatE14)
                    formula = formula & ") - E_ES(" & Format((CDbl(mSelectedIteration.E_ES)), OutputFormatE14)
                    formula = formula & ") * DY(" & Format((CDbl(mSelectedIteration.DY(arrayBound))), OutputFormatE14)
                    formula = formula & ") - F_ES(" & Format((CDbl(mSelectedIteration.F_ES)), OutputFormatE14)
                    formula = formula & ")] / H_ES(" & Format((CDbl(mSelectedIteration.H_ES)), OutputFormatE14) & ")"
                Case Else
                    formula = ""
            End Select
            PsiEquation.Text = formula
            PsiEquation.Refresh()


            ' The exact runtime type is compared, so a class derived from KinematicWave would hide
            ' the panel.
            If mSolutionModel.GetType Is GetType(KinematicWave) Then
                DRSDYRvalue.Text = Format(mSelectedIteration.DRSDYR, OutputFormatE13)
                DRSDYRvalue.Refresh()

                DRSDQRvalue.Text = Format(mSelectedIteration.DRSDQR, OutputFormatE13)
                DRSDQRvalue.Refresh()

                DRSDPSvalue.Text = Format(mSelectedIteration.DRSDPS, OutputFormatE13)
                DRSDPSvalue.Refresh()

                RSvalue.Text = Format(mSelectedIteration.RS, OutputFormatE13)
                ' RS turns pink when its magnitude exceeds RSMAX; e.g. with RSMAX 1.000E-06, RS
                ' -2.000E-06 is pink and RS 5.000E-07 is not.
                If mStream.RSMAX < Math.Abs(mSelectedIteration.RS) Then
                    RSvalue.BackColor = Color.LightPink
                Else
                    RSvalue.BackColor = System.Drawing.SystemColors.Control
                End If
                RSvalue.Refresh()

                RSMAXvalue.Text = "(" & Format(mStream.RSMAX, OutputFormatE13) & ")"
                RSMAXvalue.Refresh()
                WavefrontAdvancePanel.Show()
            Else
                WavefrontAdvancePanel.Hide()
            End If

            ' VY and VZ are summed over the iteration's cells, while the RC and RM totals are read
            ' from the iteration's own properties.
            Dim sumVY As Double = 0
            Dim sumVZ As Double = 0
            For Each iterationCell As Cell In mSelectedIteration.Cells
                sumVY += iterationCell.VYLR
                sumVZ += iterationCell.VZLR
            Next

            VYvalue.Text = Format(sumVY, OutputFormatE13)
            VZvalue.Text = Format(sumVZ, OutputFormatE13)

            RCtotalValue.Text = Format(mSelectedIteration.TotalRC, OutputFormatE13)
            RMtotalValue.Text = Format(mSelectedIteration.TotalRM, OutputFormatE13)

            ' Reports one less than the stored number of iterations, floored at 0, so 4 stored
            ' shows "3 Iterations".
            IterationsGroup.Text = Math.Max(iterations - 1, 0).ToString & " Iterations"
            IterationsGroup.Refresh()

        End If
    End Sub

    '   draw the iteration's stream profile graph
    Private Sub GraphIteration()

        ' A new bitmap sized to the frame is built for every draw. Any failure, such as a
        ' zero-sized frame (Bitmap rejects a zero width or height) or no timestep or iteration
        ' chosen yet, is caught and leaves the previously shown image in place.
        Try
            mCanvas = New Bitmap(GraphicsFrame.Width, GraphicsFrame.Height)
            ' Only the Graphics is disposed here; the previous bitmap stays alive as the frame's
            ' image until the new one is ready.
            If mGraphics IsNot Nothing Then mGraphics.Dispose()
            mGraphics = Graphics.FromImage(mCanvas)
            mGraphics.Clear(SystemColors.Control)
            '   region for first graph: full width but half of the canvas height
            mRegionWidth = mCanvas.Width
            ' Half the height rounded to even: for a 401-pixel canvas 200.5 becomes 200, so the
            ' depth graph's region starts at y 201 with 200 rows and the second graph's covers
            ' rows 0 to 200.
            mRegionHeight = CType(mCanvas.Height / 2, Integer)
            If mFlowGraphType = FlowGraphTypes.ByDepth Then
                Call DrawSurfaceFlowByDepth()
                Select Case mSecondGraphType
                    Case Is = SecondGraphTypes.GraphInfiltrationZ
                        Call DrawInfiltrationZ()
                    Case Is = SecondGraphTypes.GraphInfiltrationZwp
                        Call DrawInfiltrationZwp()
                    Case Is = SecondGraphTypes.GraphVelocity
                        Call DrawVelocity()
                    Case Else
                        Call DrawFlowRates()
                End Select
            Else
                Call DrawSurfaceFlowByElevation()
            End If
            ' The old image is disposed only after the new one is fully drawn, so a failed draw
            ' never leaves the frame without an image.
            If GraphicsFrame.Image IsNot Nothing Then
                GraphicsFrame.Image.Dispose()
                GraphicsFrame.Image = Nothing
            End If
            GraphicsFrame.Image = mCanvas
            GraphicsFrame.Refresh()
        Catch ex As Exception
            Dim message As String = ex.Message
            ' Discards the half-drawn bitmap and points mCanvas back at the image still displayed,
            ' keeping the two equal for the next draw.
            If mCanvas IsNot Nothing AndAlso mCanvas IsNot GraphicsFrame.Image Then
                mCanvas.Dispose()
                mCanvas = CType(GraphicsFrame.Image, Bitmap)
            End If
        End Try
    End Sub

    '   the first graph fills the upper half of the canvas, the second the lower half
    Private Sub DrawSurfaceFlowByDepth()
        ' Flow depth is converted to mm and plotted from 0 to the maximum flow depth, or to the
        ' data maximum while that maximum is NaN.
        mFirstRegion = New Rectangle(0, mCanvas.Height - mRegionHeight, mRegionWidth, mRegionHeight)
        mFirstGraph = DrawIterationGraph(mFirstRegion, "Flow Depth (mm)", Function(n As Node) n.Y * 1000, 0, mMaxFlowDepth * 1000)
    End Sub

    '   the elevation graph fills the canvas; it also draws the bottom elevation
    Private Sub DrawSurfaceFlowByElevation()
        mFirstRegion = New Rectangle(0, 0, mRegionWidth, mCanvas.Height)
        ' Starts at 0, so the lower y limit is never above 0; e.g. bottom elevations of 0.05 m and
        ' -0.02 m give -20 mm. Only the timestep's own nodes are scanned.
        Dim minElevation As Double = 0
        For Each timestepNode As Node In mTimestep.Nodes
            minElevation = Math.Min(minElevation, timestepNode.Z0 * 1000)
        Next
        ' The extra function adds the bottom elevation as a third column of the graph table.
        mFirstGraph = DrawIterationGraph(mFirstRegion, "Flow Elevation (mm)", Function(n As Node) n.H * 1000, minElevation, mMaxFlowElevation * 1000, Function(n As Node) n.Z0 * 1000)
    End Sub

    Private Sub DrawInfiltrationZ()
        ' The second graph takes the rows from y 0 up to where the first region starts.
        mSecondRegion = New Rectangle(0, 0, mRegionWidth, mCanvas.Height - mRegionHeight)
        mSecondGraph = DrawIterationGraph(mSecondRegion, "Infiltration (mm)", Function(n As Node) n.Z * 1000, 0, mMaxInfiltratedDepth * 1000)
    End Sub

    Private Sub DrawInfiltrationZwp()
        mSecondRegion = New Rectangle(0, 0, mRegionWidth, mCanvas.Height - mRegionHeight)
        ' Zwp shares the infiltration maximum with Z, so both choices use the same scale.
        mSecondGraph = DrawIterationGraph(mSecondRegion, "Infiltration Zwp (mm)", Function(n As Node) n.Zwp * 1000, 0, mMaxInfiltratedDepth * 1000)
    End Sub

    Private Sub DrawVelocity()
        mSecondRegion = New Rectangle(0, 0, mRegionWidth, mCanvas.Height - mRegionHeight)
        ' A NaN maximum makes DrawIterationGraph scale the y axis from the data.
        mSecondGraph = DrawIterationGraph(mSecondRegion, "Velocity (m/s)", Function(n As Node) n.V, 0, Double.NaN)
    End Sub

    Private Sub DrawFlowRates()
        mSecondRegion = New Rectangle(0, 0, mRegionWidth, mCanvas.Height - mRegionHeight)
        ' Q is multiplied by 1000 to match the l/s title, and the axis is scaled from the data.
        mSecondGraph = DrawIterationGraph(mSecondRegion, "Flow Rate (l/s)", Function(n As Node) n.Q * 1000, 0, Double.NaN)
    End Sub

    ''' <summary>
    ''' Graphs one node quantity over the timestep's nodes, those from KLB to KRB taken from the
    ''' selected iteration as in CopyDataToClipboard, and shades the selected cell. A NaN maximum
    ''' is taken from the values.
    ''' </summary>
    Private Function DrawIterationGraph(ByVal region As Rectangle, ByVal yTitle As String, ByVal value As Func(Of Node, Double), _
                                        ByVal minY As Double, ByVal maxY As Double, Optional ByVal value2 As Func(Of Node, Double) = Nothing) As XYGraph
        ' Columns: distance, the plotted value, and the bottom elevation only when value2 is
        ' given.
        Dim graphTable As New DataTable
        graphTable.Columns.Add("Distance (m)", GetType(Double))
        graphTable.Columns.Add(yTitle, GetType(Double))
        If value2 IsNot Nothing Then graphTable.Columns.Add("Bottom (mm)", GetType(Double))
        ' The data maximum starts at minY, so it never falls below the lower limit.
        Dim maxValue As Double = minY
        ' Every timestep node gets a row; nodes from KLB to KRB are replaced by the iteration's
        ' node at the offset from KLB. E.g. with KLB 3 and KRB 7, timestep node 5 uses iteration
        ' node 2, while nodes 0 to 2 and 8 onward keep the timestep's values.
        For timestepNode As Integer = 0 To mTimestep.Nodes.Count - 1
            Dim graphNode As Node = mTimestep.Nodes(timestepNode)
            If (mSelectedIteration.KLB <= timestepNode) And (timestepNode <= mSelectedIteration.KRB) Then
                graphNode = mSelectedIteration.Nodes(timestepNode - mSelectedIteration.KLB)
            End If
            Dim row As DataRow = graphTable.NewRow
            row(0) = graphNode.X
            row(1) = value(graphNode)
            If value2 IsNot Nothing Then row(2) = value2(graphNode)
            maxValue = Math.Max(maxValue, CDbl(row(1)))
            graphTable.Rows.Add(row)
        Next
        ' A NaN or too small maximum is replaced by the data maximum, and if that still does not
        ' exceed minY the range becomes one unit; e.g. all-zero depths with minY 0 give a 0 to 1
        ' axis.
        If Double.IsNaN(maxY) Or Not (minY < maxY) Then maxY = maxValue
        If Not (minY < maxY) Then maxY = minY + 1

        Dim graph As New XYGraph(mCanvas, region)
        graph.GraphTable = graphTable
        ' The x range runs from 0 to the length from Plat, whatever part of it the stream covers.
        graph.Window = New RectangleF(0, CSng(minY), CSng(mTimestep.Plat.Length), CSng(maxY - minY))
        graph.Title = yTitle
        graph.ShowXAxisLabel = True
        graph.ShowYAxisLabel = True
        ' The selected cell is shaded light gray from its left to its right node over the full y
        ' range.
        If mSelectedCell IsNot Nothing Then
            Dim selected As New XYGraph.Cell
            selected.Frame = New RectangleF(CSng(mSelectedCell.L.X), CSng(minY), CSng(mSelectedCell.R.X - mSelectedCell.L.X), CSng(maxY - minY))
            selected.FillFrame = True
            selected.FillColor = Color.LightGray
            graph.Cells = New List(Of XYGraph.Cell)
            graph.Cells.Add(selected)
        End If
        graph.ScaleGraph()
        ' Margins come from the width of a sample E-format label: the full width on the left and
        ' half of it on the right.
        Dim size As SizeF = mGraphics.MeasureString("0.00E+00", mFont)
        graph.LeftMargin = CInt(size.Width)
        graph.RightMargin = CInt(size.Width / 2)
        graph.DrawGraph()
        Return graph
    End Function

    ''' <summary>
    ''' Finds the cell under the mouse in the first graph and shows its tooltip when tooltips are on.
    ''' </summary>
    Private Sub GraphicsFrame_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Only the x coordinate of the mapped point is tested, and the first cell whose left and
        ' right node distances enclose it is taken, so a point on a shared boundary picks the
        ' earlier cell.
        mMousePoint = e.Location
        mMouseCell = Nothing
        If (mFirstGraph IsNot Nothing) AndAlso (mFirstGraph.Viewport IsNot Nothing) AndAlso (mSelectedIteration IsNot Nothing) Then
            Dim worldPoint As PointF = mFirstGraph.Viewport.BitmapToWorld(mMousePoint)
            For Each iterationCell As Cell In mSelectedIteration.Cells
                If (iterationCell.L.X <= worldPoint.X) And (worldPoint.X <= iterationCell.R.X) Then
                    mMouseCell = iterationCell
                    Exit For
                End If
            Next
        End If
        Dim tip As String = String.Empty
        If mShowTooltips And (mMouseCell IsNot Nothing) Then tip = mMouseCell.Tooltip
        ' Setting the same text again would restart the tooltip's delay on every move.
        If ToolTip.GetToolTip(GraphicsFrame) <> tip Then ToolTip.SetToolTip(GraphicsFrame, tip)
    End Sub

    ''' <summary>
    ''' A right click opens the context menu.
    ''' </summary>
    Private Sub GraphicsFrame_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Select Case e.Button
            Case MouseButtons.Right
                ViewerContextMenu.Show(GraphicsFrame, e.Location)
        End Select
    End Sub

    '   copies stream's profile values to clipboard
    Private Sub CopyDataToClipboard()
        ' Builds tab-separated, LF-ended text with a title line, a header and one row per timestep
        ' node: distance, flow elevation or depth in mm as chosen for the graph, flow rate in l/s
        ' and infiltration in mm.
        mClipboardText = "Stream Profiles" & vbLf
        mClipboardText &= "Distance (m)" & vbTab
        If mFlowGraphType = FlowGraphTypes.ByElevation Then
            mClipboardText &= "Flow Elevation (mm)" & vbTab
        Else
            mClipboardText &= "Flow Depth (mm)" & vbTab
        End If
        mClipboardText &= "Flow Rate (l/s)" & vbTab
        mClipboardText &= "Infiltration (mm)" & vbLf

        Dim iterations As Integer
        ' Picks the iteration by the same rule as the Iteration setter: an in-range index selects
        ' that stored iteration, any other value the stream itself.
        Dim streamIterationToGraph As Stream = mStream
        iterations = 0
        If mStream.Iterations IsNot Nothing Then
            iterations = mStream.Iterations.Count()
        End If
        If 0 <= mIteration And mIteration < iterations Then
            streamIterationToGraph = mStream.Iterations(mIteration)
        End If

        For timestepNode As Integer = 0 To mTimestep.Nodes.Count - 1
            Dim timestepsNode As Node = mTimestep.Nodes(timestepNode)
            ' Nodes from KLB to KRB come from the chosen iteration at the offset from KLB, the
            ' rest from the timestep, as in DrawIterationGraph.
            If (streamIterationToGraph.KLB <= timestepNode) And (timestepNode <= streamIterationToGraph.KRB) Then
                Dim iterationNode As Integer = CType(timestepNode - streamIterationToGraph.KLB, Integer)
                Dim streamsNode As Node = streamIterationToGraph.Nodes(iterationNode)
                ' CStr formats with the current culture, so the decimal separator follows the
                ' system settings.
                mClipboardText &= CStr(streamsNode.X) & vbTab
                If mFlowGraphType = FlowGraphTypes.ByElevation Then
                    mClipboardText &= CStr(streamsNode.H * 1000) & vbTab
                Else
                    mClipboardText &= CStr(streamsNode.Y * 1000) & vbTab
                End If
                mClipboardText &= CStr(streamsNode.Q * 1000) & vbTab
                mClipboardText &= CStr(streamsNode.Z * 1000) & vbLf
            Else
                mClipboardText &= CStr(timestepsNode.X) & vbTab
                If mFlowGraphType = FlowGraphTypes.ByElevation Then
                    mClipboardText &= CStr(timestepsNode.H * 1000) & vbTab
                Else
                    mClipboardText &= CStr(timestepsNode.Y * 1000) & vbTab
                End If
                mClipboardText &= CStr(timestepsNode.Q * 1000) & vbTab
                mClipboardText &= CStr(timestepsNode.Z * 1000) & vbLf
            End If
        Next
        ' Passing True keeps the text on the clipboard after the application exits.
        Clipboard.SetDataObject(mClipboardText, True)
    End Sub

    Private Sub StreamViewer_LoadTooltips(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UpdateShowTooltips()
    End Sub

    ''' <summary>
    ''' Window resizes and splitter moves both re-lay out the controls and redraw.
    ''' </summary>
    Private Sub MyBase_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ResizeView()
    End Sub

    Private Sub SplitContainer_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SplitContainer.SplitterMoved
        ResizeView()
    End Sub


    Private Sub ResizeView()
        ' The grid and the graph frame fill their split panels from their current top edges, less
        ' fixed pixel margins; the frame also leaves room for IterationsGroup beside it.
        Me.StreamGridView.Width = Me.SplitContainer.Panel1.Width - 20
        Me.StreamGridView.Height = Me.SplitContainer.Panel1.Height - StreamGridView.Location.Y - 8
        Me.GraphicsFrame.Width = Me.SplitContainer.Panel2.Width - IterationsGroup.Width - 30
        Me.GraphicsFrame.Height = Me.SplitContainer.Panel2.Height - GraphicsFrame.Location.Y - 8
        ' Redraws because GraphIteration sizes its bitmap from the frame.
        Call GraphIteration()
    End Sub

    Private Sub ToolTipsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolTipsButton.Click
        ' The caption decides the new state, so it must stay exactly as UpdateShowTooltips writes
        ' it.
        If ToolTipsButton.Text = "Show Tooltips" Then
            mShowTooltips = True
        Else
            mShowTooltips = False
        End If
        UpdateShowTooltips()
    End Sub

    Private Sub IterationControl_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IterationControl.ValueChanged
        ' Runs the Iteration setter, which clamps the value and refreshes the form, then passes
        ' the newly selected cell to an open CellViewer.
        Iteration = Convert.ToInt32(IterationControl.Value)
        If mCellViewer IsNot Nothing Then mCellViewer.SelectedCell = mSelectedCell
    End Sub

    ''' <summary>
    ''' CheckedChanged fires for the button being unchecked as well, so only the newly checked
    ''' button changes the graph type.
    ''' </summary>
    Private Sub GraphInfiltrationZ_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GraphInfiltrationZ.CheckedChanged
        If GraphInfiltrationZ.Checked Then SecondGraphType = SecondGraphTypes.GraphInfiltrationZ
    End Sub

    Private Sub GraphInfiltrationZwp_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GraphInfiltrationZwp.CheckedChanged
        If GraphInfiltrationZwp.Checked Then SecondGraphType = SecondGraphTypes.GraphInfiltrationZwp
    End Sub

    Private Sub GraphFlowRates_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GraphFlowRates.CheckedChanged
        If GraphFlowRates.Checked Then SecondGraphType = SecondGraphTypes.GraphFlowRates
    End Sub

    Private Sub GraphVelocity_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GraphVelocity.CheckedChanged
        If GraphVelocity.Checked Then SecondGraphType = SecondGraphTypes.GraphVelocity
    End Sub

    Private Sub ByDepth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ByDepth.CheckedChanged
        If ByDepth.Checked Then FlowGraphType = FlowGraphTypes.ByDepth
    End Sub

    Private Sub ByElevation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ByElevation.CheckedChanged
        If ByElevation.Checked Then FlowGraphType = FlowGraphTypes.ByElevation
    End Sub

    Private Sub NextStreamButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextStreamButton.Click
        ShowNextStream()
    End Sub

    Private Sub PrevStreamButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevStreamButton.Click
        ShowPrevStream()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Ctrl+F and Ctrl+B step forward and back through streams; the key still goes to the base
        ' handler and its result is returned, so the key is not marked as handled here.
        Select Case keyData
            Case Keys.Control Or Keys.F
                ShowNextStream()
            Case Keys.Control Or Keys.B
                ShowPrevStream()
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub CopyGraphDataContextItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyGraphDataContextItem.Click
        CopyDataToClipboard()
    End Sub

    Private Sub ExportCellFValuesContextItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportCellFValuesContextItem.Click
        ' Passes the selected iteration, which is the stream itself when the Iteration setter fell
        ' back to it.
        Stream.ExportFsToFile(mSelectedIteration)
    End Sub

    Private Sub CopyCellFValuesContextItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyCellFValuesContextItem.Click
        Stream.CopyFsToClipboard(mSelectedIteration)
    End Sub
End Class
