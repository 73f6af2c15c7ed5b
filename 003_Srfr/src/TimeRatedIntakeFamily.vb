''' <summary>
''' A ModifiedKostiakov class whose k and a are derived from a
''' corresponding infiltration time.
''' </summary>
Public Class TimeRatedIntakeFamily
    Inherits ModifiedKostiakov

    ''' <summary>
    ''' No state is set here; mCorrInfiltrationTime keeps the Double default of 0 until
    ''' CorrInfiltrationTime is assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Const sTimeRatedIntakeFamily As String = "TimeRatedIntakeFamily"
    ''' <summary>
    ''' The corresponding infiltration time; the k and a used in every calculation are derived from
    ''' it through SrfrAPI.KostiakovK and SrfrAPI.NrcsA, not stored.
    ''' </summary>
    Protected mCorrInfiltrationTime As Double
    Public Property CorrInfiltrationTime() As Double
        Get
            Return mCorrInfiltrationTime
        End Get
        Set(ByVal Tn As Double)
            mCorrInfiltrationTime = Tn
        End Set
    End Property

#Region " Create Infiltration Variations "

    ''' <summary>
    ''' Only two columns are added, because k and a are derived from "Corr. Time (s)" and b and c
    ''' are fixed at 0.
    ''' </summary>
    Public Overrides Function AddInfiltrationTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim dataTable As VaryByLoc = MyBase.AddInfiltrationTable(type, time)
        Dim dataColumn As DataColumn = Nothing
        dataColumn = dataTable.Columns.Add("Corr. Time (s)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("Limit (mm)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Return dataTable
    End Function

    ''' <summary>
    ''' Seeds a single row from CorrInfiltrationTime and Dlimit so a new variation table starts out
    ''' matching the uniform setting.
    ''' </summary>
    Public Overrides Function CreateInfiltrationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim dataTable As VaryByLoc = MyBase.CreateInfiltrationVariations(type)
        Dim dataColumn As DataColumn = Nothing
        dataColumn = dataTable.Columns.Add("Corr. Time (s)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        dataColumn = dataTable.Columns.Add("Limit (mm)", GetType(Double))
        dataColumn.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
        Dim dataRow As DataRow = dataTable.NewRow
        dataRow(0) = 0
        dataRow("Corr. Time (s)") = CorrInfiltrationTime
        dataRow("Limit (mm)") = Dlimit
        dataTable.Rows.Add(dataRow)
        Return dataTable
    End Function

#End Region

#Region " Cumulative Depth and Rate Integrations "

    ''' <summary>
    ''' Derives k and a from CorrInfiltrationTime on each call and fixes b and C at 0. It then calls
    ''' the MK routines, not the MKTO ones used by TimeOffsetKostiakov. Dlimit still comes from
    ''' LimitingDepth().
    ''' </summary>
    Public Overrides Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Dim locK As Double = SrfrAPI.KostiakovK(CorrInfiltrationTime)
        Dim locA As Double = SrfrAPI.NrcsA(CorrInfiltrationTime)
        Dim locB As Double = 0
        C = 0
        Dlimit = LimitingDepth()
        If SrfrAPI.Optimized Then
            SrfrAPI.InfiltrationPropertiesMK(node.Tau, locK, locA, locB, C, Z, dZdT)
        Else
            Z = SrfrAPI.InfiltrationDepthMK(node.Tau, locK, locA, locB, C)
            dZdT = SrfrAPI.InfiltrationRateMK(node.Tau, locK, locA, locB)
        End If
    End Sub
    ''' <summary>
    ''' The location form interpolates the corresponding time Tn at node.X first and only then
    ''' derives k and a from it. Dlimit is read from the row's "Limit (mm)" column, while C stays 0.
    ''' </summary>
    Protected Friend Overrides Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As System.Data.DataRow, ByVal dRow As System.Data.DataRow, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Try
            Dim x As Double = node.X
            Dim Tn As Double = VaryByLoc.Interpolate(x, "Corr. Time (s)", mDistInterpolation, uRow, dRow)
            Dim locK As Double = SrfrAPI.KostiakovK(Tn)
            Dim locA As Double = SrfrAPI.NrcsA(Tn)
            Dim locB As Double = 0
            C = 0
            Dlimit = VaryByLoc.Interpolate(x, "Limit (mm)", mDistInterpolation, uRow, dRow)
            If SrfrAPI.Optimized Then
                SrfrAPI.InfiltrationPropertiesMK(node.Tau, locK, locA, locB, C, Z, dZdT)
            Else
                Z = SrfrAPI.InfiltrationDepthMK(node.Tau, locK, locA, locB, C)
                dZdT = SrfrAPI.InfiltrationRateMK(node.Tau, locK, locA, locB)
            End If
        Catch ex As Exception
            Throw New Exception("TimeRatedIntakeFamily:InfiltrationProperties()", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same derivation as InfiltrationProperties, with b and c passed as literal zeros.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationDepth(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim depth As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim Tn As Double = VaryByLoc.Interpolate(x, "Corr. Time (s)", mDistInterpolation, uRow, dRow)
            Dim locK As Double = SrfrAPI.KostiakovK(Tn)
            Dim locA As Double = SrfrAPI.NrcsA(Tn)
            depth = SrfrAPI.InfiltrationDepthMK(node.Tau, locK, locA, 0, 0)
        Catch ex As Exception
            Throw New Exception("TimeRatedIntakeFamily:InfiltrationDepth()", ex)
        End Try
        Return depth
    End Function
    Protected Friend Overrides Function InfiltrationRate(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim rate As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim Tn As Double = VaryByLoc.Interpolate(x, "Corr. Time (s)", mDistInterpolation, uRow, dRow)
            Dim locK As Double = SrfrAPI.KostiakovK(Tn)
            Dim locA As Double = SrfrAPI.NrcsA(Tn)
            rate = SrfrAPI.InfiltrationRateMK(node.Tau, locK, locA, 0)
        Catch ex As Exception
            Throw New Exception("TimeRatedIntakeFamily:InfiltrationRate()", ex)
        End Try
        Return rate
    End Function

#End Region

#Region " Infiltration Time "

    ''' <summary>
    ''' Uses the stored corresponding time directly. Given the node's depth Z, it returns the
    ''' matching infiltration time with b and c held at 0.
    ''' </summary>
    Public Overrides Function InfiltrationTime(ByVal node As Node) As Double
        Dim Tn As Double = mCorrInfiltrationTime
        Dim locK As Double = SrfrAPI.KostiakovK(Tn)
        Dim locA As Double = SrfrAPI.NrcsA(Tn)
        Dim tau As Double = SrfrAPI.InfiltrationTimeMK(node.Z, locK, locA, 0, 0)
        Return tau
    End Function
    ''' <summary>
    ''' The location form of the inverse lookup, deriving k and a from the interpolated Tn.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationTime(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim tau As Double = Double.NaN
        Dim x As Double = node.X
        Try
            Dim Tn As Double = VaryByLoc.Interpolate(x, "Corr. Time (s)", mDistInterpolation, uRow, dRow)
            Dim locK As Double = SrfrAPI.KostiakovK(Tn)
            Dim locA As Double = SrfrAPI.NrcsA(Tn)
            tau = SrfrAPI.InfiltrationTimeMK(node.Z, locK, locA, 0, 0)
        Catch ex As Exception
            Throw New Exception("TimeRatedIntakeFamily:InfiltrationTime()", ex)
        End Try
        Return tau
    End Function

#End Region

#Region " Validation "

    ''' <summary>
    ''' The base checks run first. A bad corresponding time gets "Corresponding Infiltration "
    ''' prepended to SrfrAPI's own message.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties Then Return False
        If Not SrfrAPI.ValidateTn(mCorrInfiltrationTime) Then
            SrfrAPI.SrfrErrorMsg = "Corresponding Infiltration " & SrfrAPI.SrfrErrorMsg
            Return False
        End If
        If InfiltrationDataSet IsNot Nothing AndAlso Not ValidateInfiltrationVariations(InfiltrationDataSet) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Mirrors TimeOffsetKostiakov's table check but needs only the "Corr. Time (s)" column, and
    ''' tags failures with "Time-Rated Family".
    ''' </summary>
    Protected Shared Function ValidateInfiltrationVariations(ByVal dataSet As VaryByLocTime) As Boolean
        If Not Infiltration.ValidateInfiltrationVariations(dataSet) Then
            SrfrAPI.SrfrErrorMsg = "Time-Rated Family - " & SrfrAPI.SrfrErrorMsg
            Return False
        End If
        For Each dataTable As VaryByLoc In dataSet.Tables
            If Not dataTable.Columns.Contains("Corr. Time (s)") Then
                SrfrAPI.SrfrErrorMsg = "Time-Rated Family variations does not contain 'Corr. Time (s)' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                Return False
            End If
            For Each dataRow As DataRow In dataTable.Rows
                ' A cell holding DBNull is rejected before the CType.
                If dataRow.IsNull("Corr. Time (s)") Then
                    SrfrAPI.SrfrErrorMsg = "Time-Rated Family variations 'Corr. Time (s)' - value is missing"
                    SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                    Return False
                End If
                ' Each row's time is held to the same ValidateTn rule as the uniform
                ' CorrInfiltrationTime.
                Dim Tn As Double = CType(dataRow("Corr. Time (s)"), Double)
                If Not SrfrAPI.ValidateTn(Tn) Then
                    SrfrAPI.SrfrErrorMsg = "Time-Rated Family variations 'Corr. Time (s)' - " & SrfrAPI.SrfrErrorMsg
                    Return False
                End If
            Next
        Next
        Return True
    End Function

#End Region

End Class
