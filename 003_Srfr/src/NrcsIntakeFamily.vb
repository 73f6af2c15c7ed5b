''' <summary>
''' Supplies modified-Kostiakov infiltration by looking up a fixed k and a for a chosen NRCS intake
''' family in one of two static tables, picked by NrcsOption. Each family's enum value doubles as
''' its row index in both tables, so every depth, rate, time and property call goes through
''' NrcsIntakeFamilyValues, with b held at zero and c taken from KostiakovC to match the table. The
''' location-varying overloads read the family from an 'NRCS Family' column that the table builders
''' add and ValidateInfiltrationVariations checks. Two reverse searches pick the family whose time
''' to reach a given depth is nearest a target time.
''' </summary>
Public Class NrcsIntakeFamily
    Inherits ModifiedKostiakov

    Public Const sNrcsIntakeFamily As String = "NrcsIntakeFamily"

    ''' <summary>
    ''' Passed to NrcsIntakeFamilyValues, this option selects NrcsIntakeValuesTable rather than the
    ''' approximate table, and KostiakovC then returns 0.007.
    ''' </summary>
    Public Const DefaultNrcsToKostiakovMethod As NrcsIntakeOptions = _
     NrcsIntakeOptions.DescribeByNrcsFormula
    Public Const DefaultNrcsIntakeFamily As NrcsIntakeFamilies = _
     NrcsIntakeFamilies.Family050

    ''' <summary>
    ''' Used directly as an array index, so it must lie strictly between LowLimit and HighLimit, or
    ''' the lookups throw.
    ''' </summary>
    Protected mNrcsFamily As NrcsIntakeFamilies
    ''' <summary>
    ''' Chooses both the table that supplies k and a and the c that KostiakovC returns; it applies
    ''' at every location, including rows of the variation tables.
    ''' </summary>
    Protected mNrcsOption As NrcsIntakeOptions

    ''' <summary>
    ''' Order matters: LowLimit = -1 makes Family005 equal 0, so each member's value is its row in
    ''' both tables below, and HighLimit equals the table length of 19. Inserting or reordering
    ''' members without matching the tables shifts every lookup.
    ''' </summary>
    Public Enum NrcsIntakeFamilies
        LowLimit = -1
        Family005   'k (m/s^a) =  0.00004247729, a = 0.618
        Family010   'k (m/s^a) =  0.00004138719, a = 0.661
        Family015   'k (m/s^a) =  0.00004271249, a = 0.6834
        Family020   'k (m/s^a) =  0.00004446153, a = 0.6988
        Family025   'k (m/s^a) =  0.00004649879, a = 0.7107
        Family030   'k (m/s^a) =  0.00004841227, a = 0.7204
        Family035   'k (m/s^a) =  0.00005043558, a = 0.7285
        Family040   'k (m/s^a) =  0.00005236488, a = 0.7356
        Family045   'k (m/s^a) =  0.00005419808, a = 0.7419
        Family050   'k (m/s^a) =  0.00005606436, a = 0.7475
        Family060   'k (m/s^a) =  0.00005948704, a = 0.7572
        Family070   'k (m/s^a) =  0.00006278131, a = 0.7656
        Family080   'k (m/s^a) =  0.00006589433, a = 0.7728
        Family090   'k (m/s^a) =  0.00006889448, a = 0.7792
        Family100   'k (m/s^a) =  0.00007176966, a = 0.785
        Family150   'k (m/s^a) =  0.0000866665, a = 0.799
        Family200   'k (m/s^a) =  0.0001007205, a = 0.808
        Family300   'k (m/s^a) =  0.0001292171, a = 0.816
        Family400   'k (m/s^a) =  0.0001529158, a = 0.823
        HighLimit
    End Enum
    ''' <summary>
    ''' The lookups and KostiakovC treat any value other than ApproximateByBestFit, including the
    ''' two limits, as DescribeByNrcsFormula.
    ''' </summary>
    Public Enum NrcsIntakeOptions
        LowLimit = -1
        ApproximateByBestFit    'Attempts to reproduce NRCS table values from the NrcsApprox Table
        DescribeByNrcsFormula   'Uses the Kostiakov formula that best fits the NRCS tables
        HighLimit
    End Enum
    ''' <summary>
    ''' One table row: the family it belongs to, the label that FindNrcsIntakeFamily(name) matches
    ''' against, and the k and a handed to the MK helpers.
    ''' </summary>
    Public Class NrcsIntakeValues
        Public Family As NrcsIntakeFamilies
        Public Name As String
        Public k As Double
        Public a As Double
        Public Sub New(ByVal _family As NrcsIntakeFamilies, ByVal _name As String, ByVal _k As Double, ByVal _a As Double)
            Family = _family
            Name = _name
            k = _k
            a = _a
        End Sub
    End Class
    ''' <summary>
    ''' Row i must hold the family whose enum value is i, because NrcsIntakeFamilyValues indexes
    ''' this array by the enum instead of searching the Family field. Its k and a repeat the enum
    ''' comments and pair with c = 0.007.
    ''' </summary>
    Private Shared NrcsIntakeValuesTable() As NrcsIntakeValues = {
     New NrcsIntakeValues(NrcsIntakeFamilies.Family005, "0.05", 0.00004247729, 0.618), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family010, "0.10", 0.00004138719, 0.661), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family015, "0.15", 0.00004271249, 0.6834), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family020, "0.20", 0.00004446153, 0.6988), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family025, "0.25", 0.00004649879, 0.7107), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family030, "0.30", 0.00004841227, 0.7204), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family035, "0.35", 0.00005043558, 0.7285), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family040, "0.40", 0.00005236488, 0.7356), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family045, "0.45", 0.00005419808, 0.7419), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family050, "0.50", 0.00005606436, 0.7475), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family060, "0.60", 0.00005948704, 0.7572), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family070, "0.70", 0.00006278131, 0.7656), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family080, "0.80", 0.00006589433, 0.7728), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family090, "0.90", 0.00006889448, 0.7792), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family100, "1.00", 0.00007176966, 0.785), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family150, "1.50", 0.0000866665, 0.799), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family200, "2.00", 0.0001007205, 0.808), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family300, "3.00", 0.0001292171, 0.816), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family400, "4.00", 0.0001529158, 0.823)}
    ''' <summary>
    ''' Same row order and labels as NrcsIntakeValuesTable, holding the k and a used under
    ''' ApproximateByBestFit, where c is 0. Example: Family050 gives k 0.0001263079 and a 0.673
    ''' here, against 0.00005606436 and 0.7475 in the formula table.
    ''' </summary>
    Private Shared NrcsApproxValuesTable() As NrcsIntakeValues = {
    New NrcsIntakeValues(NrcsIntakeFamilies.Family005, "0.05", 0.0000987269, 0.556), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family010, "0.10", 0.0000962202, 0.595), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family015, "0.15", 0.000099116, 0.615), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family020, "0.20", 0.0001026487, 0.629), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family025, "0.25", 0.0001066236, 0.64), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family030, "0.30", 0.0001112269, 0.648), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family035, "0.35", 0.000114734, 0.656), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family040, "0.40", 0.0001190613, 0.662), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family045, "0.45", 0.000122474, 0.668), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family050, "0.50", 0.0001263079, 0.673), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family060, "0.60", 0.0001329357, 0.682), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family070, "0.70", 0.0001401881, 0.689), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family080, "0.80", 0.0001458081, 0.696), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family090, "0.90", 0.000152718, 0.701), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family100, "1.00", 0.0001574363, 0.707), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family150, "1.50", 0.00018749, 0.719), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family200, "2.00", 0.0002148398, 0.727), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family300, "3.00", 0.000267087, 0.735), _
    New NrcsIntakeValues(NrcsIntakeFamilies.Family400, "4.00", 0.0003115687, 0.741)}

    Public Property NrcsFamily() As NrcsIntakeFamilies
        Get
            Return mNrcsFamily
        End Get
        Set(ByVal value As NrcsIntakeFamilies)
            mNrcsFamily = value
        End Set
    End Property
    Public Property NrcsOption() As NrcsIntakeOptions
        Get
            Return mNrcsOption
        End Get
        Set(ByVal Value As NrcsIntakeOptions)
            mNrcsOption = Value
        End Set
    End Property

    ''' <summary>
    ''' Both tables have 19 rows, the same as the integer value of NrcsIntakeFamilies.HighLimit.
    ''' </summary>
    Public Shared Function NrcsIntakeFamilyTableSize() As Integer
        Return NrcsIntakeValuesTable.Length
    End Function
    Public Shared Function NrcsApproxFamilyTableSize() As Integer
        Return NrcsApproxValuesTable.Length
    End Function
    ''' <summary>
    ''' Uses the family's enum value as the array index. Example: Family050 (value 9) with
    ''' DescribeByNrcsFormula returns row 9, k 0.00005606436 and a 0.7475. The result is the shared
    ''' table entry itself, not a copy, because NrcsIntakeValues is a class, so changing its fields
    ''' alters later lookups for every instance.
    ''' </summary>
    Public Shared Function NrcsIntakeFamilyValues(ByVal family As NrcsIntakeFamilies, ByVal opt As NrcsIntakeOptions) As NrcsIntakeValues
        Dim values As NrcsIntakeValues = Nothing
        Try
            Select Case opt
                Case NrcsIntakeOptions.ApproximateByBestFit
                    values = NrcsApproxValuesTable(family)
                Case Else
                    values = NrcsIntakeValuesTable(family)
            End Select
        Catch ex As Exception
            Throw New Exception("NrcsIntakeFamily:NrcsIntakeFamilyValues()", ex)
        End Try
        Return values
    End Function
    'Returns the 'best-fit' parameters for a NRCS Intake Family defined by its name
    Public Shared Function FindNrcsIntakeFamily(ByVal name As String) As NrcsIntakeFamilies
        ' Matching is exact string equality, so "0.5" finds nothing while "0.50" finds Family050.
        ' Unmatched names fall back to row 0's family, Family005, which is also the result for its
        ' own label "0.05", so the loop can start at 1.
        Dim family As NrcsIntakeFamilies = NrcsIntakeValuesTable(0).Family
        For i As Integer = 1 To NrcsIntakeValuesTable.Length - 1
            If NrcsIntakeValuesTable(i).Name = name Then
                family = NrcsIntakeValuesTable(i).Family
                Exit For
            End If
        Next i
        Return family
    End Function
    'Returns the 'best-fit' NRCS Intake Family given the ZnGrass and Tn times
    Public Function FindNrcsIntakeFamily(ByVal Zn As Double, ByVal Tn As Double) As NrcsIntakeFamilies
        ' Tries every formula-table row. For each k and a it computes the time to reach depth Zn
        ' with b = 0 and c = 0.007, the c that KostiakovC gives for this option, and keeps the
        ' family whose time lies closest to Tn. Row 0 seeds the result, so it is returned when no
        ' later row is closer, and the strict < lets ties keep the lower family.
        Dim bestFamily As NrcsIntakeFamilies = NrcsIntakeValuesTable(0).Family
        Dim k As Double = NrcsIntakeValuesTable(0).k
        Dim a As Double = NrcsIntakeValuesTable(0).a
        Dim c As Double = 0.007
        Dim bestTime As Double = InfiltrationTimeMK(Zn, k, a, 0, c)
        ' bestDiff holds the best candidate's time, not a difference; the comparison below
        ' measures each time's distance to Tn afresh.
        Dim bestDiff As Double = bestTime
        For i As Integer = 1 To NrcsIntakeValuesTable.Length - 1
            k = NrcsIntakeValuesTable(i).k
            a = NrcsIntakeValuesTable(i).a
            bestTime = InfiltrationTimeMK(Zn, k, a, 0, c)
            If Math.Abs(bestTime - Tn) < Math.Abs(bestDiff - Tn) Then
                bestFamily = NrcsIntakeValuesTable(i).Family
                bestDiff = bestTime
            End If
        Next i
        Return bestFamily
    End Function
    'Returns the 'best-fit' NRCS Intake Family given the ZnGrass and Tn times
    Public Function FindNrcsApproxFamily(ByVal Zn As Double, ByVal Tn As Double) As NrcsIntakeFamilies
        ' The same search as the formula version, but over NrcsApproxValuesTable with c = 0, which
        ' matches KostiakovC under ApproximateByBestFit.
        Dim bestFamily As NrcsIntakeFamilies = NrcsApproxValuesTable(0).Family
        Dim k As Double = NrcsApproxValuesTable(0).k
        Dim a As Double = NrcsApproxValuesTable(0).a
        Dim c As Double = 0.0
        Dim bestTime As Double = InfiltrationTimeMK(Zn, k, a, 0, c)
        Dim bestDiff As Double = bestTime
        For i As Integer = 1 To NrcsApproxValuesTable.Length - 1
            k = NrcsApproxValuesTable(i).k
            a = NrcsApproxValuesTable(i).a
            bestTime = InfiltrationTimeMK(Zn, k, a, 0, c)
            If Math.Abs(bestTime - Tn) < Math.Abs(bestDiff - Tn) Then
                bestFamily = NrcsApproxValuesTable(i).Family
                bestDiff = bestTime
            End If
        Next
        Return bestFamily
    End Function

    ''' <summary>
    ''' Extends the base table with 'NRCS Family' and 'Limit (mm)' columns, both tagged with the
    ''' instance's DistInterpolation setting. These names must match the ones read by the row-based
    ''' overloads and by ValidateInfiltrationVariations.
    ''' </summary>
    Public Overrides Function AddInfiltrationTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim infilTable As VaryByLoc = MyBase.AddInfiltrationTable(type, time)
        Dim dc As DataColumn = Nothing
        dc = infilTable.Columns.Add("NRCS Family", GetType(NrcsIntakeFamilies))
        dc.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dc = infilTable.Columns.Add("Limit (mm)", GetType(Double))
        dc.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Return infilTable
    End Function
    ''' <summary>
    ''' Builds the base variation table, adds the same two columns as AddInfiltrationTable, and
    ''' seeds one row from this instance's family and limiting depth, so the table starts out
    ''' agreeing with the scalar settings.
    ''' </summary>
    Public Overrides Function CreateInfiltrationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim infilTable As VaryByLoc = MyBase.CreateInfiltrationVariations(type)
        Dim dc As DataColumn = Nothing
        dc = infilTable.Columns.Add("NRCS Family", GetType(NrcsIntakeFamilies))
        dc.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dc = infilTable.Columns.Add("Limit (mm)", GetType(Double))
        dc.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Dim dr As DataRow = infilTable.NewRow
        ' Only column 0 and the two added columns are set; any other base columns keep the values
        ' NewRow gives them.
        dr(0) = 0.0
        dr("NRCS Family") = NrcsFamily
        dr("Limit (mm)") = Dlimit
        infilTable.Rows.Add(dr)
        Return infilTable
    End Function

    ''' <summary>
    ''' KostiakovK and KostiakovA read the same family and option as InfiltrationProperties, so in
    ''' the non-varying case they report the coefficients actually in use.
    ''' </summary>
    Public Function KostiakovK() As Double
        Dim values As NrcsIntakeValues = NrcsIntakeFamilyValues(mNrcsFamily, mNrcsOption)
        Return values.k
    End Function
    Public Function KostiakovA() As Double
        Dim values As NrcsIntakeValues = NrcsIntakeFamilyValues(mNrcsFamily, mNrcsOption)
        Return values.a
    End Function
    ''' <summary>
    ''' Returns the c that pairs with the selected table, 0 for ApproximateByBestFit and 0.007
    ''' otherwise, the same constants the two family searches use.
    ''' </summary>
    Public Function KostiakovC() As Double
        Select Case mNrcsOption
            Case NrcsIntakeOptions.ApproximateByBestFit
                Return 0
            Case Else
                Return 0.007
        End Select
    End Function
    ''' <summary>
    ''' Single-family case: k and a come from the instance's family and option, b is fixed at 0, and
    ''' C and Dlimit are returned together with the depth and rate at the node's Tau.
    ''' </summary>
    Public Overrides Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Dim values As NrcsIntakeValues = NrcsIntakeFamilyValues(mNrcsFamily, mNrcsOption)
        Dim k As Double = values.k
        Dim a As Double = values.a
        Dim b As Double = 0.0
        C = KostiakovC()
        Dlimit = LimitingDepth()

        ' Optimized computes depth and rate in one call; the other path calls separate depth and
        ' rate helpers with the same k, a, b and C.
        If Optimized Then
            InfiltrationPropertiesMK(node.Tau, k, a, b, C, Z, dZdT)
        Else
            Z = InfiltrationDepthMK(node.Tau, k, a, b, C)
            dZdT = InfiltrationRateMK(node.Tau, k, a, b)
        End If
    End Sub
    ''' <summary>
    ''' Location-varying case: the family comes from the upstream row only, since an enum cannot be
    ''' blended, while the limiting depth is interpolated between uRow and dRow at node.X. The
    ''' option and C still come from the instance.
    ''' </summary>
    Protected Friend Overrides Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow, _
     ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Try
            ' CType throws if the cell is DBNull or cannot be converted, and an out-of-range value
            ' throws in the lookup; the catch wraps both.
            Dim nrcsFamily As NrcsIntakeFamilies = CType(uRow("NRCS Family"), NrcsIntakeFamilies)
            Dim values As NrcsIntakeValues = NrcsIntakeFamilyValues(nrcsFamily, mNrcsOption)
            Dim k As Double = values.k
            Dim a As Double = values.a
            Dim b As Double = 0.0
            C = KostiakovC()
            Dlimit = VaryByLoc.Interpolate(node.X, "Limit (mm)", mDistInterpolation, uRow, dRow)

            If Optimized Then
                InfiltrationPropertiesMK(node.Tau, k, a, b, C, Z, dZdT)
            Else
                Z = InfiltrationDepthMK(node.Tau, k, a, b, C)
                dZdT = InfiltrationRateMK(node.Tau, k, a, b)
            End If
        Catch ex As Exception
            Throw New Exception("ModifiedKostiakov:InfiltrationProperties()", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Non-varying depth at Tau. The local c, passed as the third coefficient, is 0, and C1 from
    ''' KostiakovC is the fourth, as with b = 0 and C in InfiltrationProperties.
    ''' </summary>
    Public Overrides Function InfiltrationDepth(ByVal node As Node) As Double
        Dim k As Double = KostiakovK()
        Dim a As Double = KostiakovA()
        Dim c As Double = 0.0
        Dim C1 As Double = KostiakovC()

        Return InfiltrationDepthMK(node.Tau, k, a, c, C1)
    End Function
    ''' <summary>
    ''' Depth from the upstream row's family. Nothing is interpolated here, so dRow is never read.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationDepth(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim z As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim k As Double
            Dim a As Double
            Dim c As Double
            Dim C1 As Double
            Dim nrcsFamily As NrcsIntakeFamilies = CType(uRow("NRCS Family"), NrcsIntakeFamilies)
            Dim values As NrcsIntakeValues = NrcsIntakeFamilyValues(nrcsFamily, mNrcsOption)
            a = values.a
            k = values.k
            c = 0.0
            C1 = KostiakovC()
            z = InfiltrationDepthMK(node.Tau, k, a, c, C1)
        Catch ex As Exception
            Throw New Exception("NrcsIntakeFamily:InfiltrationDepth()", ex)
        End Try
        Return z
    End Function

    ''' <summary>
    ''' The rate helper takes no C, so only k, a and the zero third coefficient affect the result.
    ''' </summary>
    Public Overrides Function InfiltrationRate(ByVal node As Node) As Double
        Dim k As Double = KostiakovK()
        Dim a As Double = KostiakovA()
        Dim c As Double = 0.0
        Dim C1 As Double = KostiakovC()
        Return InfiltrationRateMK(node.Tau, k, a, c)
    End Function
    ''' <summary>
    ''' Rate from the upstream row's family, with the same lookup and error wrapping as the
    ''' row-based InfiltrationDepth.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationRate(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim r As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim k As Double
            Dim a As Double
            Dim c As Double
            Dim C1 As Double
            Dim nrcsFamily As NrcsIntakeFamilies = CType(uRow("NRCS Family"), NrcsIntakeFamilies)
            Dim values As NrcsIntakeValues = NrcsIntakeFamilyValues(nrcsFamily, mNrcsOption)
            a = values.a
            k = values.k
            c = 0.0
            C1 = KostiakovC()
            r = InfiltrationRateMK(node.Tau, k, a, c)
        Catch ex As Exception
            Throw New Exception("NrcsIntakeFamily:InfiltrationRate()", ex)
        End Try
        Return r
    End Function
    ''' <summary>
    ''' Inverts the depth relation: the time at which the family's curve reaches node.Z, with b = 0
    ''' and the option's C.
    ''' </summary>
    Public Overrides Function InfiltrationTime(ByVal node As Node) As Double
        Dim k As Double = KostiakovK()
        Dim a As Double = KostiakovA()
        Dim C1 As Double = KostiakovC()
        Return InfiltrationTimeMK(node.Z, k, a, 0.0, C1)
    End Function
    ''' <summary>
    ''' Same inversion using the upstream row's family; a bad 'NRCS Family' cell surfaces as a
    ''' wrapped exception rather than NaN, because the catch rethrows.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationTime(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim t As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim k As Double
            Dim a As Double
            Dim C1 As Double
            Dim nrcsFamily As NrcsIntakeFamilies = CType(uRow("NRCS Family"), NrcsIntakeFamilies)
            Dim values As NrcsIntakeValues = NrcsIntakeFamilyValues(nrcsFamily, mNrcsOption)
            a = values.a
            k = values.k
            C1 = KostiakovC()
            t = InfiltrationTimeMK(node.Z, k, a, 0, C1)
        Catch ex As Exception
            Throw New Exception("NrcsIntakeFamily:InfiltrationTime()", ex)
        End Try
        Return t
    End Function

    ''' <summary>
    ''' Passes only if the base checks pass and, when a variation dataset exists, every family in it
    ''' is valid; without a dataset this method does not range-check mNrcsFamily.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If MyBase.ValidateProperties() = False Then
            Return False
        End If
        If Not InfiltrationDataSet Is Nothing Then
            If Not ValidateInfiltrationVariations(InfiltrationDataSet) Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True only for values strictly between LowLimit and HighLimit (0..18), clearing any
    ''' pending Srfr error first. Otherwise it sets the message and the InvalidParameter code and
    ''' reaches End Function without a Return, which yields the Boolean default, False.
    ''' </summary>
    Protected Shared Function ValidateNrcsFamily(ByVal nrcsFamily As NrcsIntakeFamilies) As Boolean
        If NrcsIntakeFamilies.LowLimit < nrcsFamily And nrcsFamily < NrcsIntakeFamilies.HighLimit Then
            Call ClearSrfrErrors()
            Return True
        End If
        SrfrErrorMsg = nrcsFamily.ToString & " is not a valid NRCS Intake Family"
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    ''' <summary>
    ''' Runs the shared Infiltration checks first, then requires every table in the dataset to have
    ''' an 'NRCS Family' column and every row's family to pass ValidateNrcsFamily. The first failure
    ''' stops the scan, and its message gets a prefix naming this function.
    ''' </summary>
    Protected Shared Function ValidateInfiltrationVariations(ByVal dataSet As VaryByLocTime) As Boolean
        If Infiltration.ValidateInfiltrationVariations(dataSet) Then
            For Each infiltrationTable As VaryByLoc In dataSet.Tables
                If infiltrationTable.Columns.Contains("NRCS Family") Then
                    For Each dataRow As DataRow In infiltrationTable.Rows
                        Dim nrcsFamily As NrcsIntakeFamilies = CType(dataRow("NRCS Family"), NrcsIntakeFamilies)
                        ' The prefix goes in front of the message ValidateNrcsFamily just set, and
                        ' that call's InvalidParameter code is kept.
                        If Not ValidateNrcsFamily(nrcsFamily) Then
                            SrfrErrorMsg = "NRCS Intake Family variations 'NRCS Family' - " & SrfrErrorMsg
                            Return False
                        End If
                    Next dataRow
                Else
                    SrfrErrorMsg = "NRCS Intake Family variations does not contain 'NRCS Family' column"
                    SrfrErrorCode = SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If
            Next infiltrationTable
        Else
            ' Only the message gets a prefix; the error code stays as the base check left it.
            SrfrErrorMsg = "NRCS Intake Family - " & SrfrErrorMsg
            Return False
        End If
        Return True
    End Function
End Class
