''' <summary>
''' Supplies the Sayre-Albertson chi roughness model on top of Roughness by handing a chi value,
''' plus a vegetation density when that option is enabled, to SrfrAPI routines for drag coefficient,
''' conveyance and their depth derivatives. Each calculation has two forms: a uniform one that reads
''' the Chi and VegDensity properties, and a location-varying one that interpolates both values at a
''' distance between an upstream and a downstream DataRow. The table builders add the "Chi (mm)" and
''' vegetation density columns that the interpolating overloads and ValidateRoughnessVariations
''' later read by name.
''' </summary>
Public Class SayreAlbertsonChi
    Inherits Roughness

    Public Const sSayreAlbertsonChi As String = "SayreAlbertsonChi"
    ''' <summary>
    ''' This column name is both written by the table builders and read back by Interpolate and by
    ''' validation, so changing it here changes every lookup at once.
    ''' </summary>
    Public Const sChiMM As String = "Chi (mm)"

    ''' <summary>
    ''' Uniform chi used whenever no per-location row is supplied; it starts at 0.002 and is not
    ''' range-checked until ValidateProperties runs.
    ''' </summary>
    Protected mChi As Double

    Public Sub New()
        mChi = 0.002
    End Sub

    Public Property Chi() As Double
        Get
            Return mChi
        End Get
        Set(ByVal value As Double)
            mChi = value
        End Set
    End Property

    ''' <summary>
    ''' Extends the base table with two Double columns, each tagged with a "DistInterpolation"
    ''' extended property holding mDistInterpolation, so the interpolation mode travels with the
    ''' column; time is passed by reference straight to the base method.
    ''' </summary>
    Public Overrides Function AddRoughnessTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim col As DataColumn
        Dim table As VaryByLoc = MyBase.AddRoughnessTable(type, time)
        col = Nothing
        col = table.Columns.Add(sChiMM, GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        col = table.Columns.Add(sVegDensityM, GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Return table
    End Function

    ''' <summary>
    ''' Builds the same two extra columns as AddRoughnessTable, then seeds one row so that a fresh
    ''' variation table starts out holding the current uniform settings.
    ''' </summary>
    Public Overrides Function DefaultRoughnessVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim col As DataColumn
        Dim table As VaryByLoc = MyBase.DefaultRoughnessVariations(type)
        col = Nothing
        col = table.Columns.Add(sChiMM, GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        col = table.Columns.Add(sVegDensityM, GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Dim row As DataRow = table.NewRow()
        ' Column 0 is the first column the base table defines; setting it to 0.0 places this
        ' single row at the start of the field.
        row(0) = 0.0
        row(sChiMM) = Chi
        row(sVegDensityM) = VegDensity
        table.Rows.Add(row)
        Return table
    End Function

    ''' <summary>
    ''' Uniform form: chi comes from the Chi property, and vegetation density is passed as 0 unless
    ''' VegDensityIsEnabled, so a stored density has no effect while the option is off.
    ''' </summary>
    Public Overrides Sub RoughnessProperties(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
                                             ByRef CD As Double, ByRef dCDdY As Double, ByRef CNV As Double, ByRef dCNVdY As Double)
        Dim chiValue As Double = Chi
        Dim vegDensityValue As Double = 0
        If VegDensityIsEnabled Then
            vegDensityValue = VegDensity
        End If
        ' Optimized mode fills all four outputs with one combined call; otherwise four separate
        ' calls receive the same arguments, so both paths must stay fed identically.
        If SrfrAPI.Optimized Then
            SrfrAPI.SayreChiRoughnessProperties(B, AY, WP, dWPdY, chiValue, vegDensityValue, CD, dCDdY, CNV, dCNVdY)
        Else
            CD = SrfrAPI.SayreChiDragCoefficient(AY, WP, chiValue, vegDensityValue)
            dCDdY = SrfrAPI.SayreChiDragCoefficientDY(B, AY, WP, dWPdY, chiValue, vegDensityValue)
            CNV = SrfrAPI.SayreChiConveyance(AY, WP, chiValue, vegDensityValue)
            dCNVdY = SrfrAPI.SayreChiConveyanceDY(B, AY, WP, dWPdY, chiValue, vegDensityValue)
        End If
    End Sub

    ''' <summary>
    ''' Location-varying form: chi and density are interpolated at dist from uRow and dRow using
    ''' mDistInterpolation, then processed exactly as in the uniform overload.
    ''' </summary>
    Protected Friend Overrides Sub RoughnessProperties(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
                                                       ByVal dist As Double, ByVal uRow As DataRow, ByVal dRow As DataRow, _
                                                       ByRef CD As Double, ByRef dCDdY As Double, ByRef CNV As Double, ByRef dCNVdY As Double)
        Try
            Dim chiValue As Double = VaryByLoc.Interpolate(dist, sChiMM, mDistInterpolation, uRow, dRow)
            Dim vegDensityValue As Double = 0
            If VegDensityIsEnabled Then
                vegDensityValue = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, uRow, dRow)
            End If
            If SrfrAPI.Optimized Then
                SrfrAPI.SayreChiRoughnessProperties(B, AY, WP, dWPdY, chiValue, vegDensityValue, CD, dCDdY, CNV, dCNVdY)
                ' Returning here keeps the four separate calls below from recomputing and
                ' overwriting the outputs the combined call just set.
                Return
            End If
            CD = SrfrAPI.SayreChiDragCoefficient(AY, WP, chiValue, vegDensityValue)
            dCDdY = SrfrAPI.SayreChiDragCoefficientDY(B, AY, WP, dWPdY, chiValue, vegDensityValue)
            CNV = SrfrAPI.SayreChiConveyance(AY, WP, chiValue, vegDensityValue)
            dCNVdY = SrfrAPI.SayreChiConveyanceDY(B, AY, WP, dWPdY, chiValue, vegDensityValue)
        Catch ex As Exception
            ' Any failure, including a missing column during interpolation, is rethrown with the
            ' method name and the original exception as InnerException.
            Throw New Exception("SayreAlbertsonChi:RoughnessProperties()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uniform drag coefficient; the same chi and density rule as RoughnessProperties, but only the
    ''' coefficient is computed.
    ''' </summary>
    Public Overrides Function DragCoefficient(ByVal AY As Double, ByVal WP As Double) As Double
        Dim result As Double
        Dim chiValue As Double = Chi
        Dim vegDensityValue As Double = 0
        If VegDensityIsEnabled Then
            vegDensityValue = VegDensity
        End If
        result = SrfrAPI.SayreChiDragCoefficient(AY, WP, chiValue, vegDensityValue)
        Return result
    End Function

    Protected Friend Overrides Function DragCoefficient(ByVal AY As Double, ByVal WP As Double, ByVal dist As Double, _
                                                        ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        ' Starts as NaN, but every path either assigns a value or throws, so callers never receive
        ' the NaN.
        Dim result As Double = Double.NaN
        Try
            Dim chiValue As Double = VaryByLoc.Interpolate(dist, sChiMM, mDistInterpolation, Urow, Drow)
            Dim vegDensityValue As Double = 0
            If VegDensityIsEnabled Then
                vegDensityValue = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If
            result = SrfrAPI.SayreChiDragCoefficient(AY, WP, chiValue, vegDensityValue)
        Catch ex As Exception
            Throw New Exception("SayreAlbertsonChi:DragCoefficient()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uniform depth derivative of the drag coefficient; B, WP and dWPdY are passed through
    ''' unchanged to SrfrAPI.
    ''' </summary>
    Public Overrides Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double) As Double
        Dim chiValue As Double = Chi
        Dim result As Double
        Dim vegDensityValue As Double = 0
        If VegDensityIsEnabled Then
            vegDensityValue = VegDensity
        End If
        result = SrfrAPI.SayreChiDragCoefficientDY(B, AY, WP, dWPdY, chiValue, vegDensityValue)
        Return result
    End Function

    Protected Friend Overrides Function DragCoefficientDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
                                                          ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim chiValue As Double = VaryByLoc.Interpolate(dist, sChiMM, mDistInterpolation, Urow, Drow)
            Dim vegDensityValue As Double = 0
            If VegDensityIsEnabled Then
                vegDensityValue = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If
            result = SrfrAPI.SayreChiDragCoefficientDY(B, AY, WP, dWPdY, chiValue, vegDensityValue)
        Catch ex As Exception
            Throw New Exception("SayreAlbertsonChi:DragCoefficientDY()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uniform conveyance, computed only from flow area and wetted perimeter together with the chi
    ''' and density values.
    ''' </summary>
    Public Overrides Function Conveyance(ByVal AY As Double, ByVal WP As Double) As Double
        Dim chiValue As Double = Chi
        Dim result As Double
        Dim vegDensityValue As Double = 0
        If VegDensityIsEnabled Then
            vegDensityValue = VegDensity
        End If
        result = SrfrAPI.SayreChiConveyance(AY, WP, chiValue, vegDensityValue)
        Return result
    End Function

    Protected Friend Overrides Function Conveyance(ByVal AY As Double, ByVal WP As Double, ByVal dist As Double, _
                                                   ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim chiValue As Double = VaryByLoc.Interpolate(dist, sChiMM, mDistInterpolation, Urow, Drow)
            Dim vegDensityValue As Double = 0
            If VegDensityIsEnabled Then
                vegDensityValue = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If
            result = SrfrAPI.SayreChiConveyance(AY, WP, chiValue, vegDensityValue)
        Catch ex As Exception
            Throw New Exception("SayreAlbertsonChi:Conveyance()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Uniform depth derivative of conveyance, with the same pass-through of B, WP and dWPdY.
    ''' </summary>
    Public Overrides Function ConveyanceDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double) As Double
        Dim chiValue As Double = Chi
        Dim result As Double
        Dim vegDensityValue As Double = 0
        If VegDensityIsEnabled Then
            vegDensityValue = VegDensity
        End If
        result = SrfrAPI.SayreChiConveyanceDY(B, AY, WP, dWPdY, chiValue, vegDensityValue)
        Return result
    End Function

    Protected Friend Overrides Function ConveyanceDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, ByVal dWPdY As Double, _
                                                     ByVal dist As Double, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
        Dim result As Double = Double.NaN
        Try
            Dim chiValue As Double = VaryByLoc.Interpolate(dist, sChiMM, mDistInterpolation, Urow, Drow)
            Dim vegDensityValue As Double = 0
            If VegDensityIsEnabled Then
                vegDensityValue = VaryByLoc.Interpolate(dist, sVegDensityM, mDistInterpolation, Urow, Drow)
            End If
            result = SrfrAPI.SayreChiConveyanceDY(B, AY, WP, dWPdY, chiValue, vegDensityValue)
        Catch ex As Exception
            Throw New Exception("SayreAlbertsonChi:ConveyanceDY()", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Checks run in order (base properties, uniform chi, then the variation data set only when one
    ''' exists) and the first failure returns False without running later checks.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties() Then
            Return False
        End If
        If Not SrfrAPI.ValidateChi(Chi) Then
            Return False
        End If
        If RoughnessDataSet IsNot Nothing AndAlso Not ValidateRoughnessVariations(RoughnessDataSet) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shadows the base shared validator and calls it explicitly first; only when it passes is
    ''' every table required to have a chi column and every row's chi validated. A data set with no
    ''' tables passes once the base check succeeds.
    ''' </summary>
    Protected Shared Shadows Function ValidateRoughnessVariations(ByVal dataSet As VaryByLocTime) As Boolean
        If Roughness.ValidateRoughnessVariations(dataSet) Then
            For Each table As VaryByLoc In dataSet.Tables
                If table.Columns.Contains(sChiMM) Then
                    For Each row As DataRow In table.Rows
                        Dim chiValue As Double
                        ' The cell is converted with CDbl before SrfrAPI.ValidateChi, so the check
                        ' always receives a Double.
                        chiValue = CDbl(row(sChiMM))
                        If Not SrfrAPI.ValidateChi(chiValue) Then
                            ' Prefixes whatever message SrfrAPI already holds, so the user sees
                            ' which input area failed.
                            SrfrAPI.SrfrErrorMsg = "Roughness variations: " & SrfrAPI.SrfrErrorMsg
                            Return False
                        End If
                    Next
                Else
                    SrfrAPI.SrfrErrorMsg = "Roughness variations does not contain 'Chi (mm)' column"
                    ' Only the missing-column case sets an error code here; the other failure
                    ' paths only alter the message.
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If
            Next
        Else
            ' When the base validation fails, its message is kept and prefixed with the model
            ' name.
            SrfrAPI.SrfrErrorMsg = "Sayre-Albertson Chi: " & SrfrAPI.SrfrErrorMsg
            Return False
        End If
        Return True
    End Function

End Class
