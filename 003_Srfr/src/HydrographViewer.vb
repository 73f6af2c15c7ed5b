' Plots the time history of one node property at one distance along the field, taken from an
' Irrigation's results, and copies the picture or the numbers to the clipboard. Setting Irrigation
' or IrrigationViewer fills the distance list from the last timestep and the property list from
' the global property tables. It then finds one Y range across all distances and draws the graph.
' UpdatePropertyDetails must run before UpdateUI, because UpdateUI plots against the time span, Y
' range and labels it sets. Drawing goes into mCanvas, and GraphicsFrame shows a clone of it.
Imports System.Math
Imports System.Drawing.Drawing2D

Partial Public Class HydrographViewer

#Region " Class variables"

    Private mNodeSymbols As List(Of String)
    ''' <summary>
    ''' X positions of the last timestep's nodes, in the same order as the Distances items, so
    ''' Distances.SelectedIndex indexes straight into this list.
    ''' </summary>
    Private mDistances As List(Of Double)

    ''' <summary>
    ''' Horizontal plot end in hours: UpdatePropertyDetails takes the last timestep's time in
    ''' seconds and divides it by 3600.
    ''' </summary>
    Private mMaxX As Double
    ''' <summary>
    ''' One Y range shared by every distance, in display units once UpdatePropertyDetails has scaled
    ''' it; both ends start at 0, so the range always includes zero.
    ''' </summary>
    Private mMinY, mMaxY As Double
    Private mXlabel As String
    ''' <summary>
    ''' The Y labels are built from the SI extremes before display scaling, by a formatter chosen
    ''' from the property's SI units.
    ''' </summary>
    Private mYminLabel As String
    Private mYmaxLabel As String

    ' declare the canvases for the graphic area
    Private mCanvas As Bitmap
    ''' <summary>
    ''' The bitmap GraphicsFrame shows; CloneCanvas disposes the previous one before replacing it.
    ''' </summary>
    Private mCanvas2 As Bitmap

    ' declare the pens and brush for drawing on the bitmap
    Dim PenBlack1 As New Pen(Color.Black, 1)

    Dim PenBlack2 As New Pen(Color.Black, 2)
    Dim PenDarkGray1 As New Pen(Color.DarkGray, 1)
    Dim PenDarkGray2 As New Pen(Color.DarkGray, 2)
    Dim PenDarkBlue1 As New Pen(Color.DarkBlue, 1)
    Dim PenDarkBlue2 As New Pen(Color.DarkBlue, 2)

    Dim BrushBlack As Brush = New SolidBrush(Color.Black)
    Dim BrushDarkGray As Brush = New SolidBrush(Color.DarkGray)
    Dim BrushLightGray As Brush = New SolidBrush(Color.LightGray)
    Dim BrushStreamBlue As Brush = New SolidBrush(Color.CornflowerBlue)

    Dim Vertical As New StringFormat(StringFormatFlags.DirectionVertical)

    ' declare a Graphics object called mGraphics to handle the work
    Dim mGraphics As Graphics
    Dim mWinRectF As RectangleF
    Dim mViewRect As Rectangle
    Dim mRegionWidth, mRegionHeight As Integer

    Dim mRegion As Rectangle

    Private mGraph As XYGraph
    Protected mClipboardText As String

    Private mIrrigation As Irrigation
    Private mIrrigationViewer As IrrigationViewer

#End Region

    ''' <summary>
    ''' Gives GraphicsFrame its own copy of the freshly drawn mCanvas and disposes the copy it
    ''' showed before; UpdateUI calls this only after drawing.
    ''' </summary>
    Private Function CloneCanvas() As Bitmap

        ' copy the current static canvas bitmap
        If mCanvas2 IsNot Nothing Then
            mCanvas2.Dispose()
            mCanvas2 = Nothing
        End If

        mCanvas2 = CType(mCanvas.Clone, Bitmap)

        Return mCanvas2

    End Function

#Region " Public Properties "

    ''' <summary>
    ''' Setting either property rebuilds the lists, the scale and the graph through InitializeUI.
    ''' </summary>
    Public Property Irrigation() As Irrigation
        Get
            Return mIrrigation
        End Get
        Set(ByVal value As Irrigation)
            mIrrigation = value
            Me.InitializeUI()
        End Set
    End Property

    Public Property IrrigationViewer() As IrrigationViewer
        Get
            Return mIrrigationViewer
        End Get
        Set(ByVal value As IrrigationViewer)
            mIrrigationViewer = value
            Me.InitializeUI()
        End Set
    End Property

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Order matters: the scale needs the distance list and a selected property, and the drawing
    ''' needs the scale.
    ''' </summary>
    Private Sub InitializeUI()

        Me.InitDistanceList()
        Me.InitPropertyList()

        Me.UpdatePropertyDetails()

        Me.UpdateUI()

    End Sub

    Private Sub InitDistanceList()

        ' Without an Irrigation the list and the combo box keep their old contents.
        If Me.mIrrigation IsNot Nothing Then

            If mDistances IsNot Nothing Then
                mDistances.Clear()
                mDistances = Nothing
            End If

            mDistances = New List(Of Double)

            ' set Distance from last timestep in series
            Dim tstep As Timestep = mIrrigation.LastTimestep
            Dim sDist As String
            Me.Distances.Items.Clear()
            For Each curNode As Node In tstep.Nodes
                mDistances.Add(curNode.X)
                sDist = DistString(curNode.X, 0)
                Me.Distances.Items.Add(sDist)
            Next

            ' Needs at least one node in the last timestep; the selection can raise
            ' Distances_SelectedIndexChanged, which draws with the scale set before, and
            ' InitializeUI redraws once the scale is refreshed.
            Me.Distances.SelectedIndex = 0

        End If

    End Sub

    Private Sub InitPropertyList()

        'List of advanced node symbols
        If mNodeSymbols IsNot Nothing Then
            mNodeSymbols.Clear()
            mNodeSymbols = Nothing
        End If

        mNodeSymbols = New List(Of String)

        Me.NodeProperties.Items.Clear()

        For Each prop As Globals.PropertyDetail In Globals.AdvancedPropertyDetails
            ' Every symbol except T is offered, in both the advanced and the standard list.
            If prop.Symbol <> "T" Then
                mNodeSymbols.Add(prop.Symbol)
                Me.NodeProperties.Items.Add(prop.Symbol)
            End If
        Next

        ' Selecting Z can raise NodeProperties_SelectedIndexChanged, which recomputes the scale
        ' and redraws.
        Me.NodeProperties.SelectedItem = "Z"

        If mIrrigationViewer IsNot Nothing Then
            ' At the standard user level, the combo box items are replaced by the standard
            ' property set.
            If mIrrigationViewer.UserLevel = IrrigationViewer.UserLevels.Standard Then
                Me.NodeProperties.Items.Clear()
                For Each prop As Globals.PropertyDetail In Globals.StandardPropertyDetails
                    If prop.Symbol <> "T" Then
                        mNodeSymbols.Add(prop.Symbol)
                        Me.NodeProperties.Items.Add(prop.Symbol)
                    End If
                Next
                Me.NodeProperties.SelectedItem = "Z"
            End If
        End If

    End Sub

    Private Sub UpdatePropertyDetails()

        If Me.mIrrigation IsNot Nothing Then

            Dim sProperty As String = Me.NodeProperties.SelectedItem
            Dim prop As Globals.PropertyDetail = Globals.GetPropertyDetail(sProperty)

            ' For example, a last time of 7200 s gives the label from HHMMSS and an mMaxX of 2
            ' hours.
            Me.mMaxX = mIrrigation.LastTimestep.T
            mXlabel = HHMMSS(Me.mMaxX, 0)
            Me.mMaxX /= 3600
            mMinY = 0
            mMaxY = 0
            ' Every distance's hydrograph is scanned, so switching the distance never needs a new
            ' scale.
            For Each dist As Double In mDistances
                Dim hydrograph As DataTable = mIrrigation.Hydrographs(sProperty, dist)
                Dim dataMinY As Double = DataColumnMin(hydrograph, 1)
                If mMinY > dataMinY Then mMinY = dataMinY
                Dim dataMaxY As Double = DataColumnMax(hydrograph, 1)
                If mMaxY < dataMaxY Then mMaxY = dataMaxY
            Next

            ' The labels below come from the SI values; only afterwards are mMinY and mMaxY
            ' multiplied into display units.
            mYminLabel = Nothing
            mYmaxLabel = Nothing

            ' write title labels and / or convert data to display units here.
            Select Case prop.SiUnits

                Case "m"
                    mYminLabel = DistString(mMinY, 0)
                    mYmaxLabel = DistString(mMaxY, 0)

                Case "mm"
                    mYminLabel = DepthString(mMinY, 0)
                    mYmaxLabel = DepthString(mMaxY, 0)
                    ' A depth of 0.08 m stored in SI becomes 80 on the plotted scale.
                    mMinY *= 1000.0!
                    mMaxY *= 1000.0!

                Case "m²"
                    mYminLabel = FlowAreaString(mMinY, 0)
                    mYmaxLabel = FlowAreaString(mMaxY, 0)

                Case "m/s"
                    mYminLabel = FlowRateString(mMinY, 0)
                    mYmaxLabel = FlowRateString(mMaxY, 0)
                    ' Seconds become hours: 0.001 m/s is plotted as 3.6.
                    mMinY *= 3600.0!
                    mMaxY *= 3600.0!

                Case "mm/s"
                    mYminLabel = InfRateString(mMinY, 0)
                    mYmaxLabel = InfRateString(mMaxY, 0)
                    ' 2E-06 m/s is plotted as 7.2.
                    mMinY *= 3600.0! * 1000.0!
                    mMaxY *= 3600.0! * 1000.0!

                Case "m³/s"
                    mYminLabel = FlowString(mMinY, 0)
                    mYmaxLabel = FlowString(mMaxY, 0)
                    mMinY *= 1000.0!
                    mMaxY *= 1000.0!

                Case "s"
                    mYminLabel = TimeString(mMinY, 0)
                    mYmaxLabel = TimeString(mMaxY, 0)
                    ' Seconds become hours, matching the time axis.
                    mMinY /= 3600.0!
                    mMaxY /= 3600.0!

                Case Else
                    ' Unknown units keep their SI values and get scientific-notation labels.
                    mYminLabel = Format(mMinY, "0.0###E+00")
                    mYmaxLabel = Format(mMaxY, "0.0###E+00")


            End Select

        End If

    End Sub

    ''' <summary>
    ''' Draws the hydrograph of the selected property at the selected distance on the scale
    ''' UpdatePropertyDetails prepared: time in hours, the values in the same display units as
    ''' mMinY and mMaxY, and the end labels on the axes.
    ''' </summary>
    Private Sub UpdateUI()

        ' Needs data and both selections; a zero-sized frame would make the Bitmap constructor
        ' throw.
        If mIrrigation Is Nothing Or Me.NodeProperties.SelectedItem Is Nothing Or Me.Distances.SelectedIndex < 0 Then Exit Sub
        If GraphicsFrame.Width < 1 Or GraphicsFrame.Height < 1 Then Exit Sub

        Dim sProperty As String = Me.NodeProperties.SelectedItem
        Dim hydrograph As DataTable = mIrrigation.Hydrographs(sProperty, mDistances(Me.Distances.SelectedIndex))
        ' The table's rows are rescaled in place, time to hours and values by the display factor,
        ' so they sit on the same axes as mMaxX, mMinY and mMaxY.
        Dim scale As Double = DisplayScale(Globals.GetPropertyDetail(sProperty).SiUnits)
        For Each row As DataRow In hydrograph.Rows
            row(0) = row(0) / 3600
            row(1) = row(1) * scale
        Next

        ' A new bitmap each call matches the frame's current size.
        mCanvas = New Bitmap(GraphicsFrame.Width, GraphicsFrame.Height)
        mGraph = DrawPropertyGraph(mCanvas, hydrograph, PenDarkBlue2, mMaxX, mMinY, mMaxY, mXlabel, mYminLabel, mYmaxLabel)
        GraphicsFrame.Image = CloneCanvas()

    End Sub

    Private Sub CopyBitmapToClipboard()

        ' Passing True keeps the image on the clipboard after the application exits.
        If Me.GraphicsFrame.Image IsNot Nothing Then Clipboard.SetDataObject(Me.GraphicsFrame.Image, True)

    End Sub

    Private Sub CopyDataToClipboard()

        If Me.mIrrigation IsNot Nothing Then

            Dim sProperty As String = Me.NodeProperties.SelectedItem
            Dim curProp As Globals.PropertyDetail = Globals.GetPropertyDetail(sProperty)

            ' write title labels and / or convert data to display units here.
            Dim sMeasureUnits As String

            ' The copied values are unscaled SI, so the mm and mm/s properties are headed with m
            ' and m/s, the units UpdatePropertyDetails scales them from.
            Select Case curProp.SiUnits

                Case "mm"
                    sMeasureUnits = sProperty & " (m)"

                Case "mm/s"
                    sMeasureUnits = sProperty & " (m/s)"

                Case Else
                    sMeasureUnits = sProperty & " (" & curProp.SiUnits & ")"

            End Select

            ' The output is a title line, a column header line and one tab-separated line per row,
            ' e.g. "0.000<Tab>1.2345E-02".
            mClipboardText = sMeasureUnits & vbLf
            mClipboardText = mClipboardText & "Time (s)" & vbTab & sMeasureUnits & " @ X = "
            Dim dist As Double = mDistances(Me.Distances.SelectedIndex)
            Dim sDist As String = Format(dist, "0.000") & " m"
            mClipboardText = mClipboardText & sDist & vbLf
            Dim hydrograph As DataTable = mIrrigation.Hydrographs(sProperty, dist)
            ' Time is written in seconds and the value in SI, with no display scaling.
            For Each row As DataRow In hydrograph.Rows
                Dim time As Double = row.Item(0)
                Dim value As Double = row.Item(1)
                mClipboardText = mClipboardText & Format(time, "0.000") & vbTab
                mClipboardText = mClipboardText & Format(value, "0.0000E+00") & vbLf
            Next row

            Clipboard.SetDataObject(mClipboardText, True)

        End If

    End Sub

    Private Sub CopyAllDataToClipboard()

        If Me.mIrrigation IsNot Nothing Then

            ' Any answer other than Yes leaves the clipboard untouched.
            Dim msgResult As MsgBoxResult = MsgBox("This operation may take several minutes." & vbLf & vbLf & "Do you want to continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Copy All Operation Warning")
            If msgResult <> MsgBoxResult.Yes Then Exit Sub

            Dim oldCursor As Cursor = Me.Cursor
            Me.Cursor = Cursors.WaitCursor

            Dim sProperty As String = Me.NodeProperties.SelectedItem
            Dim curProp As Globals.PropertyDetail = Globals.GetPropertyDetail(sProperty)

            ' write title labels and / or convert data to display units here.
            Dim sMeasureUnits As String

            Select Case curProp.SiUnits

                Case "mm"
                    sMeasureUnits = sProperty & " (m)"

                Case "mm/s"
                    sMeasureUnits = sProperty & " (m/s)"

                Case Else
                    sMeasureUnits = sProperty & " (" & curProp.SiUnits & ")"

            End Select

            mClipboardText = sMeasureUnits & vbLf
            mClipboardText = mClipboardText & "Time (s)" & vbTab & sMeasureUnits & " @ X = "

            ' The header gets one column per distance; the last one ends the line with a linefeed
            ' instead of a tab.
            Dim delim As Char = vbTab
            For i As Integer = 0 To mDistances.Count - 1
                If i = mDistances.Count - 1 Then delim = vbLf
                Dim dist As Double = mDistances(i)
                Dim sDist As String = Format(dist, "0.000") & " m"
                mClipboardText = mClipboardText & sDist & delim
            Next

            ' The row count and time column come from the first distance, so at least one distance
            ' is needed.
            Dim hydrograph As DataTable = mIrrigation.Hydrographs(sProperty, mDistances(0))
            Dim numRows As Integer = hydrograph.Rows.Count
            Dim strData(numRows) As String
            For row As Integer = 0 To numRows - 1
                StatusLabel.Text = "Copying " & (row + 1).ToString & " of " & numRows.ToString
                StatusStrip.Refresh()
                ' This lets the status label repaint and the window answer input during the long
                ' loop.
                Application.DoEvents()
                Dim hydrographRow As DataRow = hydrograph.Rows(row)
                Dim time As Double = hydrographRow.Item(0)
                Dim value As Double = hydrographRow.Item(1)
                strData(row) = strData(row) & Format(time, "0.000") & vbTab
                delim = vbTab
                For col As Integer = 0 To mDistances.Count - 1
                    If col = mDistances.Count - 1 Then delim = vbLf
                    Dim dist As Double = mDistances(col)
                    ' Hydrographs is called once per row per distance, so 500 rows at 40 distances
                    ' makes 20000 calls.
                    Dim hydrographAll As DataTable = mIrrigation.Hydrographs(sProperty, dist)
                    If row < hydrographAll.Rows.Count Then
                        hydrographRow = hydrographAll.Rows(row)
                        time = hydrographRow.Item(0)
                        value = hydrographRow.Item(1)
                        strData(row) = strData(row) & Format(value, "0.0000E+00") & delim
                    Else
                        ' A distance with fewer rows than the first is padded with 0 in the
                        ' missing rows.
                        strData(row) = strData(row) & "0" & delim
                    End If
                Next
            Next

            ' The per-row strings are joined after the loop, giving one line for each row of the
            ' first distance.
            For row As Integer = 0 To numRows - 1
                mClipboardText = mClipboardText & strData(row)
            Next

            StatusLabel.Text = ""

            Clipboard.SetDataObject(mClipboardText, True)

            Me.Cursor = oldCursor

        End If

    End Sub

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' A new property needs a new Y range and labels before redrawing.
    ''' </summary>
    Private Sub NodeProperties_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles NodeProperties.SelectedIndexChanged

        Me.UpdatePropertyDetails()
        Me.UpdateUI()

    End Sub

    ''' <summary>
    ''' Only a redraw is needed; the Y range already covers every distance.
    ''' </summary>
    Private Sub Distances_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Distances.SelectedIndexChanged

        Me.UpdateUI()

    End Sub

    Private Sub GraphicsFrame_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles GraphicsFrame.MouseDown

        Dim pntClick As New Point(e.X, e.Y)

        ' Only the right button acts: it opens the context menu at the click point, relative to
        ' the picture box.
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
            Case Windows.Forms.MouseButtons.Middle
            Case Windows.Forms.MouseButtons.Right
                Me.HydrographContextMenu.Visible = False
                Dim sndr As PictureBox = DirectCast(sender, PictureBox)
                Me.HydrographContextMenu.Show(sndr, pntClick)
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' The Edit menu items and the context menu items call the same copy routines.
    ''' </summary>
    Private Sub EditCopyDataItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditCopyDataItem.Click

        Me.CopyDataToClipboard()


    End Sub

    Private Sub CopyDataItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyDataItem.Click

        Me.CopyDataToClipboard()

    End Sub

    Private Sub EditCopyAllDataItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditCopyAllDataItem.Click

        Me.CopyAllDataToClipboard()


    End Sub

    Private Sub EditCopyBitmapItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditCopyBitmapItem.Click

        Me.CopyBitmapToClipboard()

    End Sub

    Private Sub CopyBitmapItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyBitmapItem.Click

        Me.CopyBitmapToClipboard()

    End Sub

    ''' <summary>
    ''' Redraws onto a bitmap of the new frame size.
    ''' </summary>
    Private Sub HydrographViewer_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        Me.UpdateUI()

    End Sub

    Private Sub FileExitItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileExitItem.Click

        Me.Close()

    End Sub

#End Region

End Class
