' Models infiltration from the parameters k, a and b, plus a c value and a limiting depth kept by
' the base class, and passes every depth, rate and time evaluation to SrfrAPI's BF routines. There
' are two paths. The uniform overloads read the fields directly. The DataRow overloads interpolate
' each parameter at node.X between an upstream and a downstream row. The column names written by
' AddInfiltrationTable and CreateInfiltrationVariations are the same literals that the
' interpolating overloads and ValidateInfiltrationVariations look up, so renaming a column in only
' one place breaks the lookups. ValidateProperties checks the base class first, then the fields,
' then any variation data set.
Option Strict On
Option Explicit On

Public Class BranchFunction
    Inherits Infiltration

    Public Const sBranchFunction As String = "BranchFunction"

    ''' <summary>
    ''' Default k is 1/1200, about 0.000833 in the units of the "k (m/s^a)" column.
    ''' </summary>
    Protected mK As Double = 1.0# / 1200
    ''' <summary>
    ''' Default exponent is 0.5, and mB starts at 0. These hold until the properties are set.
    ''' </summary>
    Protected mA As Double = 0.5
    Protected mB As Double = 0


#Region " Properties "
    Public Property k() As Double
        Get
            Return mK
        End Get
        Set(ByVal Value As Double)
            mK = Value
        End Set
    End Property
    Public Property a() As Double
        Get
            Return mA
        End Get
        Set(ByVal Value As Double)
            mA = Value
        End Set
    End Property
    Public Property b() As Double
        Get
            Return mB
        End Get
        Set(ByVal Value As Double)
            mB = Value
        End Set
    End Property
#End Region 'Properties

#Region " Public Methods "
    ''' <summary>
    ''' Adds the five branch-function columns after the columns the base table already has. Each
    ''' column is tagged under "DistInterpolation" with the mDistInterpolation value current at the
    ''' time of the call.
    ''' </summary>
    Public Overrides Function AddInfiltrationTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim column As DataColumn = Nothing
        Dim ivb As VaryByLoc = MyBase.AddInfiltrationTable(type, time)
        column = ivb.Columns.Add("k (m/s^a)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("a", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("b (m/s)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        ' The c and limit columns have no property in this class; the seed row in
        ' CreateInfiltrationVariations fills them from the inherited c and Dlimit.
        column = ivb.Columns.Add("c (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("Limit (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Return ivb
    End Function

    ''' <summary>
    ''' Builds the variation table with the same five columns as AddInfiltrationTable, then seeds it
    ''' with one row that holds the current uniform values.
    ''' </summary>
    Public Overrides Function CreateInfiltrationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim column As DataColumn = Nothing
        Dim ivb As VaryByLoc = MyBase.CreateInfiltrationVariations(type)
        column = ivb.Columns.Add("k (m/s^a)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("a", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("b (m/s)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("c (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        column = ivb.Columns.Add("Limit (mm)", GetType(Double))
        column.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        Dim row As DataRow = ivb.NewRow()
        ' The first column is set by position, so the seed row relies on the base table's first
        ' column accepting 0.0.
        row(0) = 0.0
        row("k (m/s^a)") = k
        row("a") = a
        row("b (m/s)") = b
        row("c (mm)") = c
        row("Limit (mm)") = Dlimit
        ivb.Rows.Add(row)
        Return ivb
    End Function

    ''' <summary>
    ''' Uniform path: C comes straight from mC and Dlimit from LimitingDepth(). Z and dZdT are
    ''' computed at node.Tau either by one combined call or by two separate calls, depending on
    ''' SrfrAPI.Optimized.
    ''' </summary>
    Public Overrides Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double, ByRef Z As Double, _
                                                ByRef dZdT As Double, ByRef Dlimit As Double)
        C = mC
        Dlimit = LimitingDepth()

        If SrfrAPI.Optimized Then
            SrfrAPI.InfiltrationPropertiesBF(node.Tau, mK, mA, mB, mC, Z, dZdT)
        Else
            Z = SrfrAPI.InfiltrationDepthBF(node.Tau, mK, mA, mB, mC)
            ' The rate routine takes no c argument, unlike the depth routine.
            dZdT = SrfrAPI.InfiltrationRateBF(node.Tau, mK, mA, mB)
        End If
    End Sub

    ''' <summary>
    ''' Location-varying path. All five values, including the returned C and Dlimit, are
    ''' interpolated at node.X from uRow and dRow, so the caller receives the local values rather
    ''' than the fields. Any failure is rethrown with the method name and keeps the original as the
    ''' inner exception.
    ''' </summary>
    Protected Friend Overrides Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As DataRow, _
                                                          ByVal dRow As DataRow, _
                                                          ByRef C As Double, ByRef Z As Double, _
                                                          ByRef dZdT As Double, ByRef Dlimit As Double)
        Try
            Dim ks, locA As Double
            Dim bs As Double

            Dim Ddist As Double = node.X
            ' The column names must match those added in AddInfiltrationTable and
            ' CreateInfiltrationVariations exactly.
            ks = VaryByLoc.Interpolate(Ddist, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            locA = VaryByLoc.Interpolate(Ddist, "a", mDistInterpolation, uRow, dRow)
            bs = VaryByLoc.Interpolate(Ddist, "b (m/s)", mDistInterpolation, uRow, dRow)
            C = VaryByLoc.Interpolate(Ddist, "c (mm)", mDistInterpolation, uRow, dRow)
            Dlimit = VaryByLoc.Interpolate(Ddist, "Limit (mm)", mDistInterpolation, uRow, dRow)
            If SrfrAPI.Optimized Then
                SrfrAPI.InfiltrationPropertiesBF(node.Tau, ks, locA, bs, C, Z, dZdT)
            Else
                Z = SrfrAPI.InfiltrationDepthBF(node.Tau, ks, locA, bs, C)
                dZdT = SrfrAPI.InfiltrationRateBF(node.Tau, ks, locA, bs)
            End If
        Catch ex As Exception
            Throw New Global.System.Exception("BranchFunction:InfiltrationProperties()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The node overload and the tau overload give the same depth for equal tau values, because
    ''' both use the same four fields.
    ''' </summary>
    Public Overrides Function InfiltrationDepth(ByVal node As Node) As Double
        Return SrfrAPI.InfiltrationDepthBF(node.Tau, mK, mA, mB, mC)
    End Function

    Public Overrides Function InfiltrationDepth(ByVal tau As Double) As Double
        Return SrfrAPI.InfiltrationDepthBF(tau, mK, mA, mB, mC)
    End Function

    ''' <summary>
    ''' Interpolates k, a, b and c at node.X and returns the BF depth at node.Tau; the "Limit (mm)"
    ''' column is not read on this path.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationDepth(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim depth As Double = Double.NaN
        Dim Distance As Double = node.X

        Try
            Dim k As Double = VaryByLoc.Interpolate(Distance, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim a As Double = VaryByLoc.Interpolate(Distance, "a", mDistInterpolation, uRow, dRow)
            Dim b As Double = VaryByLoc.Interpolate(Distance, "b (m/s)", mDistInterpolation, uRow, dRow)
            Dim c As Double = VaryByLoc.Interpolate(Distance, "c (mm)", mDistInterpolation, uRow, dRow)

            depth = SrfrAPI.InfiltrationDepthBF(node.Tau, k, a, b, c)

        Catch ex As Exception
            Throw New Global.System.Exception("BranchFunction:InfiltrationDepth()", ex)
        End Try

        Return depth
    End Function

    Public Overrides Function InfiltrationRate(ByVal node As Node) As Double
        Return SrfrAPI.InfiltrationRateBF(node.Tau, mK, mA, mB)
    End Function

    Protected Friend Overrides Function InfiltrationRate(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim rate As Double = Double.NaN
        Dim Distance As Double = node.X

        Try
            Dim k As Double = VaryByLoc.Interpolate(Distance, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim a As Double = VaryByLoc.Interpolate(Distance, "a", mDistInterpolation, uRow, dRow)
            Dim b As Double = VaryByLoc.Interpolate(Distance, "b (m/s)", mDistInterpolation, uRow, dRow)
            Dim c As Double = VaryByLoc.Interpolate(Distance, "c (mm)", mDistInterpolation, uRow, dRow)

            ' The rate depends only on k, a and b at node.Tau.
            rate = SrfrAPI.InfiltrationRateBF(node.Tau, k, a, b)

        Catch ex As Exception
            Throw New Global.System.Exception("BranchFunction:InfiltrationRate()", ex)
        End Try

        Return rate
    End Function

    ''' <summary>
    ''' Works in the opposite direction to InfiltrationDepth: it takes the node's depth node.Z and
    ''' returns the time from the uniform fields.
    ''' </summary>
    Public Overrides Function InfiltrationTime(ByVal node As Node) As Double
        Return SrfrAPI.InfiltrationTimeBF(node.Z, mK, mA, mB, mC)
    End Function

    Protected Friend Overrides Function InfiltrationTime(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim ITime As Double = Double.NaN
        Dim Distance As Double = node.X

        Try
            Dim k As Double = VaryByLoc.Interpolate(Distance, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim a As Double = VaryByLoc.Interpolate(Distance, "a", mDistInterpolation, uRow, dRow)
            Dim b As Double = VaryByLoc.Interpolate(Distance, "b (m/s)", mDistInterpolation, uRow, dRow)
            Dim c As Double = VaryByLoc.Interpolate(Distance, "c (mm)", mDistInterpolation, uRow, dRow)
            ' Uses the depth node.Z as input, with parameters interpolated at node.X.
            ITime = SrfrAPI.InfiltrationTimeBF(node.Z, k, a, b, c)
        Catch ex As Exception
            Throw New Global.System.Exception("BranchFunction:InfiltrationTime()", ex)
        End Try

        Return ITime
    End Function

    ''' <summary>
    ''' The checks run in a fixed order: base class, k, a, b, c, then variations. The first failure
    ''' returns False, and later checks do not run.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties() Then
            Return False

        ElseIf Not SrfrAPI.ValidateK(mK) Then
            Return False

        ElseIf Not SrfrAPI.ValidateA(mA) Then
            Return False

        ElseIf Not SrfrAPI.ValidateB(mB) Then
            Return False

        ElseIf Not SrfrAPI.ValidateC(mC) Then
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
    ''' Requires every table to pass the base check and to contain the k, a, b and c columns; the
    ''' limit column is not required. Rows are checked value by value in the order k, a, b, c, and
    ''' the first bad value stops the scan. A missing column sets both the message and
    ''' SrfrErrorCode, while a bad value only prefixes the message and leaves SrfrErrorCode
    ''' untouched.
    ''' </summary>
    Protected Shared Overloads Function ValidateInfiltrationVariations(ByVal dataSet As VaryByLocTime) As Boolean
        If Infiltration.ValidateInfiltrationVariations(dataSet) Then
            Dim dtBF As VaryByLoc
            For Each dtBF In dataSet.Tables
                If dtBF.Columns.Contains("k (m/s^a)") Then
                    If dtBF.Columns.Contains("a") Then
                        If dtBF.Columns.Contains("b (m/s)") Then
                            If dtBF.Columns.Contains("c (mm)") Then
                                ' check each row
                                Dim dr As DataRow
                                For Each dr In dtBF.Rows
                                    ' A DBNull cell makes CDbl throw instead of returning False.
                                    Dim k As Double = CDbl(dr("k (m/s^a)"))
                                    If Not SrfrAPI.ValidateK(k) Then
                                        SrfrAPI.SrfrErrorMsg = "Branch Function variations 'k (m/s^a)' - " & SrfrAPI.SrfrErrorMsg
                                        Return False
                                    Else
                                        Dim a As Double = CDbl(dr("a"))
                                        If Not SrfrAPI.ValidateA(a) Then
                                            SrfrAPI.SrfrErrorMsg = "Branch Function variations 'a' - " & SrfrAPI.SrfrErrorMsg
                                            Return False
                                        Else
                                            Dim b As Double = CDbl(dr("b (m/s)"))
                                            If Not SrfrAPI.ValidateB(b) Then
                                                SrfrAPI.SrfrErrorMsg = "Branch Function variations 'b (m/s)' - " & SrfrAPI.SrfrErrorMsg
                                                Return False
                                            Else
                                                Dim c As Double = CDbl(dr("c (mm)"))
                                                If Not SrfrAPI.ValidateC(c) Then
                                                    SrfrAPI.SrfrErrorMsg = "Branch Function variations 'c (mm)' - " & SrfrAPI.SrfrErrorMsg
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            Else
                                SrfrAPI.SrfrErrorMsg = "Branch Function variations does not contain 'c (mm)' column"
                                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                                Return False
                            End If
                        Else
                            SrfrAPI.SrfrErrorMsg = "Branch Function variations does not contain 'b (m/s)' column"
                            SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                            Return False
                        End If
                    Else
                        SrfrAPI.SrfrErrorMsg = "Branch Function variations does not contain 'a' column"
                        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                        Return False
                    End If
                Else
                    SrfrAPI.SrfrErrorMsg = "Branch Function variations does not contain 'k (m/s^a)' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If

            Next
        Else
            ' The base check failed, so its message is kept and prefixed with the model name.
            SrfrAPI.SrfrErrorMsg = "Branch Function - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If

        Return True
    End Function
#End Region ' Protected Methods

End Class
