' Describes modified Kostiakov infiltration through a characteristic depth, the time at which that
' depth is reached, and an exponent a. Every evaluation first turns these three into a Kostiakov k
' with SrfrAPI.KostiakovK, then calls the MK routines with both the Zo and the C arguments set to
' zero. The uniform overloads use the properties. The DataRow overloads interpolate the
' characteristic columns at node.X between upstream and downstream rows. These columns are added
' on top of whatever the ModifiedKostiakov tables already hold.
Option Strict On
Option Explicit On

Public Class CharacteristicInfiltrationTime
    Inherits ModifiedKostiakov

    Public Const sCharacteristicInfiltrationTime As String = "CharacteristicInfiltrationTime"

    ''' <summary>
    ''' Neither field has an initializer, so both stay 0 until they are set; ValidateProperties then
    ''' rejects them through ValidateZ and ValidateTn.
    ''' </summary>
    Protected mCharInfiltrationDepth As Double
    Protected mCharInfiltrationTime As Double

#Region " Properties "
    Public Property CharInfiltrationDepth() As Double
        Get
            Return mCharInfiltrationDepth
        End Get
        Set(ByVal Value As Double)
            mCharInfiltrationDepth = Value
        End Set
    End Property

    Public Property CharInfiltrationTime() As Double
        Get
            Return mCharInfiltrationTime
        End Get
        Set(ByVal Value As Double)
            mCharInfiltrationTime = Value
        End Set
    End Property
#End Region 'Properties

#Region " Public Methods "
    ''' <summary>
    ''' Appends the characteristic depth, characteristic time, a and limit columns to the base
    ''' table. Each column is tagged with the current mDistInterpolation.
    ''' </summary>
    Public Overrides Function AddInfiltrationTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim column As DataColumn = Nothing
        Dim ivb As VaryByLoc = MyBase.AddInfiltrationTable(type, time)
        column = ivb.Columns.Add("Char. Depth (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("Char. Time (s)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("a", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("Limit (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Return ivb
    End Function

    Public Overrides Function CreateInfiltrationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim column As DataColumn = Nothing
        Dim ivb As VaryByLoc = MyBase.CreateInfiltrationVariations(type)
        column = ivb.Columns.Add("Char. Depth (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("Char. Time (s)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("a", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("Limit (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        ' Seeds one row at position 0.0 with the current uniform values; the first column is set
        ' by position.
        Dim row As DataRow = ivb.NewRow()
        row(0) = 0.0
        row("Char. Depth (mm)") = CharInfiltrationDepth
        row("Char. Time (s)") = CharInfiltrationTime
        row("a") = a
        row("Limit (mm)") = Dlimit
        ivb.Rows.Add(row)
        Return ivb
    End Function

    ''' <summary>
    ''' Zo first carries the characteristic depth into KostiakovK, then is reset to 0 to serve as
    ''' the MK Zo argument. Swapping these steps would give KostiakovK a zero depth. The caller
    ''' always receives C = 0.
    ''' </summary>
    Public Overrides Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double, ByRef Z As Double, _
                                                ByRef dZdT As Double, ByRef Dlimit As Double)
        Dim ks As Double
        Dim Zo As Double = CharInfiltrationDepth
        Dim Tn As Double = CharInfiltrationTime

        ks = SrfrAPI.KostiakovK(Zo, Tn, Me.a)
        Zo = 0
        C = 0
        Dlimit = LimitingDepth()

        If SrfrAPI.Optimized Then
            SrfrAPI.InfiltrationPropertiesMK(node.Tau, ks, mA, Zo, C, Z, dZdT)
        Else
            Z = SrfrAPI.InfiltrationDepthMK(node.Tau, ks, mA, Zo, C)
            dZdT = SrfrAPI.InfiltrationRateMK(node.Tau, ks, mA, Zo)
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the uniform overload but on values interpolated at node.X. C comes back as 0.0
    ''' whatever the table holds, while Dlimit is interpolated from the "Limit (mm)" column.
    ''' </summary>
    Protected Friend Overrides Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As DataRow, _
                                                          ByVal dRow As DataRow, ByRef C As Double, _
                                                          ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Try
            Dim ks, Zo, Tn, locA As Double

            Dim Ddist As Double = node.X
            Zo = VaryByLoc.Interpolate(Ddist, "Char. Depth (mm)", mDistInterpolation, uRow, dRow)

            Tn = VaryByLoc.Interpolate(Ddist, "Char. Time (s)", mDistInterpolation, uRow, dRow)
            locA = VaryByLoc.Interpolate(Ddist, "a", mDistInterpolation, uRow, dRow)
            ' The derived k must be computed from the local depth, time and a before Zo is reused
            ' below.
            ks = SrfrAPI.KostiakovK(Zo, Tn, locA)
            Zo = 0.0

            C = 0.0
            Dlimit = VaryByLoc.Interpolate(Ddist, "Limit (mm)", mDistInterpolation, uRow, dRow)

            If SrfrAPI.Optimized Then
                SrfrAPI.InfiltrationPropertiesMK(node.Tau, ks, locA, Zo, C, Z, dZdT)
            Else
                Z = SrfrAPI.InfiltrationDepthMK(node.Tau, ks, locA, Zo, C)
                dZdT = SrfrAPI.InfiltrationRateMK(node.Tau, ks, locA, Zo)
            End If
        Catch ex As Exception
            Throw New Global.System.Exception("CharacteristicInfiltrationTime:InfiltrationProperties()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Derives k locally from the interpolated characteristic values, then evaluates the MK depth
    ''' at node.Tau with zero Zo and zero C.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationDepth(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim depth As Double = Double.NaN
        Dim Distance As Double = node.X

        Try
            Dim ks, zo, Tn, locA As Double
            zo = VaryByLoc.Interpolate(Distance, "Char. Depth (mm)", mDistInterpolation, uRow, dRow)
            Tn = VaryByLoc.Interpolate(Distance, "Char. Time (s)", mDistInterpolation, uRow, dRow)
            locA = VaryByLoc.Interpolate(Distance, "a", mDistInterpolation, uRow, dRow)
            ks = SrfrAPI.KostiakovK(zo, Tn, locA)
            depth = SrfrAPI.InfiltrationDepthMK(node.Tau, ks, locA, 0.0, 0.0)
        Catch ex As Exception
            Throw New Global.System.Exception("CharacteristicInfiltrationTime:InfiltrationDepth()", ex)
        End Try

        Return depth
    End Function

    Protected Friend Overrides Function InfiltrationRate(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim rate As Double = Double.NaN
        Dim Distance As Double = node.X

        Try
            Dim ks, zo, Tn, locA As Double
            zo = VaryByLoc.Interpolate(Distance, "Char. Depth (mm)", mDistInterpolation, uRow, dRow)
            Tn = VaryByLoc.Interpolate(Distance, "Char. Time (s)", mDistInterpolation, uRow, dRow)
            locA = VaryByLoc.Interpolate(Distance, "a", mDistInterpolation, uRow, dRow)
            ks = SrfrAPI.KostiakovK(zo, Tn, locA)

            ' The MK rate routine takes only the Zo term, which is zero here, and no C.
            rate = SrfrAPI.InfiltrationRateMK(node.Tau, ks, locA, 0.0)
        Catch ex As Exception
            Throw New Global.System.Exception("CharacteristicInfiltrationTime:InfiltrationRate()", ex)
        End Try

        Return rate
    End Function

    ''' <summary>
    ''' Uses a k derived from the characteristic depth and time.
    ''' </summary>
    Public Overrides Function InfiltrationTime(ByVal node As Node) As Double
        ' k is recomputed on every call from the current properties, so a change to either
        ' characteristic value takes effect on the next call.
        Dim ks As Double = SrfrAPI.KostiakovK(CharInfiltrationDepth, CharInfiltrationTime, mA)
        Return SrfrAPI.InfiltrationTimeMK(node.Z, ks, mA, 0.0, 0.0)
    End Function

    Protected Friend Overrides Function InfiltrationTime(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim ITime As Double = Double.NaN
        Dim Distance As Double = node.X

        Try
            Dim ks, zo, Tn, locA As Double
            zo = VaryByLoc.Interpolate(Distance, "Char. Depth (mm)", mDistInterpolation, uRow, dRow)
            Tn = VaryByLoc.Interpolate(Distance, "Char. Time (s)", mDistInterpolation, uRow, dRow)
            locA = VaryByLoc.Interpolate(Distance, "a", mDistInterpolation, uRow, dRow)
            ks = SrfrAPI.KostiakovK(zo, Tn, locA)

            ' Uses the depth node.Z as input and returns the time, with zero Zo and zero C as in
            ' the depth path.
            ITime = SrfrAPI.InfiltrationTimeMK(node.Z, ks, locA, 0.0, 0.0)
        Catch ex As Exception
            Throw New Global.System.Exception("CharacteristicInfiltrationTime:InfiltrationTime()", ex)
        End Try

        Return ITime
    End Function

    ''' <summary>
    ''' Runs the base checks first, then the characteristic time, then the characteristic depth.
    ''' Each failing value's message is prefixed with its label before False is returned.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties() Then
            Return False

        ElseIf Not SrfrAPI.ValidateTn(mCharInfiltrationTime) Then
            SrfrAPI.SrfrErrorMsg = "Corresponding Infiltration Time - " & SrfrAPI.SrfrErrorMsg
            Return False

        ElseIf Not SrfrAPI.ValidateZ(mCharInfiltrationDepth) Then
            SrfrAPI.SrfrErrorMsg = "Characteristic Infiltration Depth - " & SrfrAPI.SrfrErrorMsg
            Return False

        ElseIf Not InfiltrationDataSet Is Nothing Then
            If Not ValidateInfiltrationVariations(InfiltrationDataSet) Then
                Return False
            End If
        End If
        Return True
    End Function
#End Region ' Public Methods

#Region " Protected Methods "
    ''' <summary>
    ''' Requires only the characteristic time and depth columns in each table. The "a" and limit
    ''' columns are not checked here, and a missing time column is reported before a missing depth
    ''' column. Missing columns set SrfrErrorCode to InvalidVaryByLocTime.
    ''' </summary>
    Protected Shared Overloads Function ValidateInfiltrationVariations(ByVal dataSet As VaryByLocTime) As Boolean
        If Infiltration.ValidateInfiltrationVariations(dataSet) Then
            Dim dtCN As VaryByLoc
            For Each dtCN In dataSet.Tables
                If dtCN.Columns.Contains("Char. Time (s)") Then
                    If dtCN.Columns.Contains("Char. Depth (mm)") Then
                        ' check each row
                        Dim dr As DataRow
                        ' The time is checked before the depth in each row; the first failure
                        ' stops the scan. An empty (DBNull) time cell is rejected, while an empty
                        ' depth cell makes CDbl throw.
                        For Each dr In dtCN.Rows
                            If dr.IsNull("Char. Time (s)") Then
                                SrfrAPI.SrfrErrorMsg = "Characteristic Infiltration Time variations 'Char. Time (s)' - value is missing"
                                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                                Return False
                            End If
                            Dim Tn1 As Double = CDbl(dr("Char. Time (s)"))
                            If Not SrfrAPI.ValidateTn(Tn1) Then
                                SrfrAPI.SrfrErrorMsg = "Characteristic Infiltration Time variations 'Char. Time (s)' - " & SrfrAPI.SrfrErrorMsg
                                Return False
                            End If

                            Dim Zo1 As Double = CDbl(dr("Char. Depth (mm)"))
                            If Not SrfrAPI.ValidateZ(Zo1) Then
                                SrfrAPI.SrfrErrorMsg = "Characteristic Infiltration Time variations 'Char. Depth (mm)' - " & SrfrAPI.SrfrErrorMsg
                                Return False
                            End If
                        Next
                    Else
                        SrfrAPI.SrfrErrorMsg = "Characteristic Infiltration Time variations does not contain 'Char. Depth (mm)' column"
                        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                        Return False
                    End If
                Else
                    SrfrAPI.SrfrErrorMsg = "Characteristic Infiltration Time variations does not contain 'Char. Time (s)' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If

            Next
        Else
            ' The base check failed, so its message is kept and prefixed with the model name.
            SrfrAPI.SrfrErrorMsg = "Characteristic Infiltration Time - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        Return True
    End Function
#End Region ' Protected Methods

End Class
