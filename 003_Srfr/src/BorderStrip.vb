Imports System.Data

''' <summary>
''' Cross section of a border strip.
''' </summary>
Partial Public Class BorderStrip
    Inherits CrossSection

    Public Const sBorderStrip As String = "BorderStrip"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Add variable cross section sets (time-space) to the data set</summary>
    ''' <param name="type">Location is defined by this type of variable and the
    ''' input value below in r.</param>
    ''' <param name="time">time of change.  The value time=0 returns the initial shape.</param>
    ''' <returns> The table that has been added.  The new table is returned for proprties to be
    ''' modifed afterwards.</returns>
    Public Overrides Function AddCrossSectionTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        ' Nothing specific to the border strip is added. The base table is handed back so the
        ' caller can set its properties afterwards.
        Dim table As VaryByLoc = MyBase.AddCrossSectionTable(type, time)
        Return table

    End Function

    ''' <summary>
    ''' Initilize the data table </summary>
    ''' <param name="type">location of the border-strip variation over space or time</param>
    ''' <returns>The default table for the border strip, with one row holding the maximum depth</returns>
    Protected Friend Overrides Function DefaultCrossSectionVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        ' The base table is extended with one row, so that an interpolation has a value before
        ' the user adds any variation.
        Dim table As VaryByLoc = MyBase.DefaultCrossSectionVariations(type)
        Dim row As DataRow = table.NewRow()
        ' The first column, the position or time chosen by type, starts at zero, so this row
        ' describes the start.
        row(0) = 0.0
        ' The row takes the current fixed maximum depth under the same column name that every
        ' Interpolate call in this class reads.
        row("Depth (mm)") = MaxDepth
        table.Rows.Add(row)
        Return table
    End Function

    ''' <overloads>
    ''' Calculate the cross-section exponent (m)</overloads>
    ''' <summary>
    ''' Exponent (CrossSection.Exponent)</summary>
    ''' <returns> This function is not applicable to Border Strip advance,
    ''' and returns value of zero.</returns>
    Public Overrides Function Exponent() As Double
        ' A border strip has no cross-section exponent. Callers receive zero rather than an
        ' error.
        Dim exponentValue As Double = 0.0
        Return exponentValue
    End Function

    ''' <summary>
    ''' Exponent (CrossSection.Exponent)</summary>
    ''' <returns> This function is not applicable to Border Strip advance,
    ''' and returns value of zero.</returns>
    Protected Friend Overrides Function Exponent(ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' The location-varying overload also ignores dist and both rows and returns zero.
        Dim exponentValue As Double = 0.0
        Return exponentValue
    End Function


    ''' <overloads> Calculate/retrieve the normal flow depth at a location.</overloads>
    ''' <summary>Calculate the normal-flow depth at a location from the
    ''' cross-sectional area of flow and the border width.</summary>
    ''' <returns>The normal flow depth, in meters.</returns>
    Public Overrides Function FlowDepth(ByVal AY As Double) As Double
        ' The depth comes only from the flow area and the border width, and the maximum depth
        ' plays no part in it.
        Dim BorderWidth As Double = Me.BorderWidth
        Dim depthValue As Double = SrfrAPI.BorderStripFlowDepth(AY, BorderWidth)
        Return depthValue

    End Function

    ''' See same function in CrossSection
    Protected Friend Overrides Function FlowDepth(ByVal AY As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' dist, Urow and Drow are not used, so a location-varying maximum depth gives the same
        ' depth as the fixed overload.
        Dim BorderWidth As Double = Me.BorderWidth
        Dim depthValue As Double = SrfrAPI.BorderStripFlowDepth(AY, BorderWidth)
        Return depthValue
    End Function

    ''' <overloads> Calculate flow variables at a depth of flow for a location.</overloads>
    ''' <summary>Calculates these flow variables at a depth of flow for a location
    ''' (as used in the dll SRFR 4.08 and greater):
    ''' <PRE>
    ''' B = surface width
    ''' dBdY = differential of surface wdith wrt Y
    ''' AY = cross-sectional area of flow
    ''' dAYdY = differential of area of flow wrt Y
    ''' WP = wetted perimeter
    ''' dWPdY = Differential of wetted perimeter wrt Y
    ''' RH  = hydraulic radius
    ''' PF = pressure force at the cross-section
    ''' </PRE></summary>
    ''' <param name="Y">Cross-section depth (meters).</param>
    ''' <param name="FS">Cross-section shape factor (not used in this function).</param>
    ''' <param name="B">Cross-section surface width (meters).</param>
    ''' <param name="dBdY">differential of the surface width wrt depth(meters per meter).</param>
    ''' <param name="AY">the cross-sectional area of flow (square meters).</param>
    ''' <param name="dAYdY">The differential of the cross-sectional area wrt depth.</param>
    ''' <param name="WP">Wetted perimeter (meters).</param>
    ''' <param name="dWPdY">Differential of the wetted perimeter wrt depth.</param>
    ''' <param name="RH">Hydraulic radius.</param>
    ''' <param name="PF">Pressure force at the cross-section.</param>
    Public Overrides Sub FlowProperties(ByVal Y As Double, ByVal FS As Double, ByRef B As Double, ByRef dBdY As Double, ByRef AY As Double, ByRef dAYdY As Double, ByRef WP As Double, ByRef dWPdY As Double, ByRef RH As Double, ByRef PF As Double)
        ' The fixed-depth overload reads MaxDepth once from the instance, so every output
        ' below uses the same maximum depth.
        Dim MaxDepth As Double = Me.MaxDepth
        Dim w As Double = Me.BorderWidth
        ' The optimized path fills all eight outputs in one call. It has to give the same
        ' values as the step-by-step branch, because both serve the same callers.
        If SrfrAPI.Optimized Then
            SrfrAPI.BorderStripFlowProperties(Y, MaxDepth, w, B, dBdY, AY, dAYdY, WP, dWPdY, RH, PF)

        Else
            ' B has to be computed first. Area, area derivative, wetted perimeter, hydraulic
            ' radius and pressure force all take B rather than the border width, so moving
            ' this line down would feed them an unset value.
            B = SrfrAPI.BorderStripFlowWidth(Y, MaxDepth, w)
            dBdY = SrfrAPI.BorderStripFlowWidthDY(Y, MaxDepth, w)
            ' From here on the width argument is the surface width B, not w. Only the width
            ' and width-derivative calls take the border width.
            AY = SrfrAPI.BorderStripFlowArea(Y, MaxDepth, B)
            dAYdY = SrfrAPI.BorderStripFlowAreaDY(Y, MaxDepth, B)
            WP = SrfrAPI.BorderStripWettedPerimeter(Y, MaxDepth, B)
            dWPdY = SrfrAPI.BorderStripWettedPerimeterDY(Y, MaxDepth, B)
            RH = SrfrAPI.BorderStripHydraulicRadius(Y, MaxDepth, B)
            PF = SrfrAPI.BorderStripPressureForce(Y, MaxDepth, B)
        End If

    End Sub

    ''' <summary>Calculates these flow variables at a depth of flow for a cross-section for a given
    ''' location on the upper and lower boundary.
    ''' The maximum depth is interpolated along the given cross section variations,
    ''' a line between uRow and dRow at dist.
    ''' <pre>
    ''' B = surface width
    ''' dBdY = differential of surface wdith wrt Y
    ''' AY = cross-sectional area of flow
    ''' dAYdY = differential of area of flow wrt Y
    ''' WP = wetted perimeter
    ''' dWPdY = Differential of wetted perimeter wrt Y
    ''' RH  = hydraulic radius
    ''' PF = pressure force at the cross-section
    ''' </pre></summary>
    ''' <param name="Y">Cross-section depth (meters).</param>
    ''' <param name="FS">Cross-section shape factor (not used in this function).</param>
    ''' <param name="dist">Local location along the cross-section variaitons (meters).</param>
    ''' <param name="uRow">Upstream row of cross-section variations.</param>
    ''' <param name="dRow">Downstream row of cross-section variations.</param>
    ''' <param name="B">Cross-section surface width (meters).</param>
    ''' <param name="dBdY">differential of the surface width wrt depth(meters per meter).</param>
    ''' <param name="AY">the cross-sectional area of flow (square meters).</param>
    ''' <param name="dAYdY">The differential of the cross-sectional area wrt depth.</param>
    ''' <param name="WP">Wetted perimeter (meters).</param>
    ''' <param name="dWPdY">Differential of the wetted perimeter wrt depth.</param>
    ''' <param name="RH">Hydraulic radius.</param>
    ''' <param name="PF">Pressure force at the cross-section.</param>
    Protected Friend Overrides Sub FlowProperties(ByVal Y As Double, ByVal FS As Double, ByVal dist As Double, ByVal uRow As DataRow, ByVal dRow As DataRow, ByRef B As Double, ByRef dBdY As Double, ByRef AY As Double, ByRef dAYdY As Double, ByRef WP As Double, ByRef dWPdY As Double, ByRef RH As Double, ByRef PF As Double)
        Try

            ' The maximum depth comes from the "Depth (mm)" column, interpolated at dist
            ' between the upstream and downstream rows. The column name must match the one
            ' written in DefaultCrossSectionVariations, or the lookup fails. Along a straight
            ' line, 100 upstream and 60 downstream give 80 halfway.
            Dim MaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", Me.mDistInterpolation, uRow, dRow)
            Dim w As Double = Me.BorderWidth
            If SrfrAPI.Optimized Then
                ' This uses the same single-call path as the fixed-depth overload, but with
                ' the interpolated depth for this location.
                SrfrAPI.BorderStripFlowProperties(Y, MaxDepth, w, B, dBdY, AY, dAYdY, WP, dWPdY, RH, PF)

            Else
                ' B must again come first, since the calls that follow take it in place of w.
                B = SrfrAPI.BorderStripFlowWidth(Y, MaxDepth, w)
                dBdY = SrfrAPI.BorderStripFlowWidthDY(Y, MaxDepth, w)
                AY = SrfrAPI.BorderStripFlowArea(Y, MaxDepth, B)
                dAYdY = SrfrAPI.BorderStripFlowAreaDY(Y, MaxDepth, B)
                WP = SrfrAPI.BorderStripWettedPerimeter(Y, MaxDepth, B)
                dWPdY = SrfrAPI.BorderStripWettedPerimeterDY(Y, MaxDepth, B)
                RH = SrfrAPI.BorderStripHydraulicRadius(Y, MaxDepth, B)
                PF = SrfrAPI.BorderStripPressureForce(Y, MaxDepth, B)
            End If

        Catch [error] As System.Exception
            ' Any failure is rethrown with the method name as the message and the original
            ' exception kept as the inner one, so the cause stays reachable.
            Throw New System.Exception("BorderStrip:FlowProperties()", [error])
        End Try

    End Sub

    ''' <summary>Calculates these flow variables at a depth of flow for a location
    ''' (as used in the dll SRFR 4.08 and greater):
    ''' </summary>
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowVariables"]/*'/>
    ''' <returns>Surface width (meters).</returns>
    ''' <include file='CommentDocu.xml' path='/doc/exception[.="FlowVariables"]/*'/>
    Public Overrides Function FlowWidth(ByVal Y As Double) As Double
        Dim BorderWidth As Double = Me.BorderWidth
        Dim MaxDepth As Double = Me.MaxDepth
        Dim B As Double = SrfrAPI.BorderStripFlowWidth(Y, MaxDepth, BorderWidth)
        Return B
    End Function

    ''' See description in the CrossSection Class.
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowWidthNonP"]/*'/>
    ''' <include file='CommentDocu.xml' path='/doc/param[.="FlowWidthNonP"]/*'/>
    ''' <returns>Surface width (meters).</returns>
    Protected Friend Overrides Function FlowWidth(ByVal Y As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        Dim BorderWidth As Double = Me.BorderWidth
        Dim MaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", Me.mDistInterpolation, Urow, Drow)
        Dim B As Double = SrfrAPI.BorderStripFlowWidth(Y, MaxDepth, BorderWidth)
        Return B
    End Function

    ''' <summary>Calculates the derivative of these flow variables at a
    ''' depth of flow for a location
    ''' (as used in the dll SRFR 4.08 and greater):
    ''' </summary>
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowVariables"]/*'/>
    ''' <param name="Y">Cross-section depth (meters).</param>
    ''' <returns>The differential of the surface width with respect to depth.</returns>
    ''' <include file='CommentDocu.xml' path='/doc/exception[.="FlowVariables"]/*'/>
    Public Overrides Function FlowWidthDY(ByVal Y As Double) As Double
        Dim w As Double = Me.BorderWidth
        Dim MaxDepth As Double = Me.MaxDepth
        Dim dBdY As Double = SrfrAPI.BorderStripFlowWidthDY(Y, MaxDepth, w)
        Return dBdY
    End Function

    ''' See description in the CrossSection Class.
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowWidthDYNonP"]/*'/>
    ''' <include file='CommentDocu.xml' path='/doc/param[.="FlowWidthDYNonP"]/*'/>
    Protected Friend Overrides Function FlowWidthDY(ByVal Y As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        Dim BorderWidth As Double = Me.BorderWidth
        Dim MaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", Me.mDistInterpolation, Urow, Drow)
        Dim dBdY As Double = SrfrAPI.BorderStripFlowWidthDY(Y, MaxDepth, BorderWidth)
        Return dBdY
    End Function

    ''' <summary>Calculates these flow variables at a depth of flow for a location
    ''' (as used in the dll SRFR 4.08 and greater):
    ''' </summary>
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowVariables"]/*'/>
    ''' <param name="Y">Cross-section depth (meters).</param>
    ''' <returns>Cross-sectional area of flow (square meters).</returns>
    ''' <include file='CommentDocu.xml' path='/doc/exception[.="FlowVariables"]/*'/>
    Public Overrides Function FlowArea(ByVal Y As Double) As Double

        ' The area takes the surface width from FlowWidth, as in FlowProperties, rather than
        ' the raw border width.
        Dim w As Double = Me.FlowWidth(Y)
        Dim MaxDepth As Double = Me.MaxDepth
        Dim AY As Double = SrfrAPI.BorderStripFlowArea(Y, MaxDepth, w)
        Return AY
    End Function

    ''' See description in the CrossSection Class.
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowAreaNonP"]/*'/>
    ''' <include file='CommentDocu.xml' path='/doc/param[.="FlowAreaNonP"]/*'/>
    ''' <returns>Cross-sectional area of flow (square meters).</returns>
    Protected Friend Overrides Function FlowArea(ByVal Y As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' FlowWidth interpolates the maximum depth itself. The next line interpolates again at
        ' the same dist and rows, so both use the same depth.
        Dim B As Double = Me.FlowWidth(Y, dist, Urow, Drow)
        Dim MaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", Me.mDistInterpolation, Urow, Drow)

        Dim AY As Double = SrfrAPI.BorderStripFlowArea(Y, MaxDepth, B)
        Return AY
    End Function

    ''' <summary>Calculates these flow variables at a depth of flow for a location
    ''' (as used in the dll SRFR 4.08 and greater):
    ''' </summary>
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowVariables"]/*'/>
    ''' <param name="Y">Cross-section depth (meters).</param>
    ''' <returns>The differential of the cross-sectional area with respect to depth,
    ''' in meters.</returns>
    ''' <include file='CommentDocu.xml' path='/doc/exception[.="FlowVariables"]/*'/>
    Public Overrides Function FlowAreaDY(ByVal Y As Double) As Double

        ' This is the surface width, the same argument FlowProperties passes for the area
        ' derivative.
        Dim w As Double = Me.FlowWidth(Y)
        Dim MaxDepth As Double = Me.MaxDepth
        Dim dAYdY As Double = SrfrAPI.BorderStripFlowAreaDY(Y, MaxDepth, w)
        Return dAYdY
    End Function

    ''' See description in the CrossSection Class.
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowAreaDYNonP"]/*'/>
    ''' <include file='CommentDocu.xml' path='/doc/param[.="FlowAreaDYNonP"]/*'/>
    Protected Friend Overrides Function FlowAreaDY(ByVal Y As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double

        ' The depth is interpolated here and again inside FlowWidth at the same location, so
        ' the two agree.
        Dim w As Double = Me.FlowWidth(Y, dist, Urow, Drow)
        Dim MaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", Me.mDistInterpolation, Urow, Drow)
        Dim dAYdY As Double = SrfrAPI.BorderStripFlowAreaDY(Y, MaxDepth, w)
        Return dAYdY
    End Function

    ''' <summary>Calculates these flow variables at a depth of flow for a location
    ''' (as used in the dll SRFR 4.08 and greater):
    ''' </summary>
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowVariables"]/*'/>
    ''' <param name="Y">Cross-section depth (meters).</param>
    ''' <returns>Wetted perimeter, in meters.</returns>
    ''' <include file='CommentDocu.xml' path='/doc/exception[.="FlowVariables"]/*'/>
    Public Overrides Function WettedPerimeter(ByVal Y As Double) As Double
        Dim w As Double = Me.BorderWidth
        Dim MaxDepth As Double = Me.MaxDepth
        Dim WP As Double = SrfrAPI.BorderStripWettedPerimeter(Y, MaxDepth, w)
        Return WP
    End Function

    ''' See description in the CrossSection Class.
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="WettedPerimDYNP"]/*'/>
    ''' <include file='CommentDocu.xml' path='/doc/param[.="WettedPerimDYNP"]/*'/>
    ''' <returns>Wetted perimeter (meters).</returns>
    Protected Friend Overrides Function WettedPerimeter(ByVal Y As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' The wetted perimeter takes the surface width at this location, matching the order
        ' used in FlowProperties.
        Dim B As Double = Me.FlowWidth(Y, dist, Urow, Drow)
        Dim MaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", Me.mDistInterpolation, Urow, Drow)
        Dim WP As Double = SrfrAPI.BorderStripWettedPerimeter(Y, MaxDepth, B)
        Return WP
    End Function

    ''' <summary>Calculates the derivative of these flow variables at a depth
    ''' of flow for a location
    ''' (as used in the dll SRFR 4.08 and greater):
    ''' </summary>
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowVariables"]/*'/>
    ''' <param name="Y">Cross-section depth (meters).</param>
    ''' <returns>The differential of the wetted perimeter with respect to depth,
    ''' in meters.</returns>
    ''' <include file='CommentDocu.xml' path='/doc/exception[.="FlowVariables"]/*'/>
    Public Overrides Function WettedPerimeterDY(ByVal Y As Double) As Double
        Dim w As Double = Me.BorderWidth
        Dim MaxDepth As Double = Me.MaxDepth
        Dim dWPdY As Double = SrfrAPI.BorderStripWettedPerimeterDY(Y, MaxDepth, w)
        Return dWPdY
    End Function

    ''' See description in the CrossSection Class.
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="WettedPerimDYNP"]/*'/>
    ''' <include file='CommentDocu.xml' path='/doc/param[.="WettedPerimDYNP"]/*'/>
    Protected Friend Overrides Function WettedPerimeterDY(ByVal Y As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' Width comes first because the perimeter derivative takes B, not the border width.
        Dim w As Double = Me.FlowWidth(Y, dist, Urow, Drow)
        Dim MaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", Me.mDistInterpolation, Urow, Drow)
        Dim dWPdY As Double = SrfrAPI.BorderStripWettedPerimeterDY(Y, MaxDepth, w)
        Return dWPdY
    End Function

    ''' <summary>Calculates these flow variables at a depth of flow for a location
    ''' (as used in the dll SRFR 4.08 and greater):
    ''' </summary>
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowVariables"]/*'/>
    ''' <param name="Y">Cross-section depth (meters).</param>
    ''' <returns>Hydraulic radius.</returns>
    ''' <include file='CommentDocu.xml' path='/doc/exception[.="FlowVariables"]/*'/>
    ''' <remarks>
    ''' <p> Calculates the hydraulic radius which is equal to the
    ''' cross sectional area of flow divided by the wetted perimeter.</p>
    ''' </remarks>
    Public Overrides Function HydraulicRadius(ByVal Y As Double) As Double
        Dim w As Double = Me.BorderWidth
        Dim MaxDepth As Double = Me.MaxDepth
        Dim RH As Double = SrfrAPI.BorderStripHydraulicRadius(Y, MaxDepth, w)
        Return RH
    End Function

    ''' See description in the CrossSection Class.
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="RadiusNonP"]/*'/>
    ''' <include file='CommentDocu.xml' path='/doc/param[.="RadiusNonP"]/*'/>
    ''' <remarks>
    ''' <p> Calculates the hydraulic radius which is equal to the
    ''' cross sectional area of flow divided by the wetted perimeter.</p>
    ''' </remarks>
    Protected Friend Overrides Function HydraulicRadius(ByVal Y As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double

        ' The hydraulic radius takes the surface width at this location, interpolated with the
        ' same depth as the next line.
        Dim w As Double = Me.FlowWidth(Y, dist, Urow, Drow)
        Dim MaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", Me.mDistInterpolation, Urow, Drow)
        Dim RH As Double = SrfrAPI.BorderStripHydraulicRadius(Y, MaxDepth, w)
        Return RH
    End Function

    ''' <summary>Calculates these flow variables at a depth of flow for a location
    ''' (as used in the dll SRFR 4.08 and greater):
    ''' </summary>
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="FlowVariables"]/*'/>
    ''' <param name="Y">Cross-section depth (meters).</param>
    ''' <returns>Pressure force at the cross section.</returns>
    ''' <include file='CommentDocu.xml' path='/doc/exception[.="FlowVariables"]/*'/>
    Public Overrides Function PressureForce(ByVal Y As Double) As Double
        Dim w As Double = Me.BorderWidth
        Dim MaxDepth As Double = Me.MaxDepth
        Dim PF As Double = SrfrAPI.BorderStripPressureForce(Y, MaxDepth, w)
        Return PF
    End Function

    ''' See description in the CrossSection Class.
    ''' <include file='CommentDocu.xml' path='/doc/summary[.="PFORCENONP"]/*'/>
    ''' <include file='CommentDocu.xml' path='/doc/param[.="PFORCENONP"]/*'/>
    Protected Friend Overrides Function PressureForce(ByVal Y As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' The pressure force takes the surface width, which is worked out from the maximum
        ' depth interpolated at dist.
        Dim w As Double = Me.FlowWidth(Y, dist, Urow, Drow)
        Dim MaxDepth As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", Me.mDistInterpolation, Urow, Drow)
        Dim PF As Double = SrfrAPI.BorderStripPressureForce(Y, MaxDepth, w)
        Return PF
    End Function

    ''' <summary>
    ''' Valiate settings for this cross section.</summary>
    ''' <returns>False for a serious error, true all others.</returns>
    Public Overrides Function ValidateProperties() As Boolean
        ' call the super-class function e.g. Basecrosssection
        Dim noError As Boolean = MyBase.ValidateProperties()
        ' Base-class failures stop here, so the message the base set is left unchanged.
        If Not noError Then Return noError

        ' If the cross section is not currently set (it is called with
        ' a null value, then there is no table validation necessary.
        If Me.CrossSectionDataSet IsNot Nothing Then
            ' Table checks run only when a variation set exists. Without one, only the base
            ' checks apply.
            noError = BorderStrip.ValidateCrossSectionVariations(Me.CrossSectionDataSet)
        End If
        ' This returns False when the variation table fails, and the message has already been
        ' prefixed.
        If Not noError Then Return noError

        ' Reaching this line means both the base checks and the table checks passed.
        Return True

    End Function

    ''' <summary>
    ''' Validate settings for this cross section.
    ''' The error message is prefixed with the geometry name
    ''' when there is a serious problem.</summary>
    ''' <param name="dataSet">The cross-section variation datatable for which
    ''' most of the checks are run here.</param>
    ''' <returns>False for a serious error, true all others.</returns>
    Protected Shared Function ValidateCrossSectionVariations(ByVal dataSet As VaryByLocTime) As Boolean
        ' The shared base checks run on the variation set first. They set SrfrAPI.SrfrErrorMsg
        ' when they fail.
        Dim noError As Boolean = CrossSection.ValidateCrossSectionVariations(dataSet)
        If Not noError Then
            ' The geometry name is put in front of the base message, so the user can tell
            ' which cross section failed. It is added only on failure, once per call.
            SrfrAPI.SrfrErrorMsg = "Border Strip - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        '  Add checks specific to the geometry below.
        Return True

    End Function

End Class
