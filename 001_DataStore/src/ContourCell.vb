' Holds one rectangular grid cell, made of four corner points and a centre point C, and derives
' from them the segments a contour plot needs. These are where one Z value crosses the cell, which
' parts of the flagged sides lie at or above it, where the error flag changes between points, and
' which side parts are in error. The contour builders split the cell into four triangles, each
' formed by one side and C, while the edge builders walk only the sides flagged in CellEdge.
' Results are stored as start/end point pairs, which the matching Append method copies into a
' caller's list. BuildErrorContour reads what BuildLimitContour left, and BuildErrorEdges reads
' what BuildErrorContour left, so those three run in that order.
Imports System
Imports System.Collections

Public Class ContourCell

    ''' <summary>
    ''' Corner points. The six- and seven-argument constructors set them, the two-argument
    ''' constructor leaves them Nothing, and every Build method dereferences them.
    ''' </summary>
    Public TL As ContourPoint
    Public TR As ContourPoint
    Public BL As ContourPoint
    Public BR As ContourPoint
    ''' <summary>
    ''' Centre point shared as the third vertex of all four triangles traced by BuildValueContour
    ''' and BuildLimitContour.
    ''' </summary>
    Public C As ContourPoint

    Protected mRow As Integer
    Protected mCol As Integer
    ''' <summary>
    ''' Bit set of Edge values; BuildValueEdges and BuildErrorEdges examine only the sides whose bit
    ''' is set.
    ''' </summary>
    Protected mEdge As Integer
    ''' <summary>
    ''' The value, limit and edge lists are filled two points at a time (start then end), so each
    ''' holds an even count.
    ''' </summary>
    Protected mValueContour As New ArrayList
    Protected mValueEdges As New ArrayList
    Protected mLimitContour As New ArrayList
    ''' <summary>
    ''' Filled point by point from mLimitContour, keeping only the points ContainsPoint accepts, so
    ''' the start/end pairing holds only if no point is dropped.
    ''' </summary>
    Protected mErrorContour As New ArrayList
    Protected mErrorEdges As New ArrayList

    ''' <summary>
    ''' Powers of two so that sides combine in CellEdge. For example, Bottom Or Left gives 5, and 5
    ''' And Top is 0, so the top side would be skipped.
    ''' </summary>
    Enum Edge
        NoEdge = 0
        Bottom = 1
        Right = 2
        Left = 4
        Top = 8
    End Enum

#Region " Properties "

    ReadOnly Property Row() As Integer
        Get
            Return mRow
        End Get
    End Property
    ReadOnly Property Col() As Integer
        Get
            Return mCol
        End Get
    End Property
    Property CellEdge() As Integer
        Get
            Return mEdge
        End Get
        Set(ByVal Value As Integer)
            mEdge = Value
        End Set
    End Property
    ''' <summary>
    ''' These return the live list, not a copy. Each Build call assigns a new list, so a reference
    ''' taken before a rebuild keeps the old points.
    ''' </summary>
    ReadOnly Property ValueContour() As ArrayList
        Get
            Return mValueContour
        End Get
    End Property
    ReadOnly Property ValueEdges() As ArrayList
        Get
            Return mValueEdges
        End Get
    End Property
    ReadOnly Property LimitContour() As ArrayList
        Get
            Return mLimitContour
        End Get
    End Property
    ReadOnly Property ErrorContour() As ArrayList
        Get
            Return mErrorContour
        End Get
    End Property
    ReadOnly Property ErrorEdges() As ArrayList
        Get
            Return mErrorEdges
        End Get
    End Property

#End Region

#Region " Constructors "

    Sub New(ByVal _row As Integer, ByVal _col As Integer)

        MyBase.New
        mRow = _row
        mCol = _col

    End Sub
    ''' <summary>
    ''' Derives C from the corners. X, Y and each SingleParameter Z entry are averaged, with units
    ''' taken from TL.
    ''' </summary>
    Sub New(ByVal _row As Integer, ByVal _col As Integer, ByVal _tl As ContourPoint, ByVal _tr As ContourPoint, ByVal _bl As ContourPoint, ByVal _br As ContourPoint)

        Me.New(_row, _col)
        TL = _tl
        TR = _tr
        BL = _bl
        BR = _br
        'Compute Center ContourPoint
        C = New ContourPoint
        ' Example: corners with X of 0, 2, 0 and 2 give a centre X of 1.
        Dim _average As Single = (_tl.X.Value + _tr.X.Value + _bl.X.Value + _br.X.Value) / 4.0
        C.X = New SingleParameter(_average, _tl.X.Units)
        _average = (_tl.Y.Value + _tr.Y.Value + _bl.Y.Value + _br.Y.Value) / 4.0
        C.Y = New SingleParameter(_average, _tl.Y.Units)
        ' The loop runs over TL's Z count, and an entry is added to C.Z only when TL's entry at
        ' that index is a SingleParameter. C.Z therefore matches the corners' indices only when
        ' all of TL's entries are SingleParameters.
        Dim _dim As Integer = _tl.Z.Count
        For _index As Integer = 0 To _dim - 1
            Dim _parameter As Object = TL.Z(_index)
            If _parameter.GetType Is GetType(SingleParameter) Then
                Dim _sp As SingleParameter = CType(_parameter, SingleParameter)
                Dim _cp As New SingleParameter(_sp.Value, _sp.Units)
                _parameter = TR.Z(_index)
                If _parameter.GetType Is GetType(SingleParameter) Then
                    _sp = CType(_parameter, SingleParameter)
                    _cp.Value += _sp.Value
                End If
                _parameter = BL.Z(_index)
                If _parameter.GetType Is GetType(SingleParameter) Then
                    _sp = CType(_parameter, SingleParameter)
                    _cp.Value += _sp.Value
                End If
                _parameter = BR.Z(_index)
                If _parameter.GetType Is GetType(SingleParameter) Then
                    _sp = CType(_parameter, SingleParameter)
                    _cp.Value += _sp.Value
                End If
                ' The sum of the four corner values is divided by 4, so corners at 1, 3, 5 and 7
                ' give the centre 4.
                _cp.Value /= 4.0
                C.Z.Add(_cp)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Uses the caller's centre point as it is, with no averaging.
    ''' </summary>
    Sub New(ByVal _row As Integer, ByVal _col As Integer, ByVal _tl As ContourPoint, ByVal _tr As ContourPoint, ByVal _bl As ContourPoint, ByVal _br As ContourPoint, ByVal _c As ContourPoint)

        Me.New(_row, _col)
        TL = _tl
        TR = _tr
        BL = _bl
        BR = _br
        C = _c

    End Sub

#End Region

#Region " Functions "

    ''' <summary>
    ''' Appends rather than replaces, so one list can gather the segments of many cells in start/end
    ''' order.
    ''' </summary>
    Sub AppendValueContour(ByVal pointArray As ArrayList)

        For Each _point As ContourPoint In mValueContour
            pointArray.Add(_point)
        Next

    End Sub
    ''' <summary>
    ''' Traces where Z entry idx equals loValue through the four triangles formed by each side and
    ''' C. Each triangle adds at most one segment, so the returned count of points is 0 to 8.
    ''' </summary>
    Overridable Function BuildValueContour(ByVal idx As Integer, ByVal loValue As Single, ByVal zTolerance As Single) As Integer

        mValueContour = New ArrayList
        Dim _startPoint As ContourPoint = Nothing
        Dim _endPoint As ContourPoint = Nothing
        '
        'Check Bottom Line
        If ValueLine(BL, BR, C, idx, loValue, zTolerance, _startPoint, _endPoint) Then
            mValueContour.Add(_startPoint)
            mValueContour.Add(_endPoint)
        End If
        'Check Right Line
        If ValueLine(BR, TR, C, idx, loValue, zTolerance, _startPoint, _endPoint) Then
            mValueContour.Add(_startPoint)
            mValueContour.Add(_endPoint)
        End If
        'Check Top Line
        If ValueLine(TL, TR, C, idx, loValue, zTolerance, _startPoint, _endPoint) Then
            mValueContour.Add(_startPoint)
            mValueContour.Add(_endPoint)
        End If
        'Check Left Line
        If ValueLine(BL, TL, C, idx, loValue, zTolerance, _startPoint, _endPoint) Then
            mValueContour.Add(_startPoint)
            mValueContour.Add(_endPoint)
        End If
        Return mValueContour.Count

    End Function
    ''' <summary>
    ''' Looks for two crossings of loValue on the sides of triangle a, b, c. It tries ab as the
    ''' start side first, then ac, then bc. When only one side crossing is found, a vertex is taken
    ''' as the end if its Z equals loValue exactly. startPoint and endPoint may be overwritten even
    ''' when the result is False.
    ''' </summary>
    Protected Overridable Function ValueLine(ByVal a As ContourPoint, ByVal b As ContourPoint, ByVal _c As ContourPoint, ByVal idx As Integer, ByVal loValue As Single, ByVal zTolerance As Single, ByRef startPoint As ContourPoint, ByRef endPoint As ContourPoint) As Boolean

        '
        'Search left to right for first value = zValue
        'start point = ab, end point = ac
        If ValuePoint(a, b, idx, loValue, zTolerance, startPoint) Then
            If ValuePoint(a, _c, idx, loValue, zTolerance, endPoint) Then Return True
            If ValuePoint(b, _c, idx, loValue, zTolerance, endPoint) Then Return True
            ' ValuePoint needs strict straddling and never returns a vertex, so this exact
            ' comparison is what lets a segment end at a corner sitting on loValue.
            Dim _spc As SingleParameter = CType(_c.Z(idx), SingleParameter)
            If _spc.Value = loValue Then
                endPoint = _c
                Return True
            End If
        End If
        'Search left to rtop for frist value = zValue
        'start point = ab, end point = bc
        If ValuePoint(a, _c, idx, loValue, zTolerance, startPoint) Then
            If ValuePoint(a, b, idx, loValue, zTolerance, endPoint) Then Return True
            If ValuePoint(b, _c, idx, loValue, zTolerance, endPoint) Then Return True
            Dim _spb As SingleParameter = CType(b.Z(idx), SingleParameter)
            If _spb.Value = loValue Then
                endPoint = b
                Return True
            End If
        End If
        'Search bottom to right for first value = zValue
        'start point = ac, end point = ab
        If ValuePoint(b, _c, idx, loValue, zTolerance, startPoint) Then
            If ValuePoint(a, b, idx, loValue, zTolerance, endPoint) Then Return True
            If ValuePoint(a, _c, idx, loValue, zTolerance, endPoint) Then Return True
            Dim _spa As SingleParameter = CType(a.Z(idx), SingleParameter)
            If _spa.Value = loValue Then
                endPoint = a
                Return True
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Finds the point on segment ab where Z entry idx equals loValue, by linear interpolation. For
    ''' example, Z values of 2 at a and 6 at b with loValue 3 give a ratio of 0.25 from a. For a
    ''' falling edge, 6 at a and 2 at b give a ratio of 0.25 measured from b.
    ''' </summary>
    Protected Overridable Function ValuePoint(ByVal a As ContourPoint, ByVal b As ContourPoint, ByVal idx As Integer, ByVal loValue As Single, ByVal zTolerance As Single, ByRef _c As ContourPoint) As Boolean
        '
        'Search left to right for first value = zValue
        Dim _sp As SingleParameter = CType(a.Z(idx), SingleParameter)
        Dim _sa As Single = _sp.Value
        _sp = CType(b.Z(idx), SingleParameter)
        Dim _sb As Single = _sp.Value
        ' Both comparisons are strict. An end equal to loValue, or equal Z values at both ends,
        ' gives False, and the division below then never has a zero denominator.
        If _sa < loValue And loValue < _sb Then
            Dim _r As Single = (loValue - _sa) / (_sb - _sa)
            _c = ProportionalPoint(a, b, _r)
            Return True
        ElseIf _sb < loValue And loValue < _sa Then
            Dim _r As Single = (loValue - _sb) / (_sa - _sb)
            _c = ProportionalPoint(b, a, _r)
            Return True
        End If
        ' Cleared on failure, so a caller's earlier result cannot be mistaken for a new point.
        _c = Nothing
        Return False

    End Function
    Sub AppendValueEdges(ByVal pointArray As ArrayList)

        For Each _point As ContourPoint In mValueEdges
            pointArray.Add(_point)
        Next

    End Sub
    ''' <summary>
    ''' Collects the parts of the flagged sides where Z entry idx is at least loValue. Each side
    ''' adds at most one segment.
    ''' </summary>
    Overridable Function BuildValueEdges(ByVal idx As Integer, ByVal loValue As Single, ByVal zTolerance As Single) As Integer

        mValueEdges = New ArrayList
        Dim _startPoint As ContourPoint = Nothing
        Dim _endPoint As ContourPoint = Nothing
        '
        'Check Top Edge (binary 8)
        If CellEdge And Edge.Top Then '8
            If ValueEdge(TL, TR, idx, loValue, zTolerance, _startPoint, _endPoint) Then
                mValueEdges.Add(_startPoint)
                mValueEdges.Add(_endPoint)
            End If
        End If
        'Check Bottom Edge (binary 1)
        If CellEdge And Edge.Bottom Then '1
            If ValueEdge(BL, BR, idx, loValue, zTolerance, _startPoint, _endPoint) Then
                mValueEdges.Add(_startPoint)
                mValueEdges.Add(_endPoint)
            End If
        End If
        'Check Left Edge (binary 4)
        If CellEdge And Edge.Left Then '4
            If ValueEdge(TL, BL, idx, loValue, zTolerance, _startPoint, _endPoint) Then
                mValueEdges.Add(_startPoint)
                mValueEdges.Add(_endPoint)
            End If
        End If
        'Check Right Edge (binary 2)
        If CellEdge And Edge.Right Then '2
            If ValueEdge(TR, BR, idx, loValue, zTolerance, _startPoint, _endPoint) Then
                mValueEdges.Add(_startPoint)
                mValueEdges.Add(_endPoint)
            End If
        End If
        Return mValueEdges.Count

    End Function
    ''' <summary>
    ''' Returns the part of side ab lying at or above loValue. Example: Z values of 5 at a and 1 at
    ''' b with loValue 3 give a as the start, and the end is the midpoint, since (3−1)/(5−1) = 0.5
    ''' measured from b.
    ''' </summary>
    Protected Overridable Function ValueEdge(ByVal a As ContourPoint, ByVal b As ContourPoint, ByVal idx As Integer, ByVal loValue As Single, ByVal zTolerance As Single, ByRef startPoint As ContourPoint, ByRef endPoint As ContourPoint) As Boolean

        Dim _xa As Single = a.X.Value
        Dim _ya As Single = a.Y.Value
        Dim _za As Single = CType(a.Z(idx), SingleParameter).Value
        Dim _xb As Single = b.X.Value
        Dim _yb As Single = b.Y.Value
        Dim _zb As Single = CType(b.Z(idx), SingleParameter).Value
        '
        'Check Case Where Whole Edge Is Below lowValue
        If _za < loValue And _zb < loValue Then
            Return False
        Else
            'Check Case Where A Edge Is Above loValue
            If loValue <= _za And loValue <= _zb Then
                startPoint = a
                endPoint = b
                Return True
            Else
                'Check Case Where Edge Is Between Values
                If loValue <= _za Then
                    startPoint = a
                Else
                    startPoint = b
                End If
                If ValuePoint(a, b, idx, loValue, zTolerance, endPoint) Then Return True
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' Traces the boundary between points with and without HasError, through the same four
    ''' triangles as BuildValueContour. ProportionalPoint and BuildErrorContour read the list it
    ''' leaves, so it must run before them.
    ''' </summary>
    Overridable Sub BuildLimitContour()

        mLimitContour = New ArrayList()
        Dim _startPoint As ContourPoint = Nothing
        Dim _endPoint As ContourPoint = Nothing
        '
        'Check Bottom Line
        If LimitLine(BL, BR, C, _startPoint, _endPoint) Then
            mLimitContour.Add(_startPoint)
            mLimitContour.Add(_endPoint)
        End If
        'Check Right Line
        If LimitLine(BR, TR, C, _startPoint, _endPoint) Then
            mLimitContour.Add(_startPoint)
            mLimitContour.Add(_endPoint)
        End If
        'Check Top Line
        If LimitLine(TL, TR, C, _startPoint, _endPoint) Then
            mLimitContour.Add(_startPoint)
            mLimitContour.Add(_endPoint)
        End If
        'Check Left Line
        If LimitLine(BL, TL, C, _startPoint, _endPoint) Then
            mLimitContour.Add(_startPoint)
            mLimitContour.Add(_endPoint)
        End If

    End Sub
    ''' <summary>
    ''' Within triangle a, b, c, joins two branch points on sides whose ends differ in HasError,
    ''' trying ab first, then ac, then bc. When only one side splits, a vertex that has an error is
    ''' used as the end.
    ''' </summary>
    Protected Overridable Function LimitLine(ByVal a As ContourPoint, ByVal b As ContourPoint, ByVal _c As ContourPoint, ByRef startPoint As ContourPoint, ByRef endPoint As ContourPoint) As Boolean

        If LimitPoint(a, b, startPoint) Then
            If LimitPoint(a, _c, endPoint) Then Return True
            If LimitPoint(b, _c, endPoint) Then Return True
            If _c.HasError Then
                endPoint = _c
                Return True
            End If
        ElseIf LimitPoint(a, _c, startPoint) Then
            If LimitPoint(b, _c, endPoint) Then Return True
            If b.HasError Then
                endPoint = b
                Return True
            End If
        ElseIf LimitPoint(b, _c, startPoint) Then
            If a.HasError Then
                endPoint = a
                Return True
            End If
        End If
        Return False

    End Function
    ''' <summary>
    ''' Returns a new point halfway between a and b only when exactly one of them has an error.
    ''' Example: a at (0,0) and b at (2,4) give (1,2), and each Z entry is averaged the same way.
    ''' </summary>
    Protected Overridable Function LimitPoint(ByVal a As ContourPoint, ByVal b As ContourPoint, ByRef _c As ContourPoint) As Boolean

        Dim _spa As SingleParameter
        Dim _xa As Single = a.X.Value
        Dim _ya As Single = a.Y.Value
        Dim _spb As SingleParameter
        Dim _xb As Single = b.X.Value
        Dim _yb As Single = b.Y.Value
        '
        'Check If Only One Point Has An Error
        If a.HasError Xor b.HasError Then
            'Create Branch Point Between Points
            Dim _xc As Single = _xa + (_xb - _xa) * 0.5
            Dim _yc As Single = _ya + (_yb - _ya) * 0.5
            _c = New ContourPoint
            _c.X = New SingleParameter(_xc, a.X.Units)
            _c.Y = New SingleParameter(_yc, a.Y.Units)
            For _index As Integer = 0 To a.Z.Count - 1
                _spa = CType(a.Z(_index), SingleParameter)
                _spb = CType(b.Z(_index), SingleParameter)
                Dim _zc As Single = _spa.Value + (_spb.Value - _spa.Value) * 0.5
                Dim _spc As New SingleParameter(_zc, _spa.Units)
                _c.Z.Add(_spc)
            Next
            ' Flags are copied from whichever end has the error, so the branch point itself counts
            ' as in error.
            If a.HasError Then
                _c.HasWarning = a.HasWarning
                _c.WarnMsg = a.WarnMsg
                _c.HasError = a.HasError
                _c.ErrMsg = a.ErrMsg
            Else
                _c.HasWarning = b.HasWarning
                _c.WarnMsg = b.WarnMsg
                _c.HasError = b.HasError
                _c.ErrMsg = b.ErrMsg
            End If
            Return True
        Else
            _c = Nothing
            Return False
        End If

    End Function
    Sub AppendErrorContour(ByVal pointArray As ArrayList)

        For Each _point As ContourPoint In mErrorContour
            pointArray.Add(_point)
        Next

    End Sub
    ''' <summary>
    ''' Keeps the limit points that fall inside this cell's X/Y range; the result is the point
    ''' count.
    ''' </summary>
    Overridable Function BuildErrorContour() As Integer

        mErrorContour = New ArrayList()
        For Each _point As ContourPoint In mLimitContour
            If ContainsPoint(_point) Then
                mErrorContour.Add(_point)
            End If
        Next
        Return mErrorContour.Count

    End Function
    Sub AppendErrorEdges(ByVal pointArray As ArrayList)

        For Each _point As ContourPoint In mErrorEdges
            pointArray.Add(_point)
        Next

    End Sub
    ''' <summary>
    ''' Collects the flagged side parts that are in error. ErrorEdge reads mErrorContour, so
    ''' BuildErrorContour must run first.
    ''' </summary>
    Overridable Function BuildErrorEdges() As Integer

        mErrorEdges = New ArrayList
        Dim _startPoint As ContourPoint = Nothing
        Dim _endPoint As ContourPoint = Nothing
        '
        'Check Top Edge (binary 8)
        If CellEdge And Edge.Top Then '8
            If ErrorEdge(TL, TR, _startPoint, _endPoint) Then
                mErrorEdges.Add(_startPoint)
                mErrorEdges.Add(_endPoint)
            End If
        End If
        'Check Bottom Edge (binary 1)
        If CellEdge And Edge.Bottom Then '1
            If ErrorEdge(BL, BR, _startPoint, _endPoint) Then
                mErrorEdges.Add(_startPoint)
                mErrorEdges.Add(_endPoint)
            End If
        End If
        'Check Left Edge (binary 4)
        If CellEdge And Edge.Left Then '4
            If ErrorEdge(TL, BL, _startPoint, _endPoint) Then
                mErrorEdges.Add(_startPoint)
                mErrorEdges.Add(_endPoint)
            End If
        End If
        'Check Right Edge (binary 2)
        If CellEdge And Edge.Right Then '2
            If ErrorEdge(TR, BR, _startPoint, _endPoint) Then
                mErrorEdges.Add(_startPoint)
                mErrorEdges.Add(_endPoint)
            End If
        End If

        Return mErrorEdges.Count

    End Function
    ''' <summary>
    ''' A side counts as in error as a whole when both ends have errors. Otherwise a point from the
    ''' error contour that lies on the side's line is joined to the end that has an error.
    ''' </summary>
    Protected Overridable Function ErrorEdge(ByVal a As ContourPoint, ByVal b As ContourPoint, ByRef startPoint As ContourPoint, ByRef endPoint As ContourPoint) As Boolean

        Dim _xa As Single = a.X.Value
        Dim _ya As Single = a.Y.Value
        Dim _xb As Single = b.X.Value
        Dim _yb As Single = b.Y.Value
        '
        'Check Case Where Whole Edge Has An Error
        If a.HasError And b.HasError Then
            startPoint = a
            endPoint = b
            Return True
        End If
        '
        'Check Portions Of Edge With Error
        If Not (mErrorContour Is Nothing) AndAlso 0 < mErrorContour.Count Then
            ' startPoint is the loop variable here, so each candidate is written to the caller's
            ' variable as it is tested.
            For Each startPoint In mErrorContour
                '
                'Look For Limit Point That Matches Edge x1=x2 or y1=y2
                If (_xa = _xb And _xa = startPoint.X.Value) Or (_ya = _yb And _ya = startPoint.Y.Value) Then
                    '
                    'Find Which End Point Has Error
                    If a.HasError Then
                        endPoint = a
                        Return True
                    ElseIf b.HasError Then
                        endPoint = b
                        Return True
                    End If
                End If
            Next
        End If
        Return False

    End Function
    ''' <summary>
    ''' Inclusive range test that takes BL as the lowest X and Y and TR as the highest. With BL at
    ''' (0,0) and TR at (2,2), a point at (2,1) is inside.
    ''' </summary>
    Function ContainsPoint(ByVal point As ContourPoint) As Boolean

        Dim _xp As Single = point.X.Value
        Dim _yp As Single = point.Y.Value
        If (BL.X.Value <= _xp And _xp <= TR.X.Value) And (BL.Y.Value <= _yp And _yp <= TR.Y.Value) Then
            Return True 'in x,y-range
        End If
        Return False

    End Function
    ''' <summary>
    ''' Builds the point at fraction ratio along a to b: ratio 0 gives a's position and 1 gives b's.
    ''' X, Y and every Z entry are interpolated, with units taken from a. b must have at least as
    ''' many Z entries as a, all of them SingleParameters.
    ''' </summary>
    Protected Function ProportionalPoint(ByVal a As ContourPoint, ByVal b As ContourPoint, ByVal ratio As Single) As ContourPoint

        Dim _spa As SingleParameter = Nothing
        Dim _spb As SingleParameter = Nothing
        Dim _xa As Single = a.X.Value
        Dim _ya As Single = a.Y.Value
        Dim _xb As Single = b.X.Value
        Dim _yb As Single = b.Y.Value
        '
        'Compute x,y Coordinate of New "C" Point
        Dim _xc As Single = _xa + (_xb - _xa) * ratio
        Dim _yc As Single = _ya + (_yb - _ya) * ratio
        Dim _c As New ContourPoint()
        _c.X = New SingleParameter(_xc, a.X.Units)
        _c.Y = New SingleParameter(_yc, a.Y.Units)
        For _index As Integer = 0 To a.Z.Count - 1
            _spa = CType(a.Z(_index), SingleParameter)
            _spb = CType(b.Z(_index), SingleParameter)
            Dim _zc As Single = _spa.Value + (_spb.Value - _spa.Value) * ratio
            Dim _spc As New SingleParameter(_zc, _spa.Units)
            _c.Z.Add(_spc)
        Next
        If Not (mLimitContour Is Nothing) AndAlso 0 < mLimitContour.Count Then
            Dim _ma As Single
            Dim _mb As Single
            For Each _point As ContourPoint In mLimitContour
                Dim _xp As Single = _point.X.Value
                Dim _yp As Single = _point.Y.Value
                ' These are the slopes from a to p and from p to b. When they agree within 1e-4, p
                ' lies on the line through a and b.
                _ma = (_yp - _ya) / (_xp - _xa)
                _mb = (_yb - _yp) / (_xb - _xp)
                If (Math.Abs(_ma - _mb)) < 1.0E-04 Then
                    If (_xa <= _xc And _xc <= _xp) Or (_xp <= _xc And _xc <= _xa) Then
                        _c.HasWarning = a.HasWarning
                        _c.WarnMsg = a.WarnMsg
                        _c.HasError = a.HasError
                        _c.ErrMsg = a.ErrMsg
                    ElseIf (_xp <= _xc And _xc <= _xb) Or (_xb <= _xc And _xc <= _xp) Then
                        _c.HasWarning = b.HasWarning
                        _c.WarnMsg = b.WarnMsg
                        _c.HasError = b.HasError
                        _c.ErrMsg = b.ErrMsg
                    End If
                End If
            Next
        End If
        '
        'Check For Error On Grid Points
        If ratio <= 0.5 Then
            _c.HasWarning = a.HasWarning
            _c.WarnMsg = a.WarnMsg
            _c.HasError = a.HasError
            _c.ErrMsg = a.ErrMsg
        Else
            _c.HasWarning = b.HasWarning
            _c.WarnMsg = b.WarnMsg
            _c.HasError = b.HasError
            _c.ErrMsg = b.ErrMsg
        End If

        Return _c

    End Function

#End Region

End Class
