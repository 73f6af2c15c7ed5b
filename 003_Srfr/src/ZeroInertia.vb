Imports System.Collections.ObjectModel

Public Class ZeroInertia : Inherits SolutionModel


    Public Const sZeroInertia As String = "ZeroInertia"
    Public Const DefaultPhiL As Double = 0.5
    Protected mPhiL As Double = DefaultPhiL

    ''' <summary>
    ''' Every cell gets the same left weight, whatever cell is passed.
    ''' </summary>
    Public Overrides Function PhiL(ByVal cell As Cell) As Double
        Return mPhiL
    End Function


    Public Sub New()
        ' Ylow is one tenth of Ymin. The stream tests use Ymin, Ymin/2 and Ylow/2 as nested
        ' thresholds.
        mYmin = 0.0005
        mYlow = 0.00005
        Return
    End Sub

    Friend Overrides Function InitializeAndValidate() As Boolean
        Dim StreamsOK As Boolean = MyBase.InitializeAndValidate()
        Return StreamsOK
    End Function

    Friend Overrides Function SolutionModelDists() As ReadOnlyCollection(Of Double)
        ' The list is built once and cached; later calls return it without recomputing.
        If Not (mSolutionModelDists Is Nothing) Then
            Return mSolutionModelDists.AsReadOnly
        End If
        mSolutionModelDists = New Generic.List(Of Double)
        Dim dx As Double
        Dim X As Double
        Dim L As Double
        X = 0
        L = mSrfrAPI.CrossSection.Length
        ' Every branch below replaces this dx.
        dx = mContinuum.CellWidth / 4
        Select Case mSrfrAPI.CrossSection.DownstreamBoundary
            Case CrossSection.DownstreamConditions.OpenEnd
                ' At an open end, one point is placed half a cell upstream of the end, capped at
                ' L/20. For example, L = 300 and CellWidth = 10 give dx = min(5, 15) = 5 and X =
                ' 295.
                dx = Math.Min(mContinuum.CellWidth / 2, L / 20)
                X = L - dx
                ' Points near a distance disturbance are skipped, so the list can hold fewer
                ' points or none.
                If Not (mContinuum.NearDistDisturbance(X, dx)) Then
                    mSolutionModelDists.Add(X)
                End If
            Case Else
                If 1 < mSrfrAPI.Inflow.NumberOfSurges Then
                    dx = Math.Min(mContinuum.CellWidth / 2, L / 20)
                    X = L - dx
                    If Not (mContinuum.NearDistDisturbance(X, dx)) Then
                        mSolutionModelDists.Add(X)
                    End If
                Else
                    ' With one surge and no open end, four points are spaced a full cell apart,
                    ' capped at L/20. For example, L = 300 and CellWidth = 10 give X = 290, 280,
                    ' 270 and 260.
                    dx = Math.Min(mContinuum.CellWidth, L / 20)
                    For k As Integer = 1 To 4
                        X = L - k * dx
                        If Not (mContinuum.NearDistDisturbance(X, dx)) Then
                            mSolutionModelDists.Add(X)
                        End If
                    Next k
                End If
        End Select
        Return mSolutionModelDists.AsReadOnly
    End Function

    Friend Overrides Sub WettedPerimeterParameters(ByVal node As Node, ByRef WP1 As Double, ByRef WP2 As Double, ByRef ZDWP As Double, ByRef dWPdYV As Double)
        MyBase.WettedPerimeterParameters(node, WP1, WP2, ZDWP, dWPdYV)
        Dim NewTimestep As Timestep = node.Timestep
        Dim Node1 As Node
        Dim Timestep0 As Timestep
        Dim NextToLastNode As Node
        ' Only the Local method is adjusted; other methods keep the base values.
        Select Case mPlat.WettedPerimeterMethod
            Case Infiltration.WettedPerimeterMethods.Local
                If node.X = 0 Then
                    ' During drainback, the upstream node takes node 1's wetted-perimeter values.
                    ' This needs at least two nodes; otherwise the base values stay.
                    If NewTimestep.LBFLG = LBFLGS.Drainback Then
                        If 1 < NewTimestep.Nodes.Count Then
                            Node1 = NewTimestep.Nodes(1)
                            WP1 = Node1.EarlierNode.WP
                            WP2 = Node1.WP
                            ZDWP = Node1.C
                            dWPdYV = Node1.dWPdY
                        End If
                    End If
                ElseIf node.X >= mPlat.Length AndAlso node.Timestep.RBFLG = RBFLGS.Runoff Then
                    Timestep0 = NewTimestep.EarlierTimestep
                    NextToLastNode = NewTimestep.NextToLastNode()
                    ' If the previous step was already in runoff, both wetted perimeters come from
                    ' the next-to-last node. On the first runoff step, the earlier value comes
                    ' from this node instead.
                    If Timestep0.RBFLG = RBFLGS.Runoff Then
                        WP1 = NextToLastNode.EarlierNode.WP
                        WP2 = NextToLastNode.WP
                        ZDWP = node.C
                        dWPdYV = node.dWPdY
                    Else
                        WP1 = node.EarlierNode.WP
                        WP2 = NextToLastNode.WP
                        ZDWP = node.C
                        dWPdYV = node.dWPdY
                    End If
                End If
        End Select
        Return
    End Sub

    Friend Overrides Sub InitializeNode0(ByVal node0 As Node)
        Dim Node1 As Node = node0.EarlierNode
        If node0.X = 0 Then
            ' Inflow is sampled one time unit past the earlier node's time. If it is zero there,
            ' the current time level is used.
            Dim Tk As Double = Node1.T + 1
            Dim Qin As Double
            Qin = mInflow.InflowRate(Tk) / mPlat.FurrowsPerSet
            If Qin = 0 Then
                Tk = node0.Timestep.T
                Qin = mInflow.InflowRate(Tk) / mPlat.FurrowsPerSet
            End If
            Dim S0 As Double = mPlat.S0(0, Tk)
            Dim Yn As Double = mPlat.Yn(Qin, S0, 0, Tk)
            node0.Q = Qin
            ' Normal depth is used at the start of the run and when inflow resumes after
            ' non-positive Q. It is floored at Ymin/2, which is 0.00025 with the constructor's
            ' Ymin. Otherwise the earlier depth carries over.
            If (Node1.T = 0) Then
                node0.Y = Math.Max(Yn, mYmin / 2)
            ElseIf ((Node1.Q <= 0) And (0 < Qin)) Then
                node0.Y = Math.Max(Yn, mYmin / 2)
            Else
                node0.Y = Node1.Y
            End If
            node0.CHNLGZ()

        ElseIf node0.Q > 0 Then
            node0.Q = 0
        ElseIf (0 < Node1.S0) Then
            node0.Q = 0
        End If
        Return
    End Sub

    Friend Overrides Sub InitializeTipNode(ByVal tipNode As Node, ByVal Q As Double, ByVal Y As Double)
        ' At or past the field length, the given Q is kept, and depth is the given Y only while
        ' ponding, otherwise Ylow. An interior tip gets Q = 0 and depth Ylow. A tip at X = 0 is
        ' left untouched.
        If mPlat.Length <= tipNode.X Then
            tipNode.Q = Q
            If tipNode.Timestep.RBFLG = RBFLGS.Ponding Then
                tipNode.Y = Y
            Else
                tipNode.Y = mYlow
            End If
            tipNode.CHNLGZ()
        ElseIf 0 < tipNode.X Then
            tipNode.Q = 0
            tipNode.Y = mYlow
            tipNode.CHNLGZ()
        End If
        Return
    End Sub

    Friend Overrides Sub ComputeFfunctions(ByVal cell As Cell, ByVal DT As Double)
        MyBase.ComputeFfunctions(cell, DT)
        Try
            '          F(1) = A1 * (Y(R) - Y(L))
            cell.F(1) = cell.VYLR()

            '          F(2) = A2 * (Z(R) - Z(L))
            cell.F(2) = cell.VZLR()

            '          F(3) = ( t * Q(R) + tm * Q(L) ) * DT
            If cell.IsTipCell Then   '--- 12/19/08
                ' A tip cell takes its discharge terms directly from L.Q and J.Q, not from
                ' differences across the cell.
                cell.F(3) = -(Theta * cell.L.Q + ThetaM * cell.J.Q) * DT
            Else
                cell.F(3) = -(Theta * cell.DQLR + ThetaM * cell.DQJM) * DT
            End If

            '          F(6) = ( t * PF + tm * PF ) * DT 
            If Not cell.R.AtDisturbance Then
                cell.F(6) = -Theta * DT * cell.PFLR()

                '          F(7) = A3 * (B(R) - B(L)) * DT
                cell.F(7) = Theta * DT * cell.DragLR()
            Else
                ' Driving these residuals to zero holds L.Y and R.Y at zero at the disturbance.
                cell.F(6) = -cell.L.Y 'stop flow at the disturbance
                cell.F(7) = cell.R.Y 'either the front or the rear
            End If

        Catch ex As Exception
            mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
            mErrMsg = ex.Message
            ' mErrCode and mErrMsg are set before the rethrow, and the caught exception is kept as
            ' the inner exception.
            Throw New Exception(sZeroInertia & ":ComputeFfunctions()", ex)
        End Try
        Return
    End Sub 'ComputeFfunctions

    Friend Overrides Sub ComputeSensitivities(ByVal cell As Cell, ByVal DT As Double)
        MyBase.ComputeSensitivities(cell, DT)

        Dim phiYLeft As Double, phiYR As Double
        Dim phiQLeft As Double, phiQR As Double
        Dim phiAYLeft As Double, phiAYR As Double
        Dim phiAZL As Double, phiAZR As Double
        Dim DTL As Double
        Dim DXLR As Double
        Dim QAVLR As Double
        Dim HLMHR As Double
        Dim AYAVLR As Double
        Dim AZAVLR As Double
        Dim CDLR As Double
        Dim dCDdYLR As Double
        Dim K As Integer
        Dim t As Double
        Dim cellStream As Stream
        Dim MODE As Stream.MODES
        Dim cnf As Double


        Try
            cellStream = cell.Stream
            ' DT and DXLR both divide terms below (F/DT, F(7)/DXLR), so a non-positive value stops
            ' the step here.
            If DT <= 0 Then
                mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
                mErrMsg = "DT (" & DT.ToString & ") <= 0.0"
                Throw New Exception(mErrMsg)
            End If

            '            Compute weight factors for the BOUSS approximation
            phiYLeft = cell.PhiYL()
            ' Each weight pair sums to 1; for example, a left weight of 0.6 leaves 0.4 for the
            ' right.
            phiYR = 1 - phiYLeft
            phiQLeft = cell.PhiQL()
            phiQR = 1 - phiQLeft
            phiAYLeft = cell.PhiAYL()
            phiAYR = 1 - phiAYLeft
            phiAZL = cell.PhiAZL()
            phiAZR = 1 - phiAZL

            '            Compute required cell parameters
            DXLR = cell.DXLR()
            If 0 >= DXLR Then
                mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
                mErrMsg = "DXLR (" & DXLR.ToString & ") <= 0.0"
                Throw New Exception(mErrMsg)
            End If
            QAVLR = cell.QAVLR()
            HLMHR = cell.HLMHR()
            AYAVLR = cell.AYAVLR
            AZAVLR = cell.AZAVLR
            CDLR = cell.CDLR
            dCDdYLR = cell.dCDdYLR

            '          For F(my eq):
            '           D F(my) / D E(Lm)
            cell.DFDV(1, 1) = DXLR * phiAYLeft * cell.L.B
            '           D F(my) / D E(Rm)
            cell.DFDV(1, 3) = DXLR * phiAYR * cell.R.B

            '          D F(mz) / D E(Lm)
            cnf = 1 'center depth (= 2 when t-dt stream does not exist)
            ' Only the last cell of a RunoffDtKnown stream whose right node is exactly at the
            ' field length gets cnf = 2. Every other cell uses 1.
            If cellStream.MODE = Stream.MODES.RunoffDtKnown AndAlso cell.R.X = mPlat.Length Then
                cnf = 2
            End If
            cell.DFDV(2, 1) = DXLR * phiAZL * cell.L.dAZdY * cnf
            '          D F(mz) / D E(Rm)
            cell.DFDV(2, 3) = DXLR * phiAZR * cell.R.dAZdY

            '          D F(cont) / D Q(Lm}
            DTL = Theta * DT
            cell.DFDV(3, 2) = -DTL
            ' A tip cell's continuity residual uses L.Q and J.Q rather than R.Q (see
            ' ComputeFfunctions), so it has no Q(Rm) sensitivity.
            If cell.IsTipCell Then     '--- 12/19/08
                cell.DFDV(3, 4) = 0 'tip cell  
            Else
                ' Interior cells get equal and opposite entries for Q(Lm) and Q(Rm).
                cell.DFDV(3, 4) = -cell.DFDV(3, 2) '--- 12/19/08
            End If

            '          For F(mom eq):
            If Not cell.R.AtDisturbance Then     '=============================================================================================== 1/30/09
                '           D F(mom) / D E(Lm)
                cell.DFDV(6, 1) = -Theta * DT * (phiAYLeft * cell.L.B * HLMHR + AYAVLR)
                '           D F(mom) / D E(Rm)
                cell.DFDV(6, 3) = -Theta * DT * (phiAYR * cell.R.B * HLMHR - AYAVLR)

                '           D F(mom) / D Q(Lm}
                cell.DFDV(7, 2) = DTL * CDLR * 2 * Math.Abs(QAVLR) * DXLR * phiQLeft
                '           D F(mom) / D Q(Rm}
                cell.DFDV(7, 4) = DTL * CDLR * 2 * Math.Abs(QAVLR) * DXLR * phiQR

                '           D F(mom) / D E(Lm)
                cell.DFDV(7, 1) = DTL * QAVLR * Math.Abs(QAVLR) * DXLR * dCDdYLR * phiYLeft
                '           D F(mom) / D E(Rm}
                cell.DFDV(7, 3) = DTL * QAVLR * Math.Abs(QAVLR) * DXLR * dCDdYLR * phiYR


            Else 'At a disturbance
                ' These unit entries mirror the signs of F(6) = -L.Y and F(7) = R.Y set at a
                ' disturbance. The other momentum entries keep what the base call set.
                cell.DFDV(6, 1) = -1
                cell.DFDV(7, 3) = 1
            End If '============================================================================================================================ 1/30/09

            'Make the necessary adjustments for the beginning of the simulation
            If cellStream.LBFLG = LBFLGS.Drainback AndAlso (0 = cell.L.X) Then
                'For start-up, there is Q > 0 downstream from Q = 0
                With cell
                    '                    Swap columns 1 and 2 of DFDV
                    For K = .DFDV.GetLowerBound(0) To .DFDV.GetUpperBound(0)
                        ' The swap covers every row, so each equation's first two sensitivities
                        ' trade places. EQSWP swaps the solved left-end values back.
                        t = .DFDV(K, 1)
                        .DFDV(K, 1) = .DFDV(K, 2)
                        .DFDV(K, 2) = t
                    Next K
                End With
            End If

            With cellStream
                If (.RBFLG = RBFLGS.Advance) Or (.RBFLG = RBFLGS.Readvance) Then
                    MODE = .MODE
                    Select Case MODE
                        Case Stream.MODES.DtKnownDxaUnknown
                            With cell
                                ' Column 5 holds the Xa sensitivities. Only a tip cell gets
                                ' nonzero entries; interior cells are zeroed.
                                If .IsTipCell Then
                                    '                       Q(Lm) and Z(Lm) are independent
                                    '                       D F(my) / D Xa
                                    .DFDV(1, 5) = AYAVLR
                                    '                       D F(mz) / D Xa
                                    .DFDV(2, 5) = AZAVLR
                                    '                       D F(mom) / D Xa
                                    .DFDV(6, 5) = -Theta * DT * AYAVLR * cell.L.S0
                                    '                       D F(cont) / D Xa
                                    .DFDV(7, 5) = .F(7) / DXLR
                                Else
                                    '                       Q(Lm) is a function of Z(Lm), which is a function of Xa
                                    '                       D F(my) / D Xa
                                    .DFDV(1, 5) = 0
                                    '                       D F(mz) / D Xa
                                    .DFDV(2, 5) = 0
                                    '                       D F(mom) / D Xa
                                    .DFDV(6, 5) = 0
                                    ' D F(cont) / D Xa
                                    .DFDV(7, 5) = 0
                                End If 'TIP cell
                            End With

                        ' Away from a disturbance, F(3), F(6) and F(7) each carry a factor DT in
                        ' ComputeFfunctions, so F/DT serves as their DT sensitivity. At a
                        ' disturbance, column 5 is left as the base call set it.
                        Case Stream.MODES.DxaKnownDtUnknown
                            With cell
                                '## 1/14/13 "Srfr4" disturbance mod
                                If Not .R.AtDisturbance Then '=============================================================================================== 1/30/09
                                    '                       D F(mz) / D Zs
                                    .DFDV(2, 5) = DXLR * (phiAZL * cell.L.dAZdT + phiAZR * cell.R.dAZdT)
                                    '                       D F(cont) / D Zs
                                    .DFDV(3, 5) = .F(3) / DT
                                    '                       DF(mom) / DZs
                                    .DFDV(6, 5) = .F(6) / DT
                                    '                       DF(cont) / DZs
                                    .DFDV(7, 5) = .F(7) / DT
                                End If '============================================================================================================================ 1/30/09
                            End With

                        ' Other modes are rejected only while the stream is advancing or
                        ' readvancing. Receding and runoff streams never reach this check.
                        Case Else
                            mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
                            mErrMsg = "MODES[" & MODE.ToString & "] not supported"
                            Throw New Exception(mErrMsg)
                    End Select 'MODES(K)
                End If 'ADVANCE
            End With

        Catch ex As Exception
            ' A code already set above is kept.
            If (mErrCode = SrfrAPI.SrfrErrorCodes.NoError) Then
                mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
            End If
            mErrMsg = "ZeroInertia:ComputeSensitivities() " & ex.Message
            Throw New Exception(mErrMsg)
        End Try

        Return
        '-------------------------------------------------------------------------------
    End Sub

    Friend Overrides Sub SetBoundaryFlags(ByVal stream As Stream)
        'If a stream has FER at the downstream boundary and the toe node is not 
        'at the end of the continuum, set the RBFLG = RBFLGS.Readvance to be compatible with
        'prior versions of SRFR.
        MyBase.SetBoundaryFlags(stream)
        Dim Timestep1 As Timestep = stream.Timestep
        If Timestep1 Is Nothing Then
            Return
        ElseIf stream.ForceFER Then
            stream.RBFLG = RBFLGS.FER
            Return
        End If


        '* BER signaled with node0 Q < 0 -- step 2.2.1 in the ACM and step 2.2.3.1 in the 2013 manual
        Dim Node0 As Node = Timestep1.FirstNode()
        Dim Ypond As Double = 0
        If 0 < Node0.Q Then
            Ypond = Node0.Y
        End If


        '* Step 2.2.2 of the ACM

        Dim LastCell As Cell = stream.LastCell()
        Dim DX As Double
        ' With no last cell or no earlier timestep, the flag from the base call stands.
        If LastCell Is Nothing Then
            Return
        End If
        DX = LastCell.DXLR()
        Dim RNode As Node = LastCell.R
        Dim LNode As Node = LastCell.L
        Dim YnRNode As Double = mPlat.Yn(RNode)
        Dim YnLNode As Double = mPlat.Yn(LNode)
        Dim PrevTimestep As Timestep = Timestep1.EarlierTimestep
        If PrevTimestep Is Nothing Then
            Return
        End If

        ' The new flag depends on the previous step's flag. Each case changes RBFLG only under its
        ' own conditions; otherwise the base call's value stays.
        Select Case PrevTimestep.RBFLG
            '---------------------------------------------------------------
            Case RBFLGS.Advance
                '----------------------------------------------------------------------------
                'The flow is advancing, so let the process declare a BER later.
                '----------------------------------------------------------------------------
                If RNode.Q < 0 Then 'Sensitivities of continuity at RBFLG change make Newton-Raphson difficult 1/30/15
                    stream.RBFLG = RBFLGS.FER
                ElseIf (2 < stream.Nodes.Count) AndAlso (DX < 2 * 0.001) Then '--- 20080814
                    ' This branch is reached when the stream has more than two nodes and its last
                    ' cell is shorter than 0.002.
                    stream.RBFLG = RBFLGS.FER
                Else
                    'All is well
                End If
            Case RBFLGS.Readvance
                '----------------------------------------------------------------------------
                'The flow is readvancing, so let the process declare a receding stream later.
                '----------------------------------------------------------------------------
                If RNode.Q < 0 Then           '---3/28/13
                    stream.RBFLG = RBFLGS.FER
                End If
            Case RBFLGS.FER
                ' Only a stream ending short of the field length can switch from FER back to
                ' readvance.
                If RNode.X < mPlat.Length Then
                    If (0 <= LNode.S0) And (0 <= RNode.S0) Then

                        '------------------------------------------------------------------------
                        If stream.LBFLG = LBFLGS.NoInflow Then 'backwater - 4/29/09
                            '---------------------------------------------------------------------
                            If (0 < YnRNode) And (YnRNode / 3 < RNode.Y) And (0 <= RNode.S0) Then
                                ' A third of normal depth is the threshold; for example, Yn = 0.03
                                ' needs a depth above 0.01.
                                stream.RBFLG = RBFLGS.Readvance
                            ElseIf (YnLNode / 3 < LNode.Y) And (0 <= LNode.S0) Then
                                stream.RBFLG = RBFLGS.Readvance
                            ElseIf (0.01 < YnLNode) Then
                                ' With no inflow, a normal depth above 0.01 at the left node is
                                ' enough to readvance.
                                stream.RBFLG = RBFLGS.Readvance
                            Else
                                'Remain in receding stream mode
                                stream.RBFLG = RBFLGS.FER
                            End If
                            '10/2/08
                        ElseIf (0 < LNode.Q) And (0 <= RNode.Q) Then 'Downstream end of receding stream is dry
                            If (YnLNode / 3 < LNode.Y) And (0.001 < LNode.Y) Then  'Weir is uphill from downstream end of receding stream
                                stream.RBFLG = RBFLGS.Readvance
                            ElseIf 0.01 < LNode.Y Then 'Q < 0 check won't switch flags when a stream readvanced into a recession
                                stream.RBFLG = RBFLGS.Readvance
                            Else
                                Dim NextToLastCell As Cell = stream.NextToLastCell()
                                If NextToLastCell IsNot Nothing Then
                                    LNode = NextToLastCell.L
                                    RNode = LastCell.R
                                    If (YnLNode / 3 < LNode.Y) And (0.001 < LNode.Y) Then  'Weir is uphill from downstream end of receding stream
                                        stream.RBFLG = RBFLGS.Readvance
                                    End If
                                End If
                            End If
                            '------------------------------------------
                        End If
                        '------------------------------------------------------------------------
                    ElseIf LNode.Z0 < RNode.Z0 Then
                        '"FER"
                        '---------------------------------------------------------------------
                        If (RNode.Z0 - LNode.Z0) < LNode.Y Then
                            ' When the right node is higher, readvance needs LNode.Y to exceed the
                            ' rise. For example, a rise of 0.02 needs a depth above 0.02.
                            stream.RBFLG = RBFLGS.Readvance
                        End If
                    End If
                End If
            Case Else
                ' For any other previous flag, a stream ending short of the field length recedes
                ' if its last left node has no positive flow. Otherwise it readvances.
                If RNode.X < mPlat.Length Then
                    If LNode.Q <= 0 Then
                        'Tip cell is above downstream boundary and will not readvance as a ridge
                        stream.RBFLG = RBFLGS.FER
                    Else
                        stream.RBFLG = RBFLGS.Readvance
                    End If
                End If
        End Select

    End Sub

    Friend Overrides Function StreamHasBER(ByVal stream As Stream) As Boolean
        'The ZeroInertia model detects BER when the flow at Node0 infiltrates 
        'completely.
        Dim Node0 As Node
        Dim HasBER As Boolean = False
        Node0 = stream.Node0
        ' A stream without Node0 counts as BER. Otherwise BER means the upstream depth fell below
        ' Ymin.
        If Node0 IsNot Nothing Then
            If Node0.Y < mYmin Then
                HasBER = True
            End If
        Else
            HasBER = True
        End If

        Return HasBER
    End Function

    Friend Overrides Function StreamHasRecession(ByVal stream As Stream) As Boolean
        Dim HasRecession As Boolean = False
        Dim nNodes As Integer = stream.Nodes.Count
        Dim Node1 As Node, Node2 As Node
        If 1 < nNodes Then
            'Detect a receding stream at a node depth < Ymin
            Dim I As Integer
            ' Every node but the last is checked against Ymin, and the first one below it ends the
            ' search.
            For I = 0 To nNodes - 2
                Node1 = stream.Nodes(I)
                If Node1.Y < mYmin Then
                    HasRecession = True
                    GoTo Done
                End If
            Next
        End If

        If 0 < nNodes Then
            Node2 = stream.Nodes(nNodes - 1)
            ' The last node gets a looser test: depth below half of Ylow, or backflow with depth
            ' below Ymin.
            If Node2.Y < 0.5 * mYlow Then
                HasRecession = True
            ElseIf Node2.Q < 0 And Node2.Y < mYmin Then
                HasRecession = True
            End If
        End If

Done:
        Return HasRecession
    End Function

    Friend Overrides Function StreamCanReadvance(ByVal stream As Stream, ByRef DT As Double) As Boolean
        'The 1-1/2 D ZVR model uses the stream velocity criterion to signal readvance.
        'Evaluate the stream velocity in the last two cells to see if the flow is
        'advancing faster than the receding flow. If so, the first clause is true.
        Dim CanReadvance As Boolean = False
        Dim LastCell As Cell
        Dim NextToLastCell As Cell
        Dim NextToLastNode As Node
        Dim LastNode As Node

        LastCell = stream.LastCell
        NextToLastCell = stream.NextToLastCell
        ' The last and next-to-last cells must both exist; a stream with fewer cells never
        ' readvances here.
        If Not (LastCell Is Nothing) And Not (NextToLastCell Is Nothing) Then

            NextToLastNode = NextToLastCell.L
            ' Both compared nodes come from NextToLastCell, its left and right ends. DT is not
            ' changed.
            LastNode = NextToLastCell.R
            Dim VelocityMy As Double
            Dim VelocityMz As Double
            Dim VD_LastCell As Double
            Dim VD_NextToLastCell As Double
            Dim DV_LastCell As Double
            Dim DV_NextToLastCell As Double

            VD_LastCell = LastCell.VYLR()
            VD_NextToLastCell = NextToLastCell.VYLR()
            DV_LastCell = LastCell.VYJM()
            DV_NextToLastCell = NextToLastCell.VYJM()
            VelocityMy = VD_LastCell - DV_LastCell 'Velocity my = depth velocity - discharge velocity
            VelocityMz = VD_NextToLastCell - DV_NextToLastCell

            If VelocityMy > 0 And VelocityMz > 0 Then
                '                In the last cell and the next-to-last cell, the flow is advancing faster than falling.
                If NextToLastNode.Y < LastNode.Y Then
                    '                   In the next-to-last cell, the flow is advancing away from the lower cell.
                    CanReadvance = True
                End If
            End If
        End If

        Return CanReadvance
    End Function

    Friend Overrides Sub ComputeResidualTolerances(ByVal stream As Stream, ByVal DT As Double)
        MyBase.ComputeResidualTolerances(stream, DT)
        Dim NNODES0, NCELLS0 As Integer
        '   Compute mass and momentum tolerances
        Try
            NNODES0 = stream.Nodes.Count
            NCELLS0 = stream.Cells.Count
            ' A stream without cells gives no scale. The exception is wrapped with OperationFailed
            ' below.
            If 0 >= NCELLS0 Then
                mErrMsg = "Stream contains no Cells"
                Throw New Exception(mErrMsg)
            ElseIf 1 = NCELLS0 Then
                Dim Cell1 As Cell = stream.Cells(0)
                ' For a single cell, the mass tolerance is 1e-4 of the left-node discharge volume
                ' over DT. For example, Q = 0.002 and DT = 30 give 6e-6. A negative value is made
                ' positive, and zero falls back to 1e-8 * DT.
                stream.RCMAX = 0.0001 * Cell1.L.Q * DT
                If stream.RCMAX < 0 Then
                    stream.RCMAX = -stream.RCMAX
                ElseIf 0 = stream.RCMAX Then
                    stream.RCMAX = 0.00000001 * DT
                End If
                ' The momentum tolerance is 1e-3 of PF * DT, with the same sign and zero handling.
                stream.RMMAX = 0.001 * Cell1.L.PF * DT
                If stream.RMMAX < 0 Then
                    stream.RMMAX = -stream.RMMAX
                ElseIf 0 = stream.RMMAX Then
                    stream.RMMAX = 0.00000001 * DT
                End If

            Else
                Dim EarlierCell As Cell
                ' For several cells, the earlier-timestep residual terms are averaged. The sums
                ' start from the RCMAX and RMMAX values left by the base call. Cells without an
                ' EarlierCell add nothing but still count in the divisor. For example, 4 cells
                ' summing to 0.8 give 0.8 / 4 * 1e-4 = 2e-5.
                For Each thisCell As Cell In stream.Cells
                    EarlierCell = thisCell.EarlierCell
                    If EarlierCell IsNot Nothing Then
                        stream.RCMAX += (EarlierCell.F(1) + EarlierCell.F(2) - EarlierCell.F(3))
                        stream.RMMAX += (EarlierCell.F(7) - EarlierCell.F(6))
                    End If
                Next thisCell
                stream.RCMAX /= NCELLS0
                stream.RMMAX /= NCELLS0
                stream.RCMAX *= 0.0001
                stream.RMMAX *= 0.001
            End If
            stream.RCMAX = Math.Abs(stream.RCMAX)
            stream.RMMAX = Math.Abs(stream.RMMAX)
            ' Both tolerances have a floor of 1e-8, so a still or nearly empty stream never gets a
            ' zero tolerance.
            If stream.RCMAX < 0.00000001 Then
                stream.RCMAX = 0.00000001
            End If
            If stream.RMMAX < 0.00000001 Then
                stream.RMMAX = 0.00000001
            End If

        Catch ex As Exception
            mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
            mErrMsg = ex.Message
            Throw New Exception(sZeroInertia & ":ComputeResidualTolerances()", ex)
        End Try
        Return
    End Sub

    Friend Overrides Sub ComputeResiduals(ByVal stream As Stream, ByVal DT As Double)
        MyBase.ComputeResiduals(stream, DT)
    End Sub


    ''' <summary>
    ''' Searches this timestep's nodes for the next stream, starting after the KRB passed in. On
    ''' success, KLB and KRB hold the first and last node indices of the stream. Nodes passed over
    ''' are infiltrated at the current time. Returns False when no further stream is found.
    ''' </summary>
    Friend Overrides Function LocateStream(ByVal timestep As Timestep, ByRef KLB As Integer, ByRef KRB As Integer, ByRef ForceFER As Boolean) As Boolean
        'Locate a stream and node depths. Infiltrate trailing depths at current time level
        Dim StreamIsFound As Boolean = False
        Dim ProcName As String = sZeroInertia & ":LocateStream()"
        ' ForceFER is reset on every call. It is set only when the stream end is folded back over
        ' shallow nodes.
        ForceFER = False
        '                DOWNSTREAM
        '        ******************************
        '        **************             *
        '     1   *    . . .    *     0      *
        '        *             *************
        '        ******************************
        'Check advancing: enough water to keep the advance process going. 
        'Stop searching and extract a stream. KLB & KRB are nodes at the downstream
        'end of the stream. Q(KLB) > 0 ==> KLB points to a higher node. Q(KLB) = 0 ==>
        'Q(KLB+1) > 0 & KLB is lower. KRB marks an upstream node where Q(KRB+1) > 0.
        'Q(KRB) = 0 ==> Q(KRB+1) > 0 & Q(KRB) is higher. Tk is the current time level.
        Dim i As Integer
        Dim NodeID As Integer
        Dim TrailNode, BackNode, ScanNode As Node

        Try
            Dim Tk As Double = timestep.T
            Dim Qin As Double = mInflow.InflowRate(Tk) / mPlat.FurrowsPerSet
            Dim OpenEndBoundary As Boolean = (mPlat.DownstreamBoundary = CrossSection.DownstreamConditions.OpenEnd)
            Dim L As Double = mPlat.Length()
            Dim Nodes As Generic.List(Of Node) = timestep.Nodes
            Dim NodeCount As Integer = Nodes.Count
            Dim Node0, Node1, NodeM1, NodeM2, NodeP2 As Node

            '            Initialize nodes
            Node0 = Nothing
            Node1 = Nothing
            NodeM1 = Nothing
            NodeM2 = Nothing
            NodeP2 = Nothing


            '=====================================================================================
            If (KRB < 0) And (1 = NodeCount) Then     '--- Special case 0 = KRB & 0 = KLB & NNodes = 1
                KLB = 0
                KRB = 0
                Node0 = Nodes(KLB)
                NodeM1 = Nodes(KRB)
                StreamIsFound = True
            ElseIf 1 < NodeCount Then

                '            Locate a stream
                '------------------------------------------------------------------------------
                Do Until StreamIsFound
                    'Loop till a stream has been located and extracted.
                    i = -1
                    If KRB < NodeCount - 3 Then
                        '                Enough nodes remain to form a stream.
                        '---------------------------------------------------------------------------------------------
                        For KLB = KRB + 1 To NodeCount - 2
                            '                    Find the node at the bottom of a receding stream.
                            ' STEP 4.1 receding checks for the lower stream
                            Node0 = Nodes(KLB)
                            ' While inflow is positive, the node at X = 0 starts a stream whatever
                            ' its depth.
                            If (0 = Node0.X) AndAlso (0 < Qin) Then
                                '                        Sink Node0 to infiltrate rest of incoming hydrograph
                                Exit For
                            End If
                            ' i marks the first wet node of this scan; from there to KLB - 1,
                            ' nodes go to InfiltrateNodes below.
                            If 0 < Node0.Y AndAlso i = -1 Then
                                i = KLB
                            End If
                            ' Otherwise a stream starts at the first pair of consecutive nodes
                            ' that are both at least Ymin deep.
                            If mYmin <= Node0.Y Then
                                'See if Nodes NM1 and NM2 form the bottom of a recession
                                Node1 = Nodes(KLB + 1)
                                If mYmin <= Node1.Y Then
                                    Exit For
                                End If
                            End If
                        Next 'K
                        '----------------------------------------------------------------------------------------
                    ElseIf KRB < NodeCount - 2 Then
                        '                Only one node remains in the original Timestep.
                        '-------------------------------------------------------------------------------------------
                        For KLB = KRB + 1 To NodeCount - 2
                            ' STEP 4.1 receding check
                            Node0 = Nodes(KLB)
                            If 0 < Node0.Y AndAlso i = -1 Then
                                i = KLB 'shedding
                            End If
                            ' When only the last two nodes remain, a single node at least Ylow
                            ' deep is enough.
                            If mYlow <= Node0.Y Then
                                Exit For
                            End If

                        Next
                        '---------------------------------------------------------------------------------------------
                    Else
                        ' Fewer than two nodes remain after KRB, so the search ends without a
                        ' stream.
                        Exit Do
                    End If
                    timestep.InfiltrateNodes(i, KLB - 1, Tk, True)
                    If KLB < NodeCount - 1 Then
                        '---------------------------------------------------------------------------------------------
                        Dim PrevTimestep As Timestep = timestep.EarlierTimestep
                        For KRB = KLB + 1 To NodeCount - 1
                            ' didn't find the end of the stream yet
                            'Find an upstream node
                            NodeM1 = Nodes(KRB)

                            'Is the downstream end of the stream a previous ridge moved downslope in a backwater?
                            '--- 4/22/14
                            If KRB = NodeCount - 1 AndAlso (PrevTimestep.RBFLG = RBFLGS.Advance Or PrevTimestep.RBFLG = RBFLGS.Readvance) Then
                                ' After an advancing or readvancing step, the last node ends the
                                ' scan. A dry last node is zeroed and dropped; a wet one is kept
                                ' as the stream end.
                                If NodeM1.Y <= 0 Then
                                    NodeM1.Y = 0
                                    KRB -= 1
                                    NodeM1 = Nodes(KRB)
                                    Exit For
                                Else
                                    Exit For
                                End If
                            End If ' end of step 3.2.1
                            ' step 4.1.1 wrap around forcing a receding flow
                            '============================================================================================
                            'In the last loop, LastNode was a possible stream end for node KRB. Check to see if
                            'the stream needs to be extended over one node, where
                            'NodeM2 is the NextToLastNode and NodeM1 is the LastNode.
                            'Check the NextToLastNode.
                            If (NodeM1.X >= L) And OpenEndBoundary Then   '--- 3/26/11

                                NodeM2 = Nodes(KRB - 1)
                                ' At an open end, if the last node and its neighbour are both
                                ' below Ylow/2, the last node is infiltrated and the stream ends
                                ' one node earlier.
                                If (NodeM2.Y < mYlow / 2) And (NodeM1.Y < mYlow / 2) Then
                                    NodeM1.InfiltrateY(Tk)
                                    KRB -= 1
                                    NodeM1 = Nodes(KRB)
                                    Exit For
                                End If
                                'No stream end was detected, but the flow at the
                                'NextToLastNode has fallen below Ymin. Start a new stream
                                'with NodeM1. If Ynn is not at the Ymin level, shed
                                ' node0 is a local receding stream bottom with depth equal to Ymin
                                '---------------------------------------------------------------------------------------------
                            ElseIf PrevTimestep.RBFLG = RBFLGS.Advance Then
                                'Backwater in a previous advance. It's algorithm requires readvancing streams to recede more aggressively.
                                If NodeM1.Y < mYlow / 2 Then 'If the lagging depth is less than Yn/2, shed a lagging stream with NodeM1
                                    NodeM1.InfiltrateY(Tk)
                                    KRB -= 1
                                    NodeM1 = Nodes(KRB)
                                    Exit For
                                ElseIf (KLB + 5 < KRB) AndAlso NodeM1.Y < 0.002 AndAlso NodeM1.Q < 0 Then
                                    'Treat long local recession at the end of an advancing stream like end-of-stream recession (step 8.2.3)
                                    NodeM1.InfiltrateY(Tk)
                                    KRB -= 1
                                    NodeM1 = Nodes(KRB)
                                    Exit For
                                End If
                            Else
                                'Try to clean up Node0 depths
                                If NodeM1.Y < mYlow / 2 Then      '  added       ---04/29/09
                                    'Shedding on the readvance---discard remaining lagging depths 
                                    NodeM1.InfiltrateY(Tk)
                                    KRB -= 1
                                    NodeM1 = Nodes(KRB)
                                    Exit For
                                ElseIf 0 < NodeM1.Y AndAlso NodeM1.Y < 0.003 AndAlso NodeM1.Q = 0 Then
                                    '                        The flow introduced downstream of Nodes(KRB)
                                    '                        has infiltrated. If Nodes(KRB-1)depth is high, merge it
                                    '                        with Nodes(KRB) downstream.
                                    If KRB < NodeCount - 2 Then
                                        NodeP2 = Nodes(KRB + 1)
                                        If NodeP2.Y < 0.01 Then
                                            ' Shallow water there stays on the surface. The
                                            ' readvance makes NodeP2 its tip in this timestep, and
                                            ' CHNLGZ rebuilds the tip's infiltration from its earlier
                                            ' node, so water soaked in here would be lost.
                                            Exit For
                                        Else
                                            timestep.StreamsMerged = True
                                        End If
                                    End If
                                End If
                            End If
                        Next KRB
                        '---------------------------------------------------------------------------------------------

                        '                Now, if during the  K-loop, a downstream end 
                        '                has been found, KRB <= NNodes - 1. If not,
                        '                node0, location NNodes - 1, is a stream of its own.
                        If KRB > NodeCount - 1 Then      '--- 3/9/11
                            ' A For loop that runs out without Exit For leaves KRB at NodeCount;
                            ' this brings it back to the last node.
                            KRB = NodeCount - 1   '--- 3/9/11
                            NodeM1 = Nodes(KRB)      '--- 3/9/11
                        End If

                        '                At this point:  KLB = KRB for a single-node stream 
                        '                o
                        '                                KLB < KRB for a multi-node stream
                        '                o
                        '                                KRB + 1 < NNODES .LE. Upstream from the downstream
                        '                end of the multi-node stream
                        '                o
                        '                                NM1 = NODE(NNODES-1), upstream node
                        '                                NM2 = NODE(NNODES-2), upstream node
                        '        o
                        '            Step 4.2.2:  Initialize the suspicious depths below Ymin.
                        If KRB < NodeCount - 1 Then   '--- 3/9/11
                            For NodeID = KRB + 1 To NodeCount - 1
                                'didn't find the end of the stream yet (or the stream ended with a single node)
                                'Stream initialization--Infiltrate trailing depths below Ymin, and
                                'stop with a stream if upstream flow is heading back down the
                                'slope.
                                TrailNode = Nodes(NodeID)
                                ' The scan passes wet nodes below Ymin with non-negative Q. It
                                ' stops at the first dry node, the first node at least Ymin deep
                                ' with non-negative Q, or any backflow.
                                If (0 < TrailNode.Y) And (TrailNode.Y < mYmin) Then
                                    '                        The trailing depth is below Ymin and declining.
                                    TrailNode.InfiltrateY(Tk)
                                    If TrailNode.Q < 0 Then
                                        '                           Shed a new stream here, but before
                                        '                           toying with the trailing node, check to see if the previous
                                        '                           timestep had an end-of-stream disturbance.
                                        TrailNode.InfiltrateY(Tk)
                                        ' -5.0E-324 rounds to the smallest subnormal Double, so
                                        ' NodeM1.Q becomes negative by a negligible amount. It
                                        ' carries no real flow. Its only effect is to make the
                                        ' NodeM1.Q < 0 test below take the fold-back branch.
                                        NodeM1.Q = -5.0E-324
                                        Exit For
                                    End If
                                ElseIf TrailNode.Q < 0 Then
                                    TrailNode.InfiltrateY(Tk)
                                    ' This is the same marker as above: a negative Q of negligible
                                    ' size that sends the stream end into the fold-back branch.
                                    NodeM1.Q = -5.0E-324
                                    Exit For
                                Else
                                    Exit For
                                End If
                            Next NodeID
                        End If

                        '            Step 4.2.3:  If the downstream end of the stream recedes BER or the last flow is backflow
                        '                         infiltrate the dry node and extract the stream with the next node upstream as the LB node.
                        If NodeM1.Q < 0 Then
                            'The depth is below Ymin at the end of the stream and the
                            'receding flow is going to be folded back into the stream
                            For NodeID = KRB - 1 To KLB Step -1
                                ' The walk runs upstream from KRB - 1 while nodes are shallower
                                ' than 0.001. NodeID ends on the first deeper node, or at KLB - 1
                                ' if every node is shallow.
                                BackNode = Nodes(NodeID)
                                If BackNode.Y < 0.001 Then
                                    NodeM1 = BackNode
                                    ForceFER = True
                                Else
                                    Exit For
                                End If
                            Next NodeID
                            'Reset node characteristics for partial reaeration at the right end of the stream
                            timestep.InfiltrateNodes(NodeID + 2, KRB, Tk, True)
                            ' For example, KLB = 3 and KRB = 9, with nodes 8 and 7 shallow and
                            ' node 6 deep. Nodes 8 and 9 are infiltrated and KRB becomes 7.
                            KRB = NodeID + 1 'Index of stream's last node
                            NodeM1 = Nodes(KRB)
                        End If

                        '            Step 4.2.4
                        '                         Test for collapse of a small stream into an all infiltration (BER) state.
                        'Detect the decay of a stream into a seepage flow, when it should be scanned for more infiltration.
                        If 2 < KRB - KLB Then      '--- 20080822  Avoid 2-node streams.
                            ' A stream of at least four nodes is accepted if any node is 0.002
                            ' deep or more. Otherwise, nodes between 0.001 and 0.002 deep are
                            ' counted.
                            Dim NStrmShallow As Integer = 0 '--- 20080822  Count depths less than high flow & 2 mm, low flow.
                            For NodeID = KLB To KRB
                                ScanNode = Nodes(NodeID)
                                '--- 20080828 Detect advancing streams that are about as deep downstream as upstream.
                                If 0.002 <= ScanNode.Y Then
                                    StreamIsFound = True
                                    Exit For
                                ElseIf 0.001 <= ScanNode.Y Then
                                    NStrmShallow += 1 '--- 20080822
                                End If
                            Next
                            If Not (StreamIsFound) Then '--- 20080828
                                'No inference has been made about a fast advancing stream
                                'If most of the nodes are less than 1 cm or shallow is 1/4 of the continuum,
                                'it's time for a backwater. (remember, this is a 'node up' detection algorithm.)
                                If ((KRB - KLB) / 4 <= NStrmShallow) Or (NodeCount / 4 < NStrmShallow) Then
                                    ' (KRB - KLB) / 4 is floating-point division. For example, KRB
                                    ' - KLB = 8 needs 2 shallow nodes; with 40 nodes in the
                                    ' timestep, more than 10 also suffice.
                                    StreamIsFound = True
                                End If
                            End If '--- 20080828

                        ElseIf 0 < KRB - KLB And KRB = NodeCount - 1 And mPlat.DownstreamBoundary = CrossSection.DownstreamConditions.BlockedEnd Then

                            'This single cell stream can't advance in a blocked end recession
                            'Infiltrate lagging flow and shed completely
                            StreamIsFound = True

                        ElseIf KLB = 0 And 0 < Qin Then
                            'The very beginning of a run is a single-node, single-cell
                            'stream of flow advancing downslope.
                            StreamIsFound = True
                        Else
                            'This single-node stream has receded into BER conditions
                            'and will be revived for later infiltration.
                            If 0 < KRB - KLB Then
                                ' A short stream that reaches the last node is infiltrated node by
                                ' node, and the search ends with no stream. An interior one is
                                ' infiltrated, and the search resumes past KLB + 1.
                                If KRB = NodeCount - 1 Then
                                    StreamIsFound = False

                                    'Infiltrate lagging nodes DS of NEW 1-node NodeM1 = Node(KRB)
                                    For NodeID = KLB To KRB
                                        Node1 = Nodes(NodeID)
                                        Node1.InfiltrateToT(Tk)
                                        Node1.InfiltrateAY()
                                    Next NodeID
                                    Exit Do
                                Else
                                    KRB = KLB + 1
                                    Node0 = Nodes(KLB)
                                    Node0.InfiltrateY(Tk)
                                    Node1 = Nodes(KLB + 1)
                                    Node1.InfiltrateY(Tk)
                                    ' SEARCH ONE MORE NODE UP THE STREAM
                                    StreamIsFound = False
                                End If
                            Else
                                NodeM1.InfiltrateY(Tk)
                                StreamIsFound = False
                                Exit Do
                            End If
                        End If
                    Else
                        '------------------------------------------------------------------------------------------
                        '            Only one node is contained in the initial timestep.
                        '------------------------------------------------------------------------------------------

                        '            Only the last node can generate a 1-node stream in 1-1/2 D ZVR. The node
                        '            could be dry though.

                        KLB = NodeCount - 1
                        Node0 = Nodes(KLB)

                        '            Stream initialization--Infiltrate trailing depths below Ymin, and
                        '            stop with a stream if upstream flow is heading back down the
                        '            slope.
                        Node0.InfiltrateY(Tk)

                        KRB = KLB
                        StreamIsFound = False
                        Exit Do
                    End If
                    ' A rejected candidate is infiltrated, and the next pass resumes after KRB.
                    If Not StreamIsFound Then
                        'Look for a new stream upstream (Step 17 of 1-1/2D)
                        timestep.InfiltrateNodes(KLB, KRB, Tk, True)
                    End If
                Loop 'StreamIsFound
                '------------------------------------------------------------------------------
            End If


            If (StreamIsFound) Then
                '            A valid stream has been extracted. Initialize the end points.
                '            Node0 is the LBN, and Node(KRB) is the right-hand end point in
                '            the new stream.
                If (Not (Node0 Is Nothing)) Then
                    InitializeNode0(Node0)
                End If
                If (Not (NodeM1 Is Nothing)) Then
                    ' An interior tip is reset by InitializeTipNode. At a blocked end, the last
                    ' node copies its neighbour's depth and gets a non-negative Q, unless the
                    ' previous step was ponding or KRB <= 1.
                    If Node0.X < NodeM1.X And NodeM1.X < mPlat.Length() Then
                        InitializeTipNode(NodeM1, NodeM1.Q, NodeM1.Y)

                    ElseIf mPlat.DownstreamBoundary = CrossSection.DownstreamConditions.BlockedEnd Then
                        If Not timestep.EarlierTimestep.RBFLG = RBFLGS.Ponding Then
                            If 1 < KRB Then
                                NodeM2 = Nodes(KRB - 1)
                                NodeM1.Y = NodeM2.Y
                                NodeM1.Q = Math.Max(NodeM1.Q, 0)
                            End If
                        End If
                    Else
                        InitializeTipNode(NodeM1, NodeM1.Q, NodeM1.Y)
                    End If

                    NodeM1.CHNLGZ()
                End If
            End If

        Catch ex As Exception
            ' A code already set is kept.
            If (mErrCode = SrfrAPI.SrfrErrorCodes.NoError) Then
                mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
            End If
            mErrMsg = ProcName & ex.Message
            Throw New Exception(mErrMsg)
        End Try
        Return StreamIsFound
        '--------------------------------------------------------------
    End Function 'LocateStream

    Friend Overrides Sub EQSWP(ByVal stream As Stream)
        EQSWPin(stream)

        Try
            Dim K As Integer
            Dim L As Integer
            Dim T As Double
            ' The sweep starts from zero coefficients, so ETA at the left end resolves to 0*XI +
            ' 0*PSI + 0 = 0.
            E_ES(KLB_EQSWP) = 0
            F_ES(KLB_EQSWP) = 0
            H_ES(KLB_EQSWP) = 0
            ' The forward sweep builds the relation ETA(K+1) = E_ES*XI(K+1) + H_ES*PSI + F_ES from
            ' the left end to the right end, one cell at a time.
            For K = KLB_EQSWP To KRB_EQSWP - 1
                G1(K) = A_ES(K) + B_ES(K) * E_ES(K)
                G2(K) = G_ES(K) + B_ES(K) * F_ES(K)
                G3(K) = P_ES(K) + Q_ES(K) * E_ES(K)
                G4(K) = T_ES(K) + Q_ES(K) * F_ES(K)
                G5(K) = UP_ES(K) + Q_ES(K) * H_ES(K)
                G6(K) = EP_ES(K) + B_ES(K) * H_ES(K)
                ' G1 is the divisor for U, V, W and Z, and DEN for the next coefficients. A zero
                ' pivot raises DivByZero instead of letting infinities reach the back
                ' substitution.
                If G1(K) = 0 Then
                    stream.ErrCode = Stream.StreamErrorCodes.DivByZero
                    stream.ErrMsg = "G1(K) division by zero"
                    Throw New Exception(stream.ErrMsg)
                End If
                U_ES(K) = -C_ES(K) / G1(K)
                V_ES(K) = -D_ES(K) / G1(K)
                W_ES(K) = -G2(K) / G1(K)
                Z_ES(K) = -G6(K) / G1(K)
                DEN(K) = D_ES(K) * G3(K) - S_ES(K) * G1(K)
                If DEN(K) = 0 Then
                    stream.ErrCode = Stream.StreamErrorCodes.DivByZero
                    stream.ErrMsg = "DEN division by zero"
                    Throw New Exception(stream.ErrMsg)
                End If
                E_ES(K + 1) = (R_ES(K) * G1(K) - C_ES(K) * G3(K)) / DEN(K)
                H_ES(K + 1) = (G5(K) * G1(K) - G6(K) * G3(K)) / DEN(K)
                F_ES(K + 1) = (G4(K) * G1(K) - G2(K) * G3(K)) / DEN(K)
            Next K

            Select Case stream.MODE
                Case Stream.MODES.DtKnownDxaUnknown,
                         Stream.MODES.DxaKnownDtUnknown
                    If H_ES(KRB_EQSWP) = 0 Then
                        stream.ErrCode = Stream.StreamErrorCodes.DivByZero
                        stream.ErrMsg = "H_ES(KRB_EQSWP) division by zero"
                        Throw New Exception(stream.ErrMsg)
                    End If
                    ' PSI is the one scalar unknown shared by every cell; Z_ES and H_ES carry its
                    ' coefficients. Here XI and ETA at KRB are known, so PSI is solved from ETA =
                    ' E_ES*XI + H_ES*PSI + F_ES. H_ES at KRB must be nonzero.
                    PSI = (ETA(KRB_EQSWP) - E_ES(KRB_EQSWP) * XI(KRB_EQSWP) - F_ES(KRB_EQSWP)) / H_ES(KRB_EQSWP)
                Case Stream.MODES.PondingDtKnown 'DSm = 0
                    If E_ES(KRB_EQSWP) = 0 Then
                        stream.ErrCode = Stream.StreamErrorCodes.DivByZero
                        stream.ErrMsg = "E_ES(KRB_EQSWP) division by zero"
                        Throw New Exception(stream.ErrMsg)
                    End If
                    ' For ponding, PSI is taken as given and the right-end XI is solved instead,
                    ' so E_ES at KRB must be nonzero.
                    XI(KRB_EQSWP) = (ETA(KRB_EQSWP) - H_ES(KRB_EQSWP) * PSI - F_ES(KRB_EQSWP)) / E_ES(KRB_EQSWP)
                Case Else
                    ' In every other mode, XI at KRB and PSI are inputs. Only the right-end ETA
                    ' follows from the sweep relation.
                    ETA(KRB_EQSWP) = E_ES(KRB_EQSWP) * XI(KRB_EQSWP) + H_ES(KRB_EQSWP) * PSI +
                        F_ES(KRB_EQSWP)
            End Select

            ' The back substitution runs right to left. Each XI(L) uses XI and ETA at L+1 and the
            ' common PSI, then ETA(L) follows from the forward relation.
            For L = KRB_EQSWP - 1 To KLB_EQSWP Step -1
                XI(L) = U_ES(L) * XI(L + 1) + V_ES(L) * ETA(L + 1) + Z_ES(L) * PSI + W_ES(L)
                ETA(L) = E_ES(L) * XI(L) + H_ES(L) * PSI + F_ES(L)
            Next L

            '  Switch V1 and V2 for downstream drainback
            If stream.LBFLG = LBFLGS.Drainback Then
                T = XI(0)
                XI(0) = ETA(0)
                ETA(0) = T
            End If

        Catch ex As Exception
            ' An error code already set by the division checks is kept; only an unset code becomes
            ' OperationFailed.
            If stream.ErrCode = Stream.StreamErrorCodes.NoError Then
                stream.ErrCode = Stream.StreamErrorCodes.OperationFailed
            End If
            stream.ErrMsg = sZeroInertia & ":EQSWP() " & ex.Message
            Throw New Exception(stream.ErrMsg)
        Finally
            ' EQSWPout runs even when the sweep throws. EQSWPin sits outside the Try, so a failure
            ' there skips EQSWPout.
            EQSWPout(stream)
        End Try

        Return
    End Sub 'EQSWP


End Class
