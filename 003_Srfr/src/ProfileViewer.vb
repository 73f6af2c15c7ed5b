''' <summary>
''' Displays a graph of one chosen property of an Irrigation along the field length at one chosen
''' time, and copies that profile as an image or as tab-separated text. Setting Irrigation or
''' IrrigationViewer runs InitializeUI. InitializeUI fills the time and property lists, computes the
''' axis range and labels over every listed time, and then draws. A new property selection
''' recomputes the range and redraws, while a new time or a resize only redraws. mTimes is kept
''' index-aligned with the Times list, and the drawing and copy methods find the profile table
''' through that shared index.
''' </summary>
Public Class ProfileViewer

    ''' <summary>
    ''' Symbols collected alongside the NodeProperties items; X is never added.
    ''' </summary>
    Private mNodeSymbols As List(Of String)
    ''' <summary>
    ''' Simulation times in seconds offered for selection; entry i is the time shown at
    ''' Times.Items(i), and the first timestep is left out.
    ''' </summary>
    Private mTimes As List(Of Double)
    ''' <summary>
    ''' Graph extents set by UpdatePropertyDetails: mMaxX is the field length in m, and mMinY/mMaxY
    ''' span the profiles at every listed time, always include zero, and are already converted to
    ''' display units.
    ''' </summary>
    Private mMaxX, mMinY, mMaxY As Double
    ''' <summary>
    ''' Axis end labels, formatted from the SI values before the Y extents are converted.
    ''' </summary>
    Private mXlabel, mYminLabel, mYmaxLabel As String
    ''' <summary>
    ''' Bitmap that UpdateUI draws on; mCanvas2 is the clone given to GraphicsFrame, so the frame
    ''' holds a different bitmap from the one being drawn.
    ''' </summary>
    Private mCanvas As Bitmap
    Private mCanvas2 As Bitmap
    Private PenBlack1 As New Pen(Color.Black, 1)
    Private PenBlack2 As New Pen(Color.Black, 2)
    Private PenDarkGray1 As New Pen(Color.DarkGray, 1)
    Private PenDarkGray2 As New Pen(Color.DarkGray, 2)
    Private PenDarkBlue1 As New Pen(Color.DarkBlue, 1)
    Private PenDarkBlue2 As New Pen(Color.DarkBlue, 2)
    Private BrushBlack As Brush = New SolidBrush(Color.Black)
    Private BrushDarkGray As Brush = New SolidBrush(Color.DarkGray)
    Private BrushLightGray As Brush = New SolidBrush(Color.LightGray)
    Private BrushStreamBlue As Brush = New SolidBrush(Color.CornflowerBlue)
    Private Vertical As New StringFormat(StringFormatFlags.DirectionVertical)
    Private mGraphics As Graphics
    Private mWinRectF As RectangleF 'coordinates of the window defined by the data and scale
    Private mViewRect As Rectangle 'drawing area of the control
    Private mRegionWidth As Integer 'width of the contiguous drawing area
    Private mRegionHeight As Integer 'height of the contiguous drawing area
    Private mRegion As Rectangle 'area of the control designated for drawing
    Private mGraph As XYGraph
    ''' <summary>
    ''' Text rebuilt from the start by each copy method before it is placed on the clipboard.
    ''' </summary>
    Protected mClipboardText As String

#Region "Private methods"
    ''' <summary>
    ''' Disposes the previous copy first, because that copy is the frame's current image until the
    ''' caller assigns the returned clone in its place.
    ''' </summary>
    Private Function CloneCanvas() As Bitmap

        If Not mCanvas2 Is Nothing Then
            mCanvas2.Dispose()
            mCanvas2 = Nothing
        End If

        'make a copy of the canvas image
        mCanvas2 = CType(mCanvas.Clone, Bitmap)

        Return mCanvas2

    End Function
#End Region

#Region "Properties"

#Region "Private variables"
    Private mIrrigation As Irrigation
    Private mIrrigationViewer As IrrigationViewer
#End Region

#Region "Public properties"
    ''' <summary>
    ''' Assigning an Irrigation rebuilds the lists, the axis range and the graph.
    ''' </summary>
    Public Property Irrigation() As Irrigation
        Get
            Return mIrrigation
        End Get
        Set(ByVal Value As Irrigation)
            mIrrigation = Value
            InitializeUI()
        End Set
    End Property
    ''' <summary>
    ''' UserLevel decides whether standard or advanced properties are listed, so each assignment
    ''' rebuilds the UI as well.
    ''' </summary>
    Public Property IrrigationViewer() As IrrigationViewer
        Get
            Return mIrrigationViewer
        End Get
        Set(ByVal Value As IrrigationViewer)
            mIrrigationViewer = Value
            InitializeUI()
        End Set
    End Property
#End Region

#End Region

#Region "Methods"

#Region "Private methods"

    ''' <summary>
    ''' The order matters: UpdatePropertyDetails loops over mTimes and reads the selected property,
    ''' so both lists must be filled before the range is computed and the graph drawn.
    ''' </summary>
    Private Sub InitializeUI()

        InitTimeList()
        InitPropertyList()
        UpdatePropertyDetails()
        UpdateUI()

    End Sub

    Private Sub InitTimeList()

        If Not mIrrigation Is Nothing Then

            'reinitialize the list of available times
            If Not mTimes Is Nothing Then
                mTimes.Clear()
                mTimes = Nothing
            End If
            mTimes = New List(Of Double)
            Times.Items.Clear()

            'add a time string to the times list
            Dim TimeString As String
            ' Each timestep adds its time to mTimes and its text to Times at the same position,
            ' which keeps the two lists aligned.
            For Each Timestep As Timestep In mIrrigation.Timesteps
                mTimes.Add(Timestep.T)
                TimeString = Utilities.TimeString(Timestep.T, 0)
                Times.Items.Add(TimeString)
            Next

            'do not allow selection of the initial time
            mTimes.RemoveAt(0)
            ' Both lists drop entry 0 together so their indexes stay aligned; with no timesteps
            ' the removals throw, and selecting index 0 needs at least a second timestep.
            Times.Items.RemoveAt(0)
            ' Selecting raises Times.SelectedIndexChanged, so UpdateUI runs here; it exits early
            ' if no property is selected yet.
            Times.SelectedIndex = 0

        End If

    End Sub

    ''' <summary>
    ''' Fills the choices from the advanced list, then for a Standard user level replaces the
    ''' displayed choices with the standard list. Selecting Z raises
    ''' NodeProperties.SelectedIndexChanged, which recomputes the range and redraws before
    ''' InitializeUI does so again.
    ''' </summary>
    Private Sub InitPropertyList()

        'reinitialize the list of available results
        If Not mNodeSymbols Is Nothing Then
            mNodeSymbols.Clear()
            mNodeSymbols = Nothing
        End If
        mNodeSymbols = New List(Of String)

        'reinitialize the ux list of available results
        Dim PropertyDetail As Globals.PropertyDetail
        NodeProperties.Items.Clear()
        For Each PropertyDetail In Globals.AdvancedPropertyDetails
            'do not use X
            If Not PropertyDetail.Symbol = "X" Then
                'fill the list of available result symbols
                mNodeSymbols.Add(PropertyDetail.Symbol)
                'fill the user interface
                NodeProperties.Items.Add(PropertyDetail.Symbol)
            End If
        Next
        'set the initial selected item
        NodeProperties.SelectedItem = "Z"

        ' AndAlso skips the level check when no IrrigationViewer is set, and the advanced list
        ' then stays.
        If Not mIrrigationViewer Is Nothing AndAlso _
            mIrrigationViewer.UserLevel = IrrigationViewer.UserLevels.Standard Then
            'reinitialize the ui with standard properties
            NodeProperties.Items.Clear()
            For Each PropertyDetail In Globals.StandardPropertyDetails
                'do not use X
                If Not PropertyDetail.Symbol = "X" Then
                    'fill the list of available result symbols
                    mNodeSymbols.Add(PropertyDetail.Symbol)
                    'fill the user interface
                    NodeProperties.Items.Add(PropertyDetail.Symbol)
                End If
            Next
            'set the initial selected item
            NodeProperties.SelectedItem = "Z"
        End If

    End Sub

    ''' <summary>
    ''' The Y range is taken over the profiles at all listed times, not only the selected one, so
    ''' the vertical scale stays fixed while the user steps through Times.
    ''' </summary>
    Private Sub UpdatePropertyDetails()

        If Not mIrrigation Is Nothing Then

            'get the data object for the selected property symbol
            Dim Symbol As String = NodeProperties.SelectedItem
            Dim PropertyDetail As Globals.PropertyDetail = Globals.GetPropertyDetail(Symbol)

            'update amaximum distance for the arrival times graph
            mMaxX = mIrrigation.Plat.Length
            mXlabel = Utilities.DistString(mMaxX, 0)

            'update minimum and maximum property values for the vertical axis
            mMinY = 0
            ' Both extents start at zero, so the range always contains zero: values from 0.05 to
            ' 0.12 give mMinY 0 and mMaxY 0.12 before unit conversion.
            mMaxY = 0
            Dim ProfileTable As DataTable
            Dim MaxColVal, MinColVal As Double
            For Each Time As Double In mTimes
                ProfileTable = mIrrigation.Profiles(Symbol, Time)
                ' Column 1 of each profile table holds the property value; column 0 holds the
                ' distance.
                MinColVal = Utilities.DataColumnMin(ProfileTable, 1)
                If mMinY > MinColVal Then mMinY = MinColVal
                MaxColVal = Utilities.DataColumnMax(ProfileTable, 1)
                If mMaxY < MaxColVal Then mMaxY = MaxColVal
            Next

            'update the labels for the vertical axis
            mYminLabel = Nothing
            mYmaxLabel = Nothing
            ' Labels are formatted from the SI extents first, and only then are the extents
            ' converted to plotting units; for mm, a maximum of 0.12 is labelled by DepthString
            ' and becomes mMaxY 120.
            Select Case PropertyDetail.SiUnits
                Case Is = "m"
                    mYminLabel = Utilities.DistString(mMinY, 0)
                    mYmaxLabel = Utilities.DistString(mMaxY, 0)
                Case Is = "mm"
                    mYminLabel = Utilities.DepthString(mMinY, 0)
                    mYmaxLabel = Utilities.DepthString(mMaxY, 0)
                    mMinY = mMinY * 1000
                    mMaxY = mMaxY * 1000
                Case Is = "m²"
                    mYminLabel = Utilities.FlowAreaString(mMinY, 0)
                    mYmaxLabel = Utilities.FlowAreaString(mMaxY, 0)
                Case Is = "m/s"
                    mYminLabel = Utilities.FlowRateString(mMinY, 0)
                    mYmaxLabel = Utilities.FlowRateString(mMaxY, 0)
                    ' Per second to per hour: 0.001 becomes 3.6.
                    mMinY = mMinY * 3600
                    mMaxY = mMaxY * 3600
                Case Is = "mm/s"
                    mYminLabel = Utilities.InfRateString(mMinY, 0)
                    mYmaxLabel = Utilities.InfRateString(mMaxY, 0)
                    ' Per second to per hour and m to mm: 1E-06 becomes 3.6.
                    mMinY = mMinY * 3600 * 1000
                    mMaxY = mMaxY * 3600 * 1000
                Case Is = "m³/s"
                    mYminLabel = Utilities.FlowString(mMinY, 0)
                    mYmaxLabel = Utilities.FlowString(mMaxY, 0)
                    ' Multiplied by 1000: 0.002 becomes 2.
                    mMinY = mMinY * 1000
                    mMaxY = mMaxY * 1000
                Case Is = "s"
                    mYminLabel = Utilities.TimeString(mMinY, 0)
                    mYmaxLabel = Utilities.TimeString(mMaxY, 0)
                    ' Seconds to hours: 7200 becomes 2.
                    mMinY = mMinY / (60 * 60)
                    mMaxY = mMaxY / (60 * 60)
                Case Else
                    ' Units not listed above keep their SI extents and get scientific labels, for
                    ' example 0.0123 as 1.23E-02.
                    mYminLabel = Format(mMinY, "0.0###E+00")
                    mYmaxLabel = Format(mMaxY, "0.0###E+00")
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Draws the profile of the selected property at the selected time on the scale
    ''' UpdatePropertyDetails prepared: distance in m, the values in the same display units as
    ''' mMinY and mMaxY, and the end labels on the axes.
    ''' </summary>
    Private Sub UpdateUI()

        ' Nothing is drawn until an Irrigation, a property and a time are all selected, which
        ' covers selection events raised while the lists are still being filled.
        If mIrrigation Is Nothing Or NodeProperties.SelectedItem Is Nothing Or Times.SelectedIndex < 0 Then Exit Sub
        ' A Bitmap cannot have zero width or height, for example while the form is minimized, so
        ' drawing is skipped.
        If GraphicsFrame.Width < 1 Or GraphicsFrame.Height < 1 Then Exit Sub

        Dim Symbol As String = NodeProperties.SelectedItem
        ' The selected list index maps straight into mTimes because both lists had the initial
        ' time removed together.
        Dim ProfileTable As DataTable = mIrrigation.Profiles(Symbol, mTimes(Times.SelectedIndex))
        Dim Scale As Double = DisplayScale(Globals.GetPropertyDetail(Symbol).SiUnits)
        ' Column 1 is multiplied into the same display units as mMinY and mMaxY before it is
        ' plotted.
        For Each Entry As DataRow In ProfileTable.Rows
            Entry(1) = Entry(1) * Scale
        Next

        ' A new bitmap the size of the frame, so a resize redraws at the new dimensions.
        mCanvas = New Bitmap(GraphicsFrame.Width, GraphicsFrame.Height)
        mGraph = DrawPropertyGraph(mCanvas, ProfileTable, PenDarkBlue2, mMaxX, mMinY, mMaxY, mXlabel, mYminLabel, mYmaxLabel)
        GraphicsFrame.Image = CloneCanvas()

    End Sub

    ''' <summary>
    ''' Copies the image the frame currently shows and does nothing before the first drawing; True
    ''' keeps the data on the clipboard after the application exits.
    ''' </summary>
    Private Sub CopyBitmapToClipboard()
        If Not GraphicsFrame.Image Is Nothing Then
            System.Windows.Forms.Clipboard.SetDataObject(GraphicsFrame.Image, True)
        End If
    End Sub

    ''' <summary>
    ''' Builds text for the selected property at the selected time: a title line, a header line,
    ''' then one tab-separated distance and value per table row.
    ''' </summary>
    Private Sub CopyDataToClipboard()

        If Not mIrrigation Is Nothing Then

            'get the data object for the selected node property
            Dim ProfileTable As DataTable
            Dim PropertyDetail As Globals.PropertyDetail
            Dim Symbol As String = NodeProperties.SelectedItem
            PropertyDetail = Globals.GetPropertyDetail(Symbol)
            Dim Name As String
            ' Values are written as stored, not in display units, so mm and mm/s properties are
            ' headed in m and m/s.
            If PropertyDetail.SiUnits = "mm" Then
                Name = Symbol & " (m)"
            ElseIf PropertyDetail.SiUnits = "mm/s" Then
                Name = Symbol & " (m/s)"
            Else
                Name = Symbol & " (" & PropertyDetail.SiUnits & ")"
            End If

            'dialog title
            mClipboardText = Name & ControlChars.Lf

            'copy column headers
            mClipboardText &= "Distance (m)" & ControlChars.Tab
            mClipboardText &= Name & " @ T = "
            Dim Time As Double = mTimes(Times.SelectedIndex)
            ' Time in seconds with four decimals: 90.5 becomes 90.5000 s.
            Dim TimeString As String = Format(Time, "0.0000") & " s"
            mClipboardText &= TimeString & ControlChars.Lf

            'copy the data values
            ProfileTable = mIrrigation.Profiles(Symbol, Time)
            Dim X, Val As Double
            Dim Entry As DataRow
            For Each Entry In ProfileTable.Rows
                ' Distance uses three decimals and the value uses four-digit scientific notation:
                ' 12.3 and 0.000456 become 12.300 and 4.5600E-04.
                X = CType(Entry.Item(0), Double)
                Val = CType(Entry.Item(1), Double)
                mClipboardText &= Format(X, "0.000") & ControlChars.Tab  'X value
                mClipboardText &= Format(Val, "0.0000E+00") & ControlChars.Lf 'property value
            Next

            'copy the text data to the clipboard
            System.Windows.Forms.Clipboard.SetDataObject(mClipboardText, True)

        End If

    End Sub

    ''' <summary>
    ''' Writes one column per listed time for the selected property, after a confirmation prompt,
    ''' because the table for every time is fetched again for every row.
    ''' </summary>
    Private Sub CopyAllDataToClipboard()

        If Not mIrrigation Is Nothing Then

            'test whether to truly copy
            Dim Result As MsgBoxResult = MsgBox("This operation may take several minutes." & ControlChars.Lf & ControlChars.Lf & "Do you want to continue?", _
            MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Copy All Operation Warning")
            ' Any answer other than Yes leaves the clipboard and cursor unchanged.
            If Result <> MsgBoxResult.Yes Then Exit Sub

            'change cursor
            Dim AppCursor As Cursor = Me.Cursor
            Me.Cursor = Cursors.WaitCursor

            'get the data object for the selected node property
            Dim ProfileTable As DataTable
            Dim PropertyDetail As Globals.PropertyDetail
            Dim Symbol As String = NodeProperties.SelectedItem
            PropertyDetail = Globals.GetPropertyDetail(Symbol)
            Dim Name As String
            If PropertyDetail.SiUnits = "mm" Then
                Name = Symbol & " (m)"
            ElseIf PropertyDetail.SiUnits = "mm/s" Then
                Name = Symbol & " (m/s)"
            Else
                Name = Symbol & " (" & PropertyDetail.SiUnits & ")"
            End If

            'dialog title
            mClipboardText = Name & ControlChars.Lf

            'copy column headers
            mClipboardText &= "Distance (m)" & ControlChars.Tab
            mClipboardText &= Name & " @ T = "
            Dim SepChar As Char = ControlChars.Tab
            Dim Time As Double
            Dim TimeString As String
            ' The header lists every time separated by tabs and ends the line after the last one;
            ' with times 60 and 120 it ends with 60.0000 s, a tab, 120.0000 s and a line feed.
            For i As Integer = 0 To mTimes.Count - 1
                If i = mTimes.Count - 1 Then SepChar = ControlChars.Lf
                Time = mTimes(i)
                TimeString = Format(Time, "0.0000") & " s"
                mClipboardText &= TimeString & SepChar
            Next

            'copy the data values
            'the final distance (row) dimension that's sorted should be common to all records
            Dim RowCount As Integer
            ' The row count and the distance column come from the last time's table, and rows
            ' missing from shorter tables are filled with 0.
            ProfileTable = mIrrigation.Profiles(Symbol, mTimes(mTimes.Count - 1))
            RowCount = ProfileTable.Rows.Count
            Dim RowDataString() As String
            ' ReDim gives RowCount + 1 elements; only the first RowCount are filled and joined.
            ReDim RowDataString(RowCount)
            Dim X, Val As Double
            Dim Entry As DataRow
            Dim J As Integer
            Dim K As Integer
            Dim M As Integer
            For J = 0 To RowCount - 1
                ' The status text is refreshed and DoEvents processes pending messages on each
                ' row, so progress appears during the long loop.
                StatusLabel.Text = "Copying " & (J + 1).ToString & " of " & RowCount.ToString
                StatusStrip.Refresh()
                Application.DoEvents()
                Entry = ProfileTable.Rows(J)
                X = CType(Entry.Item(0), Double)
                Val = CType(Entry.Item(1), Double)
                'copy the distance
                RowDataString(J) &= Format(X, "0.000") & ControlChars.Tab
                SepChar = ControlChars.Tab
                For K = 0 To mTimes.Count - 1
                    If K = mTimes.Count - 1 Then SepChar = ControlChars.Lf
                    Time = mTimes(K)
                    ProfileTable = mIrrigation.Profiles(Symbol, Time)
                    ' Row J exists in this table only if the table has more than J rows; otherwise
                    ' a 0 keeps the columns aligned.
                    If J < ProfileTable.Rows.Count Then
                        Entry = ProfileTable.Rows(J)
                        X = CType(Entry.Item(0), Double)
                        Val = CType(Entry.Item(1), Double)
                        RowDataString(J) &= Format(Val, "0.0000E+00") & SepChar
                    Else
                        RowDataString(J) &= "0" & SepChar
                    End If
                Next
            Next
            ' Rows are joined in distance order after the header; each row already ends with a
            ' line feed.
            For M = 0 To RowCount - 1
                mClipboardText &= RowDataString(M)
            Next

            'reset the status label
            StatusLabel.Text = ""

            'copy the text data to the clipboard
            System.Windows.Forms.Clipboard.SetDataObject(mClipboardText, True)

            'reset the cursor
            Me.Cursor = AppCursor

        End If

    End Sub

#End Region

#Region "Public methods"

#End Region

#Region "User interface events"

    ''' <summary>
    ''' A new property changes the units and range, so the extents and labels are recomputed before
    ''' drawing.
    ''' </summary>
    Private Sub NodeProperties_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles NodeProperties.SelectedIndexChanged
        UpdatePropertyDetails()
        UpdateUI()
    End Sub

    ''' <summary>
    ''' The range already covers every time, so only a redraw is needed.
    ''' </summary>
    Private Sub Times_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles Times.SelectedIndexChanged
        UpdateUI()
    End Sub

    Private Sub GraphicsFrame_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles GraphicsFrame.MouseDown

        'position of the mouse cursor
        Dim MousePosition As Point = New Point(e.X, e.Y)

        Select Case e.Button
            ' Only the right button opens the profile menu, placed at the click point relative to
            ' the picture box.
            Case Windows.Forms.MouseButtons.Right

                'hide the menu
                ProfileContextMenu.Visible = False

                'show the menu
                Dim PictureBox As PictureBox = CType(sender, PictureBox)
                ProfileContextMenu.Show(PictureBox, MousePosition)
        End Select

    End Sub

    ''' <summary>
    ''' The Edit menu items and the context menu items call the same copy methods.
    ''' </summary>
    Private Sub EditCopyDataItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditCopyDataItem.Click
        CopyDataToClipboard()
    End Sub
    Private Sub CopyDataItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyDataItem.Click
        CopyDataToClipboard()
    End Sub

    Private Sub EditCopyAllDataItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditCopyAllDataItem.Click
        CopyAllDataToClipboard()
    End Sub
    Private Sub EditCopyBitmapItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditCopyBitmapItem.Click
        CopyBitmapToClipboard()
    End Sub

    Private Sub CopyBitmapItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyBitmapItem.Click
        CopyBitmapToClipboard()
    End Sub

#End Region

#End Region

#Region "Event handlers"

#Region "Form events"

    ''' <summary>
    ''' Redraws at the frame's current size on each resize; UpdateUI skips zero-sized frames.
    ''' </summary>
    Private Sub ProfileViewer_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        UpdateUI()
    End Sub

    Private Sub FileExitItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileExitItem.Click
        Me.Close()
    End Sub

#End Region

#End Region

End Class
