' Holds one time level of a surface-flow simulation. That level is a list of Nodes along distance,
' the Cells between neighbouring nodes, and the Streams the SolutionModel locates among them, each
' with its own Node0, LastNode and cell list. Each Timestep after the first is built from the one
' before it: nodes and cells are copied, solver state carries forward, and the Irrigation, Plat,
' Continuum, Inflow and SolutionModel objects are shared. SolveTimestep locates streams and
' dispatches each one on its LBFLG and RBFLG flags to an advance, runoff, ponding, FER or
' readvance routine. Those routines retry Stream solves with smaller steps or fewer end nodes, and
' fall back to infiltrating nodes when nothing converges. Flow and volume summaries, lookups and
' drawing helpers then read the finished lists.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Instances come only from the two Friend constructors. The first builds the initial level with
''' one node at X = 0. The second clones an earlier Timestep and links back to it through
''' mEarlierTimestep.
''' </summary>
Public NotInheritable Class Timestep

    Public Const sTimestep As String = "Timestep"
    ''' <summary>
    ''' The first constructor receives these references. Every later Timestep made by the copy
    ''' constructor takes the same objects, so a change made through one Timestep is seen by all of
    ''' them.
    ''' </summary>
    Private mIrrigation As Irrigation
    Private mPlat As Plat
    Private mContinuum As Continuum
    Private mInflow As Inflow

    ''' <summary>
    ''' Nothing only for the Timestep built by the first constructor. DT, DXA, Qin, Qro, the volume
    ''' checks and every solver read back through it. Solving therefore requires a Timestep made by
    ''' the copy constructor.
    ''' </summary>
    Private mEarlierTimestep As Timestep = Nothing
    ''' <summary>
    ''' Zero-inertia recession state passed ByRef into Stream.ZiUpstreamRecession. It is copied from
    ''' the earlier Timestep unless a new surge resets it, so it persists across time levels within
    ''' a surge.
    ''' </summary>
    Private mMaxK As Integer
    Private mMaxKMax As Integer
    Private mYcutoff As Double
    Private mSfdifL As Double
    Private mSfdifR As Double
    ''' <summary>
    ''' Cleared when a zero-inertia attempt throws or when ZeroInertiaRecession finds an overflowing
    ''' node. Because the copy constructor carries it forward, the zero-inertia path then stays off
    ''' for later steps until a new surge sets it back to True.
    ''' </summary>
    Private mZIRecession As Boolean
    Private mShoot1 As Boolean
    '''''''''''''''''''''
    Protected mAvgAdvDT As Double
    ''' <summary>
    ''' The copy constructor builds cell n over nodes n and n + 1, so there is one fewer cell than
    ''' nodes. The advance routines append a tip node and a cell together to keep that pairing, and
    ''' remove both together on failure.
    ''' </summary>
    Private mNodes As List(Of Node)
    Private mCells As List(Of Cell)
    ''' <summary>
    ''' Copied from the primary stream at the start of SolvePrimaryStream, or set by
    ''' SwitchAdvanceToFER and the depletion path. The next Timestep reads the earlier RBFLG and
    ''' LBFLG to choose step lengths and branches.
    ''' </summary>
    Private mLBFLG As SolutionModel.LBFLGS
    Private mRBFLG As SolutionModel.RBFLGS
    Private mIterationCount As Integer
    Private mSolutionModel As SolutionModel
    Private mT As Double
    ''' <summary>
    ''' The error code and message of the last solver call on this Timestep. The catch blocks turn
    ''' NoError into OperationFailed before rethrowing, so a thrown failure always carries a
    ''' non-NoError code.
    ''' </summary>
    Private mErrCode As Stream.StreamErrorCodes
    Private mErrMsg As String
    ''' <summary>
    ''' Copied from the primary stream's MODE once SolvePrimaryStream finishes.
    ''' </summary>
    Private mMode As Stream.MODES

    '''''''''''' Multiple Streams Solvers (Primary/Secondary stream logic)
    Private mStreamsMerged As Boolean = False        ' True:=Timestep has become a single stream
    ''' <summary>
    ''' Empty after either constructor. SolveTimestep fills it through SolutionModel.LocateStreams,
    ''' and until then XA defers to the earlier Timestep.
    ''' </summary>
    Private mStreams As List(Of Stream)              ' mStreams(0)=Primary stream, Higher numbered streams are secondary

    Public Function Irrigation() As Irrigation
        Irrigation = mIrrigation
    End Function
    Friend Function Plat() As Plat
        Return mPlat
    End Function
    Friend Function Continuum() As Continuum
        Return mContinuum
    End Function
    Public Function Inflow() As Inflow
        Inflow = mInflow
    End Function
    Public Function EarlierTimestep() As Timestep
        EarlierTimestep = mEarlierTimestep
    End Function

    ' Returns the list of Nodes in the Timestep
    Public ReadOnly Property Nodes() As List(Of Node)
        Get
            Nodes = mNodes
        End Get
    End Property
    ''' <summary>
    ''' Indexes without a count check, so an empty node list throws here. Cell0, by contrast,
    ''' returns Nothing for an empty cell list.
    ''' </summary>
    Public Function FirstNode() As Node
        Dim node As Node = mNodes(0)
        Return node
    End Function
    ''' <summary>
    ''' Same precondition as FirstNode. XU, Qro, QatX, YatX, AZavg and Contains all call it without
    ''' checking.
    ''' </summary>
    Public Function LastNode() As Node
        Dim node As Node = mNodes(mNodes.Count - 1)
        Return node
    End Function
    ''' <summary>
    ''' Returns Nothing when there are fewer than two nodes. Contains relies on that Nothing to skip
    ''' the extra last-cell width.
    ''' </summary>
    Public Function NextToLastNode() As Node
        Dim node As Node = Nothing
        If 2 <= mNodes.Count Then
            node = mNodes(mNodes.Count - 2)
        End If
        Return node
    End Function
    ''' <summary>
    ''' Linear search by reference identity, not by X. The loop stops at Count - 2, so the last node
    ''' has no successor and yields Nothing, as does a node not in this Timestep. The readvance
    ''' routines rely on that Nothing to fall back to a plain advance.
    ''' </summary>
    Public Function NextNode(prevNode As Node) As Node
        Dim node As Node = Nothing
        If prevNode IsNot Nothing Then
            Dim n As Integer
            Dim curNode As Node
            For n = 0 To mNodes.Count - 2
                curNode = mNodes(n)
                If curNode Is prevNode Then
                    node = mNodes(n + 1)
                    Exit For
                End If
            Next
        End If
        Return node
    End Function
    ''' <summary>
    ''' Mirror of NextNode. The scan starts at index 1, so the first node, or a node from another
    ''' Timestep, returns Nothing.
    ''' </summary>
    Public Function PrevNode(nextNode As Node) As Node
        Dim node As Node = Nothing
        If nextNode IsNot Nothing Then
            Dim n As Integer
            Dim curNode As Node
            For n = 1 To mNodes.Count - 1
                curNode = mNodes(n)
                If curNode Is nextNode Then
                    node = mNodes(n - 1)
                    Exit For
                End If
            Next
        End If
        Return node
    End Function
    ''' <summary>
    ''' Returns the first node whose X is at or beyond the requested X. If no node qualifies, the
    ''' reused loop variable keeps the last node visited, so an X past the tip returns the last
    ''' node. An empty list returns Nothing.
    ''' </summary>
    Public Function NodeAtX(X As Double) As Node
        Dim node As Node = Nothing
        For Each node In mNodes
            If X <= node.X Then
                Exit For
            End If
        Next
        NodeAtX = node
    End Function
    ''' <summary>
    ''' Gives a 1-based position found by reference identity. For a node that is absent, n runs one
    ''' past Count and the check turns it into -1. For example, with three nodes and a foreign node,
    ''' n reaches 4, 3 &lt; 4, and the result is -1.
    ''' </summary>
    Public Function NodeNumber(node As Node) As Integer
        Dim n As Integer = 1
        For Each nextNode As Node In mNodes
            If nextNode Is node Then
                Exit For
            End If
            n += 1
        Next
        If mNodes.Count < n Then
            n = -1
        End If
        Return n
    End Function
    ''' <summary>
    ''' An absent node produces the text "Node #-1".
    ''' </summary>
    Public Function NodeID(node As Node) As String
        Dim n As Integer = NodeNumber(node)
        Dim id As String = "Node #" & n.ToString
        Return id
    End Function

    ' Returns the list of Cells in the Timestep
    Public ReadOnly Property Cells() As List(Of Cell)
        Get
            Cells = mCells
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing instead of throwing on an empty cell list, which is the state right after
    ''' the first constructor.
    ''' </summary>
    Public Function Cell0() As Cell
        Dim cell As Cell = Nothing
        If 1 <= mCells.Count Then
            cell = mCells(0)
        End If
        Return cell
    End Function
    Public Function LastCell() As Cell
        Dim cell As Cell = Nothing
        If 1 <= mCells.Count Then
            cell = mCells(mCells.Count - 1)
        End If
        Return cell
    End Function
    Public Function NextToLastCell() As Cell
        Dim cell As Cell = Nothing
        If 2 <= mCells.Count Then
            cell = mCells(mCells.Count - 2)
        End If
        Return cell
    End Function
    ''' <summary>
    ''' Same 1-based identity search as NodeNumber, returning -1 for a cell not held by this
    ''' Timestep.
    ''' </summary>
    Public Function CellNumber(cell As Cell) As Integer
        Dim n As Integer = 1
        For Each nextCell As Cell In mCells
            If nextCell Is cell Then
                Exit For
            End If
            n += 1
        Next
        If mCells.Count < n Then
            n = -1
        End If
        Return n
    End Function
    Public Function CellID(cell As Cell) As String
        Dim n As Integer = CellNumber(cell)
        Dim id As String = "Cell #" & n.ToString
        Return id
    End Function
    ''' <summary>
    ''' Matches by 1-based position in the prior timestep, and any position up to the prior
    ''' step's cell count qualifies.
    ''' </summary>
    Public Function EarlierCell(cell As Cell) As Cell
        Dim returnCell As Cell = Nothing
        ' Finds the prior step through the Irrigation's timestep list rather than through
        ' mEarlierTimestep. A cell not in this step gives n = -1 and so returns Nothing.
        Dim priorTimestep As Timestep = mIrrigation.PrevTimestep(Me)
        If priorTimestep IsNot Nothing Then
            Dim n As Integer = CellNumber(cell)
            If n > 0 And n <= priorTimestep.Cells.Count Then
                returnCell = priorTimestep.Cells(n - 1)
            End If
        End If
        EarlierCell = returnCell
    End Function
    ''' <summary>
    ''' Same positional match against the following Timestep in the Irrigation. Returns Nothing for
    ''' the last Timestep, or when this step has more cells than the next one.
    ''' </summary>
    Public Function LaterCell(cell As Cell) As Cell
        Dim returnCell As Cell = Nothing
        Dim nextTimestep As Timestep = mIrrigation.NextTimestep(Me)
        If nextTimestep IsNot Nothing Then
            Dim n As Integer = CellNumber(cell)
            If n > 0 And n <= nextTimestep.Cells.Count Then
                returnCell = nextTimestep.Cells(n - 1)
            End If
        End If
        LaterCell = returnCell
    End Function
    ''' <summary>
    ''' n is 1-based, so mCells(n) is the following cell. The last cell (n = Count) and absent cells
    ''' (n = -1) give Nothing. The readvance routines use this to grow a stream by one existing
    ''' cell.
    ''' </summary>
    Public Function NextCell(cell As Cell) As Cell
        Dim followingCell As Cell = Nothing
        Dim n As Integer = CellNumber(cell)
        If n > 0 And n < mCells.Count Then
            followingCell = mCells(n)
        End If
        NextCell = followingCell
    End Function
    ''' <summary>
    ''' n - 2 turns the 1-based number into the index of the preceding cell. Cell 1 and absent cells
    ''' give Nothing.
    ''' </summary>
    Public Function PrevCell(cell As Cell) As Cell
        Dim precedingCell As Cell = Nothing
        Dim n As Integer = CellNumber(cell)
        If n > 1 Then
            precedingCell = mCells(n - 2)
        End If
        PrevCell = precedingCell
    End Function

    Public Property LBFLG() As SolutionModel.LBFLGS
        Get
            Return mLBFLG
        End Get
        Friend Set(value As SolutionModel.LBFLGS)
            mLBFLG = value
        End Set
    End Property
    Public Property RBFLG() As SolutionModel.RBFLGS
        Get
            Return mRBFLG
        End Get
        Friend Set(value As SolutionModel.RBFLGS)
            mRBFLG = value
        End Set
    End Property
    ''' <summary>
    ''' Floors the result at zero, so an empty node list, or nodes whose Y are all non-positive,
    ''' report 0.
    ''' </summary>
    Public ReadOnly Property Ymax() As Double
        Get
            Dim ymax0 As Double = 0.0R
            For Each node As Node In mNodes
                If ymax0 < node.Y Then
                    ymax0 = node.Y
                End If
            Next
            Return ymax0
        End Get
    End Property
    ''' <summary>
    ''' Reports the first overflowing node, in list order, through the ByRef arguments. The
    ''' arguments are left untouched when the result is False. ZeroInertiaRecession calls this to
    ''' switch the zero-inertia path off.
    ''' </summary>
    Public Function Overflow(ByRef dist As Double, ByRef time As Double) As Boolean
        For Each node As Node In mNodes
            If node.Overflow Then
                dist = node.X
                time = node.T
                Return True
            End If
        Next
        Return False
    End Function
    Public Property IterationCount() As Integer
        Get
            Return mIterationCount
        End Get
        Friend Set(value As Integer)
            mIterationCount = value
        End Set
    End Property
    Public Property SOLMOD() As SolutionModel
        Get
            Return mSolutionModel
        End Get
        Friend Set(value As SolutionModel)
            mSolutionModel = value
        End Set
    End Property
    ''' <summary>
    ''' Upper bound for the retry loops in the advance, runoff, pond and FER solvers below.
    ''' </summary>
    Public ReadOnly Property MaxAttempts() As Integer
        Get
            Return mSolutionModel.MaxAttempts
        End Get
    End Property
    Friend ReadOnly Property MaxIterations() As Integer
        Get
            Return mSolutionModel.MaxIterations
        End Get
    End Property
    Public ReadOnly Property XA() As Double
        Get
            ' Advance Position = Max(StreamLastNode.X)
            Dim max As Double = 0.0R
            Dim stream As Stream
            ' With streams present, XA is the largest stream tip X, or 0 if every LastNode is
            ' Nothing. With no streams yet, as before SolveTimestep locates them, it asks the
            ' earlier step recursively, which ends at 0 on the first Timestep.
            If 0 < mStreams.Count Then
                For Each stream In mStreams
                    Dim node As Node = stream.LastNode
                    If node IsNot Nothing Then
                        Dim x As Double = node.X
                        If max < x Then
                            max = x
                        End If
                    End If
                Next
            ElseIf mEarlierTimestep IsNot Nothing Then
                max = mEarlierTimestep.XA
            End If
            Return max
        End Get
    End Property
    ''' <summary>
    ''' The advance made during this step. For example, XA 45 now and 40 in the earlier step gives
    ''' 5. The first Timestep returns its whole XA.
    ''' </summary>
    Public ReadOnly Property DXA() As Double
        Get
            Dim dxaValue As Double = Me.XA
            If mEarlierTimestep IsNot Nothing Then
                dxaValue -= mEarlierTimestep.XA
            End If
            Return dxaValue
        End Get
    End Property
    Public ReadOnly Property XU() As Double
        Get
            ' Upstream Position = Min(StreamNode0.X)
            Dim min As Double = LastNode.X
            If 0 < mStreams.Count Then
                Dim stream As Stream
                For Each stream In mStreams
                    Dim node As Node = stream.Node0       ' Upstream Reference Node
                    If node IsNot Nothing Then
                        Dim x As Double = node.X
                        If min > x Then
                            min = x
                        End If
                    End If
                Next
            End If
            Return min
        End Get
    End Property
    Public Property T() As Double
        Get
            Return mT
        End Get
        Friend Set(value As Double)
            ' Setting T stamps the same time on every node and calls CHNLGZ on each, keeping the
            ' node times in step with the Timestep. SolveTimestep instead writes mT directly and
            ' only lowers node times that overshoot.
            mT = value
            For Each node As Node In mNodes
                node.T = mT
                ' -- update ZgP, ZgS
                node.CHNLGZ()
            Next node
        End Set
    End Property
    ''' <summary>
    ''' Elapsed time since the earlier step; for example, T 1260 after 1200 gives 60. On the first
    ''' Timestep this is T itself, which that constructor sets to 0.
    ''' </summary>
    Public ReadOnly Property DT() As Double
        Get
            Dim dtValue As Double = mT
            If mEarlierTimestep IsNot Nothing Then
                dtValue -= mEarlierTimestep.T
            End If
            Return dtValue
        End Get
    End Property
    ''' <summary>
    ''' Delegates to the Irrigation's own list. SolvePrimaryStream compares it with 1 and 7 to pick
    ''' its start-up error handling.
    ''' </summary>
    Public ReadOnly Property TimestepNumber() As Integer
        Get
            Dim tsn As Integer = mIrrigation.TimestepNumber(Me)
            Return tsn
        End Get
    End Property
    Public ReadOnly Property TimestepID() As String
        Get
            Dim id As String = mIrrigation.TimestepID(Me)
            Return id
        End Get
    End Property

    Friend ReadOnly Property ErrCode() As Srfr.Stream.StreamErrorCodes
        Get
            Return mErrCode
        End Get
    End Property
    Friend ReadOnly Property ErrMsg() As String
        Get
            Return mErrMsg
        End Get
    End Property

    ' Returns MODES (Solve All,Solve Given T,Solve Given XA, Estimate DT)
    Friend Function MODE() As Srfr.Stream.MODES
        Dim modeFlg As Srfr.Stream.MODES
        modeFlg = mMode
        Return modeFlg
    End Function
    ''' <summary>
    ''' Returns True only when all of these hold: the solution model is exactly KinematicWave; the
    ''' Plat roughness is exactly ManningN; the model enables zero-inertia recession; mZIRecession
    ''' is still set; and there is exactly one stream. GetType Is means derived types do not match.
    ''' An overflow found here clears mZIRecession, which then stays off for steps copied from this
    ''' one.
    ''' </summary>
    Friend Function ZeroInertiaRecession() As Boolean
        Dim ZIRecession As Boolean = False
        If mSolutionModel.GetType Is GetType(KinematicWave) Then
            Dim kw As KinematicWave = CType(mSolutionModel, KinematicWave)
            Dim dist As Double
            Dim time As Double
            If Overflow(dist, time) Then
                ' Difficult to predict Recession until overflow is resolved
                mZIRecession = False
            End If
            If mPlat.mRoughness.GetType Is GetType(ManningN) Then
                If kw.ZeroInertiaRecession And mZIRecession Then
                    If 1 = mStreams.Count Then
                        ZIRecession = True
                    End If
                End If
            End If
        End If
        Return ZIRecession
    End Function
    Friend Property StreamsMerged() As Boolean
        Get
            Return mStreamsMerged
        End Get
        Set(value As Boolean)
            mStreamsMerged = value
        End Set
    End Property
    Friend ReadOnly Property Streams() As List(Of Stream)
        Get
            Return mStreams
        End Get
    End Property
    ''' <summary>
    ''' Membership is tested by reference, not by StreamNo.
    ''' </summary>
    Friend Function ContainsStream(stream As Stream) As Boolean
        Dim contains As Boolean = False
        For Each nextStream As Stream In mStreams
            If nextStream Is stream Then
                contains = True
                Exit For
            End If
        Next
        Return contains
    End Function
    ''' <summary>
    ''' Matches on StreamNo, not on list position, and returns Nothing when no stream carries that
    ''' number.
    ''' </summary>
    Friend Function GetStream(streamNo As Integer) As Stream
        Dim xstream As Stream = Nothing
        For Each stream As Stream In mStreams
            If stream.StreamNo = streamNo Then
                xstream = stream
                Exit For
            End If
        Next
        Return xstream
    End Function
    Friend Function PrevStream(curStream As Stream) As Stream
        Dim returnStream As Stream = Nothing
        If curStream IsNot Nothing Then
            Dim streamNo As Integer = curStream.StreamNo
            returnStream = PrevStream(streamNo)
        End If
        Return returnStream
    End Function
    ''' <summary>
    ''' Looks up the same stream number in the prior Timestep and falls back to stream number 1
    ''' there when that number is missing. It returns Nothing when there is no Irrigation, no prior
    ''' step, or neither number exists.
    ''' </summary>
    Friend Function PrevStream(streamNo As Integer) As Stream
        Dim returnStream As Stream = Nothing
        If mIrrigation IsNot Nothing Then
            Dim priorTimestep As Timestep = mIrrigation.PrevTimestep(Me)
            If priorTimestep IsNot Nothing Then
                returnStream = priorTimestep.GetStream(streamNo)
                If returnStream Is Nothing Then
                    returnStream = priorTimestep.GetStream(1)
                End If
            End If
        End If
        Return returnStream
    End Function
    Friend Function NextStream(curStream As Stream) As Stream
        Dim returnStream As Stream = Nothing
        If curStream IsNot Nothing Then
            Dim streamNo As Integer = curStream.StreamNo
            returnStream = NextStream(streamNo)
        End If
        Return returnStream
    End Function
    ''' <summary>
    ''' Forward counterpart of PrevStream(Integer). It uses the Irrigation's next Timestep and falls
    ''' back to stream 1 there in the same way.
    ''' </summary>
    Friend Function NextStream(streamNo As Integer) As Stream
        Dim returnStream As Stream = Nothing
        If mIrrigation IsNot Nothing Then
            Dim nextTimestep As Timestep = mIrrigation.NextTimestep(Me)
            If nextTimestep IsNot Nothing Then
                returnStream = nextTimestep.GetStream(streamNo)
                If returnStream Is Nothing Then
                    returnStream = nextTimestep.GetStream(1)
                End If
            End If
        End If
        Return returnStream
    End Function

    ' Constructor
    Friend Sub New(irrigation As Irrigation, plat As Plat, continuum As Continuum, inflow As Inflow, solmod As SolutionModel)
        mIrrigation = irrigation
        mPlat = plat
        mContinuum = continuum
        mInflow = inflow
        mSolutionModel = solmod
        mT = 0.0R
        mMaxK = 0
        mMaxKMax = 0
        mYcutoff = 0.0R
        mSfdifL = 0.0R
        mSfdifR = 0.0R
        mZIRecession = True
        mShoot1 = True
        mNodes = New List(Of Node)
        Dim node0 As New Node(Me, mPlat, 0.0R)
        node0.Q = mInflow.InflowRate(0.0R) / mPlat.FurrowsPerSet
        mNodes.Add(node0)
        mCells = New List(Of Cell)
        mStreams = New List(Of Stream)
    End Sub

    ''' <summary>
    ''' Builds the next time level from an earlier one. It shares the earlier step's model objects
    ''' and starts T one second later, a provisional value that SolveTimestep replaces. The
    ''' zero-inertia recession state is either carried forward or, for a new surge, reset the same
    ''' way the first constructor does it.
    ''' </summary>
    Friend Sub New(earlierTimestep As Timestep, Optional newSurge As Boolean = False)
        mEarlierTimestep = earlierTimestep
        With mEarlierTimestep
            mIrrigation = .mIrrigation
            mPlat = .mPlat
            mContinuum = .mContinuum
            mInflow = .mInflow
            mSolutionModel = .mSolutionModel
            mT = .mT + 1.0R
            If newSurge Then
                mMaxK = 0
                mMaxKMax = 0
                mYcutoff = 0.0R
                mSfdifL = 0.0R
                mSfdifR = 0.0R
                mZIRecession = True
                mShoot1 = True
            Else
                mMaxK = .mMaxK
                mMaxKMax = .mMaxKMax
                mYcutoff = .mYcutoff
                mSfdifL = .mSfdifL
                mSfdifR = .mSfdifR
                mZIRecession = .mZIRecession
                mShoot1 = .mShoot1
            End If
        End With

        ' Make a copy of the nodes in the earlier Timestep; supply with earlier
        ' Q and Y values
        mNodes = New List(Of Node)
        ' Each new Node is built from its counterpart in the earlier step, so the copy starts with
        ' the earlier values. The cells below are then rebuilt over these copies.
        For Each nextNode As Node In mEarlierTimestep.Nodes
            Dim newNode As New Node(Me, nextNode)
            mNodes.Add(newNode)
        Next

        ' Facilitate interpolation
        Dim nodeCount As Integer = mNodes.Count
        mCells = New List(Of Cell)
        ' The new cell over copied nodes n - 1 and n is paired with earlier cell n - 1. This
        ' requires the earlier step to hold at least nodeCount - 1 cells, one per adjacent node
        ' pair.
        If 2 <= nodeCount Then
            Dim prevNode As Node = mNodes(0)
            Dim n As Integer
            For n = 1 To nodeCount - 1
                Dim nextNode As Node = mNodes(n)    ' assumed
                Dim earlierCell As Cell = Me.mEarlierTimestep.Cells(n - 1)
                Dim xCell As New Cell(Me, prevNode, nextNode, earlierCell)
                mCells.Add(xCell)
                prevNode = nextNode
            Next
        End If

        ' Initialize a streams structure
        mStreams = New List(Of Stream)
    End Sub

    ''' <summary>
    ''' Tears down in order: each Stream's Delete runs first, then the stream, cell and node lists
    ''' are cleared, trimmed and set to Nothing. Afterwards only members that test for Nothing are
    ''' usable, such as Delete itself and the three Max functions below.
    ''' </summary>
    Friend Sub Delete()
        If mStreams IsNot Nothing Then
            For Each stream As Stream In mStreams
                stream.Delete()
            Next
            mStreams.Clear()
            mStreams.TrimExcess()
            mStreams = Nothing
        End If
        If mCells IsNot Nothing Then
            mCells.Clear()
            mCells.TrimExcess()
            mCells = Nothing
        End If
        If mNodes IsNot Nothing Then
            mNodes.Clear()
            mNodes.TrimExcess()
            mNodes = Nothing
        End If
    End Sub


    ' Returns the flow rate (m3/s) entering the Upstream end of the Platform during the Timestep
    Public Function Qin() As Double

        ' Time-weighted inflow over the step: Theta times this step's first-node Q plus (1 -
        ' Theta) times the earlier step's first-node Q. Only positive values count; negative ones
        ' go to Qdbk. For example, Theta 0.6 with Q 0.002 now and 0.001 before gives 0.0012 +
        ' 0.0004 = 0.0016. If Q now is -0.001, only the 0.0004 term remains.
        Dim Theta As Double = mSolutionModel.Theta
        Dim Theta0 As Double = 1.0R - Theta
        Dim Q0 As Double = mNodes(0).Q
        Dim sum As Double = 0.0
        If 0.0R < Q0 Then
            sum = Theta * Q0
        End If
        If mEarlierTimestep IsNot Nothing Then
            Q0 = mEarlierTimestep.Nodes(0).Q
            If 0.0R < Q0 Then
                sum += Theta0 * Q0
            End If
        End If
        Qin = sum
    End Function
    ''' <summary>
    ''' Turns Qin into a volume over the step; for example, Qin 0.0016 over DT 60 gives 0.096.
    ''' </summary>
    Public Function Vin() As Double
        Dim volIn As Double = Qin() * DT
        Return volIn
    End Function

    ' Returns the flow rate (m3/s) leaving the Downstream end of the Platform during the Timestep
    Public Function Qro() As Double
        ' Non-zero only for an OpenEnd downstream boundary, and only when both this step's and the
        ' earlier step's last node have reached the plat length. The two last-node Q values are
        ' then weighted by Theta as in Qin. The step in which the front first reaches the end
        ' therefore reports 0.
        Dim QroValue As Double = 0.0R
        If mPlat.DownstreamBoundary = CrossSection.DownstreamConditions.OpenEnd Then
            Dim lastNd As Node = LastNode()
            If lastNd.X >= mPlat.Length Then

                If mEarlierTimestep IsNot Nothing Then
                    Dim prevLastNode As Node = mEarlierTimestep.LastNode()
                    If prevLastNode IsNot Nothing Then
                        If prevLastNode.X >= mPlat.Length Then
                            Dim Theta As Double = mSolutionModel.Theta
                            Dim Theta0 As Double = 1.0R - Theta
                            QroValue = Theta0 * prevLastNode.Q + Theta * lastNd.Q
                        End If
                    End If
                End If
            End If
        End If
        Return QroValue
    End Function
    ''' <summary>
    ''' Qro multiplied by DT, so it is 0 whenever Qro is 0.
    ''' </summary>
    Public Function Vro() As Double
        Dim volRo As Double = Qro() * DT
        Return volRo
    End Function

    ' Returns the flow rate flowing Backwards off the Upstream end of the Platform during
    ' the Timestep
    Public Function Qdbk() As Double

        ' Mirror of Qin for negative first-node Q, returned as a positive rate. For example, Theta
        ' 0.6 with Q -0.001 both now and before gives 0.0006 + 0.0004 = 0.001.
        Dim Theta As Double = mSolutionModel.Theta
        Dim Theta0 As Double = 1.0R - Theta
        Dim Q0 As Double = mNodes(0).Q
        Dim sum As Double = 0.0
        If Q0 < 0.0R Then
            sum = -Theta * Q0
        End If
        If mEarlierTimestep IsNot Nothing Then
            Q0 = mEarlierTimestep.Nodes(0).Q
            If Q0 < 0.0R Then
                sum -= Theta0 * Q0
            End If
        End If
        Qdbk = sum
    End Function
    Public Function Vdbk() As Double
        Dim volDbk As Double = Qdbk() * DT
        Return volDbk
    End Function

    ''' <summary>
    ''' Equals Qin times DT when Qin is positive and 0 otherwise, so a zero inflow gives no applied
    ''' volume.
    ''' </summary>
    Public Function Vapp() As Double
        Dim volApp As Double = 0.0R

        ' -- flow entering upstream end
        Dim Qin_ As Double = Qin()
        If 0.0R < Qin_ Then
            volApp = Qin_ * DT
        End If
        Return volApp
    End Function

    ' Returns the Volume of water (m3) that is stored on the surface of the cells
    ' during the Timestep.
    Public Function VY() As Double
        ' Sums each cell's VYLR, giving 0 with no cells. FERwithInflow and FERwithRecession
        ' compare this sum with the earlier step's to find the volume to put back on the surface.
        Dim Vy_ As Double = 0.0R
        Dim cell As Cell = Nothing
        If 0 < mCells.Count Then
            For Each cell In mCells
                Vy_ += cell.VYLR()
            Next
        End If

        Return Vy_
    End Function
    ''' <summary>
    ''' Spreads VY over the advance distance XA from the stream tips.
    ''' </summary>
    Public Function AYavg() As Double
        Dim vyTotal As Double = VY()
        Dim Ayavg_ As Double = vyTotal / Me.XA
        Return Ayavg_
    End Function
    ''' <summary>
    ''' Same summation as VY, over each cell's VZLR.
    ''' </summary>
    Public Function VZ() As Double
        Dim Vz_ As Double = 0.0R
        Dim cell As Cell = Nothing
        If 0 < mCells.Count Then
            For Each cell In mCells
                Vz_ += cell.VZLR()
            Next
        End If

        Return Vz_
    End Function
    ''' <summary>
    ''' Divides by the last node's X rather than by XA, so it averages over the whole node list.
    ''' </summary>
    Public Function AZavg() As Double
        Dim vzTotal As Double = VZ()
        Dim Azavg_ As Double = vzTotal / LastNode.X
        Return Azavg_
    End Function

    ''''' NRCS Code ''''''''''''''''''''
    ' Returns the theoretical wetted perimeter for the upstream boundary assuming no infiltration
    Public Function NrcsUpstreamWettedPerimeter() As Double

        ' Takes the NRCS inflow rate at this step's T per furrow and the plat slope at X = 0, and
        ' builds Yn and Xn from the first node. The calculation itself is handed to
        ' SrfrAPI.NrcsUpstreamWettedPerimeter. A non-positive slope is replaced by the default
        ' formula below, which uses Q and plat length.
        Dim Pw1 As Double
        Dim U1stNode As Node = FirstNode()
        Dim Q_ As Double = mInflow.NrcsInflowRate(mT) / mPlat.FurrowsPerSet
        Dim Kstcp As Double = mPlat.S0avg(0.0R)

        ' -- Normalizing Parameters
        Dim Cd As Double = U1stNode.CD
        Dim A1stNode As Double = U1stNode.AY
        Dim R1stNode As Double = U1stNode.RH
        ' Yn = sqrt(1 / (CD * AY * RH)) and Xn = RH ^ (1/6) / Yn. For example, CD * AY * RH = 4
        ' gives Yn = 0.5, and with RH = 1 that gives Xn = 2.
        Dim Yn As Double = Math.Sqrt(1.0R / (Cd * A1stNode * R1stNode))
        Dim Xn As Double = R1stNode ^ (1.0R / 6.0R) / Yn

        ' -- use default Kstcp if not provided
        If Kstcp <= 0 Then
            Kstcp = (0.928259 * Q_ ^ (0.3419)) / mPlat.Length
        End If

        ' -- Theoretical Wetted Perimeter
        Pw1 = SrfrAPI.NrcsUpstreamWettedPerimeter(Q_, Kstcp, Xn)

        Return Pw1
    End Function

    ''' <summary>
    ''' Builds three tab-separated rows: cell numbers, VYLR and VZLR in five-decimal scientific
    ''' format, each followed by a Sum column. The text goes on the Windows Forms clipboard. The
    ''' first cell starts each row with its label and later cells append. With no cells the rows
    ''' hold only the Sum column, with sums of 0.
    ''' </summary>
    Public Shared Sub CopyCellEquationsToClipboard(tstep As Timestep)
        Dim cLine1 As String = Nothing
        Dim cLine2 As String = Nothing
        Dim VYLRSum As Double
        Dim cLine3 As String = Nothing
        Dim VZLRSum As Double

        For Each cell As Cell In tstep.Cells
            If cLine1 = Nothing Then
                cLine1 = vbTab & cell.Number
                cLine2 = "VYLR" & vbTab & Format(cell.VYLR, "0.00000E+00")
                VYLRSum = cell.VYLR
                cLine3 = "VZLR" & vbTab & Format(cell.VZLR, "0.00000E+00")
                VZLRSum = cell.VZLR
            Else
                cLine1 &= vbTab & cell.Number
                cLine2 &= vbTab & Format(cell.VYLR, "0.00000E+00")
                VYLRSum += cell.VYLR
                cLine3 &= vbTab & Format(cell.VZLR, "0.00000E+00")
                VZLRSum += cell.VZLR
            End If
        Next
        cLine1 &= vbTab & vbTab & "Sum"
        cLine2 &= vbTab & vbTab & Format(VYLRSum, "0.00000E+00")
        cLine3 &= vbTab & vbTab & Format(VZLRSum, "0.00000E+00")

        Dim cLine As String = cLine1 & vbCrLf
        cLine &= cLine2 & vbCrLf
        cLine &= cLine3 & vbCrLf
        ' The True argument keeps the text on the clipboard after the application exits.
        Clipboard.SetDataObject(cLine, True)

    End Sub

    ' routine to handle simulation of a specific timestep
    ' IN: XA - the advance position of the wetting front
    '     T  - the elapsed time since application began
    ' OUT: XA - the advance position of the wetting front
    '      T  - the elapsed time since application began
    ' RETURNS: True - solved successfully; False - experiencing difficulty
    Friend Function SolveTimestep(ByRef XA As Double, ByRef T As Double) As Boolean

        ' ok reports whether the stream solvers ran without a fatal primary-stream error. The
        ' kinematic-wave depletion path below always ends with False or throws. mEarlierTimestep
        ' is read without a check, so this runs only on Timesteps made by the copy constructor.
        Dim ok As Boolean = True
        Dim retVal As Boolean = False
        Dim savXA As Double = XA, savT As Double = T

        Try
            ' Locate all the streams in this Timestep (tag PrimaryStream, SecondaryStreams)
            Dim multipleStreamTimestep As Boolean = mSolutionModel.LocateStreams(Me)
            Dim nstream As Integer = mStreams.Count
            ' Inflow per furrow one second after the earlier step. The depletion path throws
            ' TooSmallQin when this value is positive.
            Dim InflowRate As Double = mInflow.InflowRate(mEarlierTimestep.mT + 1.0R) / mPlat.FurrowsPerSet

            ' The first stream in the list is solved as primary and sets this Timestep's flags. A
            ' primary result of OperationFailed or DivByZero stops the loop with ok False.
            ' Secondary failures are absorbed inside SolveSecondaryStream.
            If multipleStreamTimestep And (0 < nstream) Then
                mSolutionModel.ConditionStreams(Me)
                Dim firstStream As Boolean = True
                For Each stream As Stream In mStreams
                    If firstStream Then
                        firstStream = False
                        SolvePrimaryStream(stream, XA, T)
                        If (mErrCode = Stream.StreamErrorCodes.OperationFailed) Or (mErrCode = Stream.StreamErrorCodes.DivByZero) Then
                            ok = False
                            Exit For
                        End If
                    Else
                        ' An advancing secondary stream starts from the caller's original XA, not
                        ' from the value the primary solve left in the shared ByRef variable.
                        If stream.RBFLG = SolutionModel.RBFLGS.Advance Then
                            XA = savXA
                        End If
                        SolveSecondaryStream(stream, XA, T)
                    End If
                Next
            Else
                ' KINEMATIC WAVE INFILTRATION TO DEPLETION TO REGION
                If mEarlierTimestep.RBFLG = SolutionModel.RBFLGS.Ponding Then

                    ' Nodes are still Infiltrating - get the last one's Depletion Time
                    Dim Tmax As Double = mEarlierTimestep.T
                    ' Each node with positive Y is infiltrated to its own depletion time. T
                    ' becomes the latest of those times, never earlier than the earlier step's T.
                    ' For example, depletion at 1300 and 1450 after T 1200 gives 1450.
                    For Each node As Node In mNodes
                        If 0.0R < node.Y Then
                            Dim Tz As Double = node.TimeToDepleteY()
                            node.InfiltrateY(Tz)
                            If Tmax < Tz Then Tmax = Tz
                        End If
                    Next
                    T = Tmax
                Else
                    ' Identify the first Node to deplete during this Timestep
                    Dim Tz As Double = Double.MaxValue
                    ' Only depletion times later than the earlier step's T count, and the smallest
                    ' becomes the new T. For example, times 1100, 1300 and 1450 after T 1200 give
                    ' 1300.
                    For Each node As Node In mNodes
                        If 0.0R < node.Y Then
                            Dim TzMax As Double = node.TimeToDepleteY()
                            If mEarlierTimestep.T < TzMax AndAlso Tz > TzMax Then
                                Tz = TzMax
                            End If
                        End If
                    Next
                    ' If no node depletes later than the earlier T, T is capped at ten seconds
                    ' past the earlier step and at one second before the requested T. For example,
                    ' 1200 and a requested 1205 give 1204.
                    If Tz = Double.MaxValue Then
                        ' Tz remains undefined
                        T = Math.Min(mEarlierTimestep.T + 10.0R, T - 1.0R)
                    Else
                        ' Tz = tstep clock when first Node depletes its Surface Water
                        T = Tz
                    End If

                    ' Fast forward infiltration process for all Nodes to time T
                    InfiltrateNodes(0, mNodes.Count - 1, T, True)
                End If

                mRBFLG = SolutionModel.RBFLGS.FER         ' switch from Ponding to FloodingEndRecession

                ' Positive inflow at this point raises TooSmallQin and throws. Completing the
                ' depletion path therefore requires the inflow rate to be zero or less.
                If 0.0R < InflowRate Then
                    mErrCode = Srfr.Stream.StreamErrorCodes.TooSmallQin
                    mErrMsg = "Inflow is insufficient to continue simulation"
                    Throw New Exception(mErrMsg)
                End If

                ' ok is False whenever the stream solvers were not used, even when the depletion
                ' path itself succeeded.
                ok = False
            End If

            ' Writing mT directly skips the T setter, so node times are not all reset. The loop
            ' below only lowers node times that went past mT.
            mT = T
            ' -- In some cases, the Node T may be greater than the Timestep T
            ' -- the next pass through InitializeTimestepValues will fix this
            For Each node As Node In mNodes
                If node.T > mT Then
                    node.T = mT
                End If
            Next node
        Catch ex As Exception
            ' An error code already set by a solver is kept. Otherwise the code becomes
            ' OperationFailed and the message gains the inner message. The exception is always
            ' rethrown wrapped, so the caller sees this method's name with the original as
            ' InnerException.
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
                mErrMsg = ex.Message & If(ex.InnerException IsNot Nothing, " - " & ex.InnerException.Message, "")
            End If
            Throw New Exception("Timestep:SolveTimestep()", ex)
        End Try

        Return ok
    End Function
    ''' <summary>
    ''' Copies the primary stream's flags into this Timestep and dispatches on the (LBFLG, RBFLG)
    ''' pair. Advance and readvance failures generally fall back to FER from the earlier step's XA.
    ''' Any exception that escapes a branch lands in the outer catch, which infiltrates the stream
    ''' to T, so mErrCode and mErrMsg carry the outcome to SolveTimestep.
    ''' </summary>
    Private Sub SolvePrimaryStream(stream As Stream, ByRef XA As Double, ByRef T As Double)

        stream.IsPrimaryStream = True

        Dim savXA As Double = XA
        Dim savT As Double = T
        ' Reset here so that a code left over from an earlier call cannot trip the
        ' OperationFailed/DivByZero test in SolveTimestep.
        mErrCode = Stream.StreamErrorCodes.NoError

        Try
            Dim nodeLB As Node = stream.Node0
            Dim nodeRB As Node = stream.LastNode
            mLBFLG = stream.LBFLG
            mRBFLG = stream.RBFLG

            Select Case mLBFLG      ' LBFLG
                Case SolutionModel.LBFLGS.Inflow
                    Select Case mRBFLG      ' RBFLG
                        Case SolutionModel.RBFLGS.Advance
                            Try
                                AdvanceWithInflow(stream, XA, T)
                            Catch ex1 As Exception
                                mErrCode = stream.ErrCode
                                ' A DivByZero within the first six timesteps is reported as a
                                ' problem with the selected roughness and infiltration formulas,
                                ' and rethrown. The outer catch then infiltrates the stream.
                                If mErrCode = Stream.StreamErrorCodes.DivByZero And TimestepNumber < 7 Then
                                    mErrMsg = "Unable to solve Timestep; check selected emperical formulas:" & vbLf & vbLf
                                    mErrMsg &= mSolutionModel.SrfrAPI.Roughness.ToString & vbLf
                                    mErrMsg &= mSolutionModel.SrfrAPI.Infiltration.ToString & vbLf
                                    Throw New Exception(mErrMsg)
                                ElseIf TimestepNumber = 1 Then
                                    ' Retry Advance; cut XA and T for each new attempt (Max 4 tries)
                                    ' reserve this code to handle Timestep 1 failures
                                    Dim h As Integer, dt As Double
                                    ' Timestep 1 retries with the saved XA and T divided by 2, 4,
                                    ' 6 and 8; for example, a saved T of 120 tries 60, 30, 20 and
                                    ' 15. If none succeeds, the For loop leaves h at 5, which the
                                    ' 4 < h test reports.
                                    For h = 1 To 4
                                        dt = h * 2
                                        Try
                                            XA = savXA / dt
                                            T = savT / dt
                                            AdvanceWithInflow(stream, XA, T)
                                            If stream.ErrCode = Stream.StreamErrorCodes.NoError Then
                                                Exit For
                                            End If
                                        Catch ex2 As Exception
                                        End Try
                                    Next h
                                    If (4 < h) Then
                                        mErrMsg = "Unable to start Simulation; initial Inflow rate might be too small" + vbLf
                                        Throw New Exception(mErrMsg)
                                    End If
                                Else
                                    ' switch to FER; new tstep then tries to recover
                                    XA = EarlierTimestep.XA
                                    T = savT
                                    SwitchAdvanceToFER(stream, True)
                                    FERwithInflow(stream, XA, T)
                                End If
                            End Try
                        Case SolutionModel.RBFLGS.Runoff
                            RunoffWithInflow(stream, T)
                        Case SolutionModel.RBFLGS.Ponding
                            PondWithInflow(stream, T)
                        Case SolutionModel.RBFLGS.FER
                            FERwithInflow(stream, XA, T)
                        Case SolutionModel.RBFLGS.Readvance
                            Try
                                ReadvanceWithInflow(stream, XA, T)
                            Catch
                                ' switch to FER; new tstep then tries to recover
                                XA = EarlierTimestep.XA
                                T = savT
                                SwitchAdvanceToFER(stream, True)
                                FERwithInflow(stream, XA, T)
                            End Try
                        Case Else
                            mErrCode = Srfr.Stream.StreamErrorCodes.OperationFailed
                            mErrMsg = "Unable to solve Timestep"
                            Throw New Exception(mErrMsg)
                    End Select
                Case SolutionModel.LBFLGS.NoInflow, SolutionModel.LBFLGS.Drainback
                    ' -- no Q or significant Y
                    Dim Vy As Double = stream.VY()
                    ' A stream whose VY is below 0.0001 is only infiltrated. The step then ends
                    ' ten seconds past the earlier T, with the earlier XA.
                    If Vy < 0.0001 Then
                        stream.InfiltrateAY()
                        XA = mEarlierTimestep.XA
                        T = mEarlierTimestep.T + 10.0R
                    Else
                        Select Case mRBFLG  ' RBFLG
                            Case SolutionModel.RBFLGS.Advance
                                ' The inlet-recession variants apply only while the stream starts
                                ' at X = 0 and the model reports no BER for it. Any other stream
                                ' uses the recession variants.
                                If (nodeLB.X = 0.0R) And (Not mSolutionModel.StreamHasBER(stream)) Then
                                    Try
                                        If mLBFLG = SolutionModel.LBFLGS.Drainback Then
                                            AdvanceWithDrainback(stream, XA, T)
                                        Else
                                            AdvanceWhileInletRecedes(stream, XA, T)
                                        End If
                                    Catch
                                        XA = EarlierTimestep.XA
                                        T = savT
                                        SwitchAdvanceToFER(stream, True)
                                        FERwhileInletRecedes(stream, T)
                                    End Try
                                Else
                                    Try
                                        AdvanceWithRecession(stream, XA, T)
                                    Catch
                                        XA = EarlierTimestep.XA
                                        T = savT
                                        SwitchAdvanceToFER(stream, True)
                                        FERwithRecession(stream, T)
                                    End Try
                                End If
                            Case SolutionModel.RBFLGS.Runoff
                                If (nodeLB.X = 0.0R) And (Not mSolutionModel.StreamHasBER(stream)) Then
                                    RunoffWhileInletRecedes(stream, T)
                                Else
                                    RunoffWithRecession(stream, T)
                                End If
                            Case SolutionModel.RBFLGS.Ponding
                                If (nodeLB.X = 0.0R) And (Not mSolutionModel.StreamHasBER(stream)) Then
                                    PondWhileInletRecedes(stream, T)
                                Else
                                    PondWithRecession(stream, T)
                                End If
                            Case SolutionModel.RBFLGS.FER
                                If (nodeLB.X = 0.0R) And (Not mSolutionModel.StreamHasBER(stream)) Then
                                    FERwhileInletRecedes(stream, T)
                                Else
                                    FERwithRecession(stream, T)
                                End If
                            Case SolutionModel.RBFLGS.Readvance
                                Try
                                    ReadvanceWithRecession(stream, XA, T)
                                Catch
                                    XA = EarlierTimestep.XA
                                    T = savT
                                    SwitchAdvanceToFER(stream, True)
                                    FERwithRecession(stream, T)
                                End Try
                            Case Else
                                mErrCode = Srfr.Stream.StreamErrorCodes.OperationFailed
                                mErrMsg = "Unable to solve Timestep"
                                Throw New Exception(mErrMsg)
                        End Select
                    End If
                Case Else
                    mErrCode = Srfr.Stream.StreamErrorCodes.OperationFailed
                    mErrMsg = "Unable to solve Timestep"
                    Throw New Exception(mErrMsg)
            End Select
        Catch ex As Exception
            XA = savXA
            ' T goes back to the saved value unless that value was Double.MaxValue; in that case
            ' the current T is kept for the infiltration below.
            If savT < Double.MaxValue Then
                T = savT
            End If
            ' Last resort: the stream is infiltrated to the earliest node depletion time, at least
            ' five seconds past the earlier step. This also resets the stream's error code to
            ' NoError.
            InfiltrateStreamToT(stream, T)
        End Try

        mMode = stream.MODE

    End Sub
    ''' <summary>
    ''' T is ByVal, so a secondary stream cannot change the end time the primary stream set. Any
    ''' exception is caught by the empty outer Catch, so a failing secondary stream never aborts the
    ''' Timestep; its own fallbacks do the cleanup.
    ''' </summary>
    Private Sub SolveSecondaryStream(stream As Stream, ByRef XA As Double, T As Double)

        stream.IsPrimaryStream = False

        Dim savT As Double = T
        Dim NodeLB As Node

        ' -- initialize Node0 equation values
        NodeLB = stream.Node0
        ' The solution model initialises the first node before any branch runs, so every branch
        ' starts from fresh Node0 equation values.
        mSolutionModel.InitializeNode0(NodeLB)

        Try

            Select Case stream.LBFLG    ' LBFLG
                Case SolutionModel.LBFLGS.Inflow
                    Select Case stream.RBFLG      ' RBFLG
                        Case SolutionModel.RBFLGS.Advance
                            Try
                                ' If an advance or readvance fails, the stream switches to FER
                                ' without touching this Timestep's RBFLG (primary False) and
                                ' recedes from the saved T.
                                AdvanceSecondaryStream(stream, XA, T)
                            Catch ex2 As Exception
                                T = savT
                                SwitchAdvanceToFER(stream, False)
                                RecessSecondaryStream(stream, T)
                            End Try
                        Case SolutionModel.RBFLGS.Readvance
                            Try
                                ReadvanceSecondaryStream(stream, XA, T)
                            Catch ex1 As Exception
                                T = savT
                                SwitchAdvanceToFER(stream, False)
                                RecessSecondaryStream(stream, T)
                            End Try
                        Case SolutionModel.RBFLGS.Runoff
                            RunoffSecondaryStream(stream, T)
                        Case SolutionModel.RBFLGS.Ponding
                            PondSecondaryStream(stream, T)
                        Case Else
                            RecessSecondaryStream(stream, T)
                    End Select
                Case SolutionModel.LBFLGS.NoInflow
                    Select Case stream.RBFLG      ' RBFLG
                        Case SolutionModel.RBFLGS.Advance
                            Try
                                AdvanceSecondaryStream(stream, XA, T)
                            Catch ex2 As Exception
                                T = savT
                                SwitchAdvanceToFER(stream, False)
                                ' clean up any shallow Ponded Nodes
                                NodeLB = stream.Node0
                                ' Leading nodes with Y below 0.001 are infiltrated and removed one
                                ' at a time until a deeper node becomes Node0. Recession runs only
                                ' if some node remains.
                                Do While NodeLB IsNot Nothing
                                    If Not (NodeLB.Y < 0.001) Then
                                        Exit Do
                                    End If
                                    NodeLB.InfiltrateAY()
                                    stream.RemoveFirstNodeAndCell()
                                    NodeLB = stream.Node0
                                Loop
                                If NodeLB IsNot Nothing Then
                                    RecessSecondaryStream(stream, T)
                                End If
                            End Try
                        Case SolutionModel.RBFLGS.Readvance
                            Try
                                ReadvanceSecondaryStream(stream, XA, T)
                            Catch
                                T = savT
                                SwitchAdvanceToFER(stream, False)
                                ' clean up any shallow Ponded Nodes
                                NodeLB = stream.Node0
                                Do While NodeLB IsNot Nothing
                                    If Not (NodeLB.Y < 0.001) Then
                                        Exit Do
                                    End If
                                    NodeLB.InfiltrateAY()
                                    stream.RemoveFirstNodeAndCell()
                                    NodeLB = stream.Node0
                                Loop
                                If NodeLB IsNot Nothing Then
                                    RecessSecondaryStream(stream, T)
                                End If
                            End Try
                        Case SolutionModel.RBFLGS.Runoff
                            RunoffSecondaryStream(stream, T)
                        Case SolutionModel.RBFLGS.Ponding
                            PondSecondaryStream(stream, T)
                        Case Else
                            RecessSecondaryStream(stream, T)
                    End Select

                Case Else
                    RecessSecondaryStream(stream, T)
            End Select
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Marks the stream as FER and clears its error. The message names Advance when the stream was
    ''' advancing and Readvance for any other flag. For the primary stream the Timestep flag
    ''' follows, and the message is copied onto the stream's last saved iteration so the switch
    ''' shows in the output.
    ''' </summary>
    Private Sub SwitchAdvanceToFER(stream As Stream, Optional primary As Boolean = True)
        stream.ErrCode = Stream.StreamErrorCodes.NoError
        If stream.RBFLG = SolutionModel.RBFLGS.Advance Then
            stream.ErrMsg = "Advance complete; switching to FER"
        Else      '  RBFLG = Readvance
            stream.ErrMsg = "Readvance complete; switching to FER"
        End If
        stream.RBFLG = SolutionModel.RBFLGS.FER
        If primary Then
            mRBFLG = stream.RBFLG
        End If
        mErrCode = stream.ErrCode
        mErrMsg = stream.ErrMsg
        Dim lastIteration As Stream = stream.GetLastIteration
        If lastIteration IsNot Nothing Then
            lastIteration.ErrMsg = stream.ErrMsg
        End If
    End Sub
    ''' <summary>
    ''' Adds a provisional tip node at XA, plus a cell joining it to the old last node, then calls
    ''' Stream.AdvanceByDXA up to MaxAttempts times, changing the trial distance and DT after each
    ''' error code. With limitToT, a success that would overshoot T is redone by DT to stop at T. On
    ''' any unrecovered failure the tip node and cell leave both lists, XA is restored and the error
    ''' is rethrown.
    ''' </summary>
    Private Sub AdvanceStreamToXA(stream As Stream, limitToT As Boolean, ByRef XA As Double, ByRef T As Double)

        Dim T1 As Double, T2 As Double       ' start and end time of the Advance
        Dim newNodeAdded As Boolean
        Dim DT As Double, DTearlier As Double, DXAtemp As Double, XAearlier As Double, DTest As Double
        Dim NodeLBEarlier As Node, NodeLBPenult As Node
        Const sMethod As String = ":AdvanceStreamToXA()"

        ' initialize DT
        ' -- Avg DT
        DTearlier = mEarlierTimestep.DT

        ' -- compute XAearlier
        XAearlier = 0.0R
        ' XAearlier is the earlier step's last node X, not its XA property, so it follows the node
        ' list rather than the stream tips.
        If mEarlierTimestep.LastNode IsNot Nothing Then
            XAearlier = mEarlierTimestep.LastNode.X
        End If

        ' -- compute DXAearlier
        DXAtemp = XAearlier
        If mEarlierTimestep.LastCell IsNot Nothing Then
            DXAtemp = mEarlierTimestep.LastCell.DXLR()
        End If

        ' -- identify starting flow and ponded depth from node at XA
        Dim NodeLB As Node = stream.Node0
        ' - Q and Y may be adjusted in routine call
        Dim q0 As Double = NodeLB.Q
        ' q0 and y0 are written back onto Node0 before each attempt, because EstimateStartingQsYs
        ' and failed solves may change them.
        Dim y0 As Double = NodeLB.Y
        Dim XA0 As Double = XA
        Dim DXA1 As Double = XA - XAearlier

        Dim NodeLBLast As Node, NodeRBPenult As Node
        Dim CellLast As Cell
        Dim NodeRB As Node = Nothing
        NodeLBLast = Nothing
        CellLast = Nothing

        newNodeAdded = False

        ' -- DT approximation
        DTest = mSolutionModel.AdvanceDT(stream, XA, T1, T2)
        DT = DTest

        ' initialize temp node at XA
        NodeLBLast = stream.LastNode
        ' The tip is seeded with the old last node's Q and Y, then adjusted by InitializeTipNode.
        ' qRB and yRB keep the adjusted values so an ExcessiveFER retry can put them back.
        NodeRB = New Node(Me, mPlat, XA)
        Dim qRB As Double = NodeLBLast.Q
        Dim yRB As Double = NodeLBLast.Y
        mSolutionModel.InitializeTipNode(NodeRB, qRB, yRB)
        qRB = NodeRB.Q
        yRB = NodeRB.Y
        ' The tip goes into both this Timestep's node list and the stream's. That is why the
        ' failure path removes it from both, along with the matching cell.
        mNodes.Add(NodeRB)
        stream.Nodes.Add(NodeRB)

        ' initialize RB Cell for LB Node
        stream.KRB += 1                     ' the new advancing Node
        NodeLBPenult = NodeLBLast
        NodeRBPenult = NodeRB
        NodeLBEarlier = NodeLBPenult.EarlierNode             ' corresponding upstream Node
        CellLast = New Cell(Me, NodeLBPenult, NodeRBPenult, NodeLBEarlier, Nothing)
        mCells.Add(CellLast)
        stream.Cells.Add(CellLast)
        CellLast.Stream = stream

        Try

            ' keep track of original iteration processes in case of error correction
            stream.SaveRW()

            ' perform iterations to establish DXA
            Dim Ddif As Double = XA - XAearlier
            Dim Dtemp As Double = 0.0R
            Dim DXAdif As Double = Ddif

            ' ITERATION STARTS HERE
            ' Iterating on DT to achieve DXA

            Dim iter As Integer
            For iter = 1 To MaxAttempts

                ' initialize RB Node
                Try
                    NodeRB.X = XA

                    ' find Q and Y at new position (LB Node did not change)
                    EstimateStartingQsYs(stream)

                    ' Q and Y of LB node before NodeRB was added
                    NodeLB.Q = q0
                    NodeLB.Y = y0

                    ' Attempt to Advance Stream (Primary Stream)
                    stream.AdvanceByDXA(T2, DT)
                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & stream.ErrMsg

                    ' The first attempt that does not throw ends the loop. mErrCode then holds
                    ' whatever the stream reported.
                    Exit For
                Catch ex As Exception

                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & ex.Message
                    Select Case mErrCode
                        Case Stream.StreamErrorCodes.InvalidParameter
                            Throw New Exception(mErrMsg)
                        Case Stream.StreamErrorCodes.TooSmallDT
                            ' A trial distance below 0.01 cannot shrink usefully, so the error
                            ' goes straight to the outer catch.
                            If Ddif < 0.01 Then
                                ' DXA cannot get any smaller
                                Throw New Exception(mErrMsg)
                            End If
                            DXAdif = Ddif
                            DT = DTest
                            T2 = T1 + DT
                        Case Stream.StreamErrorCodes.ExcessiveFER
                            ' At the inlet with positive Q, DXAdif moves only halfway toward the
                            ' current trial. In every ExcessiveFER case the tip's Q and Y go back
                            ' to their initialised values.
                            If 0.0R = NodeLB.X And 0.0R < NodeLB.Q Then
                                ' avoid oscillation; DXA can get too small
                                DXAdif = (Ddif + DXAdif) / 2.0R
                            End If
                            NodeRB.Q = qRB
                            NodeRB.Y = yRB
                        Case Stream.StreamErrorCodes.ExcessiveBER
                            ' At the inlet, and on attempts other than the second, DTest is halved
                            ' and DXAdif is set to the current trial, so the shared step below
                            ' also halves the distance. On the second attempt away from the inlet,
                            ' the first node is infiltrated to T1 and dropped, and the next node
                            ' becomes Node0; the outer catch restores it on failure.
                            If 0.0R = NodeLB.X And 0.0R < NodeLB.Q Then
                                ' avoid oscillation; DT changes and DXA does not
                                DXAdif = Ddif
                                DTest /= 2.0R
                            ElseIf 2 = iter Then
                                ' -- revert QLB and YLB to begining-of-Advance values
                                NodeLB.RevertRW()

                                ' -- infiltrate node 1, and then node 2 becomes node 1
                                NodeLB.InfiltrateY(T1)
                                stream.RemoveFirstNodeAndCell()
                                newNodeAdded = True

                                ' -- revert the values for the new node 1 to beggining-of-Advance values
                                NodeLB = stream.Node0
                                NodeLB.RevertRW()
                                mSolutionModel.InitializeNode0(NodeLB)
                            Else
                                DXAdif = Ddif
                                DTest /= 2.0R
                            End If
                            DT = DTest
                            T2 = T1 + DT
                        Case Else
                            DXAdif = (Ddif + DXAdif) / 2.0R
                            DT = DTest
                            T2 = T1 + DT
                    End Select
                End Try

                ' Every failed attempt ends here. The next trial distance is the midpoint of Dtemp
                ' and DXAdif, measured from XAearlier.
                Ddif = (Dtemp + DXAdif) / 2.0R
                XA = XAearlier + Ddif

            Next iter
            ' An error still present after the loop leads to one last AdvanceByDXA at distance
            ' Dtemp when Dtemp is positive. With Dtemp at 0, the error is rethrown.
            If mErrCode <> Stream.StreamErrorCodes.NoError Then
                If 0.0R < Dtemp Then

                    XA = XAearlier + Dtemp
                    ' initialize RB Node
                    NodeRB.X = XA

                    ' find Q and Y at new position (LB Node did not change)
                    EstimateStartingQsYs(stream)

                    ' Q and Y of LB node before NodeRB was added
                    NodeLB.Q = q0
                    NodeLB.Y = y0

                    DT = DTest
                    T2 = T1 + DT
                    stream.AdvanceByDXA(T2, DT)
                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & stream.ErrMsg
                Else

                    Throw New Exception(mErrMsg)

                End If
            End If

            ' A successful advance that stopped just short of T, within 0.2 percent of T2, is
            ' stretched to T. For example, T2 = 1000 and T = 1001.5 sets the stream time to
            ' 1001.5.
            If mErrCode = Stream.StreamErrorCodes.NoError AndAlso (T2 < T And T < T2 * 1.002R) Then
                T2 = T
                stream.SetT(T2)
            ElseIf mErrCode = Stream.StreamErrorCodes.NoError Then
                ' With limitToT, an advance that ends a full step before T stands, as does one
                ' within 0.1 percent at or past T. Otherwise the step is redone by DT: half the
                ' remaining time if a full DT would still fall short, or exactly the remaining
                ' time if not. For example, T1 1000, DT 60 and T 1100 give DT 50.
                If limitToT Then
                    If T1 + 2.0R * DT < T Then
                        ' Advance ended well before T
                    ElseIf T <= T2 And T2 < T * 1.001R Then
                        ' Advance ended close enough to T
                    Else
                        ' avoid overshooting T
                        Dim streamLast As Stream
                        Dim streamX As Stream
                        If T1 + DT < T Then
                            DT = (T - T1) / 2.0R
                            T2 = T1 + DT
                        Else
                            DT = T - T1
                            T2 = T1 + DT
                        End If
                        ' insert comment into the last Iteration added
                        streamLast = stream.RemoveLastIteration
                        If streamLast IsNot Nothing Then
                            streamX = stream.SaveIteration(streamLast)
                            streamX.ErrMsg = sMethod & " - Advance to XA overshot T; Advance to T instead"
                        End If

                        ' advance by DT
                        Try
                            ' If the DT-based redo throws, the tip goes back to XA and the
                            ' distance-based advance is repeated with the shortened DT.
                            stream.AdvanceByDT(T2, XA)
                            mErrCode = stream.ErrCode
                            mErrMsg = sMethod & " - " & stream.ErrMsg
                        Catch ex As Exception
                            ' Let DXA Advance take precedence when DT fails

                            ' initialize RB Node
                            NodeRB.X = XA

                            ' find Q and Y at new position (LB Node did not change)
                            EstimateStartingQsYs(stream)

                            ' Q and Y of LB node before NodeRB was added
                            NodeLB.Q = q0
                            NodeLB.Y = y0

                            stream.AdvanceByDXA(T2, DT)
                            mErrCode = stream.ErrCode
                            mErrMsg = sMethod & " - " & stream.ErrMsg
                        End Try
                    End If
                End If
            End If

        Catch ex As Exception
            ' Undoes this call in reverse order: a dropped first node is restored, stream values
            ' revert to the SaveRW snapshot, and the provisional tip node and cell are removed
            ' from the stream and from this Timestep.
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If

            ' A message that already starts with this method's tag is kept as it is, so nested
            ' failures are not tagged twice.
            If ex.Message.StartsWith(sMethod) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = sMethod & " - " & ex.Message
            End If

            If newNodeAdded Then
                stream.RestoreFirstNodeAndCell()
            End If

            stream.RevertRW()
            stream.RemoveLastNodeAndCell()
            mNodes.Remove(NodeRB)
            mCells.Remove(CellLast)
            XA = XA0

            Throw New Exception(mErrMsg)

        End Try

        ' -- update Timestep data
        T = T2

    End Sub
    ''' <summary>
    ''' Counterpart of AdvanceStreamToXA that fixes the end time and advances with
    ''' Stream.AdvanceByDT, using the same provisional tip node and cell. The first success is a
    ''' probe: its step is kept in DTtemp and the next attempt uses the midpoint with DTdif. With
    ''' limitToXA, an advance reaching past 99.9 percent of the starting XA is replaced by an
    ''' AdvanceByDXA to exactly that XA.
    ''' </summary>
    Private Sub AdvanceStreamToT(stream As Stream, limitToXA As Boolean, ByRef XA As Double, ByRef T As Double)

        Dim newNodeAdded As Boolean
        Const sMethod As String = ":AdvanceStreamToT()"

        ' -- identify starting flow and ponded depth from node at XA
        Dim NodeLB As Node = stream.Node0
        Dim q0 As Double = NodeLB.Q           ' - Q and Y may be adjusted in routine call
        Dim y0 As Double = NodeLB.Y
        Dim XA0 As Double = XA

        ' -- earlier Timestep
        Dim tstep As Timestep = stream.Timestep
        Dim earlierTimestep As Timestep = tstep.EarlierTimestep
        newNodeAdded = False
        Dim TearlierTimestep As Double = earlierTimestep.T
        Dim T0 As Double = T
        ' DT0 starts as the requested step. After an earlier FER step it is twice the earlier DT
        ' instead; for example, 2 x 30 = 60.
        Dim DT0 As Double = T0 - TearlierTimestep
        ' approximate a simple filling advance time
        If earlierTimestep.RBFLG = Srfr.SolutionModel.RBFLGS.FER Then DT0 = earlierTimestep.DT * 2.0R

        Dim NodeLBEarlier As Node        ' corresponding upstream Node
        Dim NodeLBPenult As Node
        Dim NodeRBPenult As Node
        Dim NodeLBLast As Node = stream.LastNode
        Dim CellLast As Cell

        ' initialize RB Node and add to nodes
        Dim NodeRB As New Node(Me, mPlat, XA)
        Dim qBRB As Double = NodeLBLast.Q
        Dim yBRB As Double = NodeLBLast.Y
        mSolutionModel.InitializeTipNode(NodeRB, qBRB, yBRB)
        mNodes.Add(NodeRB)
        stream.Nodes.Add(NodeRB)

        ' initialize RB Cell for LB Node
        stream.KRB += 1                     ' the new advancing Node
        NodeLBPenult = NodeLBLast
        NodeRBPenult = NodeRB
        NodeLBEarlier = NodeLBPenult.EarlierNode
        CellLast = New Cell(Me, NodeLBPenult, NodeRBPenult, NodeLBEarlier, Nothing)
        mCells.Add(CellLast)
        stream.Cells.Add(CellLast)
        CellLast.Stream = stream

        Try

            Dim Tdif As Double = T0 - TearlierTimestep
            Dim XAlast As Double = XA
            stream.SaveRW()
            Dim DTtemp As Double = 0.0R
            Dim DTdif As Double = DT0

            ' ITERATION STARTS HERE
            ' iterating on DT to achieve DXA

            Dim iter As Integer

            For iter = 1 To MaxAttempts

                Try
                    ' initialize RB Node
                    Tdif = T0 - TearlierTimestep
                    XAlast = XA
                    NodeRB.X = XA

                    ' find Q and Y at new position (LB Node did not change)
                    EstimateStartingQsYs(stream)

                    ' Q and Y of LB node before NodeRB was added
                    NodeLB.Q = q0
                    NodeLB.Y = y0

                    stream.AdvanceByDT(T0, XA)
                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & stream.ErrMsg
                    ' The first success stores its step in DTtemp, resets XA and retries at the
                    ' midpoint of DTtemp and DTdif; the next success exits. With no failure so far
                    ' both equal the same step, so the retry repeats it; for example, 60 and 60
                    ' give 60.
                    If DTtemp = 0.0R Then
                        ' save this value in case further iterations produce a hydraulic jump
                        DTtemp = Tdif
                        DT0 = (DTtemp + DTdif) / 2.0R
                        XA = XA0
                        T0 = TearlierTimestep + DT0
                    Else
                        Exit For
                    End If
                Catch ex As Exception
                    ' InvalidParameter and TooSmallDXA are fatal here. Any other code shortens DT0
                    ' and may drop the first node.
                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & ex.Message
                    Select Case mErrCode
                        Case Stream.StreamErrorCodes.InvalidParameter
                            Throw New Exception(mErrMsg)
                        Case Stream.StreamErrorCodes.TooSmallDXA
                            Throw New Exception(mErrMsg)
                    End Select
                    ' An ExcessiveBER after the first attempt, with Node0 away from X = 0,
                    ' infiltrates that node to the earlier step's T and drops it. newNodeAdded
                    ' lets the outer catch put it back.
                    If mErrCode = Stream.StreamErrorCodes.ExcessiveBER And 0.0R < NodeLB.X And 1 < iter Then
                        ' -- identified hydraulic jump
                        ' -- revert QLB and YLB to begining-of-Advance values
                        NodeLB.RevertRW()

                        ' -- infiltrate node 1, and then node 2 becomes node 1
                        NodeLB.InfiltrateY(TearlierTimestep)
                        stream.RemoveFirstNodeAndCell()
                        newNodeAdded = True

                        ' -- revert the values for the new node 1 to beggining-of-Advance values
                        NodeLB = stream.Node0
                        NodeLB.RevertRW()
                        mSolutionModel.InitializeNode0(NodeLB)
                    End If
                    ' Bisection: DTdif becomes the failed step and DT0 the midpoint with DTtemp.
                    ' For example, failing at 60 with DTtemp 0 tries 30, then 15.
                    DTdif = DT0
                    DT0 = (DTtemp + DTdif) / 2.0R

                    Dim NodeLast As Node = stream.ErrNode
                    ' When the failing node's Y went negative, a step is extrapolated from its two
                    ' earlier nodes: DTa = AY1 * DT1 / (AY2 - AY1). For example, AY 0.002 and
                    ' 0.003 with an earlier DT of 20 gives 0.002 * 20 / 0.001 = 40. That value is
                    ' used only if it lies above DTtemp + 0.1 and below DTdif.
                    If NodeLast IsNot Nothing AndAlso NodeLast.Y < 0.0R Then
                        ' --- estimate blowup (see appendix C in manual)
                        Dim dC1 As Node = NodeLast.EarlierNode
                        If dC1 IsNot Nothing Then
                            Dim dC2 As Node = dC1.EarlierNode
                            If dC2 IsNot Nothing Then
                                Dim DfA As Double = dC2.AY - dC1.AY
                                Dim DTc1 As Double = dC1.Timestep.DT
                                Dim DTa As Double = dC1.AY * DTc1 / DfA
                                ' -- bracket DT between DTtemp and DTdif
                                If DTtemp + 0.1 < DTa And DTa < DTdif Then
                                    DT0 = DTa
                                End If
                            End If
                        End If
                    End If
                    XA = XA0
                    T0 = TearlierTimestep + DT0
                End Try

                ' A step under 0.1 seconds ends the attempt with TooSmallDT, and the outer catch
                ' undoes the tip.
                If DT0 < 0.1R Then
                    mErrCode = Stream.StreamErrorCodes.TooSmallDT
                    mErrMsg = "DT to small; Advance has stopped"
                    Throw New Exception(mErrMsg)
                End If
            Next iter
            ' With a good step in DTtemp, the stream is rerun by DT from XAlast over Tdif, the
            ' values of the last attempt. Otherwise the error propagates.
            If mErrCode <> Stream.StreamErrorCodes.NoError Then
                If 0.0R < DTtemp Then

                    ' establish the last known DT
                    XA = XAlast
                    ' initialize RB Node
                    NodeRB.X = XA

                    ' find Q and Y at new position (LB Node did not change)
                    EstimateStartingQsYs(stream)

                    ' Q and Y of LB node before NodeRB was added
                    NodeLB.Q = q0
                    NodeLB.Y = y0
                    DT0 = Tdif
                    T0 = TearlierTimestep + DT0
                    stream.AdvanceByDT(T0, XA)
                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & stream.ErrMsg
                Else

                    Throw New Exception(mErrMsg)

                End If
            End If

            ' Restrict Advance to XA
            If limitToXA And mErrCode = Stream.StreamErrorCodes.NoError AndAlso XA0 * 0.999R < XA Then    ' avoid slight inaccuracies

                ' adjust output Iteration to Advance to XA0
                Dim streamLast As Stream = stream.RemoveLastIteration
                If streamLast IsNot Nothing Then
                    Dim streamX As Stream = stream.SaveIteration(streamLast)
                    If XA0 < XA Then
                        streamX.ErrMsg = sMethod & " - Advance By DT overshot XA; Advance to XA instead"
                    Else
                        streamX.ErrMsg = sMethod & " - Advance close enough to XA; Advance to XA instead"
                    End If
                End If
                ' revert back to the end of the last Advance
                XA = XA0
                ' initialize RB Node
                NodeRB.X = XA

                ' find Q and Y at new position (LB Node did not change)
                EstimateStartingQsYs(stream)

                ' set up to back up to value of QLB and YLB at time of failure
                NodeLB.Q = q0
                NodeLB.Y = y0
                Try
                    ' try to Advance to XA
                    stream.AdvanceByDXA(T0, DT0)
                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & stream.ErrMsg
                Catch ex As Exception
                    ' Advance by XA failed; Advance by DT
                    XA = XAlast
                    ' initialize RB Node
                    NodeRB.X = XA

                    ' find Q and Y at new position (LB Node did not change)
                    EstimateStartingQsYs(stream)

                    ' set up to back up to value of QLB and YLB at time of failure
                    NodeLB.Q = q0
                    NodeLB.Y = y0
                    DT0 = Tdif
                    T0 = TearlierTimestep + DT0
                    stream.AdvanceByDT(T0, XA)
                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & stream.ErrMsg
                End Try
            End If

        Catch ex As Exception
            ' Same cleanup as AdvanceStreamToXA: restore a dropped first node, revert stream
            ' values, and remove the provisional tip node and cell before rethrowing.
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If
            If ex.Message.StartsWith(sMethod) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = sMethod & " - " & ex.Message
            End If
            If newNodeAdded Then
                stream.RestoreFirstNodeAndCell()
            End If
            stream.RevertRW()
            stream.RemoveLastNodeAndCell()
            mNodes.Remove(NodeRB)
            mCells.Remove(CellLast)
            XA = XA0
            Throw New Exception(mErrMsg)
        End Try

        ' -- update Timestep data
        T = T0

    End Sub
    ''' <summary>
    ''' Solves runoff to a fixed end time with Stream.RunoffByDT, reverting to the SaveRW snapshot
    ''' before each attempt. Failures cut the step to a fraction of the failed one and apply
    ''' repairs: for a NoInflow ExcessiveBER, try the failing node's depletion time first, then drop
    ''' the first node; for an FER tip, drop the last node. A step under 0.1 ends the search.
    ''' </summary>
    Private Sub RunoffStreamToT(stream As Stream, ByRef T As Double)
        '
        '   Solve Runoff for the current Flood Irrigation Timestep
        '   Select DT = Increment
        '   Do Until T >= tf
        '       DT = T - T0
        '       Solve for Qj+1 and Yj+1
        '       Update ZgP(j+1), ZgS(j+1) and T(j+1)
        '   Loop
        Dim newNodeAdded As Boolean
        Dim DDT0 As Double
        Dim earlierTimestep As Timestep
        Dim newNodeTailAdded As Boolean
        Dim TearlierTimestep As Double
        Const sMethod As String = ":RunoffStreamToT()"
        Dim T0 As Double
        Dim NodeLB As Node, NodeRB As Node
        Dim q0 As Double, y0 As Double

        ' -- time update
        Dim tstep As Timestep = stream.Timestep
        earlierTimestep = tstep.EarlierTimestep
        TearlierTimestep = earlierTimestep.T
        T0 = T
        ' DDT0 is measured from the earlier Timestep's T; every retry rebuilds T0 as earlier T +
        ' DDT0.
        DDT0 = T0 - TearlierTimestep

        NodeLB = stream.Node0
        NodeRB = stream.LastNode
        newNodeAdded = False
        newNodeTailAdded = False
        y0 = NodeLB.Y
        q0 = NodeLB.Q

        Try

            stream.SaveRW()
            ' DT1 stays 0 in this method, so each failure makes the next step a fraction of the
            ' failed one. For example, 0.666 x 60 = 39.96 after ExcessiveBER or ExcessiveFER, and
            ' 0.6 x 60 = 36 for other codes.
            Dim DT1 As Double = 0.0R
            Dim DT2 As Double = DDT0

            Dim iter As Integer

            For iter = 1 To MaxAttempts

                Try
                    stream.RevertRW()
                    stream.RunoffByDT(T0, DDT0)
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg
                    Exit For

                Catch ex As Exception
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg
                    Select Case mErrCode
                        Case Stream.StreamErrorCodes.InvalidParameter
                            Throw New Exception(mErrMsg)
                        Case Stream.StreamErrorCodes.ExcessiveBER
                            ' -- LB influx of water turned rapidly to zero
                            ' -- iteratively compute smaller and smaller DT
                            DT2 = DDT0
                            DDT0 = (DT1 + DT2) * 0.666R

                            If stream.LBFLG = SolutionModel.LBFLGS.NoInflow Then
                                ' On the first attempt, the failing node's time to deplete Y
                                ' replaces the step when it ends sooner. For example, a failed 60
                                ' after T 1200 with depletion at 1230 gives a step of 30.
                                If iter = 1 Then
                                    ' -- look for a better value of DT
                                    Dim nodeErr As Node = stream.ErrNode()
                                    If nodeErr IsNot Nothing Then
                                        nodeErr.RevertRW()
                                        T0 = nodeErr.TimeToDepleteY
                                        ' - update the DT estimate, if it's reasonable
                                        If DT2 > T0 - TearlierTimestep Then
                                            DDT0 = T0 - TearlierTimestep
                                        End If
                                    End If
                                ElseIf iter = 3 Or (3 < iter And NodeRB.X = mPlat.Length) Then
                                    ' -- revert QLB and YLB to begining-of-Runoff values
                                    ' -- remove LB node and initialize the new first node
                                    NodeLB.RevertRW()
                                    ' The third attempt, or any later one once the tip sits at the
                                    ' plat length, infiltrates the first node to the earlier T and
                                    ' drops it. The new first node is reinitialised, and the
                                    ' removal is noted on the last saved iteration.
                                    NodeLB.InfiltrateY(TearlierTimestep)
                                    stream.RemoveFirstNodeAndCell()
                                    newNodeAdded = True

                                    ' -- revert the values for the new node 1 to beggining-of-Runoff values
                                    NodeLB = stream.Node0
                                    NodeLB.RevertRW()
                                    y0 = NodeLB.Y
                                    q0 = NodeLB.Q
                                    mSolutionModel.InitializeNode0(NodeLB)

                                    NodeLB.SaveRW()
                                    Dim streamLB As Stream = stream.GetLastIteration()
                                    If streamLB IsNot Nothing Then
                                        streamLB.ErrMsg &= "; Removed upstream Node"
                                    End If
                                ElseIf (MaxAttempts / 2.0R) < iter Then
                                    ' --- too many iterations, exit sub.
                                    mErrCode = Stream.StreamErrorCodes.OperationFailed
                                    ' Past half of MaxAttempts without these repairs, the method
                                    ' gives up with OperationFailed.
                                    Throw New Exception(mErrMsg)
                                End If
                            End If
                        Case Stream.StreamErrorCodes.ExcessiveFER
                            ' -- iteratively compute smaller and smaller DT
                            DT2 = DDT0
                            DDT0 = (DT1 + DT2) * 0.666R

                            ' With an FER tip, the first attempt may use the blow-up estimate
                            ' floored at 5 seconds. From the third attempt, or once a first node
                            ' was dropped, the tip node is infiltrated and removed instead.
                            If stream.RBFLG = SolutionModel.RBFLGS.FER Then
                                If iter = 1 Then
                                    Dim NodeLast As Node = stream.ErrNode
                                    If NodeLast IsNot Nothing Then
                                        If NodeLast.Y < 0.0R Then
                                            ' --- estimate blowup (see appendix C in manual)
                                            Dim dC1 As Node = NodeLast.EarlierNode
                                            If dC1 IsNot Nothing Then
                                                Dim dC2 As Node = dC1.EarlierNode
                                                If dC2 IsNot Nothing Then
                                                    Dim DfA As Double = dC2.AY - dC1.AY
                                                    Dim DTc1 As Double = dC1.Timestep.DT
                                                    ' For example, AY 0.0005 and 0.001 with an earlier
                                                    ' DT of 8 gives 0.0005 * 8 / 0.0005 = 8, above the
                                                    ' 5-second floor. It is used only when it lies
                                                    ' between DT1 + 1 and the failed step.
                                                    Dim DTa As Double = Math.Max(dC1.AY * DTc1 / DfA, 5.0R)
                                                    If DT1 + 1.0R < DTa And DTa < DT2 Then DDT0 = DTa
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    If (MaxAttempts / 2.0R) < iter Then
                                        ' -- too many iterations, exit sub.
                                        mErrCode = Stream.StreamErrorCodes.OperationFailed
                                        Throw New Exception(mErrMsg)
                                    End If
                                    If (3 <= iter) Or newNodeAdded Then
                                        NodeRB.RevertRW() ' alleviate Runoff reversals
                                        NodeRB.InfiltrateY(TearlierTimestep)
                                        stream.RemoveLastNodeAndCell()
                                        newNodeTailAdded = True

                                        NodeRB = stream.LastNode
                                        ' -- save Iteration associated with stream
                                        Dim streamRB As Stream = stream.GetLastIteration()
                                        If streamRB IsNot Nothing Then
                                            streamRB.ErrMsg &= "; Removed last Node"
                                        End If
                                    End If
                                End If
                            End If

                        Case Else
                            ' -- iteratively compute smaller and smaller DT
                            DT2 = DDT0
                            DDT0 = (DT1 + DT2) * 0.6R

                            ' --- estimate blowup (see appendix C in manual)
                            Dim NodeLast As Node = stream.ErrNode
                            If NodeLast IsNot Nothing AndAlso NodeLast.Y < 0.0R Then
                                Dim dC1 As Node = NodeLast.EarlierNode
                                If dC1 IsNot Nothing Then
                                    Dim dC2 As Node = dC1.EarlierNode
                                    If dC2 IsNot Nothing Then
                                        Dim DfA As Double = dC2.AY - dC1.AY
                                        Dim DTc1 As Double = dC1.Timestep.DT
                                        Dim DTa As Double = Math.Max(dC1.AY * DTc1 / DfA, 5.0R)
                                        If DT1 + 1.0R < DTa And DTa < DT2 Then
                                            DDT0 = DTa
                                        End If
                                    Else
                                        ' Without a second earlier node the step shrinks further,
                                        ' to 0.4 of the failed one.
                                        DDT0 = (DT1 + DT2) * 0.4R
                                    End If
                                End If
                            End If
                    End Select
                End Try

                ' recompute position T0
                T0 = TearlierTimestep + DDT0

                ' if DT gets too small - terminate solution below
                If DDT0 < 0.1R Then Exit For

            Next iter
            ' An error left after the loop, from exhausted attempts or a step under 0.1, reruns
            ' the last good step if one exists. With DT1 at 0 the error is rethrown.
            If mErrCode <> Stream.StreamErrorCodes.NoError Then
                If 0.0R < DT1 Then

                    ' establish the last known DT
                    stream.RevertRW()
                    DDT0 = DT1
                    T0 = TearlierTimestep + DDT0
                    stream.RunoffByDT(T0, DDT0)
                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & stream.ErrMsg
                Else
                    Throw New Exception(mErrMsg)
                End If
            End If


        Catch ex As Exception
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If
            If ex.Message.StartsWith(sMethod) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = sMethod & " - " & ex.Message
            End If
            ' A dropped first node is restored with its starting Q and Y before the stream reverts
            ' to its snapshot.
            If newNodeAdded Then
                stream.RestoreFirstNodeAndCell()
                NodeLB.Y = y0
                NodeLB.Q = q0
            End If
            stream.RevertRW()
            Throw New Exception(mErrMsg)
        End Try

        ' -- update Timestep data
        T = T0

    End Sub
    ''' <summary>
    ''' Solves ponding to T with Stream.PondByDT, setting the tip Q to 0 on each attempt. A success
    ''' over the full interval ends the loop. A shorter success is kept if recession has begun;
    ''' otherwise it becomes the lower bracket DT1 and the step grows toward DT2. Failures pull DT2
    ''' down, and steps under one second end the search.
    ''' </summary>
    Private Sub PondStreamToT(stream As Stream, ByRef T As Double)

        Const sMethod As String = ":PondStreamToT()"
        Dim iter As Integer
        Dim DT As Double
        Dim DT2 As Double
        Dim T2 As Double
        Dim Tearlier As Double

        ' -- earlier DT update
        Dim tstep As Timestep = stream.Timestep
        Dim earlierTimestep As Timestep = tstep.EarlierTimestep
        Tearlier = earlierTimestep.T
        T2 = T
        DT = T2 - Tearlier

        Try

        '   Solve Ponding for the current Flood Irrigation Timestep
        '   DT2 = Increment
        '   Do Until T >= tf
        '       Solve for Qj+1 and Yj+1
        '       Update ZgP(j+1), ZgS(j+1) and T(j+1)
        '   Loop
            stream.SaveRW()
            Dim DT1 As Double = 0.0R
            DT2 = DT

            ' ITERATION STARTS HERE

            For iter = 1 To MaxAttempts

                Try

                    stream.RevertRW()
                    ' -- compute new T value for attempts
                    Dim NodeRB As Node = stream.LastNode
                    NodeRB.Q = 0.0R
                    stream.PondByDT(T2, DT)
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg
                    ' DT equal to DT2 means the whole requested interval succeeded.
                    If DT = DT2 Then Exit For       ' this is the natural end of this Timestep
                    ' if Recession just started, it may only last for a small DT
                    If mSolutionModel.StreamHasRecession(stream) Then Exit For
                    ' After a third of MaxAttempts, a success without recession is accepted as it
                    ' is.
                    If MaxAttempts / 3.0R <= iter Then Exit For
                    DT1 = DT
                    Dim prevStream As Stream = stream.RemoveLastIteration
                    If prevStream IsNot Nothing Then
                        Dim stream2 As Stream = stream.SaveIteration(prevStream)
                        stream2.ErrMsg = sMethod & " - Too little recession"
                    End If

                Catch ex As Exception
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg
                    Select Case mErrCode
                        Case Stream.StreamErrorCodes.InvalidParameter
                            Throw New Exception(mErrMsg)
                        Case Else
                            ' A failure moves DT2 to the midpoint of itself and the failed step.
                            ' For example, a 100 step that fails retries at 50; a second failure
                            ' sets DT2 to 75 and retries at 37.5.
                            DT2 = (DT2 + DT) / 2.0R
                    End Select
                End Try

                DT = (DT1 + DT2) / 2.0R       ' take the average of successful and failed attempts

                T2 = Tearlier + DT

                If DT < 1.0R Then     ' one second time increments
                    Exit For
                End If
            Next iter

            ' An error after the loop reruns the last good step if one exists. Otherwise only
            ' ExcessiveBER is rethrown; other codes return with mErrCode set and T at the last
            ' attempted end.
            If mErrCode <> Stream.StreamErrorCodes.NoError Then
                If 0.0R < DT1 Then

                    stream.RevertRW()
                    DT = DT1
                    T2 = Tearlier + DT
                    stream.PondByDT(T2, DT)
                    mErrCode = stream.ErrCode
                    mErrMsg = sMethod & " - " & stream.ErrMsg
                ElseIf mErrCode = Stream.StreamErrorCodes.ExcessiveBER Then
                    Throw New Exception(mErrMsg)
                End If
            End If

        Catch ex As Exception
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If

            If ex.Message.StartsWith(sMethod) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = sMethod & " - " & ex.Message
            End If

            stream.RevertRW()

            Throw New Exception(mErrMsg)
        End Try

        ' -- update Timestep infiltration time
        T = T2

    End Sub
    ''' <summary>
    ''' Fallback used when a solver cannot converge. T drops to the earliest node depletion time and
    ''' is raised back to at least five seconds past the earlier step. Each stream node is then
    ''' infiltrated to that time and the state is saved as a NoError iteration. For example, earlier
    ''' T 1200, requested 1300 and depletion at 1220 and 1350 give 1220; depletion at 1202 gives
    ''' 1205.
    ''' </summary>
    Private Sub InfiltrateStreamToT(stream As Stream, ByRef T As Double)

        Dim T0 As Double

        ' - waiting Nodes have zero infiltration time
        ' - advancing Node may be easiest
        For Each node As Node In stream.Nodes
            T0 = node.TimeToDepleteY()
            If T > T0 Then
                T = T0
            End If
        Next

        ' -- update Timestep data
        If T < mEarlierTimestep.T + 5.0R Then T = mEarlierTimestep.T + 5.0R
        For Each node As Node In stream.Nodes
            node.InfiltrateToT(T)
        Next
        stream.SaveIteration(True)
        stream.ErrCode = Stream.StreamErrorCodes.NoError
        stream.ErrMsg = "Stream:Infiltrated to T"

    End Sub

    ''' <summary>
    ''' Chooses between advancing to a fixed position and advancing by time. At a distance
    ''' disturbance in the Continuum, or when the earlier step had at most one node, it advances to
    ''' XA. If that fails, it advances by time to five seconds past the earlier step. Otherwise it
    ''' compares the requested step with DTFER, the time the earlier advance rate would need to
    ''' cover the requested distance.
    ''' </summary>
    Private Sub AdvanceWithInflow(stream As Stream, ByRef XA As Double, ByRef T As Double)

        Const sMethod As String = ":AdvanceWithInflow()"
        Dim token As String = "Timestep" & sMethod

        Dim savXA As Double = XA
        Dim savT As Double = T
        Dim XAearlier As Double, DXAearlier As Double
        Dim DTearlier As Double, TearlierTimestep As Double

        With EarlierTimestep()
            ' Earlier position and T
            DXAearlier = .DXA
            DTearlier = .DT
            XAearlier = .XA
            TearlierTimestep = .T
        End With

        Dim tfa As Double
        tfa = T
        Try
            If mContinuum.ContainsDistDisturbance(XA) Then
                ' advance to XA - T is unknown
                Try
                    AdvanceStreamToXA(stream, True, XA, tfa)
                Catch ex3 As Exception
                    ' try advancing a little longer
                    tfa = TearlierTimestep + 5.0R
                    AdvanceStreamToT(stream, False, XA, tfa)
                End Try

            ElseIf EarlierTimestep.Nodes.Count <= 1 Then
                AdvanceStreamToXA(stream, True, XA, tfa)

            Else
                ' Advance is Active
                ' -- decide if FER is possible
                Dim dXa1a As Double = XA - XAearlier
                Dim DTa As Double
                DTa = tfa - TearlierTimestep
                ' DTFER scales the earlier DT by the distance ratio; for example, 4 requested
                ' after an earlier advance of 2 in 30 gives 60. A requested step under half of
                ' DTFER advances by time when the earlier advance was positive, and by distance
                ' otherwise.
                Dim DTFER As Double = dXa1a / DXAearlier * DTearlier

                If DTa * 2.0R < DTFER Then
                    ' -- perform Advance
                    Dim advancedByT As Boolean = True
                    Try
                        If 0.0R < DXAearlier Then
                            ' -- interpolate between nodes and advance by earlier DT
                            AdvanceStreamToT(stream, True, XA, tfa)
                        Else
                            ' -- interpolate between nodes and advance by earlier DXA
                            advancedByT = False
                            AdvanceStreamToXA(stream, True, XA, tfa)
                        End If
                    Catch ex2 As Exception
                        ' On failure, XA and the time are reset and the other method is tried
                        ' without limits. An ExcessiveFER or TooSmallDXA from the time-based
                        ' advance is rethrown instead.
                        XA = savXA
                        tfa = savT
                        If advancedByT Then
                            If stream.ErrCode = Stream.StreamErrorCodes.ExcessiveFER Or stream.ErrCode = Stream.StreamErrorCodes.TooSmallDXA Then
                                Throw New Exception(stream.ErrMsg)
                            End If
                            AdvanceStreamToXA(stream, False, XA, tfa)
                        Else
                            AdvanceStreamToT(stream, False, XA, tfa)
                        End If
                    End Try
                Else
                    Try
                        AdvanceStreamToXA(stream, True, XA, tfa)
                    Catch ex3 As Exception
                        ' try advancing a little longer
                        tfa = TearlierTimestep + 5.0R
                        AdvanceStreamToT(stream, False, XA, tfa)
                    End Try
                End If
            End If

        Catch ex As Exception

            ' Keeps an existing error code and tags the message with this method unless the tag is
            ' already there.
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If

            If ex.Message.StartsWith(token) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = token & " - " & ex.Message
            End If

            Throw New Exception(mErrMsg)
        End Try

        ' T takes the end time of whichever advance succeeded.
        T = tfa

    End Sub
    ''' <summary>
    ''' Picks a runoff step: SolutionModel.RunoffDT capped at 1800 (7.5 x 60 x 4), or a
    ''' caller-supplied DT ending at T. It then clips the step against T and runs RunoffStreamToT,
    ''' falling back to InfiltrateStreamToT if that throws. For a Drainback inlet the step is also
    ''' capped by DTdd, and the first node's Y is lowered from its earlier value.
    ''' </summary>
    Private Sub RunoffWithInflow(stream As Stream, ByRef T As Double, Optional ByRef DT As Double = 0.0R)

        Const sMethod As String = ":RunoffWithInflow()"
        Dim token As String = "Timestep" & sMethod
        Dim nodeLB As Node = stream.Node0

        ' -- initial estimate of time duration of timestep
        Dim T1 As Double, T2 As Double

        If DT = 0.0R Then     ' avoid DT accumulation
            DT = mSolutionModel.RunoffDT(stream, T1, T2)
            If DT > 7.5R * 60 * 4 Then       ' 30 minutes
                DT = 7.5R * 60 * 4
            End If
        Else
            T2 = T
            T1 = T - DT
        End If

        ' -- update node values for Drainback (one Node tail force, no infiltration)
        If stream.LBFLG = SolutionModel.LBFLGS.Drainback Then
            Dim DTdd As Double = mInflow.DTdd()
            If DT > DTdd Then
                DT = DTdd
                T2 = T1 + DT
            End If

            Dim dYdTdd As Double = mInflow.dYdTdd()
            ' --- since the drainback node is not infiltrating, there is a direct conversion
            ' --- between the time change for that node and its depth change,
            ' --- which was dYdTdd.
            nodeLB.Y = Math.Max(nodeLB.EarlierNode.Y - (dYdTdd * DT), mSolutionModel.Ymin)
            nodeLB.Q = nodeLB.EarlierNode.Q

        End If

        ' A step that leaves more than another full step before T stands. One that would end
        ' within the last full step becomes half the remaining time. Otherwise the step ends
        ' exactly at T. For example, T1 1000, DT 60 and T 1100 give DT 50 and T2 1050.
        If T1 + 2.0R * DT < T Then
            ' -- DT is OK, do nothing
        ElseIf T1 + DT < T Then
            DT = (T - T1) / 2.0R
            T2 = T1 + DT
        Else
            T2 = T
        End If

        Try
            Dim savT2 As Double = T2
            Try
                RunoffStreamToT(stream, T2)
            Catch
                T2 = savT2
                InfiltrateStreamToT(stream, T2)
            End Try
            mErrCode = stream.ErrCode
            mErrMsg = token & stream.ErrMsg
        Catch ex As Exception
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If
            If ex.Message.StartsWith(token) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = token & " - " & ex.Message
            End If

            Throw New Exception(mErrMsg)
        End Try

        T = T2

    End Sub
    ''' <summary>
    ''' Same structure as RunoffWithInflow, but the step comes from SolutionModel.PondDT and the
    ''' solve from PondStreamToT; there is no caller-supplied DT.
    ''' </summary>
    Private Sub PondWithInflow(stream As Stream, ByRef T As Double)

        Const sMethod As String = ":PondWithInflow()"
        Dim token As String = "Timestep" & sMethod

        Dim nodeLB As Node = stream.Node0

        ' -- initial estimate of time duration of timestep
        Dim T1 As Double, T2 As Double, DT As Double
        DT = mSolutionModel.PondDT(stream, T1, T2)
        If DT > 7.5R * 60.0R * 4.0R Then       ' 30 minutes
            DT = 7.5R * 60.0R * 4.0R
        End If

        ' -- update node values for Drainback (one Node tail force, no infiltration)
        If stream.LBFLG = SolutionModel.LBFLGS.Drainback Then
            Dim DTdd As Double = mInflow.DTdd()
            If DT > DTdd Then
                DT = DTdd
                T2 = T1 + DT
            End If

            Dim dYdTdd As Double = mInflow.dYdTdd()
            nodeLB.Y = Math.Max(nodeLB.EarlierNode.Y - (dYdTdd * DT), mSolutionModel.Ymin)
            nodeLB.Q = nodeLB.EarlierNode.Q

        End If

        If T1 + 2.0R * DT < T Then
            ' -- DT is OK, do nothing
        ElseIf (T1 + DT) < T Then
            DT = (T - T1) / 2.0R
            T2 = T1 + DT
        Else
            T2 = T
        End If

        Try
            Dim savT2 As Double = T2
            Try
                PondStreamToT(stream, T2)
            Catch
                T2 = savT2
                InfiltrateStreamToT(stream, T2)
            End Try
            mErrCode = stream.ErrCode
            mErrMsg = token + stream.ErrMsg

        Catch ex As Exception
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If

            If ex.Message.StartsWith(token) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = token & " - " & ex.Message
            End If

            Throw New Exception(mErrMsg)
        End Try

        ' -- update Timestep data
        T = T2

    End Sub
    ''' <summary>
    ''' Bisects the FER step between DT1 and DT2. Each attempt runs RunoffByDT from the earlier T
    ''' and then conserves mass. DV is the earlier step's VY + VZ plus Qin over the step, minus the
    ''' new VY + VZ, and AdjustSurfaceVolume puts DV back on the surface. The result is then clipped
    ''' against T.
    ''' </summary>
    Private Sub FERwithInflow(stream As Stream, ByRef XA As Double, ByRef T As Double)
        '
        '   Solve FlowEndRecession for the current Flood Irrigation Timestep
        '   Based on Runoff; adjusts the surface volume to conserve mass
        '
        Const sMethod As String = ":FERwithInflow()"
        Dim token As String = "Timestep" & sMethod
        Dim iter As Integer, CellCount As Integer, NodeCount As Integer, xc As Cell
        NodeCount = stream.Nodes.Count
        CellCount = stream.Cells.Count
        ' A stream without cells cannot run; the exception goes to the outer catch, which tags and
        ' rethrows it.
        If CellCount <= 0 Then
            mErrMsg = "Stream contains no Cells"
            Throw New Exception(mErrMsg)
        End If

        Dim nodeLB1 As Node = stream.Node1
        Dim nodeRB As Node = stream.LastNode
        Dim nodeRBPenult As Node = nodeRB.EarlierNode
        xc = stream.LastCell
        Dim DDT0 As Double, T0 As Double, DT1 As Double, DT2 As Double, T1 As Double
        Dim iter2 As Integer
        Dim Vcl As Double, Vcr As Double, Vcl0 As Double, Vcr0 As Double, VOut As Double, DV As Double

        Try
            stream.SaveRW()
            DT1 = 0.0R
            ' -- FER DT is typically small - approximately twice that of earlier DT
            DT2 = 60.0R
            ' For example, after an FER step with DT 20 the bound is 80. Without a prior FER step
            ' it is 60.
            If mEarlierTimestep.RBFLG = SolutionModel.RBFLGS.FER Then DT2 = Math.Min(mEarlierTimestep.DT * 4.0R, 120.0R)
            T0 = mEarlierTimestep.T

            ' ITERATION STARTS HERE
            iter2 = 0

            For iter = 1 To MaxAttempts

                Try
                    ' -- restore original values back for a new iteration, add new time increment
                    stream.RevertRW()
                    ' DT1 stays 0 and each failure sets DT2 to the failed step, so attempts run at
                    ' half, a quarter and an eighth of the bound; for example, 30, 15 and 7.5.
                    DDT0 = (DT1 + DT2) / 2.0R
                    T1 = T0 + DDT0

                    stream.RunoffByDT(T1, DDT0)
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg

                    ' volume conservation
                    Vcl0 = mEarlierTimestep.VY
                    Vcr0 = mEarlierTimestep.VZ
                    Vcl = VY()
                    Vcr = VZ()
                    VOut = Qin() * DDT0
                    ' For example, earlier VY 2.0 and VZ 1.0, Qin 0.0016 over 30 (0.048), and new
                    ' VY 1.9 and VZ 1.1 give DV = 3.048 - 3.0 = 0.048.
                    DV = Vcl0 + Vcr0 + VOut - (Vcl + Vcr)

                    stream.AdjustSurfaceVolume(DV)
                    ' Recompute Volume model outputs
                    Vcl = VY()
                    Vcr = VZ()
                    DV = Vcl0 + Vcr0 + VOut - (Vcl + Vcr)
                    Exit For

                Catch ex As Exception
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg
                    Select Case mErrCode
                        Case Stream.StreamErrorCodes.InvalidParameter
                            Throw New Exception(mErrMsg)
                    End Select
                    iter2 += 1
                    ' A second failure in a row would rerun a positive DT1. With DT1 at 0, the tip
                    ' node is reverted, infiltrated to the earlier T and removed, the new tip is
                    ' reinitialised, and the failure count restarts.
                    If 1 < iter2 Then
                        If 0.0R < DT1 Then
                            ' -- restore original values back, use last known good time increment
                            stream.RevertRW()
                            DDT0 = DT1
                            T1 = T0 + DDT0
                            stream.RunoffByDT(T1, DDT0)
                            mErrCode = stream.ErrCode
                            mErrMsg = token & " - " & stream.ErrMsg

                            Vcl0 = mEarlierTimestep.VY
                            Vcr0 = mEarlierTimestep.VZ
                            Vcl = VY()
                            Vcr = VZ()
                            VOut = Qin() * DDT0
                            DV = Vcl0 + Vcr0 + VOut - (Vcl + Vcr)
                            stream.AdjustSurfaceVolume(DV)
                            Exit For
                        End If
                        ' -- revert RB node to begining-of-Runoff values and remove it
                        nodeRB.RevertRW()
                        nodeRB.InfiltrateY(T0)
                        stream.RemoveLastNodeAndCell()

                        ' -- revert the values for the new last node to beggining-of-Runoff values
                        nodeRB = stream.LastNode
                        nodeRB.RevertRW()
                        mSolutionModel.InitializeTipNode(nodeRB, nodeRB.Q, nodeRB.Y)
                        nodeRB.SaveRW()

                        ' -- save Iteration associated with stream
                        Dim streamLB As Stream = stream.GetLastIteration
                        If streamLB IsNot Nothing Then
                            streamLB.ErrMsg &= " - Removing last Node/Cell"
                        End If
                        iter2 = 0
                    End If
                    DT2 = DDT0
                End Try

            Next iter

            If mErrCode = Stream.StreamErrorCodes.NoError Then
                Dim savT1 As Double = T1
                Dim savDDT0 As Double = DDT0

                '   CHECK LIMITS ON TIME AND IDENTIFY WHICH ONE IS ACHIEVED FIRST
                If T0 + 2.0R * DDT0 < T Then
                    T = T1
                    Return
                End If
                If T <= T1 And T1 < T * 1.001R Then
                    T = T1
                    Return
                End If

                If T0 + DDT0 < T Then
                    DDT0 = (T - T0) / 2.0R
                    T1 = T0 + DDT0
                Else
                    DDT0 = T - T0
                    T1 = T
                End If

                ' insert comment into the last Iteration added
                Dim curStream As Stream = stream.RemoveLastIteration
                If curStream IsNot Nothing Then
                    Dim savStream As Stream = stream.SaveIteration(curStream)
                    savStream.ErrMsg = token & " - Advancing time overshot T; Advance to T instead"
                End If

                Try
                    stream.RunoffByDT(T1, DDT0)
                    mErrCode = stream.ErrCode
                    mErrMsg = token & " - " & stream.ErrMsg
                Catch ex As Exception
                    ' -- restore the last successful time increment
                    stream.RevertRW()
                    T1 = savT1
                    DDT0 = savDDT0
                    stream.RunoffByDT(T1, DDT0)
                    mErrCode = stream.ErrCode
                    mErrMsg = token & " - " & stream.ErrMsg
                End Try
            End If

            T = T1
        Catch ex As Exception
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If

            If ex.Message.StartsWith(token) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = token & " - " & ex.Message
            End If

            Throw New Exception(mErrMsg)

        End Try

    End Sub
    ''' <summary>
    ''' Extends the stream with the next existing node and cell of this Timestep instead of creating
    ''' new ones; with no next node it switches to Advance and delegates. After AdvanceByDXA, a step
    ''' longer than ten times the Irrigation's average first-advance DT is rejected; the limit is
    ''' scaled up when inflow has fallen. A readvance overshooting T becomes a runoff to T without
    ''' the new node.
    ''' </summary>
    Private Sub ReadvanceWithInflow(stream As Stream, ByRef XA As Double, ByRef T As Double)

        Const sMethod As String = ":ReadvanceWithInflow()"
        Dim token As String = "Timestep" & sMethod

        Dim T0 As Double, T1 As Double
        Dim newNodeAdded As Boolean
        Dim DT As Double, DTr As Double
        Dim nodeLB As Node = stream.Node0
        Dim nodeLBLast As Node
        Dim savXA As Double
        Dim cellLB As Cell
        Dim nodeLast As Node
        Dim Qcp As Double     ' inflow rate per furrow after the last node advanced
        Dim q0 As Double = nodeLB.Q
        Dim y0 As Double = nodeLB.Y
        nodeLBLast = stream.LastNode
        Dim Tnext As Double = nodeLBLast.Tadv + 1.0R
        Qcp = mInflow.InflowRate(Tnext)
        Qcp /= mPlat.FurrowsPerSet
        savXA = XA
        newNodeAdded = False

        ' initialize R-node at the next position
        nodeLast = stream.LastNode
        Dim cellRB As Cell
        Dim nodeRB As Node = NextNode(nodeLast)
        If nodeRB Is Nothing Then
            stream.RBFLG = SolutionModel.RBFLGS.Advance
            AdvanceWithInflow(stream, XA, T)
            Return
        End If
        Dim qRB As Double = nodeLast.Q
        Dim yRB As Double = nodeLast.Y
        mSolutionModel.InitializeTipNode(nodeRB, qRB, yRB)
        qRB = nodeRB.Q
        yRB = nodeRB.Y
        stream.Nodes.Add(nodeRB)

        ' initialize RB Cell for LB Node
        stream.KRB += 1                     ' the new advancing Node
        ' cellRB starts as the first cell of the Timestep and is used only when the stream has no
        ' cell. Otherwise the cell after the stream's last cell is appended.
        cellRB = Cell0()
        cellRB.Stream = stream
        cellLB = stream.LastCell
        If cellLB Is Nothing Then
            cellLB = cellRB
            cellLB.Stream = stream
        Else
            cellRB = NextCell(cellLB)
            cellRB.Stream = stream
        End If
        stream.Cells.Add(cellRB)

        ' estimate
        EstimateStartingQsYs(stream)
        nodeLB.Q = q0
        nodeLB.Y = y0
        nodeRB.Q = qRB
        nodeRB.Y = yRB

        ' ReadvanceDT supplies the step and fills T0 and T1 ByRef; T1 is then rebuilt as T0 + DT.
        DTr = mSolutionModel.ReadvanceDT(stream, XA, T0, T1)
        DT = DTr / 1.0R
        T1 = T0 + DT

        Try
            stream.AdvanceByDXA(T1, DT)
            mErrCode = stream.ErrCode
            mErrMsg = stream.ErrMsg

            ' take the average advanced DT as most typical
            Dim avgAdvDT As Double = mIrrigation.DTavg1stAdvance
            ' match the expected advance DT from the 1st advance
            Dim Qin1 As Double = mIrrigation.Timesteps(1).Qin()
            Dim QinNow As Double = Qin()
            Dim qr As Double = 1.0R
            ' qr raises the limit when inflow has dropped. For example, Timesteps(1).Qin 0.002
            ' against 0.001 now gives qr 2; with an average first-advance DT of 20, the limit
            ' becomes 20 x 2 x 10 = 400.
            If Qin1 > QinNow Then qr = Qin1 / QinNow
            If avgAdvDT * qr * 10.0R < DT Then
                ' This is not a good selection
                Throw New Exception("DT too long")
            End If
            XA = nodeRB.X
            ' If T falls within one step after T1, the stream time is stretched to T. If T falls
            ' inside this step, a stream of under five nodes starting at the inlet with positive Q
            ' is cut back to T. Any other stream drops the new node and runs a runoff to T, with
            ' RBFLG set to FER during the call and restored to Readvance afterwards.
            If T1 < T And T < T1 + DT Then
                T1 = T
                stream.SetT(T1)
            ElseIf T0 < T And T < T1 Then
                If 0.0R = nodeLB.X And 0.0R < nodeLB.Q And stream.Nodes.Count < 5 Then
                    T1 = T
                    stream.SetT(T1)
                Else
                    Dim curStream As Stream = stream.RemoveLastIteration
                    If curStream IsNot Nothing Then
                        Dim savStream As Stream = stream.SaveIteration(curStream)
                        savStream.ErrMsg = token & " - Readvance to XA overshot T; Advance to T instead"
                    End If
                    ' -- restore original values back
                    stream.LoadFromEarlier(-1, -1)
                    nodeLB.Q = q0
                    nodeLB.Y = y0
                    If Not newNodeAdded Then
                        newNodeAdded = True
                        stream.RemoveLastNodeAndCell()
                    End If
                    T1 = T
                    DT = T1 - T0
                    stream.RBFLG = SolutionModel.RBFLGS.FER
                    stream.RunoffByDT(T1, DT)
                    stream.RBFLG = SolutionModel.RBFLGS.Readvance

                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg

                    XA = nodeLast.X
                End If
            End If
        Catch ex As Exception

            ' Reloads the earlier values, restores Node0's Q and Y, removes the appended node and
            ' cell once, and restores XA before rethrowing.
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If

            If ex.Message.StartsWith(token) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = token & " - " & ex.Message
            End If

            stream.LoadFromEarlier(-1, -1)
            nodeLB.Q = q0
            nodeLB.Y = y0
            If Not newNodeAdded Then
                newNodeAdded = True
                stream.RemoveLastNodeAndCell()
            End If
            XA = savXA
            Throw New Exception(mErrMsg)
        End Try

        T = T1

    End Sub

    ''' <summary>
    ''' Advance when the inlet supplies no flow. Right after inflow ends, the step limit is half the
    ''' average step so far; later it is 1.1 times the earlier DT. When ZeroInertiaRecession allows,
    ''' Stream.ZiUpstreamRecession runs first and a replacement stream built from KLB + mMaxK + 1
    ''' and KRB advances by time; its iterations are copied back. Otherwise the stream advances by
    ''' time, then by distance.
    ''' </summary>
    Private Sub AdvanceWhileInletRecedes(stream As Stream, ByRef XA As Double, ByRef T As Double)

        Dim DTAdv As Double
        Const sMethod As String = ":AdvanceWhileInletRecedes()"
        Dim savXA As Double, savT As Double
        Dim TLTimestep As Double, dtForward As Double

        savXA = XA
        savT = T

        ' -- earlier Timestep
        TLTimestep = mEarlierTimestep.T

        dtForward = T
        If mEarlierTimestep.LBFLG = SolutionModel.LBFLGS.Inflow Then
            ' -- Time based on average advance for all timesteps
            mAvgAdvDT = TLTimestep / TimestepNumber
            DTAdv = mAvgAdvDT / 2.0R
        Else
            DTAdv = mEarlierTimestep.DT * 1.1R
        End If
        ' -- bracket maximum value
        If dtForward > TLTimestep + DTAdv Then dtForward = TLTimestep + DTAdv

        ' -- Zero Inertia - a special case
        Dim ziSolved As Boolean = False
        ' A failing ZiUpstreamRecession clears mZIRecession and reverts the stream, so the
        ' ordinary path below runs and later calls skip zero inertia.
        If ZeroInertiaRecession() Then

            Dim ziStarted As Boolean = True
            Try
                ' Save the stream state before shooting outside of current time step
                stream.SaveRW()
                stream.ZiUpstreamRecession(dtForward, DTAdv, mMaxK, mMaxKMax, mYcutoff, mSfdifR, mSfdifL, mZIRecession, mShoot1)
            Catch ex As Exception
                mZIRecession = False
                stream.RevertRW()
                ziStarted = False
            End Try

            If ziStarted Then
                T = dtForward
                ' Zero Inertia chewed up all nodes above Downstream Key node
                Dim stream2 As New Stream(Me, stream.StreamNo, stream.KLB + mMaxK + 1, stream.KRB, mSolutionModel)
                stream2.LBFLG = SolutionModel.LBFLGS.NoInflow
                stream2.RBFLG = SolutionModel.RBFLGS.Advance
                AdvanceStreamToT(stream2, False, XA, T)

                ' update the stream using iterations from new stream
                For Each stream1 As Stream In stream2.Iterations
                    stream.SaveIteration(stream1)
                Next
                ziSolved = True
            End If
        End If

        If Not ziSolved Then

            Dim desc As String = "Timestep" & sMethod
            Try
                AdvanceStreamToT(stream, True, XA, dtForward)
                mErrCode = stream.ErrCode
                mErrMsg = desc & " - " & stream.ErrMsg
                T = dtForward
            Catch ex As Exception
                ' If advancing by time fails, XA and T are restored and the stream advances by
                ' distance without a time limit. A second failure is rethrown with this method's
                ' tag.
                XA = savXA
                T = savT
                Try
                    AdvanceStreamToXA(stream, False, XA, T)
                Catch ex2 As Exception
                    If mErrCode = Stream.StreamErrorCodes.NoError Then
                        mErrCode = Stream.StreamErrorCodes.OperationFailed
                    End If
                    If ex2.Message.StartsWith(desc) Then
                        mErrMsg = ex2.Message
                    Else
                        mErrMsg = desc & " - " & ex2.Message
                    End If
                    Throw New Exception(mErrMsg)
                End Try
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Zero-inertia variant of runoff. The RunoffDT step, capped at 1800, drives
    ''' ZiUpstreamRecession to T2. A replacement NoInflow/Runoff stream then runs RunoffWithInflow
    ''' with that DT supplied, which places its end exactly at T2. Without zero inertia this is
    ''' plain RunoffWithInflow.
    ''' </summary>
    Private Sub RunoffWhileInletRecedes(stream As Stream, ByRef T As Double)

        Dim T1 As Double, T2 As Double
        Dim ziSolved As Boolean = False

        If ZeroInertiaRecession() Then

            ' -- Work with the Runoff time increment
            Dim DT0 As Double = mSolutionModel.RunoffDT(stream, T1, T2)
            If DT0 > 7.5R * 60.0R * 4.0R Then       ' 30 minutes
                DT0 = 7.5R * 60.0R * 4.0R
            End If
            Dim ziStarted As Boolean = True
            Try
                ' Save the stream state before shooting outside of current time step
                stream.SaveRW()
                stream.ZiUpstreamRecession(T2, DT0, mMaxK, mMaxKMax, mYcutoff, mSfdifR, mSfdifL, mZIRecession, mShoot1)
            Catch ex As Exception
                mZIRecession = False
                stream.RevertRW()
                ziStarted = False
            End Try

            If ziStarted Then
                T = T2
                ' Zero Inertia chewed up all nodes above Downstream Key node
                Dim stream2 As New Stream(Me, stream.StreamNo, stream.KLB + mMaxK + 1, stream.KRB, mSolutionModel)
                stream2.LBFLG = SolutionModel.LBFLGS.NoInflow
                stream2.RBFLG = SolutionModel.RBFLGS.Runoff
                RunoffWithInflow(stream2, T, DT0)

                ' update the stream using iterations from new stream
                For Each tstream As Stream In stream2.Iterations
                    stream.SaveIteration(tstream)
                Next
                ziSolved = True
            End If
        End If

        If Not ziSolved Then

            RunoffWithInflow(stream, T)

        End If

    End Sub
    ''' <summary>
    ''' On a sloped plat (average slope above 0.00001 at T), or when the earlier step's LBFLG was
    ''' not NoInflow, ponding is solved as with inflow. Only a level plat whose earlier step was
    ''' already NoInflow uses PondWithRecession.
    ''' </summary>
    Private Sub PondWhileInletRecedes(stream As Stream, ByRef T As Double)

        If 0.00001 < mPlat.S0avg(T) Then
            PondWithInflow(stream, T)
        ElseIf mEarlierTimestep.LBFLG = SolutionModel.LBFLGS.NoInflow Then
            ' -- zero slope case
            PondWithRecession(stream, T)
        Else
            PondWithInflow(stream, T)
        End If

    End Sub
    ''' <summary>
    ''' Zero-inertia variant of FER with a fixed 10-second step. ZiUpstreamRecession runs to earlier
    ''' T + 10, and FERwithRecession then recedes a replacement stream. Otherwise FERwithRecession
    ''' runs on the stream itself.
    ''' </summary>
    Private Sub FERwhileInletRecedes(stream As Stream, ByRef T As Double)

        Dim ziSolved As Boolean = False

        ' -- Zero Inertia - a special case
        If ZeroInertiaRecession() Then

            Dim DT As Double, DXAx As Double
            Dim DTearlier As Double = mEarlierTimestep.T
            DXAx = 10.0R
            DT = DTearlier + DXAx
            Dim ziStarted As Boolean = True
            Try
                ' Save the stream state before shooting outside of current time step
                stream.SaveRW()
                stream.ZiUpstreamRecession(DT, DXAx, mMaxK, mMaxKMax, mYcutoff, mSfdifR, mSfdifL, mZIRecession, mShoot1)
            Catch ex As Exception
                mZIRecession = False
                stream.RevertRW()
                ziStarted = False
            End Try

            If ziStarted Then
                T = DT
                ' Zero Inertia chewed up all nodes above Downstream Key node
                Dim stream2 As New Stream(Me, stream.StreamNo, stream.KLB + mMaxK + 1, stream.KRB, mSolutionModel)
                stream2.LBFLG = SolutionModel.LBFLGS.NoInflow
                stream2.RBFLG = SolutionModel.RBFLGS.FER

                FERwithRecession(stream2, T)

                For Each tstream As Stream In stream2.Iterations
                    stream.SaveIteration(tstream)
                Next
                ziSolved = True
            End If
        End If

        If Not ziSolved Then

            FERwithRecession(stream, T)

        End If

    End Sub

    ''' <summary>
    ''' Advance while the inlet drains back. The step limit is chosen as in
    ''' AdvanceWhileInletRecedes, capped by DTdd, and T is limited to earlier T plus that limit. The
    ''' first node's Y falls at the drainback rate. The target is halfway between the earlier tip
    ''' and XA, reached by time; for example, 40 and 50 give 45. At a distance disturbance it
    ''' advances to the full XA when the earlier DXA is at least half the requested gain.
    ''' </summary>
    Private Sub AdvanceWithDrainback(stream As Stream, ByRef XA As Double, ByRef T As Double)

        Dim token As String = "Timestep:AdvanceWithDrainback()"

        Try

            ' -- use avg advance dt as the max interval for a drainback Advance
            Dim DTAdv As Double, DTdd As Double, dtAdvance As Double, dYdTdd As Double
            Dim TLTimestep As Double = mEarlierTimestep.T
            Dim XARlast As Double
            Dim nodeLB As Node = stream.Node0

            If mEarlierTimestep.LBFLG = SolutionModel.LBFLGS.Inflow Then
                mAvgAdvDT = TLTimestep / TimestepNumber
                DTAdv = mAvgAdvDT / 2.0R
            Else
                ' -- time based on the earlier timestep
                DTAdv = mEarlierTimestep.DT * 1.1R
            End If

            ' -- update node values for Drainback (one Node tail force, no infiltration)
            DTdd = mInflow.DTdd()
            If DTAdv > DTdd Then DTAdv = DTdd
            If T > TLTimestep + DTAdv Then T = TLTimestep + DTAdv

            dYdTdd = mInflow.dYdTdd()
            ' --- since the drainback node is not infiltrating, there is a direct conversion
            ' --- between the time change for that node and its depth change,
            ' --- which was dYdTdd.
            nodeLB.Y = Math.Max(nodeLB.EarlierNode.Y - (dYdTdd * DTAdv), mSolutionModel.Ymin)
            nodeLB.Q = nodeLB.EarlierNode.Q
            XARlast = mEarlierTimestep.LastNode.X
            dtAdvance = XA - XARlast

            ' -- Advance to XA until it works
            If mContinuum.ContainsDistDisturbance(XA) Then
                If mEarlierTimestep.DXA < dtAdvance / 2.0R Then
                    XA = XARlast + dtAdvance / 2.0R
                    AdvanceStreamToT(stream, False, XA, T)
                Else
                    AdvanceStreamToXA(stream, False, XA, T)
                End If
            Else
                XA = XARlast + dtAdvance / 2.0R
                AdvanceStreamToT(stream, False, XA, T)
            End If

            mErrCode = stream.ErrCode
            mErrMsg = token & " - " & stream.ErrMsg
        Catch ex As Exception
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If
            If ex.Message.StartsWith(token) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = token & " - " & ex.Message
            End If
            Throw New Exception(mErrMsg)
        End Try
    End Sub
    ''' <summary>
    ''' Advance while the upstream end recedes. The end time is limited to earlier T plus the last
    ''' two DT values summed, or the earlier DT + 1 when no step precedes the earlier one. Away from
    ''' distance disturbances, XA is capped at 1.5 earlier DXA beyond the earlier XA, and the time
    ''' limit is then dropped. A TooSmallDXA failure retries by distance.
    ''' </summary>
    Private Sub AdvanceWithRecession(stream As Stream, ByRef XA As Double, ByRef T As Double)

        Dim DTEarlier1 As Double
        Dim tstepEarlier1 As Timestep
        Const sMethod As String = ":AdvanceWithRecession()"
        Dim desc As String = "Timestep" & sMethod
        Dim tstep As Timestep = stream.Timestep
        Dim earlierTimestep As Timestep = tstep.EarlierTimestep
        Dim TEarlier1 As Double, dtForward As Double
        Dim dtForward2 As Double, dtForward_xa As Double
        tstepEarlier1 = earlierTimestep.EarlierTimestep

        ' -- earlier DT
        DTEarlier1 = earlierTimestep.DT + 1.0R
        If tstepEarlier1 IsNot Nothing Then DTEarlier1 = earlierTimestep.DT + tstepEarlier1.DT

        ' -- earlier T
        dtForward_xa = T
        TEarlier1 = earlierTimestep.T
        If dtForward_xa > TEarlier1 + DTEarlier1 Then
            dtForward_xa = TEarlier1 + DTEarlier1
        End If

        ' fix the advance when XA for the stream is already well past earlierTimestep
        Dim limitTimeAdvance As Boolean = True
        If (Not mContinuum.ContainsDistDisturbance(XA)) AndAlso (0.0R < earlierTimestep.DXA) Then
            ' For example, earlier XA 40 and DXA 4 cap XA at 46.
            If XA > earlierTimestep.XA + earlierTimestep.DXA * 1.5 Then
                XA = earlierTimestep.XA + earlierTimestep.DXA * 1.5
                limitTimeAdvance = False
            End If
        End If

        dtForward2 = XA
        dtForward = dtForward_xa

        Try
            AdvanceStreamToT(stream, limitTimeAdvance, XA, dtForward)
            mErrCode = stream.ErrCode
            mErrMsg = desc & " - " & stream.ErrMsg

        Catch ex As Exception
            If mErrCode = Stream.StreamErrorCodes.TooSmallDXA Then
                Try
                    ' The retry by distance uses XA as capped above, which dtForward2 keeps,
                    ' together with the time-limited end.
                    XA = dtForward2
                    dtForward = dtForward_xa
                    AdvanceStreamToXA(stream, False, XA, dtForward)
                Catch ex2 As Exception
                    If ex.Message.StartsWith(desc) Then
                        mErrMsg = ex.Message
                    Else
                        mErrMsg = desc & " - " & ex.Message
                    End If
                    Throw New Exception(mErrMsg)
                End Try
            Else
                If mErrCode = Stream.StreamErrorCodes.NoError Then
                    mErrCode = Stream.StreamErrorCodes.OperationFailed
                End If
                If ex.Message.StartsWith(desc) Then
                    mErrMsg = ex.Message
                Else
                    mErrMsg = desc & " - " & ex.Message
                End If
                Throw New Exception(mErrMsg)
            End If
        End Try

        T = dtForward

    End Sub
    ''' <summary>
    ''' Ends the runoff step when the first node runs dry. T0 is that node's depletion time, or
    ''' Node1's if the first lies in the past, or earlier T + earlier DT if neither lies ahead. The
    ''' result is clipped against T and solved with RunoffStreamToT, falling back to infiltration.
    ''' </summary>
    Private Sub RunoffWithRecession(stream As Stream, ByRef T As Double)

        Dim Tearlier1 As Double
        Dim DTEarlier1 As Double
        Dim tstepEarlier1 As Timestep
        Dim tstep As Timestep = stream.Timestep
        Dim earlierTimestep As Timestep = tstep.EarlierTimestep
        tstepEarlier1 = earlierTimestep.EarlierTimestep

        Dim T0 As Double
        Const sMethod As String = ":RunoffWithRecession()"
        Dim token As String = "Timestep" & sMethod
        Dim nodeLB As Node = stream.Node0
        Dim nodeRB As Node = stream.Node1

        ' earlier DT
        Tearlier1 = earlierTimestep.T
        T0 = nodeLB.TimeToDepleteY
        DTEarlier1 = T0 - Tearlier1
        If DTEarlier1 <= 0 Then
            T0 = nodeRB.TimeToDepleteY
            DTEarlier1 = T0 - Tearlier1
        End If
        If DTEarlier1 <= 0.0R Then
            DTEarlier1 = earlierTimestep.DT
            T0 = Tearlier1 + DTEarlier1
        End If

        If Tearlier1 + 2.0R * DTEarlier1 < T Then
            ' -- No change to the values
        ElseIf Tearlier1 + DTEarlier1 < T Then
            DTEarlier1 = (T - Tearlier1) / 2.0R
            T0 = Tearlier1 + DTEarlier1
        Else
            T0 = T
        End If

        Try
            Dim savT0 As Double = T0     ' save in case function aborts
            Try
                RunoffStreamToT(stream, T0)
            Catch
                T0 = savT0
                InfiltrateStreamToT(stream, T0)
            End Try
            mErrCode = stream.ErrCode
            mErrMsg = token + stream.ErrMsg
        Catch ex As Exception
            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If
            If ex.Message.StartsWith(token) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = token & " - " & ex.Message
            End If
            Throw New Exception(mErrMsg)
        End Try

        ' -- update Timestep data
        T = T0

    End Sub
    ''' <summary>
    ''' Ponds until the final nodes drain. The trial step starts at half a bound built from the last
    ''' two DT values: doubled on a sloped plat, raised 10 percent on a level one, and capped at
    ''' four hours. On a slope, a first success without recession is marked "Too little Recession"
    ''' and the step grows. Any other success, a BER or FER failure, or a level plat ends the
    ''' search.
    ''' </summary>
    Private Sub PondWithRecession(stream As Stream, ByRef T As Double)

        '  Basically, this solution waits for final nodes to drain before proceeding
        Const desc As String = ":PondWithRecession()"
        Dim token As String = "Timestep" & desc
        Dim iter As Integer, nBER As Integer, nFER As Integer, nodeCount As Integer
        Dim nodeLB As Node, prevStream As Stream, streamX As Stream
        Dim DT0 As Double, T0 As Double

        Try

            nodeCount = stream.Nodes.Count
            nodeLB = stream.Node0

            stream.SaveRW()
            Dim Tearlier1 As Double = mEarlierTimestep.T, DTearlier1 As Double
            Dim dt1a As Double

            ' DT must have at least two values
            dt1a = 0.0R             ' most recent successful attempt
            ' For example, earlier DTs 30 and 20 give 50, doubled to 100 on a slope, so the first
            ' try is 50.
            DTearlier1 = mEarlierTimestep.DT * 2.0R
            If mEarlierTimestep.mEarlierTimestep IsNot Nothing Then
                DTearlier1 = mEarlierTimestep.DT + mEarlierTimestep.mEarlierTimestep.DT
            End If
            If 0.0R < mPlat.S0avg(Tearlier1) Then
                DTearlier1 *= 2.0R
            Else
                DTearlier1 *= 1.1R
            End If
            ' pond time limited to 4 hours = 4 * 60 minutes/hour * 60 seconds/min
            DTearlier1 = Math.Min(DTearlier1, 4.0R * 60.0R * 60.0R)

            nBER = 0
            nFER = 0
            For iter = 1 To MaxAttempts

                Try
                    ' -- restore original values back for a new iteration
                    stream.RevertRW()

                    ' compute new T value for attempts
                    DT0 = (dt1a + DTearlier1) / 2.0R
                    T0 = Tearlier1 + DT0
                    If T0 >= 604800.0R Then        ' one week
                        T0 = 604800.0R
                        mErrCode = Stream.StreamErrorCodes.OperationFailed
                        mErrMsg = "Ponding stopped after one week"
                        Exit For
                    End If

                    stream.PondByDT(T0, DT0)
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg

                    If 1 < iter Then Exit For
                    If 0 < nBER Or 0 < nFER Then Exit For
                    If mPlat.S0avg(T0) = 0.0R Then Exit For

                    ' if Recession just started, it may only last for a small DT
                    If mSolutionModel.StreamHasRecession(stream) Then
                        Exit For
                    End If

                    ' dt1a becomes this step, so the next try is the midpoint of it and the bound;
                    ' for example, 50 and 100 give 75.
                    dt1a = DT0

                    If iter < MaxAttempts Then
                        prevStream = stream.RemoveLastIteration
                        If prevStream IsNot Nothing Then
                            streamX = stream.SaveIteration(prevStream)
                            streamX.ErrMsg = token & " - Too little Recession"
                        End If
                    Else
                        stream.ErrMsg = token & " - Too little Recession"
                    End If

                Catch ex As Exception
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg
                    Select Case mErrCode
                        Case Srfr.Stream.StreamErrorCodes.ExcessiveBER
                            nBER += 1
                        Case Srfr.Stream.StreamErrorCodes.ExcessiveFER
                            nFER += 1
                    End Select
                    ' A failure lowers the bound to the failed step; for example, failing at 50
                    ' with dt1a 0 retries at 25.
                    DTearlier1 = DT0
                End Try
            Next iter

            ' Any error left after the loop, including the one-week stop, reverts the stream and
            ' is rethrown.
            If mErrCode <> Srfr.Stream.StreamErrorCodes.NoError Then
                stream.RevertRW()
                Throw New Exception(mErrMsg)
            End If

            ' -- T0 from the last iteration above is correct, DT0 may be larger than needed
            If T < T0 Then

                ' if last iteration overshoots T, the time used in the model is T
                DT0 = T - Tearlier1
                T0 = T

                ' The last saved iteration is relabelled and the pond is rerun over T - earlier T;
                ' for example, T 1300 after 1200 gives 100.
                prevStream = stream.RemoveLastIteration
                If prevStream IsNot Nothing Then
                    streamX = stream.SaveIteration(prevStream)
                    streamX.ErrMsg = token & " - Pond to Recession overshot T; Pond to T instead"
                End If
                stream.PondByDT(T0, DT0)
                mErrCode = stream.ErrCode
                mErrMsg = stream.ErrMsg
            End If
            T = T0

        Catch ex As Exception

            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If

            If ex.Message.StartsWith(token) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = token & " - " & ex.Message
            End If

            Throw New Exception(mErrMsg)
        End Try

    End Sub
    ''' <summary>
    ''' FER while the upstream end recedes. The step is two thirds of the last two DT values (at
    ''' least 10), exactly 10 right after inflow ended, capped by DTdd for drainback, and bounded by
    ''' T. The stream ponds when both last nodes have negative Q, or when the tip Q is not positive
    ''' and the tip S0 is negative; otherwise it runs off and the surface volume is corrected.
    ''' </summary>
    Private Sub FERwithRecession(stream As Stream, ByRef T As Double)

        '   Solve FlowEndRecession for the current Flood Irrigation Timestep

        Const desc As String = ":FERwithRecession()"
        Dim token As String = "Timestep" & desc
        Dim DTavg As Double, DT1B As Double, DT1A As Double, DTEarlier1 As Double, Tearlier1 As Double

        ' earlier DT
        Tearlier1 = mEarlierTimestep.T
        DT1A = mEarlierTimestep.DT
        DTEarlier1 = mEarlierTimestep.EarlierTimestep.DT
        ' For example, DTs 30 and 15 give (45 x 2) / 3 = 30.
        DTavg = (DT1A + DTEarlier1) * 2.0R / 3.0R
        DT1B = Math.Max(DTavg, 10.0R)
        Dim T0 As Double = T

        Dim nodeLB As Node = stream.Node0
        Dim nodeRB As Node = stream.LastNode
        Dim nodeRBLast As Node = stream.NextToLastNode

        If nodeRBLast Is Nothing Then
            ' one node left in stream
            nodeLB.InfiltrateAY()
            ' T is returned unchanged when only one node remains.
            Return
        End If

        If stream.LBFLG = SolutionModel.LBFLGS.Drainback Then
            ' -- update node values for Drainback (one Node tail force, no infiltration)
            Dim DTdd As Double = mInflow.DTdd()
            If DT1B > DTdd Then DT1B = DTdd
            Dim dYdTdd As Double = mInflow.dYdTdd()
            nodeLB.Y = Math.Max(nodeLB.EarlierNode.Y - (dYdTdd * DT1B), mSolutionModel.Ymin)
            nodeLB.Q = nodeLB.EarlierNode.Q
        End If

        If mEarlierTimestep.LBFLG = SolutionModel.LBFLGS.Inflow Then
            DT1B = 10.0R           ' a reasonable time for starting a Recession
        End If
        If T0 > Tearlier1 + DT1B Then
            T0 = Tearlier1 + DT1B
        End If

        Try
            If nodeRBLast.Q < 0.0R And nodeRB.Q < 0.0R Then
                PondStreamToT(stream, T0)
            ElseIf 0.0R < nodeRB.Q Then
                RunoffStreamToT(stream, T0)
                If 0.0R < nodeRB.Q Then
                    DT1B = T0 - Tearlier1
                    Dim Qout As Double = nodeRB.Q
                    Dim Vout As Double = Qout * DT1B
                    ' For example, a tip Q of 0.0005 over 30 passes 0.015 to AdjustSurfaceVolume
                    ' before the storage correction below.
                    stream.AdjustSurfaceVolume(Vout)
                End If
                DT1B = T0 - Tearlier1
                Dim Vcl0 As Double = mEarlierTimestep.VY
                Dim Vcr0 As Double = mEarlierTimestep.VZ
                Dim Vcl As Double = VY()
                Dim Vcr As Double = VZ()
                Dim VinDT As Double = Qin() * DT1B
                ' This DV leaves out inflow; for example, an earlier VY + VZ of 3.0 and a new
                ' total of 2.98 give 0.02.
                Dim DV As Double = Vcl0 + Vcr0 - (Vcl + Vcr)
                stream.AdjustSurfaceVolume(DV)
            ElseIf nodeRB.S0 < 0.0R Then
                PondStreamToT(stream, T0)
            Else
                RunoffStreamToT(stream, T0)
                If 0.0R < nodeRB.Q Then
                    DT1B = T0 - Tearlier1
                    Dim Qout As Double = nodeRB.Q
                    Dim Vout As Double = Qout * DT1B
                    stream.AdjustSurfaceVolume(Vout)
                End If
                DT1B = T0 - Tearlier1
                Dim Vcl0 As Double = mEarlierTimestep.VY
                Dim Vcr0 As Double = mEarlierTimestep.VZ
                Dim Vcl As Double = VY()
                Dim Vcr As Double = VZ()
                Dim VinDT As Double = Qin() * DT1B
                Dim DV As Double = Vcl0 + Vcr0 - (Vcl + Vcr)
                stream.AdjustSurfaceVolume(DV)
            End If

        Catch ex As Exception
            ' When the runoff or pond left OperationFailed or DivByZero, recession is treated as
            ' complete. The stream is infiltrated, saved as a NoError iteration, and T becomes T0;
            ' any other failure is rethrown.
            If mErrCode = Stream.StreamErrorCodes.OperationFailed Or mErrCode = Stream.StreamErrorCodes.DivByZero Then
                stream.InfiltrateAY()
                stream.ErrCode = Stream.StreamErrorCodes.NoError
                stream.ErrMsg = token & " - Recession complete"
                stream.SaveIteration(True)
                mErrCode = stream.ErrCode
                mErrMsg = stream.ErrMsg
            Else
                If mErrCode = Stream.StreamErrorCodes.NoError Then
                    mErrCode = Stream.StreamErrorCodes.OperationFailed
                End If

                If ex.Message.StartsWith(token) Then
                    mErrMsg = ex.Message
                Else
                    mErrMsg = token & " - " & ex.Message
                End If

                Throw New Exception(mErrMsg)
            End If
        End Try

        T = T0

    End Sub
    ''' <summary>
    ''' Readvance while the upstream end recedes, reusing the next existing node and the cell after
    ''' the stream's last cell; with no next node it falls back to AdvanceWithRecession.
    ''' AdvanceByDXA is retried up to MaxAttempts times, and steps longer than ten times the average
    ''' first-advance DT are rejected. One ExcessiveBER with Node0 away from X = 0 drops the first
    ''' node and re-estimates before retrying.
    ''' </summary>
    Private Sub ReadvanceWithRecession(stream As Stream, ByRef XA As Double, ByRef T As Double)

        Const sMethod As String = ":ReadvanceWithRecession()"
        Dim token As String = "Timestep" & sMethod

        Dim T0 As Double, T1 As Double
        Dim newNodeTailAdded As Boolean, newNodeAdded As Boolean
        Dim DTadv As Double, DT As Double, DTr As Double, DTest As Double
        Dim nodeLB As Node = stream.Node0
        Dim nodeLBLast As Node
        Dim savXA As Double
        Dim cellLB As Cell
        Dim nodeLast As Node
        Dim Qcp As Double, qRatio As Double
        Dim q0 As Double = nodeLB.Q
        Dim y0 As Double = nodeLB.Y
        nodeLBLast = stream.LastNode
        Dim Tnext As Double = nodeLBLast.Tadv + 1.0R
        Qcp = mInflow.InflowRate(Tnext)
        Qcp /= mPlat.FurrowsPerSet
        qRatio = Qcp / q0
        savXA = XA
        newNodeTailAdded = False
        newNodeAdded = False

        ' initialize R-node at the next position
        nodeLast = stream.LastNode
        Dim cellRB As Cell
        Dim nodeRB As Node = NextNode(nodeLast)
        If nodeRB Is Nothing Then
            stream.RBFLG = SolutionModel.RBFLGS.Advance
            AdvanceWithRecession(stream, XA, T)
            Return
        End If
        Dim qRB As Double = nodeLast.Q
        Dim yRB As Double = nodeLast.Y
        mSolutionModel.InitializeTipNode(nodeRB, qRB, yRB)
        qRB = nodeRB.Q
        yRB = nodeRB.Y
        stream.Nodes.Add(nodeRB)

        ' initialize RB Cell for LB Node
        stream.KRB += 1                     ' the new advancing Node
        cellLB = stream.LastCell
        cellRB = NextCell(cellLB)
        cellRB.Stream = stream
        stream.Cells.Add(cellRB)

        ' change Q and Y of the LB Node to maintain volume
        EstimateStartingQsYs(stream)
        nodeLB.Q = q0
        nodeLB.Y = y0

        DTadv = cellRB.DTadv
        DTest = qRatio * DTadv
        If cellLB.EarlierCell.Stream IsNot Nothing AndAlso cellLB.EarlierCell.Stream.RBFLG <> SolutionModel.RBFLGS.Readvance AndAlso DTest > cellLB.EarlierCell.Timestep.DT Then
            DTest = cellLB.EarlierCell.Timestep.DT
        End If

        DTr = mSolutionModel.ReadvanceDT(stream, XA, T0, T1)
        DT = DTr / 1.0R
        T1 = T0 + DT

        Try
            For iter As Integer = 1 To MaxAttempts

                Try
                    stream.AdvanceByDXA(T1, DT)
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg

                    ' take the average advanced DT as most typical
                    Dim avgAdvDT As Double = Me.Irrigation().DTavg1stAdvance
                    If avgAdvDT * 10.0R < DT Then
                        ' This is not a good selection
                        Throw New Exception("DT too long")
                    End If
                    XA = nodeRB.X
                    Exit For

                Catch ex As Exception
                    mErrCode = stream.ErrCode
                    mErrMsg = stream.ErrMsg
                    If mErrCode = Stream.StreamErrorCodes.ExcessiveBER And Not newNodeAdded Then

                        ' -- restore original values back for a new iteration
                        stream.LoadFromEarlier(-1, -1)
                        nodeLB.Q = q0
                        nodeLB.Y = y0

                        If 0.0R < nodeLB.X Then
                            ' -- remove LB node and initialize the new first node
                            nodeLB.InfiltrateAY()
                            stream.RemoveFirstNodeAndCell()
                            newNodeAdded = True

                            ' -- reevaluate the first node
                            nodeLB = stream.Node0
                            q0 = nodeLB.Q
                            y0 = nodeLB.Y
                            mSolutionModel.InitializeNode0(nodeLB)

                            ' - preserve last Nodes insofar as possible
                            EstimateStartingQsYs(stream)
                            ' If the re-estimate leaves the tip without positive Q, the tip takes
                            ' the old last node's Q.
                            If nodeRB.Q <= 0.0R Then
                                nodeRB.Q = nodeLast.Q
                            End If
                            nodeLB.Q = q0
                            nodeLB.Y = y0
                        Else
                            Throw New Exception(mErrMsg, ex)
                        End If
                    Else
                        Throw New Exception(mErrMsg, ex)
                    End If
                End Try

            Next iter

        Catch ex As Exception

            If mErrCode = Stream.StreamErrorCodes.NoError Then
                mErrCode = Stream.StreamErrorCodes.OperationFailed
            End If

            If ex.Message.StartsWith(token) Then
                mErrMsg = ex.Message
            Else
                mErrMsg = token & " - " & ex.Message
            End If

            ' The undo restores a dropped first node, reloads earlier values, and removes the
            ' appended node and cell once before restoring XA.
            If newNodeAdded Then
                stream.RestoreFirstNodeAndCell()
            End If

            stream.LoadFromEarlier(-1, -1)
            nodeLB.Q = q0
            nodeLB.Y = y0
            If Not newNodeTailAdded Then
                newNodeTailAdded = True
                stream.RemoveLastNodeAndCell()
            End If
            XA = savXA
            Throw New Exception(mErrMsg)
        End Try

        T = T1

    End Sub
    ''' <summary>
    ''' T is ByVal, so the end time chosen here stays local. After advancing to XA, if the advance
    ''' ended before the caller's T, the first node is infiltrated and dropped, the last iteration
    ''' is relabelled, and the stream recedes as FER to T. Because T is reset to the caller's value
    ''' and RecessSecondaryStream takes T by value, the loop body runs at most once. Any failure
    ''' recedes as FER.
    ''' </summary>
    Private Sub AdvanceSecondaryStream(stream As Stream, ByRef XA As Double, T As Double)

        Const sMethod As String = ":AdvanceSecondaryStream()"
        Dim token As String = "Timestep" & sMethod

        Dim XA0 As Double, savT As Double

        XA0 = XA
        savT = T

        Try
            AdvanceStreamToXA(stream, True, XA, T)

            For i As Integer = 1 To 5
                If Not (T < savT) Then
                    Exit For
                End If
                T = savT
                Dim nodeLB As Node = stream.Node0()
                If nodeLB Is Nothing Then
                    Exit For
                End If
                nodeLB.InfiltrateY(T)
                stream.RemoveFirstNodeAndCell()
                ' remove last iteration
                Dim reviseStream As Stream = stream.RemoveLastIteration
                If reviseStream IsNot Nothing Then
                    Dim stream2 As Stream = stream.SaveIteration(reviseStream)
                    stream2.ErrMsg = token & " - Too little Time - FER"
                End If
                stream.RBFLG = SolutionModel.RBFLGS.FER
                RecessSecondaryStream(stream, T)
            Next i
        Catch ex As Exception
            stream.RBFLG = SolutionModel.RBFLGS.FER
            RecessSecondaryStream(stream, savT)
        End Try

    End Sub
    ''' <summary>
    ''' Runs RunoffByDT over the whole step from the earlier T. On failure it reverts and
    ''' infiltrates one end node to the earlier T, then removes it: the tip for ExcessiveFER, the
    ''' first node otherwise. This repeats until a solve succeeds or fewer than two nodes remain.
    ''' Negative Y values are then clamped to 0.
    ''' </summary>
    Private Sub RunoffSecondaryStream(stream As Stream, T As Double)

        Const sMethod As String = ":RunoffSecondaryStream()"
        Dim token As String = "Timestep" & sMethod

        Dim Tearlier As Double = mEarlierTimestep.T
        Dim dt As Double = T - Tearlier

        Dim nodeLB As Node = stream.Node0
        Dim nodeRB As Node = stream.LastNode
        stream.SaveRW()

        ' Each failed pass removes one node, so the loop ends after at most Count - 1 failures.
        Do While 2 <= stream.Nodes.Count
            Try
                stream.RunoffByDT(T, dt)
                Exit Do
            Catch ex As Exception
                If stream.ErrCode = Srfr.Stream.StreamErrorCodes.ExcessiveFER Then
                    stream.RevertRW()
                    nodeRB.InfiltrateY(Tearlier)
                    stream.RemoveLastNodeAndCell()
                    nodeRB = stream.LastNode()
                Else
                    stream.RevertRW()
                    nodeLB.InfiltrateY(Tearlier)
                    stream.RemoveFirstNodeAndCell()
                    nodeLB = stream.Node0()
                End If
            End Try

        Loop

        For Each node As Node In stream.Nodes
            If node.Y < 0.0R Then
                node.Y = 0.0R
            End If
        Next

    End Sub
    ''' <summary>
    ''' Same trimming loop as RunoffSecondaryStream using PondByDT. Only ExcessiveFER and
    ''' ExcessiveBER trim a node; any other error stops trying and keeps the current values.
    ''' </summary>
    Private Sub PondSecondaryStream(stream As Stream, T As Double)

        Const sMethod As String = ":PondSecondaryStream()"
        Dim token As String = "Timestep" & sMethod
        Dim Tearlier As Double, dt As Double

        Tearlier = mEarlierTimestep.T
        dt = T - Tearlier

        Dim nodeLB As Node = stream.Node0
        Dim nodeRB As Node = stream.LastNode
        stream.SaveRW()

        Do While 2 <= stream.Nodes.Count
            Try
                stream.PondByDT(T, dt)
                Exit Do
            Catch ex As Exception
                If stream.ErrCode = Srfr.Stream.StreamErrorCodes.ExcessiveFER Then
                    stream.RevertRW()
                    nodeRB.InfiltrateY(Tearlier)
                    stream.RemoveLastNodeAndCell()
                    nodeRB = stream.LastNode()
                ElseIf stream.ErrCode = Srfr.Stream.StreamErrorCodes.ExcessiveBER Then
                    stream.RevertRW()
                    nodeLB.InfiltrateY(Tearlier)
                    stream.RemoveFirstNodeAndCell()
                    nodeLB = stream.Node0()
                Else
                    Exit Do
                End If
            End Try

        Loop

        For Each node As Node In stream.Nodes
            If node.Y < 0.0R Then node.Y = 0.0R
        Next

    End Sub
    ''' <summary>
    ''' Recession for a secondary stream with no retries. One- and two-node streams are infiltrated
    ''' to T, and a stream with Yavg under 0.001 is infiltrated. A positive tip Q runs off; a zero
    ''' tip Q ponds on negative tip S0 and runs off otherwise; a negative tip Q ponds. On failure
    ''' each node is infiltrated to T, and nodes ending at or below zero Y are reverted, infiltrated
    ''' by AY and stamped with T.
    ''' </summary>
    Private Sub RecessSecondaryStream(stream As Stream, T As Double)
        '
        '   Solve Recession for a secondary stream during the current Flood Irrigation Timestep
        '

        Const sMethod As String = ":RecessSecondayStream()"
        Dim token As String = "Timestep" & sMethod
        Dim Tearlier As Double, dt As Double

        Tearlier = mEarlierTimestep.T
        dt = T - Tearlier

        stream.SaveRW()

        Dim nodeLB As Node = stream.Node0
        Dim nodeRB As Node = stream.LastNode
        Dim nodeRBLast As Node = stream.NextToLastNode

        If nodeLB Is nodeRB Then
            nodeLB.InfiltrateToT(T)
            Exit Sub
        ElseIf nodeLB Is nodeRBLast Then
            nodeLB.InfiltrateToT(T)
            nodeRB.InfiltrateToT(T)
            Exit Sub
        End If

        Dim yavg As Double = stream.Yavg()

        ' infiltrate shallow streams
        If yavg < 0.001 Then
            stream.InfiltrateAY()
            Return
        End If

        Try
            If 0.0R < nodeRB.Q Then
                stream.RunoffByDT(T, dt)
                Exit Sub
            End If
            If nodeRB.Q = 0.0R Then
                If nodeRBLast Is Nothing Then
                    stream.RunoffByDT(T, dt)
                    Exit Sub
                End If
                If nodeRB.S0 < 0.0R Then
                    ' Ponding until T
                    PondSecondaryStream(stream, T)
                Else
                    ' positive slope at the end
                    stream.RunoffByDT(T, dt)
                End If
                Exit Sub
            End If
            PondSecondaryStream(stream, T)
        Catch ex As Exception
            stream.RevertRW()
            For Each node2 As Node In stream.Nodes
                node2.InfiltrateToT(T)
                If node2.Y <= 0.0R Then
                    node2.RevertRW()
                    node2.InfiltrateAY()
                    node2.T = T
                End If
            Next node2

        End Try

    End Sub
    ''' <summary>
    ''' Extends a secondary stream by the node after its tip and the cell after its last cell, then
    ''' tries one AdvanceByDXA over the whole step. On failure the added node and cell are removed,
    ''' the reclaimed node gets zero Q and Y and a CHNLGZ call, and the error is rethrown. Negative
    ''' Y values are clamped in every case. With no next node or cell it advances instead.
    ''' </summary>
    Private Sub ReadvanceSecondaryStream(stream As Stream, XA As Double, ByRef T As Double)

        Const sMethod As String = ":ReadvanceSecondaryStream()"
        Dim token As String = "Timestep" & sMethod
        Dim T0 As Double, dt As Double, yLast As Double, qLast As Double, TEarlier As Double

        ' dt = total advance time
        T0 = T
        TEarlier = EarlierTimestep.T
        dt = T0 - TEarlier

        Dim nodeRB As Node = stream.LastNode
        Dim cellLB As Cell = stream.LastCell

        Dim nodeLB As Node = NextNode(nodeRB)
        Dim cellRB As Cell = NextCell(cellLB)

        If nodeLB Is Nothing Or cellRB Is Nothing Then
            AdvanceSecondaryStream(stream, XA, T)
            Return
        End If

        yLast = nodeRB.Y
        qLast = nodeRB.Q
        mSolutionModel.InitializeTipNode(nodeLB, qLast, yLast)
        qLast = nodeLB.Q
        yLast = nodeLB.Y
        stream.Nodes.Add(nodeLB)
        ' -- input stream moves up one node
        stream.KRB += 1 ' the new advancing Node
        cellRB.Stream = stream
        stream.Cells.Add(cellRB)

        stream.SaveRW()

        Try
            EstimateStartingQsYs(stream)
            stream.AdvanceByDXA(T, dt)
        Catch ex1 As Exception
            mErrCode = stream.ErrCode
            mErrMsg = stream.ErrMsg

            stream.RevertRW()
            stream.RemoveLastNodeAndCell()
            nodeLB.Q = 0.0R
            nodeLB.Y = 0.0R
            nodeLB.CHNLGZ()
            Throw New Exception(mErrMsg)
        Finally
            For Each node As Node In stream.Nodes
                If node.Y < 0.0R Then node.Y = 0.0R
            Next
        End Try

    End Sub

    ''' <summary>
    ''' Largest node Y, floored at 0; it returns 0 after Delete, because the node list is then
    ''' Nothing.
    ''' </summary>
    Public Function MaxFlowDepth() As Double

        Dim maxDepth As Double = 0.0R
        If mNodes IsNot Nothing Then

            For Each node As Node In mNodes
                maxDepth = Math.Max(maxDepth, node.Y)
            Next
        End If
        Return maxDepth

    End Function
    ''' <summary>
    ''' Largest node H, floored at 0, so negative H values all report 0.
    ''' </summary>
    Public Function MaxFlowElevation() As Double
        Dim maxElevation As Double = 0.0R
        If mNodes IsNot Nothing Then

            For Each node As Node In mNodes
                maxElevation = Math.Max(maxElevation, node.H)
            Next
        End If
        Return maxElevation
    End Function
    ''' <summary>
    ''' Largest node Z, floored at 0, with the same Nothing check as MaxFlowDepth.
    ''' </summary>
    Public Function MaxInfiltratedDepth() As Double
        Dim maxInfDepth As Double = 0.0R
        If mNodes IsNot Nothing Then

            For Each node As Node In mNodes
                maxInfDepth = Math.Max(maxInfDepth, node.Z)
            Next
        End If
        Return maxInfDepth
    End Function

    ''' <summary>
    ''' Outside the node range, the nearer end node's Q is returned. Inside it, every cell
    ''' containing X is evaluated and the last match wins, so at a shared boundary the later cell
    ''' answers. An X that no cell contains returns 0.
    ''' </summary>
    Public Function QatX(X As Double) As Double
        Dim node0 As Node = FirstNode()
        Dim nodeX As Node = LastNode()
        Dim Q As Double
        If X < node0.X Then
            Q = node0.Q
        ElseIf nodeX.X < X Then
            Q = nodeX.Q
        Else
            For Each xcell As Cell In Cells
                If xcell.ContainsX(X) Then
                    Q = xcell.QatX(X)
                End If
            Next
        End If
        Return Q
    End Function
    ''' <summary>
    ''' Same lookup rule as QatX, applied to Y.
    ''' </summary>
    Public Function YatX(X As Double) As Double
        Dim node0 As Node = FirstNode()
        Dim nodeX As Node = LastNode()
        Dim Y As Double
        If X < node0.X Then
            Y = node0.Y
        ElseIf nodeX.X < X Then
            Y = nodeX.Y
        Else
            For Each xcell As Cell In Cells
                If xcell.ContainsX(X) Then
                    Y = xcell.YatX(X)
                End If
            Next
        End If
        Return Y
    End Function

    ''' <summary>
    ''' Seeds each stream node after Node0 from the earlier step by mapping its relative position:
    ''' frac = (x - x0) / (xN - x0), then XPN = x0 + frac * (earlier reference X - x0). The
    ''' reference is the earlier last node for Advance, earlier node KRB - 1 for Readvance, and
    ''' earlier node KRB otherwise. For example, x0 0, tip 50 and earlier tip 40 read a node at 25
    ''' from X = 20.
    ''' </summary>
    Private Sub EstimateStartingQsYs(stream As Stream)

        Dim Nodecount As Integer = stream.Nodes.Count
        Dim dxN As Double
        Dim node0 As Node = stream.Node0
        Dim nodeX As Node = stream.LastNode
        Dim dxA As Double, nodeDx As Node = Nothing
        Select Case stream.RBFLG
            Case SolutionModel.RBFLGS.Advance
                nodeDx = mEarlierTimestep.LastNode
            Case SolutionModel.RBFLGS.Readvance
                nodeDx = mEarlierTimestep.Nodes(stream.KRB - 1)
            Case Else
                nodeDx = mEarlierTimestep.Nodes(stream.KRB)
        End Select
        dxA = nodeDx.X - node0.X
        dxN = nodeX.X - node0.X

        ' Interpolate starting Q and Y estimates from the earlier Timestep
        For N As Integer = 1 To Nodecount - 1
            Dim curNode As Node = stream.Nodes(N)
            Dim frac As Double = (curNode.X - node0.X) / dxN
            Dim XPN As Double = node0.X + frac * dxA
            ' Mapped points at X = 0 or below keep their current Q and Y.
            If 0.0R < XPN Then
                curNode.Q = mEarlierTimestep.QatX(XPN)
                curNode.Y = mEarlierTimestep.YatX(XPN)
            End If
        Next

    End Sub
#Region "Infiltrate Stream"

    ''' <summary>
    ''' Infiltrates nodes KLB through KRB, 0-based and inclusive, to T, then updates each node by
    ''' InfiltrateAY.
    ''' </summary>
    Friend Sub InfiltrateNodes(KLB As Integer, KRB As Integer, T As Double, Optional Smooth As Boolean = False)

        ' The range must have KLB at least 0, KRB below the node count, and KLB <= KRB; otherwise
        ' nothing happens. SolveTimestep passes 0 and Count - 1 to cover every node.
        If KLB < 0 OrElse mNodes.Count <= KRB OrElse KRB < KLB Then Exit Sub

        Smooth = False

        Dim node1 As Node, nd1 As Integer, node2 As Node, nd2 As Integer, ZBARL As Double, DXL As Double, SDX As Double
        If Smooth AndAlso KLB < KRB Then

            ' smooth initialized node values back from earlier time step.
            ZBARL = 0.0R
            DXL = 0.0R
            SDX = 0.0R
            For nd1 = KLB To KRB
                node1 = mNodes(nd1)
                If 0.0R < node1.Y Then
                    node2 = NextNode(node1)
                    If node2 Is Nothing Then Exit For
                    DXL = node2.X - node1.X
                    ZBARL += node1.AY * DXL
                    SDX += DXL
                End If
            Next
            ZBARL /= SDX
            For nd2 = KLB To KRB
                node2 = mNodes(nd2)
                If 0.0R < node2.Y Then node2.Y = mPlat.Y(ZBARL, node2.X, T)
            Next

        End If
        For nd1 = KLB To KRB
            node1 = mNodes(nd1)
            node1.InfiltrateToT(T)
            node1.InfiltrateAY()         ' update the wetted perimeter to reflect the end of the last advance event
        Next

    End Sub

#End Region

    ' draw timestep surface polygons
    Friend Sub Draw(pen1 As Pen, brush As Brush, view As Viewport)
        ' Draws only cells that belong to a stream, along with their nodes. A step with no cells,
        ' such as the first one, draws its nodes instead.
        If 0 < Cells.Count Then
            For Each cell As Cell In Cells
                If cell.Stream IsNot Nothing Then
                    ' -- timestep is active
                    cell.Draw(pen1, brush, view)
                    cell.DrawNodes(pen1, view)
                End If
            Next cell
        Else
            If 0 < Nodes.Count Then
                For Each node As Node In Nodes
                    node.Draw(pen1, view)
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Draws every cell's advance line, whether or not the cell belongs to a stream.
    ''' </summary>
    Friend Sub DrawAdvance(pen1 As Pen, view As Viewport)
        For Each cell As Cell In Cells
            cell.DrawAdvance(pen1, view)
        Next
    End Sub
    ''' <summary>
    ''' Draws every cell's recession line, whether or not the cell belongs to a stream.
    ''' </summary>
    Friend Sub DrawRecession(pen1 As Pen, view As Viewport)
        For Each cell As Cell In Cells
            cell.DrawRecession(pen1, view)
        Next
    End Sub
    ''' <summary>
    ''' Fills only cells that belong to a stream.
    ''' </summary>
    Friend Sub HighlightCells(brush As Brush, view As Viewport)
        If 0 < Cells.Count Then
            For Each cell As Cell In Cells
                If cell.Stream IsNot Nothing Then cell.Highlight(brush, view)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Draws the nodes of every cell; nothing is drawn when there are no cells.
    ''' </summary>
    Friend Sub HighlightNodes(pen1 As Pen, view As Viewport)
        If 0 < Cells.Count Then
            For Each cell As Cell In Cells
                cell.DrawNodes(pen1, view)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Hit test in distance-time chart space. A point is inside when its Y lies in the half-open
    ''' band (earlier T, T] and its X lies between 0 and the last node's X plus one more last-cell
    ''' width. For example, last nodes at 40 and 45 accept X up to 50. The first Timestep has no
    ''' band and never matches.
    ''' </summary>
    Friend Function Contains(ptF As PointF) As Boolean

        Dim isInside As Boolean = False
        Dim t As Single
        Dim x As Single = ptF.X
        t = ptF.Y
        If mEarlierTimestep Is Nothing Then
            Return False
        End If

        Dim lastX As Double = 0.0R
        If NextToLastNode() IsNot Nothing Then
            lastX = LastNode().X - NextToLastNode().X
        End If

        If (mEarlierTimestep.T < t And t <= mT) AndAlso (0.0R <= x And x <= LastNode.X + lastX) Then
            isInside = True
        End If

        Return isInside
    End Function
    Friend Function Tooltip() As String

        ' This step's T through Utilities.HHMMSS, followed on a new line by the earlier step's T
        ' when there is one.
        Dim tip As String = Utilities.HHMMSS(T, 0)
        If mEarlierTimestep IsNot Nothing Then
            tip &= vbLf
            tip &= Utilities.HHMMSS(mEarlierTimestep.T, 0)
        End If
        Return tip

    End Function

End Class
