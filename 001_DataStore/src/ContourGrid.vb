' Stores a rectangular grid of sampled points and turns it into contour polygons. Each point has
' an X, a Y and a list of Z values, which are reached by index or by name through the value-name
' list. Callers size the grid with the two-argument constructor, fill points and cells through the
' indexers, check the layout with ValidateGrid, then call a Build method for each threshold. Each
' Build method asks ContourForValue whether any point reaches the threshold, has every cell emit
' segment endpoints into one list, and passes that list to GetContours, which chains the segments
' into polygons. The cell array is not serialized, so after loading it must be reallocated and
' filled before any Build method can run.
Option Explicit On

Imports System.Runtime.Serialization

<Serializable()> Public Class ContourGrid
   Implements ISerializable

   ''' <summary>
   ''' Indexed (row, column). X is expected to rise with the column index and stay constant down a
   ''' column. Y is expected to rise with the row index and stay constant along a row. ValidateGrid
   ''' checks this, and MinX through MaxY rely on it.
   ''' </summary>
   Protected mContourPoints(,) As ContourPoint
   ''' <summary>
   ''' One cell per square of four neighbouring points, so it has one fewer row and one fewer column
   ''' than the point array. It is not rebuilt by the deserializing constructor.
   ''' </summary>
   <NonSerialized()> Protected mContourCells(,) As ContourCell
   ''' <summary>
   ''' ContourCount reads only this list, and ClearContours empties it together with the other two
   ''' lists.
   ''' </summary>
   Protected mMajorContours As New ArrayList
   Protected mMinorContours As New ArrayList
   Protected mErrorContours As New ArrayList
   Protected mContourCurve As ContourPolygons
   Protected mColName As String = String.Empty
   Protected mRowName As String = String.Empty
   ''' <summary>
   ''' Position i here names Z(i) in every point. Entries are Strings, with empty strings used as
   ''' padding by the ValueName setter.
   ''' </summary>
   Protected mValueNames As New ArrayList

   ReadOnly Property PointArray() As ContourPoint(,)
      Get
         PointArray = mContourPoints
      End Get
   End Property


   ''' <summary>
   ''' A read outside the array returns Nothing, and a write outside it does nothing, so a bad index
   ''' looks the same as an empty slot.
   ''' </summary>
   Default Property Point(ByVal row As Integer, ByVal col As Integer) As ContourPoint
      Get
         If (0 <= row And row <= mContourPoints.GetUpperBound(0)) And (0 <= col And col <= mContourPoints.GetUpperBound(1)) Then
            Point = mContourPoints(row, col)
         End If
      End Get
      Set(ByVal Value As ContourPoint)
         If (0 <= row And row <= mContourPoints.GetUpperBound(0)) And (0 <= col And col <= mContourPoints.GetUpperBound(1)) Then
            mContourPoints(row, col) = Value
         End If
      End Set
   End Property

   ReadOnly Protected Property CellArray() As ContourCell(,)
      Get
         CellArray = mContourCells
      End Get
   End Property

   Property Cell(ByVal row As Integer, ByVal col As Integer) As ContourCell

      Get
         ' The cell array is Nothing after deserialization, so both accessors test for it before
         ' the bounds check. In that state they act as if every index were out of range.
         If Not mContourCells Is Nothing Then
            If (0 <= row And row <= mContourCells.GetUpperBound(0)) And (0 <= col And col <= mContourCells.GetUpperBound(1)) Then
               Cell = mContourCells(row, col)
            End If
         End If
      End Get
      Set(ByVal Value As ContourCell)
         If Not mContourCells Is Nothing Then
            If (0 <= row And row <= mContourCells.GetUpperBound(0)) And (0 <= col And col <= mContourCells.GetUpperBound(1)) Then
               mContourCells(row, col) = Value
            End If
         End If
      End Set
   End Property


   ReadOnly Property MajorContours() As ArrayList
      Get
         MajorContours = mMajorContours
      End Get
   End Property

   ReadOnly Property MinorContours() As ArrayList
      Get
         MinorContours = mMinorContours
      End Get
   End Property

   ReadOnly Property ErrorContours() As ArrayList
      Get
         ErrorContours = mErrorContours
      End Get
   End Property

   ''' <summary>
   ''' Counts runs of same-named ContourPolygons: a name is counted only when it differs from the
   ''' previous one. Names A, A, B, A give 3, because A counts again after B. Entries of any other
   ''' exact type are skipped without breaking a run.
   ''' </summary>
   ReadOnly Property ContourCount() As Integer
      Get
         Dim vcnt As Integer = 0
         ' Seeded with a single space, so a first contour named exactly one space is not counted.
         Dim lastName As String = " "
         Dim eachContour As Object
         For Each eachContour In MajorContours
            If eachContour.GetType Is GetType(ContourPolygons) Then
               Dim eachCP As ContourPolygons = CType(eachContour, ContourPolygons)
               If lastName <> eachCP.Name Then
                  lastName = eachCP.Name
                  vcnt += 1
               End If
            End If
         Next
         ContourCount = vcnt
      End Get
   End Property

   Property ContourCurve() As ContourPolygons
      Get
         ContourCurve = mContourCurve
      End Get
      Set(ByVal Value As ContourPolygons)
         mContourCurve = Value
      End Set
   End Property

   Property ColName() As String
      Get
         ColName = mColName
      End Get
      Set(ByVal Value As String)
         mColName = Value
      End Set
   End Property

   ''' <summary>
   ''' Reads X at the lower-bound corner, relying on X rising with the column index. MaxX reads the
   ''' upper-bound corner instead. Returns 0 when that point is Nothing, as after
   ''' ClearContourPoints.
   ''' </summary>
   ReadOnly Property MinX() As Single
      Get
         Dim ret As Single = 0
         Dim row As Integer = PointArray.GetLowerBound(0)
         Dim col As Integer = PointArray.GetLowerBound(1)
         Dim p As ContourPoint = Point(row, col)
         If Not p Is Nothing Then ret = p.X.Value
         MinX = ret
      End Get
   End Property

   ReadOnly Property MaxX() As Single
      Get
         Dim ret As Single = 0
         Dim row As Integer = PointArray.GetUpperBound(0)
         Dim col As Integer = PointArray.GetUpperBound(1)
         Dim p As ContourPoint = Point(row, col)
         If Not p Is Nothing Then ret = p.X.Value
         MaxX = ret
      End Get
   End Property

   ''' <summary>
   ''' Taken from point (0,0) alone; returns None when there is no such point.
   ''' </summary>
   ReadOnly Property XDisplayUnits() As UnitsDefinition.Units
      Get
         Dim ret As UnitsDefinition.Units = UnitsDefinition.Units.None
         Dim p As ContourPoint = Point(0, 0)
         If Not p Is Nothing Then ret = p.X.DisplayUnits
         XDisplayUnits = ret
      End Get
   End Property

   Property RowName() As String
      Get
         RowName = mRowName
      End Get
      Set(ByVal Value As String)
         mRowName = Value
      End Set
   End Property

   ''' <summary>
   ''' Uses the same corner scheme as MinX and MaxX, but reads Y, which rises with the row index.
   ''' </summary>
   ReadOnly Property MinY() As Single
      Get
         Dim ret As Single = 0
         Dim row As Integer = PointArray.GetLowerBound(0)
         Dim col As Integer = PointArray.GetLowerBound(1)
         Dim p As ContourPoint = Point(row, col)
         If Not p Is Nothing Then ret = p.Y.Value
         MinY = ret
      End Get
   End Property

   ReadOnly Property MaxY() As Single
      Get
         Dim ret As Single = 0
         Dim row As Integer = PointArray.GetUpperBound(0)
         Dim col As Integer = PointArray.GetUpperBound(1)
         Dim p As ContourPoint = Point(row, col)
         If Not p Is Nothing Then ret = p.Y.Value
         MaxY = ret
      End Get
   End Property

   ReadOnly Property YDisplayUnits() As UnitsDefinition.Units
      Get
         Dim ret As UnitsDefinition.Units = UnitsDefinition.Units.None
         Dim p As ContourPoint = Point(0, 0)
         If Not p Is Nothing Then ret = p.Y.DisplayUnits
         YDisplayUnits = ret
      End Get
   End Property

   ''' <summary>
   ''' A read returns Nothing for an out-of-range index or for a non-String entry. A write past the
   ''' end pads with empty strings: with two names, setting index 4 adds empty names at 2 and 3,
   ''' then stores the value at 4. A negative index is ignored on write.
   ''' </summary>
   Property ValueName(ByVal idx As Integer) As String
      Get
         If Not mValueNames Is Nothing Then
            If (0 <= idx And idx < mValueNames.Count) Then
               Dim val As Object = mValueNames(idx)
               If val.GetType Is GetType(String) Then
                  Return DirectCast(val, String)
               End If
            End If
         End If
         Return Nothing
      End Get
      Set(ByVal Value As String)
         If mValueNames Is Nothing Then
            mValueNames = New ArrayList
         End If
         If (0 <= idx And idx < mValueNames.Count) Then
            mValueNames(idx) = Value
         ElseIf mValueNames.Count <= idx Then
            While mValueNames.Count < idx
               mValueNames.Add(String.Empty)
            End While
            mValueNames.Add(Value)
         End If
      End Set
   End Property

   ''' <summary>
   ''' Linear search that returns the first position whose name equals the argument, or -1. The
   ''' RangeValues overloads treat -1 as having no data.
   ''' </summary>
   ReadOnly Property ValueIndex(ByVal name As String) As Integer
      Get
         Dim idx As Integer
         For idx = 0 To mValueNames.Count - 1
            If name = ValueName(idx) Then
               Return (idx)
            End If
         Next
         Return -1
      End Get
   End Property

   Public Sub New()

   End Sub

   ''' <summary>
   ''' Allocates numRows by numCols points and one fewer of each for cells, so 3 by 4 points give 2
   ''' by 3 cells. Every element starts as Nothing and is filled through Point and Cell.
   ''' </summary>
   Public Sub New(ByVal numRows As Integer, ByVal numCols As Integer)
      Me.New()
      ReDim mContourPoints(numRows - 1, numCols - 1)
      ReDim mContourCells(numRows - 2, numCols - 2)
   End Sub

   ''' <summary>
   ''' Writes every field except the cell array. On an error the handler reports it, and Resume Next
   ''' moves on to the next field, so one failing value does not stop the rest.
   ''' </summary>
   Public Overridable Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData
      On Error GoTo EH
      With _info
         .AddValue("mContourPoints", mContourPoints, GetType(ContourPoint))
         .AddValue("mMajorContours", mMajorContours, GetType(ArrayList))
         .AddValue("mMinorContours", mMinorContours, GetType(ArrayList))
         .AddValue("mErrorContours", mErrorContours, GetType(ArrayList))
         .AddValue("mContourCurve", mContourCurve, GetType(ContourPolygons))
         .AddValue("mColName", mColName, GetType(String))
         .AddValue("mRowName", mRowName, GetType(String))
         .AddValue("mValueNames", mValueNames, GetType(ArrayList))
      End With

      Exit Sub
EH:
      ErrorHandler.SerializationError(Me, Err)
      Resume Next
   End Sub

   ''' <summary>
   ''' Reads back the fields written by GetObjectData. A field that fails to read is skipped
   ''' silently and keeps its initial value. The cell array stays Nothing.
   ''' </summary>
   Public Sub New(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
      Me.New()
      On Error GoTo EH
      With _info
         mContourPoints = CType(.GetValue("mContourPoints", GetType(ContourPoint(,))), ContourPoint(,))
         mMajorContours = CType(.GetValue("mMajorContours", GetType(ArrayList)), ArrayList)
         mMinorContours = CType(.GetValue("mMinorContours", GetType(ArrayList)), ArrayList)
         mErrorContours = CType(.GetValue("mErrorContours", GetType(ArrayList)), ArrayList)
         mContourCurve = CType(.GetValue("mContourCurve", GetType(ContourPolygons)), ContourPolygons)
         mColName = CStr(.GetValue("mColName", GetType(String)))
         mRowName = CStr(.GetValue("mRowName", GetType(String)))
         mValueNames = CType(.GetValue("mValueNames", GetType(ArrayList)), ArrayList)
      End With
      Exit Sub

EH:
      Resume Next
   End Sub

   ''' <summary>
   ''' An unknown name maps to -1, which matches no Z entry, so the result and both limits come back
   ''' as NaN.
   ''' </summary>
   Public Function RangeValues(ByVal name As String, ByVal sansError As Boolean, ByRef min As Single, ByRef max As Single) As Single
      Dim idx As Integer = ValueIndex(name)
      RangeValues = RangeValues(idx, sansError, min, max)
   End Function

   ''' <summary>
   ''' Scans every point for Z(idx) and returns max minus min, passing the limits back through min
   ''' and max. When sansError is True, points flagged HasError are skipped. Only entries whose
   ''' exact type is SingleParameter count. Values 2, 5 and 3 give min 2, max 5 and a result of 3.
   ''' </summary>
   Public Function RangeValues(ByVal idx As Integer, ByVal sansError As Boolean, ByRef min As Single, ByRef max As Single) As Single
      min = Single.MaxValue
      max = Single.MinValue
      ' Stays NaN until a value is found. The check after the loop uses this to replace the seed
      ' limits with NaN when nothing matched.
      Dim rng As Single = Single.NaN

      Dim r As Integer
      For r = 0 To mContourPoints.GetUpperBound(0)
         Dim c As Integer
         For c = 0 To mContourPoints.GetUpperBound(1)
            Dim pt As ContourPoint = mContourPoints(r, c)
            If Not (sansError And pt.HasError) Then
               If (0 <= idx And idx < pt.Z.Count) Then
                  Dim anz As Object = pt.Z(idx)
                  If anz.GetType Is GetType(SingleParameter) Then
                     Dim sp As SingleParameter = CType(anz, SingleParameter)
                     If min > sp.Value Then min = sp.Value
                     If max < sp.Value Then max = sp.Value
                     rng = max - min
                  End If
               End If
            End If
         Next
      Next
      If Single.IsNaN(rng) Then
         min = Single.NaN
         max = Single.NaN
      End If
      RangeValues = rng
   End Function

   ''' <summary>
   ''' Returns True only when all of these hold. The grid has at least two rows and two columns. X
   ''' rises strictly across row 0 and is equal down each column, and Y rises strictly down column 0
   ''' and is equal along each row. X and Y each use one unit throughout. Every point has the same
   ''' non-zero number of Z entries, each a SingleParameter in the same units as the matching entry
   ''' of point (0,0). Any exception, such as a Nothing point, also yields False.
   ''' </summary>
   Public Shared Function ValidateGrid(ByVal contour As ContourGrid) As Boolean
      If contour Is Nothing Then
         Return False
      End If

      Try
         Dim numRow As Integer = contour.PointArray.GetUpperBound(0)
         Dim numCol As Integer = contour.PointArray.GetUpperBound(1)

         ' Upper bounds above zero mean at least two rows and two columns.
         If 0 < numRow And 0 < numCol Then
            Dim xUnits As UnitsDefinition.Units = contour.Point(0, 0).X.Units
            ' Seeded one below the first X so that column 0 is compared against a smaller value.
            ' After that, each column must exceed the one before, so X values of 0, 10, 10 fail at
            ' the third column.
            Dim lastx As Single = contour.Point(0, 0).X.Value - 1.0!
            Dim colIdx As Integer
            For colIdx = 0 To numCol
               Dim thisx As Single = contour.Point(0, colIdx).X.Value
               If lastx < thisx Then
                  Dim rowIdx As Integer
                  For rowIdx = 1 To numRow
                     If thisx <> contour.Point(rowIdx, colIdx).X.Value Then
                        Return False
                     End If
                     If xUnits <> contour.Point(rowIdx, colIdx).X.Units Then
                        Return False
                     End If
                  Next
                  lastx = thisx
               Else
                  Return False 'invalid
               End If
            Next
            ' Applies the same test to Y, walking down column 0 and checking each row across.
            Dim yUnits As UnitsDefinition.Units = contour.Point(0, 0).Y.Units
            Dim lasty As Single = contour.Point(0, 0).Y.Value - 1.0!
            Dim rowIdx2 As Integer
            For rowIdx2 = 0 To numRow
               Dim thisy As Single = contour.Point(rowIdx2, 0).Y.Value
               If lasty < thisy Then
                  Dim colIdx2 As Integer
                  For colIdx2 = 1 To numCol
                     If thisy <> contour.Point(rowIdx2, colIdx2).Y.Value Then
                        Return False
                     End If
                     If yUnits <> contour.Point(rowIdx2, colIdx2).Y.Units Then
                        Return False
                     End If
                  Next
                  lasty = thisy
               Else
                  Return False 'invalid
               End If
            Next
            ' Point (0,0) sets the expected Z count and units, and a point with no Z values makes
            ' the grid invalid.
            Dim arrZ As ArrayList = contour.Point(0, 0).Z
            Dim countZ As Integer = arrZ.Count
            If 0 < countZ Then
               For rowIdx2 = 0 To numRow
                  For colIdx3 As Integer = 0 To numCol
                     Dim pointZ As ArrayList = contour.Point(rowIdx2, colIdx3).Z
                     If arrZ.Count = pointZ.Count Then
                        For i As Integer = 0 To countZ - 1
                           Dim o1 As Object = arrZ(i)
                           Dim anz1 As SingleParameter
                           If o1.GetType Is GetType(SingleParameter) Then
                              anz1 = CType(o1, SingleParameter)
                           Else
                              Return False
                           End If
                           Dim o2 As Object = pointZ(i)
                           Dim anz2 As SingleParameter
                           If o2.GetType Is GetType(SingleParameter) Then
                              anz2 = CType(o2, SingleParameter)
                           Else
                              Return False
                           End If
                           If anz1.Units <> anz2.Units Then
                              Return False
                           End If
                        Next
                     Else
                        Return False
                     End If
                  Next
               Next
            Else
               Return False
            End If
         Else
            Return False
         End If
      Catch ex As Exception
         Return False
      End Try
      Return True
   End Function

   ''' <summary>
   ''' Empties the three contour lists but leaves the points, the cells and ContourCurve untouched.
   ''' </summary>
   Public Sub ClearContours()
      mMajorContours.Clear()
      mMinorContours.Clear()
      mErrorContours.Clear()
   End Sub

   ''' <summary>
   ''' Leaves a 2 by 2 array of Nothing rather than an empty array. Point reads then return Nothing,
   ''' and the Min and Max properties return 0.
   ''' </summary>
   Public Sub ClearContourPoints()
      ReDim mContourPoints(1, 1)
   End Sub

   ''' <summary>
   ''' Also leaves 2 by 2 Nothing cells. ContourForValue and the Build methods read each cell's
   ''' points, so the cells must be refilled before contouring.
   ''' </summary>
   Public Sub ClearContourCells()
      ReDim mContourCells(1, 1)
   End Sub

   ''' <summary>
   ''' Precheck for the Build methods. It returns True at the first cell point, checked in the order
   ''' TR, TL, BR, BL, then C, that has no error and whose Z(idx) is at least loValue. It returns
   ''' False as soon as an inspected point has no entry at idx, or when no point reaches loValue.
   ''' </summary>
   Public Function ContourForValue(ByVal idx As Integer, ByVal loValue As Single) As Boolean
      Dim numRows As Integer = mContourCells.GetUpperBound(0)
      Dim numCols As Integer = mContourCells.GetUpperBound(1)

      Dim r As Integer
      For r = 0 To numRows
         Dim c As Integer
         For c = 0 To numCols
            Dim conCell As ContourCell = mContourCells(r, c)
            Dim gpt As ContourPoint = conCell.TR
            If (idx < 0 Or gpt.Z.Count <= idx) Then Return False
            Dim b As Boolean = Not gpt.HasError
            Dim sv As Single = CType(gpt.Z(idx), SingleParameter).Value
            If b And loValue <= sv Then Return True

            gpt = conCell.TL
            If (idx < 0 Or gpt.Z.Count <= idx) Then Return False
            b = Not gpt.HasError
            sv = CType(gpt.Z(idx), SingleParameter).Value
            If b And loValue <= sv Then Return True

            gpt = conCell.BR
            If (idx < 0 Or gpt.Z.Count <= idx) Then Return False
            b = Not gpt.HasError
            sv = CType(gpt.Z(idx), SingleParameter).Value
            If b And loValue <= sv Then Return True

            gpt = conCell.BL
            If (idx < 0 Or gpt.Z.Count <= idx) Then Return False
            b = Not gpt.HasError
            sv = CType(gpt.Z(idx), SingleParameter).Value
            If b And loValue <= sv Then Return True

            gpt = conCell.C
            If (idx < 0 Or gpt.Z.Count <= idx) Then Return False
            b = Not gpt.HasError
            sv = CType(gpt.Z(idx), SingleParameter).Value
            If b And loValue <= sv Then Return True
         Next
      Next
      Return False
   End Function

   ''' <summary>
   ''' Builds polygons for threshold loValue on value idx. Each cell appends its segment endpoints,
   ''' in pairs, to one shared list, and GetContours chains them while keeping Z values. hiValue,
   ''' units, level and biggerIsBetter only label the result.
   ''' </summary>
   Public Function BuildValueCurve(ByVal name As String, ByVal symbol As String, ByVal idx As Integer, ByVal loValue As Single, ByVal hiValue As Single, ByVal zTolerance As Single, ByVal units As UnitsDefinition.Units, ByVal level As Integer, ByVal biggerIsBetter As Boolean) As ContourPolygons
      Dim segPoints As New ArrayList

      Dim row As Integer = 0
      Dim col As Integer = 0
      Dim cellCnt As Integer = 0
      Dim numRows As Integer = mContourCells.GetUpperBound(0)
      Dim numCols As Integer = mContourCells.GetUpperBound(1)

      If Me.ContourForValue(idx, loValue) Then
         For row = 0 To numRows
            For col = 0 To numCols
               Dim cc As ContourCell = mContourCells(row, col)
               cellCnt += cc.BuildValueContour(idx, loValue, zTolerance)
               cc.AppendValueContour(segPoints)
            Next
         Next
      End If
      ' Runs even when the precheck fails, so an empty list still yields a labelled result with no
      ' polygons.
      BuildValueCurve = GetContours(segPoints, True)
      With BuildValueCurve
         .Name = name
         .Symbol = symbol
         .Index = idx
         .LoValue = loValue
         .HiValue = hiValue
         .Units = units
         .Level = level
         .BiggerIsBetter = biggerIsBetter
      End With
   End Function

   ''' <summary>
   ''' Works like BuildValueCurve, except each cell also appends its edge segments after its contour
   ''' segments, and points are copied without Z.
   ''' </summary>
   Public Function BuildValueContours(ByVal name As String, ByVal symbol As String, ByVal idx As Integer, ByVal loValue As Single, ByVal hiValue As Single, ByVal zTolerance As Single, ByVal units As UnitsDefinition.Units, ByVal level As Integer, ByVal biggerIsBetter As Boolean) As ContourPolygons
      Dim segPoints As New ArrayList

      Dim row As Integer = 0
      Dim col As Integer = 0
      Dim cellCnt As Integer = 0
      Dim edgeCnt As Integer = 0
      Dim numRows As Integer = mContourCells.GetUpperBound(0)
      Dim numCols As Integer = mContourCells.GetUpperBound(1)

      If Me.ContourForValue(idx, loValue) Then
         For row = 0 To numRows
            For col = 0 To numCols
               Dim cc As ContourCell = mContourCells(row, col)
               cellCnt += cc.BuildValueContour(idx, loValue, zTolerance)
               cc.AppendValueContour(segPoints)
               edgeCnt += cc.BuildValueEdges(idx, loValue, zTolerance)
               cc.AppendValueEdges(segPoints)
            Next
         Next
      End If
      BuildValueContours = GetContours(segPoints, False)
      With BuildValueContours
         .Name = name
         .Symbol = symbol
         .Index = idx
         .LoValue = loValue
         .HiValue = hiValue
         .Units = units
         .Level = level
         .BiggerIsBetter = biggerIsBetter
      End With
   End Function

   ''' <summary>
   ''' Uses the same precheck on idx and loValue, but the cells build error contours and edges
   ''' without the index or zTolerance.
   ''' </summary>
   Public Function BuildErrorContours(ByVal name As String, ByVal symbol As String, ByVal idx As Integer, ByVal loValue As Single, ByVal hiValue As Single, ByVal zTolerance As Single, ByVal units As UnitsDefinition.Units, ByVal level As Integer, ByVal biggerIsBetter As Boolean) As ContourPolygons
      Dim segPoints As New ArrayList

      Dim row As Integer = 0
      Dim col As Integer = 0
      Dim cellCnt As Integer = 0
      Dim edgeCnt As Integer = 0
      Dim numRows As Integer = mContourCells.GetUpperBound(0)
      Dim numCols As Integer = mContourCells.GetUpperBound(1)

      If Me.ContourForValue(idx, loValue) Then
         For row = 0 To numRows
            For col = 0 To numCols
               Dim cc As ContourCell = mContourCells(row, col)
               cellCnt += cc.BuildErrorContour
               cc.AppendErrorContour(segPoints)
               edgeCnt += cc.BuildErrorEdges
               cc.AppendErrorEdges(segPoints)
            Next
         Next
      End If
      BuildErrorContours = GetContours(segPoints, False)
      With BuildErrorContours
         .Name = name
         .Symbol = symbol
         .Index = idx
         .LoValue = loValue
         .HiValue = hiValue
         .Units = units
         .Level = level
         .BiggerIsBetter = biggerIsBetter
      End With
   End Function

   ''' <summary>
   ''' Chains segments into polygons. pointArray holds endpoints in pairs (entries 0 and 1, 2 and 3,
   ''' and so on) and is consumed in place. Each pass starts a chain from the first pair, then
   ''' repeatedly finds a remaining endpoint equal in X and Y to either chain end, removes it with
   ''' its partner, and extends that end by the partner. The chain ends when its two ends meet, when
   ''' no segment touches either end, or when fewer than two points remain. Segments A-B, B-C and
   ''' C-A give A, B, C, A.
   ''' </summary>
   Public Function GetContours(ByVal pointArray As ArrayList, ByVal includeZ As Boolean) As ContourPolygons
      Dim pgs As New ContourPolygons

      ' Fewer than four points means at most one segment is left, and that segment is not turned
      ' into a polygon.
      While 4 <= pointArray.Count
         Dim pg As ArrayList
         Dim p0 As ContourPoint = CType(pointArray(0), ContourPoint)  'first point should be TL
         pointArray.RemoveAt(0)
         Dim p1 As ContourPoint = CType(pointArray(0), ContourPoint)  'first point should be TR
         pointArray.RemoveAt(0)
         Dim pm As ContourPoint = Nothing  'end point followed by last point
         pg = New ArrayList
         pg.Add(New ContourPoint(p0, includeZ))
         pg.Add(New ContourPoint(p1, includeZ))
         While 2 <= pointArray.Count
            Dim idx As Integer
            For idx = 0 To pointArray.Count - 1
               pm = CType(pointArray(idx), ContourPoint)
               If p0.X.Value = pm.X.Value And p0.Y.Value = pm.Y.Value Then
                  pointArray.RemoveAt(idx)
                  ' Removing the match shifts later entries down. A match at an even index had its
                  ' partner at idx+1, which is now at idx. A match at an odd index has its partner
                  ' still at idx-1.
                  If (idx Mod 2 = 0) Then
                     pm = CType(pointArray(idx), ContourPoint)
                     pointArray.RemoveAt(idx)
                  Else
                     pm = CType(pointArray(idx - 1), ContourPoint)
                     pointArray.RemoveAt(idx - 1)
                  End If
                  'optimize poly by removing intermediate nodes
                  Dim c1 As ContourPoint = CType(pg(1), ContourPoint)
                  Dim c0 As ContourPoint = CType(pg(0), ContourPoint)
                  ' Drops the current head when it lies on a straight line between the point
                  ' behind it and the new point, comparing exact slopes. For example, (2,2), (1,1)
                  ' followed by (0,0) loses (1,1).
                  Dim s0 As Single = Me.LineSlope(c1, c0)
                  Dim sm As Single = Me.LineSlope(c0, pm)
                  If s0 = sm Then
                     pg.RemoveAt(0)
                  End If
                  'end optimized
                  pg.Insert(0, New ContourPoint(pm, includeZ))
                  p0 = pm
                  Exit For
               ElseIf p1.X.Value = pm.X.Value And p1.Y.Value = pm.Y.Value Then
                  pointArray.RemoveAt(idx)
                  If (idx Mod 2 = 0) Then
                     pm = CType(pointArray(idx), ContourPoint)
                     pointArray.RemoveAt(idx)
                  Else
                     pm = CType(pointArray(idx - 1), ContourPoint)
                     pointArray.RemoveAt(idx - 1)
                  End If
                  'optimize poly by removing intermediate nodes
                  Dim c1 As ContourPoint = CType(pg(pg.Count - 2), ContourPoint)
                  Dim c0 As ContourPoint = CType(pg(pg.Count - 1), ContourPoint)
                  Dim s0 As Single = Me.LineSlope(c1, c0)
                  Dim sm As Single = Me.LineSlope(c0, pm)
                  If s0 = sm Then
                     pg.RemoveAt(pg.Count - 1)
                  End If
                  'end optimized
                  pg.Add(New ContourPoint(pm, includeZ))
                  p1 = pm
                  Exit For
               End If
            Next
            ' pm equals neither end only when the search found no match, because a match always
            ' becomes p0 or p1. In that case the chain is closed by repeating its head at the
            ' tail.
            If Not (p0.X.Value = pm.X.Value And p0.Y.Value = pm.Y.Value) Then
               If Not (p1.X.Value = pm.X.Value And p1.Y.Value = pm.Y.Value) Then
                  pg.Add(New ContourPoint(p0, includeZ))
                  Exit While
               End If
            End If
            ' Ends that coincide mean the chain has closed into a ring.
            If p1.X.Value = p0.X.Value And p1.Y.Value = p0.Y.Value Then
               Exit While
            End If
         End While
         pgs.Polygons.Add(pg)
      End While
      GetContours = pgs
   End Function

   ''' <summary>
   ''' Returns dy/dx from point1 to point2 for the straightening in GetContours. A vertical step
   ''' yields positive or negative infinity, so two vertical steps in the same direction compare
   ''' equal. A zero-length step yields NaN, which never equals another slope.
   ''' </summary>
   Public Function LineSlope(ByVal point1 As ContourPoint, ByVal point2 As ContourPoint) As Single
      Dim x0 As Single = point1.X.Value
      Dim y0 As Single = point1.Y.Value
      Dim x1 As Single = point2.X.Value
      Dim y1 As Single = point2.Y.Value
      Dim ysm As Single = y1 - y0
      Dim xsm As Single = x1 - x0
      'Single - arithmetic shall not throw an overflow exception
      Try
         LineSlope = CSng(ysm / xsm)
      Catch ex As Exception
         If ysm < 0.0! Then
            LineSlope = CSng(Single.NegativeInfinity)
         ElseIf 0.0! < ysm Then
            LineSlope = CSng(Single.PositiveInfinity)
         Else
            LineSlope = 0.0!
         End If
      End Try
   End Function

End Class
