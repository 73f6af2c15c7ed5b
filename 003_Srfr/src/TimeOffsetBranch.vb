''' <summary>
''' Gives the solver depth, rate and inverse time at a node for the time-offset branch function,
''' plus depth and rate together for the property call. Each quantity comes in a scalar form that
''' uses the instance's mK, mA, mB and mC, and a location-varying form that interpolates k, a, b, c
''' and the limit between an upstream and a downstream row at node.X. All the arithmetic is
''' delegated to the BFTO helpers.
''' </summary>
Public Class TimeOffsetBranch
    Inherits BranchFunction

    Public Const sTimeOffsetBranch As String = "TimeOffsetBranch"
    ' *****************************************************************************************
    ' * "Time-Offset Function"
    ' * Computes areal infiltration (mm) and infiltration rate (mm/min) given
    ' * shifted time from the start of ponding (min).
    ' *****************************************************************************************
    Public Overrides Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double,
     ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        ' C and Dlimit are returned with Z and dZdT, so the caller also receives the c and
        ' limiting depth used for this node.
        C = mC
        Dlimit = LimitingDepth()
        ' Optimized gets depth and rate from one helper call; the other path gets them separately
        ' from the same coefficients.
        If Optimized Then
            InfiltrationPropertiesBFTO(node.Tau, mK, mA, mB, mC, Z, dZdT)
        Else
            Z = InfiltrationDepthBFTO(node.Tau, mK, mA, mB, mC)
            dZdT = InfiltrationRateBFTO(node.Tau, mK, mA, mB)
        End If
    End Sub
    ''' <summary>
    ''' Each coefficient and the limit are interpolated at node.X with the instance's interpolation
    ''' mode, so these column names must match the variation table's. A missing column or a bad
    ''' value is rethrown wrapped with this method's name.
    ''' </summary>
    Protected Friend Overrides Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow, _
     ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Try
            Dim x As Double = node.X
            Dim k As Double = VaryByLoc.Interpolate(x, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim a As Double = VaryByLoc.Interpolate(x, "a", mDistInterpolation, uRow, dRow)
            Dim b As Double = VaryByLoc.Interpolate(x, "b (m/s)", mDistInterpolation, uRow, dRow)
            C = VaryByLoc.Interpolate(x, "c (mm)", mDistInterpolation, uRow, dRow)
            Dlimit = VaryByLoc.Interpolate(x, "Limit (mm)", mDistInterpolation, uRow, dRow)

            If Optimized Then
                InfiltrationPropertiesBFTO(node.Tau, k, a, b, C, Z, dZdT)
            Else
                Z = InfiltrationDepthBFTO(node.Tau, k, a, b, C)
                dZdT = InfiltrationRateBFTO(node.Tau, k, a, b)
            End If
        Catch ex As Exception
            Throw New Exception("TimeOffsetBranch:InfiltrationProperties()", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Depth at the node's Tau, using the instance's fixed coefficients.
    ''' </summary>
    Public Overrides Function InfiltrationDepth(ByVal node As Node) As Double
        Return InfiltrationDepthBFTO(node.Tau, mK, mA, mB, mC)
    End Function
    Protected Friend Overrides Function InfiltrationDepth(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim z As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim k, a, b, c As Double
            k = VaryByLoc.Interpolate(x, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            a = VaryByLoc.Interpolate(x, "a", mDistInterpolation, uRow, dRow)
            b = VaryByLoc.Interpolate(x, "b (m/s)", mDistInterpolation, uRow, dRow)
            c = VaryByLoc.Interpolate(x, "c (mm)", mDistInterpolation, uRow, dRow)
            z = InfiltrationDepthBFTO(node.Tau, k, a, b, c)
        Catch ex As Exception
            Throw New Exception("TimeOffsetBranch:InfiltrationDepth()", ex)
        End Try
        Return z
    End Function
    Public Overrides Function InfiltrationRate(ByVal node As Node) As Double
        Return InfiltrationRateBFTO(node.Tau, mK, mA, mB)
    End Function
    ''' <summary>
    ''' Rate depends only on k, a and b; the interpolated c never reaches the rate helper.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationRate(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim r As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim k, a, b, c As Double
            k = VaryByLoc.Interpolate(x, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            a = VaryByLoc.Interpolate(x, "a", mDistInterpolation, uRow, dRow)
            b = VaryByLoc.Interpolate(x, "b (m/s)", mDistInterpolation, uRow, dRow)
            c = VaryByLoc.Interpolate(x, "c (mm)", mDistInterpolation, uRow, dRow)
            r = InfiltrationRateBFTO(node.Tau, k, a, b)
        Catch ex As Exception
            Throw New Exception("TimeOffsetBranch:InfiltrationRate()", ex)
        End Try
        Return r
    End Function
    ''' <summary>
    ''' Inverts the depth relation to find when the curve reaches node.Z, so it uses the same four
    ''' coefficients as InfiltrationDepth.
    ''' </summary>
    Public Overrides Function InfiltrationTime(ByVal node As Node) As Double
        Return InfiltrationTimeBFTO(node.Z, mK, mA, mB, mC)
    End Function
    ''' <summary>
    ''' Same inversion with coefficients interpolated at node.X; failures surface as wrapped
    ''' exceptions rather than the NaN starting value.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationTime(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim t As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim k, a, b, c As Double
            k = VaryByLoc.Interpolate(x, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            a = VaryByLoc.Interpolate(x, "a", mDistInterpolation, uRow, dRow)
            b = VaryByLoc.Interpolate(x, "b (m/s)", mDistInterpolation, uRow, dRow)
            c = VaryByLoc.Interpolate(x, "c (mm)", mDistInterpolation, uRow, dRow)
            t = InfiltrationTimeBFTO(node.Z, k, a, b, c)
        Catch ex As Exception
            Throw New Exception("TimeOffsetBranch:InfiltrationTime()", ex)
        End Try
        Return t
    End Function
End Class
