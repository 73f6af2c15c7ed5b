Public MustInherit Class SolutionModel
   Public Const sSolutionModel As String = "Solution Model"

   Public Enum LBFLGS
      None
      Inflow
      Drainback
      NoInflow
   End Enum
   ''' <summary>
   ''' This array is indexed by LBFLGS value, so its entries must stay in enum order.
   ''' </summary>
   Public Shared LbflgNames() As String = {"None", "Inflow", "Drainback", "No Inflow"}

   Public Enum RBFLGS
      None
      Advance
      Runoff
      Ponding
      FER
      Readvance
   End Enum
   ''' <summary>
   ''' This array is indexed by RBFLGS value, so its entries must stay in enum order.
   ''' </summary>
   Public Shared RbflgNames() As String = {"None", "Advance", "Runoff", "Ponding", "FER", "Re-advance"}

   Public Const RCMAX0 As Double = 1.0E-08
   Public Const RMMAX0 As Double = 1.0E-08

#Region " Session "
   Friend mPlat As Plat
   Friend mInflow As Inflow
   Friend mContinuum As Continuum
   Friend mSrfrAPI As SrfrAPI
   Friend Property SrfrAPI() As SrfrAPI
      Get
         Return mSrfrAPI
      End Get
      Set(ByVal Value As SrfrAPI)
         mSrfrAPI = Value
      End Set
   End Property
#End Region
#Region " Solution Model Fields "
   ' Equation Solver workspace 
   ' (necessary to interrogate these vectors for numerical jacobian,
   ' or if we want to use some other independent equation solver)
   ' Scalars
   Protected PSI As Double
   Friend KLB_EQSWP As Integer
   Friend KRB_EQSWP As Integer
   ' Vectors
   Protected XI() As Double
   Protected ETA() As Double
   Friend G1() As Double
   Friend G2() As Double
   Friend G3() As Double
   Friend G4() As Double
   Friend G5() As Double
   Friend G6() As Double
   Friend G7() As Double
   Friend G8() As Double
   Friend DEN() As Double
   Friend E_ES() As Double
   Friend F_ES() As Double
   Friend H_ES() As Double
   Protected A_ES() As Double
   Protected B_ES() As Double
   Protected C_ES() As Double
   Protected D_ES() As Double
   Protected EP_ES() As Double
   Protected G_ES() As Double
   Friend L_ES() As Double
   Friend M_ES() As Double
   Protected P_ES() As Double
   Protected Q_ES() As Double
   Protected R_ES() As Double
   Protected S_ES() As Double
   Protected UP_ES() As Double
   Friend U_ES() As Double
   Friend V_ES() As Double
   Friend W_ES() As Double
   Friend Z_ES() As Double
   Protected T_ES() As Double
   Friend DNM() As Double
   ' Solution Model Scalars
   Friend WPUP As Double = Double.NaN              ' representative Wp
   Friend mAvgAdvDT As Double
#End Region
#Region " Solution Model - Solution Model Dists and Times "
   Protected mSolutionModelDists As List(Of Double)
   Protected mSolutionModelTimes As List(Of Double)
#End Region
#Region " Solution Model - Timestepping "
   ' Rationale for the following defaults:
   '  Good results are obtained with:
   '    1) a reasonable cell density (e.g. 40)
   '    2) a generous timestep limit, 
   '       SrfrLib will reset it to something larger if necessary 
   '       depending on the cell density and the number of surges (if any)
   '    3) sufficient minimum attempts (12)
   '       sufficient minimum iterations (79) 
   '         (iterations are sometimes repeated more than once per timestep)
   '       we want at least enough iterations to allow the solution to converge,
   '       so we set a minimum and maintain the same maximum; 
   '       slow-converging iterations can only go as high as the maximum,
   '       so we want to limit the iterations so that a timestep doesn't take too long.
   ' Properties
   Protected mCellDensity As Integer = 40
   Public Property CellDensity() As Integer
      Get
         Return Me.mCellDensity
      End Get
      Set(ByVal Value As Integer)
         mCellDensity = Value
      End Set
   End Property
   ''' <summary>
   ''' The values are distinct powers of two, so criteria can be combined with Or and tested with
   ''' And.
   ''' </summary>
   Public Enum StopCriterion
      None = 0
      StopAtL = 1
      StopAtTco = 2
      StopAtFER = 4
      StopAtTcb = 8
   End Enum
   Protected mStopCriteria As StopCriterion
   Public Property StopCriteria() As StopCriterion
      Get
         Return mStopCriteria
      End Get
      Set(ByVal Value As StopCriterion)
         mStopCriteria = Value
      End Set
   End Property
   Protected mEnableDiagnostics As Boolean = False
   Public Property EnableDiagnostics() As Boolean
      Get
         Return Me.mEnableDiagnostics
      End Get
      Set(ByVal Value As Boolean)
         Me.mEnableDiagnostics = Value
      End Set
   End Property
   Public Const TimestepsPerCell As Integer = 8
   Public Const TimestepsPerSurge As Integer = 256
   Protected mMaxTimesteps As Integer = 999
   Public Property MaxTimesteps() As Integer
      Get
         Return mMaxTimesteps
      End Get
      Set(ByVal Value As Integer)
         mMaxTimesteps = Value
      End Set
   End Property
   Protected mMinAttempts As Integer = 12
   Protected mMaxAttempts As Integer = 12
   Public Property MaxAttempts() As Integer
      Get
         Return mMaxAttempts
      End Get
      Set(ByVal Value As Integer)
         ' Values at or below the minimum of 12 are stored as 12, so MaxAttempts never falls under
         ' mMinAttempts.
         If mMinAttempts < Value Then
            mMaxAttempts = Value
         Else
            mMaxAttempts = mMinAttempts
         End If
      End Set
   End Property
   Protected mMinIterations As Integer = 79
   Protected mMaxIterations As Integer = 79
   Public Property MaxIterations() As Integer
      Get
         Return mMaxIterations
      End Get
      Set(ByVal Value As Integer)
         ' Values at or below the minimum of 79 are stored as 79.
         If mMinIterations < Value Then
            mMaxIterations = Value
         Else
            mMaxIterations = mMinIterations
         End If
      End Set
   End Property
   ' Local variables
   Protected mTheta As Double = 0.6
   Public Property Theta() As Double
      Get
         Return mTheta
      End Get
      Set(ByVal Value As Double)
         mTheta = Value
      End Set
   End Property
   Public ReadOnly Property ThetaM() As Double
      Get
         ' This is the complement weight, so Theta and ThetaM always sum to 1.
         Return 1 - mTheta
      End Get
   End Property
   Protected mYlow, mYmin As Double
   Public ReadOnly Property Ymin() As Double
      Get
         Return mYmin
      End Get
   End Property
   ' for second order numeric jacobian; replaced by HYLO for runoff, ponding
   Public Overridable Function PhiL(ByVal cell As Cell) As Double
      Dim PHI As Double = 0
      Return PHI
   End Function
   ' for second order numeric jacobian (based on linear interpolation between Y and L)
   Public Overridable Function PhiYL(ByVal cell As Cell) As Double
      Return PhiL(cell)
   End Function
   ' for second order numeric jacobian (based on linear interpolation between AY and L)
   Public Overridable Function PhiAYL(ByVal cell As Cell) As Double
      Return PhiL(cell)
   End Function
   ' for second order numeric jacobian (based on linear interpolation between Q and L)
   Public Overridable Function PhiQL(ByVal cell As Cell) As Double
      Return PhiL(cell)
   End Function
#End Region
#Region " Solution Model - ErrCode and ErrMsg "
   Protected mErrCode As SrfrAPI.SrfrErrorCodes
   Public ReadOnly Property ErrCode() As SrfrAPI.SrfrErrorCodes
      Get
         Return mErrCode
      End Get
   End Property
   Protected mErrMsg As String
   Public ReadOnly Property ErrMsg() As String
      Get
         Return mErrMsg
      End Get
   End Property
#End Region
#Region " Solution Model - Solution Model Construct, Initialize, Destruct "
   Public Sub New()
   End Sub
   Friend Overridable Function InitializeAndValidate() As Boolean
      ' mSrfrAPI must be assigned before this call, because its members are read straight away.
      mPlat = mSrfrAPI.Plat
      mInflow = mSrfrAPI.Inflow
      mContinuum = mSrfrAPI.Continuum
      ' Set mMaxTimesteps
      ' Compare a number of timestep parameters and adjust mMaxTimesteps as necessary
      ' - The first parameter is the cell density times the timesteps per cell
      ' - The second parameter is the number of surges, for each of which
      '     there is a set of 256 timesteps
      ' - The third parameter is the additional timesteps of the inflow
      Dim NumberOfTimestepsForCellNodes As Integer = Me.mCellDensity * Me.TimestepsPerCell
      Dim NumberOfTimestepsForSurges As Integer = Me.mInflow.NumberOfSurges * Me.TimestepsPerSurge
      Dim AdditionalTimesteps As Integer = Me.mInflow.AdditionalTimesteps
      Dim MinimumNumberOfTimesteps As Integer = NumberOfTimestepsForCellNodes + NumberOfTimestepsForSurges + AdditionalTimesteps
      ' The limit is only raised, never lowered. For example, 40 cells × 8 + 2 surges × 256 + 0
      ' gives 832, so 999 stays. With 3 surges, the sum is 1088, which replaces 999.
      If Me.mMaxTimesteps < MinimumNumberOfTimesteps Then Me.mMaxTimesteps = MinimumNumberOfTimesteps
      ' No error
      Me.mErrCode = SrfrAPI.SrfrErrorCodes.NoError
      Me.mErrMsg = String.Empty
      ' Return true if not failure
      Return True
   End Function
#End Region
#Region " Solution Model Dists and dist is called by Continuum.Xs "
   Friend Overridable Function SolutionModelDists() As System.Collections.ObjectModel.ReadOnlyCollection(Of Double)
      ' The base version clears the list and returns Nothing, so DistTooltip stays empty unless a
      ' subclass fills mSolutionModelDists.
      Me.mSolutionModelDists = Nothing
      Dim Result As System.Collections.ObjectModel.ReadOnlyCollection(Of Double)
      Result = Nothing
      Return Result
   End Function
   Friend Function DistTooltip(ByVal dist As Double) As String
      Dim TT As String = String.Empty
      ' Contains uses exact Double equality, so only a distance identical to a stored one gets the
      ' tooltip.
      If (Me.mSolutionModelDists IsNot Nothing) AndAlso Me.mSolutionModelDists.Contains(dist) Then
         TT = "Added by Solution Model"
      End If
      Return TT
   End Function
#End Region
#Region " Solution Model Times and time is called by Continuum.T0 "
   Friend Overridable Function SolutionModelTimes() As System.Collections.ObjectModel.ReadOnlyCollection(Of Double)
      ' The base version clears the list and returns Nothing, so TimeTooltip stays empty unless a
      ' subclass fills mSolutionModelTimes.
      Me.mSolutionModelTimes = Nothing
      Dim Result As System.Collections.ObjectModel.ReadOnlyCollection(Of Double)
      Result = Nothing
      Return Result
   End Function
   Friend Function TimeTooltip(ByVal time As Double) As String
      Dim TT As String = String.Empty
      If (Me.mSolutionModelTimes IsNot Nothing) AndAlso Me.mSolutionModelTimes.Contains(time) Then
         TT = "Added by Solution Model"
      End If
      Return TT
   End Function
#End Region

#Region " Solution Model Numerical Jacobian WettedPerimeterParameters, InitializeNode0, and InitializeTipNode "
   Friend Overridable Sub WettedPerimeterParameters(ByVal node As Node, ByRef WP1 As Double, ByRef WP2 As Double, ByRef ZDWP As Double, ByRef dWPdYV As Double)
      Select Case mPlat.WettedPerimeterMethod
         Case Infiltration.WettedPerimeterMethods.BorderWidth
            WP1 = mPlat.BorderWidth
            WP2 = WP1
            ZDWP = 0
            dWPdYV = 0
         Case Infiltration.WettedPerimeterMethods.FurrowSpacing
            WP1 = mPlat.FurrowSpacing
            WP2 = WP1
            ZDWP = 0
            dWPdYV = 0
         Case Infiltration.WettedPerimeterMethods.Local
            ' With no earlier node, the left perimeter is taken as 0.
            If Not (node.EarlierNode Is Nothing) Then
               WP1 = node.EarlierNode.WP
            Else
               WP1 = 0
            End If
            WP2 = node.WP
            ZDWP = node.C
            dWPdYV = node.dWPdY
         Case Infiltration.WettedPerimeterMethods.NRCS
            Dim V0 As Double = mInflow.NrcsInflowRate(node.T) / mPlat.FurrowsPerSet
            Dim S0 As Double = mPlat.S0avg(0)
            Dim cd As Double = node.CD
            Dim ay As Double = node.AY
            Dim rh As Double = node.RH
            ' If cd·ay·rh is zero, f is infinite and the roughness becomes 0.
            Dim f As Double = System.Math.Sqrt(1 / (cd * ay * rh))
            Dim roughness As Double = (rh ^ (1.0# / 6.0#)) / f
            ' A non-positive average slope is replaced by an estimate from the per-furrow inflow
            ' and the field length.
            If S0 <= 0 Then
               S0 = 0.928259 * (V0 ^ (0.3419)) / mPlat.Length
            End If
            WP1 = SrfrAPI.NrcsUpstreamWettedPerimeter(V0, S0, roughness)
            ' The NRCS perimeter is capped at the field width.
            If WP1 > mPlat.Width Then
               Debug.WriteLine("Limiting NRCS wetted perimeter to border width")
               WP1 = mPlat.Width
            End If
            WP2 = WP1
            ZDWP = 0
            dWPdYV = 0
         Case Infiltration.WettedPerimeterMethods.RepresentativeUpstream
            ' NaN marks WPUP as not yet computed. It is computed once, capped at the width, and
            ' reused on every later call for this instance.
            If Double.IsNaN(WPUP) Then
               Dim Q0 As Double = mInflow.NominalAverageInflowRate / mPlat.FurrowsPerSet
               Dim Y0 As Double
               Dim AY0 As Double
               Dim R0 As Double
               Dim Sf0 As Double
               mPlat.UpstreamParameters(Q0, Y0, AY0, R0, WPUP, Sf0)
               If WPUP > mPlat.Width Then
                  Debug.WriteLine("Limiting representative upstream wetted perimeter to border width")
                  WPUP = mPlat.Width
               End If
            End If
            WP1 = WPUP
            WP2 = WP1
            ZDWP = 0
            dWPdYV = 0
         Case Else
            ' Methods not listed here fall back to the field width.
            WP1 = mPlat.Width
            WP2 = WP1
            ZDWP = 0
            dWPdYV = 0
      End Select
      Return
   End Sub
   Friend Overridable Sub InitializeNode0(ByVal node0 As Node)
      ' A node at X = 0 is the inflow boundary and is left untouched. Any other node is set dry,
      ' then CHNLGZ runs after Q and Y are set.
      If 0 < node0.X Then
         node0.Q = 0
         node0.Y = 0
         node0.CHNLGZ()
      End If
   End Sub
   Friend Overridable Sub InitializeTipNode(ByVal tipNode As Node, ByVal Q As Double, ByVal Y As Double)
      If 0 < tipNode.X Then
         tipNode.Q = Q
         tipNode.Y = Y
         tipNode.CHNLGZ()
      End If
   End Sub
#End Region
#Region " Solution Model Cell Functions: Ffunctions, Residuals, Sensitivities "
   Friend Overridable Sub ComputeFfunctions(ByVal cell As Cell, ByVal DT As Double)
      cell.ZeroFfunctions()
      Return
   End Sub
   Friend Overridable Sub ComputeResiduals(ByVal cell As Cell, ByVal DT As Double)
      Try
         ' The continuity residual is the F terms less the VYJM and VZJM volumes, and the momentum
         ' residual is F(6) + F(7). On failure, the error is recorded before the wrapped exception
         ' is thrown.
         cell.RC = cell.F(1) - cell.VYJM + cell.F(2) - cell.VZJM + cell.F(3)
         cell.RM = cell.F(6) + cell.F(7)
      Catch ex As System.Exception
         Me.mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
         Me.mErrMsg = ex.Message
         Throw New System.Exception("Solution Model:ComputeResiduals()", ex)
      End Try
   End Sub
   ' computed for L and R faces of cell, then symmetrically averaged as one J and M
   Friend Overridable Sub ComputeSensitivities(ByVal cell As Cell, ByVal DT As Double)
      cell.ZeroSensitivities()
      Return
   End Sub

#End Region
#Region " Solution Model SetBoundaryFlags and StreamHasBTR and StreamHasRecession and StreamCanReadvance "
   Friend Overridable Sub SetBoundaryFlags(ByVal stream As Stream)
      Dim timestep As Timestep = stream.Timestep
      If timestep IsNot Nothing Then

         ''''''''''''''''''''
         ' leftside boundary
         ''''''''''''''''''''
         Dim earlierTimestep As Timestep = timestep.EarlierTimestep
         Dim firstNode As Node = stream.Node0
         If 0 = firstNode.X Then
            ' The inflow is sampled one time unit after the start of the step and divided among
            ' the furrows in the set.
            Dim V As Double = Me.mInflow.InflowRate(earlierTimestep.T + 1) / Me.mPlat.FurrowsPerSet
            If 0 < V Then
               stream.LBFLG = SolutionModel.LBFLGS.Inflow
            ElseIf (Me.mPlat.UpstreamBoundary = CrossSection.UpstreamConditions.DrainbackAfterCutoff) Then
               stream.LBFLG = SolutionModel.LBFLGS.Drainback
            Else
               stream.LBFLG = SolutionModel.LBFLGS.NoInflow
            End If
         Else
            ' A stream that does not start at the field head never receives inflow.
            stream.LBFLG = SolutionModel.LBFLGS.NoInflow
         End If

         '''''''''''''''''''''
         ' rightside boundary
         '''''''''''''''''''''
         Dim lastNode As Node = stream.LastNode
         ' A stream whose last node sits at X = 0 is treated as re-advancing only after the second
         ' timestep.
         If (0 = lastNode.X) And (2 < timestep.TimestepNumber) Then
            stream.RBFLG = SolutionModel.RBFLGS.Readvance
         ElseIf (lastNode.X < Me.mPlat.Length) Then
            Dim earlierNode As Node = lastNode.EarlierNode
            If (earlierNode.EarlierNode Is Nothing) Then
               stream.RBFLG = SolutionModel.RBFLGS.Advance
            ElseIf (0 = firstNode.X) And (0 < firstNode.Q) And (stream.Nodes.Count < 5) Then
               stream.RBFLG = SolutionModel.RBFLGS.Advance
            ElseIf (earlierTimestep.RBFLG = SolutionModel.RBFLGS.Ponding) Or (earlierTimestep.RBFLG = SolutionModel.RBFLGS.Runoff) Then
               ' advancing although the earlier timestep was already backed up; bump it to FER
               stream.RBFLG = SolutionModel.RBFLGS.FER
            Else
               ' keep the earlier timestep's flag
               stream.RBFLG = earlierTimestep.RBFLG
            End If
         Else
            Dim LastCell As Cell = stream.LastCell
            If mPlat.DownstreamBoundary = CrossSection.DownstreamConditions.BlockedEnd Then
               ' blocked end condition
               stream.RBFLG = SolutionModel.RBFLGS.Ponding
               ' Blocked end: positive outflow at the last node is zeroed, and a zero or negative
               ' value is kept.
               If 0 < LastCell.R.Q Then LastCell.R.Q = 0
            Else
               ' free outfall condition (the default)
               stream.RBFLG = SolutionModel.RBFLGS.Runoff
               ' Free outfall: a zero or negative outflow is replaced by the inflow of the last
               ' cell.
               If LastCell.R.Q <= 0 Then
                  LastCell.R.Q = LastCell.L.Q
               End If
            End If
         End If
         ' Advance survives only when the timestep has no node beyond the last node. Otherwise, it
         ' becomes FER after an advancing step, and Readvance after any other.
         If (stream.RBFLG = SolutionModel.RBFLGS.Advance) Then
            Dim nextLastNode As Node = timestep.NextNode(lastNode)
            If nextLastNode IsNot Nothing Then
               If (earlierTimestep.RBFLG = SolutionModel.RBFLGS.Advance) Then
                  stream.RBFLG = SolutionModel.RBFLGS.FER
               Else
                  stream.RBFLG = SolutionModel.RBFLGS.Readvance
               End If
            End If
         End If

      End If
      Return
   End Sub
   Friend MustOverride Function StreamHasBER(ByVal stream As Stream) As Boolean
   Friend MustOverride Function StreamHasRecession(ByVal stream As Stream) As Boolean
   Friend MustOverride Function StreamCanReadvance(ByVal stream As Stream, ByRef DT As Double) As Boolean
#End Region
#Region " Solution Model - AdvanceDT, RunoffDT, PondDT and ReadvanceDT "
   Friend Overridable Function AdvanceDT(ByVal stream As Stream, ByVal XA As Double, ByRef lastT As Double, ByRef nextT As Double) As Double
      Dim DT As Double = 1
      Dim timestep As Timestep = stream.Timestep
      Dim earlierTimestep As Timestep = timestep.EarlierTimestep
      Try
         Dim nodeCount As Integer = stream.Nodes.Count
         Dim node0 As Node = stream.Node0
         If (0 = node0.X) And (0 = node0.Q) Then
            DT = earlierTimestep.DT * 1.1
            ' Return inside Try still runs Finally, so lastT and nextT are always set, including
            ' on this early exit.
            Return DT
         End If
         If (1 = nodeCount) Then
            ' DT (set based on step length and velocity or based on volume function of current inflow rate) 
            DT = VolumeBasedDT(stream, XA)
         Else
            ' DT constant during entire advance
            DT = earlierTimestep.DT
         End If
         Dim tipNode As Node = stream.LastNode
         Dim DXA As Double = XA - tipNode.X
         ' When XA is at or behind the tip, the length of the last cell is used as the step
         ' instead, so the ratio below stays positive.
         If DXA <= 0 Then
            Dim earlierTipnode As Node = stream.NextToLastNode
            DXA = (tipNode.X - earlierTipnode.X)
         End If
         Dim earlierDXA As Double = earlierTimestep.DXA
         If 0 < earlierDXA Then
            DT *= DXA / earlierDXA
         End If
      Catch ex As System.Exception
         ' Any failure in the ratio path falls back to the volume estimate. If that also throws,
         ' the exception propagates, but Finally has already set lastT and nextT.
         DT = VolumeBasedDT(stream, XA)
      Finally
         ' Return useful values when exiting with an error
         lastT = earlierTimestep.T
         nextT = lastT + DT
      End Try
      Return DT
   End Function
   Friend Overridable Function RunoffDT(ByVal stream As Stream, ByRef lastT As Double, ByRef nextT As Double) As Double
      ' starting point for DWA ratio
      Dim maxDT As Double = 20

      Dim timestep As Timestep = stream.Timestep
      Dim earlierTimestep As Timestep = timestep.EarlierTimestep
      Dim currentDT As Double = earlierTimestep.DT
      ' This needs two earlier timesteps, because the DT of the step before the earlier one is
      ' read.
      Dim earlierDT As Double = earlierTimestep.EarlierTimestep.DT
      Dim averageDT As Double = (currentDT + earlierDT) / 2
      lastT = earlierTimestep.T
      Dim cell0 As Cell = stream.Cell0
      Dim nodeLeft As Node = cell0.L
      Dim nodeRight As Node = cell0.R

      ' maxDT for this timestep
      Select Case stream.LBFLG
         Case SolutionModel.LBFLGS.Inflow
            ' running
            Dim qin As Double = timestep.Qin
            Dim earlierQin As Double = earlierTimestep.Qin
            Dim dQin As Double = System.Math.Abs(qin - earlierQin)
            If 0 < dQin Then
               Dim inQ As Double
               If 0 = qin Then
                  ' The relative change in inflow is taken against the current rate, or against
                  ' the earlier rate when the current rate is zero. Both being zero cannot reach
                  ' this line because dQin would be 0. For example, 1.0 against 0.95 gives 0.05,
                  ' so DT grows by 5%. A cutoff from 1.0 to 0 gives 1.0, so DT drops to a quarter
                  ' of the average.
                  inQ = dQin / earlierQin
               Else
                  inQ = dQin / qin
               End If
               If inQ < 0.1 Then
                  ' has inflow; current inflow rate similar to previous inflow rate
                  maxDT = (currentDT * 1.05)
               Else
                  maxDT = averageDT / 4
               End If
            ElseIf earlierTimestep.RBFLG = SolutionModel.RBFLGS.Runoff Then
               ' growing even though inflow is constant, so use the same DT
               maxDT = (currentDT * 1.05)
            Else
               ' current inflow same as earlier inflow; was not previously runoff?
               mAvgAdvDT = lastT / timestep.TimestepNumber
               maxDT = mAvgAdvDT / 2
            End If
         Case SolutionModel.LBFLGS.Drainback, SolutionModel.LBFLGS.NoInflow
            ' may be running
            If 0 = nodeLeft.X Then
               If earlierTimestep.LBFLG = SolutionModel.LBFLGS.Inflow Then
                  ' good point; time to go to new DT
                  mAvgAdvDT = lastT / timestep.TimestepNumber
                  maxDT = mAvgAdvDT / 2
               ElseIf earlierTimestep.RBFLG = SolutionModel.RBFLGS.Runoff Then
                  ' growing even though inflow is zero, so use the same DT
                  maxDT = (currentDT * 1.05)
               Else
                  maxDT = averageDT
               End If
            Else
               maxDT = averageDT
            End If
      End Select
      ' Whatever branch ran, the runoff step is never below 20. With LBFLG None, no case matches
      ' and the starting 20 stands.
      maxDT = System.Math.Max(maxDT, 20)
      nextT = (lastT + maxDT)
      Return maxDT
   End Function
   Friend Overridable Function PondDT(ByVal stream As Stream, ByRef lastT As Double, ByRef nextT As Double) As Double
      ' starting point for DWA ratio
      Dim maxDT As Double
      Dim timestep As Timestep = stream.Timestep
      Dim earlierTimestep As Timestep = timestep.EarlierTimestep
      ' currentTimestep here is the step two back from timestep, and earlierDT is its DT.
      Dim currentTimestep As Timestep = earlierTimestep.EarlierTimestep
      Dim currentDT As Double = earlierTimestep.DT
      Dim earlierDT As Double = currentTimestep.DT
      Dim runoffDT As Double = (currentDT + earlierDT) / 2
      lastT = earlierTimestep.T
      Dim cell0 As Cell = stream.Cell0
      Dim nodeLeft As Node = cell0.L
      Dim nodeRight As Node = cell0.R

      ' maxDT for this timestep
      Select Case stream.LBFLG
         Case SolutionModel.LBFLGS.Inflow
            If earlierTimestep.RBFLG = SolutionModel.RBFLGS.Ponding Then
               maxDT = runoffDT * 1.2
            Else
               ' current inflow same as earlier inflow; was not previously ponding
               mAvgAdvDT = lastT / timestep.TimestepNumber
               maxDT = mAvgAdvDT / 2
            End If
         Case SolutionModel.LBFLGS.Drainback, SolutionModel.LBFLGS.NoInflow
            ' may be running
            If nodeLeft.X = 0 Then
               If earlierTimestep.LBFLG = SolutionModel.LBFLGS.Inflow Then
                  maxDT = runoffDT
               ElseIf currentTimestep.LBFLG = SolutionModel.LBFLGS.Inflow Then
                  maxDT = currentDT * 2
               ElseIf earlierTimestep.RBFLG = SolutionModel.RBFLGS.Runoff Then
                  maxDT = currentDT * 1.1
               Else
                  maxDT = runoffDT * 1.1
               End If
            Else
               maxDT = runoffDT * 1.1
            End If
      End Select

      ' The pond step is never below 20.
      maxDT = System.Math.Max(maxDT, 20)
      nextT = (lastT + maxDT)
      Return maxDT
   End Function
   Friend Overridable Function ReadvanceDT(ByVal stream As Stream, ByVal XA As Double, ByRef lastT As Double, ByRef nextT As Double) As Double
      Dim DT As Double = 10
      Dim timestep As Timestep = stream.Timestep
      Dim earlierTimestep As Timestep = timestep.EarlierTimestep
      Dim nodeCount As Integer = stream.Nodes.Count
      Dim node0 As Node = stream.Node0
      Dim tipNode As Node = stream.LastNode
      Dim nextToLastNode As Node = stream.NextToLastNode
      Dim endX As Double = XA - tipNode.X
      If endX <= 0 Then endX = (tipNode.X - nextToLastNode.X)
      Dim TL As Double = (tipNode.Tadv - nextToLastNode.Tadv)
      If (0 = node0.X) And (0 = node0.Q) Then
         ' get the node after the earlier tip node (the new tip node for this timestep)
         If 1 < earlierTimestep.Nodes.Count Then
            Dim newTipnode As Node = timestep.NextNode(tipNode)
            If newTipnode IsNot Nothing Then
               Dim deltaX As Double = newTipnode.X - tipNode.X
               If deltaX <= 0 Then
                  deltaX = (tipNode.X - nextToLastNode.X)
               End If
               ' The earlier DT is scaled by the remaining distance over the new cell length, plus
               ' 10%. For example, DT 8, endX 3 and deltaX 4 give 6.6.
               DT = (earlierTimestep.DT * endX * 1.1) / deltaX
            Else
               DT = earlierTimestep.DT * 1.1
            End If
         End If
      Else
         ' DT (set based on step length and velocity or based on volume function of current inflow rate) 
         DT = VolumeBasedDT(stream, XA)
      End If
      DT = System.Math.Max(DT, 10)
      ' The cap is applied after the floor, so the cap wins. For example, TL = 0.5 gives DT = 5
      ' even though the floor is 10.
      DT = System.Math.Min(DT, (10 * TL))
      lastT = earlierTimestep.T
      nextT = (lastT + DT)
      Return DT
   End Function
   Friend Overridable Function VolumeBasedDT(ByVal stream As Stream, ByVal XA As Double) As Double
      Dim Result As Double = Double.NaN
      Try
         Dim nodeCount As Integer = stream.Nodes.Count
         If (nodeCount < 2) Then
            ' Needs more than one node to get two points for yo
            Dim node0 As Node = stream.Node0
            If (node0.Q <= 0) Then
               Result = 10
            Else
               ' This method writes node T as a side effect. After the loop, the node is left at
               ' the last trial time, not at its value on entry.
               node0.T = 0
               node0.CHNLGZ()
               Dim XO As Double = XA
               Dim Y0 As Double = node0.AY * XO
               ' AY times the distance to XA, divided by the inflow, gives a first time estimate.
               ' Negative results are clamped to zero.
               Dim YO As Double = Y0 / node0.Q
               ' DT based on velocity 
               YO = Math.Max(YO, 0)
               Dim i As Integer
               Dim DTI As Double
               Dim ID2 As Double = 0
               ' There are exactly five fixed-point passes with no convergence test. Each pass
               ' recomputes ID2 at the time reached by the previous pass.
               For i = 1 To 5
                  node0.T = YO + ID2
                  node0.CHNLGZ()
                  Dim Y2 As Double = node0.AZ * XO
                  ID2 = Y2 / node0.Q
                  ID2 = Math.Max(ID2, 0)
               Next
               DTI = YO + ID2
               Result = DTI
            End If
         Else
            ' More than one nodes
            Dim cell As Cell = stream.LastCell()
            Dim nodeLeft As Node = cell.L
            Dim nodeRight As Node = cell.R
            If (nodeLeft.Q <= 0) Then
               Result = 10
            Else
               ' Tn1 is read but never written back. Both cell nodes end at Tn1 + ROVFL + ID2 from
               ' the last pass.
               Dim Tn1 As Double = nodeLeft.T
               nodeLeft.CHNLGZ()
               nodeRight.CHNLGZ()
               Dim VOLRL As Double = cell.VYLR
               VOLRL -= cell.VYJM
               Dim ROVFL As Double = VOLRL / nodeLeft.Q
               ' DT based on volume computed as a residual 
               ROVFL = Math.Max(ROVFL, 0)
               Dim ID1 As Double
               Dim ID2 As Double
               ID2 = 0
               Dim i As Integer
               For i = 1 To 5
                  nodeLeft.T = Tn1 + ROVFL + ID2
                  nodeRight.T = Tn1 + ROVFL + ID2
                  nodeLeft.CHNLGZ()
                  nodeRight.CHNLGZ()
                  VOLRL = cell.VZLR
                  VOLRL -= cell.VZJM
                  ID2 = VOLRL / nodeLeft.Q
                  ID2 = Math.Max(ID2, 0)
               Next
               ID1 = ROVFL + ID2
               Result = ID1
            End If
         End If
      Catch ex As System.Exception
         Me.mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
         Me.mErrMsg = ex.Message
         Throw New System.Exception("Solution Model:VolumeBasedDT()", ex)
      End Try
      ' Every branch assigns Result, so the result is at least 10.
      Dim DT As Double = Math.Max(Result, 10)
      Return DT
   End Function
#End Region
#Region " Solution Model Residuals and Tolerances "
   ' pre-multiplied by DT
   Friend Overridable Sub ComputeResidualTolerances(ByVal stream As Stream, ByVal DT As Double)
      stream.ZeroTolerances()
      Return
   End Sub
   Friend Overridable Sub ComputeResiduals(ByVal stream As Stream, ByVal DT As Double)
      stream.ZeroResiduals()
      Return
   End Sub

#End Region
#Region " Solution Model Locate and Condition Streams "
   Friend MustOverride Function LocateStream(ByVal timestep As Timestep, ByRef KLB As Integer, ByRef KRB As Integer, ByRef ForceFER As Boolean) As Boolean
   Friend Overridable Function LocateStreams(ByVal timestep As Timestep) As Boolean
      Dim Result As Boolean = True
      Try
         timestep.Streams.Clear()
         ' KLB and KRB are passed by reference across calls, so each LocateStream call continues
         ' from where the previous one stopped. The loop ends at the first False.
         Dim KLB As Integer = -1
         Dim KRB As Integer = -1
         Dim n As Integer = 0
         Dim ForceFER As Boolean = False
         Do While Result
            Result = LocateStream(timestep, KLB, KRB, ForceFER)
            If Result Then
               n += 1
               ' Stream numbers start at 1, in the order found.
               Dim stream As Stream = New Stream(timestep, n, KLB, KRB, Me)
               stream.ForceFER = ForceFER
               timestep.Streams.Add(stream)
            End If
         Loop
         ' an empty timestep can occur from upstream advance after ponding
         Result = (0 < timestep.Streams.Count)
      Catch ex As System.Exception
         Me.mErrCode = SrfrAPI.SrfrErrorCodes.OperationFailed
         Me.mErrMsg = ex.Message
         Throw New System.Exception("Solution Model:LocateStreams()", ex)
      End Try
      Return Result
   End Function
   Friend Overridable Sub ConditionStreams(ByVal timestep As Timestep)
      If timestep Is Nothing Then Return
      Dim mNumberOfStreams As Integer
      Dim streams As List(Of Stream) = timestep.Streams
      Dim stream As Stream
      mNumberOfStreams = streams.Count
      Dim kstr As Integer
      kstr = 0

      ' reset any Qin that is too small from geometry modifications 
      ' (after readvances/advances where Qin changes erratically) :
      If timestep.StreamsMerged Then
         ' find mis-matched Qin situations and correct them
         For Each stream In streams
            ' Only interior nodes with positive flow on both sides are changed. A negative flow
            ' there is replaced by the mean of its neighbours. Streams with fewer than 3 nodes are
            ' skipped.
            For i As Integer = 0 To stream.Nodes.Count - 3
               Dim leftNode As Node = stream.Nodes(i)
               Dim midNode As Node = stream.Nodes(i + 1)
               Dim rightNode As Node = stream.Nodes(i + 2)
               If (midNode.Q < 0) AndAlso ((0 < leftNode.Q) And (0 < rightNode.Q)) Then
                  midNode.Q = (leftNode.Q + rightNode.Q) / 2
               End If
            Next
         Next
      End If

      ' set LBFLG and RBFLG:
      For Each stream In streams
         ' Flags are set before streams are joined, so a joined stream takes its right neighbour's
         ' RBFLG and KRB as they stand here.
         SetBoundaryFlags(stream)
      Next

      ' combine readvancing, abutting upstream streams with streams to their right:
      If 1 < mNumberOfStreams Then
         For kstr = 0 To (mNumberOfStreams - 2)
            stream = streams(kstr)
            If (stream.RBFLG = SolutionModel.RBFLGS.Readvance) Then
               Dim rightStream As Stream = streams((kstr + 1))
               ' The right stream needs a second node, because its values are copied onto the
               ' shared first node.
               If 1 < rightStream.Nodes.Count Then
                  Dim rightFirstNode As Node = rightStream.Node0
                  Dim rightSecondNode As Node = timestep.NextNode(rightFirstNode)
                  ' A dry first node one cell past the readvance tip is reached in this timestep, so
                  ' the streams are joined over that cell too.
                  Dim gapCell As Cell = timestep.Cells(stream.KRB)
                  Dim overGap As Boolean = gapCell.R Is rightFirstNode AndAlso rightFirstNode.Y <= 0
                  If (stream.LastNode Is rightFirstNode) OrElse overGap Then
                     If overGap Then
                        gapCell.Stream = stream
                        stream.Cells.Add(gapCell)
                     End If
                     ' join the two adjacent readvancing streams
                     For Each item In rightStream.Nodes
                        If overGap OrElse item IsNot rightFirstNode Then stream.Nodes.Add(item)
                     Next
                     For Each item In rightStream.Cells
                        stream.Cells.Add(item)
                     Next
                     ' this node switches from the right stream to the left stream
                     rightFirstNode.Y = rightSecondNode.Y
                     rightFirstNode.Q = rightSecondNode.Q
                     ' copy right KRB and RBFLG to left
                     stream.KRB = rightStream.KRB
                     stream.RBFLG = rightStream.RBFLG
                     streams.RemoveAt((kstr + 1))
                     mNumberOfStreams = streams.Count
                     ' At most one pair is joined per call. Leaving the loop right after RemoveAt
                     ' keeps kstr within the shortened list.
                     Exit For
                  End If
               End If
            End If
         Next
      End If

      ' find advancing or readvancing streams:
      Dim priorityMovedToFirst As Boolean = False
      If 1 < mNumberOfStreams Then
         ' look for an open upstream profile readvancing :
         If Not priorityMovedToFirst Then
            stream = streams(0)
            ' An upstream stream that is re-advancing from the head keeps first place, and no
            ' reordering follows.
            If (0 = stream.Node0.X) AndAlso (stream.RBFLG = SolutionModel.RBFLGS.Readvance) Then
               priorityMovedToFirst = True
            End If
         End If
         ' look for an advancing or readvancing stream starting from right :
         If Not priorityMovedToFirst Then
            ' The search runs from the right, so the rightmost advancing or re-advancing stream is
            ' moved to the front.
            For kstr = (mNumberOfStreams - 1) To 0 Step -1
               stream = streams(kstr)
               If (stream.RBFLG = SolutionModel.RBFLGS.Advance) Or (stream.RBFLG = SolutionModel.RBFLGS.Readvance) Then
                  ' [index] -> remove stream from list and insert it at position 0
                  streams.Remove(stream)
                  streams.Insert(0, stream)
                  priorityMovedToFirst = True
                  Exit For
               End If
            Next
         End If
         ' with two streams and no priority found, put the stream with the smallest volume first
         If (Not priorityMovedToFirst) AndAlso (2 = mNumberOfStreams) Then
            Dim maxVY As Double = Double.MaxValue
            Dim i As Integer = -1
            For kstr = 0 To (mNumberOfStreams - 1)
               stream = streams(kstr)
               Dim streamVY As Double = stream.VY
               ' The strict comparison means that, on equal volumes, the first stream stays in
               ' front. With three or more streams and no priority found, the order is left
               ' unchanged.
               If (maxVY > streamVY) Then
                  maxVY = streamVY
                  i = kstr
               End If
            Next
            stream = streams(i)
            streams.Remove(stream)
            streams.Insert(0, stream)
            priorityMovedToFirst = True
         End If
      End If

   End Sub
#End Region
#Region " Solution Model Status, TimestepLimitReachedEvent, TimeLimitReachedEvent "
   Public Event SrfrStatus(ByVal timestep As Timestep)
   Friend Overridable Sub UpdateSrfrStatus(ByVal timestep As Timestep)
      Try
         ' Exceptions from any handler are discarded, so status reporting cannot stop the run.
         RaiseEvent SrfrStatus(timestep)
      Catch ex As Exception
         ' do nothing, allows for unhandled event
      End Try
   End Sub
   Public Event TimestepLimitReached(ByVal Limit As Integer, ByRef NewLimit As Integer)
   Protected mTimestepLimitEventsEnabled As Boolean = False
   Public Property TimestepLimitEventsEnabled() As Boolean
      Get
         Return mTimestepLimitEventsEnabled
      End Get
      Set(ByVal Value As Boolean)
         mTimestepLimitEventsEnabled = Value
      End Set
   End Property
   Friend Overridable Sub ThrowTimestepLimitReachedEvent(ByVal Limit As Integer, ByRef NewLimit As Integer)
      Try
         ' assume NewLimit = Limit
         NewLimit = Limit
         If (mTimestepLimitEventsEnabled) Then
            RaiseEvent TimestepLimitReached(Limit, NewLimit)
         End If
      Catch ex As Exception
         ' do nothing, allows for unhandled event
         NewLimit = Limit
      End Try
      Return
   End Sub
   Public Event TimeLimitReached(ByVal Limit As Double, ByRef NewLimit As Double)
   Protected mTimeLimitEventsEnabled As Boolean = False
   Public Property TimeLimitEventsEnabled() As Boolean
      Get
         Return mTimeLimitEventsEnabled
      End Get
      Set(ByVal Value As Boolean)
         mTimeLimitEventsEnabled = Value
      End Set
   End Property
   Friend Overridable Sub ThrowTimeLimitReachedEvent(ByVal Limit As Double, ByRef NewLimit As Double)
      Try
         ' assume NewLimit = Limit
         NewLimit = Limit
         If (mTimeLimitEventsEnabled) Then
            RaiseEvent TimeLimitReached(Limit, NewLimit)
         End If
      Catch ex As Exception
         ' do nothing, allows for unhandled event
         NewLimit = Limit
      End Try
      Return
   End Sub
#End Region
#Region "Equation Solver Interface"
   Friend MustOverride Sub EQSWP(ByVal stream As Stream)
   Friend Overridable Sub EQSWPin(ByVal stream As Stream)
      ' Coefficients: derivs of continuity residual (RC) wrt inputs
      A_ES = stream.DRCDYL
      B_ES = stream.DRCDQL
      C_ES = stream.DRCDYR
      D_ES = stream.DRCDQR
      EP_ES = stream.DRCDPS
      ' Continuity Residual
      G_ES = stream.RC
      ' Coefficients: derivs of momentum residual (RM) wrt inputs
      P_ES = stream.DRMDYL
      Q_ES = stream.DRMDQL
      R_ES = stream.DRMDYR
      S_ES = stream.DRMDQR
      UP_ES = stream.DRMDPS
      ' Momentum Residual
      T_ES = stream.RM
      ' Unknowns: change in stage (L to R) (DY) and change in discharge (L to R) (DQ)
      XI = stream.DY
      ETA = stream.DQ
      ' Unknown: change in Psi (the "Back Wtd Factor on Infil")
      PSI = stream.PSI
      KLB_EQSWP = 0
      ' This is the index of the stream's last node. EQSWPout reads E_ES, F_ES and H_ES at this
      ' index, so it must stay within the bounds set by the ReDim below.
      KRB_EQSWP = (stream.Nodes.Count - 1)
      Dim nn As Integer
      nn = A_ES.Length + 1
      ' nn is one more than the coefficient count, and ReDim takes an upper bound, so each work
      ' array holds A_ES.Length + 2 entries. For example, 10 coefficients give nn = 11 and indices
      ' 0 to 11. Every call reallocates these arrays, so nothing from an earlier stream carries
      ' over.
      ReDim G1(nn), G2(nn), G3(nn), G4(nn), G5(nn), G6(nn), G7(nn), G8(nn)
      ReDim E_ES(nn), F_ES(nn), H_ES(nn), L_ES(nn), M_ES(nn)
      ReDim U_ES(nn), V_ES(nn), W_ES(nn), Z_ES(nn)
      ReDim DNM(nn), DEN(nn)
      Return
   End Sub
   Friend Overridable Sub EQSWPout(ByVal stream As Stream)
      ' Unknown
      stream.PSI = PSI
      ' Boundary flow derivatives
      stream.E_ES = E_ES(KRB_EQSWP)
      stream.F_ES = F_ES(KRB_EQSWP)
      stream.H_ES = H_ES(KRB_EQSWP)
      Return
   End Sub
#End Region

End Class
