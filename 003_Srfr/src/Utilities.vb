' Gathers module-level helpers: interpolation and tolerance tests, min/max lookups over DataTable
' and DataSet columns, a node-property graph drawn through XYGraph, new GDI pens and brushes that
' follow high-contrast mode, 1-2-5 axis scaling, unit strings, and a GIF animator. The GIF path
' saves an image as a one-frame GIF with ImageToGif, cuts it at the fixed offsets declared below
' with the GetGif functions, and patches the delay with SetDelayTime. CreateGifAnimation then
' builds the first frame with its header and color table, and AppendToGifAnimation splices each
' later frame in before the trailer byte. The string formatters all convert to display units and
' then pad with spaces on the right to an optional length.
#Region " Imports "

Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

#End Region

Public Module Utilities

#Region " GIF File Struct "

    ''' <summary>
    ''' Byte offsets and lengths inside a one-frame GIF as Image.Save writes it, assuming a 768-byte
    ''' global color table and a graphic control extension just before the image descriptor. Every
    ''' offset is the previous one plus its size, so 0 + 6 = 6, 6 + 7 = 13, 13 + 768 = 781, 781 + 8
    ''' = 789 and 789 + 10 = 799.
    ''' </summary>
    Public Const GifHeader As Integer = 0
    Public Const GifHeaderSignature As Integer = 0
    Public Const GifHeaderSignatureSize As Integer = 3
    Public Const GifHeaderVersion As Integer = 3
    Public Const GifHeaderVersionSize As Integer = 3
    Public Const GifHeaderSize As Integer = 6

    Public Const GifLogicalScreenDescriptor As Integer = 6
    Public Const GifLsdLogicalScreenWidth As Integer = 6
    Public Const GifLsdLogicalScreenWidthSize As Integer = 2
    Public Const GifLsdLogicalScreenHeight As Integer = 8
    Public Const GifLsdLogicalScreenHeightSize As Integer = 2
    Public Const GifLsdPackedFields As Integer = 10
    Public Const GifLsdPackedFieldsSize As Integer = 1
    Public Const GifLsdBackgroundColorIndex As Integer = 11
    Public Const GifLsdBackgroundColorIndexSize As Integer = 1
    Public Const GifLsdPixelAspectRatio As Integer = 12
    Public Const GifLsdPixelAspectRatioSize As Integer = 1
    Public Const GifLogicalScreenDescriptorSize As Integer = 7
    ''' <summary>
    ''' Has the same value as GifLogicalScreenDescriptorSize, and GetGifLogicalScreenDescriptor uses
    ''' it as its copy length.
    ''' </summary>
    Public Const SizeOfGlobalColorTable As Integer = 7

    Public Const GifGlobalColorTable As Integer = 13
    ''' <summary>
    ''' A fixed length here pins every later block to an absolute offset, so a file whose table has
    ''' another length will be cut in the wrong places.
    ''' </summary>
    Public Const GifGlobalColorTableSize As Integer = 768

    Public Const GifGraphicControlExtension As Integer = 781
    Public Const GifGceIntroducer As Integer = 781
    Public Const GifGceIntroducerSize As Integer = 1
    Public Const GifGceLabel As Integer = 782
    Public Const GifGceLabelSize As Integer = 1
    Public Const GifGceBlockSize As Integer = 783
    Public Const GifGceBlockSizeSize As Integer = 1
    Public Const GifGcePackedFields As Integer = 784
    Public Const GifGcePackedFieldsSize As Integer = 1
    Public Const GifGceDelayTime As Integer = 785
    Public Const GifGceDelayTimeSize As Integer = 2
    Public Const GifGceTransparentColorIndex As Integer = 787
    Public Const GifGceTransparentColorIndexSize As Integer = 1
    Public Const GifGceBlockTerminator As Integer = 788
    Public Const GifGceBlockTerminatorSize As Integer = 1
    ''' <summary>
    ''' The extension spans bytes 781 to 788, and its delay field sits 4 bytes into that slice (785
    ''' - 781), which is the position SetDelayTime writes.
    ''' </summary>
    Public Const GifGraphicControlExtensionSize As Integer = 8
    Public Const GceIntroducer As Byte = 33
    Public Const GceLabel As Byte = 249
    Public Const GceBlockSize As Byte = 4

    Public Const GifImageDescriptor As Integer = 789
    Public Const GifIdSeparator As Integer = 789
    Public Const GifIdSeparatorSize As Integer = 1
    Public Const GifIdLeftPosition As Integer = 790
    Public Const GifIdLeftPositionSize As Integer = 2
    Public Const GifIdRightPosition As Integer = 792
    Public Const GifIdRightPositionSize As Integer = 2
    Public Const GifIdWidth As Integer = 794
    Public Const GifIdWidthSize As Integer = 2
    Public Const GifIdHeight As Integer = 796
    Public Const GifIdheightSize As Integer = 2
    Public Const GifIdPackedFields As Integer = 798
    Public Const GifIdPackedFieldsSize As Integer = 1
    Public Const GifImageDescriptorSize As Integer = 10
    Public Const IDSeparator As Byte = 44

    ''' <summary>
    ''' GetGifLzwData treats everything from byte 799 to the end of the file as one slice, including
    ''' the trailer byte. This is why an appended frame brings its own trailer.
    ''' </summary>
    Public Const GifLzwData As Integer = 799
    Public Const GifLzwCodeSize As Integer = 799
    Public Const GifLzwCodeSizeSize As Integer = 1
    Public Const GifLzwBlockSize As Integer = 800
    Public Const GifLzwBlockSizeSize As Integer = 1
    Public Const GifLzwDataBytes As Integer = 801
    Public Const LzwCodeSize As Byte = 8

    Public Const GifTrailer As Byte = 59

    ''' <summary>
    ''' CreateGifAnimation copies these 19 bytes once, between the global color table and the first
    ''' frame's graphic control extension, and AppendToGifAnimation never copies them again.
    ''' </summary>
    Public NetAppEx() As Byte = {33, 255, 11, 78, 69, 84, 83, 67, 65, 80, 69, 50, 46, 48, 3, 1, 1, 0, 0}

#End Region

#Region " Math "

    ''' <summary>
    ''' Returns val1 at ratio 0 and val2 at ratio 1, and it extrapolates outside that range. CInt
    ''' rounds only the offset, so 10, 13 and 0.5 give 10 + CInt(1.5) = 12.
    ''' </summary>
    Public Function Interpolate(ByVal val1 As Integer, ByVal val2 As Integer, ByVal ratio As Double) As Integer
        Interpolate = val1 + CInt((val2 - val1) * ratio)
    End Function

    Public Function Interpolate(ByVal val1 As Single, ByVal val2 As Single, ByVal ratio As Double) As Single
        Interpolate = val1 + CSng((val2 - val1) * ratio)
    End Function

    Public Function Interpolate(ByVal val1 As Double, ByVal val2 As Double, ByVal ratio As Double) As Double
        Interpolate = val1 + (val2 - val1) * ratio
    End Function

    ''' <summary>
    ''' True when val1 lies in the closed band val2 - tolerance to val2 + tolerance, so 5, 7 and 2
    ''' pass and a negative tolerance never does. The Single and Double overloads below apply the
    ''' same two tests.
    ''' </summary>
    Public Function ThisClose(ByVal val1 As Integer, ByVal val2 As Integer, ByVal tolerance As Integer) As Boolean
        If val1 < val2 - tolerance Then
            Return (False)
        ElseIf val2 + tolerance < val1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    Public Function ThisClose(ByVal val1 As Single, ByVal val2 As Single, ByVal tolerance As Single) As Boolean
        If val1 < val2 - tolerance Then
            Return (False)
        ElseIf val2 + tolerance < val1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

    Public Function ThisClose(ByVal val1 As Double, ByVal val2 As Double, ByVal tolerance As Double) As Boolean
        If val1 < val2 - tolerance Then
            Return (False)
        ElseIf val2 + tolerance < val1 Then
            Return (False)
        Else
            Return (True)
        End If
    End Function

#End Region

#Region " Dataset and DataTable Utilities "

    ''' <summary>
    ''' Returns Nothing when either argument is Nothing or when any requested name is not a column,
    ''' so callers must check for Nothing rather than getting a partial table.
    ''' </summary>
    Public Function TableSubset(ByVal table As DataTable, ByVal columnNames As List(Of String)) As DataTable
        TableSubset = Nothing

        If table Is Nothing Or columnNames Is Nothing Then Exit Function

        For Each strColName As String In columnNames
            If Not table.Columns.Contains(strColName) Then
                Exit Function
            End If
        Next

        ' Copy carries both schema and rows. Columns are then removed from the copy while the loop
        ' walks the original's collection, which avoids changing the collection being enumerated.
        ' The kept columns stay in the table's order, not in the order of columnNames.
        TableSubset = table.Copy()

        For Each c As DataColumn In table.Columns
            'Does the column appear in columnNames?
            Dim found As Boolean = False
            For Each strColName As String In columnNames
                If strColName = c.ColumnName Then
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                TableSubset.Columns.Remove(c.ColumnName)
            End If
        Next
    End Function

    ''' <summary>
    ''' NaN means no table or no rows. Cells that fail the Double conversion, such as DBNull or
    ''' text, are skipped silently, as is the whole column when col is out of range. If every cell
    ''' fails, the result stays at Double.MaxValue rather than NaN.
    ''' </summary>
    Public Function DataColumnMin(ByVal table As DataTable, ByVal col As Integer) As Double
        DataColumnMin = Double.NaN

        If table Is Nothing Then Exit Function
        If table.Rows.Count <= 0 Then Exit Function

        DataColumnMin = Double.MaxValue
        For Each row As DataRow In table.Rows
            Try
                Dim value As Double = CType(row(col), Double)
                If DataColumnMin > value Then
                    DataColumnMin = value
                End If
            Catch ex As Exception
            End Try
        Next
    End Function

    Public Function DataColumnMin(ByVal table As DataTable, ByVal col As String) As Double
        DataColumnMin = Double.NaN

        If table Is Nothing Then Exit Function
        If table.Rows.Count <= 0 Then Exit Function

        DataColumnMin = Double.MaxValue
        For Each row As DataRow In table.Rows
            Try
                Dim value As Double = CType(row(col), Double)
                If DataColumnMin > value Then
                    DataColumnMin = value
                End If
            Catch ex As Exception
            End Try
        Next
    End Function

    ''' <summary>
    ''' Mirrors DataColumnMin: NaN for no table or no rows, unconvertible cells skipped, and
    ''' Double.MinValue left over when no cell converts.
    ''' </summary>
    Public Function DataColumnMax(ByVal table As DataTable, ByVal col As Integer) As Double
        DataColumnMax = Double.NaN

        If table Is Nothing Then Exit Function
        If table.Rows.Count <= 0 Then Exit Function

        DataColumnMax = Double.MinValue
        For Each row As DataRow In table.Rows
            Try
                Dim value As Double = CType(row(col), Double)
                If DataColumnMax < value Then
                    DataColumnMax = value
                End If
            Catch ex As Exception
            End Try
        Next
    End Function

    Public Function DataColumnMax(ByVal table As DataTable, ByVal col As String) As Double
        DataColumnMax = Double.NaN

        If table Is Nothing Then Exit Function
        If table.Rows.Count <= 0 Then Exit Function

        DataColumnMax = Double.MinValue
        For Each row As DataRow In table.Rows
            Try
                Dim value As Double = CType(row(col), Double)
                If DataColumnMax < value Then
                    DataColumnMax = value
                End If
            Catch ex As Exception
            End Try
        Next
    End Function

    ''' <summary>
    ''' Returns the first row whose column equals val exactly, or the last row when none match, so a
    ''' miss still yields a row. There is no Try here, so a cell that cannot convert to Double
    ''' throws to the caller.
    ''' </summary>
    Public Function DataRowAtValue(ByVal table As DataTable, ByVal val As Double, Optional ByVal col As Integer = 0) As DataRow
        DataRowAtValue = Nothing

        If table Is Nothing Then Exit Function
        If table.Rows.Count <= 0 Then Exit Function

        DataRowAtValue = table.Rows(table.Rows.Count - 1)
        For Each row As DataRow In table.Rows
            If val = CType(row(col), Double) Then
                DataRowAtValue = row
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Takes the smallest of the per-table minima. A table with no rows returns NaN, and because
    ''' MaxValue &gt; NaN is False, that table is ignored. If every table is empty, the result is
    ''' Double.MaxValue, while a DataSet with no tables gives NaN.
    ''' </summary>
    Public Function DataColumnMin(ByVal dataset As DataSet, ByVal col As Integer) As Double
        DataColumnMin = Double.NaN

        If dataset Is Nothing Then Exit Function
        If dataset.Tables.Count <= 0 Then Exit Function

        DataColumnMin = Double.MaxValue
        For Each table As DataTable In dataset.Tables
            Dim min As Double = DataColumnMin(table, col)
            If DataColumnMin > min Then
                DataColumnMin = min
            End If
        Next
    End Function

    Public Function DataColumnMin(ByVal dataset As DataSet, ByVal col As String) As Double
        DataColumnMin = Double.NaN

        If dataset Is Nothing Then Exit Function
        If dataset.Tables.Count <= 0 Then Exit Function

        DataColumnMin = Double.MaxValue
        For Each table As DataTable In dataset.Tables
            Dim min As Double = DataColumnMin(table, col)
            If DataColumnMin > min Then
                DataColumnMin = min
            End If
        Next
    End Function

    ''' <summary>
    ''' Same folding as the DataSet minimum with the comparison reversed: empty tables give NaN and
    ''' drop out, and all-empty sets leave Double.MinValue.
    ''' </summary>
    Public Function DataColumnMax(ByVal dataset As DataSet, ByVal col As Integer) As Double
        DataColumnMax = Double.NaN

        If dataset Is Nothing Then Exit Function
        If dataset.Tables.Count <= 0 Then Exit Function

        DataColumnMax = Double.MinValue
        For Each table As DataTable In dataset.Tables
            Dim max As Double = DataColumnMax(table, col)
            If DataColumnMax < max Then
                DataColumnMax = max
            End If
        Next
    End Function

    Public Function DataColumnMax(ByVal dataset As DataSet, ByVal col As String) As Double
        DataColumnMax = Double.NaN

        If dataset Is Nothing Then Exit Function
        If dataset.Tables.Count <= 0 Then Exit Function

        DataColumnMax = Double.MinValue
        For Each table As DataTable In dataset.Tables
            Dim max As Double = DataColumnMax(table, col)
            If DataColumnMax < max Then
                DataColumnMax = max
            End If
        Next
    End Function

#End Region

#Region " Property graphs "

    ''' <summary>
    ''' The factor from a node property's SI units to the units the hydrograph and profile
    ''' viewers show (mm, l/s, m/h, mm/h, h), as their UpdatePropertyDetails scale mMinY and mMaxY.
    ''' </summary>
    Friend Function DisplayScale(ByVal siUnits As String) As Double
        ' Worked example: 0.001 with "m/s" times 3600 shows as 3.6 m/h, and 7200 with "s" times 1
        ' / 3600 shows as 2 h. Any other unit string, including "m", passes through with a factor
        ' of 1.
        Select Case siUnits
            Case "mm", "m³/s" : Return 1000.0
            Case "m/s" : Return 3600.0
            Case "mm/s" : Return 3600.0 * 1000.0
            Case "s" : Return 1 / 3600.0
        End Select
        Return 1
    End Function

    ''' <summary>
    ''' Draws column 1 of table over column 0 on the whole canvas, X from 0 to maxX and Y from
    ''' minY to maxY, with the end labels on the axes, as the hydrograph and profile viewers show a
    ''' node property.
    ''' </summary>
    Friend Function DrawPropertyGraph(ByVal canvas As Bitmap, ByVal table As DataTable, ByVal curvePen As Pen, ByVal maxX As Double, _
            ByVal minY As Double, ByVal maxY As Double, ByVal xLabel As String, _
            ByVal yMinLabel As String, ByVal yMaxLabel As String) As XYGraph
        ' The Graphics from the canvas is used only to measure the label text and is disposed
        ' before ScaleGraph and DrawGraph run. All properties and margins are set before those two
        ' calls.
        Dim graph As New XYGraph(canvas, New Rectangle(0, 0, canvas.Width, canvas.Height), True, True)
        Using g As Graphics = Graphics.FromImage(canvas)
            With graph
                .GraphTable = table
                .MinX = 0
                .MaxX = maxX
                .MinY = minY
                .MaxY = maxY
                .CurvePen = curvePen
                .ShowXAxisLabel = True
                .XAxisLabelMax = xLabel
                .ShowYAxisLabel = True
                .YAxisLabelMin = yMinLabel
                .YAxisLabelMax = yMaxLabel
                ' The left margin fits the wider of the two Y labels plus 10 pixels, and the right
                ' margin is half the X label's width plus 5 pixels, both measured in the graph's
                ' own Font.
                .LeftMargin = Math.Max(g.MeasureString(yMinLabel, .Font).Width, g.MeasureString(yMaxLabel, .Font).Width) + 10
                .RightMargin = g.MeasureString(xLabel, .Font).Width / 2 + 5
            End With
        End Using
        graph.ScaleGraph()
        graph.DrawGraph()
        Return graph
    End Function

#End Region

#Region " GDI "

    ''' <summary>
    ''' Each of these helpers returns a new GDI object on every call, so the caller owns it and must
    ''' dispose it. The gray variants switch to SystemColors.ControlText when high contrast is on.
    ''' </summary>
    Friend Function BlackSolidBrush() As SolidBrush
        Return (New System.Drawing.SolidBrush(Color.Black))
    End Function

    Friend Function WhiteSolidBrush() As SolidBrush
        Return (New System.Drawing.SolidBrush(Color.White))
    End Function

    Friend Function GraySolidBrush() As SolidBrush
        If Windows.Forms.SystemInformation.HighContrast Then
            Return (New System.Drawing.SolidBrush(System.Drawing.SystemColors.ControlText))
        Else
            Return (New System.Drawing.SolidBrush(Color.Gray))
        End If
    End Function

    Friend Function DarkGraySolidBrush() As SolidBrush
        If Windows.Forms.SystemInformation.HighContrast Then
            Return (New System.Drawing.SolidBrush(System.Drawing.SystemColors.ControlText))
        Else
            Return (New System.Drawing.SolidBrush(Color.FromArgb(64, 64, 64)))
        End If

    End Function

    Friend Function BlackPen1() As Pen
        Return (New Pen(Color.Black, (1)))
    End Function

    Friend Function BlackPen2() As Pen
        Return (New Pen(Color.Black, (2)))
    End Function

    Friend Function BlackDashedPen2() As Pen
        Dim dashedPen As New Pen(Color.Black, (2))
        dashedPen.DashStyle = Drawing2D.DashStyle.Dash
        Return (dashedPen)
    End Function

    Friend Function WhitePen1() As Pen
        Return (New Pen(Color.White, (1)))
    End Function

    Friend Function WhitePen2() As Pen
        Return (New Pen(Color.White, (2)))
    End Function

    Friend Function DarkGrayPen() As Pen
        If Windows.Forms.SystemInformation.HighContrast Then
            Return (New Pen(System.Drawing.SystemColors.ControlText))
        Else
            Return (New Pen(System.Drawing.SystemColors.ControlDark))
        End If
    End Function

    Friend Function GrayPen() As Pen
        If Windows.Forms.SystemInformation.HighContrast Then
            Return (New Pen(System.Drawing.SystemColors.ControlText))
        Else
            Return (New Pen(System.Drawing.SystemColors.Control))
        End If
    End Function

    Friend Function GrayPen2() As Pen
        If Windows.Forms.SystemInformation.HighContrast Then
            Return (New Pen(System.Drawing.SystemColors.ControlText, (2)))
        Else
            Return (New Pen(System.Drawing.SystemColors.Control, (2)))
        End If
    End Function

    Friend Function LightGrayPen() As Pen
        If Windows.Forms.SystemInformation.HighContrast Then
            Return (New Pen(System.Drawing.SystemColors.ControlText))
        Else
            Return (New Pen(System.Drawing.SystemColors.ControlLight))
        End If
    End Function

    Friend Function BluePen1() As Pen
        Return (New Pen(Color.DodgerBlue, (1)))
    End Function

    Friend Function BluePen2() As Pen
        Return (New Pen(Color.DodgerBlue, (2)))
    End Function

#End Region

#Region " Value Scale "

    'Based on 1-2-5 scale.
    Public Sub ScaleDepth125(ByRef depth As Double, ByRef label As String)
        'Assume depth is positive...
        depth = Math.Abs(depth)

        ' Depth is in metres and the label is in millimetres. The value rounds up to the next step
        ' of 0.05, 0.1, 0.2, 0.5 or 1.0, so 0.13 becomes 0.2 with label "200", and zero becomes
        ' 0.05. Above 1 m, depth is left as is and labelled in mm with two decimals, so 1.5 gives
        ' "1500.00".
        If depth <= 0.05 Then
            depth = 0.05
            label = "50"
        ElseIf depth <= 0.1 Then
            depth = 0.1
            label = "100"
        ElseIf depth <= 0.2 Then
            depth = 0.2
            label = "200"
        ElseIf depth <= 0.5 Then
            depth = 0.5
            label = "500"
        ElseIf depth <= 1.0 Then
            depth = 1.0
            label = "1 m"
        Else
            label = Format(depth * 1000, "0.00")
        End If
    End Sub

    'Based on 1-2-5 scale.
    Public Sub ScaleValue125(ByRef value As Double, ByRef label As String)
        ' Works on the magnitude and restores the sign at the end, so -0.3 rounds up to 0.5 and
        ' returns -0.5 with label "-0.5". Zero stays 0 with label "0.0", and magnitudes from 0.1
        ' to 5000 snap up to the next 1, 2 or 5 step.
        Dim invert As Boolean = False

        If value < 0 Then
            value = -value
            invert = True
        End If

        If value = 0 Then
            label = "0.0"
        ElseIf value <= 0.1 Then
            value = 0.1
            label = "0.1"
        ElseIf value <= 0.2 Then
            value = 0.2
            label = "0.2"
        ElseIf value <= 0.5 Then
            value = 0.5
            label = "0.5"
        ElseIf value <= 1.0 Then
            value = 1.0
            label = "1"
        ElseIf value <= 2.0 Then
            value = 2.0
            label = "2"
        ElseIf value <= 5.0 Then
            value = 5.0
            label = "5"
        ElseIf value <= 10.0 Then
            value = 10.0
            label = "10"
        ElseIf value <= 20.0 Then
            value = 20
            label = "20"
        ElseIf value <= 50.0 Then
            value = 50
            label = "50"
        ElseIf value <= 100.0 Then
            value = 100
            label = "100"
        ElseIf value <= 200.0 Then
            value = 200
            label = "200"
        ElseIf value <= 500.0 Then
            value = 500
            label = "500"
        ElseIf value <= 1000.0 Then
            value = 1000
            label = "1000"
        ElseIf value <= 2000.0 Then
            value = 2000
            label = "2000"
        ElseIf value <= 5000.0 Then
            value = 5000
            label = "5000"
        Else
            ' Above 5000 the value is not snapped. The label is just the value rounded to a whole
            ' number with at least two digits, so 7321.4 gives "7321".
            label = Format(value, "00")
        End If

        If invert Then
            value = -value
            label = "-" & label
        End If
    End Sub

    'Returns range divided by its power of ten.
    Public Function Scale125(ByVal range As Double, ByRef majorTick As Double, ByRef minorTick As Double) As Double
        ' The result is range over 10 to the power of the floored log10, so it lies in the range 1
        ' to 10 for positive input. A range of zero or less makes the log infinite or NaN, CInt
        ' then throws, and the power falls back to 1.
        Dim powerOfTen As Double = 1

        Try
            powerOfTen = CInt(Int(Math.Log10(range)))
        Catch ex As Exception
            powerOfTen = 1
        End Try

        Scale125 = range / (10 ^ powerOfTen)

        ' Worked example: a range of 250 gives a power of 2 and a ratio of 2.5, so major = 5 × 10
        ' = 50 and minor = 10. A range of 800 gives a ratio of 8, so major = 2 × 100 = 200 and
        ' minor = 50.
        If Scale125 < 1.8 Then
            majorTick = 2 * 10 ^ (powerOfTen - 1)
            minorTick = 0.5 * 10 ^ (powerOfTen - 1)
        ElseIf Scale125 < 3.6 Then
            majorTick = 5 * 10 ^ (powerOfTen - 1)
            minorTick = 1 * 10 ^ (powerOfTen - 1)
        ElseIf Scale125 < 7.2 Then
            majorTick = 10 * 10 ^ (powerOfTen - 1)
            minorTick = 2 * 10 ^ (powerOfTen - 1)
        Else
            majorTick = 2 * 10 ^ (powerOfTen)
            minorTick = 0.5 * 10 ^ (powerOfTen)
        End If
    End Function

#End Region

#Region " Gif "

    Public Function ImageToGif(ByVal image As Image) As Byte()
        Dim gif As Byte()

        Try
            Dim gifLength As Integer

            Dim memoryStream As New MemoryStream()
            image.Save(memoryStream, System.Drawing.Imaging.ImageFormat.Gif)
            gifLength = CInt(memoryStream.Length)
            ReDim gif(gifLength - 1)
            ' GetBuffer can return an array longer than the stream, so only Length bytes are
            ' copied out.
            Array.Copy(memoryStream.GetBuffer(), 0, gif, 0, gifLength)
        Catch ex As Exception
            ' Rethrows the original exception unchanged, so a failed Save reaches the caller as
            ' is.
            Throw
        End Try

        Return (gif)
    End Function

    Public Function CreateGifAnimation(ByVal image As Image, ByVal delayTime As Short) As Byte()
        Dim gif As Byte() = ImageToGif(image)

        Dim gifHeader As Byte() = GetGifHeader(gif)

        Dim gifLogicalScreenDescriptor As Byte() = GetGifLogicalScreenDescriptor(gif)

        Dim gifGlobalColorTable As Byte() = GetGifGlobalColorTable(gif)

        Dim gifGraphicControlExtension As Byte() = GetGifGraphicControlExtension(gif)

        Dim gifImageDescriptor As Byte() = GetGifImageDescriptor(gif)

        Dim gifLzwData As Byte() = GetGifLzwData(gif)
        ' The delay is written into the extracted extension slice, so it must happen before that
        ' slice is copied into the output.
        SetDelayTime(gifGraphicControlExtension, delayTime)

        ' The output length is 6 + 7 + 768 + 19 + 8 + 10 = 818 bytes plus the LZW slice. This puts
        ' the first frame's LZW data at offset 818, not at 799 as in the single-frame file.
        Dim gifAnimation(gifHeader.Length + gifLogicalScreenDescriptor.Length + gifGlobalColorTable.Length + NetAppEx.Length + gifGraphicControlExtension.Length + gifImageDescriptor.Length + gifLzwData.Length - 1) As Byte

        Dim p As Integer = 0

        Array.Copy(gifHeader, 0, gifAnimation, p, gifHeader.Length)
        p += gifHeader.Length

        Array.Copy(gifLogicalScreenDescriptor, 0, gifAnimation, p, gifLogicalScreenDescriptor.Length)
        p += gifLogicalScreenDescriptor.Length

        Array.Copy(gifGlobalColorTable, 0, gifAnimation, p, gifGlobalColorTable.Length)
        p += gifGlobalColorTable.Length

        Array.Copy(NetAppEx, 0, gifAnimation, p, NetAppEx.Length)
        p += NetAppEx.Length

        Array.Copy(gifGraphicControlExtension, 0, gifAnimation, p, gifGraphicControlExtension.Length)
        p += gifGraphicControlExtension.Length

        Array.Copy(gifImageDescriptor, 0, gifAnimation, p, gifImageDescriptor.Length)
        p += gifImageDescriptor.Length

        Array.Copy(gifLzwData, 0, gifAnimation, p, gifLzwData.Length)
        p += gifLzwData.Length

        Return (gifAnimation)
    End Function

    ''' <summary>
    ''' Only the new frame's graphic control extension, image descriptor and LZW slice are taken.
    ''' Its header, screen descriptor and color table are dropped, so the frame is drawn with the
    ''' animation's existing global table.
    ''' </summary>
    Public Function AppendToGifAnimation(ByVal image As Image, ByVal delayTime As Short, ByVal gifAnimation As Byte()) As Byte()
        Dim gif As Byte() = Srfr.Utilities.ImageToGif(image)

        Dim gifGraphicControlExtension As Byte() = GetGifGraphicControlExtension(gif)

        Dim gifImageDescriptor As Byte() = GetGifImageDescriptor(gif)

        Dim gifLzwData As Byte() = GetGifLzwData(gif)
        SetDelayTime(gifGraphicControlExtension, delayTime)

        ' Scans backwards for the first byte equal to GifTrailer, which in a well-formed animation
        ' is its last byte. Copying i bytes then keeps everything before the trailer, and the
        ' appended LZW slice supplies a new trailer at the end.
        Dim i As Integer = gifAnimation.Length - 1
        While 0 < i
            If gifAnimation(i) = GifTrailer Then Exit While
            i -= 1
        End While

        Dim newGifAnimation(i + gifGraphicControlExtension.Length + gifImageDescriptor.Length + gifLzwData.Length - 1) As Byte

        Array.Copy(gifAnimation, 0, newGifAnimation, 0, i)

        Array.Copy(gifGraphicControlExtension, 0, newGifAnimation, i, gifGraphicControlExtension.Length)
        i += gifGraphicControlExtension.Length

        Array.Copy(gifImageDescriptor, 0, newGifAnimation, i, gifImageDescriptor.Length)
        i += gifImageDescriptor.Length

        Array.Copy(gifLzwData, 0, newGifAnimation, i, gifLzwData.Length)
        i += gifLzwData.Length

        Return (newGifAnimation)
    End Function

    ''' <summary>
    ''' Each slicer returns an array of the fixed block size. It stays all zeros when the input is
    ''' too short to reach the start of the next block, for example when it is shorter than 13 for
    ''' the screen descriptor.
    ''' </summary>
    Public Function GetGifHeader(ByVal gif As Byte()) As Byte()
        Dim header(GifHeaderSize - 1) As Byte

        If GifHeaderSize <= gif.Length Then
            Array.Copy(gif, 0, header, 0, GifHeaderSize)
        End If

        Return (header)
    End Function

    Public Function GetGifLogicalScreenDescriptor(ByVal gif As Byte()) As Byte()
        Dim descriptor(SizeOfGlobalColorTable - 1) As Byte

        If GifGlobalColorTable <= gif.Length Then
            Array.Copy(gif, GifLogicalScreenDescriptor, descriptor, 0, SizeOfGlobalColorTable)
        End If

        Return (descriptor)
    End Function

    Public Function GetGifGlobalColorTable(ByVal gif As Byte()) As Byte()
        Dim colorTable(GifGlobalColorTableSize - 1) As Byte

        If GifGraphicControlExtension <= gif.Length Then
            Array.Copy(gif, GifGlobalColorTable, colorTable, 0, GifGlobalColorTableSize)
        End If

        Return (colorTable)
    End Function

    Public Function GetGifGraphicControlExtension(ByVal gif As Byte()) As Byte()
        Dim extension(GifGraphicControlExtensionSize - 1) As Byte

        If GifImageDescriptor <= gif.Length Then
            Array.Copy(gif, GifGraphicControlExtension, extension, 0, GifGraphicControlExtensionSize)
        End If

        Return (extension)
    End Function

    Public Function GetGifImageDescriptor(ByVal gif As Byte()) As Byte()
        Dim descriptor(GifImageDescriptorSize - 1) As Byte

        If GifLzwData <= gif.Length Then
            Array.Copy(gif, GifImageDescriptor, descriptor, 0, GifImageDescriptorSize)
        End If

        Return (descriptor)
    End Function

    ''' <summary>
    ''' Unlike the fixed-size slicers, this returns Nothing when the file has no bytes past offset
    ''' 799. Otherwise it returns the whole tail, trailer included.
    ''' </summary>
    Public Function GetGifLzwData(ByVal gif As Byte()) As Byte()
        Dim lzwData() As Byte = Nothing

        If GifLzwData < gif.Length Then
            ReDim lzwData(gif.Length - GifLzwData - 1)
            Array.Copy(gif, GifLzwData, lzwData, 0, gif.Length - GifLzwData)
        End If

        Return (lzwData)
    End Function

    ''' <summary>
    ''' The delay field is little-endian, so the low byte goes first. Worked example: 300 splits
    ''' into b1 = 44 and b0 = 1. Slices shorter than the 8-byte extension are left untouched.
    ''' </summary>
    Public Sub SetDelayTime(ByRef gce As Byte(), ByVal delayTime As Short)
        If gce.Length < GifGraphicControlExtensionSize Then Exit Sub

        Dim b0 As Byte = CByte((delayTime >> 8) And &HFF)
        Dim b1 As Byte = CByte(delayTime And &HFF)

        ' This gives an offset relative to the extension slice rather than the whole file, 785 -
        ' 781 = 4.
        Dim p As Integer = GifGceDelayTime - GifGraphicControlExtension

        gce(p) = b1
        p += 1
        gce(p) = b0
    End Sub

#End Region

#Region " Strings "

    ''' <summary>
    ''' Scientific notation with one to four decimals, so 12345 gives "1.2345E+04" and 0.5 gives
    ''' "5.0E-01". Padding only lengthens the string and never cuts it. FString below produces the
    ''' same text.
    ''' </summary>
    Friend Function EString(ByVal val As Double, Optional ByVal len As Integer = 0) As String
        EString = Format(val, "0.0###E+00")
        While EString.Length < len
            EString &= " "
        End While
    End Function

    Friend Function FString(ByVal val As Double, Optional ByVal len As Integer = 0) As String
        FString = Format(val, "0.0###E+00")
        While FString.Length < len
            FString &= " "
        End While
    End Function

    Friend Function DistString(ByVal dist As Double, Optional ByVal len As Integer = 0) As String
        DistString = Format(dist, "0.000") & " m"
        While DistString.Length < len
            DistString &= " "
        End While
    End Function

    Friend Function TimeString(ByVal time As Double, Optional ByVal len As Integer = 0) As String
        ' Time is taken in seconds and shown in hours, so 5400 gives "1.500 hr".
        TimeString = Format(time / 3600, "0.000") & " hr"
        While TimeString.Length < len
            TimeString &= " "
        End While
    End Function

    ''' <summary>
    ''' NaN, infinity and Double.MaxValue get word labels and jump past the arithmetic, but they are
    ''' still padded at butt_out. A negative time is shown with a leading minus over its magnitude.
    ''' </summary>
    Public Function HHMMSS(ByVal time As Double, Optional ByVal len As Integer = 0) As String
        If Double.IsNaN(time) Then
            HHMMSS = "NaN"
            GoTo butt_out
        ElseIf Double.IsInfinity(time) Then
            HHMMSS = "Infinity"
            GoTo butt_out
        ElseIf time = Double.MaxValue Then
            HHMMSS = "MaxTime"
            GoTo butt_out
        ElseIf time < 0 Then
            HHMMSS = "-"
            time = -time
        Else
            HHMMSS = ""
        End If

        Try
            Dim hh As Integer = CInt(Math.Floor(time / 3600))
            time -= hh * 3600.0
            Dim mm As Integer = CInt(Math.Floor(time / 60))
            time -= mm * 60.0
            ' CInt rounds the leftover seconds, which can reach 60. Worked example: 59.7 gives ss
            ' = 60, which carries to "00:01:00", while 3725.6 gives "01:02:06". Hours are not
            ' wrapped at 24.
            Dim ss As Integer = CInt(time)

            'Round, just in case.
            If ss = 60 Then
                ss = 0
                mm += 1
            End If

            If mm = 60 Then
                mm = 0
                hh += 1
            End If

            HHMMSS &= Format(hh, "00") & ":" & Format(mm, "00") & ":" & Format(ss, "00")
        Catch ex As Exception
            ' A time too large for an Integer hour count makes CInt throw. The whole result,
            ' including any minus sign, is then replaced by this marker.
            HHMMSS = "Ov:er:fl:ow"
        End Try

butt_out:
        While HHMMSS.Length < len
            HHMMSS &= " "
        End While
    End Function

    Public Function HHMMSSFF(ByVal time As Double, Optional ByVal len As Integer = 0) As String
        If Double.IsNaN(time) Then
            HHMMSSFF = "NaN"
            GoTo butt_out
        ElseIf Double.IsInfinity(time) Then
            HHMMSSFF = "Infinity"
            GoTo butt_out
        ElseIf time = Double.MaxValue Then
            HHMMSSFF = "MaxTime"
            GoTo butt_out
        ElseIf time < 0 Then
            HHMMSSFF = "-"
            time = -time
        Else
            HHMMSSFF = ""
        End If

        Try
            Dim hh As Integer = CInt(Math.Floor(time / 3600))
            time -= hh * 3600.0
            Dim mm As Integer = CInt(Math.Floor(time / 60))
            time -= mm * 60.0
            ' Seconds are floored here so that the fraction feeds the hundredths, and the carries
            ' run from ff through ss to mm. Worked example: 59.996 gives ff = CInt(99.6) = 100,
            ' which carries to "00:01:00.00".
            Dim ss As Integer = CInt(Math.Floor(time))
            time -= ss
            Dim ff As Integer = CInt(time * 100)

            'Round, just in case.
            If ff = 100 Then
                ff = 0
                ss += 1
            End If

            If ss = 60 Then
                ss = 0
                mm += 1
            End If

            If mm = 60 Then
                mm = 0
                hh += 1
            End If

            HHMMSSFF &= Format(hh, "00") & ":" & Format(mm, "00") & ":" & Format(ss, "00") & "." & Format(ff, "00")
        Catch ex As Exception
            HHMMSSFF = "Ov:er:fl:ow"
        End Try

butt_out:
        While HHMMSSFF.Length < len
            HHMMSSFF &= " "
        End While
    End Function

    Friend Function SlopeString(ByVal slope As Double, Optional ByVal len As Integer = 0) As String
        SlopeString = Format(slope, "0.0000") & " m/m"
        While SlopeString.Length < len
            SlopeString &= " "
        End While
    End Function

    Friend Function DepthString(ByVal depth As Double, Optional ByVal len As Integer = 0) As String
        ' Metres are shown as millimetres, so 0.0125 gives "12.50 mm". FlowString likewise turns
        ' m³/s into l/s by multiplying by 1000.
        DepthString = Format(depth * 1000, "0.00") & " mm"
        While DepthString.Length < len
            DepthString &= " "
        End While
    End Function

    Friend Function FlowString(ByVal flow As Double, Optional ByVal len As Integer = 0) As String
        FlowString = Format(flow * 1000, "0.000") & " l/s"
        While FlowString.Length < len
            FlowString &= " "
        End While
    End Function

    Friend Function FlowAreaString(ByVal flowArea As Double, Optional ByVal len As Integer = 0) As String
        ' Large areas drop to three decimals. A negative area always gets four decimals, because
        ' only the 1000 test is made.
        If 1000 <= flowArea Then
            FlowAreaString = Format(flowArea, "0.000") & " m²"
        Else
            FlowAreaString = Format(flowArea, "0.0000") & " m²"
        End If

        While FlowAreaString.Length < len
            FlowAreaString &= " "
        End While
    End Function

    Friend Function VolumeString(ByVal volume As Double, Optional ByVal len As Integer = 0) As String
        ' Fewer decimals as the volume grows, so 12345.678 gives "12345.68 m³" and 12.3 gives
        ' "12.30000 m³".
        If 10000 <= volume Then
            VolumeString = Format(volume, "0.00") & " m³"
        ElseIf 1000 <= volume Then
            VolumeString = Format(volume, "0.000") & " m³"
        ElseIf 100 <= volume Then
            VolumeString = Format(volume, "0.0000") & " m³"
        Else
            VolumeString = Format(volume, "0.00000") & " m³"
        End If
        While VolumeString.Length < len
            VolumeString &= " "
        End While
    End Function

    Friend Function FlowRateString(ByVal rate As Double, Optional ByVal len As Integer = 0) As String
        ' Converts m/s to m/hr by multiplying by 3600. InfRateString below multiplies by 1000 ×
        ' 3600 to show mm/hr, so 1E-6 gives "3.60 mm/hr".
        FlowRateString = Format(rate * 3600, "0.000") & " m/hr"
        While FlowRateString.Length < len
            FlowRateString &= " "
        End While
    End Function

    Friend Function InfRateString(ByVal rate As Double, Optional ByVal len As Integer = 0) As String
        InfRateString = Format(rate * 1000 * 3600, "0.00") & " mm/hr"
        While InfRateString.Length < len
            InfRateString &= " "
        End While
    End Function

    Friend Function PercentString(ByVal pct As Double, Optional ByVal len As Integer = 0) As String
        ' The input is already a percentage, not a fraction. The absolute value picks the
        ' decimals, so -12.34 gives "-12.3%" and 9.876 gives "9.88%".
        If 10 <= Math.Abs(pct) Then
            PercentString = Format(pct, "0.0") & "%"
        Else
            PercentString = Format(pct, "0.00") & "%"
        End If
        While PercentString.Length < len
            PercentString &= " "
        End While
    End Function

#End Region

End Module
