' Maps between a Cartesian world rectangle and a pixel region of a GDI+ bitmap, and draws
' world-coordinate shapes onto that bitmap. The constructor fixes the scale: it clamps the
' requested view rectangle into the canvas, caches the world and view sizes, and records the pixel
' at the view's bottom-left corner. The WorldToBitmap overloads and the single-axis functions
' scale offsets from the world origin into that view and flip Y. BitmapToWorld inverts the
' mapping. Every drawing method converts its world input through these functions, draws with the
' shared Graphics created from the canvas, and silently swallows any exception.
Option Explicit On
Option Strict On

Public Class Viewport

  ''' <summary>
  ''' Canvas pixel size, captured once in the constructor; Contains and the view clamping rely on
  ''' these values even if Canvas is replaced later.
  ''' </summary>
  Protected mCanvasHeight As Integer
  Protected mCanvasWidth As Integer
  ''' <summary>
  ''' Cached world size. It may be negative for a reversed axis, and zero or NaN makes the mapping
  ''' functions collapse that axis onto the view origin.
  ''' </summary>
  Protected mWorldHeight As Single
  Protected mWorldWidth As Single
  ''' <summary>
  ''' View size in pixels after clamping; each axis scales by view size divided by world size.
  ''' </summary>
  Protected mViewHeight As Integer
  Protected mViewWidth As Integer
  ''' <summary>
  ''' Bitmap pixel of the view's bottom-left corner. World offsets are added to X and subtracted
  ''' from Y.
  ''' </summary>
  Protected mViewLocX As Integer
  Protected mViewLocY As Integer

  Private mCanvas As Bitmap
  Private mGraphics As System.Drawing.Graphics

  ''' <summary>
  ''' Y is the world's lower edge and Y + Height its upper edge, so RectangleF.Top and Bottom mean
  ''' lower and upper edge in this class.
  ''' </summary>
  Private mWorldRect As RectangleF
  ''' <summary>
  ''' Pixel rectangle whose Y is measured up from the canvas bottom, not down from the top.
  ''' </summary>
  Private mViewRect As Rectangle

  ''' <summary>
  ''' mFont labels horizontal lines, mBold is derived from it and mCourier keeps its own family; the
  ''' property setters rebuild all three together.
  ''' </summary>
  Protected mFontName As String = "Microsoft Sans Serif"
  Protected mFontSize As Single = 10
  Protected mFont As New Font(mFontName, mFontSize)
  Protected mBold As New Font(mFont, FontStyle.Bold)
  Protected mCourier As New Font("Courier New", mFontSize)

  ' =====================================================================================
  Public Property Canvas() As Bitmap
    Get
      Return mCanvas
    End Get
    Set(ByVal value As Bitmap)
      ' Only the drawing surface changes here; the cached canvas size, view and scale stay as the
      ' constructor computed them. The old Graphics is disposed before one is made for the new
      ' bitmap, but the old bitmap is not disposed.
      mCanvas = value
      If mGraphics IsNot Nothing Then mGraphics.Dispose()
      mGraphics = System.Drawing.Graphics.FromImage(mCanvas)
    End Set
  End Property

  Public ReadOnly Property Graphics() As System.Drawing.Graphics
    Get
      Return mGraphics
    End Get
  End Property

  Public ReadOnly Property WorldRect() As RectangleF
    Get
      Return mWorldRect
    End Get
  End Property

  Public ReadOnly Property ViewRect() As Rectangle
    Get
      Return mViewRect
    End Get
  End Property

  Public Property FontName() As String
    Get
      Return mFontName
    End Get
    Set(ByVal value As String)
      mFontName = value
      ' The old fonts are disposed before being rebuilt; mCourier takes only the new size and
      ' keeps its family.
      If mFont IsNot Nothing Then mFont.Dispose()
      If mBold IsNot Nothing Then mBold.Dispose()
      If mCourier IsNot Nothing Then mCourier.Dispose()
      mFont = New Font(mFontName, mFontSize)
      mBold = New Font(mFont, FontStyle.Bold)
      mCourier = New Font("Courier New", mFontSize)
    End Set
  End Property

  Public Property FontSize() As Single
    Get
      Return mFontSize
    End Get
    Set(ByVal value As Single)
      mFontSize = value
      ' Same rebuild as in FontName, so a change of name or size keeps all three fonts consistent.
      If mFont IsNot Nothing Then mFont.Dispose()
      If mBold IsNot Nothing Then mBold.Dispose()
      If mCourier IsNot Nothing Then mCourier.Dispose()
      mFont = New Font(mFontName, mFontSize)
      mBold = New Font(mFont, FontStyle.Bold)
      mCourier = New Font("Courier New", mFontSize)
    End Set
  End Property

  ' =====================================================================================
  Public Sub New(ByVal Canvas As System.Drawing.Bitmap, _
                ByVal WorldRect As System.Drawing.RectangleF, _
                ByVal ViewRect As System.Drawing.Rectangle)

    ' WorldRect and ViewRect are structures passed by value, so the clamping edits below change
    ' local copies, not the caller's rectangles.
    MyBase.New()

    ' ----------------------------------------------------
    mCanvas = Canvas
    mCanvasHeight = mCanvas.Height
    mCanvasWidth = mCanvas.Width
    mGraphics = System.Drawing.Graphics.FromImage(mCanvas)

    ' The world rectangle may have reversed coordinates
    ' (negative width or height); the translation functions
    ' work regardless of the sign of these dimensions.
    If (Double.IsNaN(WorldRect.X)) Then WorldRect.X = 0
    If (Double.IsNaN(WorldRect.Y)) Then WorldRect.Y = 0
    ' Only NaN origins are replaced; a NaN width or height is kept, and the mapping functions then
    ' collapse that axis.
    mWorldRect = WorldRect
    mWorldWidth = mWorldRect.Width
    mWorldHeight = mWorldRect.Height

    ' Example with a 400x300 canvas and view (380, -5, 30, 20): Y becomes 0, width rises to 50 and
    ' height to CInt(37.5) = 38, then X moves back to 400 - 50 = 350, giving (350, 0, 50, 38).
    If ViewRect.X < 0 Then ViewRect.X = 0
    If ViewRect.Y < 0 Then ViewRect.Y = 0

    ' The view must be at least one eighth of the canvas and
    ' must lie within the canvas.
    If ViewRect.Width < CInt(mCanvasWidth / 8) Then ViewRect.Width = CInt(mCanvasWidth / 8)
    If ViewRect.Height < CInt(mCanvasHeight / 8) Then ViewRect.Height = CInt(mCanvasHeight / 8)
    ' A view that overruns the canvas is pushed back inside; if it is wider than the canvas, it is
    ' reset to start at 0 and take the full canvas width.
    If ViewRect.X + ViewRect.Width > mCanvasWidth Then
      ViewRect.X = mCanvasWidth - ViewRect.Width
      If ViewRect.X < 0 Then
        ViewRect.X = 0
        ViewRect.Width = mCanvasWidth
      End If
    End If
    If ViewRect.Y + ViewRect.Height > mCanvasHeight Then
      ViewRect.Y = mCanvasHeight - ViewRect.Height
      If ViewRect.Y < 0 Then
        ViewRect.Y = 0
        ViewRect.Height = mCanvasHeight
      End If
    End If
    mViewRect = ViewRect
    mViewWidth = mViewRect.Width
    mViewHeight = mViewRect.Height

    ' --------------------------------------
    'GDI+ coordinates are expressed in pixels (pels), with
    '(0,0) at the upper left corner and Y counting down.
    'In the Cartesian system Y counts up, so the view origin
    'is measured from the bottom of the canvas.
    ' --------------------------------------
    mViewLocX = mViewRect.X
    ' Example: canvas height 300 and view Y 30 give mViewLocY = 270, the bitmap row of the view's
    ' bottom edge; the view's top edge is row 270 minus the view height.
    mViewLocY = mCanvasHeight - mViewRect.Y
  End Sub

  ' converts any worldY to its equivalent in the bitmap.
  ' =====================================================================================
  Public Function WorldYToBitmap(ByVal worldY As Double) As Integer

    ' translate worldY to its first quadrant equivalent
    worldY -= mWorldRect.Y

    Dim Ypart As Integer = 0

    ' A zero or NaN world height leaves Ypart at 0, so every value maps to the view's bottom row.
    If Not (0.0 = mWorldHeight Or Double.IsNaN(mWorldHeight)) Then
      Try
        ' CInt throws when the scaled value is NaN or outside the Integer range; the handler then
        ' uses the full view height, whatever the sign of the overflow.
        Ypart = CInt(worldY * mViewHeight / mWorldHeight)
      Catch e As System.Exception
        ' overflow when mWorldHeight ~ 0
        Ypart = mViewHeight
      End Try
    End If

    ' Subtracting flips Y. Example with world (0, 0, 10, 100), view height 240 and mViewLocY 270:
    ' worldY 50 gives Ypart 120 and row 150, worldY 0 gives row 270 and worldY 100 gives row 30.
    Return (mViewLocY - Ypart)
  End Function

  ' converts any worldX to its equivalent in the bitmap.
  ' =====================================================================================
  Public Function WorldXToBitmap(ByVal worldX As Double) As Integer

    ' translate world point to its first quadrant equivalent
    worldX -= mWorldRect.X

    Dim Xpart As Integer = 0

    If Not (0.0 = mWorldWidth Or Double.IsNaN(mWorldWidth)) Then
      Try
        Xpart = CInt(worldX * mViewWidth / mWorldWidth)
      Catch e As System.Exception
        ' overflow when mWorldWidth ~ 0
        Xpart = mViewWidth
      End Try
    End If

    ' Example with world width 10, view width 320 and mViewLocX 40: worldX 5 gives Xpart 160 and
    ' column 200.
    Return (mViewLocX + Xpart)
  End Function

  ' converts any world point to its equivalent in the bitmap.
  ' =====================================================================================
  Public Function WorldToBitmap(ByVal ptF As PointF) As Point

    ' translate point to its first quadrant equivalent
    ptF.X -= mWorldRect.X
    ' Same per-axis rules as WorldXToBitmap and WorldYToBitmap. The PointF is a copy, so shifting
    ' it does not touch the caller's value.
    ptF.Y -= mWorldRect.Y

    Dim Xpart As Integer = 0
    Dim Ypart As Integer

    If Not (0.0 = mWorldWidth Or Double.IsNaN(mWorldWidth)) Then
      Try
        Xpart = CInt(ptF.X * mViewWidth / mWorldWidth)
      Catch e As System.Exception
        ' overflow when mWorldWidth ~ 0
        Xpart = mViewWidth
      End Try
    End If

    Ypart = 0
    If Not (0.0 = mWorldHeight Or Double.IsNaN(mWorldHeight)) Then
      Try
        Ypart = CInt(ptF.Y * mViewHeight / mWorldHeight)
      Catch e As System.Exception
        ' overflow when mWorldHeight ~ 0
        Ypart = mViewHeight
      End Try
    End If

    Dim X As Integer = mViewLocX + Xpart
    Dim Y As Integer = mViewLocY - Ypart
    Dim pt As New Point(X, Y)
    Return pt
  End Function

  ' =====================================================================================
  Public Function BitmapToWorld(ByVal pt As System.Drawing.Point) As System.Drawing.PointF

    ' Removes the view origin and turns Y back upward, then scales by world size over view size.
    ' Example with the values above: pixel (200, 150) gives offsets (160, 120) and world (5, 50).
    ' The forward mapping rounds to whole pixels, so a round trip can be off by up to half a
    ' pixel's worth of world units.
    Dim X As Integer = pt.X - mViewLocX
    Dim Y As Integer = mViewLocY - pt.Y

    Dim ptF As New PointF
    ptF.X = X * mWorldWidth / mViewWidth
    ptF.Y = Y * mWorldHeight / mViewHeight

    ptF.X += mWorldRect.X
    ptF.Y += mWorldRect.Y

    Return ptF
  End Function

  ' =====================================================================================
  Public Function WorldToBitmap(ByVal rectF As RectangleF) As Rectangle

    ' translate rectangle to its first quadrant equivalent
    rectF.X -= mWorldRect.X
    rectF.Y -= mWorldRect.Y

    Dim Xpart1 As Integer = 0
    Dim Xpart2 As Integer = 0

    Dim Ypart1 As Integer = 0
    Dim H As Integer

    If Not (0.0 = mWorldWidth Or Double.IsNaN(mWorldWidth)) Then
      Try
        ' Each edge has its own handler, so an overflow clamps only that edge.
        Xpart1 = CInt(rectF.Left * mViewWidth / mWorldWidth)
      Catch e As System.Exception
        Xpart1 = mViewWidth
      End Try
      Try
        Xpart2 = CInt(rectF.Right * mViewWidth / mWorldWidth)
      Catch e As System.Exception
        Xpart2 = mViewWidth
      End Try
    End If

    Ypart1 = 0
    H = 0
    If Not (0.0 = mWorldHeight Or Double.IsNaN(mWorldHeight)) Then
      Try
        Ypart1 = CInt(rectF.Top * mViewHeight / mWorldHeight)
      Catch e As System.Exception
        Ypart1 = mViewHeight
      End Try
      Try
        H = CInt(rectF.Bottom * mViewHeight / mWorldHeight)
      Catch e As System.Exception
        H = mViewHeight
      End Try
    End If

    ' Example: world (0, 0, 10, 100) with view (40, 30, 320, 240) on a 300-high canvas. Left 0 and
    ' Right 10 give columns 40 and 360, Top 0 and Bottom 100 give rows 270 and 30, so the result
    ' is Rectangle(40, 30, 320, 240).
    Xpart1 = mViewLocX + Xpart1
    Xpart2 = mViewLocX + Xpart2
    Ypart1 = mViewLocY - Ypart1
    H = mViewLocY - H

    ' After the flip, H comes from the world's upper edge and is the smaller row, so it is the
    ' Rectangle's Y, and Ypart1 - H is the height.
    Dim rect As New Rectangle(Xpart1, H, Xpart2 - Xpart1, Ypart1 - H)
    Return rect
  End Function

  ' =====================================================================================
  Public Function WorldToBitmap(ByVal polyF() As PointF) As Point()

    Dim length As Integer = polyF.Length

    ' Sized from the input, so an empty array gives an empty result. A null array throws on
    ' Length, and DrawPolygon and FillPolygon catch that.
    Dim poly() As System.Drawing.Point = New System.Drawing.Point(length - 1) {}

    Dim i As Integer
    For i = 0 To length - 1
      Dim ptF As PointF = polyF(i)
      Dim pt As Point = WorldToBitmap(ptF)
      poly(i) = pt
    Next i

    Return poly
  End Function

  ' =====================================================================================
  Public Sub DrawPoint(ByVal pen As Pen, ByVal size As Integer, ByVal ptF As PointF)

    Try
      Dim pt As Point = WorldToBitmap(ptF)
      ' The frame's pixel rectangle decides whether the point is drawn.
      Dim rect As Rectangle = WorldToBitmap(mWorldRect)

      ' Rectangle.Contains excludes the right and bottom edges, so a point mapped exactly onto the
      ' frame's right column fails here and takes the branch below, which moves it one pixel left
      ' (column 360 becomes 359 in the example above). size acts as a radius: the ellipse's box is
      ' a square of side 2 * size centred on the point.
      If rect.Contains(pt) Then
        mGraphics.DrawEllipse(pen, pt.X - size, pt.Y - size, 2 * size, 2 * size)
      ElseIf pt.X = rect.X + rect.Width Then
        pt.X -= 1
        mGraphics.DrawEllipse(pen, pt.X - size, pt.Y - size, 2 * size, 2 * size)
      End If
    Catch e As System.Exception
    End Try
  End Sub

  ' =====================================================================================
  Public Sub FillPoint(ByVal brush As Brush, ByVal size As Integer, ByVal ptF As PointF)

    Try
      Dim pt As Point = WorldToBitmap(ptF)
      ' Same placement rules as DrawPoint, but the ellipse is filled with the brush instead of
      ' outlined.
      Dim rect As Rectangle = WorldToBitmap(mWorldRect)

      If rect.Contains(pt) Then
        mGraphics.FillEllipse(brush, pt.X - size, pt.Y - size, 2 * size, 2 * size)
      ElseIf pt.X = rect.X + rect.Width Then
        pt.X -= 1
        mGraphics.FillEllipse(brush, pt.X - size, pt.Y - size, 2 * size, 2 * size)
      End If
    Catch e As System.Exception
    End Try
  End Sub

  ' Draws a horizontal line across the world rectangle at
  ' vertValue, with an optional label at its left end.
  ' =====================================================================================
  Public Sub DrawHorzLine(ByVal pen As Pen, ByVal vertValue As Single, Optional ByVal label As String = Nothing, Optional ByVal posUp As Boolean = True)

    Try
      Dim X1 As Single = mWorldRect.X
      Dim X2 As Single = mWorldRect.X + mWorldRect.Width

      Dim Y_Min As Single = mWorldRect.Y
      Dim Y_Max As Single = mWorldRect.Y + mWorldRect.Height

      ' The strict comparisons skip values lying exactly on the frame's lower or upper edge. The
      ' line spans the full world width and DrawLine clips it.
      If Y_Min < vertValue And vertValue < Y_Max Then

        Dim ptF1 As New PointF(X1, vertValue)
        Dim ptF2 As New PointF(X2, vertValue)
        DrawLine(pen, ptF1, ptF2)
        If (label IsNot Nothing) Then
          ' size of the label
          Dim stringSize As SizeF = mGraphics.MeasureString(label, mFont)
          ' position of the label
          Dim pos As Point = WorldToBitmap(ptF1)
          ' pos1, pos2, pos3 and pos4 are visible coordinates of
          ' the frame
          Dim bitmapBoundary As Rectangle = WorldToBitmap(mWorldRect)
          Dim pos1 As Integer = bitmapBoundary.X
          Dim pos2 As Integer = bitmapBoundary.X + bitmapBoundary.Width
          Dim pos3 As Integer = bitmapBoundary.Y
          Dim pos4 As Integer = bitmapBoundary.Y + bitmapBoundary.Height

          ' The label starts no further left than the frame's left column and is indented by half
          ' the text height.
          If pos.X < pos1 Then pos.X = pos1
          pos.X += CInt(stringSize.Height / 2)
          ' DrawString treats pos as the text's top-left corner. With posUp True the label
          ' therefore hangs just below the line; False raises it by its height so it sits above
          ' the line.
          If Not posUp Then pos.Y -= CInt(stringSize.Height)
          ' The brush takes the pen's colour and is disposed right after drawing.
          Using brush As Brush = New SolidBrush(pen.Color)
            mGraphics.DrawString(label, mFont, brush, pos)
          End Using
        End If
      End If
    Catch e As System.Exception
    End Try
  End Sub

  ' =====================================================================================
  Public Sub DrawLine(ByVal pen As Pen, ByVal pt1F As PointF, ByVal pt2F As PointF)

    Try
      ' p1 & p2 in rect coordinates
      Dim pt1 As Point = WorldToBitmap(pt1F)
      Dim pt2 As Point = WorldToBitmap(pt2F)
      ' rect in the bitmap
      Dim rect As Rectangle = WorldToBitmap(mWorldRect)
      Dim minX As Integer = rect.X
      ' maxX and maxY are the right and bottom edges themselves, so clipped points can land on
      ' that column or row.
      Dim maxX As Integer = rect.X + rect.Width
      Dim minY As Integer = rect.Y
      Dim maxY As Integer = rect.Y + rect.Height
      ' translate line to its rect equivalent
      If pt1.X < minX Then
        If pt2.X = pt1.X Then
          ' vertical line put at minX
          pt1.X = minX
        Else
          ' determine slope of p1 & p2 points
          Dim slopeP1P2 As Double = CDbl((pt2.Y - pt1.Y)) / CDbl((pt2.X - pt1.X))
          ' Example: pt1 (20, 100), pt2 (60, 140) and minX 40 give slope 1, so pt1 becomes (40, 1
          ' * (40 - 60) + 140) = (40, 120).
          pt1.Y = CInt(slopeP1P2 * (minX - pt2.X) + pt2.Y)
          pt1.X = minX
        End If
      End If
      If maxX < pt1.X Then
        If pt2.X = pt1.X Then
          pt1.X = maxX
        Else
          Dim slopeP1P2 As Double = CDbl((pt2.Y - pt1.Y)) / CDbl((pt2.X - pt1.X))
          pt1.Y = CInt(slopeP1P2 * (maxX - pt2.X) + pt2.Y)
          pt1.X = maxX
        End If
      End If

      ' The Y tests use the inverse slope dx/dy so X can be solved at the boundary row; the
      ' equal-Y branch keeps dy from being zero in that slope.
      If pt1.Y < minY Then
        If pt2.Y = pt1.Y Then
          ' horizontal line put at minY
          pt1.Y = minY
        Else
          ' determine slope of p1 & p2 points
          Dim slopeP1P2 As Double = CDbl((pt2.X - pt1.X)) / CDbl((pt2.Y - pt1.Y))
          pt1.X = CInt(slopeP1P2 * (minY - pt2.Y) + pt2.X)
          pt1.Y = minY
        End If
      End If
      If maxY < pt1.Y Then
        If pt2.Y = pt1.Y Then
          ' horizontal line put at maxY
          pt1.Y = maxY
        Else
          ' determine slope of p1 & p2 points
          Dim slopeP1P2 As Double = CDbl((pt2.X - pt1.X)) / CDbl((pt2.Y - pt1.Y))
          pt1.X = CInt(slopeP1P2 * (maxY - pt2.Y) + pt2.X)
          pt1.Y = maxY
        End If
      End If

      ' translate line to its rect equivalent
      If pt2.X < minX Then
        If pt2.X = pt1.X Then
          ' vertical line put at minX
          pt2.X = minX
        Else
          ' determine slope of p1 & p2
          ' points
          Dim slopeP1P2 As Double = CDbl((pt2.Y - pt1.Y)) / CDbl((pt2.X - pt1.X))
          pt2.Y = CInt(slopeP1P2 * (minX - pt1.X) + pt1.Y)
          pt2.X = minX
        End If
      End If

      If maxX < pt2.X Then
        If pt2.X = pt1.X Then
          pt2.X = maxX
        Else
          Dim slopeP1P2 As Double = CDbl((pt2.Y - pt1.Y)) / CDbl((pt2.X - pt1.X))
          pt2.Y = CInt(slopeP1P2 * (maxX - pt1.X) + pt1.Y)
          pt2.X = maxX
        End If
      End If
      If pt2.Y < minY Then
        If pt2.Y = pt1.Y Then
          ' horizontal line put at minY
          pt2.Y = minY
        Else
          ' determine slope of p1 & p2
          ' points
          Dim slopeP1P2 As Double = CDbl((pt2.X - pt1.X)) / CDbl((pt2.Y - pt1.Y))
          pt2.X = CInt(slopeP1P2 * (minY - pt1.Y) + pt1.X)
          pt2.Y = minY
        End If
      End If
      If maxY < pt2.Y Then
        If pt2.Y = pt1.Y Then
          pt2.Y = maxY
        Else
          ' determine slope of p1 & p2
          ' points
          Dim slopeP1P2 As Double = CDbl((pt2.X - pt1.X)) / CDbl((pt2.Y - pt1.Y))
          pt2.X = CInt(slopeP1P2 * (maxY - pt1.Y) + pt1.X)
          pt2.Y = maxY
        End If

      End If
      ' the last operation before draw the line
      mGraphics.DrawLine(pen, pt1, pt2)
    Catch e As System.Exception
    End Try
  End Sub

  ' =====================================================================================
  Public Sub DrawCurve(ByVal pen As Pen, ByVal curves As DataTable, ByVal curveNo As Integer)

    ' Column 0 holds the X values, column curveNo the Y values

    Try
      If curves IsNot Nothing Then

        ' curveNo must be between 1 and Count - 1, so the X column is never drawn as a Y series.
        ' Out-of-range numbers and null tables draw nothing.
        If (0 < curveNo And curveNo < curves.Columns.Count) Then
          ' Number of row
          Dim maxRow As Integer = curves.Rows.Count

          ' A curve need at least two points
          If (1 < maxRow) Then

            Dim firstRow As System.Data.DataRow = curves.Rows(0)
            Dim Sx As Single = CSng(firstRow(0))
            Dim Sy As Single = CSng(firstRow(curveNo))
            Dim PL As New PointF(Sx, Sy)
            ' Each pair of consecutive rows becomes one clipped DrawLine segment, so n rows give n
            ' - 1 segments. A cell that CSng cannot convert, such as DBNull, throws, and the outer
            ' handler ends the remaining segments.
            For iRow As Integer = 1 To maxRow - 1

              Dim Row As System.Data.DataRow = curves.Rows(iRow)
              Dim X As Single = CSng(Row(0))
              Dim Y As Single = CSng(Row(curveNo))
              Dim PN As New PointF(X, Y)
              DrawLine(pen, PL, PN)
              ' PL is to draw the straight line between the current
              ' point and its previous point
              PL = PN
            Next iRow
          End If
        End If
      End If
    Catch e As System.Exception
    End Try

  End Sub

  ' =====================================================================================
  Public Sub DrawRectangle(ByVal pen As Pen, ByVal rectF As RectangleF)

    Try
      ' Outline of the mapped rectangle, following the edge rules of WorldToBitmap(RectangleF).
      Dim rect As Rectangle = WorldToBitmap(rectF)
      mGraphics.DrawRectangle(pen, rect)
    Catch e As System.Exception
    End Try
  End Sub

  ' =====================================================================================
  Public Sub DrawFrame(ByRef pen As Pen)
    ' Outlines the whole world rectangle, which is the same area DrawLine and the point methods
    ' clip to.
    DrawRectangle(pen, mWorldRect)
  End Sub

  Public Sub FillRectangle(ByVal brush As Brush, ByVal rectF As RectangleF)
    Try
      Dim rect As Rectangle = WorldToBitmap(rectF)
      mGraphics.FillRectangle(brush, rect)

    Catch e As System.Exception
    End Try
  End Sub

  Public Sub FillFrame(ByRef brush As Brush)
    ' Fills the same frame area that DrawFrame outlines.
    FillRectangle(brush, mWorldRect)
  End Sub

  Public Sub DrawPolygon(ByVal pen As Pen, ByVal polyF() As PointF)
    Try
      ' Each vertex is mapped on its own; the polygon is not clipped to the frame.
      Dim poly() As Point = WorldToBitmap(polyF)
      mGraphics.DrawPolygon(pen, poly)
    Catch e As System.Exception
    End Try
  End Sub

  Public Sub FillPolygon(ByVal brush As Brush, ByVal polyF() As PointF)
    Try
      Dim poly() As Point = WorldToBitmap(polyF)
      mGraphics.FillPolygon(brush, poly)
    Catch e As System.Exception
    End Try
  End Sub

  ' =====================================================================================
  Public Function Contains(ByVal bitmapPoint As Point) As Boolean

    ' Convert Bitmap Y point into first quadrant Y point
    Dim pt As New Point(bitmapPoint.X, mCanvasHeight - bitmapPoint.Y)
    ' mViewRect measures Y from the canvas bottom, so the bitmap Y is flipped first. Example on a
    ' 300-high canvas with view (40, 30, 320, 240): bitmap (100, 100) becomes (100, 200), which is
    ' inside. Because the far edge is excluded, bitmap row 30 (flipped to 270) is outside, while
    ' row 270 (flipped to 30) is inside.
    Return mViewRect.Contains(pt)
  End Function
End Class
