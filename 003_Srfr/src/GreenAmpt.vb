' Implements the Green-Ampt form of the inherited Infiltration model. It keeps four soil
' parameters and, with the inherited c offset and limiting depth, either applies them uniformly or
' reads them per location from variation tables. For the table path, each value is interpolated at
' the node's distance between an upstream and a downstream row. Every node-based calculation takes
' the earlier node's Tau and Z as its starting point, raises that Z to at least c, and passes the
' result to the SrfrAPI Green-Ampt routines for depth, rate or time. Validation checks the scalar
' parameters first and then every row of every variation table.
Imports System.Runtime.InteropServices

Public Class GreenAmpt
    Inherits Infiltration

    Public Const sGreenAmpt As String = "GreenAmpt"

#Region "Member Variables"
    ''' <summary>
    ''' Phi and Theta0 enter the calculations only as their difference dTheta = Phi - Theta0, while
    ''' hf and Ks go to SrfrAPI unchanged. In the table-driven methods, these four fields are
    ''' shadowed by interpolated locals and are not read.
    ''' </summary>
    Protected mPhi As Double
    Protected mTheta0 As Double
    Protected mHf As Double
    Protected mKs As Double
#End Region

#Region "Public Properities"
    Public Property Phi() As Double
        Get
            Return mPhi
        End Get
        Set(ByVal Value As Double)
            mPhi = Value
        End Set
    End Property

    Public Property Theta0() As Double
        Get
            Return mTheta0
        End Get
        Set(ByVal Value As Double)
            mTheta0 = Value
        End Set
    End Property

    Public Property hf() As Double
        Get
            Return mHf
        End Get
        Set(ByVal Value As Double)
            mHf = Value
        End Set
    End Property

    Public Property Ks() As Double
        Get
            Return mKs
        End Get
        Set(ByVal Value As Double)
            mKs = Value
        End Set
    End Property
#End Region

#Region "Infiltration Table"
    ''' <summary>
    ''' The base call builds the table, and six Green-Ampt columns are then appended with no rows.
    ''' Each column is tagged with the current mDistInterpolation under "DistInterpolation". These
    ''' column names must match, character for character, the strings passed to
    ''' VaryByLoc.Interpolate and checked in ValidateInfiltrationVariations.
    ''' </summary>
    Public Overrides Function AddInfiltrationTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
        Dim infTable As VaryByLoc = MyBase.AddInfiltrationTable(type, time)

        Dim col As DataColumn = Nothing

        col = infTable.Columns.Add("Phi (cm/cm)", GetType(System.Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("Theta0 (cm/cm)", GetType(System.Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("hf (mm)", GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("Ks (m/s)", GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("c (mm)", GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("Limit (mm)", GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)


        Return infTable
    End Function

    ''' <summary>
    ''' Adds the same six columns as AddInfiltrationTable, then one seed row that copies the current
    ''' uniform parameters. A new variation table therefore starts out reproducing the scalar model.
    ''' </summary>
    Public Overrides Function CreateInfiltrationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
        Dim infTable As VaryByLoc = MyBase.CreateInfiltrationVariations(type)
        Dim col As DataColumn = Nothing

        col = infTable.Columns.Add("Phi (cm/cm)", GetType(System.Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("Theta0 (cm/cm)", GetType(System.Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("hf (mm)", GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("Ks (m/s)", GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("c (mm)", GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        col = infTable.Columns.Add("Limit (mm)", GetType(Double))
        col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        'added the values to the table
        Dim row As DataRow = infTable.NewRow
        ' Sets the first column by position, so this relies on the base call having created that
        ' column before the six added here.
        row.Item(0) = 0.0
        row.Item("Phi (cm/cm)") = mPhi
        row.Item("Theta0 (cm/cm)") = mTheta0
        row.Item("hf (mm)") = mHf
        row.Item("Ks (m/s)") = mKs
        row.Item("c (mm)") = mC
        row.Item("Limit (mm)") = mDlimit
        infTable.Rows.Add(row)

        Return infTable
    End Function
#End Region

#Region " Infiltration Functions "
    ''' <summary>
    ''' Fills C, Z, dZdT and Dlimit in one call from the uniform fields, at the node's own Tau and
    ''' flow depth Y. Dlimit comes from the inherited LimitingDepth, whereas the table overload
    ''' interpolates the "Limit (mm)" column instead.
    ''' </summary>
    Public Overrides Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Dim dTheta As Double = Phi - Theta0
        Dim y As Double = node.Y
        Dim tauToPrevNode As Double = 0.0
        Dim zAtPrevNode As Double = 0.0
        Dim prevNode As Node

        ' With no earlier node, the start time stays 0 and the start depth stays 0 until the clamp
        ' below raises it.
        prevNode = node.EarlierNode()
        If Not prevNode Is Nothing Then
            tauToPrevNode = prevNode.Tau
            zAtPrevNode = prevNode.Z
        End If

        ' Keeps the starting depth handed to the Green-Ampt routine from falling below c. For
        ' example, an earlier Z of 2 mm with c = 5 mm gives a start of 5 mm. With no earlier node
        ' and c = 5, the start is also 5.
        If zAtPrevNode < mC Then zAtPrevNode = mC

        C = mC
        Dlimit = LimitingDepth()
        ' Both branches pass the same seven inputs. The optimized branch gets Z and dZdT from a
        ' single combined routine through its ByRef arguments, while the other makes separate
        ' depth and rate calls.
        If SrfrAPI.Optimized Then
            SrfrAPI.InfiltrationPropertiesGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode, Z, dZdT)
        Else
            Z = SrfrAPI.InfiltrationDepthGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)
            dZdT = SrfrAPI.InfiltrationRateGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)
        End If
    End Sub

    ''' <summary>
    ''' Table-driven form of the call above. Phi, Theta0, hf, Ks and c are each interpolated at
    ''' node.X between uRow and dRow using the instance's mDistInterpolation. The interpolated c is
    ''' both returned through C and used for the starting-depth clamp.
    ''' </summary>
    Protected Friend Overrides Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
        Try
            Dim distance As Double = node.X

            Dim Phi As Double = VaryByLoc.Interpolate(distance, "Phi (cm/cm)", mDistInterpolation, uRow, dRow)
            Dim Theta0 As Double = VaryByLoc.Interpolate(distance, "Theta0 (cm/cm)", mDistInterpolation, uRow, dRow)
            Dim hf As Double = VaryByLoc.Interpolate(distance, "hf (mm)", mDistInterpolation, uRow, dRow)
            Dim Ks As Double = VaryByLoc.Interpolate(distance, "Ks (m/s)", mDistInterpolation, uRow, dRow)
            C = VaryByLoc.Interpolate(distance, "c (mm)", mDistInterpolation, uRow, dRow)
            Dim dTheta As Double = Phi - Theta0
            Dim y As Double = node.Y
            Dim tauToPrevNode As Double = 0.0
            Dim zAtPrevNode As Double = 0.0
            Dim prevNode As Node

            prevNode = node.EarlierNode()
            If Not prevNode Is Nothing Then
                tauToPrevNode = prevNode.Tau
                zAtPrevNode = prevNode.Z
            End If

            If zAtPrevNode < C Then zAtPrevNode = C


            ' Unlike the uniform overload, the limiting depth here varies with location,
            ' interpolated from the "Limit (mm)" column.
            Dlimit = VaryByLoc.Interpolate(distance, "Limit (mm)", mDistInterpolation, uRow, dRow)
            If SrfrAPI.Optimized Then
                SrfrAPI.InfiltrationPropertiesGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode, Z, dZdT)
            Else
                Z = SrfrAPI.InfiltrationDepthGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)
                dZdT = SrfrAPI.InfiltrationRateGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)
            End If
        Catch e As System.Exception
            ' Rethrows with the class and method name while keeping the original as the inner
            ' exception, so the lookup or API call that failed is not lost.
            Throw New System.Exception("GreenAmpt:InfiltrationProperties()", e)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-only version of the uniform calculation. It always uses the separate depth routine,
    ''' whatever the Optimized setting.
    ''' </summary>
    Public Overrides Function InfiltrationDepth(ByVal node As Node) As Double
        Dim dTheta As Double = Phi - Theta0
        Dim y As Double = node.Y
        Dim tauToPrevNode As Double = 0.0
        Dim zAtPrevNode As Double = 0.0
        Dim prevNode As Node
        Dim z As Double

        prevNode = node.EarlierNode()
        If Not prevNode Is Nothing Then
            tauToPrevNode = prevNode.Tau
            zAtPrevNode = prevNode.Z
        End If

        If zAtPrevNode < mC Then zAtPrevNode = mC
        z = SrfrAPI.InfiltrationDepthGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)

        Return z

    End Function

    ''' <summary>
    ''' Works without a node, so it uses a fixed flow depth of 0.075 and a zero earlier time. The
    ''' start depth becomes the larger of 0 and mC: mC = 0 gives 0, and mC = 3 gives 3.
    ''' </summary>
    Public Overloads Overrides Function InfiltrationDepth(ByVal tau As Double) As Double
        Dim y As Double = 0.075
        Dim dTheta As Double = Phi - Theta0
        Dim tauToPrevNode As Double = 0.0
        Dim zAtPrevNode As Double = 0.0
        Dim z As Double

        If zAtPrevNode < mC Then zAtPrevNode = mC
        z = SrfrAPI.InfiltrationDepthGA(tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)

        Return z
    End Function

    ''' <summary>
    ''' Table-driven depth at one node. The NaN initial value is only a placeholder, because any
    ''' failure is rethrown rather than returned.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationDepth(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim distance As Double

        Dim zAtNode As Double = Double.NaN
        distance = node.X
        Try
            Dim Phi As Double = VaryByLoc.Interpolate(distance, "Phi (cm/cm)", mDistInterpolation, uRow, dRow)
            Dim Theta0 As Double = VaryByLoc.Interpolate(distance, "Theta0 (cm/cm)", mDistInterpolation, uRow, dRow)
            Dim hf As Double = VaryByLoc.Interpolate(distance, "hf (mm)", mDistInterpolation, uRow, dRow)
            Dim Ks As Double = VaryByLoc.Interpolate(distance, "Ks (m/s)", mDistInterpolation, uRow, dRow)
            Dim c As Double = VaryByLoc.Interpolate(distance, "c (mm)", mDistInterpolation, uRow, dRow)
            Dim dTheta As Double = Phi - Theta0
            Dim y As Double = node.Y
            Dim tauToPrevNode As Double = 0.0
            Dim zAtPrevNode As Double = 0.0
            Dim prevNode As Node

            prevNode = node.EarlierNode()
            If Not prevNode Is Nothing Then
                tauToPrevNode = prevNode.Tau
                zAtPrevNode = prevNode.Z
            End If

            ' Clamps against the interpolated c for this location, not the uniform mC field.
            If zAtPrevNode < c Then zAtPrevNode = c

            zAtNode = SrfrAPI.InfiltrationDepthGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)
        Catch e As System.Exception
            Throw New System.Exception("GreenAmpt:InfiltrationDepth()", e)
        End Try

        Return zAtNode
    End Function

    ''' <summary>
    ''' Rate-only version of the uniform calculation. It has the same earlier-node start and c clamp
    ''' as InfiltrationDepth, but calls the rate routine.
    ''' </summary>
    Public Overrides Function InfiltrationRate(ByVal node As Node) As Double
        Dim dZdT As Double
        Dim dTheta As Double = Phi - Theta0
        Dim y As Double = node.Y
        Dim tauToPrevNode As Double = 0.0
        Dim zAtPrevNode As Double = 0.0
        Dim prevNode As Node

        prevNode = node.EarlierNode()
        If Not prevNode Is Nothing Then
            tauToPrevNode = prevNode.Tau
            zAtPrevNode = prevNode.Z
        End If

        If zAtPrevNode < mC Then zAtPrevNode = mC
        dZdT = SrfrAPI.InfiltrationRateGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)

        Return dZdT
    End Function

    ''' <summary>
    ''' Table-driven rate at one node. Parameters are interpolated at node.X exactly as in the depth
    ''' overload, so both describe the same soil at that location.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationRate(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim dZdT As Double
        Dim distance As Double

        dZdT = Double.NaN
        distance = node.X
        Try
            Dim Phi As Double = VaryByLoc.Interpolate(distance, "Phi (cm/cm)", mDistInterpolation, uRow, dRow)
            Dim Theta0 As Double = VaryByLoc.Interpolate(distance, "Theta0 (cm/cm)", mDistInterpolation, uRow, dRow)
            Dim hf As Double = VaryByLoc.Interpolate(distance, "hf (mm)", mDistInterpolation, uRow, dRow)
            Dim Ks As Double = VaryByLoc.Interpolate(distance, "Ks (m/s)", mDistInterpolation, uRow, dRow)
            Dim c As Double = VaryByLoc.Interpolate(distance, "c (mm)", mDistInterpolation, uRow, dRow)
            Dim dTheta As Double = Phi - Theta0
            Dim y As Double = node.Y
            Dim tauToPrevNode As Double = 0.0
            Dim zAtPrevNode As Double = 0.0
            Dim prevNode As Node

            prevNode = node.EarlierNode()
            If Not prevNode Is Nothing Then
                tauToPrevNode = prevNode.Tau
                zAtPrevNode = prevNode.Z
            End If

            If zAtPrevNode < c Then zAtPrevNode = c

            dZdT = SrfrAPI.InfiltrationRateGA(node.Tau, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)
        Catch e As System.Exception
            Throw New System.Exception("GreenAmpt:InfiltrationRate()", e)
        End Try

        Return dZdT
    End Function

    ''' <summary>
    ''' Runs in the opposite direction from InfiltrationDepth: it passes the node's current depth Z
    ''' rather than its Tau and gets back the time needed to reach that depth.
    ''' </summary>
    Public Overrides Function InfiltrationTime(ByVal node As Node) As Double
        Dim tau As Double
        Dim dTheta As Double = Phi - Theta0
        Dim y As Double = node.Y
        Dim tauToPrevNode As Double = 0.0
        Dim zAtPrevNode As Double = 0.0
        Dim prevNode As Node

        prevNode = node.EarlierNode()
        If Not prevNode Is Nothing Then
            tauToPrevNode = prevNode.Tau
            zAtPrevNode = prevNode.Z
        End If

        If zAtPrevNode < mC Then zAtPrevNode = mC
        ' node.Z is the target depth here, while zAtPrevNode, raised to at least c, is the
        ' starting depth from the earlier node.
        tau = SrfrAPI.InfiltrationTimeGA(node.Z, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)
        Return tau
    End Function

    ''' <summary>
    ''' Table-driven time calculation, with the same interpolation and clamp as the other table
    ''' overloads. It also rethrows instead of returning the NaN placeholder.
    ''' </summary>
    Protected Friend Overrides Function InfiltrationTime(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        Dim tau As Double = Double.NaN
        Dim distance As Double

        distance = node.X
        Try
            Dim Phi As Double = VaryByLoc.Interpolate(distance, "Phi (cm/cm)", mDistInterpolation, uRow, dRow)
            Dim Theta0 As Double = VaryByLoc.Interpolate(distance, "Theta0 (cm/cm)", mDistInterpolation, uRow, dRow)
            Dim hf As Double = VaryByLoc.Interpolate(distance, "hf (mm)", mDistInterpolation, uRow, dRow)
            Dim Ks As Double = VaryByLoc.Interpolate(distance, "Ks (m/s)", mDistInterpolation, uRow, dRow)
            Dim c As Double = VaryByLoc.Interpolate(distance, "c (mm)", mDistInterpolation, uRow, dRow)
            Dim dTheta As Double = Phi - Theta0
            Dim y As Double = node.Y
            Dim tauToPrevNode As Double = 0.0
            Dim zAtPrevNode As Double = 0.0
            Dim prevNode As Node

            prevNode = node.EarlierNode()
            If Not prevNode Is Nothing Then
                tauToPrevNode = prevNode.Tau
                zAtPrevNode = prevNode.Z
            End If

            If zAtPrevNode < c Then zAtPrevNode = c
            tau = SrfrAPI.InfiltrationTimeGA(node.Z, dTheta, y, hf, Ks, tauToPrevNode, zAtPrevNode)
        Catch e As System.Exception
            Throw New System.Exception("GreenAmpt:InfiltrationTime()", e)
        End Try

        Return tau
    End Function

#End Region

    ''' <summary>
    ''' Checks the base properties first, then each Green-Ampt scalar in turn, and stops at the
    ''' first failure. Each SrfrAPI validator sets SrfrErrorMsg, and this method prefixes the
    ''' parameter name so the message says which value failed. Variation tables are checked only
    ''' when an InfiltrationDataSet exists.
    ''' </summary>
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties() Then Return False

        If Not SrfrAPI.ValidateTheta(mPhi) Then
            SrfrAPI.SrfrErrorMsg = "Phi " + SrfrAPI.SrfrErrorMsg
            Return False
        End If

        If Not SrfrAPI.ValidateTheta(mTheta0) Then
            SrfrAPI.SrfrErrorMsg = "Theta0 " + SrfrAPI.SrfrErrorMsg
            Return False
        End If

        If Not SrfrAPI.ValidatePressure(mHf) Then
            SrfrAPI.SrfrErrorMsg = "hf " + SrfrAPI.SrfrErrorMsg
            Return False
        End If

        If Not SrfrAPI.ValidateConductivity(mKs) Then
            SrfrAPI.SrfrErrorMsg = "Ks " + SrfrAPI.SrfrErrorMsg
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
    ''' Runs the shared base checks first, prefixing "Green-Ampt - " to any failure. It then
    ''' requires the four Green-Ampt columns in every table and applies the scalar validators to
    ''' each row. The c and Limit columns are not checked in this method.
    ''' </summary>
    Protected Shared Function ValidateInfiltrationVariations(ByVal dataSet As VaryByLocTime) As Boolean
        If Not Infiltration.ValidateInfiltrationVariations(dataSet) Then
            SrfrAPI.SrfrErrorMsg = "Green-Ampt - " + SrfrAPI.SrfrErrorMsg
            Return False
        End If

        Dim table As VaryByLoc
        Dim row As DataRow
        For Each table In dataSet.Tables
            ' A missing column sets both the message and the InvalidVaryByLocTime error code.
            ' Row-value failures below rely on the validator for the code and only extend the
            ' message.
            If Not table.Columns.Contains("Phi (cm/cm)") Then
                SrfrAPI.SrfrErrorMsg = "Green-Ampt variations does not contain 'Phi (cm/cm)' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                Return False
            End If

            If Not table.Columns.Contains("Theta0 (cm/cm)") Then
                SrfrAPI.SrfrErrorMsg = "Green-Ampt variations does not contain 'Theta0 (cm/cm)' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                Return False
            End If

            If Not table.Columns.Contains("hf (mm)") Then
                SrfrAPI.SrfrErrorMsg = "Green-Ampt variations does not contain 'hf (mm)' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                Return False
            End If

            If Not table.Columns.Contains("Ks (m/s)") Then
                SrfrAPI.SrfrErrorMsg = "Green-Ampt variations does not contain 'Ks (m/s)' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
                Return False
            End If

            ' Returns at the first row with a bad value. A DBNull cell makes CDbl throw rather
            ' than return False.
            For Each row In table.Rows
                Dim inflVar As Double = CDbl(row.Item("Phi (cm/cm)"))
                If Not SrfrAPI.ValidateTheta(inflVar) Then
                    SrfrAPI.SrfrErrorMsg = "Green-Ampt variations 'Phi (cm/cm)' - " + SrfrAPI.SrfrErrorMsg
                    Return False
                End If

                inflVar = CDbl(row.Item("Theta0 (cm/cm)"))
                If Not SrfrAPI.ValidateTheta(inflVar) Then
                    SrfrAPI.SrfrErrorMsg = "Green-Ampt variations 'Theta0 (cm/cm)' - " + SrfrAPI.SrfrErrorMsg
                    Return False
                End If

                inflVar = CDbl(row.Item("hf (mm)"))
                If Not SrfrAPI.ValidatePressure(inflVar) Then
                    SrfrAPI.SrfrErrorMsg = "Green-Ampt variations 'hf (mm)' - " + SrfrAPI.SrfrErrorMsg
                    Return False
                End If

                inflVar = CDbl(row.Item("Ks (m/s)"))
                If Not SrfrAPI.ValidateConductivity(inflVar) Then
                    SrfrAPI.SrfrErrorMsg = "Green-Ampt variations 'Ks (m/s)' - " + SrfrAPI.SrfrErrorMsg
                    Return False
                End If
            Next
        Next
        Return True
    End Function
End Class
