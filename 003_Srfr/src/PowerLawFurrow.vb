''' <summary>
''' PowerLawFurrow is a furrow cross section whose shape is set by two parameters, W100 and the
''' exponent M; PowerLawC combines them into a coefficient C. Every geometric quantity (flow width,
''' area, wetted perimeter, hydraulic radius, pressure force, their depth derivatives, and the
''' inverse from area to depth) has two overloads. The first uses this instance's MaxDepth, W100, M
''' and FurrowSpacing. The second interpolates "Depth (mm)", "W100 (mm)" and "M" at a distance
''' between an upstream and a downstream row of a VaryByLoc table, recomputes C from them, and keeps
''' FurrowSpacing fixed. Both overloads pass their values to the same shared PowerLaw* routines.
''' AddCrossSectionTable and DefaultCrossSectionVariations create the extra columns those lookups
''' read, and the validation methods check both the scalar values and every table row.
''' </summary>
Public Class PowerLawFurrow
    Inherits CrossSection

#Region "Constants"
    Public Const sPowerLawFurrow As String = "PowerLawFurrow"
#End Region

#Region "Fields"
    ''' <summary>
    ''' Default width parameter for the power-law shape, used whenever no location table applies.
    ''' The C property reads it on every access, so setting it changes C at once.
    ''' </summary>
    Protected mW100 As Double = 0.3 'm
    ''' <summary>
    ''' Default shape exponent, returned directly by Exponent() and fed with W100 into PowerLawC.
    ''' </summary>
    Protected mM As Double = 0.5
#End Region

#Region "Constructors"
#End Region

#Region "Properties"
    Public Property W100() As Double
        Get
            Return mW100
        End Get
        Set(ByVal Value As Double)
            mW100 = Value
        End Set
    End Property

    Public Property M() As Double
        Get
            Return mM
        End Get
        Set(ByVal Value As Double)
            mM = Value
        End Set
    End Property

    ''' <summary>
    ''' C is not stored. It is recomputed from the current W100 and M on each read, so it can never
    ''' fall out of step with them. The interpolated overloads skip this property and call PowerLawC
    ''' on interpolated values instead.
    ''' </summary>
    Public ReadOnly Property C() As Double
        Get
            Return PowerLawC(mW100, mM)
        End Get
    End Property

    ''' <summary>
    ''' For this shape the reported Width is the furrow spacing, not a width that depends on depth;
    ''' FlowWidth gives that.
    ''' </summary>
    Public Overrides ReadOnly Property Width() As Double
        Get
            Return mFurrowSpacing
        End Get
    End Property


#End Region

#Region "Methods"
    ''' <summary>
    ''' Extends the base table with a "W100 (mm)" and an "M" column and adds no rows. Each column is
    ''' tagged with the same "DistInterpolation" mode the base class uses. These column names must
    ''' match exactly the strings passed to VaryByLoc.Interpolate and checked in
    ''' ValidateCrossSectionVariations, or lookups and validation will fail.
    ''' </summary>
    Public Overrides Function AddCrossSectionTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim Table As VaryByLoc = MyBase.AddCrossSectionTable(type, time)
        Dim column As Data.DataColumn = Nothing

        column = Table.Columns.Add("W100 (mm)", System.Type.GetType("System.Double"))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        column = Table.Columns.Add("M", System.Type.GetType("System.Double"))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        Return Table
    End Function

    ''' <summary>
    ''' Builds the base default table, adds the two power-law columns, and seeds one row at distance
    ''' 0 from the current scalar values. With the field defaults that row holds 0, MaxDepth, 0.3
    ''' and 0.5. Setting "Depth (mm)" by name relies on the base table already containing that
    ''' column.
    ''' </summary>
    Protected Friend Overrides Function DefaultCrossSectionVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim Table As VaryByLoc = MyBase.DefaultCrossSectionVariations(type)
        Dim column As Data.DataColumn = Nothing

        column = Table.Columns.Add("W100 (mm)", System.Type.GetType("System.Double"))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        column = Table.Columns.Add("M", System.Type.GetType("System.Double"))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        'Return values at 0 dist
        Dim row As Data.DataRow = Table.NewRow()
        ' Column 0 is the distance key, so this row describes the section at the start of the run.
        row(0) = 0.0 'km, m
        row("Depth (mm)") = MaxDepth
        row("W100 (mm)") = W100
        row("M") = M

        Table.Rows.Add(row)
        Return Table
    End Function


    ''' <summary>
    ''' The exponent of the shape is M itself; nothing is derived from it.
    ''' </summary>
    Public Overrides Function Exponent() As Double
        Return M
    End Function

    ''' <summary>
    ''' Interpolates M at dist between the two rows. Any failure is rethrown wrapped, with a tag
    ''' that names this class and method, and the original exception kept as the inner one.
    ''' </summary>
    Protected Friend Overrides Function Exponent(ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim exp As Double = 0.0
        Try
            exp = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:Exponent()", ex)
        End Try

        Return exp
    End Function

    ''' <summary>
    ''' Inverse of the area relation: given a flow area AY, PowerLawFlowDepth returns the depth,
    ''' using the instance MaxDepth, FurrowSpacing and the current C and M.
    ''' </summary>
    Public Overrides Function FlowDepth(ByVal AY As Double) As Double
        Return PowerLawFlowDepth(AY, MaxDepth, FurrowSpacing, C, M)
    End Function

    ''' <summary>
    ''' Interpolates max depth, W100 and M at dist, then derives C from the interpolated W100 and M
    ''' rather than interpolating C. FurrowSpacing is always the instance value. If interpolation or
    ''' the calculation throws, the error is wrapped, and FD stays NaN only until the throw.
    ''' </summary>
    Protected Friend Overrides Function FlowDepth(ByVal AY As Double, ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim FD As Double = Double.NaN
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim FS As Double = FurrowSpacing
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, Urow, Drow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)
            Dim C As Double = PowerLawC(W100, M)
            FD = PowerLawFlowDepth(AY, MD, FS, C, M)

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:FlowDepth()", ex)
        End Try

        Return FD
    End Function

    ''' <summary>
    ''' Fills all eight outputs for depth Y in one call. FS comes from the caller, not from
    ''' FurrowSpacing, so a caller may evaluate a different spacing. MaxDepth, C and M are read once
    ''' into locals so both branches use the same values.
    ''' </summary>
    Public Overrides Sub FlowProperties( _
                    ByVal Y As Double _
                    , ByVal FS As Double _
                    , ByRef B As Double _
                    , ByRef dBdY As Double _
                    , ByRef AY As Double _
                    , ByRef dAYdY As Double _
                    , ByRef WP As Double _
                    , ByRef dWPdY As Double _
                    , ByRef RH As Double _
                    , ByRef PF As Double _
                    )
        Dim MD As Double = MaxDepth
        Dim C As Double = Me.C
        Dim M As Double = Me.M

        ' Optimized selects one combined routine that returns every output together. Otherwise
        ' eight separate routines each return one value. Both paths must give the same B, dBdY,
        ' AY, dAYdY, WP, dWPdY, RH and PF for the same inputs.
        If Optimized Then
            PowerLawFlowProperties(Y, MD, FS, C, M, B, dBdY, AY, dAYdY, WP, dWPdY, RH, PF)
        Else
            B = PowerLawFlowWidth(Y, MD, FS, C, M)
            dBdY = PowerLawFlowWidthDY(Y, MD, FS, C, M)
            AY = PowerLawFlowArea(Y, MD, FS, C, M)
            dAYdY = PowerLawFlowAreaDY(Y, MD, FS, C, M)
            WP = PowerLawWettedPerimeter(Y, MD, FS, C, M)
            dWPdY = PowerLawWettedPerimeterDY(Y, MD, FS, C, M)
            RH = PowerLawHydraulicRadius(Y, MD, FS, C, M)
            PF = PowerLawPressureForce(Y, MD, FS, C, M)
        End If
    End Sub

    ''' <summary>
    ''' Distance-dependent form of FlowProperties. The three shape parameters are interpolated from
    ''' uRow and dRow at dist, C is rebuilt from them, and FS is still taken from the argument. An
    ''' exception in either branch is wrapped and rethrown, leaving the ByRef outputs possibly
    ''' partly assigned.
    ''' </summary>
    Protected Friend Overrides Sub FlowProperties( _
                    ByVal Y As Double _
                    , ByVal FS As Double _
                    , ByVal dist As Double _
                    , ByVal uRow As Data.DataRow _
                    , ByVal dRow As Data.DataRow _
                    , ByRef B As Double _
                    , ByRef dBdY As Double _
                    , ByRef AY As Double _
                    , ByRef dAYdY As Double _
                    , ByRef WP As Double _
                    , ByRef dWPdY As Double _
                    , ByRef RH As Double _
                    , ByRef PF As Double _
                    )
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, uRow, dRow)
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, uRow, dRow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, uRow, dRow)
            Dim C As Double = PowerLawC(W100, M)

            If Optimized Then
                PowerLawFlowProperties(Y, MD, FS, C, M, B, dBdY, AY, dAYdY, WP, dWPdY, RH, PF)
            Else
                B = PowerLawFlowWidth(Y, MD, FS, C, M)
                dBdY = PowerLawFlowWidthDY(Y, MD, FS, C, M)
                AY = PowerLawFlowArea(Y, MD, FS, C, M)
                dAYdY = PowerLawFlowAreaDY(Y, MD, FS, C, M)
                WP = PowerLawWettedPerimeter(Y, MD, FS, C, M)
                dWPdY = PowerLawWettedPerimeterDY(Y, MD, FS, C, M)
                RH = PowerLawHydraulicRadius(Y, MD, FS, C, M)
                PF = PowerLawPressureForce(Y, MD, FS, C, M)
            End If

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:FlowWidth()", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Water-surface width at depth Y for the instance geometry. C and M are read into locals so
    ''' each property getter runs once.
    ''' </summary>
    Public Overrides Function FlowWidth(ByVal Y As Double) As Double
        Dim C As Double = Me.C
        Dim M As Double = Me.M
        Dim MD As Double = MaxDepth
        Dim FS As Double = FurrowSpacing
        Return PowerLawFlowWidth(Y, MD, FS, C, M)
    End Function


    ''' <summary>
    ''' Same width calculation, using the depth, W100 and M interpolated at dist. C is recomputed
    ''' from the interpolated pair so that it matches the local shape.
    ''' </summary>
    Protected Friend Overrides Function FlowWidth(ByVal Y As Double, ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, Urow, Drow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)
            Dim C As Double = PowerLawC(W100, M)
            Dim FS As Double = FurrowSpacing
            result = PowerLawFlowWidth(Y, MD, FS, C, M)
        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:FlowWidth()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Rate of change of surface width with depth at Y, for the instance geometry.
    ''' </summary>
    Public Overrides Function FlowWidthDY(ByVal Y As Double) As Double
        Dim C As Double = Me.C
        Dim M As Double = Me.M
        Dim MD As Double = MaxDepth
        Dim FS As Double = FurrowSpacing
        Return PowerLawFlowWidthDY(Y, MD, FS, C, M)
    End Function

    ''' <summary>
    ''' Width derivative at dist, using the interpolated parameters and a C rebuilt from them.
    ''' FurrowSpacing is not interpolated.
    ''' </summary>
    Protected Friend Overrides Function FlowWidthDY(ByVal Y As Double, ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, Urow, Drow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)
            Dim C As Double = PowerLawC(W100, M)
            Dim FS As Double = FurrowSpacing
            result = PowerLawFlowWidthDY(Y, MD, FS, C, M)

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:FlowWidthDY()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Flow area at depth Y for the instance geometry. FlowDepth inverts this relation.
    ''' </summary>
    Public Overrides Function FlowArea(ByVal Y As Double) As Double
        Dim C As Double = Me.C
        Dim M As Double = Me.M
        Dim MD As Double = MaxDepth
        Dim FS As Double = FurrowSpacing
        Return PowerLawFlowArea(Y, MD, FS, C, M)
    End Function

    ''' <summary>
    ''' Flow area at dist from interpolated parameters. It uses the same parameter assembly as the
    ''' other distance-based overloads, so changing column names here means changing them in all of
    ''' them.
    ''' </summary>
    Protected Friend Overrides Function FlowArea(ByVal Y As Double, ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, Urow, Drow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)
            Dim C As Double = PowerLawC(W100, M)
            Dim FS As Double = FurrowSpacing
            result = PowerLawFlowArea(Y, MD, FS, C, M)

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:FlowArea()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Derivative of area with respect to depth at Y, for the instance geometry.
    ''' </summary>
    Public Overrides Function FlowAreaDY(ByVal Y As Double) As Double
        Dim C As Double = Me.C
        Dim M As Double = Me.M
        Dim MD As Double = MaxDepth
        Dim FS As Double = FurrowSpacing
        Return PowerLawFlowAreaDY(Y, MD, FS, C, M)
    End Function

    ''' <summary>
    ''' Area derivative at dist, using the interpolated depth, W100 and M and the recomputed C.
    ''' </summary>
    Protected Friend Overrides Function FlowAreaDY(ByVal Y As Double, ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, Urow, Drow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)
            Dim C As Double = PowerLawC(W100, M)
            Dim FS As Double = FurrowSpacing
            result = PowerLawFlowAreaDY(Y, MD, FS, C, M)

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:FlowAreaDY()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Wetted perimeter at depth Y for the instance geometry.
    ''' </summary>
    Public Overrides Function WettedPerimeter(ByVal Y As Double) As Double
        Dim C As Double = Me.C
        Dim M As Double = Me.M
        Dim MD As Double = MaxDepth
        Dim FS As Double = FurrowSpacing
        Return PowerLawWettedPerimeter(Y, MD, FS, C, M)
    End Function

    ''' <summary>
    ''' Wetted perimeter at dist from interpolated parameters. Any failure is rethrown with this
    ''' method's tag.
    ''' </summary>
    Protected Friend Overrides Function WettedPerimeter(ByVal Y As Double, ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, Urow, Drow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)
            Dim C As Double = PowerLawC(W100, M)
            Dim FS As Double = FurrowSpacing
            result = PowerLawWettedPerimeter(Y, MD, FS, C, M)

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:WettedPerimeter()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Derivative of wetted perimeter with respect to depth at Y, for the instance geometry.
    ''' </summary>
    Public Overrides Function WettedPerimeterDY(ByVal Y As Double) As Double
        Dim C As Double = Me.C
        Dim M As Double = Me.M
        Dim MD As Double = MaxDepth
        Dim FS As Double = FurrowSpacing
        Return PowerLawWettedPerimeterDY(Y, MD, FS, C, M)
    End Function


    ''' <summary>
    ''' Wetted-perimeter derivative at dist, using the interpolated parameters and the recomputed C.
    ''' </summary>
    Protected Friend Overrides Function WettedPerimeterDY(ByVal Y As Double, ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, Urow, Drow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)
            Dim C As Double = PowerLawC(W100, M)
            Dim FS As Double = FurrowSpacing
            result = PowerLawWettedPerimeterDY(Y, MD, FS, C, M)

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:WettedPerimeterDY()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Hydraulic radius at depth Y for the instance geometry, from the dedicated routine rather
    ''' than from the area and perimeter methods above.
    ''' </summary>
    Public Overrides Function HydraulicRadius(ByVal Y As Double) As Double
        Dim C As Double = Me.C
        Dim M As Double = Me.M
        Dim MD As Double = MaxDepth
        Dim FS As Double = FurrowSpacing
        Return PowerLawHydraulicRadius(Y, MD, FS, C, M)
    End Function

    ''' <summary>
    ''' Hydraulic radius at dist, using the interpolated depth, W100 and M.
    ''' </summary>
    Protected Friend Overrides Function HydraulicRadius(ByVal Y As Double, ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, Urow, Drow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)
            Dim C As Double = PowerLawC(W100, M)
            Dim FS As Double = FurrowSpacing
            result = PowerLawHydraulicRadius(Y, MD, FS, C, M)

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:HydraulicRadius()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Hydraulic pressure force at depth Y for the instance geometry.
    ''' </summary>
    Public Overrides Function PressureForce(ByVal Y As Double) As Double
        Dim C As Double = Me.C
        Dim M As Double = Me.M
        Dim MD As Double = MaxDepth
        Dim FS As Double = FurrowSpacing
        Return PowerLawPressureForce(Y, MD, FS, C, M)
    End Function

    ''' <summary>
    ''' Pressure force at dist from interpolated parameters. This is the last of the overloads that
    ''' share the interpolate-then-PowerLawC pattern.
    ''' </summary>
    Protected Friend Overrides Function PressureForce(ByVal Y As Double, ByVal dist As Double, ByVal Urow As Data.DataRow, ByVal Drow As Data.DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim MD As Double = VaryByLoc.Interpolate(dist, "Depth (mm)", mDistInterpolation, Urow, Drow)
            Dim W100 As Double = VaryByLoc.Interpolate(dist, "W100 (mm)", mDistInterpolation, Urow, Drow)
            Dim M As Double = VaryByLoc.Interpolate(dist, "M", mDistInterpolation, Urow, Drow)
            Dim C As Double = PowerLawC(W100, M)
            Dim FS As Double = FurrowSpacing
            result = PowerLawPressureForce(Y, MD, FS, C, M)

        Catch ex As Exception
            Throw New Exception("PowerLawFurrow:PressureForce()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Override to validate crosssection properties
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ValidateProperties() As Boolean

        ' Checks run in a fixed order and stop at the first failure: base properties, W100, M,
        ' MaxDepth, then the location tables. Each validator leaves a message in SrfrErrorMsg, and
        ' this method puts a label in front of it. If ValidateW sets "X", the final message is
        ' "Width @ 100 mm - X".
        If Not MyBase.ValidateProperties() Then Return False
        If Not ValidateW(W100) Then
            SrfrErrorMsg = "Width @ 100 mm - " + SrfrErrorMsg
            Return False
        End If
        If Not ValidateM(M) Then
            SrfrErrorMsg = "Exponent - " + SrfrErrorMsg
            Return False
        End If

        If Not ValidateY(MaxDepth) Then
            SrfrErrorMsg = "Max Depth - " + SrfrErrorMsg
            Return False
        End If

        ' The table check runs only when a location data set exists, so a section with scalar
        ' values alone can pass.
        If CrossSectionDataSet IsNot Nothing Then
            If Not ValidateCrossSectionVariations(CrossSectionDataSet) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Override to validate vary by X parameter tables
    ''' </summary>
    ''' <param name="dataSet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function ValidateCrossSectionVariations(ByVal dataSet As VaryByLocTime) As Boolean
        ' Table contents are checked only after the base check succeeds. A base failure gets the
        ' prefix "Power Law Furrow - " and returns False without reading any table.
        If CrossSection.ValidateCrossSectionVariations(dataSet) Then

            ' Every table must hold both power-law columns. W100 is checked before M, so a table
            ' missing both reports only the W100 column and sets the error code. A data set with
            ' no tables passes, and so does a table with the columns but no rows.
            For Each Table As VaryByLoc In dataSet.Tables
                If Table.Columns.Contains("W100 (mm)") Then
                    If Table.Columns.Contains("M") Then

                        For Each Row As Data.DataRow In Table.Rows
                            ' CDbl on a DBNull cell throws InvalidCastException instead of
                            ' returning False, so each row needs real numbers in both columns.
                            Dim W100 As Double = CDbl(Row("W100 (mm)"))
                            If Not ValidateW(W100) Then
                                SrfrErrorMsg = "Cross Section variations 'W100 (mm)' - " + SrfrErrorMsg
                                Return False
                            End If
                            Dim M As Double = CDbl(Row("M"))
                            If Not ValidateM(M) Then
                                SrfrErrorMsg = "Cross Section variations 'M' - " + SrfrErrorMsg
                                Return False
                            End If
                        Next

                    Else
                        SrfrErrorMsg = "Cross Section variations does not contain 'M' column"
                        SrfrErrorCode = SrfrErrorCodes.InvalidVaryByLocTime
                        Return False
                    End If
                Else
                    SrfrErrorMsg = "Cross Section variations does not contain 'W100 (mm)' column"
                    SrfrErrorCode = SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If
            Next
        Else
            SrfrErrorMsg = "Power Law Furrow - " + SrfrErrorMsg
            Return False
        End If
        Return True
    End Function
#End Region

End Class
