' Describes a field section: the base geometry of length, width, slope and maximum depth, plus two
' optional sets of tables, keyed by time and distance, that vary the ground elevation and the
' cross-section depth along the field. Each query by distance and time finds the table for that
' time, locates the rows that bound the distance, and then either interpolates a column or passes
' those rows to a location-specific overload that a derived shape implements. When no table
' applies, the query falls back to a uniform plane sloping at S0, or to the derived shape's
' uniform cross-section. Elevation tables are created on demand by GetElevationTable and filled by
' AddElevation. Cross-section tables come from AddCrossSectionTable, and the two Clear methods
' dispose a data set and set it to Nothing, which restores the defaults. The validation functions
' check the scalar properties and the table layouts, and report failures through SrfrAPI's error
' message and error code.
Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' This contains the basic elements of a field section (length, width, slope, elevation) plus furrow (or border)
''' cross-section equations that set the flow depth as a function of cross-sectional area.
''' </summary>
<Serializable()> _
Public MustInherit Class CrossSection

    'CrossSection constants
    Public Const sCrossSection As String = "CrossSection"

    'Base class for furrow and border cross-sections.
    Public Enum UpstreamConditions
        ''' <summary>
        ''' The explicit -1 numbers the members LowLimit -1, NoDrainback 0, DrainbackAfterCutoff 1
        ''' and HighLimit 2, so the two real conditions fall strictly between the limit members.
        ''' </summary>
        LowLimit = -1
        NoDrainback
        DrainbackAfterCutoff
        HighLimit
    End Enum
    ''' <summary>
    ''' Matches the initial value of mUpstreamBoundary below.
    ''' </summary>
    Public Const DefaultUpstreamCondition As UpstreamConditions = UpstreamConditions.NoDrainback

    ''' <summary>
    ''' Numbered the same way as UpstreamConditions: LowLimit -1, OpenEnd 0, BlockedEnd 1, HighLimit
    ''' 2.
    ''' </summary>
    Public Enum DownstreamConditions
        LowLimit = -1
        OpenEnd
        BlockedEnd
        HighLimit
    End Enum
    ''' <summary>
    ''' Matches the initial value of mDownstreamBoundary below.
    ''' </summary>
    Public Const DefaultDownstreamCondition As DownstreamConditions = DownstreamConditions.OpenEnd

    Protected mUpstreamBoundary As UpstreamConditions = UpstreamConditions.NoDrainback
    Protected mDownstreamBoundary As DownstreamConditions = DownstreamConditions.OpenEnd
    ''' <summary>
    ''' These plane defaults are used whenever no elevation table applies. Slope 0.005 over length
    ''' 100 gives an upstream elevation of 0.5 and a downstream elevation of 0, and the same pair
    ''' seeds the default elevation rows.
    ''' </summary>
    Protected mS0 As Double = 0.005
    Protected mLength As Double = 100.0
    ''' <summary>
    ''' Backs both BorderWidth and the overridable Width, and Area multiplies Width by the length.
    ''' </summary>
    Protected mBorderWidth As Double = 50.0
    ''' <summary>
    ''' Depth returns this value when no cross-section rows bound the requested distance.
    ''' </summary>
    Protected mMaxDepth As Double = 0.3  'm
    Protected mFurrowsPerSet As Double = 50.0
    Protected mFurrowSpacing As Double = 1.0
    ''' <summary>
    ''' Stored in the ExtendedProperties of each new table column and passed to
    ''' VaryByLoc.Interpolate. Changing it later leaves the tags already stored on existing columns
    ''' unchanged.
    ''' </summary>
    Protected mDistInterpolation As VaryByLoc.Interpolation = VaryByLoc.Interpolation.Linear

    ''' <summary>
    ''' Both sets stay Nothing until the first table is added. Every lookup tests for Nothing and
    ''' falls back to the plane or uniform values, so Nothing means no variation along the field.
    ''' </summary>
    Private mElevationDataSet As VaryByLocTime = Nothing
    Private mCrossSectionDataSet As VaryByLocTime = Nothing
    ''' <summary>
    ''' The overloads that take only Y, or nothing, describe one uniform cross-section. The
    ''' overloads that also take dist, uRow and dRow let the derived shape work from the two
    ''' cross-section rows that bound dist. The wrappers later in this class choose between the two
    ''' kinds.
    ''' </summary>
    Public MustOverride Function Exponent() As Double
    Protected Friend MustOverride Function Exponent(ByVal dist As Double, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
    ''' <summary>
    ''' Inverts the cross-section, giving the flow depth that holds cross-sectional area AY.
    ''' </summary>
    Public MustOverride Function FlowDepth(ByVal AY As Double) As Double
    Protected Friend MustOverride Function FlowDepth(ByVal AY As Double, _
                                                     ByVal dist As Double, _
                                                     ByVal uRow As DataRow, _
                                                     ByVal dRow As DataRow) As Double
    ''' <summary>
    ''' Returns width, area, wetted perimeter, the derivatives of each with respect to depth Y,
    ''' hydraulic radius and PF together through ByRef arguments. This lets a caller get all of them
    ''' from one call.
    ''' </summary>
    Public MustOverride Sub FlowProperties(ByVal Y As Double, _
                                           ByVal FS As Double, _
                                           ByRef B As Double, _
                                           ByRef dBdY As Double, _
                                           ByRef AY As Double, _
                                           ByRef dAYdY As Double, _
                                           ByRef WP As Double, _
                                           ByRef dWPdY As Double, _
                                           ByRef RH As Double, _
                                           ByRef PF As Double)
    ''' <summary>
    ''' The same set of values, computed from the cross-section rows that bound dist.
    ''' </summary>
    Protected Friend MustOverride Sub FlowProperties(ByVal Y As Double, _
                                                     ByVal FS As Double, _
                                                     ByVal dist As Double, _
                                                     ByVal uRow As DataRow, _
                                                     ByVal dRow As DataRow, _
                                                     ByRef B As Double, _
                                                     ByRef dBdY As Double, _
                                                     ByRef AY As Double, _
                                                     ByRef dAYdY As Double, _
                                                     ByRef WP As Double, _
                                                     ByRef dWPdY As Double, _
                                                     ByRef RH As Double, _
                                                     ByRef PF As Double)
    ''' <summary>
    ''' Each Y-only function below has a location overload taking the bounding rows, and the
    ''' time-based wrappers further down dispatch to one or the other.
    ''' </summary>
    Public MustOverride Function FlowWidth(ByVal Y As Double) As Double
    Protected Friend MustOverride Function FlowWidth(ByVal Y As Double, _
                                                     ByVal dist As Double, _
                                                     ByVal uRow As DataRow, _
                                                     ByVal dRow As DataRow) As Double
    Public MustOverride Function FlowWidthDY(ByVal Y As Double) As Double
    Protected Friend MustOverride Function FlowWidthDY(ByVal Y As Double, _
                                                       ByVal dist As Double, _
                                                       ByVal uRow As DataRow, _
                                                       ByVal dRow As DataRow) As Double
    Public MustOverride Function FlowArea(ByVal Y As Double) As Double
    Protected Friend MustOverride Function FlowArea(ByVal Y As Double, _
                                                    ByVal dist As Double, _
                                                    ByVal uRow As DataRow, _
                                                    ByVal dRow As DataRow) As Double
    Public MustOverride Function FlowAreaDY(ByVal Y As Double) As Double
    Protected Friend MustOverride Function FlowAreaDY(ByVal Y As Double, _
                                                      ByVal dist As Double, _
                                                      ByVal uRow As DataRow, _
                                                      ByVal dRow As DataRow) As Double
    Public MustOverride Function WettedPerimeter(ByVal Y As Double) As Double
    Protected Friend MustOverride Function WettedPerimeter(ByVal Y As Double, _
                                                           ByVal dist As Double, _
                                                           ByVal uRow As DataRow, _
                                                           ByVal dRow As DataRow) As Double
    Public MustOverride Function WettedPerimeterDY(ByVal Y As Double) As Double
    Protected Friend MustOverride Function WettedPerimeterDY(ByVal Y As Double, _
                                                             ByVal dist As Double, _
                                                             ByVal uRow As DataRow, _
                                                             ByVal dRow As DataRow) As Double
    Public MustOverride Function HydraulicRadius(ByVal Y As Double) As Double
    Protected Friend MustOverride Function HydraulicRadius(ByVal Y As Double, _
                                                           ByVal dist As Double, _
                                                           ByVal uRow As DataRow, _
                                                           ByVal dRow As DataRow) As Double
    Public MustOverride Function PressureForce(ByVal Y As Double) As Double
    Protected Friend MustOverride Function PressureForce(ByVal Y As Double, _
                                                         ByVal dist As Double, _
                                                         ByVal uRow As DataRow, _
                                                         ByVal dRow As DataRow) As Double

    'Standard cross-section functions
    Public Property UpstreamBoundary() As UpstreamConditions
        Get
            Return mUpstreamBoundary
        End Get
        Set(ByVal value As UpstreamConditions)
            mUpstreamBoundary = value
        End Set
    End Property

    Public Property DownstreamBoundary() As DownstreamConditions
        Get
            Return mDownstreamBoundary
        End Get
        Set(ByVal value As DownstreamConditions)
            mDownstreamBoundary = value
        End Set
    End Property

    Public Property S0() As Double
        Get
            Return mS0
        End Get
        Set(ByVal value As Double)
            mS0 = value
        End Set
    End Property

    Public Property Length() As Double
        Get
            Return mLength
        End Get
        Set(ByVal Value As Double)
            mLength = Value
        End Set
    End Property

    Public Property BorderWidth() As Double
        Get
            Return mBorderWidth
        End Get
        Set(ByVal Value As Double)
            mBorderWidth = Value
        End Set
    End Property

    Public Overridable ReadOnly Property Width() As Double
        Get
            Return mBorderWidth
        End Get
    End Property

    Public ReadOnly Property Area() As Double
        Get
            Return mLength * Width
        End Get
    End Property

    Public Property MaxDepth() As Double
        Get
            Return mMaxDepth
        End Get
        Set(ByVal Value As Double)
            mMaxDepth = Value
        End Set
    End Property

    Public Property FurrowsPerSet() As Double
        Get
            Return mFurrowsPerSet
        End Get
        Set(ByVal Value As Double)
            mFurrowsPerSet = Value
        End Set
    End Property

    Public Property FurrowSpacing() As Double
        Get
            Return mFurrowSpacing
        End Get
        Set(ByVal Value As Double)
            mFurrowSpacing = Value
        End Set
    End Property

    Public Property DistInterpolationMethod() As VaryByLoc.Interpolation
        Get
            Return mDistInterpolation
        End Get
        Set(ByVal Value As VaryByLoc.Interpolation)
            mDistInterpolation = Value
        End Set
    End Property

    Protected Friend ReadOnly Property ElevationDataSet() As VaryByLocTime
        Get
            Return mElevationDataSet
        End Get
    End Property

    Protected Friend ReadOnly Property CrossSectionDataSet() As VaryByLocTime
        Get
            Return mCrossSectionDataSet
        End Get
    End Property

    ''' <summary>
    ''' Passes the same bounding rows to Slope, Elevation and Depth. When the rows are not Nothing
    ''' they must therefore carry column 0 distances and both the "Elevation (m)" and "Depth (mm)"
    ''' columns.
    ''' </summary>
    Protected Friend Sub Properties(ByVal dist As Double, ByVal uRow As DataRow, ByVal dRow As DataRow, _
                                   ByRef S0 As Double, ByRef Z0 As Double, ByRef Z0SS As Double)
        'Local declarations
        Dim Y0 As Double

        S0 = Slope(dist, uRow, dRow)
        Z0 = Elevation(dist, uRow, dRow)
        Y0 = Depth(dist, uRow, dRow)
        ' Adds the depth read from the "Depth (mm)" column to the ground elevation.
        Z0SS = Z0 + Y0
    End Sub

    ''' <summary>
    ''' Empties the tables and rows, disposes the set and sets it to Nothing. Later elevation
    ''' queries then use the plane values, and the next GetElevationTable builds a new set.
    ''' </summary>
    Public Sub ClearElevations()
        If Not mElevationDataSet Is Nothing Then
            mElevationDataSet.Tables.Clear()
            mElevationDataSet.Clear()
            mElevationDataSet.Dispose()
            mElevationDataSet = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Appends one row to the by-distance table for this time, creating the table if needed. Fill
    ''' is False so no default rows come before the caller's rows. Rows keep their call order, and
    ''' ValidateElevationVariations rejects distances that do not strictly increase.
    ''' </summary>
    Public Sub AddElevation(ByVal dist As Double, ByVal time As Double, ByVal elevation As Double)
        'Local declarations
        Dim eTable As VaryByLoc
        Dim eRow As DataRow

        ' Time is passed ByRef, so a negative value is clamped to 0 in this method's copy as well.
        eTable = GetElevationTable(VaryByLoc.LocTypes.ByDist, time, False)
        If Not eTable Is Nothing Then
            eRow = eTable.NewRow()
            ' Column 0 is the location column that the VaryByLoc constructor creates for the given
            ' type.
            eRow(0) = dist
            eRow("Elevation (m)") = elevation
            eTable.Rows.Add(eRow)
        End If
    End Sub

    ''' <summary>
    ''' The by-location form: X goes in column 0 and Y in column 1 of a ByLoc table.
    ''' </summary>
    Friend Sub AddElevation(ByVal X As Double, ByVal Y As Double, _
                            ByVal time As Double, ByVal elevation As Double)
        'Local declarations
        Dim eTable As VaryByLoc
        Dim eRow As DataRow

        eTable = GetElevationTable(VaryByLoc.LocTypes.ByLoc, time, False)
        If Not eTable Is Nothing Then
            eRow = eTable.NewRow()
            eRow(0) = X
            eRow(1) = Y
            eRow("Elevation (m)") = elevation
            eTable.Rows.Add(eRow)
        End If
    End Sub

    ''' <summary>
    ''' Returns the elevation table for a time, creating the data set and the table on first use. An
    ''' existing table for that time is returned as it is, without checking that its type matches
    ''' the type argument.
    ''' </summary>
    Friend Function GetElevationTable(ByVal type As VaryByLoc.LocTypes, _
                                      ByRef time As Double, _
                                      Optional ByVal fill As Boolean = True) As VaryByLoc
        'Local declarations
        Dim eTable As VaryByLoc
        Dim eCol As DataColumn
        Dim eRow As DataRow
        Dim index As Integer

        ' Clamps negative times to 0. Because time is ByRef, the caller's variable also receives
        ' the clamped value.
        time = Math.Max(time, 0)
        If mElevationDataSet Is Nothing Then
            mElevationDataSet = New VaryByLocTime
            mElevationDataSet.DataSetName = "Elevation Table"
        End If

        eTable = mElevationDataSet.GetVaryByLoc(time)
        eCol = Nothing
        eRow = Nothing
        If eTable Is Nothing Then
            eTable = New VaryByLoc(type)
            ' For example, time 30 gives the name "Time 30 sec".
            eTable.TableName = "Time " + time.ToString + " sec"
            ' The table gets an "Elevation (m)" column tagged with the interpolation method in
            ' force when the table is created.
            eCol = eTable.Columns.Add("Elevation (m)", GetType(Double))
            eCol.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            index = mElevationDataSet.AddVaryByLoc(eTable, time)
        End If

        ' Seeds only a table that has no rows. With length 100 and S0 0.005 the default rows are
        ' (0, 0.5) and (100, 0), which reproduce the plane section.
        If fill AndAlso 0 = eTable.Rows.Count Then
            'Add the most likely default values. Values by dist just matches the slope. Values by loc
            'just has side slopes equal to upstream/downstream slopes and no side slopes.
            If type = VaryByLoc.LocTypes.ByDist Then
                eRow = eTable.NewRow()
                eRow(0) = 0.0
                eRow("Elevation (m)") = mLength * mS0
                eTable.Rows.Add(eRow)
                eRow = eTable.NewRow()
                eRow(0) = mLength
                eRow("Elevation (m)") = 0.0
                eTable.Rows.Add(eRow)
            Else
                ' In a ByLoc table both seed rows sit at Y = 0, with X running from 0 to the
                ' length.
                eRow = eTable.NewRow()
                eRow(0) = 0.0
                eRow(1) = 0.0
                eRow("Elevation (m)") = mLength * mS0
                eTable.Rows.Add(eRow)
                eRow = eTable.NewRow()
                eRow(0) = mLength
                eRow(1) = 0.0
                eRow("Elevation (m)") = 0.0
                eTable.Rows.Add(eRow)
            End If
        End If

        Return eTable
    End Function

    ''' <summary>
    ''' Builds a new table that is never added to the data set, holding the same two default rows as
    ''' GetElevationTable. ElevationColumnNamesTypes uses it to report the column layout when no
    ''' elevation table exists.
    ''' </summary>
    Friend Function DefaultElevationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        'Local declarations
        Dim eTable As VaryByLoc
        Dim eCol As DataColumn
        Dim eRow As DataRow

        eTable = Nothing
        eCol = Nothing
        eRow = Nothing

        eTable = New VaryByLoc(type)
        eTable.TableName = "Time 0 sec"
        eCol = eTable.Columns.Add("Elevation (m)", GetType(Double))
        eCol.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        If type = VaryByLoc.LocTypes.ByDist Then
            'Add the most likely default values. Values by dist just matches the slope. Values by loc
            'just has side slopes equal to upstream/downstream slopes and no side slopes.
            eRow = eTable.NewRow()
            eRow(0) = 0.0
            eRow("Elevation (m)") = mLength * mS0
            eTable.Rows.Add(eRow)
            eRow = eTable.NewRow()
            eRow(0) = mLength
            eRow("Elevation (m)") = 0.0
            eTable.Rows.Add(eRow)
        Else
            'Add the most likely default values. Values by dist just matches the slope. Values by loc
            'just has side slopes equal to upstream/downstream slopes and no side slopes.
            eRow = eTable.NewRow()
            eRow(0) = 0.0
            eRow(1) = 0.0
            eRow("Elevation (m)") = mLength * mS0
            eTable.Rows.Add(eRow)
            eRow = eTable.NewRow()
            eRow(0) = mLength
            eRow(1) = 0.0
            eRow("Elevation (m)") = 0.0
            eTable.Rows.Add(eRow)
        End If

        Return eTable
    End Function

    ''' <summary>
    ''' Returns the times of the elevation tables, or a one-item list holding 0.0 when there is no
    ''' data set or its Times is Nothing.
    ''' </summary>
    Friend Function ElevationTimes() As Collections.ObjectModel.ReadOnlyCollection(Of Double)
        'Local declarations
        Dim lTimes As Collections.ObjectModel.ReadOnlyCollection(Of Double)
        Dim tList As Collections.Generic.List(Of Double)

        lTimes = Nothing
        If Not mElevationDataSet Is Nothing Then
            lTimes = mElevationDataSet.Times
        End If
        If lTimes Is Nothing Then
            tList = New Collections.Generic.List(Of Double)
            tList.Add(0.0)
            lTimes = tList.AsReadOnly
        End If

        Return lTimes
    End Function

    ''' <summary>
    ''' Reads distances from the first table only. It uses that table only if its runtime type is
    ''' exactly VaryByLoc, because the GetType test fails for a subclass.
    ''' </summary>
    Friend Function ElevationDists() As Collections.ObjectModel.ReadOnlyCollection(Of Double)
        'Local declarations
        Dim lTable As VaryByLoc
        Dim lDists As Collections.ObjectModel.ReadOnlyCollection(Of Double)
        Dim dList As Collections.Generic.List(Of Double)

        lDists = Nothing
        If Not mElevationDataSet Is Nothing AndAlso _
            0 < mElevationDataSet.Tables.Count AndAlso _
            mElevationDataSet.Tables(0).GetType Is GetType(VaryByLoc) Then
            lTable = DirectCast(mElevationDataSet.Tables(0), VaryByLoc)
            lDists = lTable.Dists()
        End If
        ' With no usable table the defaults are 0 and the length, the two ends of the plane
        ' section.
        If lDists Is Nothing Then
            dList = New Generic.List(Of Double)
            dList.Add(0.0)
            dList.Add(mLength)
            lDists = dList.AsReadOnly
        End If

        Return lDists
    End Function

    ''' <summary>
    ''' Returns Nothing when no elevation data set exists. Otherwise the result is whatever
    ''' RowAtLocTime returns.
    ''' </summary>
    Friend Function ElevationRowAtDistTime(ByVal dist As Double, _
                                           ByVal time As Double) As DataRow
        'Local declarations
        Dim cRow As DataRow

        cRow = Nothing
        If Not mElevationDataSet Is Nothing Then
            cRow = mElevationDataSet.RowAtLocTime(dist, time)
        End If
        Return cRow
    End Function

    ''' <summary>
    ''' Returns a flat list that alternates column name and column type, in the form name0, type0,
    ''' name1, type1 and so on. It describes the first elevation table, or the default by-distance
    ''' table when there is none.
    ''' </summary>
    Friend Function ElevationColumnNamesTypes() As ArrayList
        Dim eTable As VaryByLoc
        Dim eNamesTypes As ArrayList
        Dim eCol As DataColumn

        eTable = Nothing
        If Not mElevationDataSet Is Nothing AndAlso 0 < mElevationDataSet.Tables.Count Then
            eTable = DirectCast(mElevationDataSet.Tables(0), VaryByLoc)
        End If
        If eTable Is Nothing Then
            eTable = DefaultElevationVariations(VaryByLoc.LocTypes.ByDist)
        End If

        eNamesTypes = New ArrayList
        For Each eCol In eTable.Columns
            eNamesTypes.Add(eCol.ColumnName)
            eNamesTypes.Add(eCol.DataType)
        Next

        Return eNamesTypes
    End Function

    ''' <summary>
    ''' Interpolates only when the table for this time has at least two rows. A missing table, or
    ''' one with a single row, falls through to the plane formula.
    ''' </summary>
    Public Function Elevation(ByVal dist As Double, _
                              Optional ByVal time As Double = 0.0) As Double
        'Local declarations
        Dim eTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        'Check to see if there is an elevation table at this time.
        If Not mElevationDataSet Is Nothing Then
            eTable = mElevationDataSet.VaryByLocAtTime(time)
            If Not eTable Is Nothing AndAlso 1 < eTable.Rows.Count Then
                'Find the bounding rows and interpolate elevation
                uRow = Nothing
                dRow = Nothing
                eTable.BoundingRows(dist, uRow, dRow)
                Return Elevation(dist, uRow, dRow)
            End If
        End If

        'Otherwise assume this is a plane section
        If dist <= 0 Then
            Return mLength * mS0
        ElseIf dist <= mLength Then
            Dim pos As Double = (Length - dist) / Length
            Return pos * mLength * mS0
        End If
        Return 0.0
    End Function

    ''' <summary>
    ''' Interpolates "Elevation (m)" only when both rows exist. Otherwise it falls back to the
    ''' public overload at time 0.
    ''' </summary>
    Protected Friend Function Elevation(ByVal dist As Double, _
                              ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        If Not uRow Is Nothing And Not dRow Is Nothing Then
            Return VaryByLoc.Interpolate(dist, _
                                         "Elevation (m)", _
                                         mDistInterpolation, _
                                         uRow, dRow)
        End If
        Return Elevation(dist, 0.0)
    End Function

    ''' <summary>
    ''' Scans every row of the table for this time. If there is no data set the result is 0. If the
    ''' data set has no table at this time, or the table is empty, the Double.MaxValue start value
    ''' is left unchanged and is then replaced by 0.
    ''' </summary>
    Public Function MinElevation(Optional ByVal time As Double = 0.0) As Double
        'Local declarations
        Dim MinElev As Double, Elev As Double
        Dim eRow As DataRow
        Dim eTable As VaryByLoc

        'Check to see if there is an elevation table at this time.
        MinElev = Double.MaxValue
        If Not mElevationDataSet Is Nothing Then
            eTable = mElevationDataSet.VaryByLocAtTime(time)
            If Not eTable Is Nothing Then
                For Each eRow In eTable.Rows
                    Elev = CDbl(eRow("Elevation (m)"))
                    If MinElev > Elev Then MinElev = Elev
                Next
            End If
        Else
            MinElev = 0.0
        End If
        If MinElev = Double.MaxValue Then MinElev = 0.0
        Return MinElev
    End Function

    ''' <summary>
    ''' Mirrors MinElevation, but the fallback is S0 × Length, the upstream plane elevation, which
    ''' is 0.5 with the default values.
    ''' </summary>
    Public Function MaxElevation(Optional ByVal time As Double = 0.0) As Double
        'Local declarations
        Dim MaxElev As Double, Elev As Double
        Dim eRow As DataRow
        Dim eTable As VaryByLoc

        'Check to see if there is an elevation table at this time.
        MaxElev = Double.MinValue
        If Not mElevationDataSet Is Nothing Then
            eTable = mElevationDataSet.VaryByLocAtTime(time)
            If Not eTable Is Nothing Then
                For Each eRow In eTable.Rows
                    Elev = CDbl(eRow("Elevation (m)"))
                    If MaxElev < Elev Then MaxElev = Elev
                Next
            End If
        Else
            MaxElev = mS0 * mLength
        End If
        If MaxElev = Double.MinValue Then MaxElev = mS0 * mLength
        Return MaxElev
    End Function

    ''' <summary>
    ''' The result is positive when the ground falls downstream. The bounding rows are used only
    ''' when the table for this time has two or more rows; otherwise the result is mS0.
    ''' </summary>
    Public Function Slope(ByVal dist As Double, _
                          Optional ByVal time As Double = 0.0) As Double
        'Local declarations
        Dim eTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        'Check to see if there is an elevation table at this time.
        If Not mElevationDataSet Is Nothing Then
            eTable = mElevationDataSet.VaryByLocAtTime(time)
            If Not eTable Is Nothing AndAlso 1 < eTable.Rows.Count Then
                'Find the bounding rows and calculate slope
                uRow = Nothing
                dRow = Nothing
                eTable.BoundingRows(dist, uRow, dRow)
                Return Slope(dist, uRow, dRow)
            End If
        End If

        Return mS0
    End Function

    ''' <summary>
    ''' Always checks the time-0 table. Each consecutive pair of rows gives drop over run, and the
    ''' first segment whose result is zero or negative returns True. For example, rows (0, 0.5),
    ''' (50, 0.5) give a segment slope of 0, so the result is True. Rows (0, 0.5), (50, 0.3), (100,
    ''' 0) give 0.004 and 0.006, so the result is False.
    ''' </summary>
    Protected Friend Function ContainsZeroOrNegativeSlope() As Boolean
        'Local declarations
        Dim eTable As VaryByLoc
        Dim cCnt As Integer
        Dim lastRow As DataRow
        Dim eRow As DataRow
        Dim dist0 As Double
        Dim dist As Double
        Dim elev0 As Double
        Dim elev As Double
        Dim slope As Double
        Dim index As Integer

        'Check to see if there is an elevation table at this time.
        If Not mElevationDataSet Is Nothing Then
            eTable = mElevationDataSet.VaryByLocAtTime(0.0)
            If Not eTable Is Nothing Then
                cCnt = eTable.Rows.Count
                If 1 < cCnt Then
                    lastRow = eTable.Rows(0)
                    eRow = Nothing

                    'Verify each piece of slope
                    For index = 1 To cCnt - 1
                        eRow = eTable.Rows(index)
                        dist0 = CDbl(lastRow(0))
                        dist = CDbl(eRow(0))
                        elev0 = CDbl(lastRow("Elevation (m)"))
                        elev = CDbl(eRow("Elevation (m)"))
                        ' The drop from the earlier row to the later row divided by the distance
                        ' between them, so ground falling downstream gives a positive value.
                        slope = (elev0 - elev) / (dist - dist0)

                        If 0 >= slope Then
                            Return True
                        Else
                            lastRow = eRow
                        End If
                    Next

                    Return False
                End If
            End If
        End If

        'Otherwise assume this is a plane section
        If mS0 <= 0.0 Then Return True

        Return False
    End Function

    Protected Friend Function Slope(ByVal dist As Double, _
                                    ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        ' Past the last row both rows are that row, so the plane slope is used there.
        If Not uRow Is Nothing And Not dRow Is Nothing AndAlso uRow IsNot dRow Then
            Dim uDist As Double = CDbl(uRow(0))
            Dim dDist As Double = CDbl(dRow(0))
            Dim uElev As Double = CDbl(uRow("Elevation (m)"))
            Dim dElev As Double = CDbl(dRow("Elevation (m)"))
            Return (uElev - dElev) / (dDist - uDist)
        End If
        Return mS0
    End Function

    ''' <summary>
    ''' Uses only the first and last rows, so intermediate rows do not affect the result. For
    ''' example, (0, 0.5), (50, 0.1), (100, 0) give 0.5 / 100 = 0.005.
    ''' </summary>
    Protected Friend Function AverageSlope(Optional ByVal time As Double = 0.0) As Double
        'Local declarations
        Dim eTable As VaryByLoc
        Dim uRow As DataRow
        Dim uDist As Double, uElev As Double
        Dim dRow As DataRow
        Dim dDist As Double, dElev As Double

        ' Assigning to the function name sets the fallback that the final Return gives back. That
        ' value is S0 when there is no table, fewer than two rows, or the first distance is not
        ' less than the last.
        AverageSlope = S0
        Try
            'If there is no elevation table return S0
            If Not mElevationDataSet Is Nothing Then
                eTable = mElevationDataSet.VaryByLocAtTime(time)
                If Not eTable Is Nothing AndAlso 1 < eTable.Rows.Count Then
                    'Find the two end rows and calculate their slope
                    uRow = eTable.Rows(0)
                    uDist = CDbl(uRow(0))
                    uElev = CDbl(uRow("Elevation (m)"))
                    dRow = eTable.Rows(eTable.Rows.Count - 1)
                    dDist = CDbl(dRow(0))
                    dElev = CDbl(dRow("Elevation (m)"))

                    If uDist < dDist Then
                        Return (uElev - dElev) / (dDist - uDist)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as a missing column or a value that cannot be converted, is
            ' rethrown wrapped with the method name.
            Throw New Exception("CrossSection:AverageSlope()", ex)
        End Try
        Return AverageSlope
    End Function

    ''' <summary>
    ''' Unlike GetElevationTable, this always creates a new table with a "Depth (mm)" column instead
    ''' of looking up an existing one for the time. Time is ByRef, so a negative value is clamped to
    ''' 0 for the caller as well.
    ''' </summary>
    Public Overridable Function AddCrossSectionTable(ByVal type As VaryByLoc.LocTypes, _
                                                     ByRef time As Double) As VaryByLoc
        'Local declarations
        Dim eTable As VaryByLoc
        Dim eCol As DataColumn
        Dim index As Integer

        '[Reach Specific] Create code to add a cross section table to a location in the cross section.

        If time < 0 Then time = 0.0
        eTable = Nothing
        eCol = Nothing
        Try
            If mCrossSectionDataSet Is Nothing Then
                mCrossSectionDataSet = New VaryByLocTime
                mCrossSectionDataSet.DataSetName = "Cross Section Table"
            End If

            eTable = New VaryByLoc(type)
            eTable.TableName = "Time " + time.ToString + " sec"
            eCol = eTable.Columns.Add("Depth (mm)", GetType(Double))
            eCol.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            index = mCrossSectionDataSet.AddVaryByLoc(eTable, time)

            'If the table was not added clear eTable
            If index <= 0 Then
                eTable.Clear()
                eTable = Nothing
            End If
        Catch ex As Exception
            Throw New Exception("CrossSection:AddCrossSectionTable()", ex)
        End Try

        Return eTable
    End Function

    ''' <summary>
    ''' Returns a table with the "Depth (mm)" column but no rows, and it is never added to the data
    ''' set.
    ''' </summary>
    Protected Friend Overridable Function DefaultCrossSectionVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        'Local declarations
        Dim eTable As VaryByLoc
        Dim eCol As DataColumn

        'This function is virtual and can be overridden for furrows that have freeboard such as Orifice
        eTable = Nothing
        eCol = Nothing
        eTable = New VaryByLoc(type)
        eTable.TableName = "Time 0 sec"
        eCol = eTable.Columns.Add("Depth (mm)", GetType(Double))
        eCol.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        Return eTable
    End Function

    ''' <summary>
    ''' Sets the data set to Nothing after disposing it. After that, Depth returns MaxDepth and the
    ''' flow wrappers use the uniform shape.
    ''' </summary>
    Public Sub ClearCrossSectionTables()
        If Not mCrossSectionDataSet Is Nothing Then
            mCrossSectionDataSet.Clear()
            mCrossSectionDataSet.Tables.Clear()
            mCrossSectionDataSet.Dispose()
            mCrossSectionDataSet = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns a one-item list holding 0.0 when there is no cross-section data set or its Times is
    ''' Nothing.
    ''' </summary>
    Friend Function CrossSectionTimes() As Collections.ObjectModel.ReadOnlyCollection(Of Double)
        'Local declarations
        Dim lTimes As Collections.ObjectModel.ReadOnlyCollection(Of Double)
        Dim tList As Collections.Generic.List(Of Double)

        lTimes = Nothing
        If Not mCrossSectionDataSet Is Nothing Then
            lTimes = mCrossSectionDataSet.Times
        End If
        If lTimes Is Nothing Then
            tList = New Collections.Generic.List(Of Double)
            tList.Add(0.0)
            lTimes = tList.AsReadOnly
        End If

        Return lTimes
    End Function

    ''' <summary>
    ''' Like ElevationDists, this reads only the first table and only when its runtime type is
    ''' exactly VaryByLoc. The default here is just 0, not 0 and the length.
    ''' </summary>
    Friend Function CrossSectionDists() As Collections.ObjectModel.ReadOnlyCollection(Of Double)
        'Local declarations
        Dim lTable As VaryByLoc
        Dim lDists As Collections.ObjectModel.ReadOnlyCollection(Of Double)
        Dim dList As Collections.Generic.List(Of Double)

        lDists = Nothing
        If Not mCrossSectionDataSet Is Nothing AndAlso _
            0 < mCrossSectionDataSet.Tables.Count AndAlso _
            mCrossSectionDataSet.Tables(0).GetType Is GetType(VaryByLoc) Then
            lTable = DirectCast(mCrossSectionDataSet.Tables(0), VaryByLoc)
            lDists = lTable.Dists()
        End If
        If lDists Is Nothing Then
            dList = New Generic.List(Of Double)
            dList.Add(0.0)
            lDists = dList.AsReadOnly
        End If

        Return lDists
    End Function

    ''' <summary>
    ''' With no data set, a new empty default table is built on every call and asked for the row at
    ''' dist.
    ''' </summary>
    Friend Function CrossSectionRowAtDistTime(ByVal dist As Double, _
                                              ByVal time As Double) As DataRow
        'Local declarations
        Dim dTable As VaryByLoc
        Dim cRow As DataRow

        cRow = Nothing
        If mCrossSectionDataSet Is Nothing Then
            dTable = DefaultCrossSectionVariations(VaryByLoc.LocTypes.ByDist)
            cRow = dTable.RowAtLoc(dist)
        Else
            cRow = mCrossSectionDataSet.RowAtLocTime(dist, time)
        End If

        Return cRow
    End Function

    ''' <summary>
    ''' Returns alternating column names and types from the first cross-section table, or from the
    ''' default table when there is none.
    ''' </summary>
    Friend Function CrossSectionColumnNamesTypes() As ArrayList
        Dim cTable As VaryByLoc
        Dim cNamesTypes As ArrayList
        Dim cCol As DataColumn

        cTable = Nothing
        If Not mCrossSectionDataSet Is Nothing AndAlso 0 < mCrossSectionDataSet.Tables.Count Then
            cTable = DirectCast(mCrossSectionDataSet.Tables(0), VaryByLoc)
        End If
        If cTable Is Nothing Then
            cTable = DefaultCrossSectionVariations(VaryByLoc.LocTypes.ByDist)
        End If

        cNamesTypes = New ArrayList
        For Each cCol In cTable.Columns
            cNamesTypes.Add(cCol.ColumnName)
            cNamesTypes.Add(cCol.DataType)
        Next
        Return cNamesTypes
    End Function

    ''' <summary>
    ''' Starts from MaxDepth and replaces it only when the table for this time yields two bounding
    ''' rows that are not Nothing. The interpolated value is returned as it is stored in the "Depth
    ''' (mm)" column.
    ''' </summary>
    Public Function Depth(ByVal dist As Double, _
                          Optional ByVal time As Double = 0.0) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        Depth = MaxDepth
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate depth
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                If Not uRow Is Nothing And Not dRow Is Nothing Then Depth = Depth(dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' When either row is missing this falls back to the public overload at time 0, which in turn
    ''' may return MaxDepth.
    ''' </summary>
    Protected Friend Function Depth(ByVal dist As Double, _
                          ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        If Not uRow Is Nothing And Not dRow Is Nothing Then
            Return VaryByLoc.Interpolate(dist, _
                                         "Depth (mm)", _
                                         mDistInterpolation, _
                                         uRow, dRow)
        End If
        Return Depth(dist, 0.0)
    End Function

    ''' <summary>
    ''' Starts from the uniform Exponent(). Whenever a table exists for this time, the result is
    ''' replaced by the location overload, which receives the rows exactly as BoundingRows left
    ''' them, Nothing included. This differs from Depth, which checks the rows first.
    ''' </summary>
    Friend Function Exponent(ByVal dist As Double, _
                             Optional ByVal time As Double = 0.0) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        Exponent = Exponent()
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                Exponent = Exponent(dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' Follows the same pattern as Exponent: the uniform FlowDepth(AY) is the default, and a table
    ''' for this time always hands the bounding rows to the location overload.
    ''' </summary>
    Friend Function FlowDepth(ByVal AY As Double, _
                              ByVal dist As Double, _
                              Optional ByVal time As Double = 0.0) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        FlowDepth = FlowDepth(AY)
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                FlowDepth = FlowDepth(AY, dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' The public entry point, which fixes time at 0.
    ''' </summary>
    Public Function FlowWidth(ByVal Y As Double, ByVal dist As Double) As Double
        FlowWidth = FlowWidth(Y, dist, 0.0)
    End Function

    ''' <summary>
    ''' Falls back to the uniform width when there is no data set or no table for this time.
    ''' Otherwise the location overload decides, even if a bounding row is Nothing.
    ''' </summary>
    Friend Function FlowWidth(ByVal Y As Double, _
                              ByVal dist As Double, _
                              ByVal time As Double) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        FlowWidth = FlowWidth(Y)
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                FlowWidth = FlowWidth(Y, dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' The public entry point, which fixes time at 0.
    ''' </summary>
    Public Function FlowWidthDY(ByVal Y As Double, _
                                ByVal dist As Double) As Double
        FlowWidthDY = FlowWidthDY(Y, dist, 0.0)
    End Function

    ''' <summary>
    ''' Uses the same dispatch as FlowWidth, applied to the derivative of width with respect to
    ''' depth.
    ''' </summary>
    Friend Function FlowWidthDY(ByVal Y As Double, _
                                ByVal dist As Double, _
                                ByVal time As Double) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        FlowWidthDY = FlowWidthDY(Y)
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                FlowWidthDY = FlowWidthDY(Y, dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' The public entry point, which fixes time at 0.
    ''' </summary>
    Public Function FlowArea(ByVal Y As Double, ByVal dist As Double) As Double
        FlowArea = FlowArea(Y, dist, 0.0)
    End Function

    ''' <summary>
    ''' Gives the uniform area unless a table exists for this time; in that case the bounding rows
    ''' go to the location overload.
    ''' </summary>
    Friend Function FlowArea(ByVal Y As Double, _
                             ByVal dist As Double, _
                             ByVal time As Double) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        FlowArea = FlowArea(Y)
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                FlowArea = FlowArea(Y, dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' The public entry point, which fixes time at 0.
    ''' </summary>
    Public Function FlowAreaDY(ByVal Y As Double, _
                               ByVal dist As Double) As Double
        FlowAreaDY = FlowAreaDY(Y, dist, 0.0)
    End Function

    ''' <summary>
    ''' Uses the same dispatch for the derivative of area with respect to depth.
    ''' </summary>
    Friend Function FlowAreaDY(ByVal Y As Double, _
                               ByVal dist As Double, _
                               ByVal time As Double) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        FlowAreaDY = FlowAreaDY(Y)
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                FlowAreaDY = FlowAreaDY(Y, dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' The public entry point, which fixes time at 0.
    ''' </summary>
    Public Function WettedPerimeter(ByVal Y As Double, ByVal dist As Double) As Double
        WettedPerimeter = WettedPerimeter(Y, dist, 0.0)
    End Function

    ''' <summary>
    ''' Gives the uniform wetted perimeter unless a cross-section table exists for this time.
    ''' </summary>
    Friend Function WettedPerimeter(ByVal Y As Double, _
                                    ByVal dist As Double, _
                                    ByVal time As Double) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        WettedPerimeter = WettedPerimeter(Y)
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                WettedPerimeter = WettedPerimeter(Y, dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' The public entry point, which fixes time at 0.
    ''' </summary>
    Public Function WettedPerimeterDY(ByVal Y As Double, _
                                      ByVal dist As Double) As Double
        WettedPerimeterDY = WettedPerimeterDY(Y, dist, 0.0)
    End Function

    ''' <summary>
    ''' Uses the same dispatch for the derivative of wetted perimeter with respect to depth.
    ''' </summary>
    Friend Function WettedPerimeterDY(ByVal Y As Double, _
                                      ByVal dist As Double, _
                                      ByVal time As Double) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        WettedPerimeterDY = WettedPerimeterDY(Y)
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                WettedPerimeterDY = WettedPerimeterDY(Y, dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' The public entry point, which fixes time at 0.
    ''' </summary>
    Public Function HydraulicRadius(ByVal Y As Double, ByVal dist As Double) As Double
        HydraulicRadius = HydraulicRadius(Y, dist, 0.0)
    End Function

    ''' <summary>
    ''' Gives the uniform hydraulic radius unless a table exists for this time, in which case the
    ''' location overload works from the bounding rows.
    ''' </summary>
    Friend Function HydraulicRadius(ByVal Y As Double, _
                                    ByVal dist As Double, _
                                    ByVal time As Double) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        HydraulicRadius = HydraulicRadius(Y)
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                HydraulicRadius = HydraulicRadius(Y, dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' The public entry point, which fixes time at 0.
    ''' </summary>
    Public Function PressureForce(ByVal Y As Double, ByVal dist As Double) As Double
        PressureForce = PressureForce(Y, dist, 0.0)
    End Function

    ''' <summary>
    ''' Gives the uniform pressure force unless a table exists for this time, in which case the
    ''' location overload works from the bounding rows.
    ''' </summary>
    Friend Function PressureForce(ByVal Y As Double, _
                                  ByVal dist As Double, _
                                  ByVal time As Double) As Double
        'Local declarations
        Dim dTable As VaryByLoc
        Dim uRow As DataRow
        Dim dRow As DataRow

        PressureForce = PressureForce(Y)
        If Not mCrossSectionDataSet Is Nothing Then
            dTable = mCrossSectionDataSet.VaryByLocAtTime(time)
            If Not dTable Is Nothing Then
                'Find the bounding rows and interpolate
                uRow = Nothing
                dRow = Nothing
                dTable.BoundingRows(dist, uRow, dRow)
                PressureForce = PressureForce(Y, dist, uRow, dRow)
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a short description of what starts at dist. It returns String.Empty when nothing
    ''' changes there, and also when an exception occurs inside the Try.
    ''' </summary>
    Friend Function Tooltip(ByVal dist As Double) As String
        'Local declaration
        Dim curSlope As Double

        ' Sampling 0.001 past dist picks the segment downstream of the point. For example, with
        ' elevation rows at 0, 50 and 100 and dist 50, this gives the slope of the 50 to 100
        ' segment.
        curSlope = Slope(dist + 0.001)

        ' At the exact upstream end the tooltip only reports the slope.
        If dist = 0 Then
            Return "Slope is " + Utilities.SlopeString(curSlope, 0)
        Else
            Tooltip = String.Empty
            'Check to see if cross section parameters or slope is changing
            Try
                'Check for change in cross section
                Dim pDists As Collections.ObjectModel.ReadOnlyCollection(Of Double) = CrossSectionDists()
                ' Contains matches Double values exactly. A change in the cross-section is
                ' reported in preference to a change in slope.
                If pDists.Contains(dist) Then
                    Tooltip = "Cross Section parameters changing"
                    Exit Function
                End If

                'Check for change in elevation
                pDists = ElevationDists()
                If pDists.Contains(dist) Then
                    Dim index As Integer = pDists.IndexOf(dist)
                    ' The first elevation distance has no earlier segment to compare against.
                    If 0 < index Then
                        Dim prevDist As Double = pDists(index - 1)

                        ' The previous segment's slope is sampled the same way, and a message is
                        ' built only when the two slopes differ.
                        Dim prevSlope As Double = Slope(prevDist + 0.001)
                        If prevSlope <> curSlope Then
                            Tooltip = "Slope changing from " + Utilities.SlopeString(prevSlope, 0) + " to " _
                                    + Utilities.SlopeString(curSlope, 0)
                            Exit Function
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Checks S0, length, border width and maximum depth in that order and stops at the first
    ''' failure. The length, width and depth failures prefix SrfrAPI's error message with the field
    ''' name, while an S0 failure leaves the message as ValidateS0 set it.
    ''' </summary>
    Public Overridable Function ValidateProperties() As Boolean
        If Not SrfrAPI.ValidateS0(mS0) Then Return False
        If Not SrfrAPI.ValidateL(mLength) Then
            SrfrAPI.SrfrErrorMsg = "Length - " + SrfrAPI.SrfrErrorMsg
            Return False
        End If
        If Not SrfrAPI.ValidateW(mBorderWidth) Then
            SrfrAPI.SrfrErrorMsg = "Border Width - " + SrfrAPI.SrfrErrorMsg
            Return False
        End If

        If Not SrfrAPI.ValidateY(mMaxDepth) Then
            SrfrAPI.SrfrErrorMsg = "Max Depth - " + SrfrAPI.SrfrErrorMsg
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Requires every table to have "Dist (m)" and "Elevation (m)" columns. Each row's distance is
    ''' read from column 0 and checked with ValidateL, and each elevation is checked with ValidateY.
    ''' </summary>
    Protected Shared Function ValidateElevationVariations(ByVal dataSet As VaryByLocTime) As Boolean
        'Local declarations
        Dim dTable As VaryByLoc
        Dim cRow As DataRow
        Dim lastDist As Double
        Dim dist As Double
        Dim Z0 As Double

        'Check to see if dataSet is valid
        If VaryByLocTime.Validate(dataSet) Then
            'Check each table to verify it is a proper table
            For Each dTable In dataSet.Tables
                'Verify dist column and elevation column exist
                If dTable.Columns.Contains("Dist (m)") Then
                    If dTable.Columns.Contains("Elevation (m)") Then
                        'Verify dist column is monotonically increasing and within range and elevation values are valid
                        lastDist = -Double.Epsilon
                        For Each cRow In dTable.Rows
                            dist = CDbl(cRow(0))
                            If Not SrfrAPI.ValidateL(dist) Then
                                SrfrAPI.SrfrErrorMsg = "Elevation variations 'Dist (m)' - " + SrfrAPI.SrfrErrorMsg
                                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                                Return False
                            End If
                            If lastDist < dist Then
                                lastDist = dist
                            Else
                                SrfrAPI.SrfrErrorMsg = "Elevation variations 'Dist (m)' do not increase monotonically"
                                ' A distance that does not increase gets the InvalidParameter
                                ' code, while the other row and column failures get
                                ' InvalidVaryByLocTime.
                                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidParameter
                                Return False
                            End If
                            Z0 = CDbl(cRow("Elevation (m)"))
                            If Not SrfrAPI.ValidateY(Z0) Then
                                SrfrAPI.SrfrErrorMsg = "Elevation variations 'Elevation (m)' - " + SrfrAPI.SrfrErrorMsg
                                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                                Return False
                            End If
                        Next
                    Else
                        SrfrAPI.SrfrErrorMsg = "Elevation variations does not contain 'Elevation (m)' column"
                        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                        Return False
                    End If
                Else
                    SrfrAPI.SrfrErrorMsg = "Elevation variations does not contain 'Dist (m)' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If
            Next
        Else
            ' When VaryByLocTime.Validate fails, only the message is prefixed here and the error
            ' code is left unchanged.
            SrfrAPI.SrfrErrorMsg = "Elevation variations - " + SrfrAPI.SrfrErrorMsg
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Applies the same checks as ValidateElevationVariations to the "Depth (mm)" column: every
    ''' table needs both columns, distances must strictly increase and pass ValidateL, and each
    ''' depth must pass ValidateY.
    ''' </summary>
    Protected Shared Function ValidateCrossSectionVariations(ByVal dataSet As VaryByLocTime) As Boolean
        'Local declarations
        Dim cTable As VaryByLoc
        Dim cRow As DataRow
        Dim lastDist As Double
        Dim dist As Double
        Dim Y0 As Double

        'Check to see if dataSet is valid
        If VaryByLocTime.Validate(dataSet) Then
            'Check each table to verify it is a proper table
            For Each cTable In dataSet.Tables
                'Verify dist column and depth column exist
                If cTable.Columns.Contains("Dist (m)") Then
                    If cTable.Columns.Contains("Depth (mm)") Then
                        'Verify dist column is monotonically increasing and within range and depth values are > 0 
                        lastDist = -Double.Epsilon
                        For Each cRow In cTable.Rows
                            dist = CDbl(cRow(0))
                            If Not SrfrAPI.ValidateL(dist) Then
                                SrfrAPI.SrfrErrorMsg = "Cross Section variations 'Dist (m)' - " + SrfrAPI.SrfrErrorMsg
                                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                                Return False
                            End If
                            If lastDist < dist Then
                                lastDist = dist
                            Else
                                SrfrAPI.SrfrErrorMsg = "Cross Section variations 'Dist (m)' do not increase monotonically"
                                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidParameter
                                Return False
                            End If
                            Y0 = CDbl(cRow("Depth (mm)"))
                            If Not SrfrAPI.ValidateY(Y0) Then
                                SrfrAPI.SrfrErrorMsg = "Cross Section variations 'Depth (mm)' - " + SrfrAPI.SrfrErrorMsg
                                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                                Return False
                            End If
                        Next
                    Else
                        SrfrAPI.SrfrErrorMsg = "Cross Section variations does not contain 'Depth (mm)' column"
                        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                        Return False
                    End If
                Else
                    SrfrAPI.SrfrErrorMsg = "Cross Section variations does not contain 'Dist (m)' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If
            Next
        Else
            ' Only the message is prefixed here, and the code set during VaryByLocTime.Validate is
            ' left unchanged.
            SrfrAPI.SrfrErrorMsg = "Cross Section variations - " + SrfrAPI.SrfrErrorMsg
            Return False
        End If
        Return True
    End Function

End Class
