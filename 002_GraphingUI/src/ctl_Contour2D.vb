#Region " Imports "

Imports System.Math
Imports DataStore
Imports System.Drawing

#End Region

Public Class ctl_Contour2D
    Inherits ctl_Canvas2D

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Sub New(ByVal contourParameter As ContourParameter, _
     ByVal parameterName As String, ByVal parameterIndex As Integer)
        MyBase.new()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        InitializeContour2D(contourParameter, _
         parameterName, parameterIndex)

    End Sub

#Region " Private Parameters "

    '"ctl_Contour2D" uses the following class parameters:

    '    mMinX, .. mMaxY                    - limits of data
    '    mRangeX, mRangeY                   - ranges of data
    '    mUnitsSystem                       - units the data are displayed in

    '    ContourTop, ContourHeight          - coordinates within image of contour plot
    '    ContourWidth, ContourMargin

#End Region

#Region " Canvas Coordinates - contour specific "

    ''' <summary>
    ''' Plot layout is in percent of the control size. The top is at 20 with the key and at 10
    ''' without it, and ContourHeight keeps the bottom at 89 either way. Horizontally, 11 + 78 also
    ''' ends at 89; a 500 px wide control gives plotLeft 55 and plotWidth 390.
    ''' </summary>
    Private ReadOnly Property ContourTop() As Integer
        Get
            If DisplayContourKey Then Return 20
            Return 10
        End Get
    End Property

    Private ReadOnly Property ContourHeight() As Integer
        Get
            Return 89 - ContourTop
        End Get
    End Property

    Private Const ContourMargin As Integer = 11
    Private Const ContourWidth As Integer = 78

#End Region

#Region " Contour 2D Properties "

#Region " Readonly Parameters "

    ' The ctl_Contour2D has the following Readonly properties:

    '    Dim ContourParameter                            - ContourParameter to draw
    '    Dim ParameterName                               - Name of the parameter to draw
    '    Dim ParameterIndex                              - Index of the parameter to draw

    '    Dim ContourGrid                                 - ContourGrid to contour

    '    Dim ContourRect                                 - Coordinates of the contour plot

#End Region

    Protected mContourParameter As ContourParameter
    Public ReadOnly Property ContourParameter() As ContourParameter
        Get
            Return mContourParameter
        End Get
    End Property

    Protected mParameterName As String
    Public ReadOnly Property ParameterName() As String
        Get
            Return mParameterName
        End Get
    End Property

    Protected mParameterIndex As Integer
    Public ReadOnly Property ParameterIndex() As Integer
        Get
            Return mParameterIndex
        End Get
    End Property

    Protected mContourGrid As ContourGrid
    Public ReadOnly Property ContourGrid() As ContourGrid
        Get
            Return mContourGrid
        End Get
    End Property

    Protected mContourRect As Drawing.Rectangle
    Public ReadOnly Property ContourRect() As Drawing.Rectangle
        Get
            Return mContourRect
        End Get
    End Property

    ' A Major and a Minor contour array to be overlayed on the contour plot
    Protected mMajorOverlayContours As ArrayList
    Public Property MajorOverlayContours() As ArrayList
        Get
            Return mMajorOverlayContours
        End Get
        Set(ByVal Value As ArrayList)
            mMajorOverlayContours = Value
        End Set
    End Property
    Protected mMinorOverlayContours As ArrayList
    Public Property MinorOverlayContours() As ArrayList
        Get
            Return mMinorOverlayContours
        End Get
        Set(ByVal Value As ArrayList)
            mMinorOverlayContours = Value
        End Set
    End Property

    ' An array of Colors to fill the contours.
    Protected mFillColors() As Color = _
         New Color() {Color.Red, Color.Pink, _
              Color.Orange, Color.PeachPuff, _
              Color.Yellow, Color.Blue, _
              Color.LightBlue, Color.Aqua, _
              Color.LightGreen, Color.Green}
    ''' <summary>
    ''' Reads wrap with Mod, so index 12 returns colour 2; a negative index leaves a negative
    ''' remainder and fails. Writes outside the array are ignored.
    ''' </summary>
    Default Public Property FillColorN(ByVal _number As Integer) As Color
        Get
            Return mFillColors(_number Mod mFillColors.Length)
        End Get
        Set(ByVal Value As Color)
            If 0 <= _number And _number < mFillColors.Length Then
                mFillColors(_number) = Value
            End If
        End Set
    End Property

#End Region

#Region " Image Control Properties "

    ' The ctl_Contour2D has the following Local properties that allow the 
    '  user to control the displayed output:

    '     DisplayTitle                           - true iff TItle is displayed
    '     Title                                  - contour plot Title

    '     DisplaySubtitles                       - true iff subtitles are displayed
    '     DisplayAxisLabels                      - true iff Axis labels are displayed

    '     DisplayMinorContours                   - true iff the minor contour lines are drawn
    '     DisplayContourKey                      - true if contour key is displayed to right of contours
    '     DisplayContourPoints                   - true if the data points are displayed
    '     DisplayContourLabels                   - true if the contour labels are displayed

#Region " Private Parameters "
    Protected mDisplayTitle As Boolean = True
    Protected mTitle As String = ""

    Protected mDisplaySubtitles As Boolean = True

    Protected mDisplayAxisLabels As Boolean = True

    Protected mDisplayMinorContours As Boolean = True
    Protected mDisplayContourKey As Boolean = True
    Protected mDisplayContourPoints As Boolean = True
    Protected mDisplayContourLabels As Boolean = True
#End Region

    Public Property DisplayTitle() As Boolean
        Get
            Return Me.mDisplayTitle
        End Get
        Set(ByVal Value As Boolean)
            Me.mDisplayTitle = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return mTitle
        End Get
        Set(ByVal Value As String)
            mTitle = Value
        End Set
    End Property

    Public Property DisplaySubtitles() As Boolean
        Get
            Return Me.mDisplaySubtitles
        End Get
        Set(ByVal Value As Boolean)
            Me.mDisplaySubtitles = Value
        End Set
    End Property

    Public Property DisplayAxisLabels() As Boolean
        Get
            Return Me.mDisplayAxisLabels
        End Get
        Set(ByVal Value As Boolean)
            Me.mDisplayAxisLabels = Value
        End Set
    End Property

    Public Property DisplayMinorContours() As Boolean
        Get
            Return Me.mDisplayMinorContours
        End Get
        Set(ByVal Value As Boolean)
            Me.mDisplayMinorContours = Value
        End Set
    End Property

    Public Property DisplayContourKey() As Boolean
        Get
            Return Me.mDisplayContourKey
        End Get
        Set(ByVal Value As Boolean)
            Me.mDisplayContourKey = Value
        End Set
    End Property

    Public Property DisplayContourPoints() As Boolean
        Get
            Return Me.mDisplayContourPoints
        End Get
        Set(ByVal Value As Boolean)
            Me.mDisplayContourPoints = Value
        End Set
    End Property

    Public Property DisplayContourLabels() As Boolean
        Get
            Return Me.mDisplayContourLabels
        End Get
        Set(ByVal Value As Boolean)
            Me.mDisplayContourLabels = Value
        End Set
    End Property

#End Region

#Region "Class Setup & Tear Down"

    'initialization procedure.  Allows "ctl_Contour2D" to be initialized when created
    Private Sub InitializeContour2D(ByVal contourParameter As ContourParameter, _
     ByVal parameterName As String, ByVal parameterIndex As Integer)

        ' With Nothing, none of the four fields are set, so the name and index passed in are
        ' ignored too.
        If Not contourParameter Is Nothing Then
            mContourParameter = contourParameter
            mContourGrid = mContourParameter.Value
            mParameterName = parameterName
            mParameterIndex = parameterIndex
        End If

    End Sub

    'dispose procedure.  Counterpart to initialization procedure
    Protected Sub DisposeContour2D()

        DisposeOfCanvas()

    End Sub

#End Region

#Region "Display Client as Text Output"

    ''' <summary>
    ''' Appends to mClipboardText, so callers clear it first. Writes a header of column, row and
    ''' parameter names with units taken from point (0,0), then one tab-separated line per point,
    ''' with LF endings. The outer loop runs over columns (dimension 1) and the inner loop over rows
    ''' (dimension 0). If the grid fails validation, nothing is appended.
    ''' </summary>
    Protected Sub CopyContourGridAsText( _
     ByVal grid As ContourGrid, _
     ByVal copy As Boolean)

        If DataStore.ContourGrid.ValidateGrid(grid) Then

            Dim points As ContourPoint(,) = grid.PointArray
            ' You must use 'SingleParameter' here rather than 'Parameter' because
            '  Iff(,,,) does not return the proper polymorphic value for subtypes
            '  depending on which object is passed in.
            With points(0, 0)
                Dim xPoint As SingleParameter = .X
                Dim yPoint As SingleParameter = .Y
                ' mParameterIndex picks which Z value is exported.
                Dim zPoint As SingleParameter = .Z(mParameterIndex)
                Dim xUnits As UnitsDefinition.Units = xPoint.DisplayUnits
                Dim yUnits As UnitsDefinition.Units = yPoint.DisplayUnits
                Dim zUnits As UnitsDefinition.Units = zPoint.DisplayUnits

                ' Add the appropriate Text()
                mClipboardText &= grid.ColName & _
                 " (" & UnitsDefinition.UnitsText(xUnits) & ")" & ControlChars.Tab
                mClipboardText &= grid.RowName & _
                 " (" & UnitsDefinition.UnitsText(yUnits) & ")" & ControlChars.Tab
                mClipboardText &= mParameterName & _
                 " (" & UnitsDefinition.UnitsText(zUnits) & ")" & ControlChars.Lf

                Dim row As Integer
                Dim col As Integer
                For col = 0 To points.GetUpperBound(1)
                    For row = 0 To points.GetUpperBound(0)
                        With points(row, col)
                            ' You must use 'SingleParameter' here rather than 'Parameter' because
                            '  Iff(,,,) does not return the proper polymorphic value for subtypes
                            '  depending on which object is passed in.
                            Dim xSingle As SingleParameter = .X
                            Dim ySingle As SingleParameter = .Y
                            Dim zSingle As SingleParameter = .Z(mParameterIndex)
                            mClipboardText &= xSingle.Text() & ControlChars.Tab
                            mClipboardText &= ySingle.Text() & ControlChars.Tab
                            mClipboardText &= zSingle.Text() & ControlChars.Lf
                        End With
                    Next
                Next
            End With
        End If

        If copy Then
            ' The True argument keeps the data on the clipboard after the application exits. The
            ' buffer is then cleared so the next copy starts empty.
            Clipboard.SetDataObject(mClipboardText, True)
            ClearClipboardText()
        End If

    End Sub

#End Region

#Region " DrawImage "

    ' Draw the graph
    Overrides Public Sub DrawImage()

        ' If disposing, then do not draw the image
        If Disposing Then Return

        ' If Contour is valid
        If DataStore.ContourGrid.ValidateGrid(mContourGrid) Then

            ' Trap any errors
            Try

                ' Draw and display the contour graph
                Try

                    ' Clear the Canvas
                    ClearCanvas()

                    ' Scale the graph
                    ScaleGraph()

                    ' Scale the Axes
                    ScaleAxes()

                    ' Overlay mode needs both overlay lists; if either is Nothing, the value
                    ' contours and key are drawn instead. The key is never drawn in overlay mode,
                    ' but ContourTop still reserves room for it when DisplayContourKey is True.
                    If Not (mMajorOverlayContours Is Nothing Or _
                     mMinorOverlayContours Is Nothing) Then

                        ' Start with empty Title and units for the data contours set.
                        Dim dataTitle As String = String.Empty
                        Dim units As UnitsDefinition.Units
                        Dim unitsName As String = String.Empty

                        Dim brush As SolidBrush

                        ' Get the number of contour classes to draw
                        Dim numberClasses As Integer = mMajorOverlayContours.Count

                        ' Draw in all of the contours
                        If 0 < numberClasses Then

                            ' Readonly start index from final contour to first contour
                            Dim n As Integer

                            ' Classes are drawn from last to first, so class 0 ends up on top, and
                            ' it alone gets a 3 px pen. Class n uses colour n + 1, so class 0 is
                            ' Pink and class 9 wraps round to Red.
                            For n = numberClasses - 1 To 0 Step -1

                                ' Draw minor contours
                                If DisplayMinorContours Then
                                    ' Load the overlay contours
                                    Dim minorContours As ArrayList = CType(mMinorOverlayContours.Item(n), ArrayList)

                                    Dim minorPen As New Pen(FillColorN(n + 1), 1)
                                    DrawOverlayContours(minorContours, minorPen, False)
                                    minorPen.Dispose()
                                End If

                                ' Load the overlay contours
                                Dim contours As ArrayList = CType(mMajorOverlayContours.Item(n), ArrayList)

                                ' Draw the major contour
                                Dim pen As Pen
                                If n = 0 Then
                                    pen = New Pen(FillColorN(n + 1), 3)
                                Else
                                    pen = New Pen(FillColorN(n + 1), 2)
                                End If
                                DrawOverlayContours(contours, pen, True)
                                pen.Dispose()

                                ' Only set the Title and units once
                                If 0 < contours.Count Then

                                    ' Load the Title and units of the contour data
                                    With CType(contours.Item(0), ContourPolygons)
                                        units = .Units
                                        unitsName = UnitsDefinition.UnitsText(mUnitsSystem.DisplayUnits(units))
                                        ' Each class is prepended, so after the loop the string
                                        ' holds every symbol and unit. It is only measured, to
                                        ' centre the row of coloured keys drawn below.
                                        dataTitle = .Symbol & "__" & dataTitle & _
                                         " (" & unitsName & ")"
                                    End With
                                End If
                            Next

                            ' Measure the size of the guaranteed complete Title
                            Dim size As Drawing.SizeF = mGraphics.MeasureString(dataTitle, mBold)

                            Dim startX As Single = (Width - size.Width) / 2
                            ' At one and a half text heights down, the key row sits just under the
                            ' title, which starts at half a text height.
                            Dim startY As Single = size.Height * 3 / 2

                            ' Draw in all of the dataTitle keys
                            For n = 0 To numberClasses - 1
                                ' Load the overlay contours
                                Dim contours As ArrayList = CType(mMajorOverlayContours.Item(n), ArrayList)

                                If 0 < contours.Count Then

                                    ' Load the Title and units of the contour data
                                    With CType(contours.Item(0), ContourPolygons)
                                        units = .Units
                                        unitsName = UnitsDefinition.UnitsText(mUnitsSystem.DisplayUnits(units))
                                        dataTitle = .Symbol & " (" & unitsName & ")"
                                    End With

                                    brush = New SolidBrush(FillColorN(n + 1))
                                    AddText(dataTitle, mBold, FillColorN(n + 1), _
                                     startX, startY, False, False)
                                    brush.Dispose()

                                    ' Measure the size of the guaranteed complete Title
                                    size = mGraphics.MeasureString(dataTitle, mBold)
                                    ' Keys run left to right, each followed by a 16 px gap.
                                    startX += size.Width + 16
                                End If
                            Next

                        End If

                    Else

                        ' Draw the major value contours
                        DrawValueContours(mContourGrid.MajorContours, mBlackPen2, True)

                        ' Draw the minor value contours
                        If DisplayMinorContours Then
                            DrawValueContours(mContourGrid.MinorContours, mBlackPen1, False)
                        End If

                        ' Draw the contour key
                        If DisplayContourKey Then
                            DrawKey()
                        End If

                    End If

                    ' Draw the error contours
                    DrawErrorContours(mContourGrid.ErrorContours, mBlackPen2)

                    ' Draw the contour curve
                    DrawContourCurve(mContourGrid.ContourCurve, mBlackDashedPen2)

                    ' Draw the contourPoints
                    If DisplayContourPoints Then
                        ' Points, axes and text come next, then the contour and tuning markers, so
                        ' the markers sit above everything except the border.
                        DrawGridPoints()
                    End If

                    ' Draw the axes
                    DrawAxes()

                    ' Draw the Text
                    DrawText()

                    ' Draw the contour point
                    DrawContourPoint()

                    ' Draw the tuning point
                    DrawTuningPoint()

                    ' Draw the border line
                    DrawBorderLine(mBlackPen2)

                    ' Display the graph
                    ShowCanvas()

                Catch ex As Exception
                    ' Dispose of the canvas
                    DisposeCanvas()
                End Try
            Finally
                ' Dispose of the graphics object
                DisposeGraphics()
            End Try

        End If

    End Sub

    ' Copies all the information in the ContourGrid to the clipboard.
    Public Overridable Sub CopyContourGridToClipboard()
        ' Clears first because CopyContourGridAsText appends.
        ClearClipboardText()
        CopyContourGridAsText(mContourGrid, True)
    End Sub

    ' When units are changed, DrawImage is called to redraw the graph.
    Private Sub UnitsSystem_UpdateUnits( _
     ByVal _reason As UnitsSystem.Reason _
     ) Handles mUnitsSystem.UpdateUnits
        ' Redraws only when the control has a parent and is visible; a hidden control is not
        ' redrawn here.
        If Not Parent Is Nothing AndAlso Visible Then DrawImage()
    End Sub

#End Region

#Region " Scale Graph "

    ''' <summary>
    ''' Font height is Ceiling(Min(height / 70, width / 70) + 2) + adjustment. A control 350 high
    ''' and 700 wide gives Min(5, 10) + 2 = 7, plus the adjustment. The Courier font divides the
    ''' width by 80 instead.
    ''' </summary>
    Protected Overridable Sub ScaleFonts(ByVal adjustment As Single)

        Dim height As Single = _
         CInt(Ceiling(Min(mHeight / 70, mWidth / 70) + 2)) + adjustment
        mFont = New Drawing.Font(mFont.FontFamily, height)
        mBold = New Drawing.Font(mFont, FontStyle.Bold)
        height = _
         CInt(Ceiling(Min(mHeight / 70, mWidth / 80) + 2)) + adjustment
        mCourier = New Drawing.Font("Courier New", height)

    End Sub

    Protected mMinX As Double
    Protected mMinY As Double
    Protected mMaxX As Double
    Protected mMaxY As Double
    Protected mRangeX As Double
    Protected mRangeY As Double

    ' Set up constants that will be used for all the calculations
    Protected Overridable Sub ScaleGraph()

        ' Must run before any draw routine, since they all offset by mMinX and mMinY and divide by
        ' mRangeX and mRangeY.
        ScaleFonts(FontAdjustment)

        ' Sets the maximum and minimum X and Y values of the contour data
        mMinX = mContourGrid.MinX
        mMaxX = mContourGrid.MaxX
        mMinY = mContourGrid.MinY
        mMaxY = mContourGrid.MaxY
        mRangeX = mMaxX - mMinX
        mRangeY = mMaxY - mMinY

    End Sub

    Protected Overridable Sub ScaleAxes()

        ' Calculate major and minor axes:
        Dim rangeX As Double
        Dim rangeY As Double
        Dim majorX As Double
        Dim majorY As Double

        ' Gets the display units from the contour point
        Dim units As UnitsDefinition.Units = mContourGrid.XDisplayUnits
        ' Tick spacing is computed from the range after UnitValue converts it into the X display
        ' units.
        rangeX = UnitsDefinition.UnitValue(mRangeX, units)
        majorX = Utilities.Scale125(rangeX, mMajorTickX, mMinorTickX)
        ' Gets the display units from the contour point
        units = mContourGrid.YDisplayUnits
        rangeY = UnitsDefinition.UnitValue(mRangeY, units)
        majorY = Utilities.Scale125(rangeY, mMajorTickY, mMinorTickY)

    End Sub

#End Region

#Region " Draw Contour "

#Region " Draw Array of Points "

    Private Sub DrawGridPoints()

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        ' Uses the same size measure as the font height, and the result is at least 3. Below 4
        ' means the smaller side is at most 70 px; below 8 means at most 350 px. For example, 300
        ' by 500 gives Ceiling(4.29 + 2) = 7, so the diameter drops to 5.
        Dim imagePointSize As Single = Ceiling(Min(Height / 70, Width / 70) + 2)
        Dim pointDiameter As Integer = 7
        If imagePointSize < 4 Then
            pointDiameter -= 4
        ElseIf imagePointSize < 8 Then
            pointDiameter -= 2
        End If

        Dim pointRadius As Integer = (pointDiameter + 1) \ 2

        ' These are upper bounds, not counts, so the loops run up to and including them.
        Dim numberRows As Integer = mContourGrid.PointArray.GetUpperBound(0)
        Dim numberColumns As Integer = mContourGrid.PointArray.GetUpperBound(1)

        Try

            Dim columnIndex As Integer
            Dim rowIndex As Integer
            Dim mathX As Double
            Dim mathY As Double
            Dim canvasX As Integer
            Dim canvasY As Integer
            For rowIndex = 0 To numberRows
                For columnIndex = 0 To numberColumns

                    mathX = mContourGrid.Point(rowIndex, columnIndex).X.Value
                    mathY = mContourGrid.Point(rowIndex, columnIndex).Y.Value
                    ' Maps data to pixels, flipping Y so that larger values are drawn higher. With
                    ' a zero range the division gives infinity or NaN, CInt throws, and the catch
                    ' skips the remaining points.
                    canvasX = CInt((mathX - mMinX) / mRangeX * plotWidth + plotLeft)
                    canvasY = CInt(plotTop + plotHeight - (mathY - mMinY) / mRangeY * plotHeight)

                    ' Paint the points on the screen
                    mGraphics.DrawEllipse(mBlackPen1, _
                     canvasX - pointRadius, _
                     canvasY - pointRadius, _
                     pointDiameter, _
                     pointDiameter)

                Next
            Next

        Catch ex As Exception
            'the samples dictionary may not be ready to paint.
        End Try

    End Sub

    ''' <summary>
    ''' The tuning point is drawn 2 px larger than the contour point and after it, so where both
    ''' coincide it covers the contour point.
    ''' </summary>
    Private Sub DrawTuningPoint()

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        Dim imagePointSize As Single = Ceiling(Min(Height / 70, Width / 70) + 2)
        Dim pointDiameter As Integer = 13
        If imagePointSize < 4 Then
            pointDiameter -= 4
        ElseIf imagePointSize < 8 Then
            pointDiameter -= 2
        End If

        ' With diameter 13 the radius is 7, so the white marks run from canvasX - 3 to canvasX + 3
        ' along canvasY - 2, and down from canvasY - 2 to canvasY + 3.
        Dim pointRadius As Integer = CInt((pointDiameter + 1) / 2)
        Dim tuningPoint As ContourPoint = mContourParameter.TuningPoint

        Try

            If Not tuningPoint Is Nothing Then

                Dim mathX As Double = tuningPoint.X.Value
                Dim mathY As Double = tuningPoint.Y.Value

                Dim canvasX As Integer = CInt((mathX - mMinX) / mRangeX * plotWidth + plotLeft)
                Dim canvasY As Integer = CInt(plotTop + plotHeight - (mathY - mMinY) / mRangeY * plotHeight)

                ' Paint the points on the screen
                mGraphics.FillEllipse(mBlackBrush, _
                 canvasX - (pointRadius + 1), _
                 canvasY - (pointRadius + 1), _
                 pointDiameter + 2, _
                 pointDiameter + 2)

                ' Paint the points on the screen
                mGraphics.DrawEllipse(mWhitePen2, _
                 canvasX - (pointRadius + 1), _
                 canvasY - (pointRadius + 1), _
                 pointDiameter + 2, _
                 pointDiameter + 2)

                ' Draw in line across the center
                mGraphics.DrawLine(mWhitePen2, _
                 canvasX - (pointRadius - 4), _
                 canvasY - (pointRadius - 5), _
                 canvasX + (pointRadius - 4), _
                 canvasY - (pointRadius - 5))

                ' Draw in line down the center
                mGraphics.DrawLine(mWhitePen2, _
                 canvasX, _
                 canvasY - (pointRadius - 5), _
                 canvasX, _
                 canvasY + (pointRadius - 4))
            End If
        Catch ex As Exception
            'the samples dictionary may not be ready to paint.
        End Try

    End Sub

    Private Sub DrawContourPoint()

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        Dim imagePointSize As Single = Ceiling(Min(Height / 70, Width / 70) + 2)
        Dim pointDiameter As Integer = 13
        If imagePointSize < 4 Then
            pointDiameter -= 4
        ElseIf imagePointSize < 8 Then
            pointDiameter -= 2
        End If

        Dim pointRadius As Integer = CInt((pointDiameter + 1) / 2)
        Dim contourPoint As ContourPoint = mContourParameter.ContourPoint

        Try

            If Not contourPoint Is Nothing Then

                Dim mathX As Double = contourPoint.X.Value
                Dim mathY As Double = contourPoint.Y.Value

                Dim canvasX As Integer = CInt((mathX - mMinX) / mRangeX * plotWidth + plotLeft)
                Dim canvasY As Integer = CInt(plotTop + plotHeight - (mathY - mMinY) / mRangeY * plotHeight)

                ' Paint the points on the screen
                mGraphics.FillEllipse(mBlackBrush, _
                 canvasX - pointRadius, _
                 canvasY - pointRadius, _
                 pointDiameter, _
                 pointDiameter)

                ' Paint the points on the screen
                mGraphics.DrawEllipse(mWhitePen2, _
                 canvasX - pointRadius, _
                 canvasY - pointRadius, _
                 pointDiameter, _
                 pointDiameter)
            End If
        Catch ex As Exception
            'the samples dictionary may not be ready to paint.
        End Try

    End Sub

#End Region

#Region " Draw Value Contours "

    Protected Sub DrawValueContours( _
     ByVal contours As ArrayList, ByVal pen As Pen, _
     ByVal fill As Boolean _
     )

        ' Return if contour is nothing
        If contours Is Nothing Then Exit Sub

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        ' Draw the contour plot
        Try

            ' Readonly index through the machContours array
            Dim contourN As ContourPolygons

            ' Readonly array of contour lines
            Dim arrayN As ArrayList

            ' Readonly index through the contourN array
            Dim pointN As Integer

            ' Readonly number of points in a contour line
            Dim numPoints As Integer

            ' Holds the readonly points that make up the outline on the screen.
            Dim outlinePath() As Drawing.Point

            ' Holds the points that make up the readonly axes.  One readonly for each axis
            Dim outlinePoints(-1) As Drawing.Point

            ' Get the pens for the contour plot
            Dim fillBrush As Brush
            Dim backBrush As Brush

            ' Create the dictionary to find all the parameters associated with a sample number
            For Each contourN In contours

                ' Set data to the contour of the correct parameter
                If contourN.Name = mParameterName Then

                    ' Create the brush for all the points
                    fillBrush = New SolidBrush(FillColorN(contourN.Level))
                    backBrush = Utilities.WhiteSolidBrush()
                    Dim whiteBrush As Brush = backBrush
                    ' The hole colour is the adjacent level on the side the values run: Level - 1
                    ' when bigger is better, Level + 1 otherwise. At level 0, or at the last
                    ' colour index, there is no neighbour and the hole stays white.
                    If contourN.BiggerIsBetter Then
                        If 0 < contourN.Level Then
                            backBrush = New SolidBrush(FillColorN(contourN.Level - 1))
                        End If
                    Else
                        If contourN.Level < mFillColors.Length - 1 Then
                            backBrush = New SolidBrush(FillColorN(contourN.Level + 1))
                        End If
                    End If

                    For Each arrayN In contourN.Polygons

                        ' Get the number of points in this contour
                        numPoints = arrayN.Count()

                        ' Only draw if there are at least 3 points on contour
                        Try
                            If 3 <= numPoints Then

                                ' Set up the points
                                ReDim outlinePoints(numPoints - 1)
                                For pointN = 0 To numPoints - 1
                                    With CType(arrayN.Item(pointN), ContourPoint)
                                        outlinePoints(pointN).X = _
                                         (.X.Value - mMinX) / mRangeX * plotWidth + plotLeft
                                        outlinePoints(pointN).Y = _
                                         plotTop + plotHeight - (.Y.Value - mMinY) / mRangeY * plotHeight
                                    End With
                                Next

                                ' Paint the points on the screen
                                If fill Then

                                    ' Check whether the polygon lies inside another polygon
                                    Dim containsHolesFlag As Boolean = True
                                    For Each arrayN2 As ArrayList In contourN.Polygons
                                        If Not arrayN2 Is arrayN Then
                                            ' numPoints is reused here. The outline of arrayN has
                                            ' already been built, so its count is no longer
                                            ' needed.
                                            numPoints = arrayN2.Count
                                            If 3 <= numPoints Then
                                                ' Set up the points
                                                ReDim outlinePath(numPoints - 1)
                                                For pointN = 0 To numPoints - 1
                                                    With CType(arrayN2.Item(pointN), ContourPoint)
                                                        outlinePath(pointN).X = _
                                                         (.X.Value - mMinX) / mRangeX * plotWidth + plotLeft
                                                        outlinePath(pointN).Y = _
                                                         plotTop + plotHeight - (.Y.Value - mMinY) / mRangeY * plotHeight
                                                    End With
                                                Next
                                                If Utilities.PolygonContainsPoint(outlinePath, outlinePoints(0)) Then
                                                    containsHolesFlag = False
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next

                                    If containsHolesFlag Then
                                        ' Fill the interior with the fillBrush
                                        mGraphics.FillPolygon(fillBrush, outlinePoints)
                                    Else
                                        ' Fill the interior with the backBrush
                                        mGraphics.FillPolygon(backBrush, outlinePoints)
                                    End If

                                End If

                                ' Draw the boundary
                                mGraphics.DrawPolygon(pen, outlinePoints)

                                ' Labels show the band's lower bound, LoValue, converted to
                                ' display units with two decimals.
                                If DisplayContourLabels Then DrawContourLabel( _
                                 arrayN, outlinePoints, pen, _
                                 UnitsDefinition.UnitText( _
                                 contourN.LoValue, _
                                 mUnitsSystem.DisplayUnits(contourN.Units), 2, ""), _
                                 fill, contourN.BiggerIsBetter)
                            End If
                        Catch ex As Exception
                        End Try ' one of the arrays failed
                    Next
                    fillBrush.Dispose()
                    backBrush.Dispose()
                    If Not backBrush Is whiteBrush Then whiteBrush.Dispose()
                End If
            Next

        Catch ex As Exception

        End Try ' the samples dictionary is probably not ready to paint

    End Sub

#End Region

#Region " Draw Overlay Contours "

    ''' <summary>
    ''' Draws outlines only, with no fill and no parameter-name filter. major is passed as the label
    ''' fill flag, so only major overlays get value labels.
    ''' </summary>
    Protected Sub DrawOverlayContours( _
     ByVal contours As ArrayList, ByVal pen As Pen, ByVal major As Boolean _
     )

        ' Return if contour is nothing
        If contours Is Nothing Then Exit Sub

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        ' Readonly index through the "contours" array
        Dim contourN As ContourPolygons

        ' Readonly number of points in a contour line
        Dim numPoints As Integer

        ' Array of contour lines
        Dim arrayN As ArrayList

        ' Readonly index through the contourN array
        Dim pointN As Integer

        ' Holds the readonly points that make up the outline on the screen.
        Dim outlinePoints() As Drawing.Point

        ' Draw the contour plot
        For Each contourN In contours

            For Each arrayN In contourN.Polygons

                ' Get the number of points in this contour
                numPoints = arrayN.Count()

                ' Only draw if there are at least 3 points on contour
                Try
                    If 3 <= numPoints Then

                        ' Set up the points
                        ReDim outlinePoints(numPoints - 1)
                        For pointN = 0 To numPoints - 1
                            With CType(arrayN.Item(pointN), ContourPoint)
                                outlinePoints(pointN).X = (.X.Value - mMinX) / mRangeX * plotWidth + plotLeft
                                outlinePoints(pointN).Y = plotTop + plotHeight - (.Y.Value - mMinY) / mRangeY * plotHeight
                            End With
                        Next

                        ' Paint the points on the screen
                        mGraphics.DrawPolygon(pen, outlinePoints)

                        Dim loValue As Single = contourN.LoValue
                        Dim labelUnits As UnitsDefinition.Units = mUnitsSystem.DisplayUnits(contourN.Units)
                        Dim labelText As String = UnitsDefinition.UnitText(loValue, labelUnits, 2, "")
                        Dim biggerIsBetter As Boolean = contourN.BiggerIsBetter
                        If DisplayContourLabels Then DrawContourLabel( _
                         arrayN, outlinePoints, pen, labelText, _
                         major, biggerIsBetter)
                    End If
                Catch ex As Exception
                End Try ' one of the arrays failed
            Next

        Next

    End Sub

#End Region

#Region " Draw Error Contours "

    ''' <summary>
    ''' Fills each error polygon white and then outlines it. DrawImage calls this after the value
    ''' contours, so these areas cover the bands beneath. contours must not be Nothing; a Nothing
    ''' list throws from the For Each into DrawImage's catch.
    ''' </summary>
    Protected Sub DrawErrorContours( _
     ByVal contours As ArrayList, ByVal pen As Pen _
     )

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        Dim fillBrush As Brush = Utilities.WhiteSolidBrush()

        ' Readonly index through the "contours" array
        Dim contourN As ContourPolygons

        ' Readonly array of contour lines
        Dim arrayN As ArrayList

        ' Readonly index through the contourN array
        Dim pointN As Integer

        ' Readonly number of points in a contour line
        Dim numPoints As Integer

        ' Holds the readonly points that make up the outline on the screen.
        Dim outlinePoints() As Drawing.Point

        ' Draw the contour plot
        For Each contourN In contours

            For Each arrayN In contourN.Polygons

                ' Get the number of points in this contour
                numPoints = arrayN.Count()

                ' Only draw if there are at least 3 points on contour
                Try
                    If 3 <= numPoints Then

                        ' Set up the points
                        ReDim outlinePoints(numPoints - 1)
                        For pointN = 0 To numPoints - 1
                            With CType(arrayN.Item(pointN), ContourPoint)
                                outlinePoints(pointN).X = (.X.Value - mMinX) / mRangeX * plotWidth + plotLeft
                                outlinePoints(pointN).Y = plotTop + plotHeight - (.Y.Value - mMinY) / mRangeY * plotHeight
                            End With
                        Next

                        ' Paint the points on the screen
                        mGraphics.FillPolygon(fillBrush, outlinePoints)

                        ' Draw in the line counds of the polygon
                        mGraphics.DrawPolygon(pen, outlinePoints)

                    End If
                Catch ex As Exception
                End Try ' one of the arrays failed
            Next

        Next
        fillBrush.Dispose()

    End Sub

#End Region

#Region " Draw Min Max Countour Curve "

    ''' <summary>
    ''' Draws the curve as open polylines rather than closed polygons, with a small key at the lower
    ''' left. The key is redrawn at the same spot for every polygon of three or more points.
    ''' </summary>
    Protected Sub DrawContourCurve( _
     ByVal curve As ContourPolygons, ByVal pen As Pen _
     )

        If curve Is Nothing Then Exit Sub

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        ' Readonly array of contour lines
        Dim arrayn As ArrayList

        ' Readonly index through the contourCurve array
        Dim pointN As Integer

        ' Readonly number of points in a contour line
        Dim numPoints As Integer

        ' Holds the readonly points that make up the outline on the screen.
        Dim outlinePoints() As Drawing.Point

        ' Draw the carpet curve
        For Each arrayn In curve.Polygons

            ' Get the number of points in this contour
            numPoints = arrayn.Count()

            ' Only draw if there are at least 3 points on contour
            Try
                If 3 <= numPoints Then

                    ' Set up the points
                    ReDim outlinePoints(numPoints - 1)
                    For pointN = 0 To numPoints - 1
                        With CType(arrayn.Item(pointN), ContourPoint)
                            outlinePoints(pointN).X = _
                             (.X.Value - mMinX) / mRangeX * _
                             plotWidth + plotLeft
                            outlinePoints(pointN).Y = _
                             plotTop + plotHeight - _
                             (.Y.Value - mMinY) / mRangeY * plotHeight
                        End With
                    Next

                    ' Paint the points on the screen
                    mGraphics.DrawLines(pen, outlinePoints)

                    ' Draw a mini key for the carpet plot
                    Dim carpetTitle As String = curve.Name
                    Dim textSize As New Drawing.SizeF(0, 0)
                    textSize = mGraphics.MeasureString(carpetTitle, mFont)
                    Dim keyX As Integer = 10
                    ' Uses the same offset below the plot as the horizontal axis title, so the key
                    ' shares that row at the left edge.
                    Dim keyY As Integer = CInt(plotTop + plotHeight + _
                     textSize.Height * 2 - 2)
                    mGraphics.DrawLine(pen, _
                     keyX, keyY + textSize.Height / 2, _
                     keyX + 48, keyY + textSize.Height / 2)
                    AddText(carpetTitle, mFont, mBlackPen1.Color, _
                     keyX + 50, keyY, False, False)

                End If
            Catch ex As Exception
            End Try ' one of the arrays failed
        Next

    End Sub

#End Region

#Region " Draw Contour Label "

    ''' <summary>
    ''' Places value labels on one contour polygon, each at the middle of a run of error-free
    ''' points. Text is written only when fill is True, so minor value contours and minor overlays
    ''' never get labels. left moves the label to the left of and below its anchor instead of above
    ''' and to the right.
    ''' </summary>
    Private Sub DrawContourLabel( _
     ByVal pointArray As ArrayList, _
     ByVal polygon() As Drawing.Point, _
     ByVal pen As Pen, ByVal label As String, _
     ByVal fill As Boolean, ByVal left As Boolean)

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        Dim labelTextSize As New Drawing.SizeF(0, 0)
        labelTextSize = mGraphics.MeasureString(label, mFont)

        Dim contourN As Integer = 0

        ' Create the boundaries drawing area
        Dim boundaries As Drawing.Rectangle = _
         New Drawing.Rectangle(plotLeft, plotTop, _
         plotWidth, plotHeight)

        ' Calculate the center of the boundary edges
        Dim boundaryCenter As Point = _
         New Point((boundaries.X + boundaries.Width) / 2, _
         (boundaries.Y + boundaries.Height) / 2)

        ' Loop checking if the labels is a surrounded polygon
        While contourN < polygon.Length

            ' Verify that the point is outside before getting the boundaries
            Dim testPoint As Drawing.Point = polygon(contourN)
            ' The scan only starts after a vertex for which IsBoundingPoint is non-zero, so a
            ' polygon with no such vertex gets no label.
            If Utilities.IsBoundingPoint(boundaries, testPoint) <> 0 Then

                ' Loop through until an island polygon is found
                While contourN < polygon.Length

                    ' Verify that the point is inside before getting the boundaries
                    testPoint = polygon(contourN)
                    If Utilities.IsBoundingPoint(boundaries, testPoint) = 0 Then

                        ' Get the inside arc and End index in
                        Dim insideArc() As Drawing.Point = Nothing
                        Dim outerIndex As Integer = contourN
                        If Utilities.InteriorCurve( _
                         polygon, boundaries, contourN, insideArc) Then

                            ' Go back to the beginning of the inside arc
                            Dim pointTester As Integer
                            Dim index As Integer
                            Dim flagIsBelowMinToInsideValue As Boolean = True
                            pointTester = 0
                            ' Walks forward from the vertex where InteriorCurve began until two
                            ' consecutive points both lack errors. If no such pair turns up within
                            ' insideArc.Length steps, flagIsBelowMinToInsideValue stays True and
                            ' no label text is written.
                            While pointTester < insideArc.Length

                                ' Get the point through the point array
                                Dim point As ContourPoint = CType(pointArray.Item(outerIndex), ContourPoint)
                                outerIndex = (outerIndex + 1) Mod polygon.Length
                                pointTester += 1

                                ' The outer point only counts if it is a real point, 
                                '  which means that both outer and inner points both have values
                                If Not point.HasError Then

                                    ' The inner point has to have a value too
                                    point = CType(pointArray.Item(outerIndex), ContourPoint)
                                    If Not point.HasError Then
                                        flagIsBelowMinToInsideValue = False
                                        Exit While
                                    End If
                                End If
                            End While

                            ' Go forward to find the middle of the inside arc
                            index = outerIndex
                            ' pointTester carries over from the walk above, so both walks together
                            ' take at most insideArc.Length steps. This walk stops on the first
                            ' point with an error, which marks the far end of the span to label.
                            While pointTester < insideArc.Length

                                ' Get the point through the point array
                                Dim point As ContourPoint = CType(pointArray.Item(index), ContourPoint)
                                index = (index + 1) Mod polygon.Length
                                pointTester += 1

                                ' Find the first unvalid point 
                                '  after the beginning of the inside arc
                                If point.HasError Then
                                    Exit While
                                End If
                            End While

                            ' Find the index which is the middle of the inside arc
                            If outerIndex <= index Then
                                ' CInt rounds halves to even, so outerIndex 3 and index 6 give
                                ' 4.5, which becomes vertex 4.
                                pointTester = CInt((outerIndex + index) / 2)
                            Else
                                ' When the second walk wraps past the end, the midpoint is taken
                                ' across the wrap. For example, with 20 vertices, outerIndex 17
                                ' and index 3 give (17 + 3 + 20) / 2 = 20, and 20 Mod 20 is vertex
                                ' 0.
                                pointTester = CInt((outerIndex + index + polygon.Length) / 2) Mod polygon.Length
                            End If
                            Dim labelPoint As Point = polygon(pointTester)
                            Dim textX As Integer = labelPoint.X
                            Dim textY As Integer = labelPoint.Y - CInt(labelTextSize.Height)
                            If left Then
                                textX = labelPoint.X - CInt(labelTextSize.Width)
                                textY = labelPoint.Y
                            End If

                            ' If this is a filled contour plot and the text is inside
                            '  the plot then print the value.
                            If fill AndAlso _
                             textX + CInt(labelTextSize.Width) < boundaries.X + boundaries.Width AndAlso _
                             Not flagIsBelowMinToInsideValue Then
                                AddText(label, mFont, pen.Color, textX, textY, False, False)
                            End If
                            If contourN - insideArc.Length <= 0 Then Return
                        End If
                    End If

                    ' Increment the index through the loop
                    contourN += 1
                End While
            End If
            contourN += 1
        End While

    End Sub

#End Region

#End Region

#Region " Draw Axes and Key "

    ''' <summary>
    ''' Frames the contour plot and marks both axes with major ticks labelled in display units,
    ''' at the steps ScaleAxes chose. The frame is kept in mContourRect for the tooltip.
    ''' </summary>
    Protected Overridable Sub DrawAxes()

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        mContourRect = New Drawing.Rectangle(plotLeft, plotTop, plotWidth, plotHeight)
        mGraphics.DrawRectangle(mBlackPen2, mContourRect)

        Dim minX As Double = UnitsDefinition.UnitValue(mMinX, mContourGrid.XDisplayUnits)
        Dim rangeX As Double = UnitsDefinition.UnitValue(mRangeX, mContourGrid.XDisplayUnits)
        Dim n As Integer
        For n = CInt(Ceiling(minX / mMajorTickX - 0.001)) To CInt(Floor((minX + rangeX) / mMajorTickX + 0.001))
            Dim canvasX As Single = plotLeft + (n * mMajorTickX - minX) / rangeX * plotWidth
            Dim text As String = Format(n * mMajorTickX, "0.###")
            Dim size As Drawing.SizeF = mGraphics.MeasureString(text, mFont)
            mGraphics.DrawLine(mBlackPen2, canvasX, plotTop + plotHeight, canvasX, plotTop + plotHeight + 5)
            mGraphics.DrawString(text, mFont, mBlackBrush, canvasX - size.Width / 2, plotTop + plotHeight + 5)
        Next

        Dim minY As Double = UnitsDefinition.UnitValue(mMinY, mContourGrid.YDisplayUnits)
        Dim rangeY As Double = UnitsDefinition.UnitValue(mRangeY, mContourGrid.YDisplayUnits)
        For n = CInt(Ceiling(minY / mMajorTickY - 0.001)) To CInt(Floor((minY + rangeY) / mMajorTickY + 0.001))
            Dim canvasY As Single = plotTop + plotHeight - (n * mMajorTickY - minY) / rangeY * plotHeight
            Dim text As String = Format(n * mMajorTickY, "0.###")
            Dim size As Drawing.SizeF = mGraphics.MeasureString(text, mFont)
            mGraphics.DrawLine(mBlackPen2, plotLeft - 5, canvasY, plotLeft, canvasY)
            mGraphics.DrawString(text, mFont, mBlackBrush, plotLeft - 6 - size.Width, canvasY - size.Height / 2)
        Next

    End Sub

    ''' <summary>
    ''' Draws a row of filled boxes, one per major contour of this parameter, each labelled with
    ''' the band's lower bound in display units. The row is centred under the title, in the room
    ''' ContourTop leaves above the plot when the key is displayed.
    ''' </summary>
    Private Sub DrawKey()

        Dim boxSize As Integer = mFont.Height
        Dim keys As New ArrayList
        Dim texts As New ArrayList
        Dim rowWidth As Single = 0
        For Each contourN As ContourPolygons In mContourGrid.MajorContours
            If contourN.Name = mParameterName Then
                Dim text As String = UnitsDefinition.UnitText(contourN.LoValue, _
                 mUnitsSystem.DisplayUnits(contourN.Units), 2, "")
                keys.Add(contourN)
                texts.Add(text)
                rowWidth += boxSize + 4 + mGraphics.MeasureString(text, mFont).Width + 12
            End If
        Next

        Dim startX As Single = (Width - rowWidth) / 2
        Dim startY As Single = mBold.Height * 3 / 2
        For k As Integer = 0 To keys.Count - 1
            Dim fillBrush As New SolidBrush(FillColorN(CType(keys(k), ContourPolygons).Level))
            mGraphics.FillRectangle(fillBrush, startX, startY, boxSize, boxSize)
            mGraphics.DrawRectangle(mBlackPen1, startX, startY, boxSize, boxSize)
            mGraphics.DrawString(CStr(texts(k)), mFont, mBlackBrush, startX + boxSize + 4, startY)
            startX += boxSize + 4 + mGraphics.MeasureString(CStr(texts(k)), mFont).Width + 12
            fillBrush.Dispose()
        Next

    End Sub

#End Region

#Region " Draw Text "

    ' Draw the text of the graph to modify: color, font etc.
    Private Sub DrawText()

        ' Calculates the coordinates of the contour plot
        Dim plotTop As Integer = CInt(Height * ContourTop / 100)
        Dim plotWidth As Integer = CInt(Width * ContourWidth / 100)

        Dim plotHeight As Integer = CInt(Height * ContourHeight / 100)
        Dim plotLeft As Integer

        plotLeft = CInt(Width * ContourMargin / 100)

        ' Fill the DrawString string parameters
        Dim textSize As New Drawing.SizeF(0, 0)
        Dim textString As String
        Dim dirv As New System.Drawing.StringFormat(Drawing.StringFormatFlags.DirectionVertical)

        Dim startX As Integer
        Dim startY As Integer

        Dim units As UnitsDefinition.Units
        Dim content As Object

        ' Takes the display units from the first major contour for this parameter. GetType Is
        ' compares exact types, so subclasses of ContourPolygons are not matched.
        For Each content In mContourGrid.MajorContours
            If content.GetType() Is GetType(ContourPolygons) Then
                Dim contourN As ContourPolygons = CType(content, ContourPolygons)
                ' If the plotted data is equal to the current contour parameter then set the units
                If contourN.Name = mParameterName Then
                    units = _
                     mUnitsSystem.DisplayUnits( _
                     CType(contourN, ContourPolygons).Units)
                    Exit For
                End If
            End If
        Next

        ' Draw the title for the graph.
        If DisplayTitle Then

            ' Calculate the title name
            Dim title As String = mParameterName
            ' A non-empty Title replaces the parameter name.
            If (Not mTitle Is Nothing) AndAlso (mTitle <> "") Then
                title = mTitle
            End If
            If Not units = UnitsDefinition.Units.None Then
                title = title & " (" & _
                 UnitsDefinition.UnitsText(units) & ")"
            End If

            textSize = mGraphics.MeasureString(title, mBold)
            startX = CInt((Width - textSize.Width) / 2)
            startY = CInt((textSize.Height / 2) + 0)
            AddText(title, mBold, mBlackPen1.Color, startX, startY, False, False)
        End If

        ' Draw the subtitles for the graph.
        If DisplaySubtitles Then

        End If

        'Draw in all of the axis labels
        If DisplayAxisLabels Then
            ' Axis units come from point (0,0), so all points are taken to share them.
            Dim unitsX As UnitsDefinition.Units = _
             mContourGrid.Point(0, 0).X.DisplayUnits
            Dim unitsY As UnitsDefinition.Units = _
             mContourGrid.Point(0, 0).Y.DisplayUnits

            ' Horizontal Axis Title
            textString = mContourGrid.ColName
            If Not unitsX = UnitsDefinition.Units.None Then
                textString = textString & " (" & _
                 UnitsDefinition.UnitsText(unitsX) & ")"
            End If
            ' Measure the size of the guaranteed complete Title
            textSize = mGraphics.MeasureString(textString, mFont)
            startX = CInt((Width - textSize.Width) / 2)
            startY = CInt(plotTop + plotHeight + _
             (textSize.Height * 2) - 2)
            AddText(textString, mFont, mBlackPen1.Color, startX, startY, False, False)

            ' Vertical Axis Title
            textString = mContourGrid.RowName
            If Not unitsY = UnitsDefinition.Units.None Then
                textString = textString & " (" & _
                 UnitsDefinition.UnitsText(unitsY) & ")"
            End If
            ' Measure the size of the guaranteed complete Title
            textSize = mGraphics.MeasureString(textString, mFont)
            startX = 2
            ' Centres the measured string length, textSize.Width, within the plot height for the
            ' vertical title.
            startY = CInt((plotTop + (plotHeight - textSize.Width) / 2))
            AddText(textString, mFont, mBlackPen1.Color, startX, startY, False, True)
        End If

    End Sub

#End Region

#Region " Measure Tooltip string "

    Protected Overrides Sub PictureBox_MouseMove( _
     ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' sender must be a ctl_Contour2D. The cast sits outside the Try, so any other type throws
        ' to the caller.
        Dim contour As ctl_Contour2D = CType(sender, ctl_Contour2D)

        ' If the sender is not visible then just resort to the base class.
        Try
            If contour.Visible Then

                ' Pick up out values before any exception generating code
                Dim parameterName As String = contour.ParameterName
                Dim rectangle As Rectangle = contour.ContourRect
                Dim grid As ContourGrid = contour.ContourGrid

                ' If contained within rectangle then create and display a tooltip
                If rectangle.Contains(e.X, e.Y) Then

                    ' Find the current value of x and y cursor
                    Dim cursorX As Integer = e.X - rectangle.X
                    ' Y is measured up from the bottom edge. For a rectangle 100 px high, a cursor
                    ' 25 px below its top gives cursorY 75, three quarters of the way up the Y
                    ' range.
                    Dim cursorY As Integer = (rectangle.Y + rectangle.Height) - e.Y
                    Dim mathX As Double = mMinX + ((mMaxX - mMinX) * cursorX) / rectangle.Width
                    Dim mathY As Double = mMinY + ((mMaxY - mMinY) * cursorY) / rectangle.Height

                    ' Holding Shift skips the tooltip and falls through to the base handler.
                    ' Showing a tooltip returns without calling the base handler.
                    If (Control.ModifierKeys And Keys.Shift) <> Keys.Shift Then
                        Dim unitsx As UnitsDefinition.Units = grid.Point(0, 0).X.DisplayUnits
                        Dim unitsy As UnitsDefinition.Units = grid.Point(0, 0).Y.DisplayUnits
                        Dim textX As String = UnitsDefinition.UnitTextWithUnits(mathX, unitsx, 0)
                        Dim textY As String = UnitsDefinition.UnitTextWithUnits(mathY, unitsy, 0)

                        Dim tooltipText As String = _
                         grid.ColName & " = " & textX & ControlChars.Lf & _
                         grid.RowName & " = " & textY

                        ' Display the text for both the parameters
                        contour.Cursor = Cursors.Cross
                        contour.ToolTip.Active = True
                        contour.ToolTip.SetToolTip(contour, tooltipText)
                        Return
                    End If
                Else
                    ' Leaving the rectangle hides the tooltip, and then the base handler runs.
                    contour.ToolTip.Active = False
                End If
            End If
        Catch ex As Exception
        End Try

        ' If the sender is not visible then just resort to the base class.
        MyBase.PictureBox_MouseMove(sender, e)

    End Sub

#End Region

#Region " MenuItem Popup Clicked Event Handlers"

    Private Sub CopyContourGrid_Click( _
     ByVal sender As System.Object, ByVal e As System.EventArgs _
     )
        CopyContourGridToClipboard()
    End Sub

#End Region

#Region " MenuItem Popup "

    Protected Overrides Sub PictureBoxMenu_Popup( _
     ByVal sender As System.Object, _
     ByVal e As System.EventArgs _
     )
        MyBase.PictureBoxMenu_Popup(sender, e)

        ' The copy entry is added only when an image exists, after the base menu items.
        If Not Image Is Nothing Then
            PictureBoxMenu.MenuItems.Add("-")
            PictureBoxMenu.MenuItems.Add( _
             mTranslator.tCopyGrid.Translated(0), _
             New System.EventHandler(AddressOf CopyContourGrid_Click) _
             )
        End If

    End Sub

#End Region

End Class
