Imports DataStore

''' <summary>
''' The drawing frame of ctl_Graph2D and ctl_Contour2D. A subclass's DrawImage draws into a new
''' bitmap through mGraphics (ClearCanvas), shows it as the Image (ShowCanvas) and releases the
''' Graphics (DisposeGraphics). DrawImage runs when the control gets its handle and on every
''' resize.
''' </summary>
Public Class ctl_Canvas2D
  Inherits ex_PictureBox

  Private mBitmap As Bitmap

  Protected mGraphics As Graphics
  ' The drawing area. ClearCanvas resets it to the whole bitmap on every draw.
  Protected mLeft As Single
  Protected mTop As Single
  Protected mWidth As Single
  Protected mHeight As Single

  ' The subclasses' ScaleFonts rebuild these from mFont's family on every draw.
  Protected mFont As Font = Control.DefaultFont
  Protected mBold As Font
  Protected mCourier As Font
  Protected mFontAdjustment As Single = 0

  ' Tick steps in display units, filled by Utilities.Scale125.
  Protected mMajorTickX As Double
  Protected mMinorTickX As Double
  Protected mMajorTickY As Double
  Protected mMinorTickY As Double

  Protected mBlackPen1 As Pen = Utilities.BlackPen1()
  Protected mBlackPen2 As Pen = Utilities.BlackPen2()
  Protected mBlackDashedPen2 As Pen = Utilities.BlackDashedPen2()
  Protected mWhitePen2 As Pen = Utilities.WhitePen2()
  Protected mBlackBrush As Brush = Utilities.BlackSolidBrush()

  Protected WithEvents mUnitsSystem As UnitsSystem = UnitsSystem.Instance()
  Protected mTranslator As Translator = Translator.Instance()

  ' Text gathered for the clipboard.
  Protected mClipboardText As String = ""

  Protected WithEvents PictureBoxMenu As New ContextMenu
  Protected ToolTip As New System.Windows.Forms.ToolTip

  ''' <summary>
  ''' Entry 0 is the grid and unkeyed curve colour, the later entries colour keyed curves in turn.
  ''' </summary>
  Private mPalette() As Drawing.Color = {Drawing.Color.Black, Drawing.Color.Blue, Drawing.Color.Red, _
    Drawing.Color.Green, Drawing.Color.Magenta, Drawing.Color.DarkOrange, Drawing.Color.DarkCyan, Drawing.Color.Brown}

  Public Sub New()
    MyBase.New()
    Me.ContextMenu = PictureBoxMenu
  End Sub

  Public Property FontAdjustment() As Single
    Get
      Return mFontAdjustment
    End Get
    Set(ByVal Value As Single)
      mFontAdjustment = Value
    End Set
  End Property

  ''' <summary>
  ''' Palette colour; indexes past the end wrap round.
  ''' </summary>
  Public ReadOnly Property Color(Optional ByVal index As Integer = 0) As Drawing.Color
    Get
      Return mPalette(index Mod mPalette.Length)
    End Get
  End Property

  ''' <summary>
  ''' Draws the image; the subclasses override it.
  ''' </summary>
  Public Overridable Sub DrawImage()
  End Sub

  Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
    MyBase.OnHandleCreated(e)
    DrawImage()
  End Sub

  Protected Overrides Sub OnResize(ByVal e As EventArgs)
    MyBase.OnResize(e)
    DrawImage()
  End Sub

#Region " Canvas "

  ''' <summary>
  ''' Starts a white bitmap the size of the control, with the drawing area set to all of it.
  ''' </summary>
  Protected Sub ClearCanvas()
    DisposeCanvas()
    mBitmap = New Bitmap(Me.Width, Me.Height)
    mGraphics = Graphics.FromImage(mBitmap)
    mGraphics.Clear(Drawing.Color.White)
    mLeft = 0
    mTop = 0
    mWidth = mBitmap.Width
    mHeight = mBitmap.Height
  End Sub

  ''' <summary>
  ''' Shows the drawn bitmap as the Image and releases the image it replaces.
  ''' </summary>
  Protected Sub ShowCanvas()
    Dim oldImage As Image = Me.Image
    Me.Image = mBitmap
    mBitmap = Nothing
    If Not oldImage Is Nothing Then oldImage.Dispose()
  End Sub

  ''' <summary>
  ''' Drops a bitmap that has not been shown.
  ''' </summary>
  Protected Sub DisposeCanvas()
    If Not mBitmap Is Nothing Then
      mBitmap.Dispose()
      mBitmap = Nothing
    End If
  End Sub

  Protected Sub DisposeGraphics()
    If Not mGraphics Is Nothing Then
      mGraphics.Dispose()
      mGraphics = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Releases the Graphics, the bitmap and the shown image when the control is disposed.
  ''' </summary>
  Protected Sub DisposeOfCanvas()
    DisposeGraphics()
    DisposeCanvas()
    If Not Me.Image Is Nothing Then
      Me.Image.Dispose()
      Me.Image = Nothing
    End If
  End Sub

  Protected Sub DrawBorderLine(ByVal pen As Pen)
    mGraphics.DrawRectangle(pen, 0, 0, mBitmap.Width - 1, mBitmap.Height - 1)
  End Sub

  ''' <summary>
  ''' Draws text with its top left corner at (x, y). Vertical text runs up from (x, y + text
  ''' width), so it spans y to y + text width. The callers always pass False for _flag, which
  ''' nothing here reads.
  ''' </summary>
  Protected Sub AddText(ByVal text As String, ByVal font As Font, ByVal textColor As Drawing.Color, _
      ByVal x As Integer, ByVal y As Integer, ByVal _flag As Boolean, ByVal vertical As Boolean)
    Dim brush As New SolidBrush(textColor)
    If vertical Then
      Dim size As SizeF = mGraphics.MeasureString(text, font)
      mGraphics.TranslateTransform(x, y + size.Width)
      mGraphics.RotateTransform(-90)
      mGraphics.DrawString(text, font, brush, 0, 0)
      mGraphics.ResetTransform()
    Else
      mGraphics.DrawString(text, font, brush, x, y)
    End If
    brush.Dispose()
  End Sub

#End Region
#Region " Clipboard, Menu and Mouse "

  Protected Sub ClearClipboardText()
    mClipboardText = ""
  End Sub

  ''' <summary>
  ''' Rebuilds the menu each time it opens: Copy image once an image exists. The subclasses add
  ''' their own items after these.
  ''' </summary>
  Protected Overridable Sub PictureBoxMenu_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles PictureBoxMenu.Popup
    PictureBoxMenu.MenuItems.Clear()
    If Not Me.Image Is Nothing Then
      PictureBoxMenu.MenuItems.Add(mTranslator.tCopyImage.Translated(0), AddressOf CopyImage_Click)
    End If
  End Sub

  Private Sub CopyImage_Click(ByVal sender As Object, ByVal e As EventArgs)
    Clipboard.SetDataObject(Me.Image, True)
  End Sub

  ''' <summary>
  ''' Outside any subclass tooltip area the cursor returns to the default arrow.
  ''' </summary>
  Protected Overridable Sub PictureBox_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
    Me.Cursor = Cursors.Default
  End Sub

#End Region

End Class
