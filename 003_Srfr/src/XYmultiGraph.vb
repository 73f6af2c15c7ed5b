' Renders a vertical stack of XY graphs onto one bitmap, with one band per DataTable in Graphs,
' under a centred title and subtitle and above a shared x-axis caption. DrawGraphs paints the
' header and footer first and passes their heights to DefineGraphRegions, which splits the
' remaining height into bands. It then builds one XYGraph per band, gives every band the same
' margins and draws them. Setting FontName or FontSize rebuilds all three fonts, and the Graphics
' object exists only for the length of one DrawGraphs call.
Option Strict On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Data

Public Class XYmultiGraph

    Protected mMousePoint As Point
    Protected mNoPts, mLeftMargin, mRightMargin, mTopMargin, mBottomMargin As Integer
    Protected mGraphics As Graphics
    Protected mViewportRect As Rectangle

    Protected PenBlack1 As Pen = New Pen(Color.Black, 1)
    Protected PenBlack2 As Pen = New Pen(Color.Black, 2)
    Protected PenDarkGray1 As Pen = New Pen(Color.DarkGray, 1)
    Protected PenDarkGray2 As Pen = New Pen(Color.DarkGray, 2)
    Protected PenDarkBlue1 As Pen = New Pen(Color.DarkBlue, 1)
    Protected PenDarkBlue2 As Pen = New Pen(Color.DarkBlue, 2)

    Protected BrushBlack As Brush = New SolidBrush(Color.Black)
    Protected BrushWhite As Brush = New SolidBrush(Color.White)
    Protected BrushDarkGray As Brush = New SolidBrush(Color.DarkGray)
    Protected BrushLightGray As Brush = New SolidBrush(Color.LightGray)
    Protected BrushStreamBlue As Brush = New SolidBrush(Color.CornflowerBlue)
    Protected Vertical As New StringFormat(StringFormatFlags.DirectionVertical)

    ''' <summary>
    ''' Holds one band per graph, at the same index as its entry in mGraphs; X and Y stay 0 here,
    ''' and DrawGraphs sets Y when it stacks the bands.
    ''' </summary>
    Protected mGraphRegions As List(Of Rectangle)

    Protected mCanvas As Bitmap

    Protected mGraphs As List(Of Graph)

    Protected mTitle, mSubtitle As String

    Protected mFontName As String = "Microsoft Sans Serif"
    Protected mFontSize As Single = 10.0F
    Protected mFont As Font = New Font(mFontName, mFontSize)
    Protected mBold As Font = New Font(mFont, FontStyle.Bold)
    Protected mCourier As Font = New Font("Courier New", mFontSize)


    ''' <summary>
    ''' Pairs one graph's data with the Window rectangle that is handed to its XYGraph; DrawGraphs
    ''' takes the x-axis caption from column 0 of the first entry's table.
    ''' </summary>
    Public Class Graph
        Public GraphTable As DataTable
        Public Window As RectangleF

        Public Sub New(ByVal GraphTable As DataTable, ByVal Window As RectangleF)
            Me.GraphTable = GraphTable
            Me.Window = Window
        End Sub
    End Class

    Public Property FontName() As String
        Get
            Return mFontName
        End Get
        Set(ByVal value As String)
            mFontName = value
            ' The old fonts are disposed before the new ones are built; mBold is derived from the
            ' new mFont, and the Courier font keeps its family but follows the new size.
            mFont.Dispose()
            mBold.Dispose()
            mCourier.Dispose()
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
            mFont.Dispose()
            mBold.Dispose()
            mCourier.Dispose()
            mFont = New Font(mFontName, mFontSize)
            mBold = New Font(mFont, FontStyle.Bold)
            mCourier = New Font("Courier New", mFontSize)
        End Set
    End Property

    Public Property Canvas() As Bitmap
        Get
            Return mCanvas
        End Get
        Set(ByVal value As Bitmap)
            mCanvas = value
        End Set
    End Property


    Public Property Graphs() As List(Of Graph)
        Get
            Return mGraphs
        End Get
        Set(ByVal value As List(Of Graph))
            mGraphs = value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return mTitle
        End Get
        Set(ByVal value As String)
            mTitle = value
        End Set
    End Property
    Public Property Subtitle() As String
        Get
            Return mSubtitle
        End Get
        Set(ByVal value As String)
            mSubtitle = value
        End Set
    End Property


    ''' <summary>
    ''' Only the canvas is stored here; nothing is drawn until Graphs holds a non-empty list and
    ''' DrawGraphs is called.
    ''' </summary>
    Public Sub New(ByVal Canvas As Bitmap)
        mCanvas = Canvas
    End Sub

    Public Overridable Sub DrawGraphs()
        If mGraphs Is Nothing Then Return
        If 0 = mGraphs.Count Then Return

        Try
            ' Fills the whole canvas with white so that nothing from an earlier drawing shows
            ' through.
            mGraphics = Graphics.FromImage(mCanvas)
            mGraphics.FillRectangle(BrushWhite, 0, 0, mCanvas.Width, mCanvas.Height)

            'header
            Dim sz As New SizeF(0, 0)
            Dim yOffset As Single = 0
            ' yOffset adds up the title and subtitle heights, so the subtitle sits below the title
            ' and the first band starts below both.
            If mTitle IsNot Nothing AndAlso mTitle <> String.Empty Then
                sz = mGraphics.MeasureString(mTitle, mBold)
                mGraphics.DrawString(mTitle, mBold, BrushBlack, CSng(mCanvas.Width / 2 - sz.Width / 2), yOffset)
                yOffset += sz.Height
            End If
            If mSubtitle IsNot Nothing AndAlso mSubtitle <> String.Empty Then
                sz = mGraphics.MeasureString(mSubtitle, mBold)
                mGraphics.DrawString(mSubtitle, mBold, BrushBlack, CSng(mCanvas.Width / 2 - sz.Width / 2), yOffset)
                yOffset += sz.Height
            End If

            'footer
            Dim footerY As Single = 0
            Dim Xtitle As String = mGraphs(0).GraphTable.Columns(0).ColumnName
            If Xtitle IsNot Nothing AndAlso Xtitle <> String.Empty Then
                sz = mGraphics.MeasureString(Xtitle, mBold)
                ' The caption is aligned to the bottom edge, moved one pixel lower, and its height
                ' becomes the footer height reserved below the bands.
                mGraphics.DrawString(Xtitle, mBold, BrushBlack, CSng(mCanvas.Width / 2 - sz.Width / 2), mCanvas.Height - sz.Height + 1)
                footerY += sz.Height
            End If

            DefineGraphRegions(yOffset, footerY)

            'create graphrects
            Dim graphRectTop As Integer = 0
            Dim xyGraph As XYGraph = Nothing
            Dim graphList As New List(Of XYGraph)
            Dim axisWidth As Integer = 0
            ' The loop runs backwards, so the last entry of mGraphs is stacked at the top and the
            ' first at the bottom; graphRectTop is the total height of the bands placed so far.
            For n As Integer = mGraphs.Count - 1 To 0 Step -1
                Dim DataTable As DataTable = mGraphs(n).GraphTable
                Dim NegativeGraph As Boolean = True
                'determine data ranges and visibility of x-axis
                For Each Column As DataColumn In DataTable.Columns
                    ' A graph counts as negative unless one of its columns has a "PosDown"
                    ' extended property; the flag is passed to the XYGraph constructor.
                    If Column.ExtendedProperties.ContainsKey("PosDown") Then
                        NegativeGraph = False
                        Exit For
                    End If
                Next
                'determine graph regions
                Dim GraphRect As Rectangle = mGraphRegions(n)
                GraphRect.Y = CInt(yOffset + graphRectTop)
                graphRectTop += GraphRect.Height

                'create graph objects
                xyGraph = New XYGraph(mCanvas, GraphRect, NegativeGraph, False)
                xyGraph.GraphTable = mGraphs(n).GraphTable
                xyGraph.Window = mGraphs(n).Window
                xyGraph.ScaleGraph()
                xyGraph.ShowXAxisLabel = False
                xyGraph.ShowYAxisLabel = True
                graphList.Add(xyGraph)
            Next n
            ' graphList(0) was built from the last mGraphs entry, which is the top band, so that
            ' XYGraph is the only one with ShowXAxisLabel set to True.
            graphList(0).ShowXAxisLabel = True

            'determine axis width
            sz = mGraphics.MeasureString("0.00E+00", mFont)
            For Each g As XYGraph In graphList
                g.LeftMargin = CInt(sz.Width)
                g.RightMargin = CInt(sz.Width / 2)
                g.DrawGraph()
            Next

        Catch ex As Exception
        End Try
        ' This runs after the Try whether or not drawing failed, because any exception is caught
        ' and ignored above.
        If mGraphics IsNot Nothing Then mGraphics.Dispose()

    End Sub

    ''' <summary>
    ''' Splits the height left over after the header and footer into one equal band per graph, and
    ''' the last band absorbs the rounding difference. For example, with a canvas 400 high, a header
    ''' of 30, a footer of 16 and 4 graphs, graphHeight is 354 and each band is CInt(88.5) = 88
    ''' because CInt rounds half to even. The bands total 352, so the last band becomes 88 + 2 = 90.
    ''' </summary>
    Protected Overridable Sub DefineGraphRegions(ByVal headerHeight As Single, ByVal footerHeight As Single)
        Dim GraphRectTop As Integer = 0
        Dim GraphRect As Rectangle
        Dim graphHeight As Integer = CInt(mCanvas.Height - headerHeight - footerHeight)
        Dim GraphCount As Integer = mGraphs.Count

        mGraphRegions = New List(Of Rectangle)
        For Each graphItem As Graph In mGraphs
            GraphRect = New Rectangle(0, 0, mCanvas.Width, CInt(graphHeight / GraphCount))
            mGraphRegions.Add(GraphRect)
            GraphRectTop += GraphRect.Height
        Next
        ' GraphRect still holds the last band, and subtracting the overshoot (negative when the
        ' bands fall short) makes the heights sum exactly to graphHeight.
        GraphRect.Height -= GraphRectTop - graphHeight
        ' The Count check leaves an empty list untouched, since GraphRect is never assigned in
        ' that case.
        If mGraphRegions.Count > 0 Then mGraphRegions(mGraphRegions.Count - 1) = GraphRect
    End Sub
End Class
