''' <summary>
''' Extends ModifiedKostiakov with the parameters k, a, b, c and a limiting depth. These come either
''' from the single stored values mK, mA, mB and mC, or per location from VaryByLoc tables. Depth,
''' rate, time and the combined properties each come in two forms. The uniform form reads the
''' fields. The location form interpolates each parameter at node.X between the rows uRow and dRow,
''' then calls the same SrfrAPI MKTO routine. The column header strings work as lookup keys shared
''' by table creation, interpolation and validation, so all three must spell them identically.
''' Validation runs the base checks first, then the scalar parameters, then every variation row.
''' </summary>
Public Class TimeOffsetKostiakov
    Inherits ModifiedKostiakov

    Public Sub New()
    End Sub

    Public Const sTimeOffsetKostiakov As String = "TimeOffsetKostiakov"

#Region " Create Infiltration Variations "

    ''' <summary>
    ''' Adds the five parameter columns to the table built by the base class but adds no row, so the
    ''' caller fills in values. Each column carries a "DistInterpolation" extended property so its
    ''' interpolation mode travels with the table.
    ''' </summary>
    Public Overrides Function AddInfiltrationTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim dataTable As VaryByLoc = MyBase.AddInfiltrationTable(type, time)
        Dim dataColumn As DataColumn = Nothing
        ' Renaming any header here breaks the Interpolate lookups and the Columns.Contains checks
        ' that use the same literal.
        dataColumn = dataTable.Columns.Add("k (m/s^a)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("a", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("b (m/s)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("c (mm)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("Limit (mm)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Return dataTable
    End Function

    ''' <summary>
    ''' Builds the first variation table with the same five columns as AddInfiltrationTable and
    ''' seeds it with one row holding the current uniform parameters. A newly created table
    ''' therefore reproduces the uniform behaviour until it is edited.
    ''' </summary>
    Public Overrides Function CreateInfiltrationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim dataTable As VaryByLoc = MyBase.CreateInfiltrationVariations(type)
        Dim dataColumn As DataColumn = Nothing
        dataColumn = dataTable.Columns.Add("k (m/s^a)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("a", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("b (m/s)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("c (mm)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("Limit (mm)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Dim dataRow As DataRow = dataTable.NewRow
        ' The first column comes from the base table and is set to 0 for the seed row; the
        ' parameter columns are then addressed by name.
        dataRow(0) = 0
        dataRow("k (m/s^a)") = k
        dataRow("a") = a
        dataRow("b (m/s)") = b
        dataRow("c (mm)") = c
        dataRow("Limit (mm)") = Dlimit
        dataTable.Rows.Add(dataRow)
        Return dataTable
    End Function

#End Region

#Region " Cumulative Depth and Rate Integrations "

    ''' <summary>
    ''' Uniform form: C is passed out as mC and Dlimit as LimitingDepth(), while Z and dZdT are
    ''' evaluated at the node's Tau using the stored k, a, b and c.
    ''' </summary>
    Public Overrides Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        C = mC
        Dlimit = LimitingDepth()
        ' With Optimized set, one call fills Z and dZdT by reference; otherwise depth and rate are
        ' fetched separately. Both branches must receive the same parameters or the two modes will
        ' disagree.
        If SrfrAPI.Optimized Then
            SrfrAPI.InfiltrationPropertiesMKTO(node.Tau, mK, mA, mB, mC, Z, dZdT)
        Else
            Z = SrfrAPI.InfiltrationDepthMKTO(node.Tau, mK, mA, mB, mC)
            dZdT = SrfrAPI.InfiltrationRateMKTO(node.Tau, mK, mA, mB)
        End If
    End Sub
    ''' <summary>
    ''' Location form: every parameter, including C and Dlimit, is interpolated at node.X from uRow
    ''' and dRow using mDistInterpolation. Table values therefore replace mC and LimitingDepth()
    ''' wherever variations are in use.
    ''' </summary>
    Protected Friend Overrides Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As System.Data.DataRow, ByVal dRow As System.Data.DataRow, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Try
            Dim x As Double = node.X
            Dim locK As Double = VaryByLoc.Interpolate(x, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim locA As Double = VaryByLoc.Interpolate(x, "a", mDistInterpolation, uRow, dRow)
            Dim locB As Double = VaryByLoc.Interpolate(x, "b (m/s)", mDistInterpolation, uRow, dRow)
            C = VaryByLoc.Interpolate(x, "c (mm)", mDistInterpolation, uRow, dRow)
            Dlimit = VaryByLoc.Interpolate(x, "Limit (mm)", mDistInterpolation, uRow, dRow)
            If SrfrAPI.Optimized Then
                SrfrAPI.InfiltrationPropertiesMKTO(node.Tau, locK, locA, locB, C, Z, dZdT)
            Else
                Z = SrfrAPI.InfiltrationDepthMKTO(node.Tau, locK, locA, locB, C)
                dZdT = SrfrAPI.InfiltrationRateMKTO(node.Tau, locK, locA, locB)
            End If
        Catch ex As Exception
            ' Wraps any failure, such as a missing column or non-numeric cell met during
            ' interpolation, with the method name; the original exception is kept as
            ' InnerException.
            Throw New Exception("TimeOffsetKostiakov:InfiltrationProperties()", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reads only the uniform fields, so any variations table is ignored on this path.
    ''' </summary>
    Public Overrides Function InfiltrationDepth(ByVal node As Node) As Double
        Dim d As Double = SrfrAPI.InfiltrationDepthMKTO(node.Tau, mK, mA, mB, mC)
        Return d
    End Function
    ''' <summary>
    ''' Interpolates k, a, b and c at the node's position, then evaluates depth at node.Tau with
    ''' those local values.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationDepth(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim depth As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim locK As Double = VaryByLoc.Interpolate(x, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim locA As Double = VaryByLoc.Interpolate(x, "a", mDistInterpolation, uRow, dRow)
            Dim locB As Double = VaryByLoc.Interpolate(x, "b (m/s)", mDistInterpolation, uRow, dRow)
            Dim locC As Double = VaryByLoc.Interpolate(x, "c (mm)", mDistInterpolation, uRow, dRow)
            depth = SrfrAPI.InfiltrationDepthMKTO(node.Tau, locK, locA, locB, locC)
        Catch ex As Exception
            Throw New Exception("TimeOffsetKostiakov:InfiltrationDepth()", ex)
        End Try
        Return depth
    End Function
    ''' <summary>
    ''' The rate routine takes k, a and b but no c.
    ''' </summary>
    Public Overrides Function InfiltrationRate(ByVal node As Node) As Double
        Dim dZdT As Double = SrfrAPI.InfiltrationRateMKTO(node.Tau, mK, mA, mB)
        Return dZdT
    End Function
    Protected Friend Overrides Function InfiltrationRate(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim rate As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim locK As Double = VaryByLoc.Interpolate(x, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim locA As Double = VaryByLoc.Interpolate(x, "a", mDistInterpolation, uRow, dRow)
            Dim locB As Double = VaryByLoc.Interpolate(x, "b (m/s)", mDistInterpolation, uRow, dRow)
            Dim locC As Double = VaryByLoc.Interpolate(x, "c (mm)", mDistInterpolation, uRow, dRow)
            rate = SrfrAPI.InfiltrationRateMKTO(node.Tau, locK, locA, locB)
        Catch ex As Exception
            Throw New Exception("TimeOffsetKostiakov:InfiltrationRate()", ex)
        End Try
        Return rate
    End Function

#End Region

#Region " Infiltration Time "

    ''' <summary>
    ''' Works in the reverse direction from InfiltrationDepth: given the node's infiltrated depth Z,
    ''' it asks SrfrAPI for the matching infiltration time.
    ''' </summary>
    Public Overrides Function InfiltrationTime(ByVal node As Node) As Double
        Dim tau As Double = SrfrAPI.InfiltrationTimeMKTO(node.Z, mK, mA, mB, mC)
        Return tau
    End Function
    ''' <summary>
    ''' Location form of the time lookup, interpolating all four parameters before the inverse call
    ''' on node.Z.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationTime(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim tau As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim locK As Double = VaryByLoc.Interpolate(x, "k (m/s^a)", mDistInterpolation, uRow, dRow)
            Dim locA As Double = VaryByLoc.Interpolate(x, "a", mDistInterpolation, uRow, dRow)
            Dim locB As Double = VaryByLoc.Interpolate(x, "b (m/s)", mDistInterpolation, uRow, dRow)
            Dim locC As Double = VaryByLoc.Interpolate(x, "c (mm)", mDistInterpolation, uRow, dRow)
            tau = SrfrAPI.InfiltrationTimeMKTO(node.Z, locK, locA, locB, locC)
        Catch ex As Exception
            Throw New Exception("TimeOffsetKostiakov:InfiltrationTime()", ex)
        End Try
        Return tau
    End Function

#End Region

#Region " Validation "

    ''' <summary>
    ''' Checks run in order and stop at the first failure, leaving SrfrAPI.SrfrErrorMsg describing
    ''' that failure for the caller.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties Then Return False
        If Not SrfrAPI.ValidateK(mK) Then Return False
        If Not SrfrAPI.ValidateA(mA) Then Return False
        If Not SrfrAPI.ValidateB(mB) Then Return False
        If Not SrfrAPI.ValidateC(mC) Then Return False
        ' The variations are validated only when an InfiltrationDataSet exists; otherwise the
        ' scalar checks above are the whole test.
        If InfiltrationDataSet IsNot Nothing AndAlso Not ValidateInfiltrationVariations(InfiltrationDataSet) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Shared so it can check a dataset apart from any instance. Each failure prefixes or sets
    ''' SrfrErrorMsg with "Time Offset Kostiakov" so the caller can tell which infiltration kind
    ''' rejected the data.
    ''' </summary>
    Protected Shared Function ValidateInfiltrationVariations(ByVal dataSet As VaryByLocTime) As Boolean
        If Not Infiltration.ValidateInfiltrationVariations(dataSet) Then
            SrfrAPI.SrfrErrorMsg = "Time Offset Kostiakov - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If
        ' Every table in the dataset must carry the four parameter columns before any of its rows
        ' are read.
        For Each dataTable As VaryByLoc In dataSet.Tables
            If Not dataTable.Columns.Contains("k (m/s^a)") Then
                SrfrAPI.SrfrErrorMsg = "Time Offset Kostiakov variations does not contain 'k (m/s^a)' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                Return False
            End If
            If Not dataTable.Columns.Contains("a") Then
                SrfrAPI.SrfrErrorMsg = "Time Offset Kostiakov variations does not contain 'a' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                Return False
            End If
            If Not dataTable.Columns.Contains("b (m/s)") Then
                SrfrAPI.SrfrErrorMsg = "Time Offset Kostiakov variations does not contain 'b (m/s)' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                Return False
            End If
            If Not dataTable.Columns.Contains("c (mm)") Then
                SrfrAPI.SrfrErrorMsg = "Time Offset Kostiakov variations does not contain 'c (mm)' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                Return False
            End If
            ' Each row is run through the same SrfrAPI validators used for the scalar fields, so a
            ' table value is held to the same range as a uniform value.
            For Each dataRow As DataRow In dataTable.Rows
                Dim locK As Double = CType(dataRow("k (m/s^a)"), Double)
                If Not SrfrAPI.ValidateK(locK) Then
                    SrfrAPI.SrfrErrorMsg = "Time Offset Kostiakov variations 'k (m/s^a)' - " & SrfrAPI.SrfrErrorMsg
                    Return False
                End If
                Dim locA As Double = CType(dataRow("a"), Double)
                If Not SrfrAPI.ValidateA(locA) Then
                    SrfrAPI.SrfrErrorMsg = "Time Offset Kostiakov variations 'a' - " & SrfrAPI.SrfrErrorMsg
                    Return False
                End If
                Dim locB As Double = CType(dataRow("b (m/s)"), Double)
                If Not SrfrAPI.ValidateB(locB) Then
                    SrfrAPI.SrfrErrorMsg = "Time Offset Kostiakov variations 'b (m/s)' - " & SrfrAPI.SrfrErrorMsg
                    Return False
                End If
                Dim locC As Double = CType(dataRow("c (mm)"), Double)
                If Not SrfrAPI.ValidateC(locC) Then
                    SrfrAPI.SrfrErrorMsg = "Time Offset Kostiakov variations 'c (mm)' - " & SrfrAPI.SrfrErrorMsg
                    Return False
                End If
            Next
        Next
        Return True
    End Function

#End Region

End Class
