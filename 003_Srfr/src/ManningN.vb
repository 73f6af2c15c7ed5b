Option Strict On
Option Explicit On 
''' <summary>
''' Manning resistance model. Every calculation here passes a vegetative drag of zero, so vegetation
''' enters only through density. Density in turn is used only while VegDensityIsEnabled is True and
''' is zero otherwise.
''' </summary>
Public Class ManningN
    Inherits ManningCnAn

#Region " Constants "

    Public Const sManningN As String = "ManningN"
    ''' <summary>
    ''' Column name for n in roughness tables. DefaultRoughnessVariations writes the literal "n", so
    ''' the two must stay equal.
    ''' </summary>
    Public Const sN As String = "n"

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets or sets Manning's n.
    ''' </summary>
    ''' <value>Manning's n. Units L^(1/3)*t. Must be > 0 for Manning resistance terrm to be included.</value>
    ''' <remarks>Assigns the base class CoefficentOfN2 member variable to Value and sets CoefficientOfA1 to
    ''' zero (eliminating the effect of additional vegetative drag).</remarks>
    Public Property n() As Double
        Get
            Return mCn
        End Get
        Set(ByVal Value As Double)
            ' Setting n also clears mAn, so assigning n after mAn discards the mAn value. The
            ' order in which callers set these properties matters.
            mCn = Value
            mAn = 0.0#
        End Set
    End Property

#End Region

#Region " Friends "

    ''' <summary>
    ''' The base creates or reuses the DataSet and the table, and clamps a negative time to 0
    ''' through ByRef. This override only appends the n and vegetation density columns after the
    ''' base columns.
    ''' </summary>
    Public Overrides Function AddRoughnessTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        '
        'An empty roughness table must have a un-ambiguous column signature so that it can retrieve 
        'default values when a non-existent table is requested.
        '
        Dim mColumn As DataColumn = Nothing
        Dim u As VaryByLoc = MyBase.AddRoughnessTable(type, time)
        'Add Manning n
        mColumn = u.Columns.Add(sN, GetType(Double))
        ' The calculation methods pass mDistInterpolation directly. This copy records the setting
        ' at table creation and is not refreshed when DistInterpolationMethod changes later.
        mColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        mColumn = u.Columns.Add(sVegDensityM, GetType(Double))
        mColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        Return u

    End Function
    ''' <summary>
    ''' Builds a one-row table that belongs to no DataSet. It carries the current scalar n and
    ''' VegDensity, so a lookup against it gives the scalar values.
    ''' </summary>
    Public Overrides Function DefaultRoughnessVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        '
        'A default roughness table must have a un-ambiguous column signature so that it can retrieve 
        'default values when a non-existent table is requested.
        '
        Dim mColumn As DataColumn = Nothing
        Dim u As VaryByLoc = MyBase.DefaultRoughnessVariations(type)
        mColumn = u.Columns.Add(sN, GetType(Double))
        mColumn.ExtendedProperties.Add("DistInterpolation", _
            mDistInterpolation)
        mColumn = u.Columns.Add(sVegDensityM, GetType(Double))
        mColumn.ExtendedProperties.Add("DistInterpolation", _
            mDistInterpolation)
        'Need to reassign row so that new columns are added.
        Dim row As DataRow = u.NewRow()
        ' Column 0 comes from the VaryByLoc constructor, ahead of the two columns added above.
        row(0) = 0.0#
        ' Values are copied when this runs, so later changes to n or VegDensity do not reach a
        ' table already returned. VegDensity is stored even when disabled, and the calculations
        ' ignore it in that case.
        row("n") = n
        row(sVegDensityM) = VegDensity
        u.Rows.Add(row)
        Return u
    End Function
    ''' <summary>
    ''' <para>Calculates roughness sensitive properties. Values are overwritten without regard
    ''' initial values.</para>
    ''' <para>Use to eliminate function call overhead in computation sensitive procedures.</para>
    ''' </summary>
    ''' <param name="B">Channel width at Y=0 (m). Must be > 0.</param>
    ''' <param name="AY">Cross sectional area to depth at T=0 (m). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at T=0 (m). Must be > 0.</param>
    ''' <param name="dWPdY">Wetted perimeter gradient at T=0.</param>
    ''' <param name="CD">Drag coefficient (m/2).</param>
    ''' <param name="dCDdY">First derivative of drag coefficient wrt Y.</param>
    ''' <param name="CNV">Left and right bank critical shear stress conveyance (m^2.5).</param>
    ''' <param name="dCNVdY">First derivative of    <paramref name="CNV">CNV</paramref>    wrt Y</param>
    Public Overrides Sub RoughnessProperties(ByVal B As Double, ByVal AY As Double, _
        ByVal WP As Double, ByVal dWPdY As Double, ByRef CD As Double, ByRef dCDdY As Double, _
        ByRef CNV As Double, ByRef dCNVdY As Double)
        Dim mN As Double = n
        Dim mVegDrag As Double = 0.0#
        Dim mVegDensity As Double = 0.0#
        ' The mVegDensity default therefore has no effect until VegDensityIsEnabled is set.
        If VegDensityIsEnabled Then mVegDensity = VegDensity
        ' Both branches must yield the same four outputs; the optimized call computes them in one
        ' call instead of four. Keep the argument lists of the two branches in step when changing
        ' either.
        If SrfrAPI.Optimized Then
            SrfrAPI.ManningRoughnessProperties(B, AY, WP, dWPdY, Cn, mVegDrag, _
                mVegDensity, CD, dCDdY, CNV, dCNVdY)
        Else
            CD = SrfrAPI.ManningDragCoefficient(AY, WP, Cn, mVegDrag, mVegDensity)
            dCDdY = SrfrAPI.ManningDragCoefficientDY(B, AY, WP, dWPdY, _
                Cn, mVegDrag, mVegDensity)
            CNV = SrfrAPI.ManningConveyance(AY, WP, Cn, mVegDrag, mVegDensity)
            dCNVdY = SrfrAPI.ManningConveyanceDY(B, AY, WP, dWPdY, Cn, mVegDrag, mVegDensity)
        End If

    End Sub
    ''' <summary>
    ''' <para>Calculates roughness sensitive properties. Values are overwritten without regard
    ''' initial values.</para>
    ''' <para>Use to eliminate function call overhead in computation sensitive procedures.</para>
    ''' </summary>
    ''' <param name="B">Channel width at Y=0 (m). Must be > 0.</param>
    ''' <param name="AY">Cross sectional area to depth at T=0 (m). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at T=0 (m). Must be > 0.</param>
    ''' <param name="dWPdY">Wetted perimeter gradient at T=0.</param>
    ''' <param name="dist">Location of Y, B, WP, dWPdY in the channel (m). Must be >= 0.</param>
    ''' <param name="uRow">VaryByLoc table row upstream of Dist.</param>
    ''' <param name="dRow">VaryByLoc table row downstream of Dist.</param>
    ''' <param name="CD">Drag coefficient (m/2).</param>
    ''' <param name="dCDdY">First derivative of drag coefficient wrt Y.</param>
    ''' <param name="CNV">Left and right bank critical shear stress conveyance (m^2.5).</param>
    ''' <param name="dCNVdY">First derivative of    <paramref name="CNV">CNV</paramref>    wrt Y</param>
    Protected Friend Overrides Sub RoughnessProperties(ByVal B As Double, _
        ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
        ByVal dist As Double, ByVal uRow As DataRow, _
        ByVal dRow As DataRow, ByRef CD As Double, ByRef dCDdY As Double, _
        ByRef CNV As Double, ByRef dCNVdY As Double)
        Try
            ' n and density are interpolated between uRow and dRow at dist. Both rows must carry
            ' the sN and sVegDensityM columns.
            Dim mN As Double = VaryByLoc.Interpolate(dist, sN, mDistInterpolation, uRow, dRow)
            Dim mVegDrag As Double = 0.0#
            Dim mVegDensity As Double = 0.0#
            If VegDensityIsEnabled Then mVegDensity = _
                VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, uRow, dRow)
            If SrfrAPI.Optimized Then
                SrfrAPI.ManningRoughnessProperties(B, AY, WP, dWPdY, mN, mVegDrag, _
                    mVegDensity, CD, dCDdY, CNV, dCNVdY)
            Else
                CD = SrfrAPI.ManningDragCoefficient(AY, WP, mN, mVegDrag, mVegDensity)
                dCDdY = SrfrAPI.ManningDragCoefficientDY(B, AY, WP, dWPdY, _
                    mN, mVegDrag, mVegDensity)
                CNV = SrfrAPI.ManningConveyance(AY, WP, mN, mVegDrag, mVegDensity)
                dCNVdY = SrfrAPI.ManningConveyanceDY(B, AY, WP, dWPdY, mN, mVegDrag, _
                    mVegDensity)
            End If

        Catch e As Exception
            ' Rethrown with the method name as message and the original as InnerException. In the
            ' non-optimized branch the ByRef outputs are assigned one by one, so earlier ones may
            ' already be overwritten when a later call fails.
            Throw New Exception("ManningN:RoughnessProperties()", e)
        End Try
    End Sub

    ''' <summary>
    ''' Calculates drag coefficient for total channel wetted perimeter and cross-sectional area.
    ''' </summary>
    ''' <param name="AY">Cross sectional area at Y (m^2).</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m).</param>
    ''' <returns>Drag coefficient (m/2). + Okay.</returns>
    ''' <remarks></remarks>
    Public Overrides Function DragCoefficient(ByVal AY As Double, _
        ByVal WP As Double) As Double
        Dim mN As Double = n
        Dim mVegDrag As Double = 0.0#
        Dim mVegDensity As Double = 0.0#
        If VegDensityIsEnabled Then mVegDensity = VegDensity
        DragCoefficient = SrfrAPI.ManningDragCoefficient(AY, WP, mN, _
            mVegDrag, mVegDensity)
    End Function
    ''' <summary>
    ''' Calculates drag coefficient for total channel wetted perimeter and cross-sectional area 
    ''' location.
    ''' </summary>
    ''' <param name="AY">Cross sectional area at Y (m^2).</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m).</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <param name="Urow">VaryByLoc table row upstream of Dist.</param>
    ''' <param name="Drow">VaryByLoc table row downstream of Dist.</param>
    ''' <returns>Drag coefficient (m/2). Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Protected Friend Overrides Function DragCoefficient(ByVal AY As Double, _
        ByVal WP As Double, ByVal dist As Double, ByVal Urow As DataRow, _
        ByVal Drow As DataRow) As Double
        ' Failures rethrow, so this initial NaN is never returned by way of a caught exception.
        Dim r As Double = Double.NaN
        Try
            Dim mN As Double = VaryByLoc.Interpolate(dist, sN, mDistInterpolation, Urow, Drow)
            Dim mVegDrag As Double = 0.0#
            Dim mVegDensity As Double = 0.0#
            If VegDensityIsEnabled Then mVegDensity = _
                VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            r = SrfrAPI.ManningDragCoefficient(AY, WP, mN, mVegDrag, mVegDensity)
        Catch e As Exception
            Throw New Exception("ManningN:DragCoefficient()", e)
        End Try
        Return r
    End Function
    ''' <summary>
    ''' Calculates drag coefficient gradient for total channel wetted perimeter and 
    ''' cross-sectional area.
    ''' </summary>
    ''' <param name="B">Channel width at T, Y=0 (m). Must be > 0.</param>
    ''' <param name="AY">Cross sectional area at T, Y (m^2). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width at T (m). Must be > 0.</param>
    ''' <param name="dWPdY">Wetted perimeter gradient at T, Y.</param>
    Public Overrides Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, _
        ByVal WP As Double, ByVal dWPdY As Double) As Double
        Dim mN As Double = n
        Dim mVegDrag As Double = 0.0#
        Dim mVegDensity As Double = 0.0#
        If VegDensityIsEnabled Then mVegDensity = VegDensity
        DragCoefficientDY = SrfrAPI.ManningDragCoefficientDY(B, AY, WP, dWPdY, _
            mN, mVegDrag, mVegDensity)
    End Function
    ''' <summary>
    ''' Calculates drag coefficient gradient for total channel wetted perimeter and 
    ''' cross-sectional area.
    ''' </summary>
    ''' <param name="B">Channel width at T, Y=0 (m). Must be > 0.</param>
    ''' <param name="AY">Cross sectional area at T, Y (m^2). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width at T (m). Must be > 0.</param>
    ''' <param name="dWPdY">Wetted perimeter gradient at T, Y.</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <param name="Urow">VaryByLoc table row upstream of dist.</param>
    ''' <param name="Drow">VaryByLoc table row downstream of dist.</param>
    ''' <returns>First derivative of drag coefficient wrt Y. Returns NaN if Dist is < 0.</returns>
    Protected Friend Overrides Function DragCoefficientDY(ByVal B As Double, _
        ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
        ByVal dist As Double, ByVal Urow As DataRow, _
        ByVal Drow As DataRow) As Double
        Dim r As Double = Double.NaN
        Try
            Dim mN As Double = VaryByLoc.Interpolate(dist, sN, mDistInterpolation, Urow, Drow)
            Dim mVegDrag As Double = 0.0#
            Dim mVegDensity As Double = 0.0#
            If VegDensityIsEnabled Then mVegDensity = _
                VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            r = SrfrAPI.ManningDragCoefficientDY(B, AY, WP, dWPdY, mN, mVegDrag, mVegDensity)
        Catch e As Exception
            Throw New Exception("ManningN:DragCoefficientDY()", e)
        End Try

        Return r
    End Function
    ''' <summary>
    ''' Calculates channel conveyance at Y for total wetted perimeter and 
    ''' total channel cross sectional area.
    ''' </summary>
    ''' <param name="AY">Cross sectional area at Y (m^2).</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m).</param>
    ''' <returns>Conveyance (m^2.5).</returns>
    ''' <remarks></remarks>
    Public Overrides Function Conveyance(ByVal AY As Double, ByVal WP As Double) As Double
        Dim mN As Double = n
        Dim mVegDensity As Double = 0.0#
        If VegDensityIsEnabled Then mVegDensity = VegDensity
        ' Vegetative drag is passed as a literal 0, the same value the other methods hold in
        ' mVegDrag.
        Conveyance = SrfrAPI.ManningConveyance(AY, WP, mN, 0.0#, mVegDensity)
    End Function
    ''' <summary>
    ''' Calculates channel conveyance at Y for total wetted perimeter and 
    ''' total channel cross sectional area.
    ''' </summary>
    ''' <param name="AY">Cross sectional area at Y (m^2).</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m).</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <param name="Urow">VaryByLoc table row upstream of dist.</param>
    ''' <param name="Drow">VaryByLoc table row downstream of dist.</param>
    ''' <returns>Conveyance (m^2.5). Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Protected Friend Overrides Function Conveyance(ByVal AY As Double, _
        ByVal WP As Double, ByVal dist As Double, ByVal Urow As DataRow, _
        ByVal Drow As DataRow) As Double
        Dim r As Double = Double.NaN
        Try
            Dim mN As Double = VaryByLoc.Interpolate(dist, sN, mDistInterpolation, Urow, Drow)
            Dim mVegDrag As Double = 0.0#
            Dim mVegDensity As Double = 0.0#
            If VegDensityIsEnabled Then mVegDensity = _
                VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            r = SrfrAPI.ManningConveyance(AY, WP, mN, mVegDrag, mVegDensity)
        Catch e As Exception
            Throw New Exception("ManningN:Conveyance()", e)
        End Try

        Return r
    End Function
    ''' <summary>
    ''' Calculates gradient of channel conveyance at Y for total wetted perimeter and 
    ''' total channel cross sectional area.
    ''' </summary>
    ''' <param name="B">Channel width at Y=0 (m). Must be > 0.</param>
    ''' <param name="AY">Cross sectional area to depth Y (m^2). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at depth Y (m). Must be > 0.</param>
    ''' <param name="dWPdY">Wetted perimeter change with change in surface Y (m).</param>
    Public Overrides Function ConveyanceDY(ByVal B As Double, ByVal AY As Double, _
        ByVal WP As Double, ByVal dWPdY As Double) As Double
        Dim mN As Double = n
        Dim mVegDrag As Double = 0.0#
        Dim mVegDensity As Double = 0.0#
        If VegDensityIsEnabled Then mVegDensity = VegDensity
        ConveyanceDY = SrfrAPI.ManningConveyanceDY(B, AY, WP, dWPdY, mN, mVegDrag, _
            mVegDensity)
    End Function
    ''' <summary>
    ''' Calculates gradient of channel conveyance at Y for total wetted perimeter and 
    ''' total channel cross sectional area.
    ''' </summary>
    ''' <param name="AY">Cross sectional area at Y (m^2). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m). Must be > 0.</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <param name="Urow">VaryByLoc table row upstream of Dist.</param>
    ''' <param name="Drow">VaryByLoc table row downstream of Dist.</param>
    ''' <returns>Gradient of conveyance (m^2.5). Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Protected Friend Overrides Function ConveyanceDY(ByVal B As Double, _
        ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
        ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        Dim r As Double = Double.NaN
        Try
            Dim mN As Double = VaryByLoc.Interpolate(dist, sN, mDistInterpolation, Urow, Drow)
            Dim mVegDrag As Double = 0.0#
            Dim mVegDensity As Double = 0.0#
            If VegDensityIsEnabled Then mVegDensity = _
                VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            r = SrfrAPI.ManningConveyanceDY(B, AY, WP, dWPdY, mN, mVegDrag, mVegDensity)
        Catch e As Exception
            Throw New Exception("ManningN:ConveyanceDY()", e)
        End Try

        Return r
    End Function

    ''' <summary>
    ''' Checks run in order: vegetation density in the base, then scalar n, then the tables. The
    ''' first failure returns False, and SrfrErrorMsg then describes only that failure.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties() Then Return False
        If Not SrfrAPI.ValidateN(n) Then Return False
        ' No DataSet means no variations, which is valid; only scalar n is then used.
        If RoughnessDataSet IsNot Nothing Then
            If Not ValidateRoughnessVariations(RoughnessDataSet) Then Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' This Shared function shadows the base one of the same name. The base is therefore called
    ''' with its class qualifier, because an unqualified call would recurse into this one.
    ''' </summary>
    Protected Shared Function ValidateRoughnessVariations(ByVal dataSet As VaryByLocTime) As Boolean
        ' The base checks distance order and vegetation density first; n is checked only when
        ' those pass.
        If Roughness.ValidateRoughnessVariations(dataSet) Then
            For Each u As VaryByLoc In dataSet.Tables
                ' Every table must have an n column, so a table created only by
                ' Roughness.AddRoughnessTable fails here.
                If u.Columns.Contains(sN) Then
                    For Each row As DataRow In u.Rows
                        ' A DBNull cell makes CDbl throw InvalidCastException, so a blank n
                        ' surfaces as an exception rather than as False.
                        Dim n As Double = CDbl(row.Item(sN))
                        If Not SrfrAPI.ValidateN(n) Then
                            ' Only the message is prefixed here; SrfrErrorCode is not touched.
                            SrfrAPI.SrfrErrorMsg = "Roughness variations: " _
                                & SrfrAPI.SrfrErrorMsg
                            Return False
                        End If
                    Next row
                Else
                    SrfrAPI.SrfrErrorMsg = "Roughness variations does not contain '" _
                         & sN & "' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If
            Next u
        Else
            ' This prefixes the base message once more, so a bad table distance reads in full as
            ' "Manning n: Roughness variations: ...".
            SrfrAPI.SrfrErrorMsg = "Manning n: " & SrfrAPI.SrfrErrorMsg
            Return False
        End If
        Return True
    End Function
#End Region

End Class
