Option Strict On
Option Explicit On 
Imports System.Collections.ObjectModel

''' <summary>
''' <para>A property holder class for roughness and vegetation.</para>
''' </summary>
''' <remarks></remarks>
<Serializable()> Public MustInherit Class Roughness

#Region " Constants "

    Public Const sRoughness As String = "Roughness"
    ''' <summary>
    ''' Used both as DataColumn name and as row indexer, so it must match exactly, spaces and units
    ''' included, in every table.
    ''' </summary>
    Public Const sVegDensityM As String = "Veg. Density (/m)"

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Used only when VegDensityIsEnabled is True, which is False by default.
    ''' </summary>
    Protected mVegDensity As Double = 3.2
    Protected mVegDensityIsEnabled As Boolean = False
    ''' <summary>
    ''' Default interpolation for new table columns and for lookups made through subclasses.
    ''' </summary>
    Protected mDistInterpolation As VaryByLoc.Interpolation = VaryByLoc.Interpolation.Upstream
    'Variations in roughness parameters with distance and time. 
    'When not nothing, always assume valid.
    Private mRoughnessDataSet As VaryByLocTime = Nothing

#End Region

#Region " MustOverride Members "

    ''' <summary>
    ''' Two overload families. The scalar form uses the object's own properties. The Protected
    ''' Friend form takes dist and bounding rows and reads values from the rows; it is reached
    ''' through the Friend dist/time wrappers below.
    ''' </summary>
    Public MustOverride Sub RoughnessProperties(ByVal B As Double, ByVal AY As Double, _
        ByVal WP As Double, ByVal dWPdY As Double, ByRef CD As Double, ByRef dCDdY As Double, _
        ByRef CNV As Double, ByRef dCNVdY As Double)
    Protected Friend MustOverride Sub RoughnessProperties(ByVal B As Double, _
        ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
        ByVal dist As Double, ByVal uRow As DataRow, _
        ByVal dRow As DataRow, ByRef CD As Double, ByRef dCDdY As Double, _
        ByRef CNV As Double, ByRef dCNVdY As Double)
    Public MustOverride Function DragCoefficient(ByVal AY As Double, _
        ByVal WP As Double) As Double
    Protected Friend MustOverride Function DragCoefficient(ByVal AY As Double, _
        ByVal WP As Double, ByVal dist As Double, ByVal Urow As DataRow, _
        ByVal Drow As DataRow) As Double
    Public MustOverride Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, _
        ByVal WP As Double, ByVal dWPdY As Double) As Double
    Protected Friend MustOverride Function DragCoefficientDY(ByVal B As Double, _
        ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
        ByVal dist As Double, ByVal Urow As DataRow, _
        ByVal Drow As DataRow) As Double
    Public MustOverride Function Conveyance(ByVal AY As Double, ByVal WP As Double) As Double
    Protected Friend MustOverride Function Conveyance(ByVal AY As Double, _
        ByVal WP As Double, ByVal dist As Double, ByVal Urow As DataRow, _
        ByVal Drow As DataRow) As Double
    Public MustOverride Function ConveyanceDY(ByVal B As Double, ByVal AY As Double, _
        ByVal WP As Double, ByVal dWPdY As Double) As Double
    Protected Friend MustOverride Function ConveyanceDY(ByVal B As Double, _
        ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
        ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double

#End Region

#Region " Constructors "

    Public Sub New()
        'Default constructor receives good defaults.
    End Sub

#End Region

#Region " Properties "

    Public Property VegDensity() As Double
        Get
            Return mVegDensity
        End Get
        Set(ByVal Value As Double)
            mVegDensity = Value
        End Set
    End Property
    Public Property VegDensityIsEnabled() As Boolean
        Get
            Return mVegDensityIsEnabled
        End Get
        Set(ByVal Value As Boolean)
            mVegDensityIsEnabled = Value
        End Set
    End Property
    ''' <summary>
    ''' <para>Determines how variations in roughness and other parameters by distance 
    ''' are interpolated in VaryByLoc tables.</para>
    ''' <para>Default is VaryByLoc.Interpolation.Upstream.</para>
    ''' </summary>
    ''' <value>VaryByLoc.Interpolation value.</value>
    ''' <returns>VaryByLoc.Interpolation value.</returns>
    ''' <remarks></remarks>
    Public Property DistInterpolationMethod() As VaryByLoc.Interpolation
        Get
            Return mDistInterpolation
        End Get
        Set(ByVal Value As VaryByLoc.Interpolation)
            mDistInterpolation = Value
        End Set
    End Property
    ''' <summary>
    ''' Nothing until the first AddRoughnessTable and again after ClearRoughnessTables. While
    ''' Nothing, the dist/time methods fall back to the scalar properties.
    ''' </summary>
    Protected Friend ReadOnly Property RoughnessDataSet() As VaryByLocTime
        Get
            Return mRoughnessDataSet
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' <para>Adds a new VaryByLoc table to the VaryByLocTime DataSet that contains 
    ''' roughness variations. If a DataSet is not present, one is created.</para>
    ''' </summary>
    ''' <param name="type">The type of table to create (dist or space). Must not be locNone.</param>
    ''' <param name="time">Time of the table. Must be >= 0.</param>
    ''' <returns>The new VaryByLoc table, unpopulated.</returns>
    ''' <remarks>The created VaryByLoc table is refenced by the VaryByLocTime object.</remarks>
    Public Overridable Function AddRoughnessTable(ByVal type As VaryByLoc. _
        LocTypes, ByRef time As Double) As VaryByLoc
        ' The clamped value is written back through ByRef, so the caller sees 0 after a negative
        ' request.
        If time < 0.0# Then time = 0.0#
        Dim u As VaryByLoc = Nothing
        Try
            ' Created lazily. From here on, every dist/time calculation goes through table
            ' lookups.
            If mRoughnessDataSet Is Nothing Then
                mRoughnessDataSet = New VaryByLocTime
                mRoughnessDataSet.DataSetName = "Roughness Table"
            End If
            u = New VaryByLoc(type)
            ' time.ToString follows the current culture; for example, 1.5 gives "Time 1,5 sec"
            ' under a comma-decimal culture. The name is not parsed back here.
            u.TableName = "Time " & time.ToString & " sec"
            Dim i As Integer = mRoughnessDataSet.AddVaryByLoc(u, time)
            ' Callers receive Nothing in this case.
            If i <= 0 Then
                'i fails when the VaryByLocTime fails on time, get rid of u
                u.Clear()
                u = Nothing
            End If
        Catch e As Exception
            Throw New Exception("Roughness:AddRoughnessTable()", e)
        End Try

        Return u
    End Function
    ''' <summary>
    ''' Creates a default roughness VaryByLoc variations table to be used when 
    ''' the DataSet is Nothing, or when when a user table lookup fails.
    ''' </summary>
    ''' <param name="type">The type of table to create (dist or space). Must not be locNone.</param>
    ''' <returns>VaryByLoc table.</returns>
    ''' <remarks>The returned table does not become a member of the DataSet and 
    ''' must be used immediately as</remarks>
    Public Overridable Function DefaultRoughnessVariations(ByVal type As _
                VaryByLoc.LocTypes) As VaryByLoc
        ' Not attached to any DataSet. Its name matches what AddRoughnessTable gives time 0,
        ' because 0.0 formats as "0" in every culture.
        DefaultRoughnessVariations = New VaryByLoc(type)
        DefaultRoughnessVariations.TableName = "Time 0 sec"
    End Function
    ''' <summary>
    ''' Clears existing roughness variations tables, if any.
    ''' </summary>
    ''' <remarks>Call before repopulating roughness DataSet. A reused DataSet without this 
    ''' call is likely to contain old values.</remarks>
    Public Sub ClearRoughnessTables()
        ' Rows are cleared, tables removed, the DataSet disposed, then the reference dropped.
        ' Afterwards calculations revert to the scalar properties, and the next AddRoughnessTable
        ' starts a fresh DataSet. Tables obtained earlier are no longer part of any set.
        If mRoughnessDataSet IsNot Nothing Then
            mRoughnessDataSet.Clear()
            mRoughnessDataSet.Tables.Clear()
            mRoughnessDataSet.Dispose()
            mRoughnessDataSet = Nothing
        End If
    End Sub

#End Region

#Region " Friend Methods "


    Friend Function RoughnessTimes() As ReadOnlyCollection(Of Double)
        Dim r As ReadOnlyCollection(Of Double) = Nothing
        If mRoughnessDataSet IsNot Nothing Then
            r = mRoughnessDataSet.Times
        End If
        ' Never returns Nothing or an empty list: with no DataSet or no times, the result is the
        ' single time 0.
        If r Is Nothing Then Return New List(Of Double)(New Double() {0.0#}).AsReadOnly()
        Return r
    End Function
    Friend Function RoughnessDists() As ReadOnlyCollection(Of Double)
        Dim r As ReadOnlyCollection(Of Double) = Nothing

        ' Distances come from the first table only, and only when its runtime type is exactly
        ' VaryByLoc; a derived table type fails the GetType test.
        If mRoughnessDataSet IsNot Nothing AndAlso 0 < mRoughnessDataSet.Tables.Count AndAlso _
         mRoughnessDataSet.Tables(0).GetType Is GetType(VaryByLoc) Then
            Dim vbl As VaryByLoc = CType(mRoughnessDataSet.Tables(0), VaryByLoc)
            r = vbl.Dists()
        End If
        ' Same fallback as RoughnessTimes: a single distance 0.
        If r Is Nothing Then Return New List(Of Double)(New Double() {0.0#}).AsReadOnly()
        Return r
    End Function
    Friend Function RoughnessRowAtDistTime(ByVal dist As Double, ByVal time As Double) As DataRow
        Dim r As DataRow = Nothing
        If mRoughnessDataSet Is Nothing Then
            ' Without a DataSet a fresh default table is built on every call, so the returned row
            ' belongs to a table that no DataSet holds.
            Dim u As VaryByLoc = DefaultRoughnessVariations(VaryByLoc.LocTypes.ByDist)
            r = u.RowAtLoc(dist)
        Else
            r = mRoughnessDataSet.RowAtLocTime(dist, time)
        End If

        Return r

    End Function
    Friend Function RoughnessColumnNamesTypes() As ArrayList
        Dim u As VaryByLoc = Nothing
        If mRoughnessDataSet IsNot Nothing AndAlso _
            mRoughnessDataSet.Tables.Count > 0 Then
            u = CType(mRoughnessDataSet.Tables.Item(0), VaryByLoc)
        End If
        ' Falls back to the default table, so the subclass's default columns are reported even
        ' when no table exists.
        If u Is Nothing Then u = DefaultRoughnessVariations(VaryByLoc.LocTypes.ByDist)
        Dim mValues As New ArrayList()
        ' The result alternates name and type: a table of three columns gives six items, each name
        ' followed by its DataType.
        For Each column As DataColumn In u.Columns
            mValues.Add(column.ColumnName)
            mValues.Add(column.DataType)
        Next column
        Return mValues
    End Function
    Friend Function VegetativeDensity(ByVal row As DataRow) As Double
        Try
            ' Any failure yields 0, which reads as no vegetation; this includes a Nothing row, a
            ' missing column or DBNull. VegDensityIsEnabled is not consulted here.
            Return CDbl(row(sVegDensityM))
        Catch ex As Exception
            Return 0.0#
        End Try
    End Function
    ''' <summary>
    ''' Calculates drag coefficient for total channel wetted perimeter and cross-sectional area 
    ''' at distance.
    ''' </summary>
    ''' <param name="AY">Cross sectional area at Y (m^2).</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m).</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <returns>Drag coefficient (m/2). Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Public Function DragCoefficient(ByVal AY As Double, ByVal WP As Double, _
    ByVal dist As Double) As Double
        ' Time 0.0 selects the four-argument overload, which uses the table in effect at time
        ' zero.
        DragCoefficient = DragCoefficient(AY, WP, dist, 0.0#)
    End Function
    ''' <summary>
    ''' Calculates drag coefficient for total channel wetted perimeter and cross-sectional area 
    ''' at distance and time.
    ''' </summary>
    ''' <param name="AY">Cross sectional area at Y (m^2).</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m).</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <param name="time">Time (min). Must be >= 0.</param>
    ''' <returns>Drag coefficient (m/2). Returns NaN if Dist or time is < 0.</returns>
    ''' <remarks>Overload for general application programs.</remarks>
    Friend Function DragCoefficient(ByVal AY As Double, ByVal WP As Double, _
        ByVal dist As Double, ByVal time As Double) As Double
        ' The scalar result comes first. It stands when there is no DataSet or no table at this
        ' time, and is replaced otherwise.
        DragCoefficient = DragCoefficient(AY, WP)
        If mRoughnessDataSet IsNot Nothing Then
            Dim u As VaryByLoc = mRoughnessDataSet.VaryByLocAtTime(time)
            If u IsNot Nothing Then
                Dim Urow As DataRow = Nothing
                Dim Drow As DataRow = Nothing
                ' The rows bracketing dist go to the subclass override, which interpolates between
                ' them.
                u.BoundingRows(dist, Urow, Drow)
                DragCoefficient = DragCoefficient(AY, WP, dist, Urow, Drow)
            End If
        End If
    End Function
    ''' <summary>
    ''' Calculates drag coefficient gradient for total channel wetted perimeter and 
    ''' cross-sectional area at distance.
    ''' </summary>
    ''' <param name="B">Channel width at Y=0 (m). Must be > 0.</param>
    ''' <param name="AY">Cross sectional area at Y (m^2). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m). Must be > 0.</param>
    ''' <param name="dWPdY">Wetted perimeter gradient at Y.</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <returns>First derivative of drag coefficient wrt Y. Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Public Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, _
        ByVal WP As Double, ByVal dWPdY As Double, ByVal dist As Double) As Double
        DragCoefficientDY = DragCoefficientDY(B, AY, WP, dWPdY, dist, 0.0#)
    End Function
    ''' <summary>
    ''' Calculates drag coefficient gradient for total channel wetted perimeter and 
    ''' cross-sectional area at distance and time.
    ''' </summary>
    ''' <param name="B">Channel width at Y=0 (m). Must be > 0.</param>
    ''' <param name="AY">Cross sectional area at Y (m^2). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m). Must be > 0.</param>
    ''' <param name="dWPdY">Wetted perimeter gradient at Y.</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <param name="time">Time at which parameters are required. Must be >= 0.</param>
    ''' <returns>Drag coefficient gradient. Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Friend Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, _
        ByVal WP As Double, ByVal dWPdY As Double, ByVal dist As Double, _
        ByVal time As Double) As Double
        ' Same fallback as DragCoefficient: the scalar value unless a table exists for this time.
        DragCoefficientDY = DragCoefficientDY(B, AY, WP, dWPdY)
        If mRoughnessDataSet IsNot Nothing Then
            Dim u As VaryByLoc = mRoughnessDataSet.VaryByLocAtTime(time)
            If u IsNot Nothing Then
                Dim Urow As DataRow = Nothing
                Dim Drow As DataRow = Nothing
                u.BoundingRows(dist, Urow, Drow)
                DragCoefficientDY = DragCoefficientDY(B, AY, WP, dWPdY, dist, Urow, Drow)
            End If
        End If
    End Function
    ''' <summary>
    ''' Calculates channel conductance at Y for total wetted perimeter and total 
    ''' channel cross sectional area at distance.
    ''' </summary>
    ''' <param name="AY">Cross sectional area at Y (m^2).</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m).</param>
    ''' <param name="dist">Distance upstream of xwhere parameters are required. Must be >= 0.</param>
    ''' <returns>Conveyance (m^2.5). Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Public Function Conveyance(ByVal AY As Double, ByVal WP As Double, _
               ByVal dist As Double) As Double
        Conveyance = Conveyance(AY, WP, dist, 0.0#)
    End Function
    ''' <summary>
    ''' Calculates channel conductance at Y for total wetted perimeter and total 
    ''' channel cross sectional area at distance and time.
    ''' </summary>
    ''' <param name="AY">Cross sectional area at Y (m^2).</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m).</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <param name="time">Time at which parameters are required. Must be >= 0.</param>
    ''' <returns>Conveyance (m^2.5). Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Friend Function Conveyance(ByVal AY As Double, ByVal WP As Double, _
        ByVal dist As Double, ByVal time As Double) As Double
        ' Same fallback as DragCoefficient: the scalar value unless a table exists for this time.
        Conveyance = Conveyance(AY, WP)
        If mRoughnessDataSet IsNot Nothing Then
            Dim u As VaryByLoc = mRoughnessDataSet.VaryByLocAtTime(time)
            If u IsNot Nothing Then
                Dim Urow As DataRow = Nothing
                Dim Drow As DataRow = Nothing
                u.BoundingRows(dist, Urow, Drow)
                Conveyance = Conveyance(AY, WP, dist, Urow, Drow)
            End If
        End If

    End Function
    ''' <summary>
    ''' Calculates gradient of channel conveyance at Y for total wetted perimeter and 
    ''' total channel cross sectional area at distance.
    ''' </summary>
    ''' <param name="B">Channel width at Y=0 (m). Must be > 0.</param>
    ''' <param name="AY">Cross sectional area at Y (m^2). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m). Must be > 0.</param>
    ''' <param name="dWPdY">Wetted perimeter change with change in surface Y (m).</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <returns>Gradient of conveyance (m^2.5). Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Public Function ConveyanceDY(ByVal B As Double, ByVal AY As Double, _
        ByVal WP As Double, ByVal dWPdY As Double, ByVal dist As Double) As Double
        ConveyanceDY = ConveyanceDY(B, AY, WP, dWPdY, dist, 0.0#)
    End Function
    ''' <summary>
    ''' Calculates gradient of channel conveyance at Y for total wetted perimeter and 
    ''' total channel cross sectional area at distance and time.
    ''' </summary>
    ''' <param name="B">Channel width at Y=0 (m). Must be > 0.</param>
    ''' <param name="AY">Cross sectional area at Y (m^2). Must be > 0.</param>
    ''' <param name="WP">Wetted perimeter at Y including depression width (m). Must be > 0.</param>
    ''' <param name="dWPdY">Wetted perimeter change with change in surface Y (m).</param>
    ''' <param name="dist">Distance upstream of x where parameters are required. Must be >= 0.</param>
    ''' <param name="time">Time (min). Must be >= 0.</param>
    ''' <returns>Gradient of conveyance (m^2.5). Returns NaN if Dist is < 0.</returns>
    ''' <remarks></remarks>
    Friend Function ConveyanceDY(ByVal B As Double, _
    ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
    ByVal dist As Double, ByVal time As Double) As Double
        ' Same fallback as DragCoefficient: the scalar value unless a table exists for this time.
        ConveyanceDY = ConveyanceDY(B, AY, WP, dWPdY)
        If mRoughnessDataSet IsNot Nothing Then
            Dim u As VaryByLoc = mRoughnessDataSet.VaryByLocAtTime(time)
            If u IsNot Nothing Then
                Dim Urow As DataRow = Nothing
                Dim Drow As DataRow = Nothing
                u.BoundingRows(dist, Urow, Drow)
                ConveyanceDY = ConveyanceDY(B, AY, WP, dWPdY, dist, Urow, Drow)
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns a string of tool-tip text that can be used in a user interface.
    ''' </summary>
    ''' <param name="dist">The distance for which to formulate the text.</param>
    ''' <returns>Formatted tool tip text.</returns>
    Public Overridable Function Tooltip(ByVal dist As Double) As String
        Dim r As String = String.Empty
        Try
            Dim rd As ReadOnlyCollection(Of Double) = RoughnessDists()
            ' Contains uses exact Double equality, so 10.0 matches a table distance of 10.0 but
            ' 10.0000001 does not. Only the first table's distances are searched.
            If rd.Contains(dist) Then
                r = "Roughness parameters changing"
            End If
        Catch ex As Exception
            'Fail quietly.
        End Try
        Return r
    End Function
    ''' <summary>
    ''' Validates roughness properties.
    ''' </summary>
    ''' <returns>True if valid.</returns>
    Public Overridable Function ValidateProperties() As Boolean
        ' Density is checked even when VegDensityIsEnabled is False.
        If Not SrfrAPI.ValidateVegDensity(VegDensity) Then Return False
        Return True
    End Function


#Region " Shared"

    ''' <summary>
    ''' Validates roughness variations.
    ''' </summary>
    ''' <param name="dataSet">VaryByLocTime DataSet containing VaryByLoc roughness tables.</param>
    ''' <returns>True if valid.</returns>
    ''' <remarks>Tests each n (Manning) or a or b (McWhorter).</remarks>
    Protected Shared Function ValidateRoughnessVariations(ByVal dataSet As VaryByLocTime) As Boolean
        ' The structural check runs first; per-table checks run only when it passes.
        If VaryByLocTime.Validate(dataSet) Then
            For Each u As VaryByLoc In dataSet.Tables
                If u.Columns.Contains("Dist (m)") Then
                    ' Starting just below zero lets a first distance of exactly 0 pass the strict
                    ' test. The marker resets for each table. Example: distances 0, 10, 10 fail on
                    ' the third row because 10 < 10 is false, so duplicates are rejected.
                    Dim mLastDist As Double = -[Double].Epsilon
                    For Each row As DataRow In u.Rows
                        Dim dist As Double = CDbl(row.Item("Dist (m)"))
                        ' A distance failing ValidateL gets InvalidVaryByLocTime, while a distance
                        ' out of order gets InvalidParameter.
                        If SrfrAPI.ValidateL(dist) Then
                            If mLastDist < dist Then
                                mLastDist = dist
                            Else
                                SrfrAPI.SrfrErrorMsg = "Roughness variations '" & _
                                    "Dist (m)" & "' do not increase monotonically"
                                SrfrAPI.SrfrErrorCode = _
                                    SrfrAPI.SrfrErrorCodes.InvalidParameter
                                Return False
                            End If
                        Else
                            SrfrAPI.SrfrErrorMsg = "Roughness variations: " _
                                & SrfrAPI.SrfrErrorMsg
                            SrfrAPI.SrfrErrorCode = _
                                SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                            Return False
                        End If
                    Next row
                Else
                    SrfrAPI.SrfrErrorMsg = "Roughness variations does not contain '" _
                         & "Dist (m)" & "' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If

                ' The density column is optional. When present, every row is checked, even when
                ' VegDensityIsEnabled is False.
                If u.Columns.Contains(sVegDensityM) Then
                    For Each row As DataRow In u.Rows
                        Dim mValue As Double = CDbl(row.Item(sVegDensityM))
                        If Not SrfrAPI.ValidateVegDensity(mValue) Then
                            SrfrAPI.SrfrErrorMsg = "Roughness variations:" & _
                                SrfrAPI.SrfrErrorMsg
                            Return False
                        End If
                    Next row
                End If
            Next u
        Else
            SrfrAPI.SrfrErrorMsg = "Roughness variations: " _
                & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        Return True

    End Function

#End Region

#End Region

End Class
