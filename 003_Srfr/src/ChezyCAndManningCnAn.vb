''' <summary>
''' Represents a Chezy C hydraulic roughness property
''' </summary>
Public Class ChezyC
    Inherits Roughness

#Region "private data"
    ''' <summary>
    ''' This is the column name for Chezy C in roughness tables. Table creation, interpolation and
    ''' validation all look the column up by this string, so a table whose column has any other name
    ''' fails validation.
    ''' </summary>
    Public Const sChezyC As String = "ChezyC"
    Protected mChezyC As Double  'Chezy C value
#End Region

#Region "constructors"
    ''' <summary>
    ''' Creates an instance of Chezy C roughness
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This is the default until d is set. ValidateProperties checks it through ValidateChezy.
        mChezyC = 1.0
    End Sub

#End Region

#Region "public properties"
    ''' <summary>
    ''' Chezy C value
    ''' </summary>
    Public Property d() As Double
        Get
            Return mChezyC
        End Get
        Set(ByVal value As Double)
            mChezyC = value
        End Set
    End Property
#End Region


#Region "public and overridable methods"


    ''' <summary>
    ''' Adds a roughness table to an existing roughness data set, RoughnessDataSet
    ''' </summary>
    ''' <param name="type">Location type of the table to be added</param>
    ''' <param name="time">Time of the table to be added</param>
    ''' <returns>Returns empty roughness table</returns>
    Public Overrides Function AddRoughnessTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        ' The base call creates the table and its leading columns. Chezy C and vegetation density
        ' are appended after them, in that order.
        Dim table As VaryByLoc = MyBase.AddRoughnessTable(type, time)

        Dim column As DataColumn = Nothing
        column = table.Columns.Add(sChezyC, GetType(Double))
        ' Each column is tagged with the distance interpolation mode that is in effect when the
        ' column is created.
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = table.Columns.Add(sVegDensityM, GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        Return table

    End Function

    ''' <summary>
    ''' Creates an empty roughness table at 0.0 time.  Used for roughness variations.
    ''' </summary>
    ''' <param name="type">Location type of the table to be created</param>
    ''' <returns>Returns empty roughness table</returns>
    ''' <remarks>Should not be called directly by user</remarks>
    Public Overrides Function DefaultRoughnessVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        ' The base call builds the table at time 0.0. The same two columns are then appended as in
        ' AddRoughnessTable, so default tables and added tables have the same layout.
        Dim table As VaryByLoc = MyBase.DefaultRoughnessVariations(type)

        'Add columns
        Dim column As DataColumn = Nothing
        column = table.Columns.Add(sChezyC, GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = table.Columns.Add(sVegDensityM, GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        'Add constant values
        Dim row As DataRow = table.NewRow()
        ' The single row puts 0.0 in the first column, which the base creates, and holds the
        ' scalar values. Until it is edited, the table gives the same roughness as the constant
        ' path.
        row.Item(0) = 0.0
        row.Item(sChezyC) = d
        ' VegDensity is written even when vegetation drag is disabled. The computations pass 0.0
        ' instead while it is off.
        row.Item(sVegDensityM) = VegDensity
        table.Rows.Add(row)

        Return table

    End Function

    ''' <summary>
    ''' Calculates roughness properties including drag coefficient, drag coefficient derivative, conveyance and conveyance derivative.
    ''' </summary>
    ''' <param name="B">Principal structural dimension (u/s and d/s water depths if zcUnitweir)</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <param name="CD">Calculated drag coefficient</param>
    ''' <param name="dCDdY">Calculated drag coefficient derivative</param>
    ''' <param name="CNV">Calculated conveyance</param>
    ''' <param name="dCNVdY">Calculated conveyance derivative</param>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' in-channel Cn values, without roughness variations</remarks>
    Public Overrides Sub RoughnessProperties(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, ByRef CD As Double, ByRef dCDdY As Double, ByRef CNV As Double, ByRef dCNVdY As Double)
        ' This is the constant-roughness path. It reads the scalar Chezy C and never the table.
        Dim dCh As Double = d
        Dim dVegDensityM As Double = 0.0

        ' Density stays 0.0 unless vegetation drag is enabled, so a stored density has no effect
        ' while it is disabled.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        ' Optimized fills all four outputs in one API call. Otherwise each output comes from its
        ' own call. Both branches must fill the same four ByRef outputs from the same inputs, so a
        ' change to one branch needs the matching change in the other.
        If SrfrAPI.Optimized Then
            SrfrAPI.ChezyRoughnessProperties(B, AY, WP, dWPdY, dCh, dVegDensityM, CD, dCDdY, CNV, dCNVdY)
        Else
            CD = SrfrAPI.ChezyDragCoefficient(AY, WP, dCh, dVegDensityM)
            dCDdY = SrfrAPI.ChezyDragCoefficientDY(B, AY, WP, dWPdY, dCh, dVegDensityM)
            CNV = SrfrAPI.ChezyConveyance(AY, WP, dCh, dVegDensityM)
            dCNVdY = SrfrAPI.ChezyConveyanceDY(B, AY, WP, dWPdY, dCh, dVegDensityM)
        End If
    End Sub


    ''' <summary>
    ''' Calculates roughness properties including drag coefficient, drag coeffficient derivative, conveyance and conveyance derivative.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="uRow">Value at upstream data table location</param>
    ''' <param name="dRow">Value at downstream data table location</param>
    ''' <param name="CD">Calculated drag coefficient</param>
    ''' <param name="dCDdY">Calculated drag coefficient derivative</param>
    ''' <param name="CNV">Calculated conveyance</param>
    ''' <param name="dCNVdY">Calculated conveyance derivative</param>
    ''' <remarks>Internal function used to calculate in-channel Cn values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Sub RoughnessProperties(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, ByVal dist As Double, ByVal uRow As DataRow, ByVal dRow As DataRow, ByRef CD As Double, ByRef dCDdY As Double, ByRef CNV As Double, ByRef dCNVdY As Double)

        ' This is the table path. Chezy C is interpolated at dist between the upstream and
        ' downstream rows. The density column is read only when vegetation drag is enabled.
        Try
            Dim dCh As Double = VaryByLoc.Interpolate(dist, sChezyC, mDistInterpolation, uRow, dRow)
            Dim dVegDensityM As Double = 0.0
            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, uRow, dRow)
            End If

            If SrfrAPI.Optimized Then
                SrfrAPI.ChezyRoughnessProperties(B, AY, WP, dWPdY, dCh, dVegDensityM, CD, dCDdY, CNV, dCNVdY)
            Else
                CD = SrfrAPI.ChezyDragCoefficient(AY, WP, dCh, dVegDensityM)
                dCDdY = SrfrAPI.ChezyDragCoefficientDY(B, AY, WP, dWPdY, dCh, dVegDensityM)
                CNV = SrfrAPI.ChezyConveyance(AY, WP, dCh, dVegDensityM)
                dCNVdY = SrfrAPI.ChezyConveyanceDY(B, AY, WP, dWPdY, dCh, dVegDensityM)
            End If
        Catch e As Exception

            ' Any failure, from interpolation or from the API, is rethrown as a plain Exception
            ' named after this method. The original error is kept as InnerException.
            Throw New Exception("ChezyC:RoughnessProperties()", e)
        End Try
    End Sub

    ''' <summary>
    ''' Calculates drag coefficient based on flow properties.
    ''' </summary>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <returns>CD, drag coefficient value</returns>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' Cn values, without roughness variations</remarks>
    Public Overrides Function DragCoefficient(ByVal AY As Double, ByVal WP As Double) As Double
        Dim CD As Double
        Dim dCh As Double = d
        Dim dVegDensityM As Double = 0.0

        ' These are the same inputs RoughnessProperties passes, so this single result matches the
        ' combined call's CD.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        CD = SrfrAPI.ChezyDragCoefficient(AY, WP, dCh, dVegDensityM)
        Return CD
    End Function

    ''' <summary>
    ''' Calculates drag coefficient based on flow properties at specified distance location.
    ''' </summary>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="Urow">Value at upstream data table location</param>
    ''' <param name="Drow">Value at downstream data table location</param>
    ''' <returns>CD, drag coefficient value</returns>
    ''' <remarks>Internal function used to calculate in-channel drag coefficient values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Function DragCoefficient(ByVal AY As Double, ByVal WP As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' NaN is only a starting value. A failure rethrows, so NaN never comes back from the catch
        ' path.
        Dim CD As Double = Double.NaN

        Try
            Dim dCh As Double = VaryByLoc.Interpolate(dist, sChezyC, mDistInterpolation, Urow, Drow)
            Dim dVegDensityM As Double = 0.0
            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If

            CD = SrfrAPI.ChezyDragCoefficient(AY, WP, dCh, dVegDensityM)

        Catch e As Exception
            Throw New Exception("ChezyC:DragCoefficient()", e)
        End Try

        Return CD
    End Function

    ''' <summary>
    ''' Calculates drag coefficient derivative based on flow properties.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <returns>CD, drag coefficient derivative value</returns>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' in-channel Cn values, without roughness variations</remarks>
    Public Overrides Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double) As Double
        Dim CD As Double

        Dim dCh As Double = d
        Dim dVegDensityM As Double = 0.0
        ' Density is forced to 0.0 while vegetation drag is disabled, as in the other
        ' constant-path methods.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        CD = SrfrAPI.ChezyDragCoefficientDY(B, AY, WP, dWPdY, dCh, dVegDensityM)
        Return CD
    End Function

    ''' <summary>
    ''' Calculates drag coefficient derivative based on flow properties at specified distance location.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="Urow">Value at upstream data table location</param>
    ''' <param name="Drow">Value at downstream data table location</param>
    ''' <returns>CD, drag coefficient derivative value</returns>
    ''' <remarks>Internal function used to calculate in-channel drag coefficient derivative values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' NaN is only a starting value. Any failure rethrows with this method's name.
        Dim CD As Double = Double.NaN

        Try
            Dim dCh As Double = VaryByLoc.Interpolate(dist, sChezyC, mDistInterpolation, Urow, Drow)
            Dim dVegDensityM As Double = 0.0
            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If

            CD = SrfrAPI.ChezyDragCoefficientDY(B, AY, WP, dWPdY, dCh, dVegDensityM)

        Catch e As Exception
            Throw New Exception("ChezyC:DragCoefficientDY()", e)
        End Try

        Return CD
    End Function

    ''' <summary>
    ''' Calculates conveyance based on flow properties.
    ''' </summary>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <returns>Conveyance value</returns>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' Cn values, without roughness variations</remarks>
    Public Overrides Function Conveyance(ByVal AY As Double, ByVal WP As Double) As Double
        Dim dConveyance As Double
        Dim dCh As Double = d
        Dim dVegDensityM As Double = 0.0
        ' Density is forced to 0.0 while vegetation drag is disabled, as in the other
        ' constant-path methods.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        dConveyance = SrfrAPI.ChezyConveyance(AY, WP, dCh, dVegDensityM)
        Return dConveyance
    End Function

    ''' <summary>
    ''' Calculates conveyance based on flow properties at specified distance location.
    ''' </summary>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="Urow">Value at upstream data table location</param>
    ''' <param name="Drow">Value at downstream data table location</param>
    ''' <returns>Conveyance value</returns>
    ''' <remarks>Internal function used to calculate in-channel conveyance values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Function Conveyance(ByVal AY As Double, ByVal WP As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' NaN is only a starting value. Any failure rethrows with this method's name.
        Dim dConveyance As Double = Double.NaN

        Try
            Dim dCh As Double = VaryByLoc.Interpolate(dist, sChezyC, mDistInterpolation, Urow, Drow)
            Dim dVegDensityM As Double = 0.0
            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If

            dConveyance = SrfrAPI.ChezyConveyance(AY, WP, dCh, dVegDensityM)

        Catch e As Exception
            Throw New Exception("ChezyC:Conveyance()", e)
        End Try

        Return dConveyance
    End Function

    ''' <summary>
    ''' Calculates conveyance derivative based on flow properties.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <returns>Conveyance derivative value</returns>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' Cn values, without roughness variations</remarks>
    Public Overrides Function ConveyanceDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double) As Double
        Dim dConveyanceDY As Double
        Dim dCh As Double = d
        Dim dVegDensityM As Double = 0.0
        ' Density is forced to 0.0 while vegetation drag is disabled, as in the other
        ' constant-path methods.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        dConveyanceDY = SrfrAPI.ChezyConveyanceDY(B, AY, WP, dWPdY, dCh, dVegDensityM)
        Return dConveyanceDY
    End Function

    ''' <summary>
    ''' Calculates conveyance derivative based on flow properties at specified distance location.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="Urow">Value at upstream data table location</param>
    ''' <param name="Drow">Value at downstream data table location</param>
    ''' <returns>Conveyance derivative value</returns>
    ''' <remarks>Internal function used to calculate in-channel conveyance derivative values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Function ConveyanceDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' NaN is only a starting value. Any failure rethrows with this method's name.
        Dim dConveyanceDY As Double = Double.NaN

        Try
            Dim dCh As Double = VaryByLoc.Interpolate(dist, sChezyC, mDistInterpolation, Urow, Drow)
            Dim dVegDensityM As Double = 0.0
            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If

            dConveyanceDY = SrfrAPI.ChezyConveyanceDY(B, AY, WP, dWPdY, dCh, dVegDensityM)

        Catch e As Exception
            Throw New Exception("ChezyC:ConveyanceDY()", e)
        End Try
        Return dConveyanceDY
    End Function
#End Region

#Region "public functions"

    ''' <summary>
    ''' Validates roughness and vegetation resistance properties.
    ''' </summary>
    ''' <returns>True if roughness and vegetation resistance properties are valid, 
    ''' false otherwise (SrfrAPI.SrfrErrorCode and SrfrAPI.SrfrErrorMsg contain details)</returns>
    Public Overrides Function ValidateProperties() As Boolean
        ' The base properties are checked first. The first failure stops validation and leaves its
        ' error code and message in SrfrAPI.
        If Not MyBase.ValidateProperties() Then Return False

        ' The scalar value is checked even when a table exists, because the constant-path methods
        ' still read d.
        If Not SrfrAPI.ValidateChezy(d) Then Return False

        ' With no table, roughness is constant and there is nothing more to check.
        If Not (RoughnessDataSet Is Nothing) Then
            If Not ValidateRoughnessVariations(RoughnessDataSet) Then Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Validate Chezy C roughness variations against current inflow and time maximums.
    ''' </summary>
    ''' <param name="dataSet">data set containing roughness variations to be validated</param>
    ''' <returns>True if roughness variations are valid, false otherwise (SrfrAPI.SrfrErrorCode 
    ''' and SrfrAPI.SrfrErrorMsg contain details)</returns>
    Protected Shared Function ValidateRoughnessVariations(ByVal dataSet As VaryByLocTime) As Boolean
        ' The base version is named explicitly because this Shared function hides it by name. Base
        ' checks run before any column check.
        If Roughness.ValidateRoughnessVariations(dataSet) = True Then
            For Each table As VaryByLoc In dataSet.Tables
                ' Every table must have the Chezy C column. The vegetation density column is not
                ' checked here.
                If table.Columns.Contains(sChezyC) Then

                    ' Validation stops at the first invalid row, and a table with no rows passes.
                    ' CDbl throws InvalidCastException on a DBNull cell instead of returning
                    ' False.
                    For Each row As DataRow In table.Rows
                        Dim dC As Double = CDbl(row.Item(sChezyC))
                        If Not SrfrAPI.ValidateChezy(dC) Then
                            ' The validator's own message is kept, with a prefix that names where
                            ' it came from.
                            SrfrAPI.SrfrErrorMsg = "Roughness variations: " & SrfrAPI.SrfrErrorMsg
                            Return False
                        End If
                    Next
                Else
                    ' A missing column sets its own error code, so callers can tell it apart from
                    ' a bad value.
                    SrfrAPI.SrfrErrorMsg = "Roughness variations does not contain 'ChezyC' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If

            Next
        Else
            ' The base failure has already set the code and message. Only a prefix is added here.
            SrfrAPI.SrfrErrorMsg = "Chezy C: " & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        ' This is also reached when the data set holds no tables.
        Return True
    End Function

#End Region

End Class

''' <summary>
''' Represents a Manning Cn An hydraulic roughness parameters.
''' </summary>
Public Class ManningCnAn
    Inherits Roughness

#Region "private data"
    ''' <summary>
    ''' Cn and An below are the column names used for table lookup, interpolation and validation. A
    ''' table must use these exact strings.
    ''' </summary>
    Public Const sManningCnAn As String = "ManningCnAn" 'class name
    Public Const sCn As String = "Cn"
    Public Const sAn As String = "An"
    Protected mCn As Double
    Protected mAn As Double

#End Region

#Region "constructors"
    Public Sub New()
        MyBase.New()

        ' These defaults are used until Cn and An are set. ValidateProperties checks both.
        mCn = 0.04
        mAn = 0.0
    End Sub

#End Region

#Region "public properties"
    ''' <summary>
    ''' Manning Cn value
    ''' </summary>
    Public Property Cn() As Double
        Get
            Return mCn
        End Get
        Set(ByVal value As Double)
            mCn = value
        End Set
    End Property

    ''' <summary>
    ''' Manning An value
    ''' </summary>
    Public Property An() As Double
        Get
            Return mAn
        End Get
        Set(ByVal value As Double)
            mAn = value
        End Set
    End Property

#End Region

#Region "public and overridable functions"


    ''' <summary>
    ''' Adds a new roughness table to the existing roughness data set.
    ''' </summary>
    ''' <param name="type">Type of location</param>
    ''' <param name="time">Time of table</param>
    ''' <returns>Returns empty roughness table with new Manning Cn, An and vegetation resistance columns. 
    ''' Additional table columns created in a derived class are not added.</returns>
    Public Overrides Function AddRoughnessTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim table As VaryByLoc = MyBase.AddRoughnessTable(type, time)

        Dim column As DataColumn = Nothing

        ' This is an exact type test, not TypeOf. A subclass gets only the base columns here, with
        ' no Cn, An or vegetation density, and must add the columns its own computations read.
        If Me.GetType() Is GetType(ManningCnAn) Then 'don't create for subclasses
            column = table.Columns.Add(sCn, GetType(Double))
            column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            column = table.Columns.Add(sAn, GetType(Double))
            column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            column = table.Columns.Add(sVegDensityM, GetType(Double))
            column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        End If

        Return table

    End Function

    ''' <summary>
    ''' Creates an empty roughness table at 0.0 time.  Used for roughness variations.
    ''' </summary>
    ''' <param name="type">Location type of the table to be created</param>
    ''' <returns>Returns empty roughness table with new Manning Cn, An and vegetation resistance columns. 
    ''' Additional table columns created in a derived class are not added.</returns>
    ''' <remarks>Should not be called directly by user</remarks>
    Public Overrides Function DefaultRoughnessVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim table As VaryByLoc = MyBase.DefaultRoughnessVariations(type)

        'Add columns
        Dim column As DataColumn = Nothing

        ' The same exact-type rule applies. For a subclass, the table comes back without Manning
        ' columns and without the constant row.
        If Me.GetType() Is GetType(ManningCnAn) Then 'don't create for subclasses
            column = table.Columns.Add(sCn, GetType(Double))
            column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            column = table.Columns.Add(sAn, GetType(Double))
            column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            column = table.Columns.Add(sVegDensityM, GetType(Double))
            column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

            'Add constant values
            Dim row As DataRow = table.NewRow()
            ' The single row puts 0.0 in the first column, which the base creates, and holds the
            ' scalar values. Until it is edited, the table gives the same roughness as the
            ' constant path.
            row.Item(0) = 0.0
            row.Item(sCn) = Me.Cn
            row.Item(sAn) = Me.An
            row.Item(sVegDensityM) = Me.VegDensity
            table.Rows.Add(row)
        End If

        Return table
    End Function

    ''' <summary>
    ''' Calculates roughness properties including drag coefficient, drag coefficient derivative, conveyance and conveyance derivative.
    ''' </summary>
    ''' <param name="B">Principal structural dimension (u/s and d/s water depths if zcUnitweir)</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <param name="CD">Calculated drag coefficient</param>
    ''' <param name="dCDdY">Calculated drag coefficient derivative</param>
    ''' <param name="CNV">Calculated conveyance</param>
    ''' <param name="dCNVdY">Calculated conveyance derivative</param>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' in-channel Cn values, without roughness variations</remarks>
    Public Overrides Sub RoughnessProperties(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, ByRef CD As Double, ByRef dCDdY As Double, ByRef CNV As Double, ByRef dCNVdY As Double)
        ' This is the constant-roughness path. It uses the scalar Cn and An and never the table.
        Dim dCN As Double = Cn
        Dim dAN As Double = An
        Dim dVegDensityM As Double = 0.0

        ' Density stays 0.0 unless vegetation drag is enabled, so a stored density has no effect
        ' while it is disabled.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        ' Optimized fills all four outputs in one API call. Otherwise each output comes from its
        ' own call. Both branches must fill the same four ByRef outputs, so a change to one branch
        ' needs the matching change in the other.
        If SrfrAPI.Optimized Then
            SrfrAPI.ManningRoughnessProperties(B, AY, WP, dWPdY, dCN, dAN, dVegDensityM, CD, dCDdY, CNV, dCNVdY)
        Else
            CD = SrfrAPI.ManningDragCoefficient(AY, WP, dCN, dAN, dVegDensityM)
            dCDdY = SrfrAPI.ManningDragCoefficientDY(B, AY, WP, dWPdY, dCN, dAN, dVegDensityM)
            CNV = SrfrAPI.ManningConveyance(AY, WP, dCN, dAN, dVegDensityM)
            dCNVdY = SrfrAPI.ManningConveyanceDY(B, AY, WP, dWPdY, dCN, dAN, dVegDensityM)
        End If

    End Sub

    ''' <summary>
    ''' Calculates roughness properties including drag coefficient, drag coeffficient derivative, conveyance and conveyance derivative.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="uRow">Value at upstream data table location</param>
    ''' <param name="dRow">Value at downstream data table location</param>
    ''' <param name="CD">Calculated drag coefficient</param>
    ''' <param name="dCDdY">Calculated drag coefficient derivative</param>
    ''' <param name="CNV">Calculated conveyance</param>
    ''' <param name="dCNVdY">Calculated conveyance derivative</param>
    ''' <remarks>Internal function used to calculate in-channel Cn values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Sub RoughnessProperties(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
                                                        ByVal dist As Double, ByVal uRow As DataRow, ByVal dRow As DataRow, ByRef CD As Double, _
                                                        ByRef dCDdY As Double, ByRef CNV As Double, ByRef dCNVdY As Double)

        ' This is the table path. Cn and An are always interpolated at dist between the two rows.
        ' Density is read only when vegetation drag is enabled.
        Try
            Dim dCN As Double = VaryByLoc.Interpolate(dist, sCn, mDistInterpolation, uRow, dRow)
            Dim dAN As Double = VaryByLoc.Interpolate(dist, sAn, mDistInterpolation, uRow, dRow)

            Dim dVegDensityM As Double = 0.0
            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, uRow, dRow)
            End If

            If SrfrAPI.Optimized Then
                SrfrAPI.ManningRoughnessProperties(B, AY, WP, dWPdY, dCN, dAN, dVegDensityM, CD, dCDdY, CNV, dCNVdY)
            Else
                CD = SrfrAPI.ManningDragCoefficient(AY, WP, dCN, dAN, dVegDensityM)
                dCDdY = SrfrAPI.ManningDragCoefficientDY(B, AY, WP, dWPdY, dCN, dAN, dVegDensityM)
                CNV = SrfrAPI.ManningConveyance(AY, WP, dCN, dAN, dVegDensityM)
                dCNVdY = SrfrAPI.ManningConveyanceDY(B, AY, WP, dWPdY, dCN, dAN, dVegDensityM)
            End If

        Catch e As Exception

            ' Any failure is rethrown as a plain Exception named after this method. The cause is
            ' kept as InnerException.
            Throw New Exception("ManningCnAn:RoughnessProperties()", e)
        End Try
    End Sub

    ''' <summary>
    ''' Calculates drag coefficient based on flow properties.
    ''' </summary>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <returns>CD, drag coefficient value</returns>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' Cn values, without roughness variations</remarks>
    Public Overrides Function DragCoefficient(ByVal AY As Double, ByVal WP As Double) As Double
        Dim CD As Double
        Dim dManningCn As Double = Cn
        Dim dManningAn As Double = An
        Dim dVegDensityM As Double = 0.0

        ' These are the same inputs RoughnessProperties passes, so this single result matches the
        ' combined call's CD.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        CD = SrfrAPI.ManningDragCoefficient(AY, WP, dManningCn, dManningAn, dVegDensityM)
        Return CD
    End Function


    ''' <summary>
    ''' Calculates drag coefficient based on flow properties at specified distance location.
    ''' </summary>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="Urow">Value at upstream data table location</param>
    ''' <param name="Drow">Value at downstream data table location</param>
    ''' <returns>CD, drag coefficient value</returns>
    ''' <remarks>Internal function used to calculate in-channel drag coefficient values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Function DragCoefficient(ByVal AY As Double, ByVal WP As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' NaN is only a starting value. A failure rethrows, so NaN never comes back from the catch
        ' path.
        Dim CD As Double = Double.NaN

        Try
            Dim dManningCn As Double = VaryByLoc.Interpolate(dist, sCn, mDistInterpolation, Urow, Drow)
            Dim dManningAn As Double = VaryByLoc.Interpolate(dist, sAn, mDistInterpolation, Urow, Drow)
            Dim dVegDensityM As Double = 0.0

            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If

            CD = SrfrAPI.ManningDragCoefficient(AY, WP, dManningCn, dManningAn, dVegDensityM)

        Catch e As Exception
            Throw New Exception("ManningCnAn:DragCoefficient()", e)
        End Try

        Return CD
    End Function


    ''' <summary>
    ''' Calculates drag coefficient derivative based on flow properties.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <returns>CD, drag coefficient derivative value</returns>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' in-channel Cn values, without roughness variations</remarks>
    Public Overrides Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double) As Double
        Dim CD As Double
        Dim dManningCn As Double = Cn
        Dim dManningAn As Double = An
        Dim dVegDensityM As Double = 0.0

        ' Density is forced to 0.0 while vegetation drag is disabled, as in the other
        ' constant-path methods.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        CD = SrfrAPI.ManningDragCoefficientDY(B, AY, WP, dWPdY, dManningCn, dManningAn, dVegDensityM)
        Return CD
    End Function

    ''' <summary>
    ''' Calculates drag coefficient derivative based on flow properties at specified distance location.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="Urow">Value at upstream data table location</param>
    ''' <param name="Drow">Value at downstream data table location</param>
    ''' <returns>CD, drag coefficient derivative value</returns>
    ''' <remarks>Internal function used to calculate in-channel drag coefficient derivative values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' NaN is only a starting value. Any failure rethrows with this method's name.
        Dim CD As Double = Double.NaN

        Try
            Dim dManningCn As Double = VaryByLoc.Interpolate(dist, sCn, mDistInterpolation, Urow, Drow)
            Dim dManningAn As Double = VaryByLoc.Interpolate(dist, sAn, mDistInterpolation, Urow, Drow)
            Dim dVegDensityM As Double = 0.0

            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If

            CD = SrfrAPI.ManningDragCoefficientDY(B, AY, WP, dWPdY, dManningCn, dManningAn, dVegDensityM)

        Catch e As Exception
            Throw New Exception("ManningCnAn:DragCoefficientDY()", e)
        End Try
        Return CD
    End Function

    ''' <summary>
    ''' Calculates conveyance based on flow properties.
    ''' </summary>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <returns>Conveyance value</returns>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' Cn values, without roughness variations</remarks>
    Public Overrides Function Conveyance(ByVal AY As Double, ByVal WP As Double) As Double
        Dim dConveyance As Double
        Dim dManningCn As Double = Cn
        Dim dManningAn As Double = An
        Dim dVegDensityM As Double = 0.0
        ' Density is forced to 0.0 while vegetation drag is disabled, as in the other
        ' constant-path methods.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        dConveyance = SrfrAPI.ManningConveyance(AY, WP, dManningCn, dManningAn, dVegDensityM)
        Return dConveyance
    End Function

    ''' <summary>
    ''' Calculates conveyance based on flow properties at specified distance location.
    ''' </summary>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="Urow">Value at upstream data table location</param>
    ''' <param name="Drow">Value at downstream data table location</param>
    ''' <returns>Conveyance value</returns>
    ''' <remarks>Internal function used to calculate in-channel conveyance values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Function Conveyance(ByVal AY As Double, ByVal WP As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' NaN is only a starting value. Any failure rethrows with this method's name.
        Dim dConveyance As Double = Double.NaN

        Try
            Dim dManningCn As Double = VaryByLoc.Interpolate(dist, sCn, mDistInterpolation, Urow, Drow)
            Dim dManningAn As Double = VaryByLoc.Interpolate(dist, sAn, mDistInterpolation, Urow, Drow)
            Dim dVegDensityM As Double = 0.0

            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If

            dConveyance = SrfrAPI.ManningConveyance(AY, WP, dManningCn, dManningAn, dVegDensityM)

        Catch e As Exception
            Throw New Exception("ManningCnAn:Conveyance()", e)
        End Try

        Return dConveyance
    End Function

    ''' <summary>
    ''' Calculates conveyance derivative based on flow properties.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <returns>Conveyance derivative value</returns>
    ''' <remarks>Should not be called directly by user.  This function is used to calculate constant 
    ''' Cn values, without roughness variations</remarks>
    Public Overrides Function ConveyanceDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double) As Double
        Dim dConveyanceDY As Double
        Dim dManningCn As Double = Cn
        Dim dManningAn As Double = An
        Dim dVegDensityM As Double = 0.0
        ' Density is forced to 0.0 while vegetation drag is disabled, as in the other
        ' constant-path methods.
        If VegDensityIsEnabled Then dVegDensityM = VegDensity

        dConveyanceDY = SrfrAPI.ManningConveyanceDY(B, AY, WP, dWPdY, dManningCn, dManningAn, dVegDensityM)
        Return dConveyanceDY
    End Function

    ''' <summary>
    ''' Calculates conveyance derivative based on flow properties at specified distance location.
    ''' </summary>
    ''' <param name="B">Principal structural dimension</param>
    ''' <param name="AY">Area of cross-section</param>
    ''' <param name="WP">Wetted perimeter of cross-section</param>
    ''' <param name="dWPdY">Change in wetted perimeter</param>
    ''' <param name="dist">Distance location of current cross-section</param>
    ''' <param name="Urow">Value at upstream data table location</param>
    ''' <param name="Drow">Value at downstream data table location</param>
    ''' <returns>Conveyance derivative value</returns>
    ''' <remarks>Internal function used to calculate in-channel conveyance derivative values that change 
    ''' between distance locations and/or time</remarks>
    Protected Friend Overrides Function ConveyanceDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' NaN is only a starting value. Any failure rethrows with this method's name.
        Dim dConveyanceDY As Double = Double.NaN

        Try
            Dim dManningCn As Double = VaryByLoc.Interpolate(dist, sCn, mDistInterpolation, Urow, Drow)
            Dim dManningAn As Double = VaryByLoc.Interpolate(dist, sAn, mDistInterpolation, Urow, Drow)
            Dim dVegDensityM As Double = 0.0

            If VegDensityIsEnabled Then
                dVegDensityM = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If

            dConveyanceDY = SrfrAPI.ManningConveyanceDY(B, AY, WP, dWPdY, dManningCn, dManningAn, dVegDensityM)

        Catch e As Exception
            Throw New Exception("ManningCnAn:ConveyanceDY()", e)
        End Try
        Return dConveyanceDY
    End Function

    ''' <summary>
    ''' Validates roughness and vegetation resistance properties.
    ''' </summary>
    ''' <returns>True if roughness and vegetation resistance properties are valid, 
    ''' false otherwise (SrfrAPI.SrfrErrorCode and SrfrAPI.SrfrErrorMsg contain details)</returns>
    Public Overrides Function ValidateProperties() As Boolean
        ' The base properties are checked first. The first failure stops validation and leaves its
        ' error code and message in SrfrAPI.
        If Not MyBase.ValidateProperties() Then Return False

        ' Tables built by this class for a subclass have no Cn or An columns. Subclasses therefore
        ' skip these checks entirely and must validate their own parameters.
        If Me.GetType() Is GetType(ManningCnAn) Then 'don't validate for subclasses
            If Not SrfrAPI.ValidateCn(Me.Cn) Then Return False
            If Not SrfrAPI.ValidateAn(Me.An) Then Return False

            ' With no table, roughness is constant and there is nothing more to check.
            If Not (RoughnessDataSet Is Nothing) Then
                If Not ValidateRoughnessVariations(RoughnessDataSet) Then Return False
            End If

        End If

        Return True

    End Function


    ''' <summary>
    ''' Validate Manning Cn/An roughness variations against current inflow and time maximums.
    ''' </summary>
    ''' <param name="dataSet">Data set containing roughness variations to be validated</param>
    ''' <returns>True if roughness variations are valid, false otherwise (SrfrAPI.SrfrErrorCode 
    ''' and SrfrAPI.SrfrErrorMsg contain details)</returns>
    Protected Shared Function ValidateRoughnessVariations(ByVal dataSet As VaryByLocTime) As Boolean

        ' The base version is named explicitly because this Shared function hides it by name. Base
        ' checks run before any column check.
        If Roughness.ValidateRoughnessVariations(dataSet) = True Then
            For Each table As VaryByLoc In dataSet.Tables
                ' Cn is checked before An, so a table missing both columns reports Cn.
                If table.Columns.Contains(sCn) Then
                    If table.Columns.Contains(sAn) Then

                        ' Each row checks Cn, then An, and the first bad value stops validation. A
                        ' table with no rows passes. CDbl throws InvalidCastException on a DBNull
                        ' cell instead of returning False.
                        For Each row As DataRow In table.Rows
                            Dim dCn As Double = CDbl(row.Item(sCn))
                            If Not SrfrAPI.ValidateCn(dCn) Then
                                ' The validator's own message is kept, with a prefix that names
                                ' where it came from.
                                SrfrAPI.SrfrErrorMsg = "Roughness variations: " & SrfrAPI.SrfrErrorMsg
                                Return False
                            End If

                            Dim dAn As Double = CDbl(row.Item(sAn))
                            If Not SrfrAPI.ValidateAn(dAn) Then
                                SrfrAPI.SrfrErrorMsg = "Roughness variations: " & SrfrAPI.SrfrErrorMsg
                                Return False
                            End If
                        Next
                    Else
                        ' A missing column sets its own error code, so callers can tell it apart
                        ' from a bad value.
                        SrfrAPI.SrfrErrorMsg = "Roughness variations does not contain 'An' column"
                        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                        Return False

                    End If
                Else
                    SrfrAPI.SrfrErrorMsg = "Roughness variations does not contain 'Cn' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If
            Next
        Else
            ' The base failure has already set the code and message. Only a prefix is added here.
            SrfrAPI.SrfrErrorMsg = "Manning Cn/An: " & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        ' This is also reached when the data set holds no tables.
        Return True
    End Function

#End Region

End Class
