''' <summary>
''' Describes a trapezoid-shaped furrow cross section by a bottom width (BW) and a side slope (SS)
''' on top of the depth and spacing held by CrossSection. Every hydraulic quantity (flow depth, top
''' width, area, wetted perimeter, hydraulic radius, pressure force and their depth derivatives) is
''' computed by a SrfrAPI Trapezoid routine. Each quantity has two overloads. The plain one uses the
''' fixed MaxDepth, BW, SS and FurrowSpacing values. The one taking a distance and two DataRows
''' first interpolates "Depth (mm)", "BW (mm)" and "SS" between those rows with mDistInterpolation.
''' The location tables that feed those rows get their BW and SS columns here, and
''' ValidateProperties checks both the fixed values and every row of those tables.
''' </summary>
Public Class TrapezoidFurrow
    Inherits CrossSection

    Public Const sTrapezoidFurrow As String = "TrapezoidFurrow"
    ''' <summary>
    ''' Bottom width used by the fixed-geometry overloads and copied into the default variation row;
    ''' it starts at 0.2 until the BW property sets it.
    ''' </summary>
    Protected mBW As Double = 0.2
    ''' <summary>
    ''' Side slope used by the fixed-geometry overloads and the default variation row; it starts at
    ''' 1.0.
    ''' </summary>
    Protected mSS As Double = 1.0

    Public Property BW() As Double
        Get
            Return mBW
        End Get
        Set(ByVal Value As Double)
            mBW = Value
        End Set
    End Property

    Public Property SS() As Double
        Get
            Return mSS
        End Get
        Set(ByVal Value As Double)
            mSS = Value
        End Set
    End Property

    ''' <summary>
    ''' The width reported for this section is the furrow spacing inherited from the base class, not
    ''' the bottom width or any flow width.
    ''' </summary>
    Public Overrides ReadOnly Property Width() As Double
        Get
            Return Me.mFurrowSpacing
        End Get
    End Property

    ''' <summary>
    ''' Extends the base location table with "BW (mm)" and "SS" columns but adds no rows, so callers
    ''' must fill them; both columns carry the same DistInterpolation setting the distance overloads
    ''' later pass to VaryByLoc.Interpolate.
    ''' </summary>
    Public Overrides Function AddCrossSectionTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim data As VaryByLoc = MyBase.AddCrossSectionTable(type, time)

        Dim column As DataColumn = Nothing
        column = data.Columns.Add("BW (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        column = data.Columns.Add("SS", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Return (data)
    End Function

    ''' <summary>
    ''' Builds the base default table, adds the two trapezoid columns, then appends one row holding
    ''' the current fixed geometry, so a section with no user variations still interpolates to
    ''' MaxDepth, BW and SS everywhere.
    ''' </summary>
    Protected Friend Overrides Function DefaultCrossSectionVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim data As VaryByLoc = MyBase.DefaultCrossSectionVariations(type)

        Dim column As DataColumn = Nothing
        column = data.Columns.Add("BW (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        column = data.Columns.Add("SS", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        Dim defRow As DataRow = data.NewRow()
        ' The first column, defined by the base table, is set to 0.0; the "Depth (mm)" column must
        ' also come from the base table, or assigning it by name throws.
        defRow(0) = 0.0
        defRow("Depth (mm)") = MaxDepth
        defRow("BW (mm)") = BW
        defRow("SS") = SS
        data.Rows.Add(defRow)
        Return data
    End Function

    ''' <summary>
    ''' Returns 1.0 only when the bottom width is exactly zero and 0.0 otherwise; with the default
    ''' BW of 0.2 the result is 0.0, while BW = 0 gives 1.0.
    ''' </summary>
    Public Overrides Function Exponent() As Double
        Dim expo As Double = 0.0
        Dim tmp As Double = BW
        If tmp = 0.0 Then
            expo = 1.0
        End If
        Return (expo)
    End Function

    ''' <summary>
    ''' Same rule as the fixed Exponent, but the bottom width is first interpolated at dist between
    ''' the upstream and downstream rows; for example BW values of 0.0 in both rows give 1.0, while
    ''' any nonzero interpolated width gives 0.0.
    ''' </summary>
    Protected Friend Overrides Function Exponent(ByVal dist As Double, _
                                                 ByVal Urow As DataRow, _
                                                 ByVal Drow As DataRow) As Double
        Dim expo As Double = 0.0
        Try
            Dim tmp As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            If tmp = 0.0 Then
                expo = 1.0
            End If
        Catch Exc As Exception
            ' Interpolation failures are rethrown wrapped with the class and method name, keeping
            ' the original exception as the inner one.
            Throw New Exception("TrapezoidFurrow:Exponent()", Exc)
        End Try
        Return expo
    End Function

    ''' <summary>
    ''' Computes the flow depth that goes with flow area AY by passing the fixed depth, spacing,
    ''' bottom width and side slope to SrfrAPI.TrapezoidFlowDepth.
    ''' </summary>
    Public Overrides Function FlowDepth(ByVal AY As Double) As Double
        Dim dy As Double
        Dim MaxY As Double = MaxDepth
        Dim fs As Double = Me.FurrowSpacing
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS
        dy = SrfrAPI.TrapezoidFlowDepth(AY, MaxY, fs, bottomWidth, sideSlope)

        Return (dy)
    End Function

    ''' <summary>
    ''' Location-dependent version of FlowDepth: depth limit, bottom width and side slope come from
    ''' interpolating the two rows at dist, while furrow spacing stays the fixed value.
    ''' </summary>
    Protected Friend Overrides Function FlowDepth(ByVal AY As Double, _
                                                  ByVal dist As Double, _
                                                  ByVal Urow As DataRow, _
                                                  ByVal Drow As DataRow) As Double
        ' NaN is only a placeholder; on any failure the catch block throws, so NaN is never
        ' actually returned.
        Dim dy As Double = Double.NaN
        Try
            Dim fs As Double = Me.FurrowSpacing
            Dim MaxY As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, Urow, Drow)
            dy = SrfrAPI.TrapezoidFlowDepth(AY, MaxY, fs, bottomWidth, sideSlope)
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:FlowDepth()", Exc)
        End Try
        Return dy
    End Function


    ''' <summary>
    ''' Fills all eight outputs for depth Y in one call, using the supplied spacing FS rather than
    ''' FurrowSpacing, together with the fixed MaxDepth, BW and SS.
    ''' </summary>
    Public Overrides Sub FlowProperties(ByVal Y As Double, _
                                        ByVal FS As Double, _
                                        ByRef B As Double, _
                                        ByRef dBdY As Double, _
                                        ByRef AY As Double, _
                                        ByRef dAYdY As Double, _
                                        ByRef WP As Double, _
                                        ByRef dWPdY As Double, _
                                        ByRef RH As Double, _
                                        ByRef PF As Double)
        Dim dMaxDepth As Double = MaxDepth
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS

        ' When SrfrAPI.Optimized is set, one combined routine fills every ByRef output; otherwise
        ' eight separate routines get the same five inputs, so both branches must stay fed with
        ' identical arguments.
        If SrfrAPI.Optimized Then
            SrfrAPI.TrapezoidFlowProperties(Y, dMaxDepth, FS, bottomWidth, sideSlope, B, dBdY, AY, dAYdY, WP, dWPdY, RH, PF)
        Else
            B = SrfrAPI.TrapezoidFlowWidth(Y, dMaxDepth, FS, bottomWidth, sideSlope)
            dBdY = SrfrAPI.TrapezoidFlowWidthDY(Y, dMaxDepth, FS, bottomWidth, sideSlope)
            AY = SrfrAPI.TrapezoidFlowArea(Y, dMaxDepth, FS, bottomWidth, sideSlope)
            dAYdY = SrfrAPI.TrapezoidFlowAreaDY(Y, dMaxDepth, FS, bottomWidth, sideSlope)
            WP = SrfrAPI.TrapezoidWettedPerimeter(Y, dMaxDepth, FS, bottomWidth, sideSlope)
            dWPdY = SrfrAPI.TrapezoidWettedPerimeterDY(Y, dMaxDepth, FS, bottomWidth, sideSlope)
            RH = SrfrAPI.TrapezoidHydraulicRadius(Y, dMaxDepth, FS, bottomWidth, sideSlope)
            PF = SrfrAPI.TrapezoidPressureForce(Y, dMaxDepth, FS, bottomWidth, sideSlope)
        End If
    End Sub

    ''' <summary>
    ''' Same as the fixed FlowProperties, except max depth, bottom width and side slope are first
    ''' interpolated at dist from uRow and dRow; FS is still taken from the caller.
    ''' </summary>
    Protected Friend Overrides Sub FlowProperties(ByVal Y As Double, _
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
        Try
            ' All three geometry values are interpolated before any output is written, so an
            ' interpolation failure leaves the ByRef outputs untouched.
            Dim dMaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, uRow, dRow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, uRow, dRow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, uRow, dRow)

            If SrfrAPI.Optimized Then
                SrfrAPI.TrapezoidFlowProperties(Y, dMaxDepth, FS, bottomWidth, sideSlope, B, dBdY, AY, dAYdY, WP, dWPdY, RH, PF)
            Else
                B = SrfrAPI.TrapezoidFlowWidth(Y, dMaxDepth, FS, bottomWidth, sideSlope)
                dBdY = SrfrAPI.TrapezoidFlowWidthDY(Y, dMaxDepth, FS, bottomWidth, sideSlope)
                AY = SrfrAPI.TrapezoidFlowArea(Y, dMaxDepth, FS, bottomWidth, sideSlope)
                dAYdY = SrfrAPI.TrapezoidFlowAreaDY(Y, dMaxDepth, FS, bottomWidth, sideSlope)
                WP = SrfrAPI.TrapezoidWettedPerimeter(Y, dMaxDepth, FS, bottomWidth, sideSlope)
                dWPdY = SrfrAPI.TrapezoidWettedPerimeterDY(Y, dMaxDepth, FS, bottomWidth, sideSlope)
                RH = SrfrAPI.TrapezoidHydraulicRadius(Y, dMaxDepth, FS, bottomWidth, sideSlope)
                PF = SrfrAPI.TrapezoidPressureForce(Y, dMaxDepth, FS, bottomWidth, sideSlope)
            End If
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:FlowWidth()", Exc)
        End Try
    End Sub

    ''' <summary>
    ''' Top width of the water surface at depth Y for the fixed geometry, computed by
    ''' SrfrAPI.TrapezoidFlowWidth.
    ''' </summary>
    Public Overrides Function FlowWidth(ByVal Y As Double) As Double
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS
        Dim MaxY As Double = MaxDepth
        Dim fs As Double = Me.FurrowSpacing
        Dim topWidth As Double = SrfrAPI.TrapezoidFlowWidth(Y, MaxY, fs, bottomWidth, sideSlope)
        Return (topWidth)
    End Function

    ''' <summary>
    ''' Top width at depth Y for the geometry interpolated at dist; spacing is not interpolated and
    ''' comes from FurrowSpacing.
    ''' </summary>
    Protected Friend Overrides Function FlowWidth(ByVal Y As Double, _
                                                  ByVal dist As Double, _
                                                  ByVal Urow As DataRow, _
                                                  ByVal Drow As DataRow) As Double
        Dim topWidth As Double = Double.NaN
        Try
            Dim MaxY As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, Urow, Drow)
            Dim fs As Double = Me.FurrowSpacing
            topWidth = SrfrAPI.TrapezoidFlowWidth(Y, MaxY, fs, bottomWidth, sideSlope)
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:FlowWidth()", Exc)
        End Try
        Return (topWidth)
    End Function


    ''' <summary>
    ''' Rate of change of top width with depth for the fixed geometry.
    ''' </summary>
    Public Overrides Function FlowWidthDY(ByVal Y As Double) As Double
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS
        Dim MaxY As Double = MaxDepth
        Dim fs As Double = Me.FurrowSpacing
        Dim dwidth As Double = SrfrAPI.TrapezoidFlowWidthDY(Y, MaxY, fs, bottomWidth, sideSlope)
        Return (dwidth)
    End Function

    ''' <summary>
    ''' Depth derivative of top width for the interpolated geometry; failures are rethrown under
    ''' this method's name.
    ''' </summary>
    Protected Friend Overrides Function FlowWidthDY(ByVal Y As Double, _
                                                  ByVal dist As Double, _
                                                  ByVal Urow As DataRow, _
                                                  ByVal Drow As DataRow) As Double
        Dim dwidth As Double = Double.NaN
        Try
            Dim MaxY As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, Urow, Drow)
            Dim fs As Double = Me.FurrowSpacing
            dwidth = SrfrAPI.TrapezoidFlowWidthDY(Y, MaxY, fs, bottomWidth, sideSlope)
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:FlowWidthDY()", Exc)
        End Try
        Return (dwidth)
    End Function

    ''' <summary>
    ''' Flow area at depth Y for the fixed geometry.
    ''' </summary>
    Public Overrides Function FlowArea(ByVal Y As Double) As Double
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS
        Dim MaxY As Double = MaxDepth
        Dim fs As Double = Me.FurrowSpacing
        Dim area As Double = SrfrAPI.TrapezoidFlowArea(Y, MaxY, fs, bottomWidth, sideSlope)
        Return (area)
    End Function

    ''' <summary>
    ''' Flow area at depth Y after interpolating depth limit, bottom width and side slope at dist.
    ''' </summary>
    Protected Friend Overrides Function FlowArea(ByVal Y As Double, _
                                                  ByVal dist As Double, _
                                                  ByVal Urow As DataRow, _
                                                  ByVal Drow As DataRow) As Double
        Dim area As Double = Double.NaN
        Try
            Dim MaxY As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, Urow, Drow)
            Dim fs As Double = Me.FurrowSpacing
            area = SrfrAPI.TrapezoidFlowArea(Y, MaxY, fs, bottomWidth, sideSlope)
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:FlowArea()", Exc)
        End Try
        Return (area)
    End Function

    ''' <summary>
    ''' Depth derivative of flow area for the fixed geometry.
    ''' </summary>
    Public Overrides Function FlowAreaDY(ByVal Y As Double) As Double
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS
        Dim MaxY As Double = MaxDepth
        Dim fs As Double = Me.FurrowSpacing
        Dim dArea As Double = SrfrAPI.TrapezoidFlowAreaDY(Y, MaxY, fs, bottomWidth, sideSlope)
        Return (dArea)
    End Function

    ''' <summary>
    ''' Depth derivative of flow area for the geometry interpolated between the two rows.
    ''' </summary>
    Protected Friend Overrides Function FlowAreaDY(ByVal Y As Double, _
                                                  ByVal dist As Double, _
                                                  ByVal Urow As DataRow, _
                                                  ByVal Drow As DataRow) As Double
        Dim dArea As Double = Double.NaN
        Try
            Dim MaxY As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, Urow, Drow)
            Dim fs As Double = Me.FurrowSpacing
            dArea = SrfrAPI.TrapezoidFlowAreaDY(Y, MaxY, fs, bottomWidth, sideSlope)
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:FlowAreaDY()", Exc)
        End Try
        Return (dArea)
    End Function

    ''' <summary>
    ''' Wetted perimeter at depth Y for the fixed geometry.
    ''' </summary>
    Public Overrides Function WettedPerimeter(ByVal Y As Double) As Double
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS
        Dim MaxY As Double = MaxDepth
        Dim fs As Double = Me.FurrowSpacing
        Dim perimeter As Double = SrfrAPI.TrapezoidWettedPerimeter(Y, MaxY, fs, bottomWidth, sideSlope)
        Return (perimeter)
    End Function

    ''' <summary>
    ''' Wetted perimeter at depth Y for the interpolated geometry.
    ''' </summary>
    Protected Friend Overrides Function WettedPerimeter(ByVal Y As Double, _
                                                  ByVal dist As Double, _
                                                  ByVal Urow As DataRow, _
                                                  ByVal Drow As DataRow) As Double
        Dim perimeter As Double = Double.NaN
        Try
            Dim MaxY As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, Urow, Drow)
            Dim fs As Double = Me.FurrowSpacing
            perimeter = SrfrAPI.TrapezoidWettedPerimeter(Y, MaxY, fs, bottomWidth, sideSlope)
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:WettedPerimeter()", Exc)
        End Try
        Return (perimeter)
    End Function

    ''' <summary>
    ''' Depth derivative of wetted perimeter for the fixed geometry.
    ''' </summary>
    Public Overrides Function WettedPerimeterDY(ByVal Y As Double) As Double
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS
        Dim MaxY As Double = MaxDepth
        Dim fs As Double = Me.FurrowSpacing
        Dim dPerimeter As Double = SrfrAPI.TrapezoidWettedPerimeterDY(Y, MaxY, fs, bottomWidth, sideSlope)
        Return (dPerimeter)
    End Function

    ''' <summary>
    ''' Depth derivative of wetted perimeter for the geometry interpolated at dist.
    ''' </summary>
    Protected Friend Overrides Function WettedPerimeterDY(ByVal Y As Double, _
                                                  ByVal dist As Double, _
                                                  ByVal Urow As DataRow, _
                                                  ByVal Drow As DataRow) As Double
        Dim dPerimeter As Double = Double.NaN
        Try
            Dim MaxY As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, Urow, Drow)
            Dim fs As Double = Me.FurrowSpacing
            dPerimeter = SrfrAPI.TrapezoidWettedPerimeterDY(Y, MaxY, fs, bottomWidth, sideSlope)
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:WettedPerimeterDY()", Exc)
        End Try
        Return (dPerimeter)
    End Function

    ''' <summary>
    ''' Hydraulic radius at depth Y for the fixed geometry.
    ''' </summary>
    Public Overrides Function HydraulicRadius(ByVal Y As Double) As Double
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS
        Dim MaxY As Double = MaxDepth
        Dim fs As Double = Me.FurrowSpacing
        Dim radius As Double = SrfrAPI.TrapezoidHydraulicRadius(Y, MaxY, fs, bottomWidth, sideSlope)
        Return (radius)
    End Function

    ''' <summary>
    ''' Hydraulic radius at depth Y for the interpolated geometry.
    ''' </summary>
    Protected Friend Overrides Function HydraulicRadius(ByVal Y As Double, _
                                                        ByVal dist As Double, _
                                                        ByVal Urow As DataRow, _
                                                        ByVal Drow As DataRow) As Double
        Dim radius As Double = Double.NaN
        Try
            Dim MaxY As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, Urow, Drow)
            Dim fs As Double = Me.FurrowSpacing
            radius = SrfrAPI.TrapezoidHydraulicRadius(Y, MaxY, fs, bottomWidth, sideSlope)
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:HydraulicRadius()", Exc)
        End Try
        Return (radius)
    End Function

    ''' <summary>
    ''' Pressure force at depth Y for the fixed geometry.
    ''' </summary>
    Public Overrides Function PressureForce(ByVal Y As Double) As Double
        Dim bottomWidth As Double = BW
        Dim sideSlope As Double = SS
        Dim MaxY As Double = MaxDepth
        Dim fs As Double = Me.FurrowSpacing
        Dim pforce As Double = SrfrAPI.TrapezoidPressureForce(Y, MaxY, fs, bottomWidth, sideSlope)
        Return (pforce)
    End Function

    ''' <summary>
    ''' Pressure force at depth Y for the geometry interpolated at dist.
    ''' </summary>
    Protected Friend Overrides Function PressureForce(ByVal Y As Double, _
                                                      ByVal dist As Double, _
                                                      ByVal Urow As DataRow, _
                                                      ByVal Drow As DataRow) As Double
        Dim pforce As Double = Double.NaN
        Try
            Dim MaxY As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim bottomWidth As Double = VaryByLoc.Interpolate(dist, "BW (mm)", mDistInterpolation, Urow, Drow)
            Dim sideSlope As Double = VaryByLoc.Interpolate(dist, "SS", mDistInterpolation, Urow, Drow)
            Dim fs As Double = Me.FurrowSpacing
            pforce = SrfrAPI.TrapezoidPressureForce(Y, MaxY, fs, bottomWidth, sideSlope)
        Catch Exc As Exception
            Throw New Exception("TrapezoidFurrow:PressureForce()", Exc)
        End Try
        Return (pforce)
    End Function

    ''' <summary>
    ''' Checks run in a fixed order (base properties, bottom width, side slope, max depth, then
    ''' location variations), and the first failure returns False with SrfrAPI.SrfrErrorMsg
    ''' describing it.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties Then
            Return False
        End If

        ' Each SrfrAPI validator is expected to leave its own message in SrfrErrorMsg; this code
        ' only prefixes it with the field label, e.g. "Bottom Width - " followed by that message.
        If Not SrfrAPI.ValidateBW(BW) Then
            SrfrAPI.SrfrErrorMsg = "Bottom Width - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        If Not SrfrAPI.ValidateSS(SS) Then
            SrfrAPI.SrfrErrorMsg = "Side Slope - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        If Not SrfrAPI.ValidateY(MaxDepth) Then
            SrfrAPI.SrfrErrorMsg = "Max Depth - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        ' Variation tables are checked only when a data set exists; with none, the fixed-value
        ' checks alone decide the result.
        If Me.CrossSectionDataSet IsNot Nothing Then
            If Not ValidateCrossSectionVariations(Me.CrossSectionDataSet) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Shadows the base validator and is called unqualified from ValidateProperties, so that call
    ''' reaches this version, which itself calls the base version first.
    ''' </summary>
    Protected Shared Shadows Function ValidateCrossSectionVariations(ByVal dataSet As VaryByLocTime) As Boolean
        ' Only when the base check passes are the trapezoid columns examined; a base failure has
        ' its message prefixed with "Trapezoid Furrow - ".
        If CrossSection.ValidateCrossSectionVariations(dataSet) Then
            ' Every table in the set must carry both "BW (mm)" and "SS"; a table with no rows
            ' passes because the row loop does nothing.
            For Each locTable As VaryByLoc In dataSet.Tables
                If locTable.Columns.Contains("BW (mm)") Then
                    If locTable.Columns.Contains("SS") Then
                        For Each locRow As DataRow In locTable.Rows
                            ' Each row's bottom width goes through ValidateW and its side slope
                            ' through ValidateSS, and the first bad row stops the scan.
                            Dim dblValue As Double = CDbl(locRow("BW (mm)"))
                            If Not SrfrAPI.ValidateW(dblValue) Then
                                SrfrAPI.SrfrErrorMsg = "Cross Section variations 'BW (mm)' - " & SrfrAPI.SrfrErrorMsg
                                Return False
                            End If
                            dblValue = CDbl(locRow("SS"))
                            If Not SrfrAPI.ValidateSS(dblValue) Then
                                SrfrAPI.SrfrErrorMsg = "Cross Section variations 'SS' - " & SrfrAPI.SrfrErrorMsg
                                Return False
                            End If
                        Next
                    Else
                        ' A missing column sets both the message and the InvalidVaryByLocTime
                        ' error code, whereas a failed value check sets only the message prefix
                        ' here.
                        SrfrAPI.SrfrErrorMsg = "Cross Section variations does not contain 'SS' column"
                        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                        Return False
                    End If
                Else
                    SrfrAPI.SrfrErrorMsg = "Cross Section variations does not contain 'BW (mm)' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return (False)
                End If
            Next
        Else
            SrfrAPI.SrfrErrorMsg = "Trapezoid Furrow - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        Return True
    End Function

End Class
