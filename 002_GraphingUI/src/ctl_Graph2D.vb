' Draws a two-dimensional line graph of the DataTables held in one DataSet onto the inherited
' canvas, treating column 0 of each table as X and every later column as a Y series. Data enter
' through the constructor, InitializeGraph2D or AddData, each of which recomputes the shared min,
' max and range fields through FindMinMax before DrawImage runs. DrawImage scales fonts and tick
' spacing, takes room off the canvas for subtitles, key and inset, then draws grid, curves, curve
' labels, axes, key and inset in that order. Stored values pass through UnitX and UnitY only at
' draw or copy time, so a units change just triggers a redraw. ExtendedProperties on the DataSet,
' its tables and columns (Title, Key, Color, Symbol, Line, Label, Inset, Grid and others) steer
' what is drawn.
Option Strict On
Option Explicit On 
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Windows.Forms
Imports DataStore
Imports DataStore.UnitsDefinition
Partial Public Class ctl_Graph2D
  Inherits ctl_Canvas2D
  ''' <summary>
  ''' Leaves mDataSet as Nothing, and AddData and AddGrid do nothing until InitializeGraph2D
  ''' supplies a DataSet.
  ''' </summary>
  Public Sub New()
    ' This call is required by the Windows Form Designer.
    InitializeComponent()
  End Sub
  Public Sub New(ByVal _dataSet As DataSet)
    ' This call is required by the Windows Form Designer.
    InitializeComponent()
    ' Runs after InitializeComponent so the designer-created parts exist before the limits are
    ' computed from the data.
    InitializeGraph2D(_dataSet)
  End Sub

  ''' <summary>
  ''' Screen direction in which values grow along an axis. X is compared only with PosRight and Y
  ''' only with PosUp, so any other value, including PosUp on X, mirrors that axis.
  ''' </summary>
  Public Enum PositiveDirection
    PosUp
    PosDown
    PosLeft
    PosRight
  End Enum

  ''' <summary>
  ''' mDataSet holds every curve table; mDataTable is kept pointing at its first table, which
  ''' supplies axis names and the default axis titles.
  ''' </summary>
  Protected mDataSet As DataSet
  Protected mDataTable As DataTable

  ''' <summary>
  ''' Plot area as percentages of the canvas, applied to mWidth and mHeight after DrawImage has
  ''' shrunk them. Example: a 600 by 400 canvas at mLeft 0, mTop 0 gives a plot left edge of 60,
  ''' width 480, top 56 and height 304, so its bottom is at 360.
  ''' </summary>
  Protected Const GraphTop As Integer = 14 'Percent height
  Protected Const GraphMargin As Integer = 10 'Percent width
  Protected Const GraphWidth As Integer = 80  'Percent width
  Protected Const GraphHeight As Integer = 76 'Percent height

  ''' <summary>
  ''' Palette index that DrawCurves resets to 0 and that DrawCurves and DrawCurve advance for each
  ''' keyed table or column.
  ''' </summary>
  Protected mColorNo As Integer
  ''' <summary>
  ''' Defaults draw X increasing to the right and Y increasing upward.
  ''' </summary>
  Protected mPosDirX As PositiveDirection = PositiveDirection.PosRight
  Protected mPosDirY As PositiveDirection = PositiveDirection.PosUp

  ''' <summary>
  ''' Units whose display form UnitX, UnitY, LabelX and LabelY convert to; Units.None is the
  ''' starting value.
  ''' </summary>
  Private mUnitsX As Units = Units.None
  Private mUnitsY As Units = Units.None

  ''' <summary>
  ''' Data limits shared by every drawing routine. Each setter here and in SetMinMax keeps mRangeX
  ''' and mRangeY equal to max minus min.
  ''' </summary>
  Protected mMinX As Double
  Protected mMaxX As Double
  Protected mMinY As Double
  Protected mMaxY As Double
  Protected mRangeX As Double
  Protected mRangeY As Double
  ''' <summary>
  ''' True only after FindMinMax finds both ranges positive or after SetMinMax; DrawImage shows the
  ''' no-data message while it is False.
  ''' </summary>
  Protected mValidValues As Boolean = False

  ''' <summary>
  ''' Filled by DrawAxes with the plot rectangle of the last draw; empty before the first successful
  ''' draw.
  ''' </summary>
  Protected mGraphRect As Rectangle
  ''' <summary>
  ''' When True, DrawImage reserves room below the plot and DrawKeys draws the key there.
  ''' </summary>
  Protected mDisplayKey As Boolean = False

#Region " Properties "

  ''' <summary>
  ''' Shadows hides any inherited member of the same name. Setting it does not redraw, so call
  ''' DrawImage afterwards.
  ''' </summary>
  Public Shadows Property PosDirX() As PositiveDirection
    Get
      Return mPosDirX
    End Get
    Set(ByVal Value As PositiveDirection)
      mPosDirX = Value
    End Set
  End Property

  ''' <summary>
  ''' Same as PosDirX, for the vertical axis; no redraw on set.
  ''' </summary>
  Public Shadows Property PosDirY() As PositiveDirection
    Get
      Return mPosDirY
    End Get
    Set(ByVal Value As PositiveDirection)
      mPosDirY = Value
    End Set
  End Property

  ''' <summary>
  ''' Name of the first column cut at the first space, for example "Time (s)" gives "Time". Empty
  ''' when there is no table or it has fewer than two columns; a name starting with a space is
  ''' returned whole, because only an index above 0 truncates.
  ''' </summary>
  Public ReadOnly Property NameX() As String
    Get
      Dim temp As String = String.Empty
      If Not mDataTable Is Nothing AndAlso 2 <= mDataTable.Columns.Count Then
        temp = mDataTable.Columns.Item(0).ColumnName
        Dim endIndex As Integer = temp.IndexOf(" ")
        If 0 < endIndex Then
          temp = temp.Substring(0, endIndex)
        End If
      End If
      Return temp
    End Get
  End Property

  ''' <summary>
  ''' Same as NameX, for the second column, which is the first Y series of the first table.
  ''' </summary>
  Public ReadOnly Property NameY() As String
    Get
      Dim temp As String = String.Empty
      If Not mDataTable Is Nothing AndAlso 2 <= mDataTable.Columns.Count Then
        temp = mDataTable.Columns.Item(1).ColumnName
        Dim endIndex As Integer = temp.IndexOf(" ")
        If 0 < endIndex Then
          temp = temp.Substring(0, endIndex)
        End If
      End If
      Return temp
    End Get
  End Property

  ''' <summary>
  ''' Changing the units does not redraw; the next DrawImage uses the new value through UnitX and
  ''' LabelX.
  ''' </summary>
  Public Property UnitsX() As Units
    Get
      Return mUnitsX
    End Get
    Set(ByVal Value As Units)
      mUnitsX = Value
    End Set
  End Property

  ''' <summary>
  ''' Like UnitsX, but LabelY keeps units written in the label text itself ahead of this setting.
  ''' </summary>
  Public Property UnitsY() As Units
    Get
      Return mUnitsY
    End Get
    Set(ByVal Value As Units)
      mUnitsY = Value
    End Set
  End Property

  ''' <summary>
  ''' Only widens the range: a value above the current minimum is ignored. Example: with min 0 and
  ''' max 10, setting 5 changes nothing, setting -3 gives min -3 and range 13. mValidValues is not
  ''' touched.
  ''' </summary>
  Public Property MinX() As Double
    Get
      Return mMinX
    End Get
    Set(ByVal Value As Double)
      If Value < mMinX Then
        mMinX = Value
        mRangeX = mMaxX - mMinX
      End If
    End Set
  End Property

  ''' <summary>
  ''' Only widens: a value not above the current maximum is ignored, and the new maximum is stored
  ''' exactly, without headroom.
  ''' </summary>
  Public Property MaxX() As Double
    Get
      Return mMaxX
    End Get
    Set(ByVal Value As Double)
      If mMaxX < Value Then
        mMaxX = Value
        mRangeX = mMaxX - mMinX
      End If
    End Set
  End Property

  ''' <summary>
  ''' Only widens downward, like MinX, and updates mRangeY.
  ''' </summary>
  Public Property MinY() As Double
    Get
      Return mMinY
    End Get
    Set(ByVal Value As Double)
      If Value < mMinY Then
        mMinY = Value
        mRangeY = mMaxY - mMinY
      End If
    End Set
  End Property

  ''' <summary>
  ''' Only widens upward; smaller values are ignored.
  ''' </summary>
  Public Property MaxY() As Double
    Get
      Return mMaxY
    End Get
    Set(ByVal Value As Double)
      If mMaxY < Value Then
        ' Unlike the other setters, this stores the new maximum with 5% headroom, matching
        ' FindMinMax. Example: 100 becomes 105, -100 becomes -95.
        mMaxY = Value * If(Value < 0, 0.95, 1.05)
        mRangeY = mMaxY - mMinY
      End If
    End Set
  End Property

  ''' <summary>
  ''' Plot rectangle in control pixels from the most recent DrawAxes, usable by callers for hit
  ''' testing against the plot.
  ''' </summary>
  Public ReadOnly Property GraphRect() As Rectangle
    Get
      Return mGraphRect
    End Get
  End Property

  ''' <summary>
  ''' Changing this takes effect on the next DrawImage, which sizes the key area from CountKeys.
  ''' </summary>
  Public Property DisplayKey() As Boolean
    Get
      Return mDisplayKey
    End Get
    Set(ByVal Value As Boolean)
      mDisplayKey = Value
    End Set
  End Property

#End Region
#Region " Methods "

  ''' <summary>
  ''' A Nothing argument is ignored and the previous data stay. The limits are computed from all
  ''' tables before mDataTable is chosen; FindMinMax does not read mDataTable, so this order is safe
  ''' to keep. No redraw happens here.
  ''' </summary>
  Public Sub InitializeGraph2D(ByVal _dataSet As DataSet)
    If Not _dataSet Is Nothing Then
      mDataSet = _dataSet
      FindMinMax()
      If 0 < mDataSet.Tables.Count Then
        mDataTable = mDataSet.Tables.Item(0)
      Else
        mDataTable = Nothing
      End If
    End If
  End Sub

  ''' <summary>
  ''' Disposes the canvas, then the DataSet and the first-table reference, and clears both fields so
  ''' later calls see Nothing.
  ''' </summary>
  Protected Overridable Sub DisposeGraph2D()
    DisposeOfCanvas()
    If Not mDataSet Is Nothing Then
      mDataSet.Dispose()
      mDataSet = Nothing
    End If
    If Not mDataTable Is Nothing Then
      mDataTable.Dispose()
      mDataTable = Nothing
    End If
  End Sub

#Region "Units Translation"

  ''' <summary>
  ''' NaN passes through unchanged so gap markers in the data stay NaN after conversion; other
  ''' values go to the display units chosen for UnitsX.
  ''' </summary>
  Protected Function UnitX(ByVal _siX As Double) As Double
    If Double.IsNaN(_siX) Then Return Double.NaN
    Return UnitValue(_siX, mUnitsSystem.DisplayUnits(Me.UnitsX))
  End Function

  Protected Function UnitY(ByVal _siY As Double) As Double
    If Double.IsNaN(_siY) Then Return Double.NaN
    Return UnitValue(_siY, mUnitsSystem.DisplayUnits(Me.UnitsY))
  End Function

  ''' <summary>
  ''' Rewrites an X column name for the display units of UnitsX.
  ''' </summary>
  Protected Function LabelX(ByVal _labelX As String) As String
    Return LabelUnits(_labelX, mUnitsSystem.DisplayUnits(Me.UnitsX))
  End Function

  Protected Function LabelY(ByVal _labelY As String) As String
    ' A Y label naming its own units keeps them, converted to their display form. Only labels
    ' without units take UnitsY.
    Dim textUnits As Units = UnitsFromString(DataStore.Utilities.ParseUnits(_labelY))
    If textUnits = Units.None Then
      Return LabelUnits(_labelY, mUnitsSystem.DisplayUnits(Me.UnitsY))
    End If
    Return LabelUnits(_labelY, mUnitsSystem.DisplayUnits(textUnits))
  End Function

#End Region
#Region "Set MinMax"

  ''' <summary>
  ''' Replaces the data-derived limits with exact values, without the 5% Y headroom, and marks them
  ''' valid even if a range is zero or negative. Any later FindMinMax, which AddData and RemoveData
  ''' call, overwrites them.
  ''' </summary>
  Public Overridable Sub SetMinMax(ByVal minX As Double, ByVal maxX As Double, ByVal minY As Double, ByVal maxY As Double)
    mMinX = minX
    mMaxX = maxX
    mMinY = minY
    mMaxY = maxY
    mRangeX = mMaxX - mMinX
    mRangeY = mMaxY - mMinY
    mValidValues = True
  End Sub

  ''' <summary>
  ''' Sets only the X limits; mValidValues keeps whatever it was.
  ''' </summary>
  Public Overridable Sub SetMinMaxX(ByVal minX As Double, ByVal maxX As Double)
    mMinX = minX
    mMaxX = maxX
    mRangeX = mMaxX - mMinX
  End Sub

  ''' <summary>
  ''' Sets only the Y limits; mValidValues keeps whatever it was.
  ''' </summary>
  Public Overridable Sub SetMinMaxY(ByVal minY As Double, ByVal maxY As Double)
    mMinY = minY
    mMaxY = maxY
    mRangeY = mMaxY - mMinY
  End Sub

#End Region
#Region "Find MinMax"

  ''' <summary>
  ''' Minimums start at 0 so the axes always include zero for all-positive data; maximums start at
  ''' Double.MinValue so the first real value replaces them. The ranges are not reset here.
  ''' </summary>
  Protected Overridable Sub ResetMinMax()
    mMinX = 0.0#
    mMaxX = Double.MinValue
    mMinY = 0.0#
    mMaxY = Double.MinValue
    mValidValues = False
  End Sub

  ''' <summary>
  ''' Scans every table with at least two columns, taking X from column 0 and Y from all later
  ''' columns, skipping NaN. Example: rows (1, 2) and (3, 8) give min X 0, max X 3, min Y 0, max Y 8
  ''' raised to 8.4, so ranges 3 and 8.4. With no usable rows the maxima stay at Double.MinValue,
  ''' the ranges come out negative and the graph shows the no-data message.
  ''' </summary>
  Protected Overridable Sub FindMinMax()
    ResetMinMax()
    If Not mDataSet Is Nothing Then
      For Each dataTable As DataTable In mDataSet.Tables
        If 1 < dataTable.Columns.Count Then
          For Each dataRow As DataRow In dataTable.Rows
            ' CDbl converts each cell, so every cell of a scanned table must convert to Double.
            Dim valX As Double = CDbl(dataRow.Item(0))
            If Not Double.IsNaN(valX) Then
              If valX < mMinX Then
                mMinX = valX
              End If
              If mMaxX < valX Then
                mMaxX = valX
              End If
            End If
            For colNo As Integer = 1 To dataTable.Columns.Count - 1
              Dim valY As Double = CDbl(dataRow.Item(colNo))
              If Not Double.IsNaN(valY) Then
                If valY < mMinY Then
                  mMinY = valY
                End If
                If mMaxY < valY Then
                  mMaxY = valY
                End If
              End If
            Next
          Next
        End If
      Next
      If 0.0# < mMinX And mMinX < mMaxX * 0.1 Then
        mMinX = 0.0#
      End If
      If 0.0F < mMinY And mMinY < mMaxY * 0.1 Then
        mMinY = 0.0#
      End If
      ' Adds 5% headroom above the highest Y value so the top of the curve does not sit on the
      ' border. Example: a maximum of 200 gives 210, one of -200 gives -190.
      mMaxY = mMaxY * If(mMaxY < 0, 0.95, 1.05)
      mRangeX = mMaxX - mMinX
      mRangeY = mMaxY - mMinY
    End If
    ' Both ranges must be positive. Example: one row at X 0 leaves max X 0 and range 0, so
    ' mValidValues stays False; a flat Y series at 5 still works because min Y is 0 and max Y
    ' becomes 5.25.
    If 0.0# < mRangeX And 0.0# < mRangeY Then
      mValidValues = True
    End If
  End Sub

#End Region
#Region "Scale Graph"

  ''' <summary>
  ''' Font size is the ceiling of the smaller of height/70 and width/70, plus 2, plus the
  ''' adjustment. Example: a 600 by 400 canvas gives min(5.71, 8.57) + 2 = 7.71, so 8 points plus
  ''' the adjustment; the Courier size uses width/80 instead, here min(5.71, 7.5) giving 8 as well.
  ''' </summary>
  Protected Overridable Sub ScaleFonts(ByVal adjustment As Single)
    Dim fontSize As Single = CInt(Math.Ceiling(Min(mHeight / 70.0F, mWidth / 70.0F) + 2.0F)) + adjustment
    mFont = New Font(mFont.FontFamily, fontSize)
    mBold = New Font(mFont, FontStyle.Bold)
    fontSize = CInt(Math.Ceiling(Min(mHeight / 70.0F, mWidth / 80.0F) + 2.0F)) + adjustment
    mCourier = New Font("Courier New", fontSize)
  End Sub

  ''' <summary>
  ''' Runs first in DrawImage, before mHeight is reduced for subtitles, key and inset, so fonts
  ''' scale with the full canvas. The ranges are converted to display units before
  ''' Utilities.Scale125 so the tick fields it is given match the values the axis loops step
  ''' through.
  ''' </summary>
  Protected Overridable Sub ScaleGraph()
    ScaleFonts(mFontAdjustment)
    Dim unitRangeX As Double = UnitX(mRangeX)
    Dim scaleX As Double = Utilities.Scale125(unitRangeX, mMajorTickX, mMinorTickX)
    Dim unitRangeY As Double = UnitY(mRangeY)
    Dim scaleY As Double = Utilities.Scale125(unitRangeY, mMajorTickY, mMinorTickY)
  End Sub

#End Region
#Region "Draw Titles"

  ''' <summary>
  ''' The title defaults to DataSetName and is replaced by a "Title" property only when that is
  ''' exactly a String. The title is centred on the whole control width at half its own height from
  ''' the top; each subtitle is centred on the canvas width at two or three line heights below mTop,
  ''' which DrawImage has already moved down to make room for them.
  ''' </summary>
  Protected Overridable Sub DrawGraphTitles()
    Dim temp As String = mDataSet.DataSetName
    If mDataSet.ExtendedProperties.Contains("Title") Then
      Dim titleObject As Object = mDataSet.ExtendedProperties.Item("Title")
      If titleObject.GetType Is GetType(String) Then
        temp = CType(titleObject, String)
      End If
    End If
    Dim stringSize As SizeF = mGraphics.MeasureString(temp, mBold)
    Dim stringX As Integer = CInt((Me.Width - stringSize.Width) / 2)
    Dim stringY As Integer = CInt(stringSize.Height / 2)
    AddText(temp, mBold, mBlackPen1.Color, stringX, stringY, False, False)
    If mDataSet.ExtendedProperties.Contains("Subtitle1") Then
      Dim subtitleObject1 As Object = mDataSet.ExtendedProperties.Item("Subtitle1")
      If subtitleObject1.GetType Is GetType(String) Then
        temp = CType(subtitleObject1, String)
        stringSize = mGraphics.MeasureString(temp, mFont)
        stringX = CInt(mLeft + (mWidth - stringSize.Width) / 2)
        stringY = CInt(mTop + (stringSize.Height * 2))
        AddText(temp, mFont, mBlackPen1.Color, stringX, stringY, False, False)
      End If
    End If
    If mDataSet.ExtendedProperties.Contains("Subtitle2") Then
      Dim subtitleObject2 As Object = mDataSet.ExtendedProperties.Item("Subtitle2")
      If subtitleObject2.GetType Is GetType(String) Then
        temp = CType(subtitleObject2, String)
        stringSize = mGraphics.MeasureString(temp, mFont)
        stringX = CInt(mLeft + (mWidth - stringSize.Width) / 2)
        stringY = CInt(mTop + (stringSize.Height * 3))
        AddText(temp, mFont, mBlackPen1.Color, stringX, stringY, False, False)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Defaults to the unit-converted name of column 1; a String "LeftAxisTitle" replaces it as
  ''' written, with no unit conversion. The text sits 3.5 line heights left of the plot, never
  ''' closer than 2 px to the edge, and is centred along the axis using its measured width. Example:
  ''' plot top 56, height 304, text width 100 gives a top at 56 + 102 = 158.
  ''' </summary>
  Protected Overridable Sub DrawLeftAxisTitle(ByVal table As DataTable)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    If 2 <= table.Columns.Count Then
      Dim temp As String = LabelY(table.Columns.Item(1).ColumnName)
      If table.ExtendedProperties.Contains("LeftAxisTitle") Then
        Dim titleObject As Object = table.ExtendedProperties.Item("LeftAxisTitle")
        If titleObject.GetType Is GetType(String) Then
          temp = CType(titleObject, String)
        End If
      End If
      Dim stringSize As SizeF = mGraphics.MeasureString(temp, mFont)
      Dim stringX As Single = Max(2.0F, graphLeft - (stringSize.Height * 3.5F))
      Dim stringY As Single = plotTop + (plotHeight - stringSize.Width) / 2
      ' Unlike the top and bottom titles, AddText gets True as its last argument here.
      AddText(temp, mFont, mBlackPen1.Color, CInt(stringX), CInt(stringY), False, True)
    End If
  End Sub

  ''' <summary>
  ''' Same default and override rule as the left title, using "RightAxisTitle". The text starts 2
  ''' line heights right of the plot but is pulled back so it ends at least 2 px inside the control
  ''' width.
  ''' </summary>
  Protected Overridable Sub DrawRightAxisTitle(ByVal table As DataTable)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    If 2 <= table.Columns.Count Then
      Dim temp As String = LabelY(table.Columns.Item(1).ColumnName)
      If table.ExtendedProperties.Contains("RightAxisTitle") Then
        Dim titleObject As Object = table.ExtendedProperties.Item("RightAxisTitle")
        If titleObject.GetType Is GetType(String) Then
          temp = CType(titleObject, String)
        End If
      End If
      Dim stringSize As SizeF = mGraphics.MeasureString(temp, mFont)
      Dim stringX As Single = Min(Me.Width - stringSize.Height - 2, graphRight + (stringSize.Height * 2))
      Dim stringY As Single = plotTop + (plotHeight - stringSize.Width) / 2
      AddText(temp, mFont, mBlackPen1.Color, CInt(stringX), CInt(stringY), False, True)
    End If
  End Sub

  ''' <summary>
  ''' Uses the unit-converted name of column 0 unless a String "TopAxisTitle" exists, and centres it
  ''' over the plot three line heights above its top edge.
  ''' </summary>
  Protected Overridable Sub DrawTopAxisTitle(ByVal table As DataTable)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    If 2 <= table.Columns.Count Then
      Dim temp As String = LabelX(table.Columns.Item(0).ColumnName)
      If table.ExtendedProperties.Contains("TopAxisTitle") Then
        Dim titleObject As Object = table.ExtendedProperties.Item("TopAxisTitle")
        If titleObject.GetType Is GetType(String) Then
          temp = CType(titleObject, String)
        End If
      End If
      Dim stringSize As SizeF = mGraphics.MeasureString(temp, mFont)
      Dim stringX As Single = graphLeft + (plotWidth - stringSize.Width) / 2
      Dim stringY As Single = plotTop - (stringSize.Height * 3)
      AddText(temp, mFont, mBlackPen1.Color, CInt(stringX), CInt(stringY), False, False)
    End If
  End Sub

  ''' <summary>
  ''' Uses the X name or a String "BottomAxisTitle", centred under the plot two line heights below
  ''' its bottom edge less 4 px.
  ''' </summary>
  Protected Overridable Sub DrawBottomAxisTitle(ByVal table As DataTable)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    If 2 <= table.Columns.Count Then
      Dim temp As String = LabelX(table.Columns.Item(0).ColumnName)
      If table.ExtendedProperties.Contains("BottomAxisTitle") Then
        Dim titleObject As Object = table.ExtendedProperties.Item("BottomAxisTitle")
        If titleObject.GetType Is GetType(String) Then
          temp = CType(titleObject, String)
        End If
      End If
      Dim stringSize As SizeF = mGraphics.MeasureString(temp, mFont)
      Dim stringX As Single = graphLeft + (plotWidth - stringSize.Width) / 2
      Dim stringY As Single = graphBottom + (stringSize.Height * 2) - 4
      AddText(temp, mFont, mBlackPen1.Color, CInt(stringX), CInt(stringY), False, False)
    End If
  End Sub

#End Region
#Region "Draw Keys"

  ''' <summary>
  ''' Counts entries the way DrawKeys draws them, so DrawImage reserves exactly the rows needed. A
  ''' table with any "Key" property is counted once if it is true and its columns are not examined;
  ''' otherwise each column with a true "Key" counts. True means a Boolean True or the exact,
  ''' case-sensitive string "True".
  ''' </summary>
  Protected Overridable Function CountKeys() As Integer
    Dim keyNo As Integer = 0
    For Each dataTable As DataTable In mDataSet.Tables
      If dataTable.ExtendedProperties.Contains("Key") Then
        Dim Value As Object = dataTable.ExtendedProperties.Item("Key")
        Dim flagKey As Boolean = False
        If Value.GetType Is GetType(Boolean) Then
          flagKey = CType(Value, Boolean)
        ElseIf Value.GetType Is GetType(String) Then
          flagKey = (CType(Value, String) = "True")
        End If
        If flagKey Then
          keyNo += 1
        End If
      Else
        For Each column As DataColumn In dataTable.Columns
          If column.ExtendedProperties.Contains("Key") Then
            Dim Value As Object = column.ExtendedProperties.Item("Key")
            Dim flagKey As Boolean = False
            If Value.GetType Is GetType(Boolean) Then
              flagKey = CType(Value, Boolean)
            ElseIf Value.GetType Is GetType(String) Then
              flagKey = (CType(Value, String) = "True")
            End If
            If flagKey Then
              keyNo += 1
            End If
          End If
        Next
      End If
    Next
    Return keyNo
  End Function

  ''' <summary>
  ''' Draws one row per keyed table or column in the strip below the plot that DrawImage reserved,
  ''' starting one line below mTop plus mHeight. Row n is at mTop + mHeight + (n + 1) font heights,
  ''' for example 312 and 324 with a bottom of 300 and a 12 px font. Each row has a 40 px sample
  ''' starting 10 px from the left, then the caption 10 px after it.
  ''' </summary>
  Protected Overridable Sub DrawKeys()
    If Not DisplayKey Then Exit Sub
    Dim keyNo As Integer = 0
    For Each table As DataTable In mDataSet.Tables
      If table.ExtendedProperties.Contains("Key") Then
        Dim Value As Object = table.ExtendedProperties.Item("Key")
        Dim flagKey As Boolean = False
        If Value.GetType Is GetType(Boolean) Then
          flagKey = CType(Value, Boolean)
        ElseIf Value.GetType Is GetType(String) Then
          flagKey = (CType(Value, String) = "True")
        End If
        If flagKey Then
          Dim valueX As Single = mLeft + 10
          Dim symbolX As Single = valueX + 40
          Dim symbolCenterX As Single = (valueX + symbolX) / 2
          Dim valueY As Single = mTop + mHeight + ((keyNo + 1) * mFont.Height)
          ' A table needs at least two rows to show a sample line or symbol; with fewer, "n/a" is
          ' written in its place.
          If 1 < table.Rows.Count Then
            ' Color(keyNo + 1) follows the increment-then-read order of DrawCurves, whose first
            ' keyed curve also takes palette entry 1; an explicit Color property replaces it.
            Dim keyColor As Color = Me.Color(keyNo + 1)
            If table.ExtendedProperties.Contains("Color") Then
              Value = table.ExtendedProperties.Item("Color")
              If Value.GetType Is GetType(Color) Then
                keyColor = CType(Value, Color)
              End If
            End If
            Dim keyPen As New Pen(keyColor, 2)
            ' Symbol "O" draws a circle of radius 4 and any other symbol a cross; a "Line"
            ' property of any value adds the line through it. Without a Symbol property only the
            ' line is drawn.
            If table.ExtendedProperties.Contains("Symbol") Then
              Value = table.ExtendedProperties.Item("Symbol")
              Dim symbol As String = CStr(Value)
              If symbol = "O" Then
                Dim symbolDiameter As Integer = 2 * 4
                Dim symbolRadius As Integer = 4
                mGraphics.DrawEllipse(keyPen, symbolCenterX - symbolRadius, valueY - symbolRadius, symbolDiameter, symbolDiameter)
              Else
                Dim symbolSize As Integer = 4
                mGraphics.DrawLine(keyPen, symbolCenterX - symbolSize, valueY - symbolSize, symbolCenterX + symbolSize, valueY + symbolSize)
                mGraphics.DrawLine(keyPen, symbolCenterX - symbolSize, valueY + symbolSize, symbolCenterX + symbolSize, valueY - symbolSize)
              End If
              If table.ExtendedProperties.Contains("Line") Then
                mGraphics.DrawLine(keyPen, valueX, valueY, symbolX, valueY)
              End If
            Else
              mGraphics.DrawLine(keyPen, valueX, valueY, symbolX, valueY)
            End If
          Else
            ' Shifting by half the font height (>> 1) centres the text vertically on the row.
            mGraphics.DrawString("n/a", mFont, mBlackBrush, valueX, valueY - (mFont.Height >> 1))
          End If
          ' Table-level keys use the table name as is, while column keys below go through LabelY
          ' and the unit rewrite.
          Dim caption As String = table.TableName
          mGraphics.DrawString(caption, mFont, mBlackBrush, symbolX + 10, valueY - (mFont.Height >> 1))
          keyNo += 1
        End If
      Else
        For Each column As DataColumn In table.Columns
          If column.ExtendedProperties.Contains("Key") Then
            Dim Value As Object = column.ExtendedProperties.Item("Key")
            Dim flagKey As Boolean = False
            If Value.GetType Is GetType(Boolean) Then
              flagKey = CType(Value, Boolean)
            ElseIf Value.GetType Is GetType(String) Then
              flagKey = (CType(Value, String) = "True")
            End If
            If flagKey Then
              Dim valueX As Single = mLeft + 10
              Dim symbolX As Single = valueX + 40
              Dim symbolCenterX As Single = (valueX + symbolX) / 2
              Dim valueY As Single = mTop + mHeight + ((keyNo + 1) * mFont.Height)
              If 1 < table.Rows.Count Then
                Dim keyColor As Color = Me.Color(keyNo + 1)
                If column.ExtendedProperties.Contains("Color") Then
                  Value = column.ExtendedProperties.Item("Color")
                  If Value.GetType Is GetType(Color) Then
                    keyColor = CType(Value, Color)
                  End If
                End If
                Dim keyPen As New Pen(keyColor, 2)
                If column.ExtendedProperties.Contains("Symbol") Then
                  Value = column.ExtendedProperties.Item("Symbol")
                  Dim symbol As String = CStr(Value)
                  If symbol = "O" Then
                    Dim symbolDiameter As Integer = 2 * 4
                    Dim symbolRadius As Integer = 4
                    mGraphics.DrawEllipse(keyPen, symbolCenterX - symbolRadius, valueY - symbolRadius, symbolDiameter, symbolDiameter)
                  Else
                    Dim symbolSize As Integer = 4
                    mGraphics.DrawLine(keyPen, symbolCenterX - symbolSize, valueY - symbolSize, symbolCenterX + symbolSize, valueY + symbolSize)
                    mGraphics.DrawLine(keyPen, symbolCenterX - symbolSize, valueY + symbolSize, symbolCenterX + symbolSize, valueY - symbolSize)
                  End If
                  If column.ExtendedProperties.Contains("Line") Then
                    mGraphics.DrawLine(keyPen, valueX, valueY, symbolX, valueY)
                  End If
                Else
                  mGraphics.DrawLine(keyPen, valueX, valueY, symbolX, valueY)
                End If
              Else
                mGraphics.DrawString("n/a", mFont, mBlackBrush, valueX, valueY - (mFont.Height >> 1))
              End If
              ' Rewrites a value written after "=" into display units. Example: "T=300 K]" splits
              ' into "T=", "300 K" and "]"; if the middle part parses as a value with units it is
              ' redrawn with UnitTextWithUnits at precision 0 and the two ends put back. A middle
              ' part containing ":" or one that does not parse is left alone.
              Dim caption As String = LabelY(column.ColumnName)
              Dim index As Integer = caption.IndexOf("=")
              If -1 < index Then
                Dim leftPart As String = caption.Substring(0, index + 1)
                Dim rightPart As String = caption.Substring(index + 1)
                Dim post As String = String.Empty
                index = rightPart.IndexOf("]")
                If -1 < index Then
                  post = rightPart.Substring(index)
                  rightPart = rightPart.Substring(0, index)
                End If
                index = rightPart.IndexOf(":")
                If index < 0 Then
                  Dim parsedValue As Double
                  Dim textUnits As Units
                  If DataStore.Utilities.ParseValueWithUnits(rightPart, parsedValue, textUnits) Then
                    caption = leftPart + UnitTextWithUnits(parsedValue, mUnitsSystem.DisplayUnits(textUnits), 0) + post
                  End If
                End If
              End If
              mGraphics.DrawString(caption, mFont, mBlackBrush, symbolX + 10, valueY - (mFont.Height >> 1))
              keyNo += 1
            End If
          End If
        Next
      End If
    Next
  End Sub

#End Region
#Region "Draw Inset"

  ''' <summary>
  ''' Only a String array under "Inset" counts; any other type gives 0, so DrawImage reserves no
  ''' room for it.
  ''' </summary>
  Protected Overridable Function CountInsetLines() As Integer
    Dim lineCount As Integer = 0
    If mDataSet.ExtendedProperties.Contains("Inset") Then
      Dim insetObject As Object = mDataSet.ExtendedProperties.Item("Inset")
      If insetObject.GetType Is GetType(String()) Then
        Dim insetArray() As String = CType(insetObject, String())
        lineCount = insetArray.Length
      End If
    End If
    Return lineCount
  End Function

  ''' <summary>
  ''' Draws the inset lines right-aligned to the plot's right edge, starting at mTop plus mHeight
  ''' inside the area DrawImage reserved. The first line is bold, the second Courier after an extra
  ''' half line, and every later line Courier one line lower.
  ''' </summary>
  Protected Overridable Sub DrawInset()
    If mDataSet.ExtendedProperties.Contains("Inset") Then
      Dim obj As Object = mDataSet.ExtendedProperties.Item("Inset")
      If obj.GetType Is GetType(String()) Then
        Dim insetLines As String() = CType(obj, String())
        Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
        Dim plotWidth As Single = mWidth * GraphWidth / 100
        Dim graphRight As Single = graphLeft + plotWidth
        Dim plotTop As Single = mTop + mHeight * GraphTop / 100
        Dim plotHeight As Single = mHeight * GraphHeight / 100
        Dim graphBottom As Single = plotTop + plotHeight
        Dim stringY As Single
        If 0 < insetLines.Length Then
          Dim insetText As String = insetLines(0)
          Dim textSize As SizeF = mGraphics.MeasureString(insetText, mBold)
          Dim stringX As Single = graphRight - textSize.Width
          stringY = mTop + mHeight
          mGraphics.DrawString(insetText, mBold, mBlackBrush, stringX, stringY)
        End If
        If 1 < insetLines.Length Then
          Dim insetText As String = insetLines(1)
          Dim textSize As SizeF = mGraphics.MeasureString(insetText, mCourier)
          Dim stringX As Single = graphRight - textSize.Width
          ' The second line is placed below the first using Courier height plus half the normal
          ' font height, so it keeps a small gap under the bold heading.
          stringY = stringY + mCourier.Height + (mFont.Height >> 1)
          mGraphics.DrawString(insetText, mCourier, mBlackBrush, stringX, stringY)
        End If
        If 2 < insetLines.Length Then
          For item As Integer = 2 To insetLines.Length - 1
            Dim insetText As String = insetLines(item)
            Dim textSize As SizeF = mGraphics.MeasureString(insetText, mCourier)
            Dim stringX As Single = graphRight - textSize.Width
            stringY += mCourier.Height
            ' Courier is monospaced, so swapping a trailing "[]" for two spaces keeps the width
            ' measured above and the line stays right-aligned with its neighbours.
            If Not insetText Is Nothing AndAlso insetText.EndsWith("[]") Then
              insetText = insetText.Replace("[]", "  ")
            End If
            mGraphics.DrawString(insetText, mCourier, mBlackBrush, stringX, stringY)
          Next
        End If
      End If
    End If
  End Sub

#End Region
#Region "Draw Axes"

  ''' <summary>
  ''' Draws the titles and the four axes. Labels and axis titles go on the sides where the axes
  ''' start: left and bottom for PosRight and PosUp, right or top when a direction is flipped.
  ''' </summary>
  Protected Overridable Sub DrawAxes()
    DrawGraphTitles()
    DrawLeftAxis(True)
    DrawRightAxis(True)
    DrawTopAxis(True)
    DrawBottomAxis(True)
    If mPosDirX = PositiveDirection.PosRight Then
      DrawLeftAxisLabels(mDataTable, True)
      If Not mDataTable Is Nothing Then DrawLeftAxisTitle(mDataTable)
    Else
      DrawRightAxisLabels(mDataTable, True)
      If Not mDataTable Is Nothing Then DrawRightAxisTitle(mDataTable)
    End If
    If mPosDirY = PositiveDirection.PosUp Then
      DrawBottomAxisLabels(mDataTable, True)
      If Not mDataTable Is Nothing Then DrawBottomAxisTitle(mDataTable)
    Else
      DrawTopAxisLabels(mDataTable, True)
      If Not mDataTable Is Nothing Then DrawTopAxisTitle(mDataTable)
    End If
    ' Built from the same percentages as the drawing routines, after DrawImage has reduced
    ' mHeight, so it matches the plot drawn in this pass. Example: 600 by 300 with mLeft and mTop
    ' 0 gives (60, 42, 480, 228).
    mGraphRect = New Rectangle(CInt(mLeft + mWidth * GraphMargin / 100), CInt(mTop + mHeight * GraphTop / 100), _
      CInt(mWidth * GraphWidth / 100), CInt(mHeight * GraphHeight / 100))
  End Sub

#End Region

  ''' <summary>
  ''' Shown by DrawImage instead of the plot when mValidValues is False, centred horizontally with
  ''' its top at mid height.
  ''' </summary>
  Protected Sub DrawNoData()
    Dim message As String = "There is no data to graph"
    Dim textSize As SizeF = mGraphics.MeasureString(message, mBold)
    Dim textX As Single = mLeft + (mWidth - textSize.Width) / 2
    Dim textY As Single = mTop + (mHeight / 2.0F)
    mGraphics.DrawString(message, mBold, mBlackBrush, textX, textY)
  End Sub

#Region "Draw Vertical Axis"

  ''' <summary>
  ''' The first tick is the smallest multiple of the tick step not below the minimum; Int rounds
  ''' toward negative infinity. Example: min 0.3, step 0.5 gives Int(0.6) = 0, raised to 0.5; min
  ''' -1.2 gives Int(-2.4) = -3, so -1.5, raised to -1.0. The loop stops at the maximum or after 100
  ''' ticks.
  ''' </summary>
  Protected Overridable Sub DrawLeftAxis(ByVal _withMinor As Boolean)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim unitMinY As Double = UnitY(mMinY)
    Dim unitMaxY As Double = UnitY(mMaxY)
    Dim unitRangeY As Double = UnitY(mRangeY)
    Try
      Dim valueY As Double = mMajorTickY * Int(unitMinY / mMajorTickY)
      If valueY < unitMinY Then valueY += mMajorTickY
      Dim x As Single
      Dim y As Single
      Dim heightY As Single
      Dim loops As Integer = 0
      While valueY <= unitMaxY And loops < 100
        x = graphLeft
        y = plotTop
        ' Example with PosUp: min 0, range 8.4, value 4.2, plot height 304 gives heightY 152, so y
        ' = 56 + (304 - 152) = 208.
        heightY = CSng((valueY - unitMinY) / unitRangeY * plotHeight)
        If mPosDirY = PositiveDirection.PosUp Then
          y = y + (plotHeight - heightY)
        Else
          y = y + heightY
        End If
        Dim tickLength As Integer = 5
        ' Major ticks cross the axis by 5 px on both sides; minor ticks below extend 3 px outward
        ' only.
        mGraphics.DrawLine(mBlackPen2, x - tickLength, y, x + tickLength, y)
        valueY += mMajorTickY
        loops += 1
      End While
      If _withMinor Then
        valueY = mMinorTickY * Int(unitMinY / mMinorTickY)
        If valueY < unitMinY Then valueY += mMinorTickY
        loops = 0
        While valueY <= unitMaxY And loops < 100
          x = graphLeft
          y = plotTop
          heightY = CSng((valueY - unitMinY) / unitRangeY * plotHeight)
          If mPosDirY = PositiveDirection.PosUp Then
            y = y + (plotHeight - heightY)
          Else
            y = y + heightY
          End If
          Dim tickLength As Integer = 3
          mGraphics.DrawLine(mBlackPen2, x - tickLength, y, x, y)
          valueY += mMinorTickY
          loops += 1
        End While
      End If
      x = graphLeft
      y = plotTop
      mGraphics.DrawLine(mBlackPen2, x, y, x, y + plotHeight)
    Catch ex As Exception
      ' Whatever fails in the tick loops, the bare axis line is still drawn.
      mGraphics.DrawLine(mBlackPen2, graphLeft, plotTop, graphLeft, plotTop + plotHeight)
    End Try
  End Sub

  ''' <summary>
  ''' Mirrors DrawLeftAxis at the plot's right edge, with minor ticks pointing outward to the right.
  ''' </summary>
  Protected Overridable Sub DrawRightAxis(ByVal _withMinor As Boolean)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim unitMinY As Double = UnitY(mMinY)
    Dim unitMaxY As Double = UnitY(mMaxY)
    Dim unitRangeY As Double = UnitY(mRangeY)
    Try
      Dim valueY As Double = mMajorTickY * Int(unitMinY / mMajorTickY)
      If valueY < unitMinY Then valueY += mMajorTickY
      Dim x As Single
      Dim y As Single
      Dim heightY As Single
      Dim loops As Integer = 0
      While valueY <= unitMaxY And loops < 100
        x = graphLeft + plotWidth
        y = plotTop
        heightY = CSng((valueY - unitMinY) / unitRangeY * plotHeight)
        If mPosDirY = PositiveDirection.PosUp Then
          y = y + (plotHeight - heightY)
        Else
          y = y + heightY
        End If
        Dim tickLength As Integer = 5
        mGraphics.DrawLine(mBlackPen2, x - tickLength, y, x + tickLength, y)
        valueY += mMajorTickY
        loops += 1
      End While
      If _withMinor Then
        valueY = mMinorTickY * Int(unitMinY / mMinorTickY)
        If valueY < unitMinY Then valueY += mMinorTickY
        loops = 0
        While valueY <= unitMaxY And loops < 100
          x = graphLeft + plotWidth
          y = plotTop
          heightY = CSng((valueY - unitMinY) / unitRangeY * plotHeight)
          If mPosDirY = PositiveDirection.PosUp Then
            y = y + (plotHeight - heightY)
          Else
            y = y + heightY
          End If
          Dim tickLength As Integer = 3
          mGraphics.DrawLine(mBlackPen2, x + tickLength, y, x, y)
          valueY += mMinorTickY
          loops += 1
        End While
      End If
      x = graphLeft + plotWidth
      y = plotTop
      mGraphics.DrawLine(mBlackPen2, x, y, x, y + plotHeight)
    Catch ex As Exception
      mGraphics.DrawLine(mBlackPen2, graphLeft + plotWidth, plotTop, graphLeft + plotWidth, plotTop + plotHeight)
    End Try
  End Sub

  ''' <summary>
  ''' Chooses a number format from the Y range in display units. Example: a range of 0.02 selects
  ''' "0.0##", so a tick at 0.015 shows as "0.015"; ranges below 0.005 or from 10000 up use
  ''' scientific notation in a font 1 point smaller. Labels end 3 px left of the axis, are centred
  ''' on each major tick, and with _withZero False the label at 0 is skipped. Any exception just
  ''' ends the labels.
  ''' </summary>
  Protected Overridable Sub DrawLeftAxisLabels(ByVal _dataTable As DataTable, ByVal _withZero As Boolean)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim stringFormat As String
    Dim stringSize As New SizeF(0.0F, 0.0F)
    Dim unitMinY As Double = UnitY(mMinY)
    Dim unitMaxY As Double = UnitY(mMaxY)
    Dim unitRangeY As Double = UnitY(mRangeY)
    Try
      Dim valueY As Double = mMajorTickY * Int(unitMinY / mMajorTickY)
      If valueY < unitMinY Then valueY += mMajorTickY
      Dim fontSize As Single = mFont.Size
      If unitRangeY < 0.005 Then
        stringFormat = "0.0#e+0#"
        fontSize -= 1
      ElseIf unitRangeY < 0.05 Then
        stringFormat = "0.0##"
      ElseIf unitRangeY < 0.5 Then
        stringFormat = "0.0#"
      ElseIf unitRangeY < 10000 Then
        stringFormat = "0.#"
      Else
        stringFormat = "0.0e+0#"
        fontSize -= 1
      End If
      Dim x As Single
      Dim y As Single
      Dim loops As Integer = 0
      Dim stringFont As New Font(mFont.FontFamily, fontSize)
      While valueY <= unitMaxY And loops < 100
        If _withZero Or valueY <> 0.0# Then
          x = graphLeft
          y = plotTop
          If mPosDirY = PositiveDirection.PosUp Then
            y += CSng(plotHeight - (valueY - unitMinY) / unitRangeY * plotHeight)
          Else
            y += CSng((valueY - unitMinY) / unitRangeY * plotHeight)
          End If
          Dim labelText As String = Format(valueY, stringFormat)
          stringSize = mGraphics.MeasureString(labelText, stringFont)
          y -= stringSize.Height / 2
          mGraphics.DrawString(labelText, stringFont, mBlackBrush, (x - stringSize.Width) - 3, y)
        End If
        valueY += mMajorTickY
        loops += 1
      End While
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Same tick walk as the left labels, written 7 px right of the axis. Its formats differ
  ''' slightly: with a range of 0.3 a tick at 0 shows "0" here but "0.0" on the left, and large
  ''' ranges use "0.0#e+0##".
  ''' </summary>
  Protected Overridable Sub DrawRightAxisLabels(ByVal _dataTable As DataTable, ByVal _withZero As Boolean)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim stringFormat As String
    Dim stringSize As New SizeF(0.0F, 0.0F)
    Dim unitMinY As Double = UnitY(mMinY)
    Dim unitMaxY As Double = UnitY(mMaxY)
    Dim unitRangeY As Double = UnitY(mRangeY)
    Try
      Dim valueY As Double = mMajorTickY * Int(unitMinY / mMajorTickY)
      If valueY < unitMinY Then valueY += mMajorTickY
      Dim fontSize As Single = mFont.Size
      If unitRangeY < 0.005 Then
        stringFormat = "0.0#e+0#"
        fontSize -= 1
      ElseIf unitRangeY < 0.05 Then
        stringFormat = "0.###"
      ElseIf unitRangeY < 0.5 Then
        stringFormat = "0.##"
      ElseIf unitRangeY < 10000 Then
        stringFormat = "0.#"
      Else
        stringFormat = "0.0#e+0##"
        fontSize -= 1
      End If
      Dim x As Single
      Dim y As Single
      Dim loops As Integer = 0
      Dim stringFont As New Font(mFont.FontFamily, fontSize)
      While valueY <= unitMaxY And loops < 100
        If _withZero Or valueY <> 0.0# Then
          x = graphLeft + plotWidth
          y = plotTop
          If mPosDirY = PositiveDirection.PosUp Then
            y += CSng(plotHeight - (valueY - unitMinY) / unitRangeY * plotHeight)
          Else
            y += CSng((valueY - unitMinY) / unitRangeY * plotHeight)
          End If
          Dim labelText As String = Format(valueY, stringFormat)
          stringSize = mGraphics.MeasureString(labelText, stringFont)
          y -= stringSize.Height / 2
          mGraphics.DrawString(labelText, stringFont, mBlackBrush, (x + 7), y)
        End If
        valueY += mMajorTickY
        loops += 1
      End While
    Catch ex As Exception
    End Try
  End Sub

#End Region
#Region "Draw Horizontal Axis"

  ''' <summary>
  ''' Steps X ticks as DrawLeftAxis steps Y ticks, along the top edge; with a direction other than
  ''' PosRight the positions are measured back from the right edge.
  ''' </summary>
  Protected Overridable Sub DrawTopAxis(ByVal _withMinor As Boolean)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim unitMinX As Double = UnitX(mMinX)
    Dim unitMaxX As Double = UnitX(mMaxX)
    Dim unitRangeX As Double = UnitX(mRangeX)
    Try
      Dim valueX As Double = mMajorTickX * Int(unitMinX / mMajorTickX)
      If valueX < unitMinX Then valueX += mMajorTickX
      Dim x As Single
      Dim y As Single
      Dim widthX As Single
      Dim loops As Integer = 0
      While valueX <= unitMaxX And loops < 100
        x = graphLeft
        y = plotTop
        widthX = CSng((valueX - unitMinX) / unitRangeX * plotWidth)
        If mPosDirX = PositiveDirection.PosRight Then
          x = x + widthX
        Else
          x = x + (plotWidth - widthX)
        End If
        Dim tickLength As Integer = 5
        mGraphics.DrawLine(mBlackPen2, x, y - tickLength, x, y + tickLength)
        valueX += mMajorTickX
        loops += 1
      End While
      If _withMinor Then
        ' Minor ticks are drawn only when they would be more than 5 px apart. Example: step 0.1
        ' over a range of 10 on a 480 px plot gives 4.8 px, so they are left out.
        If 5 < (mMinorTickX / unitRangeX * plotWidth) Then
          valueX = mMinorTickX * Int(unitMinX / mMinorTickX)
          If valueX < unitMinX Then valueX += mMinorTickX
          loops = 0
          While valueX <= unitMaxX And loops < 100
            x = graphLeft
            y = plotTop
            widthX = CSng((valueX - unitMinX) / unitRangeX * plotWidth)
            If mPosDirX = PositiveDirection.PosRight Then
              x = x + widthX
            Else
              x = x + (plotWidth - widthX)
            End If
            Dim tickLength As Integer = 3
            mGraphics.DrawLine(mBlackPen2, x, y - tickLength, x, y)
            valueX += mMinorTickX
            loops += 1
          End While
        End If
      End If
      x = graphLeft
      y = plotTop
      mGraphics.DrawLine(mBlackPen2, x, y, x + plotWidth, y)
    Catch ex As Exception
      mGraphics.DrawLine(mBlackPen2, graphLeft, plotTop, graphLeft + plotWidth, plotTop)
    End Try
  End Sub

  ''' <summary>
  ''' Same as DrawTopAxis along the bottom edge, with minor ticks pointing down, out of the plot.
  ''' </summary>
  Protected Overridable Sub DrawBottomAxis(ByVal _withMinor As Boolean)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim unitMinX As Double = UnitX(mMinX)
    Dim unitMaxX As Double = UnitX(mMaxX)
    Dim unitRangeX As Double = UnitX(mRangeX)
    Try
      Dim valueX As Double = mMajorTickX * Int(unitMinX / mMajorTickX)
      If valueX < unitMinX Then valueX += mMajorTickX
      Dim x As Single
      Dim y As Single
      Dim widthX As Single
      Dim loops As Integer = 0
      While valueX <= unitMaxX And loops < 100
        x = graphLeft
        y = plotTop + plotHeight
        widthX = CSng((valueX - unitMinX) / unitRangeX * plotWidth)
        If mPosDirX = PositiveDirection.PosRight Then
          x = x + widthX
        Else
          x = x + (plotWidth - widthX)
        End If
        Dim tickLength As Integer = 5
        mGraphics.DrawLine(mBlackPen2, x, y - tickLength, x, y + tickLength)
        valueX += mMajorTickX
        loops += 1
      End While
      If _withMinor Then
        If 5 < (mMinorTickX / unitRangeX * plotWidth) Then
          valueX = mMinorTickX * Int(unitMinX / mMinorTickX)
          If valueX < unitMinX Then valueX += mMinorTickX
          loops = 0
          While valueX <= unitMaxX And loops < 100
            x = graphLeft
            y = plotTop + plotHeight
            widthX = CSng((valueX - unitMinX) / unitRangeX * plotWidth)
            If mPosDirX = PositiveDirection.PosRight Then
              x = x + widthX
            Else
              x = x + (plotWidth - widthX)
            End If
            Dim tickLength As Integer = 3
            mGraphics.DrawLine(mBlackPen2, x, y + tickLength, x, y)
            valueX += mMinorTickX
            loops += 1
          End While
        End If
      End If
      x = graphLeft
      y = plotTop + plotHeight
      mGraphics.DrawLine(mBlackPen2, x, y, x + plotWidth, y)
    Catch ex As Exception
      mGraphics.DrawLine(mBlackPen2, graphLeft, plotTop + plotHeight, graphLeft + plotWidth, plotTop + plotHeight)
    End Try
  End Sub

  ''' <summary>
  ''' X labels stay fixed-point down to "0.####" for ranges under 0.005 and switch to scientific
  ''' only from 10000 up, always in the normal font. Each label is centred on its tick with its
  ''' bottom 6 px above the top edge.
  ''' </summary>
  Protected Overridable Sub DrawTopAxisLabels(ByVal _dataTable As DataTable, ByVal _withZero As Boolean)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim stringFormat As String
    Dim stringSize As New SizeF(0.0F, 0.0F)
    Dim unitMinX As Double = UnitX(mMinX)
    Dim unitMaxX As Double = UnitX(mMaxX)
    Dim unitRangeX As Double = UnitX(mRangeX)
    Try
      Dim valueX As Double = mMajorTickX * Int(unitMinX / mMajorTickX)
      If valueX < unitMinX Then valueX += mMajorTickX
      If unitRangeX < 0.005 Then
        stringFormat = "0.####"
      ElseIf unitRangeX < 0.05 Then
        stringFormat = "0.###"
      ElseIf unitRangeX < 0.5 Then
        stringFormat = "0.##"
      ElseIf unitRangeX < 10000 Then
        stringFormat = "0.#"
      Else
        stringFormat = "0.0#e+0##"
      End If
      Dim x As Single
      Dim y As Single
      Dim loops As Integer = 0
      While valueX <= unitMaxX And loops < 100
        If _withZero Or valueX <> 0.0# Then
          x = graphLeft
          y = plotTop
          If mPosDirX = PositiveDirection.PosRight Then
            x += CSng((valueX - unitMinX) / unitRangeX * plotWidth)
          Else
            x += CSng(plotWidth - (valueX - unitMinX) / unitRangeX * plotWidth)
          End If
          Dim labelText As String = Format(valueX, stringFormat)
          stringSize = mGraphics.MeasureString(labelText, mFont)
          x -= stringSize.Width / 2
          mGraphics.DrawString(labelText, mFont, mBlackBrush, x, y - stringSize.Height - 6)
        End If
        valueX += mMajorTickX
        loops += 1
      End While
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Same formats and centring as the top labels; each label's top is placed at its own height less
  ''' 8 px below the bottom edge.
  ''' </summary>
  Protected Overridable Sub DrawBottomAxisLabels(ByVal _dataTable As DataTable, ByVal _withZero As Boolean)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim stringFormat As String
    Dim stringSize As New SizeF(0.0F, 0.0F)
    Dim unitMinX As Double = UnitX(mMinX)
    Dim unitMaxX As Double = UnitX(mMaxX)
    Dim unitRangeX As Double = UnitX(mRangeX)
    Try
      Dim valueX As Double = mMajorTickX * Int(unitMinX / mMajorTickX)
      If valueX < unitMinX Then valueX += mMajorTickX
      If unitRangeX < 0.005 Then
        stringFormat = "0.####"
      ElseIf unitRangeX < 0.05 Then
        stringFormat = "0.###"
      ElseIf unitRangeX < 0.5 Then
        stringFormat = "0.##"
      ElseIf unitRangeX < 10000 Then
        stringFormat = "0.#"
      Else
        stringFormat = "0.0#e+0##"
      End If
      Dim x As Single
      Dim y As Single
      Dim loops As Integer = 0
      While valueX <= unitMaxX And loops < 100
        If _withZero Or valueX <> 0.0# Then
          x = graphLeft
          y = plotTop + plotHeight
          If mPosDirX = PositiveDirection.PosRight Then
            x += CSng((valueX - unitMinX) / unitRangeX * plotWidth)
          Else
            x += CSng(plotWidth - (valueX - unitMinX) / unitRangeX * plotWidth)
          End If
          Dim labelText As String = Format(valueX, stringFormat)
          stringSize = mGraphics.MeasureString(labelText, mFont)
          x -= stringSize.Width / 2
          mGraphics.DrawString(labelText, mFont, mBlackBrush, x, y + stringSize.Height - 8)
        End If
        valueX += mMajorTickX
        loops += 1
      End While
    Catch ex As Exception
    End Try
  End Sub

#End Region
#Region "Draw Curves"

  ''' <summary>
  ''' Reads a DataSet stored under "Grid": column 0 of its first table gives X positions for
  ''' vertical lines, column 0 of its second table gives Y positions for horizontal lines. Values
  ''' are unit-converted and any outside the current limits are skipped. AddGrid stores a single
  ''' table, so a grid added through it has only vertical lines. The default colour is palette entry
  ''' 0, replaced by a Color on the grid DataSet.
  ''' </summary>
  Protected Overridable Sub DrawGrid()
    Dim gridColor As Color = Me.Color(0)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim stringSize As New SizeF(0.0F, 0.0F)
    Dim unitMinX As Double = UnitX(mMinX)
    Dim unitMaxX As Double = UnitX(mMaxX)
    Dim unitMinY As Double = UnitY(mMinY)
    Dim unitMaxY As Double = UnitY(mMaxY)
    Dim unitRangeX As Double = UnitX(mRangeX)
    Dim unitRangeY As Double = UnitY(mRangeY)
    If mDataSet IsNot Nothing AndAlso mDataSet.ExtendedProperties.Contains("Grid") Then
      Dim obj As Object = mDataSet.ExtendedProperties.Item("Grid")
      If obj.GetType Is GetType(DataSet) Then
        Dim gridSet As DataSet = CType(obj, DataSet)
        If gridSet.ExtendedProperties.Contains("Color") Then
          obj = gridSet.ExtendedProperties.Item("Color")
          If obj.GetType Is GetType(Color) Then
            gridColor = CType(obj, Color)
          End If
        End If
        Dim gridPen As New Pen(gridColor, 1)
        If 0 < gridSet.Tables.Count Then
          Dim table As DataTable = gridSet.Tables(0)
          If 0 < table.Columns.Count Then
            For Each row As DataRow In table.Rows
              Dim valueX As Double = UnitX(CType(row.Item(0), Double))
              If unitMinX <= valueX And valueX <= unitMaxX Then
                Dim x1, x2 As Single
                If mPosDirX = PositiveDirection.PosRight Then
                  x1 = CSng(graphLeft + ((valueX - unitMinX) / unitRangeX * plotWidth))
                Else
                  x1 = CSng(graphRight - ((valueX - unitMinX) / unitRangeX * plotWidth))
                End If
                Dim y1, y2 As Single
                y1 = graphBottom
                y2 = graphBottom - plotHeight
                mGraphics.DrawLine(gridPen, x1, y1, x1, y2)
              End If
            Next
          End If
        End If
        If 1 < gridSet.Tables.Count Then
          Dim table As DataTable = gridSet.Tables(1)
          If 0 < table.Columns.Count Then
            For Each row As DataRow In table.Rows
              Dim valueY As Double = UnitY(CType(row.Item(0), Double))
              If unitMinY <= valueY And valueY <= unitMaxY Then
                Dim x1, x2 As Single
                Dim y1, y2 As Single
                If mPosDirY = PositiveDirection.PosUp Then
                  y1 = CSng(graphBottom - ((valueY - unitMinY) / unitRangeY * plotHeight))
                Else
                  y1 = CSng(plotTop + ((valueY - unitMinY) / unitRangeY * plotHeight))
                End If
                x1 = graphLeft
                x2 = graphRight
                mGraphics.DrawLine(gridPen, x1, y1, x2, y1)
              End If
            Next
          End If
        End If
      End If
    End If
  End Sub

  Protected Overridable Sub DrawCurves()
    If mDataSet Is Nothing Then Exit Sub
    ' The palette index restarts on every draw. A keyed table moves to the next palette entry,
    ' as its key and label do, and a table with its own "Color" then uses that colour. Any other
    ' table reuses the colour of the previous table.
    mColorNo = 0
    Dim curveColor As Color = Me.Color(mColorNo)
    For Each table As DataTable In mDataSet.Tables
      If table.ExtendedProperties.Contains("Key") Then
        Dim value As Object = table.ExtendedProperties.Item("Key")
        Dim flagKey As Boolean = False
        If value.GetType Is GetType(Boolean) Then
          flagKey = CType(value, Boolean)
        ElseIf value.GetType Is GetType(String) Then
          flagKey = (CType(value, String) = "True")
        End If
        If flagKey Then
          mColorNo = mColorNo + 1
          curveColor = Me.Color(mColorNo)
        End If
      End If
      If table.ExtendedProperties.Contains("Color") Then
        Dim obj As Object = table.ExtendedProperties.Item("Color")
        If obj.GetType Is GetType(Color) Then
          curveColor = CType(obj, Color)
        End If
      End If
      ' curveColor is passed by value, so colours chosen for keyed columns inside DrawCurve do not
      ' come back; mColorNo, however, keeps any increments DrawCurve made, and the next keyed
      ' table continues from there.
      DrawCurve(table, curveColor)
    Next
  End Sub

  ''' <summary>
  ''' Draws each Y column as segments between consecutive rows. A keyed column moves to the next
  ''' palette entry and an explicit column Color overrides it. Points beyond the Y limits are pulled
  ''' onto the border, with X slid along the segment so the line meets the border where the data
  ''' would cross it.
  ''' </summary>
  Protected Overridable Sub DrawCurve(ByVal _dataTable As DataTable, ByVal _color As Color)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim stringSize As New SizeF(0.0F, 0.0F)
    Dim unitMinX As Double = UnitX(mMinX)
    Dim unitMaxX As Double = UnitX(mMaxX)
    Dim unitMinY As Double = UnitY(mMinY)
    Dim unitMaxY As Double = UnitY(mMaxY)
    Dim unitRangeX As Double = UnitX(mRangeX)
    Dim unitRangeY As Double = UnitY(mRangeY)
    For colNo As Integer = 1 To _dataTable.Columns.Count - 1
      Dim column As DataColumn = _dataTable.Columns(colNo)
      If column.ExtendedProperties.Contains("Key") Then
        Dim value As Object = column.ExtendedProperties.Item("Key")
        Dim flagKey As Boolean = False
        If value.GetType Is GetType(Boolean) Then
          flagKey = CType(value, Boolean)
        ElseIf value.GetType Is GetType(String) Then
          flagKey = (CType(value, String) = "True")
        End If
        If flagKey Then
          mColorNo = mColorNo + 1
          _color = Me.Color(mColorNo)
        End If
      End If
      If column.ExtendedProperties.Contains("Color") Then
        Dim obj As Object = column.ExtendedProperties.Item("Color")
        If obj.GetType Is GetType(Color) Then
          _color = CType(obj, Color)
        End If
      End If
      Dim curvePen As New Pen(_color, 2)
      Dim valueX1, valueY1 As Double
      Dim x1, y1, x2, y2 As Single
      If 0 < _dataTable.Rows.Count Then
        Dim dataRow As DataRow = _dataTable.Rows(0)
        valueX1 = UnitX(CType(dataRow.Item(0), Double))
        valueY1 = UnitY(CType(dataRow.Item(colNo), Double))
        ' A NaN or infinite first value is placed at mid range so the first segment has a finite
        ' start.
        If Double.IsNaN(valueY1) Or Double.IsInfinity(valueY1) Then
          valueY1 = (unitMinY + unitMaxY) / 2.0#
        ElseIf valueY1 < unitMinY Then
          If 1 < _dataTable.Rows.Count Then
            Dim dataRowN As DataRow = _dataTable.Rows(1)
            Dim nextValueX1 As Double = UnitX(CType(dataRowN.Item(0), Double))
            Dim nextValueY1 As Double = UnitY(CType(dataRowN.Item(colNo), Double))
            If unitMinY < nextValueY1 Then
              ' Example: row (2, -4) followed by (3, 4) with min 0 moves X to 2 + 1 * 4 / 8 = 2.5,
              ' where the segment crosses 0.
              valueX1 += (nextValueX1 - valueX1) * (unitMinY - valueY1) / (nextValueY1 - valueY1)
            End If
          End If
          valueY1 = unitMinY
        ElseIf valueY1 > unitMaxY Then
          valueY1 = unitMaxY
        End If
        If mPosDirY = PositiveDirection.PosUp Then
          y2 = CSng(graphBottom - (valueY1 - unitMinY) / unitRangeY * plotHeight)
        Else
          y2 = CSng(plotTop + (valueY1 - unitMinY) / unitRangeY * plotHeight)
        End If
        If mPosDirX = PositiveDirection.PosRight Then
          x2 = CSng(graphLeft + (valueX1 - unitMinX) / unitRangeX * plotWidth)
        Else
          x2 = CSng(graphRight - (valueX1 - unitMinX) / unitRangeX * plotWidth)
        End If
      End If
      For rowNo As Integer = 1 To _dataTable.Rows.Count - 1
        Dim dataRow As DataRow = _dataTable.Rows(rowNo)
        valueX1 = UnitX(CType(dataRow.Item(0), Double))
        valueY1 = UnitY(CType(dataRow.Item(colNo), Double))
        Dim flagOkay As Boolean = True
        ' Rows whose Y is NaN or infinite draw nothing, but the start point for the next segment
        ' still moves to this row's X.
        If Double.IsNaN(valueY1) Or Double.IsInfinity(valueY1) Then
          flagOkay = False
        ElseIf valueY1 < unitMinY Then
          If rowNo < (_dataTable.Rows.Count - 1) Then
            Dim dataRowN As DataRow = _dataTable.Rows(rowNo + 1)
            Dim nextValueX1 As Double = UnitX(CType(dataRowN.Item(0), Double))
            Dim nextValueY1 As Double = UnitY(CType(dataRowN.Item(colNo), Double))
            If unitMinY < nextValueY1 Then
              valueX1 += (nextValueX1 - valueX1) * (unitMinY - valueY1) / (nextValueY1 - valueY1)
            End If
          End If
          valueY1 = unitMinY
        ElseIf valueY1 > unitMaxY Then
          Dim prevRow As DataRow = _dataTable.Rows(rowNo - 1)
          Dim prevValueX1 As Double = UnitX(CType(prevRow.Item(0), Double))
          Dim prevValueY1 As Double = UnitY(CType(prevRow.Item(colNo), Double))
          If Double.IsNaN(prevValueY1) Then
            flagOkay = False
          Else
            If prevValueY1 < unitMaxY Then
              ' Example: previous (1, 5), current (2, 15), max 10 moves X back to 2 - 1 * 5 / 10 =
              ' 1.5, so the point becomes (1.5, 10).
              valueX1 -= (valueX1 - prevValueX1) * (valueY1 - unitMaxY) / (valueY1 - prevValueY1)
            End If
            valueY1 = unitMaxY
          End If
        End If
        If mPosDirX = PositiveDirection.PosRight Then
          x1 = CSng(graphLeft + (valueX1 - unitMinX) / unitRangeX * plotWidth)
        Else
          x1 = CSng(graphRight - (valueX1 - unitMinX) / unitRangeX * plotWidth)
        End If
        If flagOkay Then
          If mPosDirY = PositiveDirection.PosUp Then
            y1 = CSng(graphBottom - (valueY1 - unitMinY) / unitRangeY * plotHeight)
          Else
            y1 = CSng(plotTop + (valueY1 - unitMinY) / unitRangeY * plotHeight)
          End If
          ' Exit For in the handler leaves only the row loop, so the remaining columns of the
          ' table are still drawn.
          Try
            ' A table Symbol that is not a String falls back to "X", the cross. Both ends of each
            ' segment get a symbol, so inner points are drawn twice; circles here have radius 5.
            If _dataTable.ExtendedProperties.Contains("Symbol") Then
              Dim symbol As String = "X"
              Dim obj As Object = _dataTable.ExtendedProperties.Item("Symbol")
              If obj.GetType Is GetType(String) Then
                symbol = CType(obj, String)
              End If
              If symbol = "O" Then
                Dim symbolDiameter As Integer = 2 * 5
                Dim symbolRadius As Integer = 5
                mGraphics.DrawEllipse(curvePen, x2 - symbolRadius, y2 - symbolRadius, symbolDiameter, symbolDiameter)
                mGraphics.DrawEllipse(curvePen, x1 - symbolRadius, y1 - symbolRadius, symbolDiameter, symbolDiameter)
              Else
                Dim symbolSize As Integer = 4
                mGraphics.DrawLine(curvePen, x2 - symbolSize, y2 - symbolSize, x2 + symbolSize, y2 + symbolSize)
                mGraphics.DrawLine(curvePen, x2 - symbolSize, y2 + symbolSize, x2 + symbolSize, y2 - symbolSize)
                mGraphics.DrawLine(curvePen, x1 - symbolSize, y1 - symbolSize, x1 + symbolSize, y1 + symbolSize)
                mGraphics.DrawLine(curvePen, x1 - symbolSize, y1 + symbolSize, x1 + symbolSize, y1 - symbolSize)
              End If
              If _dataTable.ExtendedProperties.Contains("Line") Then
                ' Skips a segment that runs vertically at the minimum X or horizontally at the
                ' minimum Y, so runs clipped onto the lower limits are not drawn over the axes.
                If Not (x2 = x1 And valueX1 = unitMinX) Then
                  If Not (y2 = y1 And valueY1 = unitMinY) Then
                    mGraphics.DrawLine(curvePen, x2, y2, x1, y1)
                  End If
                End If
              End If
            Else
              If Not (x2 = x1 And valueX1 = unitMinX) Then
                If Not (y2 = y1 And valueY1 = unitMinY) Then
                  mGraphics.DrawLine(curvePen, x2, y2, x1, y1)
                End If
              End If
            End If
          Catch ex As Exception
            'drawLine failed because coordinates are outside integer or single +/- limits
            Exit For
          End Try
        End If
        x2 = x1
        y2 = y1
      Next
    Next
  End Sub

  Protected Overridable Sub DrawCurveLabels()
    If mDataSet Is Nothing Then Exit Sub
    ' Keeps its own counter instead of mColorNo and advances it only for keyed tables, not for
    ' keyed columns.
    Dim curveColor As Color = Me.Color(0)
    Dim colorNo As Integer = 0
    For Each table As DataTable In mDataSet.Tables
      Dim obj As Object
      If table.ExtendedProperties.Contains("Key") Then
        Dim flagKey As Boolean = False
        Dim value As Object = table.ExtendedProperties.Item("Key")
        If value.GetType Is GetType(Boolean) Then
          flagKey = CType(value, Boolean)
        ElseIf value.GetType Is GetType(String) Then
          flagKey = (CType(value, String) = "True")
        End If
        If flagKey Then
          colorNo += 1
          curveColor = Me.Color(colorNo)
        End If
      End If
      ' As in DrawCurves, the key is checked first and an explicit "Color" then overrides it,
      ' while the keyed entry still advances colorNo.
      If table.ExtendedProperties.Contains("Color") Then
        obj = table.ExtendedProperties.Item("Color")
        If obj.GetType Is GetType(Color) Then
          curveColor = CType(obj, Color)
        End If
      End If
      DrawCurveLabel(table, curveColor)
    Next
  End Sub

  ''' <summary>
  ''' Places one label per Y column using only the first and last rows, so a table needs at least
  ''' two rows. A String "Label" property is drawn at the first point: moved up 1 px when the curve
  ''' rises on screen, otherwise up by its height less 2. Without it, and unless "No Label" exists,
  ''' the table name is used only for a two-row series that ends at the right edge within 10 px
  ''' vertically.
  ''' </summary>
  Protected Overridable Sub DrawCurveLabel(ByVal _dataTable As DataTable, ByVal _color As Color)
    Dim labelBrush As New SolidBrush(_color)
    Dim labelText As String
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim stringSize As New SizeF(0.0F, 0.0F)
    Dim unitMinX As Double = UnitX(mMinX)
    Dim unitMaxX As Double = UnitX(mMaxX)
    Dim unitMinY As Double = UnitY(mMinY)
    Dim unitMaxY As Double = UnitY(mMaxY)
    Dim unitRangeX As Double = UnitX(mRangeX)
    Dim unitRangeY As Double = UnitY(mRangeY)
    For colNo As Integer = 1 To _dataTable.Columns.Count - 1
      Dim x1, x2 As Single
      Dim y1, y2 As Single
      Dim value As Double
      Dim rowIndex1 As Integer = 0
      Dim rowIndex2 As Integer = _dataTable.Rows.Count - 1
      Try
        If rowIndex1 < rowIndex2 Then
          Dim dataRow As DataRow = _dataTable.Rows(rowIndex1)
          value = UnitX(CType(dataRow.Item(0), Double))
          If mPosDirX = PositiveDirection.PosRight Then
            x1 = CSng(graphLeft + (value - unitMinX) / unitRangeX * plotWidth)
          Else
            x1 = CSng(graphRight - (value - unitMinX) / unitRangeX * plotWidth)
          End If
          value = UnitY(CType(dataRow.Item(colNo), Double))
          If mPosDirY = PositiveDirection.PosUp Then
            y1 = CSng(graphBottom - (value - unitMinY) / unitRangeY * plotHeight)
          Else
            y1 = CSng(plotTop + (value - unitMinY) / unitRangeY * plotHeight)
          End If
          dataRow = _dataTable.Rows(rowIndex2)
          value = UnitX(CType(dataRow.Item(0), Double))
          If mPosDirX = PositiveDirection.PosRight Then
            x2 = CSng(graphLeft + (value - unitMinX) / unitRangeX * plotWidth)
          Else
            x2 = CSng(graphRight - (value - unitMinX) / unitRangeX * plotWidth)
          End If
          value = UnitY(CType(dataRow.Item(colNo), Double))
          If mPosDirY = PositiveDirection.PosUp Then
            y2 = CSng(graphBottom - (value - unitMinY) / unitRangeY * plotHeight)
          Else
            y2 = CSng(plotTop + (value - unitMinY) / unitRangeY * plotHeight)
          End If
          If _dataTable.ExtendedProperties.Contains("Label") Then
            Dim obj As Object = _dataTable.ExtendedProperties.Item("Label")
            If obj.GetType Is GetType(String) Then
              labelText = CType(obj, String)
              stringSize = mGraphics.MeasureString(labelText, mFont)
              If (y2 < y1) Then
                y1 -= 1
              Else
                y1 -= (stringSize.Height - 2)
              End If
              x1 += 2
              AddText(labelText, mFont, _color, CInt(x1), CInt(y1), False, False)
            End If
          ElseIf Not _dataTable.ExtendedProperties.Contains("No Label") Then
            If rowIndex1 + 1 = rowIndex2 And x2 = graphRight AndAlso Abs(y2 - y1) < 10 Then
              labelText = _dataTable.TableName.Trim
              stringSize = mGraphics.MeasureString(labelText, mFont)
              If y1 < y2 Then
                ' Moves the label along the slope by its own width. Example: points (100, 200) and
                ' (540, 208) with text 44 px wide shift y1 by 44 * 8 / 440 = 0.8.
                y1 += stringSize.Width * (y2 - y1) / (x2 - x1)
              ElseIf y2 < y1 Then
                y1 -= stringSize.Width * (y1 - y2) / (x2 - x1)
                y1 -= stringSize.Height
              End If
              x1 += 2
              y1 -= 1
              AddText(labelText, mFont, _color, CInt(x1), CInt(y1), False, False)
            End If
          End If
        End If
      Catch ex As Exception
        'Curve Label Failed because coordinates are outside integer or single +/- limits
      End Try
    Next
  End Sub

#End Region
#Region "Draw Single Label"

  ''' <summary>
  ''' x and y are taken as already in display units and mapped straight to pixels; the text's
  ''' top-left corner lands on the point in black.
  ''' </summary>
  Protected Sub DrawLabel(ByVal x As Double, ByVal y As Double, ByVal _label As String)
    Dim graphLeft As Single = mLeft + mWidth * GraphMargin / 100
    Dim plotWidth As Single = mWidth * GraphWidth / 100
    Dim graphRight As Single = graphLeft + plotWidth
    Dim plotTop As Single = mTop + mHeight * GraphTop / 100
    Dim plotHeight As Single = mHeight * GraphHeight / 100
    Dim graphBottom As Single = plotTop + plotHeight
    Dim unitMinX As Double = UnitX(mMinX)
    Dim unitMaxX As Double = UnitX(mMaxX)
    Dim unitMinY As Double = UnitY(mMinY)
    Dim unitMaxY As Double = UnitY(mMaxY)
    Dim unitRangeX As Double = UnitX(mRangeX)
    Dim unitRangeY As Double = UnitY(mRangeY)
    Try
      Dim x1 As Single
      If mPosDirX = PositiveDirection.PosRight Then
        x1 = CSng(graphLeft + (x - unitMinX) / unitRangeX * plotWidth)
      Else
        x1 = CSng(graphRight - (x - unitMinX) / unitRangeX * plotWidth)
      End If
      Dim y1 As Single
      If mPosDirY = PositiveDirection.PosUp Then
        y1 = CSng(graphBottom - (y - unitMinY) / unitRangeY * plotHeight)
      Else
        y1 = CSng(plotTop + (y - unitMinY) / unitRangeY * plotHeight)
      End If
      mGraphics.DrawString(_label, mFont, mBlackBrush, x1, y1)
    Catch ex As Exception
    End Try
  End Sub

#End Region
#Region "Copy Data to Clipboard"

  ''' <summary>
  ''' Appends rather than replaces: each table adds its name line, a tab-separated header, one line
  ''' per row and a blank line. Values under 0.1, including zero and all negatives, use
  ''' "0.00##e+00": 0.05 becomes "5.00e-02", while 12.3456789 becomes "12.3457". With _copy False
  ''' the text is left in mClipboardText for the caller to add to.
  ''' </summary>
  Protected Overridable Sub CopyDataSetAsText(ByVal _dataSet As DataSet, ByVal _copy As Boolean)
    If Not _dataSet Is Nothing Then
      For Each table As DataTable In _dataSet.Tables
        mClipboardText &= table.TableName & ControlChars.Lf
        Dim colNo As Integer
        For colNo = 0 To table.Columns.Count - 1
          Dim column As DataColumn = table.Columns(colNo)
          Dim columnName As String = column.ColumnName
          If colNo = 0 Then
            mClipboardText &= LabelX(columnName) & ControlChars.Tab
          ElseIf colNo < table.Columns.Count - 1 Then
            mClipboardText &= LabelY(columnName) & ControlChars.Tab
          Else
            mClipboardText &= LabelY(columnName) & ControlChars.Lf
          End If
        Next
        For Each row As DataRow In table.Rows
          For colNo = 0 To row.ItemArray.Length - 1
            Dim obj As Object = row.ItemArray(colNo)
            Dim value As Double = CType(obj, Double)
            Dim cellText As String
            If colNo = 0 Then
              value = UnitX(value)
              If value < 0.1 Then
                cellText = Format(value, "0.00##e+00")
              Else
                cellText = Format(value, "0.00##")
              End If
              cellText &= ControlChars.Tab
            ElseIf colNo < table.Columns.Count - 1 Then
              value = UnitY(value)
              If value < 0.1 Then
                cellText = Format(value, "0.00##e+00")
              Else
                cellText = Format(value, "0.00##")
              End If
              cellText &= ControlChars.Tab
            Else
              value = UnitY(value)
              If value < 0.1 Then
                cellText = Format(value, "0.00##e+00")
              Else
                cellText = Format(value, "0.00##")
              End If
              cellText &= ControlChars.Lf
            End If
            mClipboardText &= cellText
          Next
        Next
        mClipboardText &= ControlChars.Lf
      Next
    End If
    ' SetDataObject with True keeps the text on the clipboard after the application exits; the
    ' buffer is cleared afterwards so the next copy starts empty.
    If _copy Then
      Clipboard.SetDataObject(mClipboardText, True)
      ClearClipboardText()
    End If
  End Sub

#End Region

#End Region
#Region " Data Management "

  ''' <summary>
  ''' Replaces any existing grid with a copy of the table, so the caller's table stays free to use
  ''' elsewhere, and redraws.
  ''' </summary>
  Public Sub AddGrid(ByVal _grid As DataTable)
    If Not mDataSet Is Nothing AndAlso Not _grid Is Nothing Then
      RemoveGrid()
      ' Stored under "Grid" as the first table of a DataSet, the form DrawGrid reads.
      Dim gridSet As New DataSet("Grid")
      gridSet.Tables.Add(_grid.Copy())
      mDataSet.ExtendedProperties.Add("Grid", gridSet)
      DrawImage()
    End If
  End Sub

  ''' <summary>
  ''' Removing a key that is not there is a no-op. No redraw happens; the grid disappears on the
  ''' next DrawImage.
  ''' </summary>
  Public Sub RemoveGrid()
    If Not mDataSet Is Nothing Then
      mDataSet.ExtendedProperties.Remove("Grid")
    End If
  End Sub

  ''' <summary>
  ''' The table has no columns, so FindMinMax ignores it, but with _key True it still gets a key
  ''' row, which shows "n/a".
  ''' </summary>
  Public Sub AddNullData(ByVal _name As String, ByVal _key As Boolean)
    Dim dataTable As New DataTable(_name)
    If _key Then
      dataTable.ExtendedProperties.Add("Key", True)
    End If
    AddData(dataTable)
  End Sub

  Public Sub AddData(ByVal _curve As DataTable)
    If Not mDataSet Is Nothing AndAlso Not _curve Is Nothing Then
      Do
        Try
          mDataSet.Tables.Add(_curve)
        Catch ex As DuplicateNameException
          ' An add rejected for a duplicate name is retried with a space appended to the name.
          ' "Curve" becomes "Curve ", then "Curve  ", until the add succeeds. Any other failure,
          ' such as a table that already belongs to a DataSet, goes to the caller.
          _curve.TableName &= " "
          Continue Do
        End Try
        Exit Do
      Loop
      ' The table itself, not a copy, is added, so later edits to it appear on the next redraw.
      ' The limits are recomputed over all tables and the first table again supplies the axis
      ' titles.
      FindMinMax()
      mDataTable = mDataSet.Tables(0)
      DrawImage()
    End If
  End Sub

  Public Sub RemoveData(ByVal _dataTable As DataTable)
    If Not _dataTable Is Nothing Then
      RemoveData(_dataTable.TableName)
    End If
  End Sub

  ''' <summary>
  ''' A name not in the set, or a missing DataSet, makes the removal throw; the handler swallows it,
  ''' so nothing changes and no redraw happens.
  ''' </summary>
  Public Sub RemoveData(ByVal _dataTableName As String)
    Try
      mDataSet.Tables.Remove(_dataTableName)
      FindMinMax()
      If 0 < mDataSet.Tables.Count Then
        mDataTable = mDataSet.Tables(0)
      Else
        mDataTable = Nothing
      End If
      DrawImage()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' The min, max and valid flag are not recomputed here, so the redraw uses the previous limits
  ''' until the next FindMinMax.
  ''' </summary>
  Public Sub RemoveAllData()
    mDataSet.Tables.Clear()
    mDataTable = Nothing
    DrawImage()
  End Sub

  ''' <summary>
  ''' Lookup follows DataTableCollection.Contains on the current DataSet.
  ''' </summary>
  Public Function ContainsData(ByVal _dataTableName As String) As Boolean
    Dim result As Boolean = False
    If mDataSet.Tables.Contains(_dataTableName) Then result = True
    Return result
  End Function

#End Region
#Region " Draw Image "

  ''' <summary>
  ''' Skipped while the control is disposing. Fonts and ticks are scaled before any height is taken
  ''' away, so they depend on the full canvas.
  ''' </summary>
  Public Overrides Sub DrawImage()
    If Me.Disposing Then
      Exit Sub
    End If
    Try
      ClearCanvas()
      ScaleGraph()
      If mDataSet.ExtendedProperties.Contains("Subtitle1") Then
        mTop += mFont.Height
        mHeight -= mFont.Height
      End If
      If mDataSet.ExtendedProperties.Contains("Subtitle2") Then
        mTop += mFont.Height
        mHeight -= mFont.Height
      End If
      Dim keyHeight As Integer = 0
      Dim insetHeight As Integer = 0
      If DisplayKey Then
        Dim keyCount As Integer = CountKeys()
        ' The extra row covers the gap DrawKeys leaves, since its first row sits one line below
        ' the plot area.
        keyHeight = (keyCount + 1) * mFont.Height
      End If
      If 0 < CountInsetLines() Then
        insetHeight = (CountInsetLines() + 1) * mFont.Height
      End If
      ' Key and inset share the strip below the plot, one on the left and one on the right, so
      ' only the taller is reserved. Example: 3 keys with a 12 px font need 48 px, 5 inset lines
      ' need 72 px, so mHeight drops by 72.
      If keyHeight < insetHeight Then
        mHeight -= insetHeight
      Else
        mHeight -= keyHeight
      End If
      ' The grid is drawn first so curves cover it, and axes after curves so the axis lines and
      ' ticks lie on top of curve ends.
      If mValidValues Then
        DrawGrid()
        DrawCurves()
        DrawCurveLabels()
        DrawAxes()
        DrawKeys()
        DrawInset()
      Else
        DrawNoData()
      End If
      DrawBorderLine(mBlackPen2)
      ShowCanvas()
    Catch ex As Exception
      ' On any failure the partial canvas is disposed instead of shown; the Finally block releases
      ' the graphics either way.
      DisposeCanvas()
    Finally
      DisposeGraphics()
    End Try
  End Sub

#End Region
#Region " Data To Clipboard "

  ''' <summary>
  ''' Clears the buffer first so text left from an earlier uncopied call is not included.
  ''' </summary>
  Public Overridable Sub CopyDataToClipboard()
    ClearClipboardText()
    CopyDataSetAsText(mDataSet, True)
  End Sub

#End Region
#Region " Unit Events "

  ''' <summary>
  ''' Redraws only when the control has a parent and is visible; a hidden graph picks up the new
  ''' units on its next DrawImage.
  ''' </summary>
  Private Sub UnitsSystem_UpdateUnits(ByVal _reason As DataStore.UnitsSystem.Reason) Handles mUnitsSystem.UpdateUnits
    If Not Me.Parent Is Nothing AndAlso Me.Visible Then
      Me.DrawImage()
    End If
  End Sub

#End Region
#Region " Picture Box Menu "

  Private Sub CopyData_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    CopyDataToClipboard()
  End Sub

  ''' <summary>
  ''' Adds a separator and the translated copy-data item after the inherited items, only when an
  ''' image has been drawn.
  ''' </summary>
  Protected Overrides Sub PictureBoxMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs)
    MyBase.PictureBoxMenu_Popup(sender, e)
    If Not Me.Image Is Nothing Then
      PictureBoxMenu.MenuItems.Add("-")
      PictureBoxMenu.MenuItems.Add(mTranslator.tCopyData.Translated(0), AddressOf CopyData_Click)
    End If
  End Sub

#End Region
End Class
