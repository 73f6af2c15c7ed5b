Imports System.Collections.ObjectModel

''' <summary>
''' A tabulated inflow is defined by a table of times and inflow rates.
''' Between the points of the table the inflow rate is interpolated linearly.
''' This allows simulation of inflows that are neither constant nor of a
''' functional form, such as measured inflow data.
''' </summary>
Public Class TabulatedInflow : Inherits Inflow
    Public Const sTabulatedInflow As String = "TabulatedInflow"
    ''' <summary>
    ''' Rows hold the VaryByTime time column plus a Q0 column. InflowRate and AppliedVolume walk
    ''' the rows in stored order, while SurgeNumber and SimulationInflowTable read them by
    ''' position: time at 0 and Q0 at 1.
    ''' </summary>
    Protected mInflowTable As VaryByTime
    Friend ReadOnly Property InflowTable() As VaryByTime
        Get
            Return mInflowTable
        End Get
    End Property
    '    Removes the tabulated inflow points.
    '-------------------------------------------------------------------------
    Public Sub ClearInflowTable()
        If Not mInflowTable Is Nothing Then
            mInflowTable.Clear()
            mInflowTable.Dispose()
            mInflowTable = Nothing
        End If
    End Sub

    '    Adds a new tabulated inflow point to the inflow table.  The variables
    '    are added in seconds and m^3/s.
    '-------------------------------------------------------------------------
    Public Sub AddInflowChange(ByVal T As Double, ByVal Q0 As Double)
        Dim dr As DataRow

        ' Values are not checked here. ValidateInflowTable checks them before InflowRate and
        ' AppliedVolume use the table.
        If mInflowTable Is Nothing Then
            mInflowTable = New VaryByTime

            mInflowTable.Columns.Add(sQ0, GetType(Double))
        End If

        dr = mInflowTable.NewRow
        dr.Item("Time (s)") = T
        dr.Item(sQ0) = Q0
        mInflowTable.Rows.Add(dr)

        ' A point at time zero sets mQ0 and resets mTco to zero. mTco ends as the largest time
        ' only if the zero-time point is added before the others.
        If T = 0 Then
            mTco = T
            mQ0 = Q0
        End If

        If mTco < T Then mTco = T
    End Sub

    '	Calculates the current inflow rate.
    '-------------------------------------------------------------------------
    Public Overrides Function InflowRate(ByVal T As Double) As Double
        Dim Qin As Double = 0.0R

        ' An invalid time or table gives a rate of 0 rather than an error.
        If SrfrAPI.ValidateTime(T) Then
            If ValidateInflowTable(mInflowTable) Then
                Try

                    Dim Tt As Double
                    Dim Tf As Double
                    Dim Q0t As Double
                    Dim Q0f As Double

                    ' The walk starts from an implied point (0, 0), so T = 0 returns 0 and
                    ' times before the first row interpolate from zero.
                    Tt = 0
                    Q0t = 0
                    For Each dr As DataRow In mInflowTable.Rows
                        Tf = CDbl(dr.Item("Time (s)"))
                        Q0f = CDbl(dr.Item(sQ0))
                        If T <= Tt Then
                            Return Q0t
                        ElseIf T < Tf Then
                            ' Rows (0, 0.05) and (600, 0.1) give 0.05 + 300 × 0.05 / 600 =
                            ' 0.075 m³/s at T = 300.
                            Return (Q0t + (T - Tt) * (Q0f - Q0t) / (Tf - Tt))
                        Else
                            Tt = Tf
                            Q0t = Q0f
                        End If
                    Next
                    ' At or after the last tabulated time the rate is 0.
                    Return Qin
                Catch ex As System.Exception
                    Throw New System.Exception("TabulatedInflow:InflowRate()", ex)

                End Try
            End If
        End If
        Return Qin
    End Function

    '	Calculates the current volume that has been applied to the field.
    '-------------------------------------------------------------------------
    Public Overrides Function AppliedVolume(ByVal T As Double) As Double
        ' NaN, not 0, is returned for an invalid time or table.
        Dim V As Double = Double.NaN
        Dim Tt As Double
        Dim Q0t As Double

        If SrfrAPI.ValidateTime(T) Then
            If ValidateInflowTable(mInflowTable) Then
                Try
                    Tt = CDbl(mInflowTable.Rows(0).Item("Time (s)"))
                    Q0t = CDbl(mInflowTable.Rows(0).Item(sQ0))
                    V = 0.0R


                    For i As Integer = 1 To mInflowTable.Rows.Count - 1
                        Dim Tf As Double = CDbl(mInflowTable.Rows(i).Item("Time (s)"))
                        Dim Q0f2 As Double = CDbl(mInflowTable.Rows(i).Item(sQ0))
                        If Tf < T Then
                            ' Each segment that ends before T is added as a trapezoid. Past
                            ' the last row the volume stays at the table total.
                            V += (Q0f2 + Q0t) / 2 * (Tf - Tt)
                        Else
                            ' The segment holding T is cut at T by interpolation. With the
                            ' rows above, T = 300 gives (0.075 + 0.05) / 2 × 300 = 18.75 m³.
                            Dim Q0ff As Double = Q0t + (T - Tt) * (Q0f2 - Q0t) / (Tf - Tt)

                            V += (Q0ff + Q0t) / 2 * (T - Tt)

                            Exit For
                        End If
                        Tt = Tf
                        Q0t = Q0f2
                    Next
                Catch ex As System.Exception
                    Throw New System.Exception("TabulatedInflow:AppliedVolume()", ex)

                End Try
            End If
        End If
        Return V
    End Function

    '	Finds the number of surges within this type of inflow.  In a Tabulated
    '	Inflow, a surge is said to exist when the inflow rate changes from off
    '	to on.
    '-------------------------------------------------------------------------
    Public Overrides Function SurgeNumber(ByVal T As Double) As Integer
        Dim Q0t As Double
        Dim Q0f As Double
        Dim Tf As Double
        Dim Tt As Double
        ' The count starts at 1 for the first surge. Each later rise from zero to a positive
        ' rate adds one, once T is past that point's time. When the first rate is zero, the
        ' first rise is that first surge.
        Dim Surges As Integer = 1

        ' mInflowTable must not be Nothing here, and a one-row table gives 1.
        If mInflowTable.Rows.Count > 1 Then
            With mInflowTable.Rows(0)
                Tt = CDbl(.Item(0))
                Q0t = CDbl(.Item(1))
            End With
            If Q0t <= 0 Then Surges = 0

            For i As Integer = 1 To mInflowTable.Rows.Count - 1
                With mInflowTable.Rows(i)
                    Tf = CDbl(.Item(0))

                    If T <= Tf Then Exit For

                    Q0f = CDbl(.Item(1))
                    '   0 to on is an extra surge
                    If Q0t <= 0 And 0 < Q0f Then
                        Surges += 1
                    End If
                    Tt = Tf
                    Q0t = Q0f
                End With
            Next
        End If
        Return Math.Max(Surges, 1)
    End Function

    '    Creates a copy of the inflow table as pairs of times and inflow rates.
    '-----------------------------------------------------------------------------------
    Public Overrides Function SimulationInflowTable() As VaryByTime
        ' A separate table is built, so changes to the returned rows do not alter InflowTable.
        Dim vary_time As New VaryByTime

        vary_time.Columns.Add(sQ0, GetType(Double))

        For Each dr1 As DataRow In InflowTable.Rows
            Dim t As Double
            Dim Q As Double

            t = CDbl(dr1(0))
            Q = CDbl(dr1(1))

            Dim dr2 As DataRow = vary_time.NewRow
            dr2.Item("Time (s)") = t
            dr2.Item(sQ0) = Q
            vary_time.Rows.Add(dr2)
        Next
        Return vary_time
    End Function

    Friend Overrides Function InflowDists(ByVal CellWidth As Double) As ReadOnlyCollection(Of Double)
        Dim InflowDistsList As ReadOnlyCollection(Of Double) = Nothing
        Dim distList As New List(Of Double)
        Dim UniformCellCount As Integer = 0

        ' This is the same first-cell refinement as in SurgeInflow, without cutoff distances.
        ' 40 nodes or fewer give 3 extra points, 41 to 60 give 2, and 61 to 80 give 1.
        If 0 < mL Then
            Dim Nodes As Integer = CInt(mL / CellWidth)
            Select Case Nodes
                Case Is <= 40
                    UniformCellCount = 4
                Case Is <= 60
                    UniformCellCount = 3
                Case Is <= 80
                    UniformCellCount = 2
            End Select
        End If
        If 0 < UniformCellCount Then
            For c As Integer = 1 To UniformCellCount - 1
                distList.Add(CellWidth * c / UniformCellCount)
            Next
        End If

        InflowDistsList = distList.AsReadOnly
        Return InflowDistsList
    End Function

    'Finds all times that are needed in the Selection interface.
    Friend Overrides Function InflowTimes(ByVal width As Double) As ReadOnlyCollection(Of Double)
        Dim InflowTimesList As ReadOnlyCollection(Of Double) = Nothing
        ' Nothing is returned when no table exists. The list always starts at 0, and the walk
        ' starts from an implied point (0, 0).
        If Not InflowTable Is Nothing Then
            Dim TimesList As New List(Of Double)
            TimesList.Add(0)
            Dim Q0_0 As Double = 0
            Dim T_0 As Double = 0
            For Each dr As DataRow In InflowTable.Rows
                Dim T_1 As Double = CDbl(dr.Item("Time (s)"))
                Dim Q0_1 As Double = CDbl(dr.Item(sQ0))
                Dim dT As Double = T_1 - T_0
                ' A row not later than the previous one adds no times.
                If 0 < dT Then
                    Dim dQ0 As Double = Math.Abs(Q0_1 - Q0_0)
                    Dim dL As Double = dQ0 / width
                    Dim myV As Double = dL / dT
                    ' Steep segments are split into at most 8 equal parts. With dT = 600, a
                    ' change of 0.05 m³/s and width 1, myV ≈ 8.3e-5 exceeds maxV ≈ 2.1e-7. The
                    ' target step is then 1.5 s, NumCells is capped at 8, and times 75, 150 …
                    ' 525 are added before 600.
                    Dim maxV As Double = 0.001 / dT / 8
                    If maxV < myV Then
                        Dim TargDeltatime As Double = dT * maxV / myV
                        Dim NumCells As Integer = Math.Min(CInt(dT / TargDeltatime), 8)
                        TargDeltatime = dT / NumCells
                        For j As Integer = 1 To NumCells - 1
                            Dim Tj As Double = T_0 + j * TargDeltatime
                            TimesList.Add(Tj)
                        Next
                    End If
                    TimesList.Add(T_1)

                End If
                Q0_0 = Q0_1
                T_0 = T_1
            Next
            InflowTimesList = TimesList.AsReadOnly
        End If

        Return InflowTimesList
    End Function

#Region "copied from Fixed_advance.vb"

    '**************************************************************** ValidateProperties
    Public Overrides Function ValidateProperties() As Boolean
        If Not MyBase.ValidateProperties() Then Return False
        If Not mInflowTable Is Nothing Then
            If Not ValidateInflowTable(mInflowTable) Then Return False
            ' Surges are counted as rises from zero to a positive rate, starting from an
            ' implied zero, so a positive first rate counts as the first surge.
            mNumberOfSurges = 0
            If 1 < mInflowTable.Rows.Count Then

                Dim Q0_0 As Double = 0
                Dim T_0 As Double = 0

                For i As Integer = 0 To mInflowTable.Rows.Count - 1
                    With mInflowTable.Rows(i)
                        Dim T_1 As Double = CDbl(.Item(0))
                        Dim Q0_1 As Double = CDbl(.Item(1))

                        If Q0_0 <= 0 And 0 < Q0_1 Then
                            mNumberOfSurges += 1
                        End If
                        T_0 = T_1
                        Q0_0 = Q0_1
                    End With
                Next
            End If
            ' Ten extra timesteps are allowed per table row, so 5 rows give 50.
            mAdditionalTimesteps = mInflowTable.Rows.Count * 10
        End If
        Return True

    End Function
    ' *********************************************************************** ValidateInflowTable
    '	Ensures the tabulated inflow table values are all present and are reasonable.
    '-------------------------------------------------------------------------
    Protected Shared Function ValidateInflowTable(ByVal inflowTable As VaryByTime) As Boolean
        ' A table already marked Validated is accepted without rechecking, and errors are
        ' cleared. No table at all fails in VaryByTime.Validate.
        If inflowTable IsNot Nothing AndAlso inflowTable.Validated Then
            SrfrAPI.ClearSrfrErrors()
            Return True
        End If
        If VaryByTime.Validate(inflowTable) Then
            If Not inflowTable.Columns.Contains(sQ0) Then
                SrfrAPI.SrfrErrorMsg = "Inflow Table has no 'Q0' column"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByTime
                Return False
            End If

            If inflowTable.Columns(sQ0).DataType IsNot GetType(Double) Then
                SrfrAPI.SrfrErrorMsg = "'Q0' column must be Double"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByTime
                Return False
            End If

            ' At least two rows are required. Zero rates are allowed, but negative rates are
            ' not.
            If 2 <= inflowTable.Rows.Count Then
                For Each dr As DataRow In inflowTable.Rows
                    Dim Q As Double = CDbl(dr(sQ0))
                    If Q < 0 Then
                        SrfrAPI.SrfrErrorMsg = "Inflow Table contains negative inflow rate(s)"
                        SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByTime
                        Return False
                    End If
                Next
            Else
                SrfrAPI.SrfrErrorMsg = "Inflow Table must have at least two DataRows"
                SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByTime
                Return False
            End If
        Else
            Return False
        End If
        inflowTable.Validated = True
        SrfrAPI.ClearSrfrErrors()
        Return True
    End Function
#End Region

End Class
