' Adds Windows Forms menu commands that copy or save the images and data of visible picture-box
' and graph controls, supplies GDI+ pens and brushes, draws axes, curves and shapes onto bitmaps,
' tests polygon containment, and splices single-frame GIFs into an animation. Each menu item
' carries its control's AccessibleName or Name as its text, and the click handler climbs to the
' MainMenu, takes its form and searches that form again by this text, so both steps must produce
' and match the same string. Each drawing routine creates a Graphics on the caller's bitmap and
' disposes it before returning. The GIF routines save a frame through Image.Save, cut it into
' blocks at offsets read from the frame, and reassemble the blocks with a delay time written into
' the graphic control extension.
Imports DataStore
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging

Public Module Utilities

  ''' <summary>
  ''' Offsets count bytes from the start of a saved GIF, and each Size is a length in bytes, so
  ''' every offset is the previous one plus its size.
  ''' </summary>
  Public Const GifHeader As Integer = &H0
  Public Const GifHeaderSignature As Integer = &H0
  Public Const GifHeaderSignatureSize As Integer = 3
  Public Const GifHeaderVersion As Integer = GifHeaderSignature + GifHeaderSignatureSize
  Public Const GifHeaderVersionSize As Integer = 3
  ''' <summary>
  ''' The header is 0 + 3 + 3 = 6 bytes: three signature bytes, then three version bytes.
  ''' </summary>
  Public Const GifHeaderSize As Integer = GifHeaderVersion + GifHeaderVersionSize

  ''' <summary>
  ''' The logical screen descriptor starts at byte 6: width at 6-7, height at 8-9, packed fields at
  ''' 10, background index at 11, aspect ratio at 12.
  ''' </summary>
  Public Const GifLogicalScreenDescriptor As Integer = GifHeader + GifHeaderSize
  Public Const GifLsdLogicalScreenWidth As Integer = GifLogicalScreenDescriptor
  Public Const GifLsdLogicalScreenWidthSize As Integer = 2
  Public Const GifLsdLogicalScreenHeight As Integer = GifLsdLogicalScreenWidth + GifLsdLogicalScreenWidthSize
  Public Const GifLsdLogicalScreenHeightSize As Integer = 2
  Public Const GifLsdPackedFields As Integer = GifLsdLogicalScreenHeight + GifLsdLogicalScreenHeightSize
  Public Const GifLsdPackedFieldsSize As Integer = 1
  Public Const GifLsdBackgroundColorIndex As Integer = GifLsdPackedFields + GifLsdPackedFieldsSize
  Public Const GifLsdBackgroundColorIndexSize As Integer = 1
  Public Const GifLsdPixelAspectRatio As Integer = GifLsdBackgroundColorIndex + GifLsdBackgroundColorIndexSize
  Public Const GifLsdPixelAspectRatioSize As Integer = 1
  ''' <summary>
  ''' 12 + 1 - 6 gives a descriptor length of 7, so the block ends just before byte 13.
  ''' </summary>
  Public Const GifLogicalScreenDescriptorSize As Integer = GifLsdPixelAspectRatio + GifLsdPixelAspectRatioSize - GifLogicalScreenDescriptor
  ''' <summary>
  ''' This is the fixed 3-bit size field that the constant layout assumes; GetGifColorTableEnd reads
  ''' the real field from the frame instead.
  ''' </summary>
  Public Const SizeOfGlobalColorTable As Integer = &H7

  Public Const GifGlobalColorTable As Integer = GifLogicalScreenDescriptor + GifLogicalScreenDescriptorSize
  ''' <summary>
  ''' 3 * 2^(7 + 1) = 768 bytes, which is three bytes per entry for 256 entries, placed from byte 13
  ''' through byte 780.
  ''' </summary>
  Public Const GifGlobalColorTableSize As Integer = 3 * 2 ^ (SizeOfGlobalColorTable + 1)

  ''' <summary>
  ''' Every offset from here on holds only when the saved GIF has exactly this 768-byte color table
  ''' followed directly by the graphic control extension. A smaller table, or any other block in
  ''' between, shifts the real positions, so the GetGif functions read them from the frame.
  ''' </summary>
  Public Const GifGraphicControlExtension As Integer = GifGlobalColorTable + GifGlobalColorTableSize
  ''' <summary>
  ''' The extension spans bytes 781-788, a size of 8.
  ''' </summary>
  Public Const GifGceIntroducer As Integer = GifGraphicControlExtension
  Public Const GifGceIntroducerSize As Integer = 1
  Public Const GifGceLabel As Integer = GifGceIntroducer + GifGceIntroducerSize
  Public Const GifGceLabelSize As Integer = 1
  ''' <summary>
  ''' Inside the extension, the introducer and label are at 781-782, the block size is at 783, the
  ''' packed fields at 784, the delay at 785-786, the transparent index at 787 and the terminator at
  ''' 788.
  ''' </summary>
  Public Const GifGceBlockSize As Integer = GifGceLabel + GifGceLabelSize
  Public Const GifGceBlockSizeSize As Integer = 1
  Public Const GifGcePackedFields As Integer = GifGceBlockSize + GifGceBlockSizeSize
  Public Const GifGcePackedFieldsSize As Integer = 1
  Public Const GifGceDelayTime As Integer = GifGcePackedFields + GifGcePackedFieldsSize
  Public Const GifGceDelayTimeSize As Integer = 2
  Public Const GifGceTransparentColorIndex As Integer = GifGceDelayTime + GifGceDelayTimeSize
  Public Const GifGceTransparentColorIndexSize As Integer = 1
  Public Const GifGceBlockTerminator As Integer = GifGceTransparentColorIndex + GifGceTransparentColorIndexSize
  Public Const GifGceBlockTerminatorSize As Integer = 1
  ''' <summary>
  ''' 788 + 1 - 781 = 8; GetGifImageStart skips exactly this many bytes when a frame carries the
  ''' extension.
  ''' </summary>
  Public Const GifGraphicControlExtensionSize As Integer = GifGceBlockTerminator + GifGceBlockTerminatorSize - GifGraphicControlExtension

  ''' <summary>
  ''' GetGifImageStart checks the frame for these first two bytes, and GetGifGraphicControlExtension
  ''' puts all three at the front of a new extension when a frame has none.
  ''' </summary>
  Public Const GceIntroducer As Byte = &H21
  Public Const GceLabel As Byte = &HF9
  Public Const GceBlockSize As Byte = &H4

  ' IMAGE DESCRIPTOR Constants
  Public Const GifImageDescriptor As Integer = GifGraphicControlExtension + GifGraphicControlExtensionSize
  ''' <summary>
  ''' The descriptor spans bytes 789-798, a size of 10.
  ''' </summary>
  Public Const GifIdSeparator As Integer = GifImageDescriptor
  Public Const GifIdSeparatorSize As Integer = 1
  Public Const GifIdLeftPosition As Integer = GifIdSeparator + GifIdSeparatorSize
  Public Const GifIdLeftPositionSize As Integer = 2
  Public Const GifIdRightPosition As Integer = GifIdLeftPosition + GifIdLeftPositionSize
  Public Const GifIdRightPositionSize As Integer = 2
  Public Const GifIdWidth As Integer = GifIdRightPosition + GifIdRightPositionSize
  Public Const GifIdWidthSize As Integer = 2
  Public Const GifIdHeight As Integer = GifIdWidth + GifIdWidthSize
  Public Const GifIdheightSize As Integer = 2
  Public Const GifIdPackedFields As Integer = GifIdHeight + GifIdheightSize
  Public Const GifIdPackedFieldsSize As Integer = 1
  ''' <summary>
  ''' 798 + 1 - 789 = 10, the length that GetGifImageDescriptor copies.
  ''' </summary>
  Public Const GifImageDescriptorSize As Integer = GifIdPackedFields + GifIdPackedFieldsSize - GifImageDescriptor

  Public Const IDSeparator As Byte = &H2C

  ''' <summary>
  ''' In the fixed layout the image data starts at 799: the code size byte at 799, the first
  ''' sub-block length at 800, and data bytes from 801.
  ''' </summary>
  Public Const GifLzwData As Integer = GifImageDescriptor + GifImageDescriptorSize
  Public Const GifLzwCodeSize As Integer = GifLzwData
  Public Const GifLzwCodeSizeSize As Integer = 1
  Public Const GifLzwBlockSize As Integer = GifLzwData + GifLzwCodeSizeSize
  Public Const GifLzwBlockSizeSize As Integer = 1
  Public Const GifLzwDataBytes As Integer = GifLzwBlockSize + GifLzwBlockSizeSize

  Public Const LzwCodeSize As Byte = 8

  ''' <summary>
  ''' AppendToGifAnimation searches backward for this byte to find where the existing animation
  ''' ends.
  ''' </summary>
  Public Const GifTrailer As Byte = &H3B

  ''' <summary>
  ''' These 19 bytes are written once, between the global color table and the first frame's
  ''' extension, by CreateGifAnimation. AppendToGifAnimation keeps them because it copies the whole
  ''' existing prefix.
  ''' </summary>
  Public NetAppEx() As Byte = {&H21, &HFF, &HB, &H4E, &H45, &H54, _
        &H53, &H43, &H41, &H50, &H45, &H32, &H2E, &H30, &H3, _
        &H1, &H1, &H0, &H0}


  ''' <summary>
  ''' AddPictureBoxCopyItems
  ''' </summary>
  Public Sub AddPictureBoxCopyItems(ByVal _menu As MenuItem, ByVal _control As Control)
    ' An invisible control is skipped along with its whole subtree, so hidden picture boxes get no
    ' menu entry.
    If _control.Visible Then
      ' The test matches the class itself or any subclass. A matching control's children are not
      ' searched, and any other control is descended into.
      If _control.GetType Is GetType(GraphingUI.ex_PictureBox) Or _control.GetType.IsSubclassOf(GetType(GraphingUI.ex_PictureBox)) Then
        Dim _PictureBox As GraphingUI.ex_PictureBox = CType(_control, GraphingUI.ex_PictureBox)
        If _PictureBox IsNot Nothing Then
          ' A side of at least 20 pixels is enough for an entry: a 25x5 image gets one and a 10x10
          ' image does not.
          If 20 <= _PictureBox.Image.Width Or 20 <= _PictureBox.Image.Height Then
            ' AccessibleName is preferred over Name. FindPictureBox later compares the item text
            ' against AccessibleName, Name and Text, so the item text must stay one of these
            ' values.
            If _control.AccessibleName <> String.Empty Then
              _menu.MenuItems.Add(_control.AccessibleName, AddressOf CopyImage_Click)
            Else
              _menu.MenuItems.Add(_control.Name, AddressOf CopyImage_Click)
            End If
          End If
        End If
      Else
        ' The tree is walked depth-first in Controls order, so the menu items come in that order.
        For Each ctl As Control In _control.Controls
          AddPictureBoxCopyItems(_menu, ctl)
        Next
      End If
    End If
  End Sub
  Private Sub CopyImage_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Only a sender whose exact type is MenuItem is handled; any other sender makes the click do
    ' nothing.
    If sender.GetType Is GetType(MenuItem) Then
      Dim _subMenu As MenuItem = CType(sender, MenuItem)
      Dim _name As String = _subMenu.Text
      ' The loop climbs parent menus until it reaches the MainMenu, because only the MainMenu can
      ' supply the form to search. The item must therefore sit somewhere beneath a form's
      ' MainMenu.
      While _subMenu.Parent.GetType IsNot GetType(MainMenu)
        _subMenu = CType(_subMenu.Parent, MenuItem)
      End While
      Dim _mainMenu As MainMenu = CType(_subMenu.Parent, MainMenu)
      Dim _form As Form = _mainMenu.GetForm
      ' Matches the item text against AccessibleName, Name or Text, and only visible controls are
      ' searched.
      Dim _PictureBox As PictureBox = FindPictureBox(_name, _form)
      If _PictureBox IsNot Nothing Then
        If _PictureBox.Image IsNot Nothing Then
          ' Only a box that has an image puts anything on the clipboard. The one-argument
          ' SetDataObject does not keep the data after the application exits.
          Clipboard.SetDataObject(_PictureBox.Image)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' AddPictureBoxSaveItems
  ''' </summary>
  Public Sub AddPictureBoxSaveItems(ByVal _menu As MenuItem, ByVal _control As Control)
    ' This follows the same visibility, type and 20-pixel rules as AddPictureBoxCopyItems, but it
    ' builds a submenu for each control instead of a single item.
    If _control.Visible Then
      If _control.GetType Is GetType(GraphingUI.ex_PictureBox) Or _control.GetType.IsSubclassOf(GetType(GraphingUI.ex_PictureBox)) Then
        Dim _PictureBox As GraphingUI.ex_PictureBox = CType(_control, GraphingUI.ex_PictureBox)
        If _PictureBox IsNot Nothing Then
          If 20 <= _PictureBox.Image.Width Or 20 <= _PictureBox.Image.Height Then
            Dim _subMenu As MenuItem
            If _control.AccessibleName <> String.Empty Then
              _subMenu = _menu.MenuItems.Add(_control.AccessibleName)
            Else
              _subMenu = _menu.MenuItems.Add(_control.Name)
            End If
            ' All four items share one handler. SaveImage_Click tells them apart only by the
            ' "GIF", "JPEG" and "Tiff" prefixes of their captions, and any other caption, Bitmap
            ' included, saves as BMP.
            _subMenu.MenuItems.Add("Bitmap (*.bmp)...", AddressOf SaveImage_Click)
            _subMenu.MenuItems.Add("GIF (*.gif)...", AddressOf SaveImage_Click)
            _subMenu.MenuItems.Add("JPEG (*.jpeg)...", AddressOf SaveImage_Click)
            _subMenu.MenuItems.Add("Tiff (*.tiff)...", AddressOf SaveImage_Click)
          End If
        End If
      Else
        For Each ctl As Control In _control.Controls
          AddPictureBoxSaveItems(_menu, ctl)
        Next
      End If
    End If
  End Sub
  Private Sub SaveImage_Click(ByVal sender As Object, ByVal e As EventArgs)
    If sender.GetType Is GetType(MenuItem) Then
      Dim _subMenuClick As MenuItem = CType(sender, MenuItem)
      Dim _clickName As String = _subMenuClick.Text
      ' The clicked item's parent is the per-control submenu, and its text is the name that
      ' FindPictureBox searches for.
      Dim _subMenu As MenuItem = CType(_subMenuClick.Parent, MenuItem)
      Dim _controlName As String = _subMenu.Text

      ' The item text has already been captured, so the same variable can be reused to climb to
      ' the MainMenu.
      While _subMenuClick.Parent.GetType IsNot GetType(MainMenu)
        _subMenuClick = CType(_subMenuClick.Parent, MenuItem)
      End While
      Dim _mainMenu As MainMenu = CType(_subMenuClick.Parent, MainMenu)
      Dim _form As Form = _mainMenu.GetForm

      ' If several visible boxes share this text, the first one found depth-first is saved.
      Dim _control As PictureBox = FindPictureBox(_controlName, _form)
      If _control IsNot Nothing Then
        If _control.GetType Is GetType(GraphingUI.ex_PictureBox) Or _control.GetType.IsSubclassOf(GetType(GraphingUI.ex_PictureBox)) Then
          Dim _PictureBox As GraphingUI.ex_PictureBox = CType(_control, GraphingUI.ex_PictureBox)
          If _PictureBox.Image IsNot Nothing Then
            ' The image format is chosen by caption prefix, and the match is case-sensitive.
            If _clickName.StartsWith("GIF") Then
              _PictureBox.SaveImageAsFile(ImageFormat.Gif)
            ElseIf _clickName.StartsWith("JPEG") Then
              _PictureBox.SaveImageAsFile(ImageFormat.Jpeg)
            ElseIf _clickName.StartsWith("Tiff") Then
              _PictureBox.SaveImageAsFile(ImageFormat.Tiff)
            Else
              _PictureBox.SaveImageAsFile(ImageFormat.Bmp)
            End If
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' FindPictureBox
  ''' </summary>
  Public Function FindPictureBox(ByVal _name As String, ByVal _control As Control) As GraphingUI.ex_PictureBox
    ' This is a depth-first search that returns the first visible match. A hidden control hides
    ' its whole subtree, and the method returns Nothing when no match is found.
    If _control.Visible Then
      If _control.GetType Is GetType(GraphingUI.ex_PictureBox) Or _control.GetType.IsSubclassOf(GetType(GraphingUI.ex_PictureBox)) Then
        ' A match on any of the three properties is enough, so a control whose Text equals another
        ' control's Name can be found first.
        If _control.AccessibleName = _name Or _control.Name = _name Or _control.Text = _name Then
          Dim _PictureBox As GraphingUI.ex_PictureBox = CType(_control, GraphingUI.ex_PictureBox)
          Return _PictureBox
        End If
      Else
        ' Only controls of other types are descended into. A picture box whose name does not match
        ' ends that branch without searching its children.
        For Each ctl As Control In _control.Controls
          Dim _PictureBox As GraphingUI.ex_PictureBox = FindPictureBox(_name, ctl)
          If _PictureBox IsNot Nothing Then Return _PictureBox
        Next
      End If
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' AddCtlGraph2DCopyItems
  ''' </summary>
  Public Sub AddCtlGraph2DCopyItems(ByVal _menu As MenuItem, ByVal _control As Control)
    ' Graph controls get an entry without any size check, and the entry copies their data rather
    ' than an image.
    If _control.Visible Then
      If _control.GetType Is GetType(GraphingUI.ctl_Graph2D) Or _control.GetType.IsSubclassOf(GetType(GraphingUI.ctl_Graph2D)) Then
        If _control.AccessibleName <> String.Empty Then
          _menu.MenuItems.Add(_control.AccessibleName, AddressOf CopyData_Click)
        Else
          _menu.MenuItems.Add(_control.Name, AddressOf CopyData_Click)
        End If
      Else
        For Each ctl As Control In _control.Controls
          AddCtlGraph2DCopyItems(_menu, ctl)
        Next
      End If
    End If
  End Sub
  Private Sub CopyData_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    If sender.GetType Is GetType(MenuItem) Then
      Dim _subMenu As MenuItem = CType(sender, MenuItem)
      Dim _name As String = _subMenu.Text

      While _subMenu.Parent.GetType IsNot GetType(MainMenu)
        _subMenu = CType(_subMenu.Parent, MenuItem)
      End While
      Dim _mainMenu As MainMenu = CType(_subMenu.Parent, MainMenu)
      Dim _form As Form = _mainMenu.GetForm

      ' The lookup uses the item text, as with picture boxes. A control that has been hidden since
      ' the menu was built is not found, and the click then does nothing.
      Dim _ctlGraph2D As ctl_Graph2D = FindCtlGraph2D(_name, _form)
      If _ctlGraph2D IsNot Nothing Then
        _ctlGraph2D.CopyDataToClipboard()
      End If
    End If
  End Sub

  ''' <summary>
  ''' FindCtlGraph2D
  ''' </summary>
  Public Function FindCtlGraph2D(ByVal _name As String, ByVal _control As Control) As GraphingUI.ctl_Graph2D
    ' This follows the same depth-first, first-match, visible-only rules as FindPictureBox.
    If _control.Visible Then
      If _control.GetType Is GetType(GraphingUI.ctl_Graph2D) Or _control.GetType.IsSubclassOf(GetType(GraphingUI.ctl_Graph2D)) Then
        If _control.AccessibleName = _name Or _control.Name = _name Or _control.Text = _name Then
          Dim _ctlGraph2D As ctl_Graph2D = CType(_control, ctl_Graph2D)
          Return _ctlGraph2D
        End If
      Else
        For Each ctl As Control In _control.Controls
          Dim _ctlGraph2D As GraphingUI.ctl_Graph2D = FindCtlGraph2D(_name, ctl)
          If _ctlGraph2D IsNot Nothing Then Return _ctlGraph2D
        Next
      End If
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' AddCtlContour2DCopyItems
  ''' </summary>
  Public Sub AddCtlContour2DCopyItems(ByVal _menu As MenuItem, ByVal _control As Control)
    ' Contour controls are found and named the same way, and their entries copy the contour grid.
    If _control.Visible Then
      If _control.GetType Is GetType(GraphingUI.ctl_Contour2D) Or _control.GetType.IsSubclassOf(GetType(GraphingUI.ctl_Contour2D)) Then
        If _control.AccessibleName <> String.Empty Then
          _menu.MenuItems.Add(_control.AccessibleName, AddressOf CopyGridData_Click)
        Else
          _menu.MenuItems.Add(_control.Name, AddressOf CopyGridData_Click)
        End If
      Else
        For Each ctl As Control In _control.Controls
          AddCtlContour2DCopyItems(_menu, ctl)
        Next
      End If
    End If
  End Sub
  Private Sub CopyGridData_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    If sender.GetType Is GetType(MenuItem) Then
      Dim _subMenu As MenuItem = CType(sender, MenuItem)
      Dim _name As String = _subMenu.Text

      While _subMenu.Parent.GetType IsNot GetType(MainMenu)
        _subMenu = CType(_subMenu.Parent, MenuItem)
      End While
      Dim _mainMenu As MainMenu = CType(_subMenu.Parent, MainMenu)
      Dim _form As Form = _mainMenu.GetForm

      ' CopyContourGridToClipboard runs only when a visible contour control with this text still
      ' exists.
      Dim _ctlContour2D As ctl_Contour2D = FindCtlContour2D(_name, _form)
      If _ctlContour2D IsNot Nothing Then
        _ctlContour2D.CopyContourGridToClipboard()
      End If
    End If
  End Sub

  ''' <summary>
  ''' FindCtlContour2D
  ''' </summary>
  Public Function FindCtlContour2D(ByVal _name As String, ByVal _control As Control) As GraphingUI.ctl_Contour2D
    ' This follows the same depth-first, first-match, visible-only rules as FindPictureBox.
    If _control.Visible Then
      If _control.GetType Is GetType(GraphingUI.ctl_Contour2D) Or _control.GetType.IsSubclassOf(GetType(GraphingUI.ctl_Contour2D)) Then
        If _control.AccessibleName = _name Or _control.Name = _name Or _control.Text = _name Then
          Dim _ctlContour2D As ctl_Contour2D = CType(_control, ctl_Contour2D)
          Return _ctlContour2D
        End If
      Else
        For Each ctl As Control In _control.Controls
          Dim _ctlContour2D As GraphingUI.ctl_Contour2D = FindCtlContour2D(_name, ctl)
          If _ctlContour2D IsNot Nothing Then Return _ctlContour2D
        Next
      End If
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' BlackSolidBrush
  ''' </summary>
  Public Function BlackSolidBrush() As SolidBrush
    ' Each brush and pen function returns a new GDI object on every call, and the caller owns it
    ' and must dispose it, as DrawAxes and DrawPoint do.
    Return New SolidBrush(Color.Black)
  End Function

  ''' <summary>
  ''' WhiteSolidBrush
  ''' </summary>
  Public Function WhiteSolidBrush() As SolidBrush
    Return New SolidBrush(Color.White)
  End Function

  ''' <summary>
  ''' GraySolidBrush
  ''' </summary>
  Public Function GraySolidBrush() As SolidBrush
    ' In high contrast the gray brushes and pens all use the system text color, so the drawn marks
    ' stay visible against the system background.
    If SystemInformation.HighContrast Then
      Return New SolidBrush(SystemColors.ControlText)
    Else
      Return New SolidBrush(Color.Gray)
    End If
  End Function

  ''' <summary>
  ''' DarkGraySolidBrush
  ''' </summary>
  Public Function DarkGraySolidBrush() As SolidBrush
    If SystemInformation.HighContrast Then
      Return New SolidBrush(SystemColors.ControlText)
    Else
      Return New SolidBrush(Color.FromArgb(64, 64, 64))
    End If
  End Function

  ''' <summary>
  ''' BlackPen1
  ''' </summary>
  Public Function BlackPen1() As Pen
    Return New Pen(Color.Black, 1)
  End Function

  ''' <summary>
  ''' BlackPen2
  ''' </summary>
  Public Function BlackPen2() As Pen
    Return New Pen(Color.Black, 2)
  End Function

  ''' <summary>
  ''' BlackDashedPen2
  ''' </summary>
  Public Function BlackDashedPen2() As Pen
    ' The dash style is set on the new pen only, so no other pen is affected.
    Dim _pen As Pen = New Pen(Color.Black, 2)
    _pen.DashStyle = Drawing2D.DashStyle.Dash
    Return _pen
  End Function

  ''' <summary>
  ''' WhitePen1
  ''' </summary>
  Public Function WhitePen1() As Pen
    Return New Pen(Color.White, 1)
  End Function

  ''' <summary>
  ''' WhitePen2
  ''' </summary>
  Public Function WhitePen2() As Pen
    Return New Pen(Color.White, 2)
  End Function

  ''' <summary>
  ''' DarkGrayPen
  ''' </summary>
  Public Function DarkGrayPen() As Pen
    ' Only the high-contrast case uses ControlText. Otherwise the pen takes the system's dark
    ' control color, which changes with the user's color scheme.
    If SystemInformation.HighContrast Then
      Return New Pen(SystemColors.ControlText)
    Else
      Return New Pen(SystemColors.ControlDark)
    End If
  End Function

  ''' <summary>
  ''' GrayPen1
  ''' </summary>
  Public Function GrayPen1() As Pen
    ' In the normal case this uses the plain Control system color, which is the same color as
    ' standard control surfaces.
    If SystemInformation.HighContrast Then
      Return New Pen(SystemColors.ControlText)
    Else
      Return New Pen(SystemColors.Control)
    End If
  End Function

  ''' <summary>
  ''' GrayPen2
  ''' </summary>
  Public Function GrayPen2() As Pen
    If SystemInformation.HighContrast Then
      Return New Pen(SystemColors.ControlText, 2)
    Else
      Return New Pen(SystemColors.Control, 2)
    End If
  End Function

  ''' <summary>
  ''' LightGrayPen
  ''' </summary>
  Public Function LightGrayPen() As Pen
    If SystemInformation.HighContrast Then
      Return New Pen(SystemColors.ControlText)
    Else
      Return New Pen(SystemColors.ControlLight)
    End If
  End Function

  ''' <summary>
  ''' DrawAxes 
  ''' </summary>
  Public Sub DrawAxes(ByRef _bitmap As Bitmap, ByVal _quadrant As QuadrantSelections, _
      ByVal _xAxis As Axis, ByVal _yAxis As Axis, ByVal _offset As Integer, ByVal _font As Font)
    ' All drawing goes into the caller's bitmap. The ByRef parameter is never reassigned, so the
    ' caller's reference stays the same.
    Dim _graphics As Graphics = Graphics.FromImage(_bitmap)
    Dim _pen As Pen = Utilities.DarkGrayPen
    Dim _brush As SolidBrush = Utilities.DarkGraySolidBrush

    Dim _x1, _x2, _y1 As Single
    ' UpperRight places the origin at (offset, height - offset) with y growing upward, and
    ' LowerRight places it at (offset, offset) with y growing downward. For a 200x100 bitmap with
    ' offset 20 and UpperRight, the horizontal axis is drawn at y = 80 and the vertical axis at x
    ' = 20. Other enum values leave both at 0.
    Select Case _quadrant
    Case QuadrantSelections.UpperRight
      _x1 = _offset
      _y1 = _bitmap.Height - _offset
    Case QuadrantSelections.LowerRight
      _x1 = _offset
      _y1 = _offset
    End Select
    ' Both axis lines run across the full bitmap, including the margin on the far side of the
    ' origin.
    _x2 = _bitmap.Width
    Dim _y2 As Single = _bitmap.Height
    _graphics.DrawLine(_pen, 0, _y1, _x2, _y1)
    _graphics.DrawLine(_pen, _x1, 0, _x1, _y2)

    ' Axis Labels
    Dim _stringFormat As StringFormat = New StringFormat(StringFormatFlags.DirectionVertical)
    Dim _size As SizeF = New SizeF(0, 0)

    ' The x-axis label is placed 4 pixels right of the vertical axis. It sits just under the
    ' horizontal axis in UpperRight and at the top edge in LowerRight.
    _size = _graphics.MeasureString(_xAxis.AxisLabel, _font)
    Select Case _quadrant
    Case QuadrantSelections.UpperRight
      _x2 = _x1 + 4
      _y2 = _y1 + 1
    Case QuadrantSelections.LowerRight
      _x2 = _x1 + 4
      _y2 = 0
    End Select
    ' A label is drawn only when it is neither Nothing nor empty, and this applies to all four
    ' labels.
    If (_xAxis.AxisLabel IsNot Nothing AndAlso _xAxis.AxisLabel <> "") Then _graphics.DrawString(_xAxis.AxisLabel, _font, _brush, _x2, _y2)

    ' The max label is right-aligned to the bitmap edge, shifted 3 pixels right. For example, text
    ' 30 pixels wide on a 200-pixel bitmap starts at x = 173.
    _size = _graphics.MeasureString(_xAxis.MaxLabel, _font)
    Select Case _quadrant
    Case QuadrantSelections.UpperRight
      _x2 = _bitmap.Width - _size.Width + 3
      _y2 = _y1 + 2
    Case QuadrantSelections.LowerRight
      _x2 = _bitmap.Width - _size.Width + 3
      _y2 = _y1 + 4
    End Select
    If (_xAxis.MaxLabel IsNot Nothing AndAlso _xAxis.MaxLabel <> "") Then _graphics.DrawString(_xAxis.MaxLabel, _font, _brush, _x2, _y2)

    ' The y-axis label is drawn rotated to run vertically. In UpperRight its horizontal measured
    ' width is used as its vertical length, so the text ends at the horizontal axis.
    _size = _graphics.MeasureString(_yAxis.AxisLabel, _font)
    Select Case _quadrant
    Case QuadrantSelections.UpperRight
      _x2 = -2
      _y2 = _y1 - _size.Width
    Case QuadrantSelections.LowerRight
      _x2 = -2
      _y2 = _y1 + 4
    End Select
    If (_yAxis.AxisLabel IsNot Nothing AndAlso _yAxis.AxisLabel <> "") Then _graphics.DrawString(_yAxis.AxisLabel, _font, _brush, _x2, _y2, _stringFormat)

    ' The y max label goes at the far end of the y axis: the top edge in UpperRight, and one text
    ' height above the bottom edge in LowerRight.
    _size = _graphics.MeasureString(_yAxis.MaxLabel, _font)
    Select Case _quadrant
    Case QuadrantSelections.UpperRight
      _x2 = _x1 + 4
      _y2 = 0
    Case QuadrantSelections.LowerRight
      _x2 = _x1 + 4
      _y2 = _bitmap.Height - _size.Height
    End Select
    If (_yAxis.MaxLabel IsNot Nothing AndAlso _yAxis.MaxLabel <> "") Then _graphics.DrawString(_yAxis.MaxLabel, _font, _brush, _x2, _y2)

    ' Only the Graphics, pen and brush created here are disposed; the bitmap and font belong to
    ' the caller.
    _graphics.Dispose()
    _graphics = Nothing
    _pen.Dispose()
    _pen = Nothing
    _brush.Dispose()
    _brush = Nothing

  End Sub

  ''' <summary>
  ''' DrawCurve 
  ''' </summary>
  Public Sub DrawCurve(ByRef _bitmap As Bitmap, ByVal _quadrant As QuadrantSelections, _
      ByVal _pen As Pen, ByVal _xAxis As Axis, ByVal _yAxis As Axis, _
      ByVal _offset As Single, ByVal _curve As ArrayList)
    ' Each Draw and Fill routine catches any exception, writes it to the console and disposes its
    ' Graphics in Finally. A bad input therefore draws nothing further instead of throwing to the
    ' caller.
    Dim _graphics As Graphics = Graphics.FromImage(_bitmap)
    Try
      ' An empty list fails at the first index, so nothing is drawn.
      Dim _count As Integer = _curve.Count
      Dim _o As Object = _curve(0)
      Dim _singleValue As Single = CType(_o, Single)
      Dim _x1 As Single = _offset
      ' y is scaled so that MaxValue maps to height - offset. With height 100, offset 20, MaxValue
      ' 50 and value 25, the result is 25 * 80 / 50 = 40, which becomes y = 40 in UpperRight and y
      ' = 60 in LowerRight.
      Dim _y1 As Single = _singleValue * (_bitmap.Height - _offset) / _yAxis.MaxValue
      Select Case _quadrant
      Case QuadrantSelections.UpperRight
        _y1 = _bitmap.Height - _offset - _y1
      Case QuadrantSelections.LowerRight
        _y1 = _offset + _y1
      End Select
      Dim _x2, _y2 As Single
      ' Each value is joined to the previous one by a line segment, so a single value draws
      ' nothing.
      For _idx As Integer = 1 To _count - 1
        _o = _curve(_idx)
        _singleValue = CType(_o, Single)
        ' x advances one pixel per list index from the vertical axis and is not scaled by the x
        ' axis. A list longer than the plot width runs off the bitmap.
        _x2 = _offset + _idx
        _y2 = _singleValue * (_bitmap.Height - _offset) / _yAxis.MaxValue
        Select Case _quadrant
        Case QuadrantSelections.UpperRight
          _y2 = _bitmap.Height - _offset - _y2
        Case QuadrantSelections.LowerRight
          _y2 = _offset + _y2
        End Select
        _graphics.DrawLine(_pen, _x1, _y1, _x2, _y2)
        _x1 = _x2
        _y1 = _y2
      Next
    Catch ex As Exception
      Console.WriteLine("DrawCurve() Exception ==> " + ex.ToString)
    Finally
      _graphics.Dispose()
      _graphics = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' DrawHLine 
  ''' </summary>
  Public Sub DrawHLine(ByRef _bitmap As Bitmap, ByVal _quadrant As QuadrantSelections, _
      ByVal _pen As Pen, ByVal _xAxis As Axis, ByVal _yAxis As Axis, _
      ByVal _offset As Single, ByVal _y As Double)
    Dim _graphics As Graphics = Graphics.FromImage(_bitmap)
    Try
      Dim _x1 As Single = _offset
      ' The value is scaled as in DrawCurve, and the line runs from the vertical axis to the right
      ' edge.
      Dim _y1 As Single = _y * (_bitmap.Height - _offset) / _yAxis.MaxValue
      Dim _x2 As Single = _bitmap.Width
      Select Case _quadrant
      Case QuadrantSelections.UpperRight
        _y1 = _bitmap.Height - _offset - _y1
      Case QuadrantSelections.LowerRight
        _y1 = _offset + _y1
      End Select
      ' This changes the caller's pen, and the pen keeps the DashDotDot style after the call
      ' returns.
      _pen.DashStyle = Drawing2D.DashStyle.DashDotDot
      _graphics.DrawLine(_pen, _x1, _y1, _x2, _y1)
    Catch ex As Exception
      Console.WriteLine("DrawHLine() Exception ==> " + ex.ToString)
    Finally
      _graphics.Dispose()
      _graphics = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' DrawRect
  ''' </summary>
  Public Sub DrawRect(ByRef _bitmap As Bitmap, ByVal _quadrant As QuadrantSelections, _
      ByVal _pen As Pen, ByVal _xAxis As Axis, ByVal _yAxis As Axis, ByVal _offset As Single, _
      ByVal _x1 As Double, ByVal _y1 As Double, ByVal _x2 As Double, ByVal _y2 As Double)
    Dim _graphics As Graphics = Graphics.FromImage(_bitmap)
    Try
      ' Both axes map 0 to the origin and MaxValue to the last pixel. With width 200, offset 20
      ' and x MaxValue 10, x = 10 gives 10 * 179 / 10 + 20 = 199.
      Dim _left As Single = _x1 * (_bitmap.Width - _offset - 1) / _xAxis.MaxValue + _offset
      Dim _top As Single = _y1 * (_bitmap.Height - _offset - 1) / _yAxis.MaxValue
      Dim _right As Single = _x2 * (_bitmap.Width - _offset - 1) / _xAxis.MaxValue + _offset
      Dim _bottom As Single = _y2 * (_bitmap.Height - _offset - 1) / _yAxis.MaxValue
      ' Flipping y in UpperRight means the height is positive only when y1 > y2, while in
      ' LowerRight it is positive only when y2 > y1.
      Select Case _quadrant
      Case QuadrantSelections.UpperRight
        _top = _bitmap.Height - _offset - _top
        _bottom = _bitmap.Height - _offset - _bottom
      Case QuadrantSelections.LowerRight
        _top = _offset + _top
        _bottom = _offset + _bottom
      End Select
      _graphics.DrawRectangle(_pen, _left, _top, _right - _left, _bottom - _top)
    Catch ex As Exception
      Console.WriteLine("DrawRect() Exception ==> " + ex.ToString)
    Finally
      _graphics.Dispose()
      _graphics = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' FillRect
  ''' </summary>
  Public Sub FillRect(ByRef _bitmap As Bitmap, ByVal _quadrant As QuadrantSelections, _
      ByVal _darkGrayBrush As Brush, ByVal _xAxis As Axis, ByVal _yAxis As Axis, _
      ByVal _offset As Single, ByVal _x1 As Double, ByVal _y1 As Double, _
      ByVal _x2 As Double, ByVal _y2 As Double)
    Dim _graphics As Graphics = Graphics.FromImage(_bitmap)
    Try
      Dim _left As Single = _x1 * (_bitmap.Width - _offset - 1) / _xAxis.MaxValue + _offset
      Dim _top As Single = _y1 * (_bitmap.Height - _offset - 1) / _yAxis.MaxValue
      Dim _right As Single = _x2 * (_bitmap.Width - _offset - 1) / _xAxis.MaxValue + _offset
      Dim _bottom As Single = _y2 * (_bitmap.Height - _offset - 1) / _yAxis.MaxValue
      Select Case _quadrant
      Case QuadrantSelections.UpperRight
        _top = _bitmap.Height - _offset - _top
        _bottom = _bitmap.Height - _offset - _bottom
      Case QuadrantSelections.LowerRight
        _top = _offset + _top
        _bottom = _offset + _bottom
      End Select
      ' The brush parameter accepts any brush, not only dark gray, and the caller keeps ownership
      ' of it.
      _graphics.FillRectangle(_darkGrayBrush, _left, _top, _right - _left, _bottom - _top)
    Catch ex As Exception
      Console.WriteLine("FillRect() Exception ==> " + ex.ToString)
    Finally
      _graphics.Dispose()
      _graphics = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' DrawLine
  ''' </summary>
  Public Sub DrawLine(ByRef _bitmap As Bitmap, ByVal _quadrant As QuadrantSelections, ByVal _pen As Pen, _
      ByVal _xAxis As Axis, ByVal _yAxis As Axis, ByVal _offset As Single, _
      ByVal _x1 As Double, ByVal _y1 As Double, ByVal _x2 As Double, ByVal _y2 As Double)
    Dim _graphics As Graphics = Graphics.FromImage(_bitmap)
    Try
      Dim _left As Single = _x1 * (_bitmap.Width - _offset - 1) / _xAxis.MaxValue + _offset
      Dim _top As Single = _y1 * (_bitmap.Height - _offset - 1) / _yAxis.MaxValue
      Dim _right As Single = _x2 * (_bitmap.Width - _offset - 1) / _xAxis.MaxValue + _offset
      Dim _bottom As Single = _y2 * (_bitmap.Height - _offset - 1) / _yAxis.MaxValue
      Select Case _quadrant
      Case QuadrantSelections.UpperRight
        _top = _bitmap.Height - _offset - _top
        _bottom = _bitmap.Height - _offset - _bottom
      Case QuadrantSelections.LowerRight
        _top = _offset + _top
        _bottom = _offset + _bottom
      End Select
      ' Endpoints are mapped as in DrawRect, but the raw mapped coordinates are passed through, so
      ' endpoint order does not matter.
      _graphics.DrawLine(_pen, _left, _top, _right, _bottom)
    Catch ex As Exception
      Console.WriteLine("DrawLine() Exception ==> " + ex.ToString)
    Finally
      _graphics.Dispose()
      _graphics = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' DrawPoint 
  ''' </summary>
  Public Sub DrawPoint(ByRef _bitmap As Bitmap, ByVal _quadrant As QuadrantSelections, _
      ByVal _pen As Pen, ByVal _xAxis As Axis, ByVal _yAxis As Axis, _
      ByVal _offset As Single, ByVal _font As Font, ByVal _x As Single, ByVal _y As Double, ByVal _label As String)
    Dim _graphics As Graphics = Graphics.FromImage(_bitmap)
    Dim _brush As SolidBrush = Utilities.DarkGraySolidBrush
    Try
      ' x is a pixel distance from the vertical axis and is not scaled, while y is scaled by
      ' MaxValue as in DrawCurve.
      Dim _x1 As Single = _offset + _x
      Dim _y1 As Single = _y * (_bitmap.Height - _offset) / _yAxis.MaxValue
      Select Case _quadrant
      Case QuadrantSelections.UpperRight
        _y1 = _bitmap.Height - _offset - _y1
      Case QuadrantSelections.LowerRight
        _y1 = _offset + _y1
      End Select
      ' The point is marked with a 6-pixel circle centered on it.
      _graphics.DrawEllipse(_pen, _x1 - 3, _y1 - 3, 6, 6)
      If _label IsNot Nothing AndAlso _label <> String.Empty Then
        Dim _size As SizeF = _graphics.MeasureString(_label, _font)
        ' A label that would run past the right edge is pulled left so that it ends at the edge.
        If _bitmap.Width - _size.Width < _x1 Then _x1 = _bitmap.Width - _size.Width
        Select Case _quadrant
        Case QuadrantSelections.UpperRight
          ' In UpperRight the label is kept at least two font heights above the bottom edge.
          If _y1 > _bitmap.Height - 2 * _font.Height Then _y1 = _bitmap.Height - 2 * _font.Height
        Case QuadrantSelections.LowerRight
          ' In LowerRight the label moves two font heights above the point, unless that would
          ' leave the top area. With a font height of 12, a point at y = 30 puts the label at y =
          ' 12, and a point at y = 100 puts it at y = 76.
          If _y1 < 3 * _font.Height Then
            _y1 = _font.Height
          Else
            _y1 = _y1 - 2 * _font.Height
          End If
        End Select
        _graphics.DrawString(_label, _font, _brush, _x1 + 5, _y1)
      End If
    Catch ex As Exception
      Console.WriteLine("DrawPoint() Exception ==> " + ex.ToString)
    Finally
      _graphics.Dispose()
      _graphics = Nothing
      _brush.Dispose()
      _brush = Nothing
    End Try
  End Sub
  ''' <summary>
  ''' DrawText 
  ''' </summary>
  Public Sub DrawText(ByRef _bitmap As Bitmap, ByVal _quadrant As QuadrantSelections, _
      ByVal _pen As Pen, ByVal _offset As Single, ByVal _font As Font, ByVal _x As Single, ByVal _y As Double, ByVal _label As String)
    Dim _graphics As Graphics = Graphics.FromImage(_bitmap)
    Dim _brush As SolidBrush = Utilities.DarkGraySolidBrush
    Try
      ' Unlike DrawPoint, y is taken as a pixel distance from the horizontal axis, not scaled by
      ' any axis, and no marker is drawn.
      Dim _x1 As Single = _offset + _x
      Dim _y1 As Single = _y
      Select Case _quadrant
      Case QuadrantSelections.UpperRight
        _y1 = _bitmap.Height - _offset - _y1
      Case QuadrantSelections.LowerRight
        _y1 = _offset + _y1
      End Select
      If _label IsNot Nothing AndAlso _label <> String.Empty Then
        Dim _size As SizeF = _graphics.MeasureString(_label, _font)
        If _bitmap.Width - _size.Width < _x1 Then _x1 = _bitmap.Width - _size.Width
        Select Case _quadrant
        Case QuadrantSelections.UpperRight
          If _y1 > _bitmap.Height - 2 * _font.Height Then _y1 = _bitmap.Height - 2 * _font.Height
        Case QuadrantSelections.LowerRight
          If _y1 < 3 * _font.Height Then
            _y1 = _font.Height
          Else
            _y1 = _y1 - 2 * _font.Height
          End If
        End Select
        _graphics.DrawString(_label, _font, _brush, _x1 + 5, _y1)
      End If
    Catch ex As Exception
      Console.WriteLine("DrawText() Exception ==> " + ex.ToString)
    Finally
      _graphics.Dispose()
      _graphics = Nothing
      _brush.Dispose()
      _brush = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Scale125
  ''' </summary>
  Public Function Scale125(ByVal range As Single, ByRef majorTick As Single, ByRef minorTick As Single) As Single
    ' This picks tick spacings from the 1-2-5 sequence, so that a range gives a handful of major
    ' ticks with 4 or 5 minor ticks between them.
    Dim exp As Single
    Try
      ' Int rounds toward negative infinity, so exp is the decimal exponent even below 1. For
      ' example, a range of 0.03 gives log10 of -1.52 and exp = -2. A range of zero or less
      ' produces a value that cannot become an Integer, and exp then falls back to 1.
      exp = CType(Int(Math.Log10(range)), Integer)
    Catch ex As Exception
      exp = 1
    End Try
    ' The ratio lies in [1, 10) for a positive range. For example, a range of 250 gives exp 2 and
    ' ratio 2.5.
    Dim ratio As Single = CType(range / Math.Pow(10, exp), Single)
    ' For a range of 250, ratio 2.5 falls in the second band, giving a major tick of 50 and a
    ' minor tick of 10. For a range of 800, ratio 8 gives 200 and 50. For a range of 0, the
    ' fallback gives ratio 0, so the major tick is 2 and the minor tick is 0.5.
    If ratio < 1.8 Then
      majorTick = CType(2 * Math.Pow(10, exp - 1), Single)
      minorTick = CType(0.5 * Math.Pow(10, exp - 1), Single)
    ElseIf ratio < 3.6 Then
      majorTick = CType(5 * Math.Pow(10, exp - 1), Single)
      minorTick = CType(1 * Math.Pow(10, exp - 1), Single)
    ElseIf ratio < 7.2 Then
      majorTick = CType(10 * Math.Pow(10, exp - 1), Single)
      minorTick = CType(2 * Math.Pow(10, exp - 1), Single)
    Else
      majorTick = CType(2 * Math.Pow(10, exp), Single)
      minorTick = CType(0.5 * Math.Pow(10, exp), Single)
    End If
    Return ratio
  End Function
  ''' <summary>
  ''' This Double overload uses the same exponent, bands and fallback as the Single version.
  ''' </summary>
  Public Function Scale125(ByVal range As Double, ByRef majorTick As Double, ByRef minorTick As Double) As Double
    Dim exp As Double
    Try
      exp = CType(Int(Math.Log10(range)), Integer)
    Catch ex As Exception
      exp = 1
    End Try
    Dim ratio As Double = range / CType(Math.Pow(10, exp), Double)
    If ratio < 1.8 Then
      majorTick = CType(2 * Math.Pow(10, exp - 1), Double)
      minorTick = CType(0.5 * Math.Pow(10, exp - 1), Double)
    ElseIf ratio < 3.6 Then
      majorTick = CType(5 * Math.Pow(10, exp - 1), Double)
      minorTick = CType(1 * Math.Pow(10, exp - 1), Double)
    ElseIf ratio < 7.2 Then
      majorTick = CType(10 * Math.Pow(10, exp - 1), Double)
      minorTick = CType(2 * Math.Pow(10, exp - 1), Double)
    Else
      majorTick = CType(2 * Math.Pow(10, exp), Double)
      minorTick = CType(0.5 * Math.Pow(10, exp), Double)
    End If
    Return ratio
  End Function

  ''' <summary>
  ''' IntersectPoint
  ''' </summary>
  Public Function IntersectPoint(ByVal line1() As Point, ByVal line2() As Point, ByRef intersect As Point) As Boolean
    ' Each line is a segment given as exactly two end points, and the test passes only if the
    ' crossing lies on both segments.
    If 2 <> line1.Length Then Return False
    If 2 <> line2.Length Then Return False
    Try
      Dim a1, b1, a2, b2 As Double
      ' The division is done in Double, so a vertical segment yields an infinite slope and a
      ' zero-length segment yields NaN instead of throwing.
      Dim slope1 As Double = CType(line1(1).Y - line1(0).Y, Double) / _
        CType(line1(1).X - line1(0).X, Double)
      b1 = CType(line1(0).Y - slope1 * line1(0).X, Double)
      Dim slope2 As Double = CType(line2(1).Y - line2(0).Y, Double) / _
        CType(line2(1).X - line2(0).X, Double)
      b2 = CType(line2(0).Y - slope2 * line2(0).X, Double)
      ' A segment with no length cannot intersect anything, so it returns False.
      If Double.IsNaN(slope1) Or Double.IsNaN(slope2) Then Return False
      ' When one segment is vertical, its x value is substituted into the other segment's line
      ' equation. Non-vertical parallel segments, collinear overlapping ones included, return
      ' False.
      If (Double.IsNegativeInfinity(slope1) Or Double.IsPositiveInfinity(slope1)) Then 'The first line is vertical
        a1 = line1(0).X
        a2 = slope2 * a1 + b2
      ElseIf (Double.IsNegativeInfinity(slope2) Or Double.IsPositiveInfinity(slope2)) Then 'The second line is vertical
        a1 = line2(0).X
        a2 = slope1 * a1 + b1
      Else
        If slope1 = slope2 Then Return False
        a1 = CType(b2 - b1, Double) / CType(slope1 - slope2, Double)
        a2 = slope1 * a1 + b1
      End If
      ' The crossing is rounded to whole pixels before the bounds test. A miss by less than half a
      ' pixel can therefore count as a hit, and intersect is set even when the function returns
      ' False.
      intersect.X = CType(a1, Integer)
      intersect.Y = CType(a2, Integer)
      Dim x11 As Single = Math.Min(line1(0).X, line1(1).X)
      Dim x12 As Single = Math.Max(line1(0).X, line1(1).X)
      Dim y11 As Single = Math.Min(line1(0).Y, line1(1).Y)
      Dim y12 As Single = Math.Max(line1(0).Y, line1(1).Y)
      Dim x21 As Single = Math.Min(line2(0).X, line2(1).X)
      Dim x22 As Single = Math.Max(line2(0).X, line2(1).X)
      Dim y21 As Single = Math.Min(line2(0).Y, line2(1).Y)
      Dim y22 As Single = Math.Max(line2(0).Y, line2(1).Y)
      ' Bounds are inclusive, so segments that only touch at an end point count as intersecting.
      If (x11 <= intersect.X And intersect.X <= x12 And y11 <= intersect.Y And intersect.Y <= y12) AndAlso _
         (x21 <= intersect.X And intersect.X <= x22 And y21 <= intersect.Y And intersect.Y <= y22) Then
        Return True
      End If
    Catch ex As Exception
    End Try
    Return False
  End Function

  ''' <summary>
  ''' BoundingRect 
  ''' </summary>
  Public Function BoundingRect(ByVal polygon() As Point) As Rectangle
    ' The result is the smallest rectangle holding every vertex, with Width = maxX - minX. Because
    ' Rectangle.Contains excludes the right and bottom edges, vertices at the maximum X or Y fall
    ' outside it.
    Dim _count As Integer = polygon.Length
    ' Nothing for a Rectangle is the empty rectangle at (0, 0) with no size.
    If _count < 3 Then Return Nothing
    Dim x1 As Integer = polygon(0).X
    Dim x2 As Integer = polygon(0).X
    Dim y1 As Integer = polygon(0).Y
    Dim y2 As Integer = polygon(0).Y
    For idx As Integer = 1 To _count - 1
      x1 = Math.Min(x1, polygon(idx).X)
      x2 = Math.Max(x2, polygon(idx).X)
      y1 = Math.Min(y1, polygon(idx).Y)
      y2 = Math.Max(y2, polygon(idx).Y)
    Next
    Dim _rect As Rectangle = New Rectangle(x1, y1, x2 - x1, y2 - y1)
    Return _rect
  End Function

  ''' <summary>
  ''' CenterPoint 
  ''' </summary>
  Public Function CenterPoint(ByVal polygon() As Point) As Point
    Dim _rect As Rectangle = BoundingRect(polygon)
    ' The halves are Doubles that are converted back to Integer with round-half-to-even, so a
    ' rectangle at X 0 with Width 5 gives a center x of 2.
    Dim _point As Point = New Point(_rect.X + _rect.Width / 2, _
                                     _rect.Y + _rect.Height / 2)
    Return _point
  End Function

  ''' <summary>
  ''' PolygonContainsPoint
  ''' </summary>
  Public Function PolygonContainsPoint(ByVal polygon() As Point, ByVal point As Point) As Boolean
    ' This wraps the single point in an array and uses the multi-point test.
    Dim points() As Point = {point}
    Return PolygonContainsPoints(polygon, points)
  End Function
  Public Function PolygonContainsPoints(ByVal polygon() As Point, ByVal points() As Point) As Boolean
    ' Edges are taken only from each vertex to the next, so a closed outline must repeat its first
    ' vertex at the end of the array. An empty points array passes.
    Dim _polygonCount As Integer = polygon.Length
    If _polygonCount < 3 Then Return False
    ' The bounding-box check is a quick rejection: any point outside the box fails without any
    ' crossing counts.
    Dim _boundingRect As Rectangle = BoundingRect(polygon)
    Dim _count As Integer = points.Length
    For idx As Integer = 0 To _count - 1
      If Not _boundingRect.Contains(points(idx)) Then Return False
    Next

    ' Arbitrarily determine whether polygon contains point.
    Dim arbitraryPoint As Point = New Point(_boundingRect.X + _boundingRect.Width / 2, _boundingRect.Y - 1)

    Dim intersectCount As Integer
    Dim intersect As Point
    ' Each point casts a segment to a spot one pixel above the box's horizontal center, which is
    ' outside the polygon. An odd number of edge crossings means the point is inside. Every point
    ' must pass.
    For idx As Integer = 0 To _count - 1
      Dim _line1() As Point = {points(idx), arbitraryPoint}
      intersectCount = 0
      For idy As Integer = 0 To _polygonCount - 2
        Dim _line2() As Point = {polygon(idy), polygon(idy + 1)}
        If IntersectPoint(_line1, _line2, intersect) Then intersectCount = intersectCount + 1
      Next
      If intersectCount Mod 2 = 0 Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  ''' PolygonContainsLine
  ''' </summary>
  Public Function PolygonContainsLine(ByVal polygon() As Point, ByVal line() As Point) As Boolean
    Dim intersect As Point
    Dim _count As Integer = line.Length
    If 2 <> _count Then Return False
    ' Both end points must be inside, and the segment must cross no edge, because an inside
    ' segment meeting an edge leaves the polygon.
    If Not PolygonContainsPoints(polygon, line) Then Return False
    Dim polyline(1) As Point
    ' Since IntersectPoint counts touching as a hit, a segment that merely touches an edge is also
    ' rejected.
    For idx As Integer = 0 To polygon.Length - 2           ' line segment index
      polyline(0).X = polygon(idx).X
      polyline(0).Y = polygon(idx).Y
      polyline(1).X = polygon(idx + 1).X
      polyline(1).Y = polygon(idx + 1).Y
      If IntersectPoint(polyline, line, intersect) Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  ''' PolygonContainsCurve
  ''' </summary>
  Public Function PolygonContainsCurve(ByVal polygon() As Point, ByVal curve() As Point) As Boolean
    Dim intersect As Point
    Dim _polygonCount As Integer = polygon.Length
    If _polygonCount < 3 Then Return False
    Dim _curveCount As Integer = curve.Length
    If _curveCount < 2 Then Return False
    ' The test requires every curve vertex to be inside and no curve segment to meet any polygon
    ' edge, which takes (polygon - 1) * (curve - 1) intersection tests in the worst case.
    If Not PolygonContainsPoints(polygon, curve) Then Return False
    Dim polyline(1) As Point
    For idx1 As Integer = 0 To _polygonCount - 2
      polyline(0).X = polygon(idx1).X
      polyline(0).Y = polygon(idx1).Y
      polyline(1).X = polygon(idx1 + 1).X
      polyline(1).Y = polygon(idx1 + 1).Y
      Dim _curveline(1) As Point
      For idx2 As Integer = 0 To _curveCount - 2
        _curveline(0).X = curve(idx2).X
        _curveline(0).Y = curve(idx2).Y
        _curveline(1).X = curve(idx2 + 1).X
        _curveline(1).Y = curve(idx2 + 1).Y
        If IntersectPoint(polyline, _curveline, intersect) Then Return False
      Next
    Next
    Return True
  End Function

  ''' <summary>
  ''' Polygon1ContainsPolygon2
  ''' </summary>
  Public Function Polygon1ContainsPolygon2(ByVal polygon1() As Point, ByVal polygon2() As Point) As Boolean
    ' The inner polygon is checked as an open curve, so its closing side is tested only if its
    ' first vertex is repeated at the end.
    Dim _count As Integer = polygon2.Length
    If _count < 3 Then Return False
    Return PolygonContainsCurve(polygon1, polygon2)
  End Function

  ''' <summary>
  ''' IsBoundingPoint
  ''' </summary>
  Public Function IsBoundingPoint(ByVal boundingRect As Rectangle, _
                                  ByVal point As Point) As ContourCell.Edge
    Dim boundingEdge As ContourCell.Edge = 0
    ' The checks run in order and later matches win, so a corner reports Top or Bottom rather than
    ' Left or Right. Right and Bottom match X + Width and Y + Height, which are the maxima
    ' BoundingRect produces.
    If point.X = boundingRect.X Then boundingEdge = ContourCell.Edge.Left
    If point.X = boundingRect.X + boundingRect.Width Then boundingEdge = ContourCell.Edge.Right
    If point.Y = boundingRect.Y Then boundingEdge = ContourCell.Edge.Top
    If point.Y = boundingRect.Y + boundingRect.Height Then boundingEdge = ContourCell.Edge.Bottom
    Return boundingEdge
  End Function

  ''' <summary>
  ''' BoundingEdge 
  ''' </summary>
  Public Function BoundingEdge(ByVal polygon() As Point, _
                               ByVal bound As Rectangle, _
                               ByRef edx As Integer, _
                               ByRef edge() As Point) As Boolean
    ' From vertex edx, collects the run of vertices, wrapping past the end, that report the same
    ' edge as polygon(edx). It stops before the first vertex that differs. Returns False when edx
    ' is out of range, when polygon(edx) reports Edge.NoEdge, or when every vertex reports the same
    ' edge.
    If 0 <= edx And edx < polygon.Length Then
      ' Example: in a 5-vertex polygon with edx = 3, where vertices 3 and 4 are on the left edge
      ' and vertex 0 is not, edge becomes {p3, p4} and edx becomes 4.
      Dim point As Point = polygon(edx)
      Dim pointEdge As ContourCell.Edge = IsBoundingPoint(bound, point)
      If ContourCell.Edge.NoEdge <> pointEdge Then
        Dim ndx As Integer
        For idx As Integer = 1 To polygon.Length - 1
          ndx = (idx + edx) Mod polygon.Length
          point = polygon(ndx)
          If pointEdge <> IsBoundingPoint(bound, point) Then
            Dim _edge(idx - 1) As Point
            For idy As Integer = 0 To idx - 1
              ndx = (idy + edx) Mod polygon.Length
              _edge(idy) = polygon(ndx)
            Next
            edge = _edge
            ' edx is left at the index of the last vertex in the run, which is not the first
            ' vertex after it.
            edx = ndx
            Return True
          End If
        Next
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' InteriorCurve 
  ''' </summary>
  Public Function InteriorCurve(ByVal polygon() As Point, _
                                ByVal bound As Rectangle, _
                                ByRef cdx As Integer, _
                                ByRef curve() As Point) As Boolean
    ' Collects the run of vertices reporting Edge.NoEdge, stopping before the first vertex on an
    ' edge. Returns False when every vertex is interior.
    If 0 <= cdx And cdx < polygon.Length Then
      ' The index wrap and the returned index work the same way as in BoundingEdge: cdx ends at
      ' the last interior vertex of the run.
      Dim point As Point = polygon(cdx)
      If ContourCell.Edge.NoEdge = IsBoundingPoint(bound, point) Then
        Dim ndx As Integer
        For idx As Integer = 1 To polygon.Length - 1
          ndx = (idx + cdx) Mod polygon.Length
          point = polygon(ndx)
          If ContourCell.Edge.NoEdge <> IsBoundingPoint(bound, point) Then
            Dim _curve(idx - 1) As Point
            For idy As Integer = 0 To idx - 1
              ndx = (idy + cdx) Mod polygon.Length
              _curve(idy) = polygon(ndx)
            Next
            curve = _curve
            cdx = ndx
            Return True
          End If
        Next
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' ImageToGif
  ''' </summary>
  Public Function ImageToGif(ByVal image As Image) As Byte()
    ' Image.Save encodes the frame, and the GetGif functions then locate its blocks. The Catch
    ' only rethrows, so a failure reaches the caller unchanged.
    Try
      Dim length As Integer
      Dim memoryStream As System.IO.MemoryStream = New System.IO.MemoryStream
      image.Save(memoryStream, Imaging.ImageFormat.Gif)
      length = CType(memoryStream.Length, Integer)
      ' A VB array bound is the upper index, so length - 1 gives exactly length bytes. GetBuffer
      ' can be longer than Length, so only Length bytes are copied.
      Dim result(length - 1) As Byte
      Array.Copy(memoryStream.GetBuffer, 0, result, 0, length)
      Return result
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' CreateGifAnimation
  ''' </summary>
  Public Function CreateGifAnimation(ByVal image As Image, ByVal delayTime As Int16) As Byte()
    ' The frame's own screen descriptor and color table become the animation's, so every later
    ' frame is read against this first frame's palette.
    Dim gif() As Byte = ImageToGif(image)
    ' Animations need GIF89a; Mono writes GIF87a.
    Dim header() As Byte = System.Text.Encoding.ASCII.GetBytes("GIF89a")
    Dim logicalScreenDescriptor() As Byte = GetGifLogicalScreenDescriptor(gif)
    Dim globalColorTable() As Byte = GetGifGlobalColorTable(gif)
    Dim graphicControlExtension() As Byte = GetGifGraphicControlExtension(gif)
    Dim imageDescriptor() As Byte = GetGifImageDescriptor(gif)
    Dim lzwData() As Byte = GetGifLzwData(gif)
    ' The delay is written into this copy of the extension only, never into the frame bytes.
    SetDelayTime(graphicControlExtension, delayTime)
    ' Sized to the sum of the parts; the upper bound is one less than the length.
    Dim result(header.Length + _
      logicalScreenDescriptor.Length + _
      globalColorTable.Length + _
      NetAppEx.Length + _
      graphicControlExtension.Length + _
      imageDescriptor.Length + _
      lzwData.Length - 1) As Byte
    Dim idx As Integer = 0
    ' The blocks are written in this order: header, screen descriptor, global table, the 19-byte
    ' block, the extension, the image descriptor, then the image data, which ends with the frame's
    ' trailer. With a 768-byte table the image data starts at 6 + 7 + 768 + 19 + 8 + 10 = 818, and
    ' idx ends equal to the result length.
    Array.Copy(header, 0, result, idx, header.Length)
    idx = idx + header.Length
    Array.Copy(logicalScreenDescriptor, 0, result, idx, logicalScreenDescriptor.Length)
    idx = idx + logicalScreenDescriptor.Length
    Array.Copy(globalColorTable, 0, result, idx, globalColorTable.Length)
    idx = idx + globalColorTable.Length
    Array.Copy(NetAppEx, 0, result, idx, NetAppEx.Length)
    idx = idx + NetAppEx.Length
    Array.Copy(graphicControlExtension, 0, result, idx, graphicControlExtension.Length)
    idx = idx + graphicControlExtension.Length
    Array.Copy(imageDescriptor, 0, result, idx, imageDescriptor.Length)
    idx = idx + imageDescriptor.Length
    Array.Copy(lzwData, 0, result, idx, lzwData.Length)
    idx = idx + lzwData.Length
    Return result
  End Function

  ''' <summary>
  ''' AppendToGifAnimation
  ''' </summary>
  Public Function AppendToGifAnimation(ByVal image As Image, ByVal delayTime As Int16, ByVal gifAnimation() As Byte) As Byte()
    ' Only the extension, image descriptor and image data of the new frame are used. Unless its
    ' descriptor flags a local table, its pixel indices are read against the first frame's global
    ' color table.
    Dim gif() As Byte = ImageToGif(image)
    Dim header() As Byte = GetGifHeader(gif)
    Dim logicalScreenDescriptor() As Byte = GetGifLogicalScreenDescriptor(gif)
    Dim globalColorTable() As Byte = GetGifGlobalColorTable(gif)
    Dim graphicControlExtension() As Byte = GetGifGraphicControlExtension(gif)
    Dim imageDescriptor() As Byte = GetGifImageDescriptor(gif)
    Dim lzwData() As Byte = GetGifLzwData(gif)
    SetDelayTime(graphicControlExtension, delayTime)
    ' This scans back to the last trailer byte. If none is found, the scan stops at 0, and none of
    ' gifAnimation is kept.
    Dim idx As Integer = gifAnimation.Length - 1
    While 0 < idx
      If gifAnimation(idx) = GifTrailer Then Exit While
      idx = idx - 1
    End While
    Dim result(idx + _
      graphicControlExtension.Length + _
      imageDescriptor.Length + _
      lzwData.Length - 1) As Byte
    ' Copying idx bytes drops the old trailer. The appended image data carries the new frame's
    ' trailer, so the result stays terminated and can be appended to again.
    Array.Copy(gifAnimation, 0, result, 0, idx)
    Array.Copy(graphicControlExtension, 0, result, idx, graphicControlExtension.Length)
    idx = idx + graphicControlExtension.Length
    Array.Copy(imageDescriptor, 0, result, idx, imageDescriptor.Length)
    idx = idx + imageDescriptor.Length
    Array.Copy(lzwData, 0, result, idx, lzwData.Length)
    idx = idx + lzwData.Length
    Return result
  End Function

  ''' <summary>
  ''' GetGifHeader
  ''' </summary>
  Public Function GetGifHeader(ByVal gif() As Byte) As Byte()
    ' GetGifHeader and GetGifLogicalScreenDescriptor return a zero-filled block of their fixed size
    ' when gif is shorter than the block's end offset, so the copy never reads past gif.
    Dim header(GifHeaderSize - 1) As Byte
    If GifHeaderSize <= gif.Length Then
      Array.Copy(gif, GifHeader, header, 0, GifHeaderSize)
    End If
    Return header
  End Function

  ''' <summary>
  ''' GetGifLogicalScreenDescriptor
  ''' </summary>
  Public Function GetGifLogicalScreenDescriptor(ByVal gif() As Byte) As Byte()
    Dim logicalScreenDescriptor(GifLogicalScreenDescriptorSize - 1) As Byte
    ' This compares against 13, the offset where the descriptor ends, so the seven-byte copy stays
    ' inside gif.
    If GifGlobalColorTable <= gif.Length Then
      Array.Copy(gif, GifLogicalScreenDescriptor, logicalScreenDescriptor, 0, GifLogicalScreenDescriptorSize)
    End If
    Return logicalScreenDescriptor
  End Function

  ''' <summary>
  ''' GetGifGlobalColorTable
  ''' </summary>
  Public Function GetGifGlobalColorTable(ByVal gif() As Byte) As Byte()
    ' The table length comes from the frame's own size field rather than the fixed 768. For
    ' example, a field value of 3 gives 3 * 2^4 = 48 bytes, covering bytes 13-60.
    Dim globalColorTable(GetGifColorTableEnd(gif) - GifGlobalColorTable - 1) As Byte
    Array.Copy(gif, GifGlobalColorTable, globalColorTable, 0, globalColorTable.Length)
    Return globalColorTable
  End Function

  ''' <summary>
  ''' The global color table holds 3 * 2^(n+1) bytes, n being the low 3 bits of byte 10.
  ''' </summary>
  Private Function GetGifColorTableEnd(ByVal gif() As Byte) As Integer
    ' Example: a field value of 7 gives 13 + 768 = 781, the fixed-layout position of the
    ' extension.
    Return GifGlobalColorTable + 3 * 2 ^ ((gif(GifLsdPackedFields) And 7) + 1)
  End Function

  ''' <summary>
  ''' The image descriptor follows the color table, or the graphic control extension when the
  ''' frame has one there (GDI+ writes one, Mono does not).
  ''' </summary>
  Private Function GetGifImageStart(ByVal gif() As Byte) As Integer
    Dim idx As Integer = GetGifColorTableEnd(gif)
    ' Only the introducer and label bytes are checked, and a fixed 8 bytes are skipped. With a
    ' 768-byte table, the descriptor is found at 789 when the extension is present and at 781 when
    ' it is not.
    If gif(idx) = GceIntroducer And gif(idx + 1) = GceLabel Then idx = idx + GifGraphicControlExtensionSize
    Return idx
  End Function

  ''' <summary>
  ''' GetGifGraphicControlExtension
  ''' </summary>
  Public Function GetGifGraphicControlExtension(ByVal gif() As Byte) As Byte()
    ' A frame without one gets a new extension for SetDelayTime to fill.
    Dim graphicControlExtension() As Byte = {GceIntroducer, GceLabel, GceBlockSize, 0, 0, 0, 0, 0}
    ' An extension exists exactly when GetGifImageStart moved past the table end. The new default
    ' has zero packed fields, zero delay, a transparent index of 0 and a 0 terminator.
    If GetGifColorTableEnd(gif) < GetGifImageStart(gif) Then
      Array.Copy(gif, GetGifColorTableEnd(gif), graphicControlExtension, 0, GifGraphicControlExtensionSize)
    End If
    Return graphicControlExtension
  End Function

  ''' <summary>
  ''' GetGifImageDescriptor
  ''' </summary>
  Public Function GetGifImageDescriptor(ByVal gif() As Byte) As Byte()
    ' Only the fixed 10 bytes are copied. Any local color table stays at the front of the image
    ' data.
    Dim imageDescriptor(GifImageDescriptorSize - 1) As Byte
    Array.Copy(gif, GetGifImageStart(gif), imageDescriptor, 0, GifImageDescriptorSize)
    Return imageDescriptor
  End Function

  ''' <summary>
  ''' GetGifLzwData
  ''' </summary>
  Public Function GetGifLzwData(ByVal gif() As Byte) As Byte()
    ' From the end of the image descriptor, local color table included, to the end of gif, so it
    ' includes the trailer and any bytes after it.
    Dim idx As Integer = GetGifImageStart(gif) + GifImageDescriptorSize
    ' Example: with the descriptor at 789 and a 5000-byte gif, the image data is the 4201 bytes
    ' from offset 799 onward.
    Dim result(gif.Length - idx - 1) As Byte
    Array.Copy(gif, idx, result, 0, result.Length)
    Return result
  End Function

  ''' <summary>
  ''' SetDelayTime
  ''' </summary>
  Public Sub SetDelayTime(ByRef gce() As Byte, ByVal delayTime As Int16)
    ' An array shorter than 8 bytes is left unchanged.
    If GifGraphicControlExtensionSize <= gce.Length Then
      ' The delay is stored low byte first at offsets 4 and 5 of the extension, counted in
      ' hundredths of a second as GIF defines it. For example, 150 stores &H96 then 0.
      Dim byte1 As Byte = CType((delayTime >> 8), Byte)
      Dim byte0 As Byte = CType(delayTime And &HFF, Byte)
      Dim idx As Integer = GifGceDelayTime - GifGraphicControlExtension
      gce(idx) = byte0
      idx = idx + 1
      gce(idx) = byte1
    End If
  End Sub

#Region " Public Types.. "

  ''' <summary>
  ''' MaxValue is the data value mapped to the far end of the plot area, and the two labels are
  ''' drawn by DrawAxes only when they are neither Nothing nor empty.
  ''' </summary>
  Public Structure Axis
    Public MaxValue As Double
    Public MaxLabel As String
    Public AxisLabel As String
  End Structure

  ''' <summary>
  ''' Only UpperRight and LowerRight have drawing cases. The two limits bracket the valid values and
  ''' give no layout of their own.
  ''' </summary>
  Public Enum QuadrantSelections As Integer
    LowLimit = -1
    UpperRight = 0
    LowerRight = 1
    HighLimit = 2
  End Enum

#End Region

End Module
