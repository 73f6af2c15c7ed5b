' Models infiltration with the modified Kostiakov function. The k, a and b fields plus the base
' class's c and limiting depth are handed to SrfrAPI routines, which return infiltrated depth,
' infiltration rate, or the time needed to reach a depth. There are two paths. The uniform path
' uses the fields directly. The location-varying path first interpolates each parameter at the
' node's distance, between an upstream and a downstream DataRow, then makes the same SrfrAPI
' calls. Variation tables are built by the base class and extended here with five parameter
' columns, and ValidateProperties checks both the field values and any such tables.
Option Strict On
Option Explicit On

Public Class ModifiedKostiakov
    Inherits Infiltration

#Region " Class Variables: "

    Public Const sModifiedKostiakov As String = "ModifiedKostiakov"

    ''' <summary>
    ''' Defaults are k about 8.33e-4 in m/s^a, exponent 0.5 and b of zero. ValidateProperties is
    ''' where these values get checked.
    ''' </summary>
    Protected mK As Double = 0.0008333333333333334    'Modified Kostiakov function coefficient.
    Protected mA As Double = 0.5D            'Modified Kostiakov function exponent.
    Protected mB As Double = 0D              'Modified Kostiakov function steady infiltration rate.

#End Region

#Region " Properties: "

    ''' <summary>
    ''' Setters for k, a and b store the value unchecked; bad values are caught only when
    ''' ValidateProperties runs.
    ''' </summary>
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

#End Region

#Region " Class Methods: "

    ''' <summary>
    ''' Adds the following components to an existing data table:
    ''' <list type="bullet">
    ''' <item><description>k (m/s^a)</description></item>
    ''' <item><description>a</description></item>
    ''' <item><description>b (m/s)</description></item>
    ''' <item><description>c (mm)</description></item>
    ''' <item><description>Limit (mm)</description></item>
    ''' </list>
    ''' </summary>
    Public Overrides Function AddInfiltrationTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        ' The base class builds the table and its own columns first, so the parameter columns
        ' added here always follow them.
        Dim aTable As VaryByLoc = MyBase.AddInfiltrationTable(type, time)
        Dim newColumn As DataColumn = Nothing
        ' This is an exact type test, so a subclass gets the base table without these columns and
        ' must add its own.
        If Me.GetType() Is GetType(ModifiedKostiakov) Then
            ' These column names carry their units and act as lookup keys in
            ' InfiltrationProperties, InfiltrationDepth, InfiltrationRate, InfiltrationTime and
            ' ValidateInfiltrationVariations. Renaming one means renaming it everywhere.
            newColumn = aTable.Columns.Add("k (m/s^a)", GetType(System.Double)) ' Add method accepts a column name and Type.
            ' Each column records the interpolation mode held in mDistInterpolation when the table
            ' is built; later changes to the field do not update existing columns.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            newColumn = aTable.Columns.Add("a", GetType(System.Double)) ' Add method accepts a column name and Type.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            newColumn = aTable.Columns.Add("b (m/s)", GetType(System.Double)) ' Add method accepts a column name and Type.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            newColumn = aTable.Columns.Add("c (mm)", GetType(System.Double)) ' Add method accepts a column name and Type.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            newColumn = aTable.Columns.Add("Limit (mm)", GetType(System.Double)) ' Add method accepts a column name and Type.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        End If
        Return aTable
    End Function

    Public Overrides Function CreateInfiltrationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        ' Adds the same five columns as AddInfiltrationTable and then seeds a row, again only for
        ' the exact ModifiedKostiakov type.
        Dim newTable As VaryByLoc = MyBase.CreateInfiltrationVariations(type)
        Dim newColumn As DataColumn = Nothing
        Dim newRow As DataRow
        If Me.GetType() Is GetType(ModifiedKostiakov) Then
            newColumn = newTable.Columns.Add("k (m/s^a)", GetType(System.Double)) ' Add method accepts a column name and Type.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            newColumn = newTable.Columns.Add("a", GetType(System.Double)) ' Add method accepts a column name and Type.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            newColumn = newTable.Columns.Add("b (m/s)", GetType(System.Double)) ' Add method accepts a column name and Type.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            newColumn = newTable.Columns.Add("c (mm)", GetType(System.Double)) ' Add method accepts a column name and Type.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
            newColumn = newTable.Columns.Add("Limit (mm)", GetType(System.Double)) ' Add method accepts a column name and Type.
            newColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

            ' The seed row copies the current uniform values, so a fresh variations table starts
            ' out equal to the uniform parameters.
            newRow = newTable.NewRow()
            ' The first column comes from the base table and is set to zero for the seed row.
            newRow(0) = 0D
            newRow("k (m/s^a)") = k
            newRow("a") = a
            newRow("b (m/s)") = b
            newRow("c (mm)") = c
            ' The Limit column takes the Dlimit property value, while InfiltrationProperties
            ' reports LimitingDepth() instead.
            newRow("Limit (mm)") = Dlimit
            newTable.Rows.Add(newRow)
        End If
        Return newTable
    End Function

    ' C, Z, dZdT, and Dlimit are outputs and must be passed by reference.
    Public Overrides Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        ' C and Dlimit are filled before the depth and rate are computed, so both outputs are set
        ' on either branch below.
        C = mC
        Dlimit = LimitingDepth()
        ' In optimized mode a single SrfrAPI call fills Z and dZdT together, and the early return
        ' skips the two separate calls. The depth routines take c as an input, but the rate
        ' routine does not.
        If (SrfrAPI.Optimized) Then
            SrfrAPI.InfiltrationPropertiesMK(node.Tau, mK, mA, mB, mC, Z, dZdT)
            Return
        End If
        Z = SrfrAPI.InfiltrationDepthMK(node.Tau, mK, mA, mB, mC)
        dZdT = SrfrAPI.InfiltrationRateMK(node.Tau, mK, mA, mB)
    End Sub

    ''' <summary>
    ''' This is the location-varying form of the uniform method. Each parameter is interpolated at
    ''' node.X between uRow and dRow, and then the same optimized or two-call evaluation is used.
    ''' </summary>
    Protected Friend Overrides Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow, _
    ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Try
            Dim dist As Double = node.X
            Dim locK As Double = VaryByLoc.Interpolate(dist, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim locA As Double = VaryByLoc.Interpolate(dist, "a", mDistInterpolation, uRow, dRow)
            Dim locB As Double = VaryByLoc.Interpolate(dist, "b (m/s)", mDistInterpolation, uRow, dRow)
            C = VaryByLoc.Interpolate(dist, "c (mm)", mDistInterpolation, uRow, dRow)
            ' Here the limiting depth comes from the table's Limit column, not from
            ' LimitingDepth().
            Dlimit = VaryByLoc.Interpolate(dist, "Limit (mm)", mDistInterpolation, uRow, dRow)
            If (SrfrAPI.Optimized) Then
                SrfrAPI.InfiltrationPropertiesMK(node.Tau, locK, locA, locB, C, Z, dZdT)
                Return
            End If
            Z = SrfrAPI.InfiltrationDepthMK(node.Tau, locK, locA, locB, C)
            dZdT = SrfrAPI.InfiltrationRateMK(node.Tau, locK, locA, locB)
        Catch ex As Exception
            ' Any failure, including a missing column or a bad cell, is rethrown with the method
            ' name, and the original exception is kept as the inner exception.
            Throw New Exception("ModifiedKostiakov:InfiltrationProperties()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the uniform fields and the node's opportunity time Tau.
    ''' </summary>
    Public Overrides Function InfiltrationDepth(ByVal node As Node) As Double
        Dim z As Double = SrfrAPI.InfiltrationDepthMK(node.Tau, mK, mA, mB, mC)
        Return z
    End Function

    ''' <summary>
    ''' Same as the node overload but takes the time directly, so no Node instance is needed.
    ''' </summary>
    Public Overrides Function InfiltrationDepth(ByVal tau As Double) As Double
        Dim z As Double = SrfrAPI.InfiltrationDepthMK(tau, mK, mA, mB, mC)
        Return z
    End Function

    ''' <summary>
    ''' Interpolates k, a, b and c at the node's distance before evaluating depth at node.Tau.
    ''' Because every failure is rethrown, the NaN starting value is never returned.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationDepth(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim z As Double = Double.NaN
        Dim dist As Double = node.X
        Try
            Dim locK As Double = VaryByLoc.Interpolate(dist, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim locA As Double = VaryByLoc.Interpolate(dist, "a", mDistInterpolation, uRow, dRow)
            Dim locB As Double = VaryByLoc.Interpolate(dist, "b (m/s)", mDistInterpolation, uRow, dRow)
            Dim cValue As Double = VaryByLoc.Interpolate(dist, "c (mm)", mDistInterpolation, uRow, dRow)
            z = SrfrAPI.InfiltrationDepthMK(node.Tau, locK, locA, locB, cValue)
        Catch ex As Exception
            Throw New Exception("ModifiedKostiakov:InfiltrationDepth()", ex)
        End Try
        Return z
    End Function

    ''' <summary>
    ''' The rate depends only on Tau, k, a and b; c is not passed.
    ''' </summary>
    Public Overrides Function InfiltrationRate(ByVal node As Node) As Double
        Dim dZdT As Double = SrfrAPI.InfiltrationRateMK(node.Tau, mK, mA, mB)
        Return dZdT
    End Function

    ''' <summary>
    ''' Interpolates the parameters at node.X, then evaluates the rate from k, a and b at node.Tau.
    ''' Errors are wrapped like the other location-varying methods.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationRate(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim dZdT As Double = Double.NaN
        Dim dist As Double = node.X
        Try
            Dim locK As Double = VaryByLoc.Interpolate(dist, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim locA As Double = VaryByLoc.Interpolate(dist, "a", mDistInterpolation, uRow, dRow)
            Dim locB As Double = VaryByLoc.Interpolate(dist, "b (m/s)", mDistInterpolation, uRow, dRow)
            Dim cValue As Double = VaryByLoc.Interpolate(dist, "c (mm)", mDistInterpolation, uRow, dRow)
            dZdT = SrfrAPI.InfiltrationRateMK(node.Tau, locK, locA, locB)
        Catch ex As Exception
            Throw New Exception("ModifiedKostiakov:InfiltrationRate()", ex)
        End Try
        Return dZdT
    End Function

    ''' <summary>
    ''' Works the inverse way to InfiltrationDepth: given the node's infiltrated depth Z, it returns
    ''' the opportunity time needed to reach it.
    ''' </summary>
    Public Overrides Function InfiltrationTime(ByVal node As Node) As Double
        Dim timeTau As Double = SrfrAPI.InfiltrationTimeMK(node.Z, mK, mA, mB, mC)
        Return timeTau
    End Function

    ''' <summary>
    ''' Same inversion, but using parameters interpolated at the node's distance between the two
    ''' rows.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationTime(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim timeTau As Double = Double.NaN
        Dim dist As Double = node.X
        Try
            Dim locK As Double = VaryByLoc.Interpolate(dist, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim locA As Double = VaryByLoc.Interpolate(dist, "a", mDistInterpolation, uRow, dRow)
            Dim locB As Double = VaryByLoc.Interpolate(dist, "b (m/s)", mDistInterpolation, uRow, dRow)
            Dim cValue As Double = VaryByLoc.Interpolate(dist, "c (mm)", mDistInterpolation, uRow, dRow)
            timeTau = SrfrAPI.InfiltrationTimeMK(node.Z, locK, locA, locB, cValue)
        Catch ex As Exception
            Throw New Exception("ModifiedKostiakov:InfiltrationTime()", ex)
        End Try
        Return timeTau
    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure. Failure details are expected to be left
    ''' in SrfrAPI's error fields. Variation tables are checked only when a data set exists and the
    ''' object is exactly this type, so subclasses validate their own tables.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties() Then Return False
        If Not SrfrAPI.ValidateK(mK) Then Return False
        If Not SrfrAPI.ValidateA(mA) Then Return False
        If Not SrfrAPI.ValidateB(mB) Then Return False
        If Not SrfrAPI.ValidateC(mC) Then Return False
        If Not (InfiltrationDataSet Is Nothing) Then
            If Me.GetType() Is GetType(ModifiedKostiakov) Then
                If Not ValidateInfiltrationVariations(InfiltrationDataSet) Then Return False
            End If
        End If
        Return True
    End Function

    ' NOTE: This function could have been made more generic and placed in the parent class.
    ' However, it was decided that the code in a parent, which would then be generic, would branch
    ' too many times to verify which sections existed.
    ' Rather the code is here and designed to work specifically with this object.
    Protected Shared Function ValidateInfiltrationVariations(ByVal dataSet As VaryByLocTime) As Boolean
        ' The base class checks the data set first. If that fails, the existing error message gets
        ' a "Modified Kostiakov - " prefix and nothing more is checked.
        If Infiltration.ValidateInfiltrationVariations(dataSet) Then
            ' Every table must contain the k, a, b and c columns. For example, a table with k and
            ' a but no "b (m/s)" column returns False with the error code set to
            ' InvalidVaryByLocTime. The Limit column is not checked here.
            For Each aTable As VaryByLoc In dataSet.Tables
                If aTable.Columns.Contains("k (m/s^a)") Then
                    If aTable.Columns.Contains("a") Then
                        If aTable.Columns.Contains("b (m/s)") Then
                            If aTable.Columns.Contains("c (mm)") Then
                                ' Rows are checked value by value, and the first bad value ends
                                ' validation. The message is prefixed with the column name, while
                                ' the error code is left as the validator set it.
                                For Each aRow As DataRow In aTable.Rows
                                    ' CDbl throws InvalidCastException on a DBNull cell, so an
                                    ' empty cell raises an exception instead of returning False.
                                    Dim k As Double = CDbl(aRow("k (m/s^a)"))
                                    If Not SrfrAPI.ValidateK(k) Then
                                        SrfrAPI.SrfrErrorMsg = "Modified Kostiakov variations 'k (m/s^a)' - " & SrfrAPI.SrfrErrorMsg
                                        Return False
                                    End If
                                    Dim a As Double = CDbl(aRow("a"))
                                    If Not SrfrAPI.ValidateA(a) Then
                                        SrfrAPI.SrfrErrorMsg = "Modified Kostiakov variations 'a' - " & SrfrAPI.SrfrErrorMsg
                                        Return False
                                    End If
                                    Dim b As Double = CDbl(aRow("b (m/s)"))
                                    If Not SrfrAPI.ValidateB(b) Then
                                        SrfrAPI.SrfrErrorMsg = "Modified Kostiakov variations 'b (m/s)' - " & SrfrAPI.SrfrErrorMsg
                                        Return False
                                    End If
                                    Dim c As Double = CDbl(aRow("c (mm)"))
                                    If Not SrfrAPI.ValidateC(c) Then
                                        SrfrAPI.SrfrErrorMsg = "Modified Kostiakov variations 'c (mm)' - " & SrfrAPI.SrfrErrorMsg
                                        Return False
                                    End If
                                Next aRow
                            Else
                                SrfrAPI.SrfrErrorMsg = "Modified Kostiakov variations does not contain 'c (mm)' column"
                                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                                Return False
                            End If
                        Else
                            SrfrAPI.SrfrErrorMsg = "Modified Kostiakov variations does not contain 'b (m/s)' column"
                            SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                            Return False
                        End If
                    Else
                        SrfrAPI.SrfrErrorMsg = "Modified Kostiakov variations does not contain 'a' column"
                        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                        Return False
                    End If
                Else
                    SrfrAPI.SrfrErrorMsg = "Modified Kostiakov variations does not contain 'k (m/s^a)' column"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If
            Next
        Else
            SrfrAPI.SrfrErrorMsg = "Modified Kostiakov - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If
        Return True
    End Function

#End Region

End Class
