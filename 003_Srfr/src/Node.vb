''' <summary>
''' Node holds the state of one station at distance X on a Plat at one Timestep. That state covers
''' time T, accumulated wet time Tau, advance time Tadv, depth Y and discharge Q, together with
''' cross-section, surface-flow, roughness and infiltration values. Each node normally links to the
''' same station in the previous timestep (mEarlierNode). A new node first copies that node's state
''' through LoadFromEarlier, and CHNLGZ then recomputes its geometry from the Plat and its
''' infiltration increments relative to the earlier node. The Infiltrate methods and ZeroFlowY move
''' surface area into infiltrated area, and SaveRW/RevertRW snapshot and restore four core values
''' around trial steps.
''' </summary>
Public NotInheritable Class Node
    Public Const sNode As String = "Node"

#Region "Basic Node State, Parameters, and Methods"
    '===============================================================================================================
    '===============================================================================================================
    '===============================================================================================================
    Private mSolutionModel As SolutionModel
    Private mTimestep As Timestep
    Private mPlat As Plat
    ''' <summary>
    ''' Same station in the previous timestep. It is Nothing for nodes built by the X constructor or
    ''' after MakeTipNode. Tau growth, the DZ/DAZ increments and the readvance checks are all
    ''' measured against it.
    ''' </summary>
    Private mEarlierNode As Node = Nothing
    '===============================================================================================================
    Private WP1, WP2, ZDWP, dWPdYV As Double
    ''' <summary>
    ''' Once CHNLGZ sets this, nothing in this class clears it, and LoadFromEarlier carries it
    ''' forward, so later nodes at the station stay on the readvance branch.
    ''' </summary>
    Private mInReadvance As Boolean
    Friend mInAdvRecCurve As Boolean = False
    '===============================================================================================================
    Public Function SOLMOD() As SolutionModel
        Return mSolutionModel
    End Function
    Friend Function Timestep() As Timestep
        Return mTimestep
    End Function
    Friend Function Plat() As Plat
        Return mPlat
    End Function
    Friend Function EarlierNode() As Node
        Return mEarlierNode
    End Function
    Private mX As Double
    Public Property X() As Double
        Get
            Return mX
        End Get
        Friend Set(ByVal Value As Double)
            mX = Value
        End Set
    End Property
    Private mT As Double
    Public Property T() As Double
        Get
            Return mT
        End Get
        Friend Set(ByVal Value As Double)
            ' Nonpositive times clamp both T and Tau to zero.
            If (Value <= 0) Then
                mT = 0
                mTau = 0
            ElseIf (Value < System.Double.MaxValue) Then
                mT = Value
                mTau = 0
                If (mEarlierNode IsNot Nothing) Then
                    Dim dt As Double
                    dt = mT - mEarlierNode.Timestep().T
                    If (0 < mEarlierNode.Y) Then
                        If (0 < dt And 0 < mFlowY) Then
                            mTau = mEarlierNode.mTau + dt
                        Else
                            mTau = mEarlierNode.mTau
                        End If
                    Else
                        ' At X = 0 the node can gain wet time even when its earlier node was dry;
                        ' at any other X a dry predecessor freezes Tau.
                        If (0 = mX) Then
                            If (0 < dt And 0 < mFlowY) Then
                                mTau = mEarlierNode.mTau + dt
                            Else
                                mTau = mEarlierNode.mTau
                            End If
                        Else
                            mTau = mEarlierNode.mTau
                        End If
                    End If
                Else
                    ' A node with no predecessor records its time as the advance time Tadv, while
                    ' Tau stays 0.
                    mTadv = mT
                End If
            Else
                ' Double.MaxValue or larger steps ten units past the earlier node. Example:
                ' earlier T 900 and Tau 300 give T 910 and Tau 310.
                If (mEarlierNode IsNot Nothing) Then
                    mT = mEarlierNode.mT + 10
                    mTau = mEarlierNode.mTau + 10
                Else
                    mT = 0
                    mTau = 0
                End If
            End If
        End Set
    End Property
    Private mTadv As Double
    Public Property Tadv() As Double
        Get
            Return mTadv
        End Get
        Friend Set(ByVal Value As Double)
            mTadv = Value
        End Set
    End Property
    Private mFlowY As Double
    Public Property Y() As Double
        Get
            Return mFlowY
        End Get
        Friend Set(ByVal Value As Double)
            mFlowY = Value
            ' Reassigning T through its own setter recomputes Tau, because Tau's growth depends on
            ' whether the new depth is positive.
            T = mT  'Hmmm.  Use Set(mTau)?
        End Set
    End Property
    Public Function DY() As Double
        Dim deltaY As Double
        ' With no predecessor, the whole depth counts as the change.
        If (mEarlierNode IsNot Nothing) Then
            deltaY = mFlowY - mEarlierNode.mFlowY   'Return dY = negative when infiltrating.
        Else
            deltaY = mFlowY
        End If
        Return deltaY
    End Function
    Private mQ As Double
    Public Property Q() As Double
        Get
            Return mQ
        End Get
        Friend Set(ByVal Value As Double)
            mQ = Value
        End Set
    End Property
    Private mTau As Double
    Private mSavedT As Double, mSavedTau As Double, mSavedY As Double, mSavedQ As Double
    ''' <summary>
    ''' Tau changes only through the T setter, LoadFromEarlier and RevertRW, and temporarily inside
    ''' the readvance branch of CHNLGZ.
    ''' </summary>
    Public ReadOnly Property Tau() As Double
        Get
            Return mTau
        End Get
    End Property
#End Region

#Region "Infiltration Properties"
    '===============================================================================================================
    '===============================================================================================================
    '===============================================================================================================
    Private mC As Double
    Public ReadOnly Property C() As Double
        Get
            Return mC
        End Get
    End Property
    Private mZ As Double
    Public ReadOnly Property Z() As Double
        Get
            Return mZ
        End Get
    End Property
    Private mdZdT As Double
    Public ReadOnly Property dZdT() As Double
        Get
            Return mdZdT
        End Get
    End Property
    Private mDZ As Double
    Public ReadOnly Property DZ() As Double
        Get
            Return mDZ
        End Get
    End Property
    Private mDlimit As Double
    Public ReadOnly Property DLimit() As Double
        Get
            Return mDlimit
        End Get
    End Property
    Private mAZ, mAZ0, mdAZdT, mdAZdY, mDAZ As Double
    Public ReadOnly Property AZ() As Double
        Get
            Return mAZ
        End Get
    End Property
    Public Function AZ0() As Double
        Return mAZ0
    End Function
    Public ReadOnly Property dAZdT() As Double
        Get
            Return mdAZdT
        End Get
    End Property
    Public ReadOnly Property dAZdY() As Double
        Get
            Return mdAZdY
        End Get
    End Property
    Public ReadOnly Property DAZ() As Double
        Get
            Return mDAZ
        End Get
    End Property
    Private mZwp As Double
    Public ReadOnly Property Zwp() As Double
        Get
            Return mZwp
        End Get
    End Property
#End Region

#Region "Flow Properties"
    '===============================================================================================================
    '===============================================================================================================
    '===============================================================================================================
    Public ReadOnly Property H() As Double
        Get
            ' Z0 plus the current depth.
            Return mZ0 + mFlowY
        End Get
    End Property
    Private mB, mdBdY, mAY, mdAYdY, mV As Double
    Public ReadOnly Property B() As Double
        Get
            Return mB
        End Get
    End Property
    Public ReadOnly Property dBdY() As Double
        Get
            Return mdBdY
        End Get
    End Property
    Public ReadOnly Property AY() As Double
        Get
            Return mAY
        End Get
    End Property
    Public ReadOnly Property dAYdY() As Double
        Get
            Return mdAYdY
        End Get
    End Property
    Public Property V() As Double
        Get
            Return mV
        End Get
        Friend Set(ByVal Value As Double)
            mV = Value
        End Set
    End Property
    Private mWP, mdWPdY As Double
    Public ReadOnly Property WP() As Double
        Get
            Return mWP
        End Get
    End Property
    Public ReadOnly Property dWPdY() As Double
        Get
            Return mdWPdY
        End Get
    End Property
    Private mRH, mPF As Double
    Public ReadOnly Property RH() As Double
        Get
            Return mRH
        End Get
    End Property
    Public ReadOnly Property PF() As Double
        Get
            Return mPF
        End Get
    End Property
    Public ReadOnly Property KWQ() As Double
        Get
            ' Recomputed on each read from the CNV and S0 that CHNLGZ last stored; a negative S0
            ' makes Math.Sqrt return NaN.
            Dim kwqValue As Double = CNV * Math.Sqrt(S0)
            Return kwqValue
        End Get
    End Property
    Public ReadOnly Property Overflow() As Boolean
        Get
            ' True when the depth exceeds Depth(), which is Z0SS minus Z0.
            Return ((mFlowY > Depth()))
        End Get
    End Property
#End Region

#Region "Constructor, Copy, and Load Functions"
    '===============================================================================================================
    '===============================================================================================================
    '===============================================================================================================
    Public Function NodeNumber() As Integer
        ' Position and ID both come from the owning Timestep, so they depend on the node being in
        ' that timestep's collection.
        Dim number As Integer = mTimestep.NodeNumber(Me)
        Return number
    End Function
    Public Function NodeID() As String
        Dim id As String
        ' Example: timestep ID "A" and node ID "B" give "A; B".
        id = mTimestep.TimestepID + "; " + mTimestep.NodeID(Me)
        Return id
    End Function
#End Region

#Region "Cross Section and Roughness Properties"
    '===============================================================================================================
    '===============================================================================================================
    '===============================================================================================================
    Private mAtDisturbance As Boolean
    Friend ReadOnly Property AtDisturbance() As Boolean
        Get
            Return mAtDisturbance
        End Get
    End Property
    ''' <summary>
    ''' All three are written by Plat.CrossSectionProperties during CHNLGZ.
    ''' </summary>
    Private mS0, mZ0, mZ0SS As Double
    Public ReadOnly Property S0() As Double
        Get
            Return mS0
        End Get
    End Property
    Public ReadOnly Property Z0() As Double
        Get
            Return mZ0
        End Get
    End Property
    Public ReadOnly Property Z0SS() As Double
        Get
            Return mZ0SS
        End Get
    End Property
    Public Function Depth() As Double
        Return mZ0SS - mZ0
    End Function
    Private mCD, mdCDdY, mCNV, mdCNVdY As Double
    Public ReadOnly Property CD() As Double
        Get
            Return mCD
        End Get
    End Property
    Public ReadOnly Property dCDdY() As Double
        Get
            Return mdCDdY
        End Get
    End Property
    Public ReadOnly Property CNV() As Double
        Get
            Return mCNV
        End Get
    End Property
    Public ReadOnly Property dCNVdY() As Double
        Get
            Return mdCNVdY
        End Get
    End Property
#End Region

#Region "Constructors, Copy, and Load"
    '===============================================================================================================
    '===============================================================================================================
    '===============================================================================================================
    Friend Sub New(ByVal timestep As Timestep, ByVal plat As Plat, ByVal X As Double)
        ' Creates a node with no predecessor, with T, Tau, Tadv, Q and Y at zero. Geometry stays
        ' unset until CHNLGZ runs.
        mTimestep = timestep
        mSolutionModel = mTimestep.SOLMOD
        mPlat = plat
        mX = X
        mT = 0 : mTau = 0 : mTadv = 0
        mQ = 0
        mFlowY = 0
        mPlat.Dists.Contains(mX)
    End Sub
    ''' <summary>
    ''' The new node starts as a copy of earlierNode's state and treats that node as its
    ''' predecessor.
    ''' </summary>
    Friend Sub New(ByVal timestep As Timestep, ByVal earlierNode As Node)
        mTimestep = timestep
        mSolutionModel = mTimestep.SOLMOD
        mEarlierNode = earlierNode
        LoadFromEarlier()
    End Sub
    Friend Function Copy() As Node
        ' Building from Me copies this node's state. The link is then reset to this node's own
        ' predecessor, so the copy sits beside this node rather than after it.
        Dim nodeCopy As New Node(Me.Timestep, Me)
        nodeCopy.mEarlierNode = mEarlierNode
        Return nodeCopy
    End Function
    Friend Sub LoadFromEarlier()
        ' DZ, DAZ, dAZdY, AZ0, V and DLimit are not copied here and are set when CHNLGZ runs.
        ' Without a predecessor, nothing changes.
        If (mEarlierNode IsNot Nothing) Then
            With mEarlierNode
                mPlat = .mPlat
                mX = .mX
                mT = .mT
                mTau = .mTau
                mTadv = .mTadv
                mQ = .mQ
                mFlowY = .mFlowY
                mAY = .mAY
                mdAYdY = .mdAYdY
                mB = .mB
                mdBdY = .mdBdY
                mWP = .mWP
                mdWPdY = .mdWPdY
                mS0 = .mS0
                mZ0 = .mZ0
                mZ0SS = .mZ0SS
                mC = .mC
                mZ = .mZ
                mZwp = .mZwp
                mdZdT = .mdZdT
                mAZ = .mAZ
                mdAZdT = .mdAZdT
                mRH = .mRH
                mPF = .mPF
                mCD = .mCD
                mdCDdY = .mdCDdY
                mCNV = .mCNV
                mdCNVdY = .mdCNVdY
                mAtDisturbance = .mAtDisturbance
                mInReadvance = .mInReadvance
            End With
        End If
    End Sub
    ''' <summary>
    ''' Only T, Tau, Y and Q are saved.
    ''' </summary>
    Friend Sub SaveRW()
        mSavedT = mT
        mSavedTau = mTau
        mSavedY = mFlowY
        mSavedQ = mQ
    End Sub
    ''' <summary>
    ''' Restores the four saved values directly, without running the T setter or CHNLGZ, so the
    ''' derived geometry stays stale until CHNLGZ is called.
    ''' </summary>
    Friend Sub RevertRW()
        mT = mSavedT
        mTau = mSavedTau
        mFlowY = mSavedY
        mQ = mSavedQ
    End Sub
#End Region

#Region "Flow, Infiltration, and Stream Geometry Computations"
    '===============================================================================================================
    '===============================================================================================================
    '===============================================================================================================
    Friend Function TimeToDepleteY() As Double
        ' This default is returned when there is no predecessor. With a predecessor, the start
        ' becomes its T, which is returned unchanged for a dry node or when no second earlier node
        ' exists.
        Dim time As Double = mTimestep.EarlierTimestep().T
        'Depleting a node occurs when two earlier nodes recede that far upstream.
        'Before then, the first earlier node is fully depleted before the second earlier node begins to recede upstream.
        'In this interval, the depletion rate can be assumed to be that of the second earlier node.
        '(If both nodes deplete at the same time, they recede upstream at the same rate.
        'If the first node depletes first, the second node must be farther downstream
        'and have a shallower slope of its own, since advance curves are concave-down.
        'This flatter slope describes the depletion during this interval.)
        If (mEarlierNode IsNot Nothing) Then
            time = mEarlierNode.T
            If (0 < mFlowY) Then
                Dim Ym1 As Double = mEarlierNode.Y
                Dim tau_m1 As Double = mEarlierNode.Tau
                Dim nodem2 As Node = mEarlierNode.EarlierNode
                If (nodem2 IsNot Nothing) Then
                    Dim nodem3 As Node = nodem2.EarlierNode
                    If (nodem3 IsNot Nothing) Then
                        Dim Ym3 As Double = nodem3.Y
                        Dim tau_m3 As Double = nodem3.Tau
                        ' The depletion rate is the depth drop over the Tau gap. Example: Ym3
                        ' 0.04, Ym1 0.02, tau_m1 600, tau_m3 400 give a rate of 0.0001. A depth of
                        ' 0.01 then adds 100 time units.
                        Dim dYdt As Double = (Ym3 - Ym1) / (tau_m1 - tau_m3)
                        If (0 < dYdt) Then
                            Dim toa As Double = mFlowY / dYdt
                            time = time + toa
                        Else
                            ' A rate that is not positive cannot deplete the node, so a fixed step
                            ' of 10 is added instead.
                            time = time + 10
                        End If
                    Else
                        ' With only two earlier nodes, the second earlier node's depth and Tau set
                        ' the rate, using the same formula.
                        Dim Ym2 As Double = nodem2.Y
                        Dim tau_m2 As Double = nodem2.Tau
                        Dim dYdt As Double = (Ym2 - Ym1) / (tau_m1 - tau_m2)
                        If (0 < dYdt) Then
                            Dim toa As Double = mFlowY / dYdt
                            time = time + toa
                        Else
                            time = time + 10
                        End If
                    End If
                End If
            End If
        End If
        TimeToDepleteY = time
    End Function
    Friend Sub InfiltrateY(ByVal T As Double)
        ' Dry nodes are skipped entirely.
        If (0 < mFlowY) Then
            ' Passing Double.MaxValue keeps the current T and only infiltrates the remaining
            ' water.
            If (T < System.Double.MaxValue) Then
                Me.T = T
            End If
            InfiltrateToT(Me.T)
            ' After infiltrating to T, InfiltrateAY infiltrates the rest of the surface water.
            InfiltrateAY()
        End If
    End Sub
    Friend Sub InfiltrateAY()   'This could be called InfiltrateAYatCurrentT()
        ' Refreshes AY and WP2 at the current T before they are moved into infiltration.
        CHNLGZ()
        ' Skipped for a node that has never gained wet time or has no positive WP2.
        If (0 < mTau) Then
            If (0 < WP2) Then
                ' All surface area becomes one infiltration increment, and ZeroFlowY then clears
                ' the flow. Example: AY 0.002 over WP2 0.4 gives DZ 0.005, and dZdT, dAZdT and
                ' dAZdY are zeroed.
                mDAZ = mAY
                ZeroFlowY()
                mDZ = mDAZ / WP2
                mZ = mZ + mDZ
                mdZdT = 0
                mAZ = mAZ + mDAZ
                mdAZdT = 0
                mdAZdY = 0
                EnforceLimitingDepth(WP2)
                ' Zwp spreads AZ over the plat width.
                mZwp = mAZ / mPlat.Width
            End If
        End If
    End Sub
    Friend Sub ZeroFlowY()
        ' Clears the depth directly instead of through the Y setter, so T and Tau are not
        ' recomputed and V keeps its last value.
        mFlowY = 0
        mB = 0 : mdBdY = 0 : mAY = 0 : mdAYdY = 0 : mWP = 0 : mdWPdY = 0 : mRH = 0 : mPF = 0
        mQ = 0
    End Sub
    Friend Sub InfiltrateToT(ByVal T As Double)
        If (0 < mFlowY) Then
            ' Moves only forward in time; an earlier target leaves the node unchanged.
            If (Me.T <= T) Then
                Dim t1, ay1, az1 As Double
                t1 = mT
                ay1 = mAY
                az1 = mAZ
                ' Setting T advances Tau, so the next CHNLGZ yields the AZ reached at the new
                ' time. azGain is the infiltration gained over the interval.
                Me.T = T
                CHNLGZ()
                Dim azGain As Double = mAZ - az1
                If (0 < azGain) Then
                    ' The gain is taken out of the surface area, and Plat.Y turns the remaining
                    ' area back into a depth. Example: AY 0.003 and gain 0.001 give the depth for
                    ' area 0.002.
                    If (azGain <= mAY) Then
                        mFlowY = mPlat.Y(mAY - azGain, mX, mT)
                    Else
                        ' A gain larger than the water on hand dries the node, and the Y setter
                        ' also reruns the T logic.
                        mQ = 0
                        Y = 0
                    End If
                    ' A second CHNLGZ makes the geometry and infiltration consistent with the new
                    ' depth. When the gain is not positive, the depth is left as it was.
                    CHNLGZ()
                End If
            End If
        End If
    End Sub
    Friend Sub EnforceLimitingDepth(ByVal WP2 As Double)
        ' A DLimit of zero or less means no cap.
        If (0 < mDlimit) Then
            ' The cap is an area: DLimit times width. Example: DLimit 0.5 on width 0.76 caps AZ at
            ' 0.38. Z is then rederived as AZ/WP2.
            Dim az2 As Double = mDlimit * mPlat.Width
            If (mAZ > az2) Then
                mAZ = az2
                ' When the cap applies, the increments are rebuilt from the earlier node, or from
                ' zero when there is none.
                If (mEarlierNode IsNot Nothing) Then
                    mDAZ = mAZ - mEarlierNode.AZ
                Else
                    mDAZ = mAZ
                End If
                mdAZdT = 0
                mdAZdY = 0
                mZ = mAZ / WP2
                If (mEarlierNode IsNot Nothing) Then
                    mDZ = mZ - mEarlierNode.mZ
                Else
                    mDZ = mZ
                End If
            End If
        End If
    End Sub
    Friend Sub MakeTipNode()
        ' Dropping the link makes this node behave as the first node: the T setter records Tadv,
        ' Tau stays 0, and CHNLGZ uses its no-predecessor branches.
        mEarlierNode = Nothing
    End Sub
    ''' <summary>
    ''' Recomputes everything derived for the current X, T and Y in a fixed order: bounding rows,
    ''' cross-section, surface-flow geometry, roughness, velocity, then infiltration and the depth
    ''' cap. Roughness reads B, AY, WP and dWPdY, so it must follow SurfaceFlowProperties.
    ''' </summary>
    Public Sub CHNLGZ()
        Dim sRow, nRow As DataRow
        sRow = Nothing : nRow = Nothing

        ' The rows that bracket X in the location table in force at time T; every Plat lookup
        ' below uses the same pair.
        Dim locVariation As VaryByLoc = mPlat.VaryByLocAtTime(mT)
        locVariation.BoundingRows(mX, sRow, nRow)

        'Cross Section Properties
        mPlat.CrossSectionProperties(mX, sRow, nRow, mS0, mZ0, mZ0SS)

        'Flow Cross Section Properties
        Dim FlowY As Double = mFlowY
        Dim FurrowSpacing As Double = mPlat.FurrowSpacing
        mPlat.SurfaceFlowProperties(FlowY, FurrowSpacing, mX, sRow, nRow, mB, mdBdY, mAY, mdAYdY, mWP, mdWPdY, mRH, mPF)
        mPlat.RoughnessProperties(mB, mAY, mWP, mdWPdY, mX, sRow, nRow, mCD, mdCDdY, mCNV, mdCNVdY)
        ' V is Q per unit of flow area, and zero with no area.
        If (0 < mAY) Then
            mV = mQ / mAY
        Else
            mV = 0
        End If
        ' Boundary overrides copy a neighbor's V, so that neighbor's V should already be current.
        ' At the upstream end under DrainbackAfterCutoff with negative Q, V is taken from
        ' Nodes(1). At or beyond Length under OpenEnd with positive Q, V is taken from
        ' NextToLastNode.
        If (mX <= 0) Then
            If (mPlat.UpstreamBoundary = CrossSection.UpstreamConditions.DrainbackAfterCutoff) Then
                If (mQ < 0) Then
                    mV = mTimestep.Nodes(1).V
                End If
            End If
        ElseIf (mPlat.Length <= mX) Then
            If (mPlat.DownstreamBoundary = CrossSection.DownstreamConditions.OpenEnd) Then
                If (0 < mQ) Then
                    mV = mTimestep.NextToLastNode().V
                End If
            End If
        End If

        ' When dry, infiltration never falls below the predecessor's. A lower Z takes both Z and
        ' AZ from the predecessor, C and AZ0 carry over, and all increments are zero. With no
        ' predecessor, everything is zero.
        If (FlowY <= 0) Then    'Dry, Rocky, or Unirrigated
            If (mEarlierNode IsNot Nothing) Then
                If (mZ < mEarlierNode.mZ) Then
                    mZ = mEarlierNode.mZ
                    mAZ = mEarlierNode.mAZ
                End If
                mC = mEarlierNode.mC
                mAZ0 = mEarlierNode.mAZ0
            Else
                mZ = 0
                mAZ = 0
                mAZ0 = 0
            End If
            mDZ = 0
            mdZdT = 0
            mDAZ = 0
            mdAZdT = 0
            mdAZdY = 0
        Else
            ' Readvance means Tau lags the time since advance by more than 1e-6. Example: Tadv
            ' 300, T 1200 and Tau 800 give 800 < 900, so the node re-wetted after being dry.
            If (mInReadvance Or (mTau < mT - mTadv - 0.000001)) Then
                mInReadvance = True
                ' If the predecessor was dry, infiltration is frozen at its values with zero
                ' increments.
                If (mEarlierNode.Y <= 0) Then
                    mZ = mEarlierNode.mZ
                    mAZ = mEarlierNode.mAZ
                    mC = mEarlierNode.mC
                    mAZ0 = mEarlierNode.mAZ0
                    mDZ = 0
                    mdZdT = 0
                    mDAZ = 0
                    mdAZdT = 0
                    mdAZdY = 0
                Else
                    'Z(X,Y,t) = Zi + b*(t-Ti), where Zi, t, and Y are constant by definition in readvance.
                    'This describes the recession curve for the flowing stations
                    ' regardless of when they opened.
                    Dim infiltrationAdded As Boolean = False
                    ' The IzunoPodmore option applies a constant rate b, interpolated at X, over
                    ' the time since the predecessor. Example: b 1e-6 for dt 60 gives DZ 6e-5. A
                    ' missing column, a rate that is not positive or any exception falls back to
                    ' the curve below.
                    If (mPlat.mInfiltration.ReadvanceInfiltrationMethod = Infiltration.ReadvanceInfiltrationMethods.IzunoPodmore) Then
                        Try
                            'Datatable may be empty.
                            If (mPlat.Tables(0).Columns.Contains("b (m/s)")) Then
                                Dim bRate As Double = VaryByLoc.Interpolate(X, _
                                                                            "b (m/s)", _
                                                                            mPlat.mInfiltration.DistInterpolationMethod, _
                                                                            sRow, nRow)
                                Dim dt As Double = T - mEarlierNode.T
                                If (0 < bRate) Then
                                    mdZdT = bRate
                                    mDZ = mdZdT * dt
                                    mZ = mEarlierNode.mZ + mDZ
                                    infiltrationAdded = True
                                End If
                            End If
                        Catch ex As Exception
                            infiltrationAdded = False
                        End Try
                    End If
                    If (Not infiltrationAdded) Then
                        ' The infiltration curve is evaluated at both T and the predecessor's T,
                        ' measured from Tadv, and their difference is DZ. Example: Tadv 300, T
                        ' 1260 and predecessor T 1200 evaluate at 960 and 900.
                        Dim savedTau As Double = mTau   'Temporarily recalculate infiltration at this T but mTadv.
                        mTau = mT - mTadv
                        Dim zNow, dZdtNow As Double
                        mPlat.InfiltrationProperties(Me, sRow, nRow, mC, zNow, dZdtNow, mDlimit)
                        mTau = mEarlierNode.T - mTadv
                        Dim zPrev, dZdtPrev As Double
                        mPlat.InfiltrationProperties(Me, sRow, nRow, mC, zPrev, dZdtPrev, mDlimit)
                        mDZ = zNow - zPrev
                        mdZdT = dZdtNow
                        mZ = mEarlierNode.mZ + mDZ
                        mTau = savedTau      'Restore mTau.
                    End If

                    mSolutionModel.WettedPerimeterParameters(Me, WP1, WP2, ZDWP, dWPdYV)
                    Dim theta As Double = mSolutionModel.Theta
                    Dim thetac As Double = 1 - theta
                    ' zbar blends WP1 and WP2 by Theta. Example: Theta 0.6, WP1 0.4, WP2 0.5 give
                    ' 0.46, so DZ 0.001 adds 0.00046 of area plus ZDWP times DWP.
                    Dim zbar As Double = (thetac * WP1 + theta * WP2)
                    Dim DWP As Double = WP2 - WP1
                    If (DWP <= 0) Then ZDWP = 0 'Attempt to prevent drastic solution errors from almost horizontal soils.
                    Dim dGroovedZ As Double = ZDWP * DWP
                    mDAZ = mDZ * zbar + dGroovedZ
                    mAZ = mEarlierNode.mAZ + mDAZ
                    mdAZdT = mdZdT * zbar
                    mdAZdY = dWPdYV * (theta * mDZ + ZDWP)
                    mAZ0 = mEarlierNode.mAZ0
                End If
            Else
                ' The normal branch evaluates C, Z, dZdT and DLimit from the Plat at the current
                ' Tau.
                mPlat.InfiltrationProperties(Me, sRow, nRow, mC, mZ, mdZdT, mDlimit)
                mSolutionModel.WettedPerimeterParameters(Me, WP1, WP2, ZDWP, dWPdYV)
                ' On the first wetting, or with no predecessor, the whole Z is one increment over
                ' WP2. Example: Z 0.002 and WP2 0.5 give AZ 0.001, and AZ0 records it.
                If ((mTau <= 0) Or mEarlierNode Is Nothing) Then    'Dry, Unirrigated, or Rocky
                    dWPdYV = mdWPdY
                    mDZ = mZ
                    mDAZ = mDZ * WP2
                    mAZ = mDAZ
                    mdAZdT = 0
                    mdAZdY = dWPdYV * mDZ
                    mAZ0 = mAZ  'We assume complete predecessor infiltration.
                Else
                    ' Otherwise the increment from the predecessor's Z is converted to area with
                    ' the same Theta blend used in readvance.
                    mDZ = mZ - mEarlierNode.mZ
                    Dim theta As Double = mSolutionModel.Theta
                    Dim thetac As Double = 1 - theta
                    Dim zbar As Double = (thetac * WP1 + theta * WP2)
                    Dim DWP As Double = WP2 - WP1
                    If (DWP <= 0) Then ZDWP = 0 'Attempt to prevent drastic solution errors from almost horizontal soils.
                    Dim dGroovedZ As Double = ZDWP * DWP
                    mDAZ = mDZ * zbar + dGroovedZ
                    mAZ = mEarlierNode.mAZ + mDAZ
                    mdAZdT = mdZdT * zbar
                    mdAZdY = dWPdYV * (theta * mDZ + ZDWP)
                    mAZ0 = mEarlierNode.mAZ0
                End If
            End If
        End If
        ' The cap and Zwp are applied on every path, including dry nodes.
        EnforceLimitingDepth(WP2)
        mZwp = mAZ / mPlat.Width
    End Sub
#End Region

#Region "Draw, Highlight, IsNear, and Tooltipt"
    '===============================================================================================================
    '===============================================================================================================
    '===============================================================================================================
    Friend Sub Draw(ByVal pen As Pen, ByVal view As Viewport)
        ' Nodes are plotted in world coordinates with X across and T up.
        Dim ptF As New PointF(X, T)
        view.DrawPoint(pen, 2, ptF)
    End Sub
    Friend Sub Highlight(ByVal brush As Brush, ByVal view As Viewport)
        Dim ptF As New PointF(X, T)
        view.FillPoint(brush, 5, ptF)
    End Sub
    Friend Function IsNear(ByVal ptF As PointF, ByVal view As Viewport) As Boolean
        Dim near As Boolean = False
        Dim ptF1 As New PointF(X, T)
        Dim pt1 As Point = view.WorldToBitmap(ptF)
        Dim pt2 As Point = view.WorldToBitmap(ptF1)
        ' Near means within 9 pixels either way on both axes, after both points are converted to
        ' bitmap coordinates.
        If ((pt2.X - 9 <= pt1.X) And (pt1.X <= pt2.X + 9) And (pt2.Y - 9 <= pt1.Y) And (pt1.Y <= pt2.Y + 9)) Then
            near = True
        End If
        IsNear = near
    End Function
    Friend Function Tooltip() As String
        Dim tip As String
        ' Two lines, distance then time, with a line-feed between them.
        tip = "X: " + Utilities.DistString(X, 0)
        tip += ControlChars.Lf
        tip += "T: " + Utilities.HHMMSS(T, 0)
        Tooltip = tip
    End Function
#End Region

End Class
