' Implements the kinematic wave model for one furrow stream as overrides of the SolutionModel
' hooks. LocateStream sets the wetted stream's node bounds KLB and KRB, zeroes depth at shallow
' nodes and then sets the head node with InitializeNode0. SetBoundaryFlags chooses the tip state
' for the timestep from the earlier timestep's flag. ComputeFfunctions, ComputeSensitivities,
' ComputeResiduals and ComputeResidualTolerances fill each cell's F values, the DFDV derivatives,
' the tip residual and the convergence limits. EQSWP first loads the tip residual through EQSWPin
' into shared fields and then solves the cell equations with a forward sweep and back
' substitution.
Imports System.Collections.ObjectModel

''' <summary>
''' Kinematic wave solution model
''' </summary>
Public Class KinematicWave : Inherits SolutionModel
#Region "Properties"
  Public Const sKinematicWave As String = "KinematicWave"
  ''' <summary>
  ''' Tip residual RS and its derivatives VS (depth), ZS (flow) and FS (step size). EQSWPin copies
  ''' them from the stream and EQSWP reads them, so they only hold current values during a solve.
  ''' </summary>
  Protected VS, ZS, FS, RS As Double
  ''' <summary>
  ''' Node at start of this timestep has zero inertia.
  ''' </summary>
  Private mZeroInertiaRecession As Boolean

  ''' <summary>
  ''' Node at start of this timestep has zero inertia.
  ''' </summary>
  Public Property ZeroInertiaRecession() As Boolean
    Get
      Return mZeroInertiaRecession
    End Get
    Set(ByVal Value As Boolean)
      mZeroInertiaRecession = Value
    End Set
  End Property

#End Region

#Region "Contants"
  ''' <summary>
  ''' The default value for the infiltration delay time [PhiL]
  ''' Cumulative infiltration = PhiL + r T**C
  ''' </summary>
  ''' <remarks></remarks>
  Public Const DefaultPhiL As Double = 0.0
  ''' <summary>
  ''' The value for the infiltration delay time [PhiL]
  ''' Cumulative infiltration = PhiL + r T**C
  ''' </summary>
  ''' <remarks>Kinematic Wave</remarks>
  Protected mPhiL As Double = DefaultPhiL
#End Region

#Region "Methods"
  ''' <summary>
  ''' The same delay value is returned for every cell, and it is DefaultPhiL (0.0) unless a derived
  ''' class changes mPhiL.
  ''' </summary>
  Public Overrides Function PhiL(ByVal cell As Cell) As Double
    Return mPhiL
  End Function
  Public Sub New()
    ' mYmin (0.2 mm) is the depth below which LocateStream, StreamHasBER and StreamHasRecession
    ' treat a node as drained. mYlow is a ten times smaller limit, and LocateStream compares tail
    ' depths against half of it (0.00001 m).
    mYmin = 0.0002    ' m .2 mm 2 tenths of mm
    mYlow = 0.00002  ' m .02 mm
  End Sub
  Friend Overrides Function InitializeAndValidate() As Boolean
    ' The base checks run first, and the model checks below run only if they pass. Only the first
    ' failing check is reported in mErrCode and mErrMsg.
    Dim OK As Boolean = MyBase.InitializeAndValidate()
    If OK Then
      If mPlat.UpstreamBoundary = CrossSection.UpstreamConditions.DrainbackAfterCutoff Then
        mErrCode = SrfrAPI.SrfrErrorCodes.InvalidSolutionModel
        mErrMsg = "Kinematic Wave does not support Drainback"
        OK = False
      ElseIf mPlat.DownstreamBoundary = CrossSection.DownstreamConditions.BlockedEnd Then
        mErrCode = SrfrAPI.SrfrErrorCodes.InvalidSolutionModel
        mErrMsg = "Kinematic Wave does not support Blocked Ends"
        OK = False
      ElseIf mPlat.ContainsZeroOrNegativeSlope() Then
        mErrCode = SrfrAPI.SrfrErrorCodes.InvalidSolutionModel
        mErrMsg = "Kinematic Wave does not support zero or negative Slopes"
        OK = False
      End If
    End If
    Return OK
  End Function
  Friend Overrides Function SolutionModelDists() As ReadOnlyCollection(Of Double)
    ' The distances are cached after the first call, so later changes to the cell width or
    ' disturbances have no effect until mSolutionModelDists is cleared.
    If mSolutionModelDists IsNot Nothing Then
      Return mSolutionModelDists.AsReadOnly
    End If
    mSolutionModelDists = New List(Of Double)
    Dim x As Double = 0.0

    Dim dist As Double = mContinuum.CellWidth
    ' Waterfront is never at D0 for Kinematic Wave
    Dim D0 As Double = dist / 4.0

    x = dist * 0.5
    If mContinuum.NearDistDisturbance(x, D0) = False Then
      mSolutionModelDists.Add(x)
    End If

    x = dist * 1.5
    If mContinuum.NearDistDisturbance(x, D0) = False Then
      mSolutionModelDists.Add(x)
    End If

    Return mSolutionModelDists.AsReadOnly
  End Function

  Friend Overrides Sub InitializeNode0(ByVal node0 As Node)
    ' Only a node at the field head takes inflow values. Any other left boundary node is set dry
    ' with zero depth and zero flow.
    If node0.X = 0 Then
      Dim prevNode As Node = node0.EarlierNode
      Dim Q As Double
      Dim Y As Double
      ' Inflow is sampled one time unit after the earlier node's time. If that rate is zero, it is
      ' sampled again at this timestep's time. This lets a stream start flowing when inflow begins
      ' partway through the step.
      Dim T As Double = prevNode.T + 1
      Q = mInflow.InflowRate(T) / mPlat.FurrowsPerSet
      If Q = 0 Then
        T = node0.Timestep.T
        Q = mInflow.InflowRate(T) / mPlat.FurrowsPerSet
      End If

      Dim S0 As Double = mPlat.S0(0.0, T)
      ' Head depth is the normal depth for the per-furrow inflow on the local slope. This matches
      ' the uniform flow that F(6) and F(7) impose in ComputeFfunctions.
      Y = mPlat.Yn(Q, S0, 0, T)
      node0.Q = Q
      node0.Y = Y
      node0.CHNLGZ()
    Else
      node0.Y = 0.0
      node0.Q = 0.0
      node0.CHNLGZ()
    End If
  End Sub

  Friend Overrides Sub InitializeTipNode(ByVal tipNode As Node, ByVal Q As Double, ByVal Y As Double)
    ' A tip node sitting at the head is left unchanged, so InitializeNode0 alone sets the state at
    ' X = 0.
    If 0.0 < tipNode.X Then
      tipNode.Q = Q
      tipNode.Y = Y
      tipNode.CHNLGZ()
    End If
  End Sub
  Friend Overrides Sub ComputeFfunctions(ByVal cell As Cell, ByVal DT As Double)
    MyBase.ComputeFfunctions(cell, DT)
    Try

      ' The two volume terms are used as they are. The flow term is a Theta-weighted blend of two
      ' flow values, scaled by DT.
      cell.F(1) = cell.VYLR
      cell.F(2) = cell.VZLR
      ' A tip cell uses the flows at cell.L and cell.J instead of the DQLR and DQJM differences.
      If cell.IsTipCell Then
        cell.F(3) = -(Theta * cell.L.Q + ThetaM * cell.J.Q) * DT
      Else
        cell.F(3) = -(Theta * cell.DQLR + ThetaM * cell.DQJM) * DT
      End If
      ' Away from a disturbance, F(6) + F(7) is zero when cell.R.Q equals cell.R.CNV times the
      ' square root of cell.L.S0, which is the kinematic wave uniform-flow condition. At a
      ' disturbance, the stored KWQ values of both nodes are used instead.
      If cell.R.AtDisturbance Then
        cell.F(6) = -cell.L.KWQ
        cell.F(7) = cell.R.KWQ
      Else
        cell.F(6) = -cell.R.Q
        cell.F(7) = cell.R.CNV * System.Math.Sqrt(cell.L.S0)
      End If
    Catch e As Exception
      mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
      mErrMsg = "KinematicWave:ComputeFfunctions() " & e.Message
      ' The error is raised again with the method name prefixed, so callers can see where it
      ' failed.
      Throw New Exception(mErrMsg)
    End Try

  End Sub
  Friend Overrides Sub ComputeSensitivities(ByVal cell As Cell, ByVal DT As Double)
    MyBase.ComputeSensitivities(cell, DT)
    Try
      Dim AYTAU As Double
      Dim AZTAU As Double
      Dim DX As Double
      Dim PHI1 As Double
      Dim PHI2 As Double
      Dim PHI12 As Double
      Dim PHI22 As Double
      Dim stream As Stream = cell.Stream
      ' The error state is reset at the start so that the catch block can tell a specific error
      ' set below from an unexpected exception.
      mErrCode = SrfrAPI.SrfrErrorCodes.NoError
      mErrMsg = String.Empty
      If DT <= 0.0 Then
        mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
        mErrMsg = "DT[" & DT.ToString & "] <= zero"
        Throw New Exception(mErrMsg)
      End If
      ' PHI1 and PHI2 weight cell.L, and their complements weight cell.R. For example, PHI1 = 0.6
      ' gives DFDV(1,1) = 0.6·DX·cell.L.B and DFDV(1,3) = 0.4·DX·cell.R.B.
      PHI1 = cell.PhiAYL
      PHI12 = 1.0 - PHI1

      PHI2 = cell.PhiAZL
      PHI22 = 1 - PHI2
      DX = cell.DXLR
      If DX <= 0.0 Then
        mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
        mErrMsg = "DXLR[" & DX.ToString & "] <= zero"
        Throw New Exception(mErrMsg)
      End If
      AYTAU = cell.AYAVLR()
      AZTAU = cell.AZAVLR()
      cell.DFDV(1, 1) = DX * PHI1 * cell.L.B
      cell.DFDV(1, 3) = DX * PHI12 * cell.R.B
      cell.DFDV(2, 1) = DX * PHI2 * cell.L.dAZdY
      cell.DFDV(2, 3) = DX * PHI22 * cell.R.dAZdY
      ' For a tip cell, column 4 is zero because F(3) for a tip cell does not use the DQLR
      ' difference.
      cell.DFDV(3, 2) = -Theta * DT
      If cell.IsTipCell Then
        cell.DFDV(3, 4) = 0.0
      Else
        cell.DFDV(3, 4) = -cell.DFDV(3, 2)
      End If
      ' These rows are the derivatives of F(6) and F(7) as built in ComputeFfunctions. Off a
      ' disturbance, F(6) = -cell.R.Q, which gives a constant -1. At a disturbance, the
      ' derivatives use the conveyance slopes of both nodes.
      If cell.R.AtDisturbance = False Then
        cell.DFDV(6, 4) = -1
        cell.DFDV(7, 3) = cell.R.dCNVdY * System.Math.Sqrt(cell.L.S0)
      Else
        cell.DFDV(6, 1) = -System.Math.Sqrt(cell.L.S0) * cell.L.dCNVdY
        cell.DFDV(7, 3) = System.Math.Sqrt(cell.R.S0) * cell.R.dCNVdY
      End If
      ' Column 5 is the derivative with respect to the unknown step size. It is filled only while
      ' the tip advances or readvances.
      If stream.RBFLG = RBFLGS.Advance Or _
          stream.RBFLG = RBFLGS.Readvance Then
        Select Case stream.MODE()
          Case Stream.MODES.DtKnownDxaUnknown
            ' Changes to the stream length change inflow Q and Y into cell L
            If cell.IsTipCell Then
              cell.DFDV(1, 5) = AYTAU
              cell.DFDV(2, 5) = AZTAU
            Else
              cell.DFDV(1, 5) = 0.0
              cell.DFDV(2, 5) = 0.0
            End If
          Case Stream.MODES.DxaKnownDtUnknown
            ' Changes to the water depth cause the surface area to change between two node timesteps so the
            ' volume based q is different than the given inflow.
            If cell.R.AtDisturbance = False Then
              cell.DFDV(2, 5) = DX * (PHI2 * cell.L.dAZdT + PHI22 * cell.R.dAZdT)
              ' F(3) is linear in DT, so F(3)/DT is its exact derivative with respect to DT.
              cell.DFDV(3, 5) = cell.F(3) / DT
            End If
          Case Else
            ' Other modes are rejected, because the advance and readvance equations here are only
            ' defined for a known DT or a known DX.
            mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
            mErrMsg = "MODES[" & stream.MODE.ToString & "] not supported"
            Throw New Exception(mErrMsg)
        End Select
      End If
    Catch e As Exception
      ' An error code already set for a specific check is kept. Only an unexpected exception is
      ' recorded as OperationFailed.
      If mErrCode = SrfrAPI.SrfrErrorCodes.NoError Then
        mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
      End If
      mErrMsg = "KinematicWave:ComputeSensitivities() " & e.Message
      Throw New Exception(mErrMsg)
    End Try

  End Sub

  Friend Overrides Sub SetBoundaryFlags(ByVal stream As Stream)
    MyBase.SetBoundaryFlags(stream)
    ' The base flags are kept when the stream has no timestep, no last cell or no earlier
    ' timestep.
    Dim timestep As Timestep = stream.Timestep
    If timestep Is Nothing Then Exit Sub
    Dim node1 As Node = timestep.FirstNode
    Dim Y1 As Double = 0.0
    ' Y1 is the depth at the first node only while that node has flow. Otherwise Y1 stays 0, which
    ' makes the Y1/2 readvance test below pass for any tip depth above 1 mm.
    If 0.0 < node1.Q Then
      Y1 = node1.Y
    End If
    Dim c As Cell = stream.LastCell
    If c Is Nothing Then Exit Sub
    Dim c2 As Cell = timestep.NextCell(c)
    Dim tLeft As Node = c.L
    Dim tRight As Node = c.R
    ' RB1 is the normal depth at the tip node, and the readvance tests compare against it. For
    ' example, RB1 = 0.03 m gives a one-third threshold of 0.01 m.
    Dim RB1 As Double = mPlat.Yn(tRight)
    Dim earlierTimestep As Timestep = timestep.EarlierTimestep
    If earlierTimestep Is Nothing = False Then
      Select Case earlierTimestep.RBFLG
        Case RBFLGS.Advance
          ' An advancing tip stops (FER) when it has no flow. It also stops when the stream has
          ' more than two nodes and its last cell has become shorter than 0.002.
          If tRight.Q <= 0.0 Then
            stream.RBFLG = RBFLGS.FER
          Else
            If 2 < stream.Nodes.Count Then
              Dim DX As Double = c.DXLR
              If DX < 0.002 Then
                stream.RBFLG = RBFLGS.FER
              End If
            End If
          End If
        Case RBFLGS.Readvance
          If tRight.Q <= 0.0 Then
            stream.RBFLG = RBFLGS.FER
          End If
        Case RBFLGS.FER
          ' A stopped tip can only start again before the field end.
          If tRight.X < mPlat.Length Then
            If stream.LBFLG = SolutionModel.LBFLGS.NoInflow Then
              ' With no inflow, the tip readvances only if its depth is above a third of the
              ' normal depth and its slope is not negative. Otherwise it stays stopped.
              If 0.0 < RB1 And RB1 / 3.0 < tRight.Y And _
                     0.0 <= tRight.S0 Then
                stream.RBFLG = RBFLGS.Readvance
              Else
                stream.RBFLG = RBFLGS.FER

              End If
            Else
              Dim prev As Node = tRight.EarlierNode
              If prev Is Nothing = False Then
                Dim prev2 As Node = prev.EarlierNode
                If prev2 Is Nothing = False Then

                  ' When the depth at the tip was rising over the two earlier timesteps, the lower
                  ' of RB1/3 and Y1/2 is enough to readvance. For example, with RB1 = 0.03 and Y1
                  ' = 0.05, the thresholds are 0.01 and 0.025, so a 0.012 m depth readvances. If
                  ' depth was not rising, the full RB1 is needed. Every test also requires more
                  ' than 1 mm of depth.
                  If prev2.Y < prev.Y Then
                    If RB1 / 3.0 < tRight.Y And 0.001 < tRight.Y Then
                      ' Depth slightly greater than 1/3*YN
                      stream.RBFLG = RBFLGS.Readvance
                    End If

                    If Y1 / 2.0 < tRight.Y And 0.001 < tRight.Y Then
                      ' Depth slightly greater than 1/2*Y1
                      stream.RBFLG = RBFLGS.Readvance
                    End If
                  Else
                    If RB1 < tRight.Y And 0.001 < tRight.Y Then
                      stream.RBFLG = RBFLGS.Readvance
                    End If
                  End If
                End If
              End If
            End If
          End If
        Case Else
          ' For any other earlier flag, a tip short of the field end readvances if cell.L has flow
          ' and otherwise stops.
          If tRight.X < mPlat.Length Then
            If tLeft.Q <= 0.0 Then
              stream.RBFLG = RBFLGS.FER
            Else
              stream.RBFLG = RBFLGS.Readvance
            End If
          End If
      End Select
    End If
  End Sub

  Friend Overrides Function PondDT(ByVal stream As Stream, ByRef lastT As Double, ByRef nextT As Double) As Double
    Dim ans As Double = Double.NaN
    ' Ponding is not modelled here, so any call fails and the caller has to handle the exception.
    Throw New Exception("Kinematic Wave does not support ponding")
  End Function

  Friend Overrides Function StreamHasBER(ByVal stream As Stream) As Boolean
    Dim ans As Boolean = False
    ' The stream counts as having this condition when it has no Node1 or when Node1's depth is
    ' below mYmin.
    Dim node As Node = stream.Node1
    If node Is Nothing = False Then
      If node.Y < mYmin Then
        ans = True
      End If
    Else
      ans = True
    End If
    Return ans
  End Function
  Friend Overrides Function StreamHasRecession(ByVal stream As Stream) As Boolean
    Dim ans As Boolean = False
    Dim nCount As Integer = stream.Nodes.Count
    If 1 < nCount Then
      Dim node As Node

      ' Index 0 is skipped, so a dry head node alone does not signal recession. Any later node
      ' below mYmin does.
      For K As Integer = 1 To nCount - 1
        node = stream.Nodes(K)
        If node.Y < mYmin Then
          ans = True
          Exit For
        End If
      Next
    End If

    Return ans
  End Function
  Friend Overrides Function StreamCanReadvance(ByVal stream As Stream, ByRef DT As Double) As Boolean
    Dim ans As Boolean = False
    DT = 0.0
    Dim cell As Cell = stream.LastCell
    Dim surfaceVolume As Double = cell.VYLR
    ' Yellow Book defines FLW = 0.0004. FLW is the flow in one timestep.
    Const FLW As Double = 0.0004
    ' The stream can readvance only if the last cell holds more than 0.0004 of surface volume. In
    ' that case DT repeats the earlier step. Otherwise DT is four times the earlier step, so the
    ' caller waits longer before testing again.
    If FLW < surfaceVolume Then
      ans = True
      Dim t1 As Timestep = stream.Timestep
      DT = t1.EarlierTimestep.DT
    Else
      DT = stream.Timestep.EarlierTimestep.DT * 4.0
    End If
    Return ans
  End Function
  Friend Overrides Sub ComputeResidualTolerances(ByVal stream As Stream, ByVal DT As Double)
    MyBase.ComputeResidualTolerances(stream, DT)
    Try

      Dim nCount As Integer = stream.Nodes.Count
      Dim cCount As Integer = stream.Cells.Count
      If cCount <= 0 Then
        mErrMsg = "Stream contains no Cells"
        Throw New Exception(mErrMsg)
      ElseIf cCount = 1 Then
        Dim cell As Cell = stream.Cells(0)
        stream.RCMAX = 0.0001 * cell.L.Q * DT
        If stream.RCMAX < 0.0 Then
          stream.RCMAX = -stream.RCMAX
        ElseIf stream.RCMAX = 0.0 Then
          stream.RCMAX = 0.00000001 * DT
        End If
        stream.RMMAX = 0.001 * cell.DXLR * cell.L.AY
        If stream.RMMAX < 0.0 Then
          stream.RMMAX = -stream.RMMAX
        ElseIf stream.RMMAX = 0.0 Then
          stream.RMMAX = 0.0000001
        End If
        stream.RSMAX = 0.0001 * cell.DXLR
      Else

        ' With several cells, the limits are the average continuity and momentum terms of each
        ' cell's earlier cell, scaled by 1e-4 and 1e-3. Cells with no earlier cell still count in
        ' the divisor. RSMAX ends up based on the DXLR of the last cell that has an earlier cell.
        For Each cell As Cell In stream.Cells
          Dim cell0 As Cell = cell.EarlierCell
          If cell0 Is Nothing = False Then
            stream.RCMAX += (cell0.F(1) + cell0.F(2) - cell0.F(3))
            stream.RMMAX += (cell0.F(7) - cell0.F(6))
            stream.RSMAX = 0.0001 * cell.DXLR
          End If
        Next
        stream.RCMAX = stream.RCMAX / cCount
        stream.RMMAX = stream.RMMAX / cCount
        stream.RCMAX = stream.RCMAX * 0.0001
        stream.RMMAX = stream.RMMAX * 0.001
      End If
      ' The signs are dropped and both residual limits are held to at least 1e-8, so a convergence
      ' test is never asked to reach zero.
      stream.RCMAX = System.Math.Abs(stream.RCMAX)
      stream.RMMAX = System.Math.Abs(stream.RMMAX)
      stream.RSMAX = System.Math.Abs(stream.RSMAX)
      If stream.RCMAX < 0.00000001 Then stream.RCMAX = 0.00000001
      If stream.RMMAX < 0.00000001 Then stream.RMMAX = 0.00000001
    Catch e As Exception
      If mErrCode = SrfrAPI.SrfrErrorCodes.NoError Then
        mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
      End If
      mErrMsg = "KinematicWave:ComputeResidualTolerances() " & e.Message
      Throw New Exception(mErrMsg)
    End Try
  End Sub
  Friend Overrides Sub ComputeResiduals(ByVal stream As Stream, ByVal DT As Double)
    MyBase.ComputeResiduals(stream, DT)
    Try
      mErrCode = SrfrAPI.SrfrErrorCodes.NoError
      mErrMsg = String.Empty
      Dim nCount As Integer = stream.Nodes.Count
      Dim cCount As Integer = stream.Cells.Count
      If cCount <= 0 Then
        mErrMsg = "Stream contains no Cells"
        Throw New Exception(mErrMsg)
      End If

      Dim cell As Cell = stream.LastCell
      ' Only a tip cell gets a tip residual. Otherwise RS and its derivatives keep the values they
      ' had, which EQSWPin later copies.
      If cell.IsTipCell Then
        Dim vTipNode As Node = cell.R
        Dim TRSA As Double = vTipNode.AY
        If 0.0 < vTipNode.C AndAlso _
                    cell.IsAdvanceTipCell Then
          ' The tip's flow area includes the AZ area only for an advancing tip with positive C.
          TRSA += vTipNode.AZ
        End If
        If 0.0 < TRSA Then
          ' VTIP is the tip speed Q/area, and RS = DXLR - DT·VTIP is zero when the tip covers
          ' exactly the cell length in DT. For example, DX = 2, DT = 10, Q = 0.001 and area =
          ' 0.005 give VTIP = 0.2 and RS = 0. The next two lines are the derivatives of RS with
          ' respect to depth and flow, taking B + dAZdY as the change of area with depth.
          Dim VTIP As Double = vTipNode.Q / TRSA
          stream.RS = cell.DXLR - DT * VTIP
          stream.DRSDYR = DT * VTIP * (vTipNode.B + vTipNode.dAZdY) / TRSA
          stream.DRSDQR = -DT / TRSA
          Dim mode As Stream.MODES = stream.MODE
          ' If DT is the unknown, the derivative of RS with respect to it is -VTIP. If DX is the
          ' unknown, the derivative is 1.
          If mode = Stream.MODES.DxaKnownDtUnknown Then
            stream.DRSDPS = -VTIP
          Else
            stream.DRSDPS = 1.0
          End If
        Else
          ' With no wetted area at the tip, the speed is undefined, so the residual and its
          ' derivatives are set to zero.
          stream.RS = 0.0
          stream.DRSDYR = 0.0
          stream.DRSDQR = 0.0
          stream.DRSDPS = 0.0
        End If

      End If
    Catch e As Exception
      If mErrCode = SrfrAPI.SrfrErrorCodes.NoError Then
        mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
      End If
      mErrMsg = "KinematicWave:ComputeResiduals() " & e.Message
      Throw New Exception(mErrMsg)
    End Try
  End Sub
  ''' <summary>
  ''' Called by the Timestep.LocateStream method.
  ''' </summary>
  ''' <param name="timestep"></param>
  ''' <param name="KLB"></param>
  ''' <param name="KRB"></param>
  ''' <param name="ForceFER"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Overrides Function LocateStream(ByVal timestep As Timestep, _
                ByRef KLB As Integer, ByRef KRB As Integer, ByRef ForceFER As Boolean) As Boolean
    Dim ans As Boolean = False
    Dim ProcName As String = "KinematicWave:LocateStream()"
    ' This method never forces FER, so ForceFER is always returned as False.
    ForceFER = False
    Dim CellCount As Integer
    Dim NodeCount As Integer
    Dim XTEMP As Double
    Dim node0 As Node
    Dim tRight As Node
    Dim vBack1Right As Node
    Dim Tp1 As Double
    Dim Q0 As Double
    Dim NE As Boolean
    Dim Nodes As List(Of Node)
    Dim Cells As List(Of Cell)
    Dim PrevTimestep As Timestep
    Dim prev As Node
    Dim node2 As Node
    Dim ScanNode As Node
    Try
      Tp1 = timestep.T
      Q0 = mInflow.InflowRate(Tp1) / mPlat.FurrowsPerSet
      ' it is possible for Q0 to be positive and Y_Stream to be 0.0
      NE = mPlat.DownstreamBoundary = CrossSection.DownstreamConditions.OpenEnd
      XTEMP = mPlat.Length()
      Nodes = timestep.Nodes
      NodeCount = Nodes.Count
      Cells = timestep.Cells
      CellCount = Cells.Count
      ' The method gives up if the cells do not pair one to one with the node gaps.
      If CellCount <> NodeCount - 1 Then
        Return False
      End If
      node0 = Nothing
      tRight = Nothing
      vBack1Right = Nothing
      ' A negative KRB starts the search at the first node, because the left boundary scan begins
      ' at KRB + 1.
      If KRB < 0 Then
        KRB = -1
        KLB = -1
      End If
      ' With a single node, there is a stream to solve only if that node is dry.
      If KRB < 0 And NodeCount = 1 Then
        KLB = 0
        KRB = 0
        node0 = Nodes(KLB)
        tRight = Nodes(KRB)
        If node0.Y <= 0 Then
          ans = True
        Else
          ans = False
        End If
      ElseIf 1 < NodeCount Then
        ' 1< NodeCount
        Dim node1 As Node
        ' Loop until a stable config is found or we
        ' know we have to forecast and we have the node0 and tLeft values.
        Do Until ans = True

          ' Locate a point on the complex where Y can not
          ' readvance or advance.
          ' Mark portions of stream as FER or RAD
          ' The first FER node after way RADs is the left node.
          If KRB < NodeCount - 3 Then
            For KLB = KRB + 1 To NodeCount - 3
              node0 = Nodes(KLB)
              ' At the field head with inflow, a dry second node means water is just starting down
              ' the furrow, so the stream becomes the head node alone and the search ends.
              If 0.0 = node0.X Then
                node1 = Nodes(KLB + 1)
                If 0.0 < Q0 Then
                  If 0.0 <> node1.Y Then
                    ' The N value giving the max number of active cells is reached
                    Exit For
                  Else
                    KLB = 0
                    KRB = 0

                    ' Start the advance of water down the furrow
                    ' node0 must define the boundary conditions at
                    ' XB=0.0. node1 may be the tail node if NC=1.
                    node0 = Nodes(KLB)
                    tRight = Nodes(KRB)
                    ' No more forecasting
                    ans = True
                    Exit Do
                  End If
                ElseIf 0 < node1.Y Then
                  node2 = Nodes(KLB + 2)
                  ' Without inflow at the head, a second or third node shallower than mYmin is
                  ' dried and skipped, which moves the left boundary past it.
                  If node1.Y < mYmin Or node2.Y < mYmin Then
                    ' Zero out a node with very low depth.
                    node1.InfiltrateY(Tp1)
                    KLB += 1
                    node0.CHNLGZ()
                    node0 = node1
                    ' If node2 has very low depth, then set it to 0.0 and increment KLB
                    If node2.Y < mYmin Then
                      node2.InfiltrateY(Tp1)
                      KLB += 1
                      node0.CHNLGZ()
                      node0 = node2
                    End If
                  End If
                  Exit For
                End If
              ElseIf 0 < node0.Y Then 'klb > 0
                ' A left node shallower than mYmin moves the boundary out. It moves two nodes if
                ' the second node is under twice mYmin, and one node if the next node is under
                ' mYmin. Each node passed over is dried.
                If node0.Y < mYmin Then
                  ' node1 and node2 are node(klb+1, 2).
                  node1 = Nodes(KLB + 1)
                  node2 = Nodes(KLB + 2)
                  ' if node2.y < 2*ymin move the boundary out to node2
                  If node2.Y < mYmin * 2 Then
                    node2.InfiltrateY(Tp1)
                    node1.InfiltrateY(Tp1)
                    node0.InfiltrateY(Tp1)
                    KLB += 2
                    node0 = node2
                    Exit For
                  End If
                  ' if node1.y < ymin move the boundary out to node1
                  If node1.Y < mYmin Then
                    node1.InfiltrateY(Tp1)
                    node0.InfiltrateY(Tp1)
                    KLB += 1
                    node0 = node1
                    Exit For
                  End If
                  node0.InfiltrateY(Tp1)
                  Exit For
                Else
                  'node0.y >= ymin
                  node1 = Nodes(KLB + 1)
                  If node1.Y < mYmin Then
                    node0.InfiltrateY(Tp1)
                  Else
                    ' make the node left of node0 the left boundary and zero it out
                    KLB -= 1
                    node0 = Nodes(KLB)
                    node0.InfiltrateY(Tp1)
                  End If
                  Exit For
                End If
                ' End Y = 0 condition
              End If
              ' Loop thru each node
              node0.CHNLGZ()
            Next
          ElseIf KRB < NodeCount - 2 Then
            ' With only two nodes left to scan, the boundary is the first one where either it or
            ' the node after it reaches mYmin. Nodes passed over are dried.
            KLB = KRB + 1
            For KLB = KRB + 1 To NodeCount - 2
              node0 = Nodes(KLB)
              node1 = Nodes(KLB + 1)
              If mYmin <= node0.Y Or mYmin <= node1.Y Then
                Exit For
              End If
              ' Zero out A node with very low depth.
              node0.InfiltrateY(Tp1)
            Next
          ElseIf KRB < NodeCount - 1 Then
            KLB = KRB + 1
            node0 = Nodes(KLB)
          Else
            Exit Do
          End If

          ' Locate the downstream end of the current stream of water
          ' by finding the right boundary.
          ' ------------------------------------------------------
          If KLB < NodeCount - 1 Then
            ' PrevTimestep will be nothing for T=0.
            PrevTimestep = timestep.EarlierTimestep

            For KRB = KLB + 1 To NodeCount - 1
              tRight = Nodes(KRB)

              ' The last node of a stream that was advancing keeps its place unless it is dry, in
              ' which case the tip steps back one node.
              If KRB = NodeCount - 1 AndAlso PrevTimestep IsNot Nothing AndAlso PrevTimestep.RBFLG = SolutionModel.RBFLGS.Advance Then
                ' tRight is the last node and the last node indicated advance
                If tRight.Y <= 0.0 Then
                  tRight.Y = 0.0
                  KRB -= 1
                  tRight = Nodes(KRB)
                End If
                Exit For
              ElseIf tRight.X = XTEMP And NE Then
                prev = Nodes(KRB - 1)
                If prev.Y < mYlow / 2 And tRight.Y < mYlow / 2 Then
                  tRight.InfiltrateY(Tp1)
                  KRB -= 1
                  tRight = Nodes(KRB)
                  Exit For
                End If

              ElseIf PrevTimestep IsNot Nothing AndAlso PrevTimestep.RBFLG = SolutionModel.RBFLGS.Advance Then
                If tRight.Y <= mYmin Then
                  tRight.InfiltrateY(Tp1)
                  KRB -= 1
                  tRight = Nodes(KRB)
                  Exit For
                End If

              ElseIf tRight.Y < mYlow / 2 Then
                ' move the boundary back one node
                tRight.InfiltrateY(Tp1)
                KRB -= 1
                tRight = Nodes(KRB)
                Exit For
              ElseIf 0 < tRight.Y And tRight.Y < 0.003 And tRight.Q = 0.0 AndAlso KRB < NodeCount - 2 Then
                vBack1Right = Nodes(KRB + 1)
                If vBack1Right.Y < 0.01 Then
                  ' Zero out the node but do not change tRight
                  vBack1Right.InfiltrateY(Tp1)
                  Exit For
                Else
                  timestep.StreamsMerged = True
                End If
              End If
            Next
            ' A For loop that finishes without Exit For leaves KRB one past NodeCount - 1, so it
            ' is brought back to the last node.
            If KRB > NodeCount - 1 Then
              KRB = NodeCount - 1
              tRight = Nodes(KRB)
            End If
            ' A tip node that is not flowing and shallower than twice mYmin is dried, and the
            ' boundary steps back one node.
            If tRight.Y < mYmin * 2.0 And _
              tRight.Q <= 0.0 Then
              If 0 < KRB Then
                tRight.InfiltrateY(Tp1)
                KRB -= 1
                tRight = Nodes(KRB)
              End If
            End If
            ' KLB is the leftmost node of the current stream.
            ' KRB is the rightmost node in the current stream
            ans = False
            ' A reach of more than three cells is solved when it has head inflow, when any node is
            ' at least 2 mm deep, or when more than half of its cells' worth of nodes are between
            ' 2·mYmin and 2 mm deep. For example, KRB - KLB = 6 needs at least four such nodes.
            If 3 < (KRB - KLB) Then
              If KLB = 0 And 0.0 < Q0 Then
                ans = True
              Else
                Dim NStrmShallow As Integer = 0
                For NodeID As Integer = KLB To KRB
                  ScanNode = Nodes(NodeID)
                  ' Count nodes at least 2·mYmin but less than 2 mm deep
                  If 0.002 <= ScanNode.Y Then
                    ans = True
                    Exit For
                  ElseIf mYmin * 2 <= ScanNode.Y Then
                    NStrmShallow += 1
                  End If
                Next
                If (KRB - KLB) / 2.0 < NStrmShallow Then
                  ans = True
                End If
              End If
            ElseIf KLB = 0 Then
              ans = True
            ElseIf KRB = NodeCount - 1 Then
              If 0.0 < node0.Y And mYmin * 2 <= tRight.Y Then
                ans = True
              End If
            Else
              ' A short reach in mid-field is reduced to its first cell and dried at its left
              ' node, so the next pass scans on from there.
              KRB = KLB + 1
              node0 = Nodes(KLB)
              node0.InfiltrateY(Tp1)
            End If
            If ans = False Then timestep.InfiltrateNodes(KLB, KRB, Tp1, False)
          Else
            ' With no node left to the right, the last node becomes a dry one-node boundary and
            ' the search stops without a stream to solve.
            KLB = NodeCount - 1
            node0 = Nodes(KLB)
            node0.InfiltrateY(Tp1)
            KRB = KLB
            ans = False
            Exit Do
          End If
          If ans = False Then timestep.InfiltrateNodes(KLB, KRB, Tp1, False)
        Loop
      End If
      ' The chosen left node gets head inflow or dry values before it is returned.
      If node0 IsNot Nothing Then
        InitializeNode0(node0)
      End If
    Catch ex As Exception
      If mErrCode = SrfrAPI.SrfrErrorCodes.NoError Then
        mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
      End If
      ' The method name is added only once, even when the exception already came from this method.
      If ex.Message.StartsWith(ProcName) Then
        mErrMsg = ex.Message
      Else
        mErrMsg = ProcName & " - " & ex.Message
      End If
      Throw New Exception(mErrMsg)
    End Try
    Return ans
  End Function
  ''' <summary>
  ''' Compute furrow characteristics.
  ''' </summary>
  ''' <param name="stream">The stream to solve</param>
  ''' <remarks>rewrite SUBROUTINE EQSWP</remarks>
  Friend Overrides Sub EQSWP(ByVal stream As Stream)
    EQSWPin(stream)
    Try

      Dim K As Integer
      Dim KP1 As Integer
      Dim IMAX As Integer
      Try
        ' The sweep starts from zero coefficients at KLB_EQSWP. This makes XI and ETA zero there,
        ' matching the values set after the sweep.
        E_ES(KLB_EQSWP) = 0.0
        F_ES(KLB_EQSWP) = 0.0
        H_ES(KLB_EQSWP) = 0.0
        U_ES(KLB_EQSWP) = 0.0

        'Cannot use Index because each iteration depends on the previous value.
        For K = KLB_EQSWP To KRB_EQSWP - 1
          ' Each step combines cell K's coefficients into G1 to G8. It divides by DNM = S·C - D·R
          ' to carry the E, F, H and U coefficients one node right. H and U carry the part that
          ' depends on the step variable PSI. A zero DNM stops the solve with DivByZero.
          G1(K) = D_ES(K) * P_ES(K) - S_ES(K) * A_ES(K)
          G2(K) = D_ES(K) * Q_ES(K) - S_ES(K) * B_ES(K)
          G3(K) = D_ES(K) * T_ES(K) - S_ES(K) * G_ES(K)
          G4(K) = R_ES(K) * G_ES(K) - C_ES(K) * T_ES(K)
          G6(K) = R_ES(K) * A_ES(K) - C_ES(K) * P_ES(K)
          G8(K) = R_ES(K) * B_ES(K) - C_ES(K) * Q_ES(K)
          G5(K) = D_ES(K) * UP_ES(K) - S_ES(K) * EP_ES(K)
          G7(K) = R_ES(K) * EP_ES(K) - C_ES(K) * UP_ES(K)
          DNM(K) = S_ES(K) * C_ES(K) - D_ES(K) * R_ES(K)
          If DNM(K) = 0.0 Then
            stream.ErrCode = Stream.StreamErrorCodes.DivByZero
            stream.ErrMsg = "DNM(K=" & K.ToString & ") division by zero"
            Throw New Exception(stream.ErrMsg)
          End If

          E_ES(K + 1) = (G1(K) * E_ES(K) + G2(K) * F_ES(K) + G3(K)) / DNM(K)
          F_ES(K + 1) = (G6(K) * E_ES(K) + G8(K) * F_ES(K) + G4(K)) / DNM(K)
          H_ES(K + 1) = (G1(K) * H_ES(K) + G2(K) * U_ES(K) + G5(K)) / DNM(K)
          U_ES(K + 1) = (G6(K) * H_ES(K) + G8(K) * U_ES(K) + G7(K)) / DNM(K)
        Next
        Select Case stream.MODE
          Case Stream.MODES.DtKnownDxaUnknown, Stream.MODES.DxaKnownDtUnknown
            'Compute equations of advance tip.
            DNM(KRB_EQSWP) = VS * H_ES(KRB_EQSWP) + ZS * U_ES(KRB_EQSWP) + FS
            If DNM(KRB_EQSWP) = 0.0 Then
              stream.ErrCode = Stream.StreamErrorCodes.DivByZero
              stream.ErrMsg = "DNM(KRB_EQSWP=" & KRB_EQSWP.ToString & ") division by zero"
              Throw New Exception(stream.ErrMsg)
            End If
            PSI = -(RS + VS * E_ES(KRB_EQSWP) + ZS * F_ES(KRB_EQSWP)) / DNM(KRB_EQSWP)

            XI(KRB_EQSWP) = E_ES(KRB_EQSWP) + H_ES(KRB_EQSWP) * PSI
            ETA(KRB_EQSWP) = F_ES(KRB_EQSWP) + U_ES(KRB_EQSWP) * PSI
            ' The PSI terms are then added back at each interior node. The KRB_EQSWP node was
            ' already set above.
            For KP1 = KLB_EQSWP + 1 To KRB_EQSWP - 1
              XI(KP1) = E_ES(KP1) + H_ES(KP1) * PSI
              ETA(KP1) = F_ES(KP1) + U_ES(KP1) * PSI
            Next
          Case Else ' Runoff and Ponding
            'Compute Y and average cross-sectional area Z at nodes other than the left boundary.
            For KP1 = KLB_EQSWP + 1 To KRB_EQSWP
              XI(KP1) = E_ES(KP1)
              ETA(KP1) = F_ES(KP1)
            Next
        End Select ' Mode
        'Z and Y are by definition 0.0 at the left boundary.
        XI(KLB_EQSWP) = 0.0
        ETA(KLB_EQSWP) = 0.0

      Catch e As Exception
        If stream.ErrCode = Stream.StreamErrorCodes.NoError Then
          stream.ErrCode = Stream.StreamErrorCodes.OperationFailed
        End If
        stream.ErrMsg = "KinematicWave:EQSWP() " & e.Message
        Throw New Exception(stream.ErrMsg)
      End Try

    Finally
      ' EQSWPout runs even when the solve throws, so the stream always gets the output step.
      EQSWPout(stream)
    End Try
  End Sub

  ''' <summary>
  ''' Initialize Gaussian Elimination Matrix.
  ''' </summary>
  ''' <param name="stream">The stream to solve.</param>
  ''' <remarks>
  ''' Rewrite BUILD2 SUBROUTINE EQSWPin
  ''' KinematicWave supports 1 Residual and 1 Variable for the Solve
  ''' </remarks>
  Friend Overrides Sub EQSWPin(ByVal stream As Stream)
    MyBase.EQSWPin(stream)
    ' These values are reloaded on every solve because EQSWP calls this method first. This keeps
    ' EQSWP in step with the latest ComputeResiduals.
    VS = stream.DRSDYR
    ZS = stream.DRSDQR
    FS = stream.DRSDPS
    RS = stream.RS
  End Sub


#End Region

End Class
