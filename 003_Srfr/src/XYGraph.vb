' Draws a two-dimensional line graph onto a caller-supplied bitmap. Curve data comes from columns
' of a DataTable, with optional filled or outlined cells, horizontal marker lines and a second
' curve table. The constructor binds a Graphics object to the canvas. ScaleGraph must run before
' DrawGraph: it sets the point count, tick sizes, margins and the Viewport, which DrawGraph's
' axis, cell and curve steps all draw through. Region and the axis pixel arithmetic count Region.Y
' upward from the canvas bottom, so each step converts it to top-down canvas pixels itself.
Imports Srfr.Utilities

Partial Public Class XYGraph

    ''' <summary>
    ''' One rectangle painted behind the curves by DrawCells. Frame goes unchanged to the viewport's
    ''' fill and outline calls. The two Boolean flags choose independently whether to fill with
    ''' FillColor, outline with LineColor at LineWidth, do both, or do neither.
    ''' </summary>
    Public Structure Cell

        Public Frame As RectangleF
        Public FillFrame As Boolean
        Public FillColor As Color
        Public DrawFrame As Boolean
        Public LineColor As Color
        Public LineWidth As Single

    End Structure

    ''' <summary>
    ''' mNoPts is assigned only in ScaleGraph, from the GraphTable row count. DrawGraph returns
    ''' without drawing while it is zero, so ScaleGraph has to be called at least once beforehand.
    ''' </summary>
    Protected mMousePoint As Point
    Protected mNoPts As Integer

    ''' <summary>
    ''' Created by the constructor from the canvas. Titles, axis ticks and labels are drawn with it
    ''' directly in canvas pixels, while cells and curves go through mViewport.
    ''' </summary>
    Protected mGraphics As Graphics
    Protected mViewportRect As Rectangle
    Protected PenBlack1 As New Pen(Color.Black, 1)
    Protected PenBlack2 As New Pen(Color.Black, 2)
    Protected PenDarkGray1 As New Pen(Color.DarkGray, 1)
    Protected PenDarkGray2 As New Pen(Color.DarkGray, 2)
    Protected PenDarkBlue1 As New Pen(Color.DarkBlue, 1)
    Protected PenDarkBlue2 As New Pen(Color.DarkBlue, 2)
    Protected BrushBlack As Brush = New SolidBrush(Color.Black)
    Protected BrushWhite As Brush = New SolidBrush(Color.White)
    Protected BrushDarkGray As Brush = New SolidBrush(Color.DarkGray)
    Protected BrushLightGray As Brush = New SolidBrush(Color.LightGray)
    Protected BrushStreamBlue As Brush = New SolidBrush(Color.CornflowerBlue)
    Protected Vertical As New StringFormat(StringFormatFlags.DirectionVertical)
    Protected mRangeX As Double
    Protected mRangeY As Double
    ''' <summary>
    ''' Major and minor tick spacings in data units. They are filled by Scale125 from the X and Y
    ''' ranges in ScaleGraph and stepped over by DrawXAxis and DrawYAxis.
    ''' </summary>
    Protected mMajorTickX As Double
    Protected mMinorTickX As Double
    Protected mMajorTickY As Double
    Protected mMinorTickY As Double
    Protected mFontName As String = "Microsoft Sans Serif"
    Protected mFontSize As Single = 10
    Protected mFont As New Font(mFontName, mFontSize)
    Protected mBold As New Font(mFont, FontStyle.Bold)
    Protected mCourier As New Font("Courier New", mFontSize)

    Protected mTitle As String
    Protected mXAxis As String = "X (m)"
    ''' <summary>
    ''' When false, the axes get ticks only. When true, each axis shows either its numeric tick
    ''' labels or, if a Min or Max label string is set, those fixed strings instead.
    ''' </summary>
    Protected mShowXAxisLabel As Boolean = False
    Protected mXAxisLabel As String
    Protected mXAxisLabelMin As String
    Protected mXAxisLabelMax As String
    Protected mYAxis As String = "Y (mm)"
    Protected mShowYAxisLabel As Boolean = False
    Protected mYAxisLabelMin As String
    Protected mYAxisLabelMax As String
    Protected mCells As List(Of Cell)

    Protected mGraphTable As DataTable
    Protected mCurveTable2 As DataTable
    Protected mMinX As Double
    Protected mMaxX As Double
    Protected mMinY As Double
    Protected mMaxY As Double
    ''' <summary>
    ''' True places MinY at the bottom of the plot and MaxY at the top. False mirrors that, so MinY
    ''' is at the top edge. Set only by the constructor.
    ''' </summary>
    Protected mPosUp As Boolean
    Protected mCanvas As Bitmap
    Protected mRegion As Rectangle
    Protected mWindow As RectangleF
    Protected mCurvePen As Pen = BlackPen1()
    Protected mViewport As Viewport
    Protected mLeftMargin As Integer
    Protected mRightMargin As Integer
    Protected mTopMargin As Integer
    ''' <summary>
    ''' Top and bottom margins are recomputed from the font height on every ScaleGraph call. Left
    ''' and right margins start at zero and only change through their properties.
    ''' </summary>
    Protected mBottomMargin As Integer

    Public Property FontName() As String
        Get
            Return mFontName
        End Get
        Set(ByVal Value As String)
            mFontName = Value
            ' All three fonts are rebuilt from the new family and the current size, so labels,
            ' title and fixed-width text stay the same size. The Courier New family does not
            ' change.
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
            ' A new size rebuilds the same three fonts as FontName. The margins follow it only at
            ' the next ScaleGraph call.
            mFont = New Font(mFontName, mFontSize)
            mBold = New Font(mFont, FontStyle.Bold)
            mCourier = New Font("Courier New", mFontSize)
        End Set
    End Property

    Public ReadOnly Property Font() As Font
        Get
            Return mFont
        End Get
    End Property

    Public Property Title() As String
        Get
            Return mTitle
        End Get
        Set(ByVal Value As String)
            mTitle = Value
        End Set
    End Property

    Public Property XAxis() As String
        Get
            Return mXAxis
        End Get
        Set(ByVal Value As String)
            mXAxis = Value
        End Set
    End Property

    Public Property ShowXAxisLabel() As Boolean
        Get
            Return mShowXAxisLabel
        End Get
        Set(ByVal Value As Boolean)
            mShowXAxisLabel = Value
        End Set
    End Property

    Public Property XAxisLabel() As String
        Get
            Return mXAxisLabel
        End Get
        Set(ByVal Value As String)
            mXAxisLabel = Value
        End Set
    End Property

    Public Property XAxisLabelMin() As String
        Get
            Return mXAxisLabelMin
        End Get
        Set(ByVal Value As String)
            mXAxisLabelMin = Value
        End Set
    End Property

    Public Property XAxisLabelMax() As String
        Get
            Return mXAxisLabelMax
        End Get
        Set(ByVal Value As String)
            mXAxisLabelMax = Value
        End Set
    End Property

    Public Property YAxis() As String
        Get
            Return mYAxis
        End Get
        Set(ByVal Value As String)
            mYAxis = Value
        End Set
    End Property

    Public Property ShowYAxisLabel() As Boolean
        Get
            Return mShowYAxisLabel
        End Get
        Set(ByVal Value As Boolean)
            mShowYAxisLabel = Value
        End Set
    End Property

    Public Property YAxisLabelMin() As String
        Get
            Return mYAxisLabelMin
        End Get
        Set(ByVal Value As String)
            mYAxisLabelMin = Value
        End Set
    End Property

    Public Property YAxisLabelMax() As String
        Get
            Return mYAxisLabelMax
        End Get
        Set(ByVal Value As String)
            mYAxisLabelMax = Value
        End Set
    End Property

    Public Property Cells() As List(Of Cell)
        Get
            Return mCells
        End Get
        Set(ByVal Value As List(Of Cell))
            mCells = Value
        End Set
    End Property

    Public Property GraphTable() As DataTable
        Get
            Return mGraphTable
        End Get
        Set(ByVal Value As DataTable)
            mGraphTable = Value
        End Set
    End Property

    Public Property CurveTable2() As DataTable
        Get
            Return mCurveTable2
        End Get
        Set(ByVal Value As DataTable)
            mCurveTable2 = Value
        End Set
    End Property

    Public Property MinX() As Double
        Get
            Return mMinX
        End Get
        Set(ByVal Value As Double)
            mMinX = Value
        End Set

    End Property

    Public Property MaxX() As Double
        Get
            Return mMaxX
        End Get
        Set(ByVal Value As Double)
            mMaxX = Value
        End Set
    End Property

    Public Property MinY() As Double
        Get
            Return mMinY
        End Get
        Set(ByVal Value As Double)
            mMinY = Value
        End Set
    End Property

    Public Property MaxY() As Double
        Get
            Return mMaxY
        End Get
        Set(ByVal Value As Double)
            mMaxY = Value
        End Set
    End Property

    Public ReadOnly Property PosUp() As Boolean
        Get
            Return mPosUp
        End Get
    End Property

    Public Property Canvas() As Bitmap
        Get
            Return mCanvas
        End Get
        Set(ByVal Value As Bitmap)
            mCanvas = Value
        End Set
    End Property

    Public Property Region() As Rectangle
        Get
            Return mRegion
        End Get
        Set(ByVal Value As Rectangle)
            mRegion = Value
        End Set
    End Property

    Public Property Window() As RectangleF
        Get
            Return mWindow
        End Get
        Set(ByVal Value As RectangleF)
            ' Setting the window also sets all four axis limits. Width and height become ranges
            ' from X and Y. For example, (2, -1, 8, 3) gives MinX 2, MaxX 10, MinY -1, MaxY 2.
            mWindow = Value
            mMinX = mWindow.X
            mMaxX = mMinX + mWindow.Width
            mMinY = mWindow.Y
            mMaxY = mWindow.Y + mWindow.Height
        End Set
    End Property

    Public Property CurvePen() As Pen
        Get
            Return mCurvePen
        End Get
        Set(ByVal Value As Pen)
            mCurvePen = Value
        End Set
    End Property

    Public ReadOnly Property Viewport() As Viewport
        Get
            Return mViewport
        End Get
    End Property

    Public Property LeftMargin() As Integer
        Get
            Return mLeftMargin
        End Get
        Set(ByVal Value As Integer)
            mLeftMargin = Value
        End Set
    End Property

    Public Property RightMargin() As Integer
        Get
            Return mRightMargin
        End Get
        Set(ByVal Value As Integer)
            mRightMargin = Value
        End Set
    End Property

    Public Sub New(ByVal Canvas As Bitmap, ByVal Region As Rectangle, _
                   Optional ByVal PosUp As Boolean = True, _
                   Optional ByVal PreClear As Boolean = False)

        ' The canvas and region are stored as given. Later drawing writes straight onto this
        ' bitmap.
        Me.mCanvas = Canvas
        Me.mRegion = Region
        mPosUp = PosUp

        mGraphics = Graphics.FromImage(CType(mCanvas, Image))
        If PreClear Then
            ' The clear covers the whole canvas, not just Region, so anything else already drawn
            ' on the bitmap is erased too.
            mGraphics.FillRectangle(BrushWhite, 0, 0, mCanvas.Width, mCanvas.Height)
        End If

    End Sub

    Protected Overridable Sub DrawTitle(ByVal title As String)
        ' A Nothing or empty title draws nothing. Otherwise the bold text's top-left corner sits
        ' at the region's left margin and at the region's top edge, converted to top-down canvas
        ' pixels.
        If Not title Is Nothing Then
            If title = String.Empty Then Exit Sub
            Dim Size As SizeF = mGraphics.MeasureString(title, mBold)
            mGraphics.DrawString(title, mBold, BlackSolidBrush(), mRegion.X + mLeftMargin, mCanvas.Height - mRegion.Y - mRegion.Height)
        End If
    End Sub

    ''' <summary>
    ''' Without a format, the decimals grow as the magnitude shrinks. For example, 0.0005 gives
    ''' "5.00E-04", 0.005 gives "0.005", 0.05 gives "0.05", 12.34 gives "12.3", and zero is always
    ''' "0.0". A non-empty form is passed straight to Format.
    ''' </summary>
    Protected Function LabelString(ByVal val As Double, Optional ByVal form As String = "") As String

        Dim str As String = String.Empty
        If form = "" Then
            If val = 0 Then
                str = "0.0"
            ElseIf Math.Abs(val) < 0.001 Then
                str = Format(val, "0.00E+00")
            ElseIf Math.Abs(val) < 0.01 Then
                str = Format(val, "0.000")
            ElseIf Math.Abs(val) < 0.1 Then
                str = Format(val, "0.00")
            Else
                str = Format(val, "0.0")
            End If
        Else
            str = Format(val, form)
        End If
        Return str

    End Function

    Protected Overridable Sub DrawXAxis()

        Dim y0 As Integer = mCanvas.Height - mRegion.Y - mRegion.Height + (mTopMargin)
        Dim minX As Integer = mRegion.X + mLeftMargin
        Dim maxX As Integer = mRegion.X + mRegion.Width - mRightMargin
        ' y is the horizontal axis line in canvas pixels: bottom margin above the region's bottom
        ' edge, which sits Region.Y up from the canvas bottom.
        Dim y As Integer = mCanvas.Height - mRegion.Y - mBottomMargin
        Dim x As Double = 0
        ' With a positive MinX, stepping starts at the first major-tick multiple at or above it;
        ' for example, MinX 3.2 with a tick of 1 starts at 4. Otherwise stepping starts at 0, so
        ' nothing is produced to the left of zero.
        If 0 < mMinX Then
            x = mMajorTickX
            Do While x < mMinX
                x = x + mMajorTickX
            Loop
        End If

        ' Stopping at Double.MaxValue keeps an unset or unbounded MaxX from looping without end.
        Do While x <= mMaxX And mMaxX < Double.MaxValue
            ' Linear map from data to pixels across the plot width. For example, plot pixels 50 to
            ' 450, limits 0 to 10 and x 2.5 give 50 + CInt(40 * 2.5) = 150.
            Dim xPix As Integer = minX + CInt((maxX - minX) / (mMaxX - mMinX) * (x - mMinX))
            Dim yPix As Integer = y
            ' Ticks within about one percent of either limit are skipped so they do not sit on the
            ' frame edge. With limits 0 and 10, the ticks at 0 and 10 are dropped, but their
            ' labels are still drawn.
            If mMinX * 1.01 < x And x < mMaxX * 0.99 Then
                mGraphics.DrawLine(Utilities.BlackPen2, xPix, yPix - 5, xPix, yPix + 5)
            End If

            If mShowXAxisLabel Then
                ' The fixed Min and Max strings replace every numeric label. They sit at the
                ' plot's left and right ends and are drawn once per major tick, at the same spot
                ' each time.
                If mXAxisLabelMin Is Nothing = False Or mXAxisLabelMax Is Nothing = False Then
                    Dim Size As SizeF

                    If mXAxisLabelMin Is Nothing = False Then
                        Size = mGraphics.MeasureString(mXAxisLabelMin, mFont)
                        mGraphics.DrawString(mXAxisLabelMin, mFont, Utilities.BlackSolidBrush(), minX, y + 3)
                    End If

                    If mXAxisLabelMax Is Nothing = False Then
                        Size = mGraphics.MeasureString(mXAxisLabelMax, mFont)
                        mGraphics.DrawString(mXAxisLabelMax, mFont, Utilities.BlackSolidBrush(), maxX - Size.Width / 2, y + 3)
                    End If

                Else
                    Dim xlabel As String = LabelString(x, "")
                    Dim Size As SizeF = mGraphics.MeasureString(xlabel, mFont)
                    ' Numeric labels are centred under their tick, 5 pixels below the axis line.
                    mGraphics.DrawString(xlabel, mFont, Utilities.BlackSolidBrush(), xPix - Size.Width / 2, yPix + 5)
                End If
            End If

            x = x + mMajorTickX
        Loop

        If Not mXAxisLabel Is Nothing Then
            Dim Size As SizeF = mGraphics.MeasureString(mXAxisLabel, mFont)
            ' The axis caption is centred between the plot ends on the same row as the fixed Min
            ' and Max labels.
            mGraphics.DrawString(mXAxisLabel, mFont, Utilities.BlackSolidBrush(), CInt((minX + maxX) / 2 - Size.Width / 2), y + 3)
        End If

        ' Minor ticks repeat the major-tick stepping with the minor spacing. They are 3-pixel
        ' marks hanging below the axis line, drawn with the thinner pen.
        x = 0
        If 0 < mMinX Then
            x = mMinorTickX
            Do While x < mMinX
                x = x + mMinorTickX
            Loop
        End If
        Do While x <= mMaxX And mMaxX < Double.MaxValue
            Dim xPix As Integer = minX + CInt((maxX - minX) / (mMaxX - mMinX) * (x - mMinX))
            Dim yPix As Integer = y
            If mMinX * 1.01 < x And x < mMaxX * 0.99 Then
                mGraphics.DrawLine(Utilities.BlackPen1, xPix, yPix, xPix, yPix + 3)
            End If
            x = x + mMinorTickX
        Loop

    End Sub

    Protected Overridable Sub DrawYAxis()

        ' y0 is the plot's top edge and y its bottom edge, both in top-down canvas pixels. Their
        ' difference is the plot height used for scaling.
        Dim y0 As Integer = mCanvas.Height - mRegion.Y - mRegion.Height + (mTopMargin)
        Dim minX As Integer = mRegion.X + mLeftMargin
        Dim y As Integer = mCanvas.Height - mRegion.Y - mBottomMargin
        Dim yVal As Double = 0
        ' For a negative MinY, stepping moves down from zero to the first multiple at or below
        ' MinY. For example, MinY -2.5 with tick 1 starts at -3. For a positive MinY it moves up
        ' to the first multiple at or above it; otherwise it starts at 0.
        If mMinY < 0 Then
            yVal = -mMajorTickY
            Do While yVal > mMinY
                yVal = yVal - mMajorTickY
            Loop
        ElseIf 0 < mMinY Then
            yVal = mMajorTickY
            Do While yVal < mMinY
                yVal = yVal + mMajorTickY
            Loop
        End If

        Do While yVal <= mMaxY And mMaxY < Double.MaxValue
            Dim xPix As Integer = minX
            Dim yPix As Integer
            If mPosUp = True Then
                ' PosUp measures up from the bottom edge. For example, y 400, y0 40, limits 0 to
                ' 10 and value 5 give 400 - CInt(36 * 5) = 220. The other branch measures the same
                ' distance down from the top edge instead.
                yPix = y - CInt(((y - y0)) / (mMaxY - mMinY) * (yVal - mMinY))
            Else
                yPix = y0 + CInt(((y - y0)) / (mMaxY - mMinY) * (yVal - mMinY))
            End If

            If mMinY * 1.01 < yVal And yVal < mMaxY * 0.99 Then
                mGraphics.DrawLine(Utilities.BlackPen2, xPix - 5, yPix, xPix + 5, yPix)
            End If

            If mShowYAxisLabel Then
                If mYAxisLabelMin Is Nothing = False Or mYAxisLabelMax Is Nothing = False Then

                    If mYAxisLabelMin Is Nothing = False Then
                        Dim Size As SizeF = mGraphics.MeasureString(mYAxisLabelMin, mFont)
                        ' The Min string goes beside the edge holding MinY: the bottom when PosUp,
                        ' the top otherwise. The Max string below mirrors this. Both are
                        ' right-aligned against the axis.
                        If mPosUp = True Then
                            mGraphics.DrawString(mYAxisLabelMin, mFont, Utilities.BlackSolidBrush(), minX - Size.Width, y - Size.Height / 2)
                        Else
                            mGraphics.DrawString(mYAxisLabelMin, mFont, Utilities.BlackSolidBrush(), minX - Size.Width, y0 - Size.Height / 2)
                        End If

                        ' else draw zero if crossing zero
                    ElseIf mMinY < 0 And 0 < mMaxY And yVal = 0 Then
                        Dim Size As SizeF = mGraphics.MeasureString("0.0", mFont)
                        mGraphics.DrawString("0.0", mFont, Utilities.BlackSolidBrush(), xPix - Size.Width, yPix - Size.Height / 2)
                    End If

                    If mYAxisLabelMax Is Nothing = False Then
                        Dim Size As SizeF = mGraphics.MeasureString(mYAxisLabelMax, mFont)
                        If mPosUp = True Then
                            mGraphics.DrawString(mYAxisLabelMax, mFont, Utilities.BlackSolidBrush(), minX - Size.Width, y0 - Size.Height / 2)
                        Else
                            mGraphics.DrawString(mYAxisLabelMax, mFont, Utilities.BlackSolidBrush(), minX - Size.Width, y - Size.Height / 2)
                        End If
                    End If

                Else
                    Dim ylabel As String = LabelString(yVal, "")
                    ' Spans under 2 units use two decimals so adjacent labels differ. For example,
                    ' 0.5 in a 0 to 1.5 range reads "0.50", not "0.5".
                    If mMaxY - mMinY < 2 Then ylabel = LabelString(yVal, "0.00")
                    Dim Size As SizeF = mGraphics.MeasureString(ylabel, mFont)
                    mGraphics.DrawString(ylabel, mFont, Utilities.BlackSolidBrush(), xPix - Size.Width, yPix - Size.Height / 2)
                End If
            End If

            yVal = yVal + mMajorTickY
        Loop

        ' Minor ticks use the same start rules with the minor spacing. They are 3-pixel marks
        ' drawn only to the left of the axis line.
        yVal = 0
        If mMinY < 0 Then
            yVal = -mMinorTickY
            Do While yVal > mMinY
                yVal = yVal - mMinorTickY
            Loop
        ElseIf 0 < mMinY Then
            yVal = mMinorTickY
            Do While yVal < mMinY
                yVal = yVal + mMinorTickY
            Loop
        End If
        Do While yVal <= mMaxY And mMaxY < Double.MaxValue
            Dim xPix As Integer = minX
            Dim yPix As Integer
            If mPosUp = True Then
                yPix = y - CInt(((y - y0)) / (mMaxY - mMinY) * (yVal - mMinY))
            Else
                yPix = y0 + CInt(((y - y0)) / (mMaxY - mMinY) * (yVal - mMinY))
            End If
            If mMinY * 1.01 < yVal And yVal < mMaxY * 0.99 Then
                mGraphics.DrawLine(Utilities.BlackPen1, xPix - 3, yPix, xPix, yPix)
            End If
            yVal = yVal + mMinorTickY
        Loop

    End Sub

    Protected Overridable Sub DrawCells()

        ' Draw Cells
        If mCells Is Nothing = False Then
            ' Cells are painted in list order, so later cells cover earlier ones. A Nothing list
            ' draws nothing.
            For Each Cell As Cell In mCells

                ' Fill
                If Cell.FillFrame = True Then
                    ' The fill comes before the outline so the border stays visible over it. Each
                    ' brush and pen is disposed as soon as its cell is done.
                    Using FillBrush As New SolidBrush(Cell.FillColor)
                        mViewport.FillRectangle(FillBrush, Cell.Frame)
                    End Using
                End If
                ' Outline
                If Cell.DrawFrame = True Then
                    Using LinePen As New Pen(Cell.LineColor, Cell.LineWidth)
                        mViewport.DrawRectangle(LinePen, Cell.Frame)
                    End Using
                End If

            Next
        End If

    End Sub

    Protected Overridable Sub DrawCurves()

        Dim col As Integer = 0
        ' Column 0 is never drawn as a curve. Each later column is passed with the table to the
        ' viewport's DrawCurve.
        Dim n As Integer = mGraphTable.Columns.Count
        Dim colExProp As Object
        Dim HighlightCol As Integer
        Dim CurvePen2 As Pen
        Dim CurveColor As Color

        ' Look for Curve to plot in blue highlight from GraphTable ExtendedProperties
        ' Default value is column 1
        If mGraphTable.ExtendedProperties.Contains("Curve") Then
            colExProp = mGraphTable.ExtendedProperties("Curve")
            HighlightCol = 1
            If Not colExProp Is Nothing AndAlso colExProp.GetType Is GetType(Integer) Then
                HighlightCol = CInt(colExProp)
            End If

            ' Set Color
            CurvePen2 = BluePen2()
            If mGraphTable.ExtendedProperties.Contains("Color") Then
                colExProp = mGraphTable.ExtendedProperties("Color")
                If Not colExProp Is Nothing AndAlso _
                   colExProp.GetType Is GetType(Color) Then
                    CurveColor = CType(colExProp, Color)
                    CurvePen2 = New Pen(CurveColor, 2)
                End If
            End If

            ' Draw grey curves first
            For col = 1 To n - 1
                If col <> HighlightCol Then
                    mViewport.DrawCurve(mCurvePen, mGraphTable, col)
                End If
            Next

            ' Draw blue curves last so they are on top
            For col = 1 To n - 1
                If col = HighlightCol Then
                    mViewport.DrawCurve(CurvePen2, mGraphTable, col)
                End If
            Next
            CurvePen2.Dispose()
        Else
            For col = 1 To n - 1 - 0
                mViewport.DrawCurve(mCurvePen, mGraphTable, col)
            Next
        End If

        ' Draw Horizontal Lines from headers 
        For col = 1 To n - 1 - 0
            Dim Col1 As DataColumn = mGraphTable.Columns(col)
            Dim Label As String = Nothing
            If Col1.ExtendedProperties.Contains("HorzLineLabel") Then
                colExProp = Col1.ExtendedProperties("HorzLineLabel")
                If colExProp Is Nothing = False AndAlso _
                    colExProp.GetType Is GetType(String) Then
                    Label = colExProp
                End If
            End If
            If Col1.ExtendedProperties.Contains("HorzLine") Then
                colExProp = Col1.ExtendedProperties("HorzLine")
                If colExProp Is Nothing = False AndAlso _
                    colExProp.GetType Is GetType(Double) Then
                    Dim HorzLine As Double = colExProp
                    Dim PosUp As Boolean = True
                    If Col1.ExtendedProperties.Contains("PosDown") Then
                        HorzLine = -HorzLine
                        PosUp = False
                    End If
                    mViewport.DrawHorzLine(BlackPen2, HorzLine, Label, PosUp)
                End If
            End If
        Next

        ' The second table's columns, again from 1, are drawn last with CurvePen. They get no
        ' highlight and no marker lines.
        If mCurveTable2 Is Nothing = False Then
            n = mCurveTable2.Columns.Count
            For col = 1 To n - 1 - 0
                mViewport.DrawCurve(mCurvePen, mCurveTable2, col)
            Next
        End If

    End Sub

    Public Overridable Sub DrawGraph()

        ' A missing table, or a point count still zero because ScaleGraph has not run or the table
        ' is empty, draws nothing.
        If mGraphTable Is Nothing Or mNoPts = 0 Then Exit Sub
        Try
            ' Scaling comes first because the margins and viewport it sets are read by every later
            ' step. The frame is drawn last so it lies over cells and curves.
            ScaleGraph()

            DrawTitle(mTitle)

            DrawXAxis()

            DrawYAxis()

            DrawCells()

            DrawCurves()

            DrawZeroLine(PenBlack1)

            mViewport.DrawFrame(PenBlack1)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Prepares a drawing from GraphTable and the limits: the point count, 1-2-5 tick sizes, a
    ''' text line of margin above the plot and one below it for the X labels, and the viewport
    ''' mapping the limits onto Region inside the margins. A PosDown graph maps -MaxY to -MinY,
    ''' so its negative values hang down from the top of the plot.
    ''' </summary>
    Public Sub ScaleGraph()
        mNoPts = mGraphTable.Rows.Count
        mRangeX = mMaxX - mMinX
        mRangeY = mMaxY - mMinY
        Scale125(mRangeX, mMajorTickX, mMinorTickX)
        Scale125(mRangeY, mMajorTickY, mMinorTickY)
        ' The margins are one text line high, and the bottom one adds 5 pixels for ticks. For
        ' example, text 16 pixels tall in a 500 by 300 region with left margin 60 and right margin
        ' 10 gives a 430 by 263 viewport.
        mTopMargin = CInt(mGraphics.MeasureString("0", mFont).Height)
        mBottomMargin = mTopMargin + 5
        Dim worldRect As New RectangleF(mMinX, mMinY, mRangeX, mRangeY)
        If Not mPosUp Then worldRect.Y = -mMaxY
        ' The viewport's Y is Region.Y plus the bottom margin, matching the bottom-up convention
        ' the axis code uses for Region.
        Dim viewRect As New Rectangle(mRegion.X + mLeftMargin, mRegion.Y + mBottomMargin, _
            mRegion.Width - mLeftMargin - mRightMargin, mRegion.Height - mTopMargin - mBottomMargin)
        mViewport = New Viewport(mCanvas, worldRect, viewRect)
    End Sub

    Public Overridable Sub DrawZeroLine(ByVal pen As Pen)
        ' A dashed copy is made so the caller's pen keeps its style. The copy is disposed after
        ' the line is drawn.
        Using p As New Pen(pen.Color, pen.Width)
            p.DashStyle = Drawing2D.DashStyle.Dash
            DrawHorzLine(p, 0)
        End Using
    End Sub

    Public Overridable Sub DrawHorzLine(ByVal pen As Pen, ByVal Y As Double)
        ' The bounds are strict, so a line exactly at MinY or MaxY, or outside them, is not drawn.
        ' For example, limits 0 to 10 omit the zero line. The endpoints span the full X range in
        ' data units.
        If mMinY < Y And Y < mMaxY Then
            Dim p1 As New PointF(mMinX, Y)
            Dim p2 As New PointF(mMaxX, Y)
            mViewport.DrawLine(pen, p1, p2)
        End If
    End Sub

End Class
