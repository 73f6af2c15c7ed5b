''' <summary>
''' Holds one contiguous run of a Timestep's nodes (indices KLB to KRB) and the cells between them,
''' and solves that run for one time level by repeated Newton-style correction. AdvanceByDXA,
''' AdvanceByDT, RunoffByDT and PondByDT share one loop. InitEQSWP sizes the arrays first. Then, on
''' each pass, SolutionModel.ComputeResidualTolerances sets RCMAX, RMMAX and RSMAX,
''' CheckCellsConvergence and CheckStreamConvergence compute residuals and fill the per-cell
''' sensitivity arrays, SolutionModel.EQSWP writes DY, DQ and PSI, and UpdateQsYs applies those
''' corrections to the nodes. The nodes and cells belong to the Timestep and are shared, not copied;
''' each claimed cell has its Stream set to this instance. When diagnostics are enabled,
''' SaveIteration records snapshots of the stream made by the copy constructor in mIterations.
''' ZiUpstreamRecession and ZIKWrecession form a separate shooting and bisection path, and the
''' shared routines also export F values to the clipboard or a file and draw the stream.
''' </summary>
Friend NotInheritable Class Stream
    Public Const sStream As String = "Stream"
    ''' <summary>
    ''' Upper index of the RC/RM history arrays, so each history holds 12 totals;
    ''' CheckOscillatingDQsDYs divides by 12 / i and so depends on exactly this size.
    ''' </summary>
    Public Const RcRmHistoryBound As Integer = 11   ' [0,11]

    Private mSolutionModel As SolutionModel
    Private mTimestep As Timestep
    Private mPlat As Plat
    Private mInflow As Inflow
    ''' <summary>
    ''' Per-cell sums of the continuity sensitivities, indexed by cell; SumSensitivities fills them
    ''' from rows 1 to 4 of the cell's DFDV, and the suffixes follow DFDV columns 1 to 5 (YL, QL,
    ''' YR, QR, PS).
    ''' </summary>
    Public DRCDYL(), DRCDQL(), DRCDYR(), DRCDQR() As Double
    Public DRCDPS() As Double
    Public RC() As Double
    ''' <summary>
    ''' Same layout as the DRCD arrays, but summed from DFDV rows 5 to 9 and paired with each cell's
    ''' RM.
    ''' </summary>
    Public DRMDYL(), DRMDQL(), DRMDYR(), DRMDQR() As Double
    Public DRMDPS() As Double
    Public RM() As Double
    ''' <summary>
    ''' Node corrections indexed by node number, consumed by UpdateQsYs and halved by
    ''' DivByTwoDQsDYs; InitEQSWP gives them cellCount + 1 entries, which is one per node when nodes
    ''' outnumber cells by one.
    ''' </summary>
    Public DY() As Double
    Public DQ() As Double
    ''' <summary>
    ''' Extra unknown from EQSWP, reset to 0 before each solve; the advance modes scale it and add
    ''' it to T (DXA known) or to XA (DT known).
    ''' </summary>
    Public PSI As Double
    Public E_ES As Double
    Public F_ES As Double
    Public H_ES As Double
    ''' <summary>
    ''' Stream-level residual; CheckStreamConvergence compares its magnitude with RSMAX, and
    ''' ZeroResiduals clears it with its three derivatives.
    ''' </summary>
    Public RS As Double
    Public DRSDYR As Double
    Public DRSDQR As Double
    Public DRSDPS As Double
    ''' <summary>
    ''' Tolerances written by SolutionModel.ComputeResidualTolerances at the start of every
    ''' iteration and read by the two convergence checks.
    ''' </summary>
    Public RCMAX As Double
    Public Const RCMXR As Double = 0.0001
    Public RMMAX As Double
    ''' <summary>
    ''' Beyond its use as a constant, this value also serves as the smallest DT allowed in
    ''' Readvance, the smallest DXA, the MaxY threshold in RunoffByDT and the depth step in
    ''' ZiUpstreamRecession.
    ''' </summary>
    Public Const RMMXR As Double = 0.001
    Public RSMAX As Double
    ''' <summary>
    ''' Diagnostic snapshots; SaveIteration(True) can append this very instance, which is why Delete
    ''' skips itself.
    ''' </summary>
    Private mIterations As List(Of Stream)
    ''' <summary>
    ''' -1 means this instance was never numbered as a snapshot; IterationNumber then falls back to
    ''' the list size.
    ''' </summary>
    Private mIterationNumber As Integer = -1
    Private mNodes As List(Of Node)
    Private mCells As List(Of Cell)
    ''' <summary>
    ''' Set by each entry method; CheckAdvanceDQsDYs only scales corrections in the two advance
    ''' modes.
    ''' </summary>
    Public Enum MODES As Integer
        DtKnownDxaUnknown = 1
        RunoffDtKnown = 2
        PondingDtKnown = 3
        DxaKnownDtUnknown = 4
    End Enum
    ''' <summary>
    ''' Values are distinct powers of two, but the shown code always assigns a single code, never a
    ''' combination.
    ''' </summary>
    Public Enum StreamErrorCodes As Integer
        [NoError] = 0
        ExcessiveBER = 1
        ExcessiveMIR = 2
        ExcessiveFER = 4
        TooSmallDT = 8
        TooLargeDT = 16
        TooSmallDXA = 32
        TooLargeDXA = 64
        TooSmallQin = 128
        InvalidParameter = 256
        DivByZero = 512
        OperationFailed = 1024
    End Enum
    Private mMode As MODES
    Private mIsPrimaryStream As Boolean
    Private mStreamNo, mKLB, mKRB As Integer
    Private mLBFLG As SolutionModel.LBFLGS
    Private mRBFLG As SolutionModel.RBFLGS
    Private mForceFER As Boolean
    Private mConverged As Boolean
    Private mCellsFailedCount As Integer
    ''' <summary>
    ''' Rolling windows of the last 12 TotalRC and TotalRM values; they are allocated only by
    ''' RunoffByDT and PondByDT, and CheckOscillatingDQsDYs shifts new totals in.
    ''' </summary>
    Private mHistoryRC() As Double
    Private mTotalRC As Double
    Private mHistoryRM() As Double
    Private mTotalRM As Double
    ''' <summary>
    ''' Counts of nodes driven to negative depth in the last UpdateQsYs, split into beginning,
    ''' middle and end regions.
    ''' </summary>
    Private mBERcount As Integer
    Private mMIRcount As Integer
    Private mFERcount As Integer
    Private mErrCode As StreamErrorCodes
    Private mErrMsg As String
    ''' <summary>
    ''' Node with the most negative depth after the last UpdateQsYs, or Nothing when every depth
    ''' stayed non-negative.
    ''' </summary>
    Private mErrNode As Node

    Public Function SOLMOD() As SolutionModel
        SOLMOD = mSolutionModel
    End Function
    Public Function Timestep() As Timestep
        Timestep = mTimestep
    End Function
    Public Function Plat() As Plat
        Plat = mPlat
    End Function
    Public Function Inflow() As Inflow
        Inflow = mInflow
    End Function
    Public Function Iterations() As List(Of Stream)
        Iterations = mIterations
    End Function
    ''' <summary>
    ''' A numbered snapshot returns its own number; otherwise the last index of the iteration list
    ''' is used, floored at 0 so an empty list gives 0 rather than -1.
    ''' </summary>
    Public Function IterationNumber() As Integer
        If -1 < mIterationNumber Then
            IterationNumber = mIterationNumber
        ElseIf (Not (mIterations Is Nothing)) Then
            IterationNumber = Math.Max(mIterations.Count - 1, 0)
        Else
            IterationNumber = 0
        End If
    End Function
    Public ReadOnly Property Nodes() As List(Of Node)
        Get
            Return mNodes
        End Get
    End Property
    ''' <summary>
    ''' The function result defaults to Nothing, so the node accessors return Nothing when the list
    ''' is missing or too short.
    ''' </summary>
    Public Function Node0() As Node
        If (Not (mNodes Is Nothing)) Then
            If (0 < mNodes.Count) Then Node0 = mNodes(0)
        End If
    End Function
    Public Function Node1() As Node
        If (Not (mNodes Is Nothing)) Then
            If (1 < mNodes.Count) Then Node1 = mNodes(1)
        End If
    End Function
    Public Function LastNode() As Node
        If (Not (mNodes Is Nothing)) Then
            If (0 < mNodes.Count) Then
                LastNode = mNodes(mNodes.Count - 1)
            End If
        End If
    End Function
    Public Function NextToLastNode() As Node
        If (Not (mNodes Is Nothing)) Then
            If (1 < mNodes.Count) Then
                NextToLastNode = mNodes(mNodes.Count - 2)
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the last node only while the right boundary flag is Advance; ReadvanceTipNode does
    ''' the same for Readvance.
    ''' </summary>
    Public Function AdvanceTipNode() As Node
        If (Me.RBFLG = SolutionModel.RBFLGS.Advance) Then
            AdvanceTipNode = Me.LastNode
        End If
    End Function
    Public Function AdvancePenultimateNode() As Node
        If (Me.RBFLG = SolutionModel.RBFLGS.Advance) Then
            AdvancePenultimateNode = Me.NextToLastNode
        End If
    End Function
    Public Function ReadvanceTipNode() As Node
        If (Me.RBFLG = SolutionModel.RBFLGS.Readvance) Then
            ReadvanceTipNode = Me.LastNode
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing for any right boundary flag other than Advance or Readvance, and
    ''' PenultimateNode follows suit.
    ''' </summary>
    Public Function TipNode() As Node
        TipNode = Me.AdvanceTipNode
        If (TipNode Is Nothing) Then TipNode = Me.ReadvanceTipNode
    End Function
    ''' <summary>
    ''' AdvanceByDT reads this node's X to get DXA, so that mode needs RBFLG to be Advance or
    ''' Readvance.
    ''' </summary>
    Public Function PenultimateNode() As Node
        If (Me.TipNode Is Nothing) Then
            PenultimateNode = Nothing
        Else
            PenultimateNode = Me.NextToLastNode
        End If
    End Function
    ''' <summary>
    ''' Numbering is 1-based and matched by reference, so the third node gives 3; a node not in the
    ''' list falls through the loop to -1.
    ''' </summary>
    Public Function NodeNumber(ByVal node As Node) As Integer
        Dim number As Integer = 1
        For Each n As Node In mNodes
            If (n Is node) Then GoTo FoundNode
            number += 1
        Next
        number = -1
FoundNode:
        NodeNumber = number
    End Function
    ''' <summary>
    ''' Zero-based index; a missing node gives -2 here because the -1 from NodeNumber is
    ''' decremented.
    ''' </summary>
    Public Function NodeIdx(ByVal node As Node) As Integer
        NodeIdx = NodeNumber(node) - 1
    End Function
    Public ReadOnly Property Cells() As List(Of Cell)
        Get
            Return mCells
        End Get
    End Property
    ''' <summary>
    ''' Unlike the node accessors, the cell accessors assume mCells exists.
    ''' </summary>
    Public Function Cell0() As Cell
        Cell0 = Nothing
        If (0 < mCells.Count) Then
            Cell0 = mCells(0)
        End If
    End Function
    Public Function LastCell() As Cell
        LastCell = Nothing
        If (0 < mCells.Count) Then
            LastCell = mCells(mCells.Count - 1)
        End If
    End Function
    Public Function NextToLastCell() As Cell
        NextToLastCell = Nothing
        If (1 < mCells.Count) Then
            NextToLastCell = mCells(mCells.Count - 2)
        End If
    End Function
    Public Function CellNumber(ByVal cell As Cell) As Integer
        Dim number As Integer = 1
        For Each c As Cell In mCells
            If (c Is cell) Then GoTo FoundCell
            number += 1
        Next
        number = -1
FoundCell:
        CellNumber = number
    End Function
    ''' <summary>
    ''' The 1-based number of a cell is also the 0-based index of the next cell; with 5 cells, cell
    ''' number 2 returns mCells(2), while the last cell (number 5) and a missing cell (-1) both
    ''' return Nothing.
    ''' </summary>
    Public Function NextCell(ByVal cell As Cell) As Cell
        Dim number As Integer
        NextCell = Nothing
        number = CellNumber(cell)
        If ((0 < number) And (number < mCells.Count)) Then
            NextCell = mCells(number)
        End If
    End Function
    ''' <summary>
    ''' Number minus 2 is the previous cell's index, so the first cell (number 1) and a missing cell
    ''' give Nothing.
    ''' </summary>
    Public Function PrevCell(ByVal cell As Cell) As Cell
        Dim number As Integer
        PrevCell = Nothing
        number = CellNumber(cell)
        If (1 < number) Then
            PrevCell = mCells(number - 2)
        End If
    End Function
    Public Function MODE() As MODES
        MODE = mMode
    End Function
    Public Property IsPrimaryStream() As Boolean
        Get
            Return mIsPrimaryStream
        End Get
        Friend Set(ByVal value As Boolean)
            mIsPrimaryStream = value
        End Set
    End Property
    Public Function StreamNo() As Integer
        StreamNo = mStreamNo
    End Function
    Public Property KLB() As Integer
        Get
            Return mKLB
        End Get
        Set(ByVal value As Integer)
            mKLB = value
        End Set
    End Property
    Public Property KRB() As Integer
        Get
            Return mKRB
        End Get
        Set(ByVal value As Integer)
            mKRB = value
        End Set
    End Property
    ''' <summary>
    ''' Distance from the first to the last node, and 0 when there are no nodes or only one; AYavg,
    ''' AZavg and AdjustSurfaceVolume divide by it.
    ''' </summary>
    Public Function Length() As Double
        Dim n0 As Node = Me.Node0
        Length = 0
        If (Not (n0 Is Nothing)) Then
            Dim nRB As Node = Me.LastNode
            If (Not (nRB Is Nothing)) Then
                Length = nRB.X - n0.X
            End If
        End If
    End Function
    Public Function StreamID() As String
        StreamID = mTimestep.TimestepID & "; Stream #" & mStreamNo.ToString
    End Function
    ''' <summary>
    ''' Previous stream is looked up by stream number while the next one is looked up by instance,
    ''' both through the Timestep.
    ''' </summary>
    Public Function PrevStream() As Stream
        PrevStream = mTimestep.PrevStream(mStreamNo)
    End Function
    Public Function NextStream() As Stream
        NextStream = mTimestep.NextStream(Me)
    End Function
    Public Property LBFLG() As SolutionModel.LBFLGS
        Get
            Return mLBFLG
        End Get
        Friend Set(ByVal value As SolutionModel.LBFLGS)
            mLBFLG = value
        End Set
    End Property
    Public Property RBFLG() As SolutionModel.RBFLGS
        Get
            Return mRBFLG
        End Get
        Friend Set(ByVal value As SolutionModel.RBFLGS)
            mRBFLG = value
        End Set
    End Property
    Public Property ForceFER() As Boolean
        Get
            Return mForceFER
        End Get
        Set(ByVal value As Boolean)
            mForceFER = value
        End Set
    End Property
    Public Function Converged() As Boolean
        Converged = mConverged
    End Function
    Public Function CellsFailedCount() As Integer
        CellsFailedCount = mCellsFailedCount
    End Function
    Public Overloads ReadOnly Property TotalRC() As Double
        Get
            Return mTotalRC
        End Get
    End Property
    Public Overloads ReadOnly Property TotalRM() As Double
        Get
            Return mTotalRM
        End Get
    End Property
    ''' <summary>
    ''' Reports the X and T of the first node flagged Overflow through the ByRef arguments; when
    ''' none is flagged they are left unchanged and False is returned.
    ''' </summary>
    Public Overloads Function Overflow(ByRef dist As Double, ByRef time As Double) As Boolean
        For Each n As Node In mNodes
            If (Not n.Overflow) Then Continue For
            dist = n.X
            time = n.T
            Overflow = True
            Exit Function
        Next
        Overflow = False
    End Function
    Public ReadOnly Property BERcount() As Integer
        Get
            Return mBERcount
        End Get
    End Property
    Public ReadOnly Property MIRcount() As Integer
        Get
            Return mMIRcount
        End Get
    End Property
    Public ReadOnly Property FERcount() As Integer
        Get
            Return mFERcount
        End Get
    End Property
    Public Property ErrCode() As StreamErrorCodes
        Get
            Return mErrCode
        End Get
        Friend Set(ByVal value As StreamErrorCodes)
            mErrCode = value
        End Set
    End Property
    Public Property ErrMsg() As String
        Get
            Return mErrMsg
        End Get
        Friend Set(ByVal value As String)
            mErrMsg = value
        End Set
    End Property
    Public Function ErrNode() As Node
        ErrNode = mErrNode
    End Function

    ''' <summary>
    ''' Takes nodes KLB..KRB inclusive and cells KLB..KRB-1, so KLB=2 and KRB=5 give 4 nodes and 3
    ''' cells; the objects remain the Timestep's own, and each cell is re-pointed at this stream.
    ''' </summary>
    Public Sub New(ByVal timestep As Timestep, ByVal streamNo As Integer, _
                   ByVal KLB As Integer, ByVal KRB As Integer, _
                   ByVal solmod As SolutionModel)
        Dim klt As Integer
        Dim n As Node
        Dim kct As Integer
        Dim c As Cell

        mTimestep = timestep
        mStreamNo = streamNo
        mKLB = KLB
        mKRB = KRB
        mSolutionModel = solmod
        mPlat = timestep.Plat
        mInflow = timestep.Inflow
        mNodes = New List(Of Node)
        For klt = KLB To KRB
            n = timestep.Nodes(klt)
            mNodes.Add(n)
        Next
        mCells = New List(Of Cell)
        For kct = KLB To (KRB - 1)
            c = timestep.Cells(kct)
            c.Stream = Me
            mCells.Add(c)
        Next
        ' New streams start with Inflow on the left and Advance on the right; the Friend setters
        ' change these later.
        mLBFLG = SolutionModel.LBFLGS.Inflow
        mRBFLG = SolutionModel.RBFLGS.Advance
        Me.ZeroResiduals()
        Me.ZeroTolerances()
    End Sub

    ''' <summary>
    ''' Builds a diagnostic snapshot: scalar state is copied, solver arrays are cloned only once
    ''' InitEQSWP has allocated them, and nodes and cells are rebuilt so later solver steps cannot
    ''' alter the snapshot; iteration history, convergence flags and error counts are not carried
    ''' over.
    ''' </summary>
    Public Sub New(ByVal stream As Stream)
        With stream
            mTimestep = .mTimestep
            mStreamNo = .mStreamNo
            mKLB = .mKLB
            mKRB = .mKRB
            mPlat = .mPlat
            mInflow = .mInflow
            mSolutionModel = .mSolutionModel
            mMode = .mMode
            mLBFLG = .mLBFLG
            mRBFLG = .mRBFLG
            mErrCode = .mErrCode
            mErrMsg = .mErrMsg
            mTotalRC = .mTotalRC
            mTotalRM = .mTotalRM
            ' Array.Clone gives each Double array its own storage, so later corrections on the
            ' live stream leave these values as they were.
            If (.DRCDYL IsNot Nothing) Then
                Me.DRCDYL = .DRCDYL.Clone
                Me.DRCDQL = .DRCDQL.Clone
                Me.DRCDYR = .DRCDYR.Clone
                Me.DRCDQR = .DRCDQR.Clone
                Me.DRCDPS = .DRCDPS.Clone
                Me.RC = .RC.Clone
                Me.RCMAX = .RCMAX
                Me.DRMDYL = .DRMDYL.Clone
                Me.DRMDQL = .DRMDQL.Clone
                Me.DRMDYR = .DRMDYR.Clone
                Me.DRMDQR = .DRMDQR.Clone
                Me.DRMDPS = .DRMDPS.Clone
                Me.RM = .RM.Clone
                Me.RMMAX = .RMMAX
                Me.DY = .DY.Clone
                Me.DQ = .DQ.Clone
                Me.PSI = .PSI
                Me.E_ES = .E_ES
                Me.F_ES = .F_ES
                Me.H_ES = .H_ES
                Me.RS = .RS
                Me.RSMAX = .RSMAX
                Me.DRSDYR = .DRSDYR
                Me.DRSDQR = .DRSDQR
                Me.DRSDPS = .DRSDPS
            End If

            Dim nThis, nOther, nThisLast, nThisNext As Node
            Dim cThis, cOther As Cell

            mNodes = New List(Of Node)
            For Each nOther In stream.mNodes
                ' Each node is copied and its CHNLGZ rerun, the same pairing the class uses
                ' whenever a node's state changes.
                nThis = nOther.Copy
                nThis.CHNLGZ()
                mNodes.Add(nThis)
            Next
            mCells = New List(Of Cell)
            ' A cell needs two nodes; cell k-1 of the copy joins copied nodes k-1 and k, mirroring
            ' the source cell at the same index, which assumes the source has one more node than
            ' cells.
            If (2 <= mNodes.Count) Then
                nThisLast = mNodes(0)
                For k As Integer = 1 To (mNodes.Count - 1)
                    nThisNext = mNodes(k)
                    cOther = .mCells(k - 1)
                    cThis = Nothing
                    ' With no earlier cell on the source, the new cell is built from the left
                    ' node's EarlierNode; otherwise it is linked to the source's earlier cell.
                    ' CopyData then transfers the cell values either way.
                    If (cOther.EarlierCell Is Nothing) Then
                        cThis = New Cell(mTimestep, nThisLast, nThisNext, _
                                         nThisLast.EarlierNode, Nothing)
                    Else
                        cThis = New Cell(mTimestep, nThisLast, nThisNext, _
                                         cOther.EarlierCell)
                    End If
                    cThis.Stream = Me
                    cOther.CopyData(cThis)
                    mCells.Add(cThis)
                    nThisLast = nThisNext
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Recursively deletes snapshots, skipping the entry that is this instance (added by
    ''' SaveIteration(True)) so the recursion ends; afterwards the list is gone and SaveIteration
    ''' recreates it on demand.
    ''' </summary>
    Public Sub Delete()
        If (mIterations Is Nothing) Then Exit Sub
        Dim iteration As Stream
        For Each iteration In mIterations
            If (Not (iteration Is Me)) Then iteration.Delete()
        Next
        mIterations.Clear()
        mIterations.TrimExcess()
        mIterations = Nothing
    End Sub
    ''' <summary>
    ''' Clears only the stream-level RS terms; the per-cell arrays are rebuilt by InitEQSWP.
    ''' </summary>
    Public Sub ZeroResiduals()
        RS = 0
        DRSDYR = 0
        DRSDQR = 0
        DRSDPS = 0
    End Sub
    ''' <summary>
    ''' Tolerances are recomputed by ComputeResidualTolerances on every iteration, so zero here is
    ''' only an initial state.
    ''' </summary>
    Public Sub ZeroTolerances()
        RCMAX = 0
        RMMAX = 0
        RSMAX = 0
    End Sub
    ''' <summary>
    ''' A negative KLB keeps the current left bound, and a KRB below the resulting KLB keeps the
    ''' current right bound; calling with no arguments therefore reloads the same range, with every
    ''' node reloaded from its earlier state.
    ''' </summary>
    Friend Sub LoadFromEarlier(Optional ByVal KLB As Integer = -1, _
                               Optional ByVal KRB As Integer = -1)
        Dim klt As Integer
        If (KLB < 0) Then
            KLB = Me.KLB
        Else
            Me.KLB = KLB
        End If
        If (KRB < KLB) Then
            KRB = Me.KRB
        Else
            Me.KRB = KRB
        End If

        Dim kct As Integer
        ' The old lists are emptied and replaced rather than reused, and the cells in the new
        ' range are claimed for this stream again.
        If (Not (mNodes Is Nothing)) Then
            mNodes.Clear()
            mNodes.TrimExcess()
            mNodes = Nothing
        End If
        mNodes = New List(Of Node)
        Dim n As Node
        Dim c As Cell
        For klt = KLB To KRB
            n = Me.Timestep.Nodes(klt)
            mNodes.Add(n)
            n.LoadFromEarlier()
        Next
        If (Not (mCells Is Nothing)) Then
            mCells.Clear()
            mCells.TrimExcess()
            mCells = Nothing
        End If
        mCells = New List(Of Cell)
        For kct = KLB To (KRB - 1)
            c = Me.Timestep.Cells(kct)
            c.Stream = Me
            mCells.Add(c)
        Next

    End Sub
    ''' <summary>
    ''' KLB moves right only when a cell was actually removed; the detached cell's Stream is cleared
    ''' so HighlightCells skips it, while a lone node is dropped without changing KLB.
    ''' </summary>
    Public Sub RemoveFirstNodeAndCell()
        Dim ncNodes As Integer = mNodes.Count
        Dim ncCells As Integer = mCells.Count
        If (0 < ncCells) Then
            mCells(0).Stream = Nothing
            mCells.RemoveAt(0)
            mKLB += 1
        End If
        If (0 < ncNodes) Then
            mNodes.RemoveAt(0)
        End If
    End Sub
    ''' <summary>
    ''' Re-extends the stream leftward with the Timestep cell before Cell0 and that cell's left
    ''' node, undoing RemoveFirstNodeAndCell; with no previous cell nothing changes.
    ''' </summary>
    Public Sub RestoreFirstNodeAndCell()
        Dim c As Cell = mTimestep.PrevCell(Me.Cell0)
        If (c Is Nothing) Then Exit Sub
        c.Stream = Me
        Dim n As Node = c.L
        If (n Is Nothing) Then Exit Sub
        mNodes.Insert(0, n)
        mCells.Insert(0, c)
        mKLB -= 1
    End Sub
    ''' <summary>
    ''' The last node and cell are removed together and only when a cell exists, which keeps one
    ''' more node than cells; a single remaining node is left in place.
    ''' </summary>
    Public Sub RemoveLastNodeAndCell()
        Dim ncNodes As Integer = mNodes.Count
        Dim ncCells As Integer = mCells.Count
        If (0 < ncCells) Then
            mCells(ncCells - 1).Stream = Nothing
            mNodes.RemoveAt(ncNodes - 1)
            mCells.RemoveAt(ncCells - 1)
            mKRB -= 1
        End If
    End Sub
    ''' <summary>
    ''' Stamps every node with the same time and reruns its CHNLGZ, as each solver entry point does
    ''' before iterating.
    ''' </summary>
    Public Sub SetT(ByVal T As Double)
        For Each n As Node In mNodes
            n.T = T
            n.CHNLGZ()
        Next
    End Sub
    ''' <summary>
    ''' Builds a tab-separated table: a header of cell numbers, then rows F(1) to F(9), each ending
    ''' with two tabs and the row sum. Two cells with F(1) of 1 and 2 give the row F(1),
    ''' 1.00000E+00, 2.00000E+00, blank, 3.00000E+00; with no cells each row holds only a zero sum.
    ''' </summary>
    Public Shared Sub CopyFsToClipboard(ByVal stream As Stream)
        Dim sF As String = Nothing
        Dim nRows As Integer = 9
        Dim s(nRows) As String
        Dim f(nRows) As Double
        For Each cell As Cell In stream.Cells
            ' The header string is still Nothing only before the first cell, which marks where
            ' each row label must start; index 0 of both arrays is never used.
            If (sF = Nothing) Then
                sF = vbTab & cell.Number
                For i As Integer = 1 To nRows
                    s(i) = "F(" & i.ToString & ")" & _
                           vbTab & _
                           Format(cell.F(i), "0.00000E+00")
                    f(i) = cell.F(i)
                Next
            Else
                sF = sF & vbTab & cell.Number
                For i As Integer = 1 To nRows
                    s(i) = s(i) & _
                           vbTab & _
                           Format(cell.F(i), "0.00000E+00")
                    f(i) = f(i) + cell.F(i)
                Next
            End If
        Next
        sF = sF & vbTab & vbTab & "Sum"
        For i As Integer = 1 To nRows
            s(i) = s(i) & vbTab & vbTab & _
                   Format(f(i), "0.00000E+00")
        Next
        Dim str As String = sF & vbNewLine
        For i As Integer = 1 To nRows
            str = str & s(i) & vbNewLine
        Next
        ' Passing True to SetDataObject keeps the text on the clipboard after the application
        ' exits.
        Clipboard.SetDataObject(str, True)
    End Sub
    ''' <summary>
    ''' Writes the same F table as CopyFsToClipboard to a text file chosen in a save dialog; a
    ''' cancelled dialog or empty name writes nothing, and I/O errors are shown in a message box
    ''' rather than passed to the caller.
    ''' </summary>
    Public Shared Sub ExportFsToFile(ByVal stream As Stream)
        Dim sfd As SaveFileDialog = New SaveFileDialog
        With sfd
            .Filter = "txt files (*.txt)|*.txt"
            .RestoreDirectory = True
        End With
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            If (sfd.ShowDialog = DialogResult.OK) Then
                Dim str As String = sfd.FileName
                If (0 < str.Length) Then
                    sw = New System.IO.StreamWriter(str)
                    If (Not (sw Is Nothing)) Then
                        Dim s As String = Nothing
                        Dim nRows As Integer = 9
                        Dim rows(nRows) As String
                        Dim rowSums(nRows) As Double
                        For Each cell As Cell In stream.Cells
                            If (s = Nothing) Then
                                s = vbTab & cell.Number
                                For i As Integer = 1 To nRows
                                    rows(i) = "F(" & i.ToString & ")" & _
                                              vbTab & _
                                              Format(cell.F(i), "0.00000E+00")
                                    rowSums(i) = cell.F(i)
                                Next
                            Else
                                s = s & vbTab & cell.Number
                                For i As Integer = 1 To nRows
                                    rows(i) = rows(i) & _
                                              vbTab & _
                                              Format(cell.F(i), "0.00000E+00")
                                    rowSums(i) = rowSums(i) + cell.F(i)
                                Next
                            End If
                        Next
                        s = s & vbTab & vbTab & "Sum"
                        For i As Integer = 1 To nRows
                            rows(i) = rows(i) & vbTab & vbTab & _
                                      Format(rowSums(i), "0.00000E+00")
                        Next
                        sw.WriteLine(s)
                        For i As Integer = 1 To nRows
                            sw.WriteLine(rows(i))
                        Next
                        sw.Close()
                    End If
                End If
            End If
        Catch exception As Exception
            Dim errString As String = "Error opening or writing file" & vbCr & vbCr
            errString = errString & exception.Message
            Const sTitle As String = "Export Error"
            MsgBox(errString, CType(MsgBoxStyle.OkOnly + _
                                    MsgBoxStyle.Exclamation, _
                                    MsgBoxStyle), sTitle)
        Finally
            ' Closes the writer on the exception path as well, when the close inside the Try was
            ' never reached.
            If Not (sw Is Nothing) Then sw.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Copies two rows, VYLR and VZLR per cell plus their sums, in the same tab layout; the sums
    ''' match what VY and VZ return for the stream.
    ''' </summary>
    Public Shared Sub CopyCellEquationsToClipboard(ByVal stream As Stream)
        Dim vl As String = Nothing
        Dim vy As String = Nothing
        Dim vy_Total As Double
        Dim vz As String = Nothing
        Dim vz_Total As Double
        For Each cell As Cell In stream.Cells
            If (vl = Nothing) Then
                vl = vbTab & cell.Number
                vy = "VYLR" & vbTab & Format(cell.VYLR, "0.00000E+00")
                vy_Total = cell.VYLR
                vz = "VZLR" & vbTab & Format(cell.VZLR, "0.00000E+00")
                vz_Total = cell.VZLR
            Else
                vl = vl & vbTab & cell.Number
                vy = vy & vbTab & Format(cell.VYLR, "0.00000E+00")
                vy_Total = vy_Total + cell.VYLR
                vz = vz & vbTab & Format(cell.VZLR, "0.00000E+00")
                vz_Total = vz_Total + cell.VZLR
            End If
        Next
        vl = vl & vbTab & vbTab & "Sum"
        vy = vy & vbTab & vbTab & Format(vy_Total, "0.00000E+00")
        vz = vz & vbTab & vbTab & Format(vz_Total, "0.00000E+00")

        Dim s As String = vl & vbNewLine
        s = s & vy & vbNewLine
        s = s & vz & vbNewLine

        Clipboard.SetDataObject(s, True)

    End Sub
    ''' <summary>
    ''' The running maximum starts at 0, so an empty stream or all-negative depths give 0;
    ''' RunoffByDT and PondByDT compare this against their thresholds.
    ''' </summary>
    Public Function MaxY() As Double
        Dim maxValue As Double = 0
        For Each n As Node In mNodes
            If (maxValue < n.Y) Then maxValue = n.Y
        Next
        MaxY = maxValue
    End Function
    Public Function MaxZ() As Double
        Dim maxValue As Double = 0
        For Each n As Node In mNodes
            If (maxValue < n.Z) Then maxValue = n.Z
        Next
        MaxZ = maxValue
    End Function
    ''' <summary>
    ''' Plain node average; with no nodes the Double division 0 / 0 gives NaN.
    ''' </summary>
    Public Function Yavg() As Double
        Dim sumY As Double = 0
        For Each n As Node In mNodes
            sumY = sumY + n.Y
        Next
        Yavg = sumY / mNodes.Count
    End Function
    Public Function VY() As Double
        Dim total As Double = 0
        Dim cell As Cell = Nothing
        If (0 < mCells.Count) Then
            For Each cell In mCells
                total = total + cell.VYLR
            Next
        End If
        VY = total
    End Function
    ''' <summary>
    ''' Total VYLR over stream length, for example 12 over a length of 4 gives 3; a zero length
    ''' gives an infinite or NaN result.
    ''' </summary>
    Public Function AYavg() As Double
        Dim VY As Double = Me.VY
        AYavg = VY / Me.Length
    End Function
    Public Function VZ() As Double
        Dim total As Double = 0
        Dim cell As Cell = Nothing
        If (0 < mCells.Count) Then
            For Each cell In mCells
                total = total + cell.VZLR
            Next
        End If
        VZ = total
    End Function
    Public Function AZavg() As Double
        Dim VZ As Double = Me.VZ
        AZavg = VZ / Me.Length
    End Function
    ''' <summary>
    ''' Splits DeltaVolume by each cell's share of the length: with DeltaVolume 10, cells of DXLR 1
    ''' and 3 and Length 4 receive 2.5 and 7.5, which adds back to 10 when the DXLR values sum to
    ''' Length.
    ''' </summary>
    Friend Sub AdjustSurfaceVolume(ByVal DeltaVolume As Double)
        For Each cell As Cell In mCells
            Dim dv As Double = DeltaVolume * cell.DXLR / Me.Length
            cell.AdjustSurfaceVolume(dv)
        Next
    End Sub          ' AdjustSurfaceVolume
    ''' <summary>
    ''' Only nodes holding positive AY are infiltrated.
    ''' </summary>
    Friend Sub InfiltrateAY()
        For Each n As Node In Me.Nodes
            If (0 < n.AY) Then n.InfiltrateAY()
        Next
    End Sub
    ''' <summary>
    ''' T is known only as a first guess and DT is solved for: each iteration's PSI is added to
    ''' both, so they leave by reference as the converged values.
    ''' </summary>
    Public Sub AdvanceByDXA(ByRef T As Double, ByRef DT As Double)
        Const sAdvanceByDXA As String = "Stream:AdvanceByDXA()"
        Try
            ' Fewer than two nodes means there is no cell to solve, so each node is infiltrated
            ' and the state is recorded as a solution without iterating.
            If (Me.Nodes.Count < 2) Then
                For Each n As Node In mNodes
                    n.InfiltrateAY()
                Next
                Me.SaveIteration(True)
                Exit Sub
            End If

            mMode = MODES.DxaKnownDtUnknown
            mErrCode = StreamErrorCodes.NoError
            mErrMsg = String.Empty
            Call InitEQSWP()
            Dim nowTimestep As Timestep = Me.Timestep()
            Dim prevTimestep As Timestep = nowTimestep.EarlierTimestep
            ' Lower bound that T must stay above; it remains 0 when there is no earlier timestep,
            ' so T then only has to stay positive.
            Dim Tsave As Double = 0

            If (T < 0) Then
                mErrCode = StreamErrorCodes.InvalidParameter
                mErrMsg = "Negative Time: T = " + Utilities.HHMMSSFF(T, 0)
                Throw New Exception(mErrMsg)
            End If
            If Not (prevTimestep Is Nothing) Then
                Tsave = prevTimestep.T
                If (T <= Tsave) Then
                    mErrCode = StreamErrorCodes.InvalidParameter
                    mErrMsg = "Time not advancing: T = " + Utilities.HHMMSSFF(T, 0)
                    Throw New Exception(mErrMsg)
                End If
            End If
            For Each n As Node In mNodes
                n.T = T
                n.CHNLGZ()
            Next

            Dim iterationCount As Integer = nowTimestep.MaxIterations
            Dim iteration As Integer
            For iteration = 1 To iterationCount
                Call mSolutionModel.ComputeResidualTolerances(Me, DT)
                Dim cellsConverged As Boolean = _
                    Me.CheckCellsConvergence(DT)
                Dim streamConverged As Boolean = _
                    Me.CheckStreamConvergence(DT)
                mConverged = cellsConverged And streamConverged
                ' Convergence is accepted only from the second pass on, so at least one correction
                ' is always applied even if the start state already meets tolerance.
                If ((1 < iteration) And mConverged) Then
                    mErrCode = StreamErrorCodes.NoError
                    mErrMsg = sAdvanceByDXA & " - succeeded"
                    Exit For
                End If
                ' In the last two passes a single failing cell is tolerated; with MaxIterations 20
                ' this applies at iterations 19 and 20.
                If (((iterationCount - 2) < iteration) And (mCellsFailedCount = 1)) Then
                    mErrCode = StreamErrorCodes.NoError
                    mErrMsg = sAdvanceByDXA & " - succeeded"
                    Exit For
                End If
                Me.SaveIteration(False)
                PSI = 0
                mSolutionModel.EQSWP(Me)
                ' CheckAdvanceDQsDYs may already have halved the corrections; the loop keeps
                ' halving DQ, DY and the factor together until T + PSI * advance lies above Tsave.
                ' For T 100, Tsave 90 and PSI -20: 80 and then 90 are rejected, and the factor
                ' stops at 0.25, so PSI becomes -5.
                Dim advance As Double = Me.CheckAdvanceDQsDYs
                While ((T + (PSI * advance)) <= Tsave)
                    Me.DivByTwoDQsDYs()
                    advance = advance / 2
                End While
                PSI = PSI * advance

                ' Shifting T and DT by the same PSI keeps DT equal to the gap from the previous
                ' time if it started that way.
                T = T + PSI
                DT = DT + PSI
                If (Double.IsNaN(T)) Then
                    mErrCode = StreamErrorCodes.InvalidParameter
                    mErrMsg = "T is NaN"
                    Throw New Exception(mErrMsg)
                End If
                ' These step-size limits apply per boundary flag, and the Advance check is skipped
                ' while T is at most 1.
                If ((Me.RBFLG = SolutionModel.RBFLGS.Advance) And _
                    (1 < T) And (DT <= 0.1)) Then
                    mErrCode = StreamErrorCodes.TooSmallDT
                    mErrMsg = "DT = " + Utilities.HHMMSSFF(DT, 0)
                    Throw New Exception(mErrMsg)
                End If
                If ((Me.RBFLG = SolutionModel.RBFLGS.Readvance) And _
                    (DT <= RMMXR)) Then
                    mErrCode = StreamErrorCodes.TooSmallDT
                    mErrMsg = "DT = " + Utilities.HHMMSSFF(DT, 0)
                    Throw New Exception(mErrMsg)
                End If

                ' UpdateQsYs has already written a message naming the deepest negative node, and
                ' that message is what gets thrown.
                mErrCode = Me.UpdateQsYs(T)
                If (Not (mErrCode = StreamErrorCodes.NoError)) Then Throw New Exception(mErrMsg)
            Next    ' For iteration = 1 To iterationCount
            ' A VB For loop that runs out leaves its counter at MaxIterations + 1, so reaching the
            ' limit is detected here, while Exit For leaves the counter within range.
            If (iteration <= nowTimestep.MaxIterations) Then
                Me.SaveIteration(True)
            Else
                mErrMsg = "No solution found"
                Throw New Exception(mErrMsg)
            End If

        Catch exception As Exception
            ' A specific code set earlier is kept, and only an unset code becomes OperationFailed;
            ' the method prefix is added once, the failing state is recorded as a snapshot, and a
            ' new exception carries the message.
            If (mErrCode = StreamErrorCodes.NoError) Then _
                mErrCode = StreamErrorCodes.OperationFailed
            If (exception.Message.StartsWith(sAdvanceByDXA)) Then
                mErrMsg = exception.Message
            Else
                mErrMsg = sAdvanceByDXA & " - " & exception.Message
            End If
            Me.SaveIteration(False)
            Throw New Exception(mErrMsg)
        End Try
    End Sub             ' AdvanceByDXA
    ''' <summary>
    ''' T is fixed and the tip position XA is solved for through PSI; DT comes from the earlier
    ''' timestep, which must exist, and these checks run outside the Try so their errors carry no
    ''' method prefix and record no snapshot.
    ''' </summary>
    Public Sub AdvanceByDT(ByVal T As Double, ByRef XA As Double)
        Const sAdvanceByDT As String = "Stream:AdvanceByDT()"
        Dim nowTimestep As Timestep = Me.Timestep()
        Dim prevTimestep As Timestep = nowTimestep.EarlierTimestep
        Dim Tsave As Double = prevTimestep.T
        Dim XAsave As Double = prevTimestep.XA
        If (T <= Tsave) Then
            mErrCode = StreamErrorCodes.InvalidParameter
            mErrMsg = "Time not advancing: T = " + Utilities.HHMMSSFF(T, 0)
            Throw New Exception(mErrMsg)
        End If
        If (XA <= XAsave) Then
            mErrCode = StreamErrorCodes.InvalidParameter
            mErrMsg = "Distance not advancing: XA = " + XA.ToString
            Throw New Exception(mErrMsg)
        End If
        Dim DT As Double = T - Tsave

        Try
            If (Me.Nodes.Count < 2) Then
                For Each n As Node In mNodes
                    n.InfiltrateAY()
                Next
                Me.SaveIteration(True)
                Exit Sub
            End If

            mMode = MODES.DtKnownDxaUnknown
            mErrCode = StreamErrorCodes.NoError
            mErrMsg = String.Empty
            Call InitEQSWP()
            Dim nA As Node = Me.LastNode
            ' The tip node starts at the caller's XA guess and is moved to each corrected XA after
            ' every pass.
            nA.X = XA
            For Each n As Node In mNodes
                n.T = T
                n.CHNLGZ()
            Next
            Dim DXA As Double
            Dim iterationCount As Integer = nowTimestep.MaxIterations
            Dim iteration As Integer
            For iteration = 1 To iterationCount
                Call mSolutionModel.ComputeResidualTolerances(Me, DT)
                Dim cellsConverged As Boolean = _
                    Me.CheckCellsConvergence(DT)
                Dim streamConverged As Boolean = _
                    Me.CheckStreamConvergence(DT)
                mConverged = cellsConverged And streamConverged
                If ((1 < iteration) And mConverged) Then
                    mErrCode = StreamErrorCodes.NoError
                    mErrMsg = sAdvanceByDT & " - succeeded"
                    Exit For
                End If
                Me.SaveIteration(False)
                PSI = 0
                mSolutionModel.EQSWP(Me)
                If Double.IsNaN(PSI) Then
                    mErrMsg = "PSI is NaN; Solution not progressing"
                    Throw New Exception(mErrMsg)
                End If
                Dim advance As Double = Me.CheckAdvanceDQsDYs
                ' Same halving as in AdvanceByDXA but against position: with XA 50, XAsave 45 and
                ' PSI -10 the factor drops to 0.25, so XA becomes 47.5.
                While (((XA + (PSI * advance)) <= XAsave))
                    Me.DivByTwoDQsDYs()
                    advance = advance / 2
                End While
                PSI = PSI * advance

                XA = XA + PSI
                ' DXA is measured from the penultimate node, and a value at or below RMMXR stops
                ' the solve with TooSmallDXA.
                DXA = XA - Me.PenultimateNode.X
                nA.X = XA
                If (DXA <= RMMXR) Then
                    mErrCode = StreamErrorCodes.TooSmallDXA
                    mErrMsg = "DXA = " + DXA.ToString
                    Throw New Exception(mErrMsg)
                End If

                mErrCode = Me.UpdateQsYs(T)
                If (Not (mErrCode = StreamErrorCodes.NoError)) Then Throw New Exception(mErrMsg)
            Next    ' For iteration = 1 To iterationCount
            If (iteration <= nowTimestep.MaxIterations) Then
                Me.SaveIteration(True)
            Else
                mErrMsg = "No solution found"
                Throw New Exception(mErrMsg)
            End If
        Catch exception As Exception
            If (mErrCode = StreamErrorCodes.NoError) Then _
                mErrCode = StreamErrorCodes.OperationFailed
            If (exception.Message.StartsWith(sAdvanceByDT)) Then
                mErrMsg = exception.Message
            Else
                mErrMsg = sAdvanceByDT & " - " & exception.Message
            End If
            Me.SaveIteration(False)
            Throw New Exception(mErrMsg)
        End Try
    End Sub             ' AdvanceByDT
    ''' <summary>
    ''' Both T and DT are fixed, so PSI is not applied here; iteration corrects only node depths and
    ''' discharges, with checks for negative time and NaN since there is no positive-step check
    ''' against Tsave.
    ''' </summary>
    Public Sub RunoffByDT(ByVal T As Double, ByVal DT As Double)
        Const sRunoffByDT As String = "Stream:RunoffByDT()"
        Try
            If (Me.Nodes.Count < 2) Then
                For Each n As Node In mNodes
                    n.InfiltrateAY()
                Next
                Me.SaveIteration(True)
                Exit Sub
            End If

            mMode = MODES.RunoffDtKnown
            mErrCode = StreamErrorCodes.NoError
            mErrMsg = String.Empty
            Call InitEQSWP()
            Dim nowTimestep As Timestep = Me.Timestep()
            Dim prevTimestep As Timestep = nowTimestep.EarlierTimestep
            ' NaN compares false in both tests above, which is why it needs a test of its own.
            If (Not (prevTimestep Is Nothing)) AndAlso (T <= prevTimestep.T) Then
                mErrCode = StreamErrorCodes.InvalidParameter
                mErrMsg = "Time not advancing: T = " + Utilities.HHMMSSFF(T, 0)
                Throw New Exception(mErrMsg)
            End If
            If (T < 0) Then
                mErrCode = StreamErrorCodes.InvalidParameter
                mErrMsg = "Negative Time: T = " + Utilities.HHMMSSFF(T, 0)
                Throw New Exception(mErrMsg)
            End If
            If (Double.IsNaN(T)) Then
                mErrCode = StreamErrorCodes.InvalidParameter
                mErrMsg = "Invalid Time: " + _
                                 "T = NaN"
                Throw New Exception(mErrMsg)
            End If

            For Each n As Node In mNodes
                n.T = T
                n.CHNLGZ()
            Next
            ' Reallocating clears the oscillation history for every call, so detection starts
            ' fresh with 12 zero entries.
            ReDim mHistoryRC(RcRmHistoryBound), mHistoryRM(RcRmHistoryBound)
            Dim LastNode As Node = Me.LastNode
            Dim iterationCount As Integer = nowTimestep.MaxIterations
            Dim iteration As Integer
            For iteration = 1 To iterationCount
                Call mSolutionModel.ComputeResidualTolerances(Me, DT)
                Dim cellsConverged As Boolean = _
                    Me.CheckCellsConvergence(DT)
                Dim streamConverged As Boolean = _
                    Me.CheckStreamConvergence(DT)
                mConverged = cellsConverged And streamConverged
                If ((1 < iteration) And mConverged) Then
                    mErrCode = StreamErrorCodes.NoError
                    mErrMsg = sRunoffByDT & " - succeeded"
                    Exit For
                End If
                Me.SaveIteration(False)
                PSI = 0
                mSolutionModel.EQSWP(Me)
                ' AndAlso means the history only advances while the last node sits exactly at the
                ' plat's length.
                Dim oscillatingDQsDYs As Boolean = _
                        ((LastNode.X = mPlat.Length) AndAlso Me.CheckOscillatingDQsDYs())
                ' When oscillation is detected the corrections have already been halved inside
                ' CheckOscillatingDQsDYs, so UpdateQsYs applies the smaller step.
                mErrCode = Me.UpdateQsYs(T)
                If (Not (mErrCode = StreamErrorCodes.NoError)) Then Throw New Exception(mErrMsg)
                ' Both oscillation exits leave the loop early and are then saved as a solution;
                ' with MaxY below RMMXR the remaining surface water is infiltrated first.
                If (oscillatingDQsDYs) Then
                    If (Me.MaxY < RMMXR) Then
                        Call Me.InfiltrateAY()
                        mErrMsg = "Solution Oscillating - Complete"
                        Exit For
                    Else
                        mErrMsg = "Solution Oscillating"
                        Exit For
                    End If
                End If      ' If (oscillatingDQsDYs) Then
            Next    ' For iteration = 1 To iterationCount
            If (iteration <= nowTimestep.MaxIterations) Then
                Me.SaveIteration(True)
            Else
                mErrMsg = "No solution found"
                Throw New Exception(mErrMsg)
            End If
        Catch exception As Exception
            If (mErrCode = StreamErrorCodes.NoError) Then _
                mErrCode = StreamErrorCodes.OperationFailed
            If (exception.Message.StartsWith(sRunoffByDT)) Then
                mErrMsg = exception.Message
            Else
                mErrMsg = sRunoffByDT & " - " & exception.Message
            End If
            Me.SaveIteration(False)
            Throw New Exception(mErrMsg)
        End Try
    End Sub             ' RunoffByDT
    ''' <summary>
    ''' Same flow as RunoffByDT, but oscillation is checked every pass and the infiltration
    ''' threshold on MaxY is 0.003.
    ''' </summary>
    Public Sub PondByDT(ByVal T As Double, ByVal DT As Double)
        Const sPondByDT As String = "Stream:PondByDT()"
        Try
            If (Me.Nodes.Count < 2) Then
                For Each n As Node In mNodes
                    n.InfiltrateAY()
                Next
                Me.SaveIteration(True)
                Exit Sub
            End If

            mMode = MODES.PondingDtKnown
            mErrCode = StreamErrorCodes.NoError
            mErrMsg = String.Empty
            Call InitEQSWP()
            Dim nowTimestep As Timestep = Me.Timestep()
            Dim prevTimestep As Timestep = nowTimestep.EarlierTimestep
            If (Not (prevTimestep Is Nothing)) AndAlso (T <= prevTimestep.T) Then
                mErrCode = StreamErrorCodes.InvalidParameter
                mErrMsg = "Time not advancing: T = " + Utilities.HHMMSSFF(T, 0)
                Throw New Exception(mErrMsg)
            End If
            If (T < 0) Then
                mErrCode = StreamErrorCodes.InvalidParameter
                mErrMsg = "Negative Time: T = " + Utilities.HHMMSSFF(T, 0)
                Throw New Exception(mErrMsg)
            End If
            If (Double.IsNaN(T)) Then
                mErrCode = StreamErrorCodes.InvalidParameter
                mErrMsg = "Invalid Time: T = NaN"
                Throw New Exception(mErrMsg)
            End If
            For Each n As Node In mNodes
                n.T = T
                n.CHNLGZ()
            Next
            ReDim mHistoryRC(RcRmHistoryBound), mHistoryRM(RcRmHistoryBound)
            Dim iterationCount As Integer = nowTimestep.MaxIterations
            Dim iteration As Integer
            For iteration = 1 To iterationCount
                Call mSolutionModel.ComputeResidualTolerances(Me, DT)
                Dim cellsConverged As Boolean = _
                    Me.CheckCellsConvergence(DT)
                Dim streamConverged As Boolean = _
                    Me.CheckStreamConvergence(DT)
                mConverged = cellsConverged And streamConverged
                If ((1 < iteration) And mConverged) Then
                    mErrCode = StreamErrorCodes.NoError
                    mErrMsg = sPondByDT & " - succeeded"
                    Exit For
                End If
                Me.SaveIteration(False)
                PSI = 0
                mSolutionModel.EQSWP(Me)
                Dim oscillatingDQsDYs As Boolean = _
                    Me.CheckOscillatingDQsDYs()
                mErrCode = Me.UpdateQsYs(T)
                If (Not (mErrCode = StreamErrorCodes.NoError)) Then Throw New Exception(mErrMsg)
                If (oscillatingDQsDYs) Then
                    If (Me.MaxY < 0.003) Then
                        Call Me.InfiltrateAY()
                        mErrMsg = "Solution Oscillating - Complete"
                        Exit For
                    Else
                        mErrMsg = "Solution Oscillating"
                        Exit For
                    End If
                End If
            Next    ' For iteration = 1 To iterationCount
            If (iteration <= nowTimestep.MaxIterations) Then
                Me.SaveIteration(True)
            Else
                mErrMsg = "No solution found"
                Throw New Exception(mErrMsg)
            End If
        Catch exception As Exception
            If (mErrCode = StreamErrorCodes.NoError) Then _
                mErrCode = StreamErrorCodes.OperationFailed
            If (exception.Message.StartsWith(sPondByDT)) Then
                mErrMsg = exception.Message
            Else
                mErrMsg = sPondByDT & " - " & exception.Message
            End If
            Me.SaveIteration(False)
            Throw New Exception(mErrMsg)
        End Try
    End Sub             ' PondByDT
    ''' <summary>
    ''' Builds a recession profile by shooting: it finds an upstream depth Y2L whose march through
    ''' the cells, via ZIKWrecession per cell, balances continuity, then optionally solves cells
    ''' beyond KC by bisection on depth. maxK, maxKMax, Ycutoff, SfdifL/SfdifR, ZIRecession and
    ''' Shoot1 are returned by reference.
    ''' </summary>
    Friend Sub ZiUpstreamRecession(ByVal T As Double, ByVal DT As Double, _
                                   ByRef maxK As Integer, ByRef maxKMax As Integer, _
                                   ByRef Ycutoff As Double, ByRef SfdifR As Double, _
                                   ByRef SfdifL As Double, ByRef ZIRecession As Boolean, _
                                   ByRef Shoot1 As Boolean)
        Dim AYL As Double, AYLstar As Double, AYR As Double, AYRstar As Double
        Dim nowCell As Cell
        Dim dADY As Double
        Dim Converged As Boolean, KLoop As Boolean
        Dim DQds As Double, Celerity As Double, dWPDY As Double
        Dim DVLR As Double, DVXH As Double, DFX As Double
        Dim K As Integer, cellCount As Integer, KC As Integer
        Dim SubCritical As Boolean
        Dim nodeCount As Integer = mNodes.Count
        cellCount = mCells.Count
        Dim nodeR As Node
        Dim Weight As Double, QL As Double
        Dim QR As Double = 0
        Dim Fres As Double = 0
        Dim Scale As Double, RcTol As Double
        Dim Shoot1Q As Boolean
        Dim S0 As Double, SfqL As Double, SfqR As Double, SfqHigh As Double, SfqLow As Double
        Dim Beta As Double, WP As Double, Y2L As Double, Ystart As Double
        Dim YL As Double, Y1L As Double, Yupper As Double, Ylower As Double
        Dim YR As Double, Y1R As Double, Ytest As Double
        Dim passCount As Integer
        Dim Yhigh As Double, Ylow As Double
        Dim Imax As Integer

        For K = 0 To (nodeCount - 1)
            Dim n As Node = mNodes(K)
            n.T = T
            n.CHNLGZ()
        Next

        ' The message is set before the snapshot so diagnostic copies carry the phase label.
        ErrMsg = "ZI Recession Start"
        Call Me.SaveIteration(False)

        Beta = 1.0
        K = 0
        nowCell = mCells(K)
        nodeR = nowCell.R

        ' When the earlier upstream depth exceeds Ycutoff, Ycutoff is raised to it for the caller.
        If (Cell0.EarlierCell.L.Y > Ycutoff) Then
            Ycutoff = Cell0.EarlierCell.L.Y

            'Compute the cell constants
            dADY = Me.Plat.dAYdY(Ycutoff, Cell0.R.X, T)                ' dAY/dY at YC
            AYL = Me.Plat.AY(Ycutoff, Cell0.L.X, T)                    ' AY at YC
            dWPDY = Me.Plat.dWPdY(Ycutoff, Cell0.R.X, T)               ' dWP/dY at YC
            WP = Me.Plat.WP(Ycutoff, Cell0.R.X, T)                     ' WP at YC

            YL = Cell0.EarlierCell.L.Y
            YR = Cell0.EarlierCell.R.Y
            QL = Cell0.EarlierCell.L.Q
            QR = Cell0.EarlierCell.R.Q
            S0 = Me.Plat.S0(Cell0.L.X, T)

            Celerity = (5 / 3) * QL * dADY / AYL - (2 / 3) * QL * dWPDY / WP

            DQds = -(Cell0.VZLR - Cell0.VZJM) / DT

            ' Test for small cell too close to cutoff elevation
            SfdifL = 0
            SfdifR = SfdifL
            ' Depth at the right node less the bed drop over the cell; for YL 0.1, YR 0.05, S0
            ' 0.01 and DXLR 5 this gives 0, below 0.02, so the bare exception is thrown.
            Ytest = YR - S0 * Cell0.DXLR
            If (Ytest < (YL * 0.2)) Then
                Throw New Exception
            End If
        End If

        ' maxK below 2 starts at cell index 3, which needs at least four cells; otherwise the cell
        ' just before maxK is used.
        If (maxK < 2) Then
            K = 3
        Else
            K = maxK - 1
        End If
        nowCell = mCells(K)
        nodeR = nowCell.R

        YL = nowCell.EarlierCell.L.Y
        YR = nowCell.EarlierCell.R.Y
        S0 = Me.Plat.S0(nowCell.L.X, T)
        ' Depth gradient relative to bed slope; YL 0.2, YR 0.18, DXLR 10 and S0 0.01 give 0.02 /
        ' 10 / 0.01 = 0.2.
        SfdifL = (YL - YR) / nowCell.DXLR / S0
        SfdifR = SfdifL

        Beta = 1.5 * Cell0.EarlierCell.L.Y / Ycutoff
        If (Beta > 1.0) Then Beta = 1.0
        If (Beta < 0.6) Then Beta = 0.6
        Beta = 0.6

        Weight = 0.5
        RcTol = 0.000000001
        Converged = True

        ' Search downward for the starting depth at the upstream node
        Y2L = 0.5 * Cell0.J.Y
        Ylower = 0
        Yupper = Cell0.J.Y
        SubCritical = True
        Converged = True
        ' Right depth is the left depth plus the bed drop across the first cell.
        YR = Y2L + Cell0.DXLR * Me.Plat.S0(Cell0.L.X, T)
        Do While (Converged)
            AYL = Me.Plat.AY(Y2L, Cell0.L.X, T)
            AYR = Me.Plat.AY(YR, Cell0.R.X, T)
            Y1L = Cell0.EarlierCell.L.Y
            Y1R = Cell0.EarlierCell.R.Y
            AYLstar = Me.Plat.AY(Y1L, Cell0.L.X, (T - DT))
            AYRstar = Me.Plat.AY(Y1R, Cell0.R.X, (T - DT))
            DVLR = (Weight * (AYL - AYLstar) + (1 - Weight) * (AYR - AYRstar)) * Cell0.DXLR
            DVXH = Cell0.VZLR - Cell0.VZJM
            If ((DVLR + DVXH) > 0) Then
                Y2L = Y2L - RMMXR
                If (Y2L <= 0) Then
                    Throw New Exception
                End If
                Yupper = Y2L
            Else
                Converged = False
            End If
        Loop

        KC = 0
        KLoop = True
        Shoot1Q = False
        Ystart = Y2L
        Scale = 1
        Do While (KLoop)
            SfqL = 0
            SfqR = 1
            SfqHigh = 1.002
            SfqLow = 0.00001
            YL = Y2L
            AYL = Me.Plat.AY(YL, Cell0.L.X, T)
            ' Only the last assignment matters, so QR comes from cell Min(KC, cellCount - 1); a
            ' non-positive value aborts because the march needs inflow.
            For K = 0 To Math.Min(KC, cellCount - 1)
                nowCell = mCells(K)
                nodeR = nowCell.R
                YR = nodeR.EarlierNode.Y
                QR = nowCell.EarlierCell.R.Q
            Next
            QL = 0
            If (QR <= 0) Then
                Throw New Exception
            End If

            For K = 0 To (cellCount - 1)
                nowCell = mCells(K)
                nodeR = nowCell.R
                YR = nodeR.EarlierNode.Y
                QR = nowCell.EarlierCell.R.Q
                nodeR.CHNLGZ()
                DQds = -(nowCell.VZLR - nowCell.VZJM) / DT
                S0 = Me.Plat.S0(nowCell.L.X, T)

                ' The lowest allowed friction ratio (at least RCMXR) is tried first, and a
                ' positive residual means Y2L was too high, so the upper bracket drops to it.
                RcTol = 0.000001
                SfqR = Math.Max(RCMXR, SfqL)
                Call ZIKWrecession(T, DT, K, YR, QR, YL, QL, SfqL, _
                                   SfqR, SfdifL, SfdifR, DQds, S0, Fres, Beta)
                If (Fres > 0) Then
                    Yupper = Y2L
                    Y2L = (Ylower + Yupper) / 2
                    Exit For
                End If
                SfqR = 1
                Call ZIKWrecession(T, DT, K, YR, QR, YL, QL, SfqL, _
                                   SfqR, SfdifL, SfdifR, DQds, S0, Fres, Beta)
                ' Even a ratio of 1 leaves a negative residual, so Y2L was too low and the lower
                ' bracket rises; on the final Shoot1Q pass this ends the search instead.
                If (Fres < 0) Then
                    If (Shoot1Q) Then
                        KLoop = False
                        Exit For
                    End If
                    Ylower = Y2L
                    Y2L = (Ylower + Yupper) / 2
                    Exit For
                End If

                ' Bisection on the friction slope ratio
                SfqLow = SfqL
                SfqHigh = 1
                passCount = 1
                ' Bisects SfqR between SfqL and 1 for up to 20 passes to a residual of 1e-6; on
                ' success the right values become the next cell's left values, and on failure the
                ' next cell starts from unchanged left values with this cell's Converged left
                ' False.
                Do
                    Call ZIKWrecession(T, DT, K, YR, QR, YL, QL, SfqL, _
                                       SfqR, SfdifL, SfdifR, DQds, S0, Fres, Beta)
                    If (RcTol < Math.Abs(Fres)) Then
                        nowCell.Converged = False
                        If (Fres < 0) Then
                            SfqLow = SfqR
                            SfqR = (SfqHigh + SfqLow) / 2
                        Else
                            SfqHigh = SfqR
                            SfqR = (SfqHigh + SfqLow) / 2
                        End If
                    Else
                        nowCell.Converged = True
                        YL = YR
                        QL = QR
                        SfqL = SfqR
                        SfdifL = SfdifR
                        Exit Do
                    End If
                    passCount += 1
                Loop While (passCount <= 20)
            Next
            ' After Exit For, K is the cell that broke the march; after a full march it equals
            ' cellCount.
            KC = K

            ' Once the Y2L bracket narrows below 1e-10, Shoot1 is set before it is tested, so SfqR
            ' equal to 1 ends the loop and otherwise one last pass runs from Ylower with Shoot1Q
            ' set.
            If ((Yupper - Ylower) < 0.0000000001) Then
                If (Shoot1Q) Then
                    KLoop = False
                Else
                    Shoot1 = True
                    If (SfqR = 1) Then
                        If (Shoot1) Then
                            KLoop = False
                        Else
                            Y2L = Yupper
                            Shoot1Q = True
                            Shoot1 = True
                        End If
                    ElseIf (Shoot1) Then
                        Y2L = Ylower
                        Shoot1Q = True
                    Else
                        KLoop = False
                        Shoot1 = True
                    End If
                End If
            End If
        Loop

        ' ZIRecession is only ever cleared here, when the upstream depth found is below 0.002.
        If (Y2L < 0.002) Then
            ZIRecession = False
        End If

        YR = nowCell.R.Y
        YL = nowCell.L.Y
        ' Cells past KC are solved individually only when more than 100 of them remain before
        ' maxK; otherwise maxK is pulled back to KC.
        If ((KC + 100) < maxK) Then
            For K = (KC + 1) To maxK
                nowCell = mCells(K)
                nodeR = nowCell.R
                S0 = Me.Plat.S0(nowCell.L.X, T)
                QL = nowCell.L.Q
                YL = nowCell.L.Y
                AYL = Me.Plat.AY(YL, nowCell.R.X, T)

                Y1L = nowCell.EarlierCell.L.Y
                Y1R = nowCell.EarlierCell.R.Y
                AYLstar = Me.Plat.AY(Y1L, nowCell.L.X, (T - DT))
                AYRstar = Me.Plat.AY(Y1R, nowCell.R.X, (T - DT))

                YR = Y1R
                AYR = AYRstar
                WP = Me.Plat.WP(YR, nowCell.R.X, T)
                ' Starting discharge is the conveyance at the earlier right depth times the square
                ' root of bed slope.
                QR = Me.Plat.CNV(AYR, WP, nowCell.R.X, T) * Math.Sqrt(S0)

                ' Bisection on the right-hand depth
                Fres = 1
                Weight = 0
                Ylow = 0.5 * YR
                Yhigh = 1.1 * YR
                Imax = 1
                Do
                    AYR = Me.Plat.AY(YR, nowCell.R.X, T)
                    WP = Me.Plat.WP(YR, nowCell.R.X, T)
                    QR = Me.Plat.CNV(AYR, WP, nowCell.R.X, T) * Math.Sqrt(S0)
                    DVLR = (Weight * (AYL - AYLstar) + (1 - Weight) * (AYR - AYRstar)) * nowCell.DXLR
                    DVXH = nowCell.VZLR - nowCell.VZJM
                    DFX = Beta * (QR - QL) * DT + (1 - Beta) * (nowCell.EarlierCell.R.Q - nowCell.EarlierCell.L.Q) * DT
                    Fres = DVLR + DVXH + DFX
                    If (Math.Abs(Fres) < 0.0000001) Then Exit Do
                    If (Fres > 0) Then
                        Yhigh = YR
                        YR = (Yhigh + Ylow) / 2
                    Else
                        Ylow = YR
                        YR = (Yhigh + Ylow) / 2
                    End If
                    Imax += 1
                Loop While (Imax <= 25)
                ' Results are written to the cell's nodes and F functions and residuals
                ' recomputed, so diagnostics and later checks see the new state.
                nowCell.L.Y = YL
                nowCell.L.Q = QL
                nowCell.L.CHNLGZ()
                nowCell.R.Y = YR
                nowCell.R.Q = QR
                nowCell.R.CHNLGZ()
                Call mSolutionModel.ComputeFfunctions(nowCell, DT)
                Call mSolutionModel.ComputeResiduals(nowCell, DT)
                ' The march stops at the first cell whose right depth ends below its left depth,
                ' and that index becomes maxK.
                If (YR < YL) Then
                    maxK = K
                    Exit For
                End If
            Next    ' For K = (KC + 1) To maxK
        Else
            maxK = KC
        End If
        ' maxKMax is a high-water mark across calls.
        If (maxK > maxKMax) Then maxKMax = maxK

        ErrMsg = "ZI Recession Complete (KC = " & (maxK + 1).ToString & ")"
        Call Me.SaveIteration(False)
    End Sub    'ZiUpstreamRecession
    ''' <summary>
    ''' Iterates YR and QR until QR changes by no more than 1e-7: SF averages the two friction
    ''' ratios, each scaled by 1 + Sfdif, and YR = YL - DXLR * S0 * (SF - 1). With SfqL 0.5, SfqR 1,
    ''' Sfdif 0, YL 0.1, DXLR 10 and S0 0.01, SF is 0.75 and YR is 0.125. RC returns the cell's
    ''' continuity residual.
    ''' </summary>
    Friend Sub ZIKWrecession(ByVal T As Double, ByVal DT As Double, ByVal K As Integer, _
                             ByRef YR As Double, ByRef QR As Double, _
                             ByVal YL As Double, ByVal QL As Double, _
                             ByVal SfqL As Double, ByVal SfqR As Double, _
                             ByVal SfdifL As Double, ByRef SfdifR As Double, _
                             ByVal dQdX As Double, ByVal S0 As Double, _
                             ByRef RC As Double, ByVal Theta As Double)
        'THIS SUBROUTINE PERFORMS THE ITERATION
        'TO FIND THE RIGHT HAND DEPTH AND DISCHARGE
        'VALUES WHEN COMPUTING THE RECESSION CURVE FOR A KINEMATIC WAVE
        Dim AYL As Double, AYLstar As Double, AYRstar As Double
        Dim AYR As Double = 0
        Dim cellK As Cell = mCells(K)
        Dim dADY As Double, dWPdY As Double
        ' The local PSI shadows the field of the same name, so the solver's PSI is untouched here.
        Dim DVLR As Double, DVXH As Double, PSI As Double, Qlast As Double
        Dim nodeL As Node = cellK.L
        Dim nodeR As Node = cellK.R
        Dim Beta As Double, SF As Double, WP As Double
        Dim XL As Double = nodeL.X
        Dim XR As Double = nodeR.X

        ' Storage weight falls as the left friction ratio rises; SfqL 0.2 gives 0.4.
        Beta = 0.5 * (1 - SfqL)
        Qlast = 0
        'ITERATION FOR Q2R AND NEW Y2R
        Do While (Math.Abs(QR - Qlast) > 0.0000001)
            AYR = Me.Plat.AY(YR, XR, T)                  ' AY AT nodeR
            dADY = Me.Plat.dAYdY(YR, XR, T)              ' DAY/DY AT nodeR
            dWPdY = Me.Plat.dWPdY(YR, XR, T)             ' DWP/DY AT nodeR
            ' WP is taken at the depth before this pass's update, while AYR is refreshed after it.
            WP = Me.Plat.WP(YR, XR, T)                   ' WP AT nodeR
            Qlast = QR
            SF = (SfqL * (1 + SfdifL) + SfqR * (1 + SfdifR)) / 2
            YR = YL - cellK.DXLR * S0 * (SF - 1)
            AYR = Me.Plat.AY(YR, XR, T)
            QR = Me.Plat.CNV(AYR, WP, XR, T) * Math.Sqrt(SfqR * S0)
        Loop

        'COMPUTE THE VOLUME TERMS IN THE CONTINUITY EQUATION
        AYL = Me.Plat.AY(YL, XL, T)
        Dim Y1L As Double = cellK.EarlierCell.L.Y
        Dim Y1R As Double = cellK.EarlierCell.R.Y
        AYLstar = Me.Plat.AY(Y1L, XL, (T - DT))
        AYRstar = Me.Plat.AY(Y1R, XR, (T - DT))
        DVLR = (Beta * (AYL - AYLstar) + (1 - Beta) * (AYR - AYRstar)) * cellK.DXLR
        DVXH = cellK.VZLR - cellK.VZJM

        ' INFLOW TERMS IN THE CONTINUITY EQUATION
        PSI = Theta * (QR - QL) * DT + (1 - Theta) * (cellK.EarlierCell.R.Q _
                      - cellK.EarlierCell.L.Q) * DT
        RC = DVLR + DVXH + PSI

        ' Node values are written and the cell's F and residuals recomputed so
        ' ZiUpstreamRecession's snapshots reflect each trial.
        nodeL.Y = YL
        nodeL.Q = QL
        nodeL.CHNLGZ()
        nodeR.Y = YR
        nodeR.Q = QR
        nodeR.CHNLGZ()

        Call mSolutionModel.ComputeFfunctions(cellK, DT)
        Call mSolutionModel.ComputeResiduals(cellK, DT)
    End Sub        'ZIKWrecession
    ''' <summary>
    ''' Every array gets cellCount + 1 zeroed entries, enough for per-cell sums and for DY/DQ per
    ''' node; it must run before the first convergence check of a solve.
    ''' </summary>
    Private Sub InitEQSWP()
        Dim nodeCount As Integer = mNodes.Count
        Dim cellCount As Integer = mCells.Count
        ReDim DRCDYL(cellCount), DRCDQL(cellCount), _
              DRCDYR(cellCount), DRCDQR(cellCount), DRCDPS(cellCount), RC(cellCount)
        ReDim DRMDYL(cellCount), DRMDQL(cellCount), DRMDYR(cellCount), _
              DRMDQR(cellCount), DRMDPS(cellCount), RM(cellCount), _
              DY(cellCount), DQ(cellCount)
    End Sub
    ''' <summary>
    ''' Walks cells from last to first, computing F and residuals, accumulating TotalRC and TotalRM,
    ''' and testing against RCMAX before RMMAX so each failing cell counts once; RCMAX 0.01 with RC
    ''' -0.02 fails. Sensitivities are then summed for EQSWP whatever the outcome.
    ''' </summary>
    Friend Function CheckCellsConvergence(ByVal DT As Double) _
    As Boolean
        Dim cellsConverged As Boolean = True
        mCellsFailedCount = 0
        Dim nodeCount As Integer = mNodes.Count
        Dim cellCount As Integer = mCells.Count
        mTotalRC = 0
        mTotalRM = 0
        For k As Integer = (cellCount - 1) To 0 Step -1
            Dim c As Cell = mCells(k)
            Call Me.mSolutionModel.ComputeFfunctions(c, DT)
            Call Me.mSolutionModel.ComputeResiduals(c, DT)

            ' track total cumulative RC,RM
            mTotalRC += c.RC
            mTotalRM += c.RM

            If (RCMAX < System.Math.Abs(c.RC)) Then
                c.Converged = False
                cellsConverged = False
                mCellsFailedCount += 1
            ElseIf (RMMAX < System.Math.Abs(c.RM)) Then
                c.Converged = False
                cellsConverged = False
                mCellsFailedCount += 1
            Else
                c.Converged = True
            End If
            Call Me.mSolutionModel.ComputeSensitivities(c, DT)
            Call Me.SumSensitivities(k, c)
        Next    ' For k = (cellCount - 1) To 0 Step -1
        CheckCellsConvergence = cellsConverged
    End Function             '  CheckCellsConvergence 
    ''' <summary>
    ''' The stream residual is computed from the whole stream and passes when its magnitude is
    ''' within RSMAX.
    ''' </summary>
    Friend Function CheckStreamConvergence(ByVal DT As Double) _
    As Boolean
        Dim streamConverged As Boolean = True
        Call mSolutionModel.ComputeResiduals(Me, DT)
        If (RSMAX < Math.Abs(RS)) Then
            streamConverged = False
        End If
        CheckStreamConvergence = streamConverged
    End Function             '  CheckStreamConvergence 

    ''' <summary>
    ''' Each sum is zeroed first because the arrays persist between iterations; for example, DFDV
    ''' rows 1 to 4 of column 3 holding 1, 2, 0 and -1 give DRCDYR(K) = 2.
    ''' </summary>
    Friend Sub SumSensitivities(ByVal K As Integer, ByVal cellK As Cell)

        Dim c As Cell = cellK
        Dim i As Integer
        DRCDYL(K) = 0
        DRCDQL(K) = 0
        DRCDYR(K) = 0
        DRCDQR(K) = 0
        DRCDPS(K) = 0
        RC(K) = 0
        For i = 1 To 4
            DRCDYL(K) = _
                DRCDYL(K) + c.DFDV(i, 1)
            DRCDQL(K) = _
                DRCDQL(K) + c.DFDV(i, 2)
            DRCDYR(K) = _
                DRCDYR(K) + c.DFDV(i, 3)
            DRCDQR(K) = _
                DRCDQR(K) + c.DFDV(i, 4)
            DRCDPS(K) = _
                DRCDPS(K) + c.DFDV(i, 5)
        Next    ' For i = 1 To 4
        RC(K) = c.RC

        DRMDYL(K) = 0
        DRMDQL(K) = 0
        DRMDYR(K) = 0
        DRMDQR(K) = 0
        DRMDPS(K) = 0
        RM(K) = 0
        For i = 5 To 9
            DRMDYL(K) = _
                DRMDYL(K) + c.DFDV(i, 1)
            DRMDQL(K) = _
                DRMDQL(K) + c.DFDV(i, 2)
            DRMDYR(K) = _
                DRMDYR(K) + c.DFDV(i, 3)
            DRMDQR(K) = _
                DRMDQR(K) + c.DFDV(i, 4)
            DRMDPS(K) = _
                DRMDPS(K) + c.DFDV(i, 5)
        Next    ' For i = 5 To 9
        RM(K) = c.RM

    End Sub
    ''' <summary>
    ''' With diagnostics off, nothing is recorded and IterationCount is not touched. With
    ''' diagnostics on, a solution appends this live instance and numbers it, while a non-solution
    ''' delegates to the overload to append a deep copy.
    ''' </summary>
    Public Function SaveIteration(ByVal solution As Boolean) _
                                                    As Stream
        SaveIteration = Me
        If (mIterations Is Nothing) Then mIterations = New List(Of Stream)
        If (mSolutionModel.EnableDiagnostics) Then
            If (solution) Then
                mIterationNumber = mIterations.Count
                mIterations.Add(Me)
            Else
                SaveIteration = Me.SaveIteration(Me)
            End If
        End If
    End Function                            ' SaveIteration
    ''' <summary>
    ''' The copy is numbered by its position in the list; IterationCount on the Timestep is bumped
    ''' on every call, diagnostics or not.
    ''' </summary>
    Public Function SaveIteration(ByVal iteration As Stream) _
                                                    As Stream
        SaveIteration = Me
        If (mIterations Is Nothing) Then mIterations = New List(Of Stream)
        If (mSolutionModel.EnableDiagnostics) Then
            SaveIteration = New Stream(iteration)
            SaveIteration.mIterationNumber = mIterations.Count
            mIterations.Add(SaveIteration)
        End If
        Dim t As Timestep = SaveIteration.Timestep
        t.IterationCount += 1
    End Function                            ' SaveIteration
    ''' <summary>
    ''' Returns Nothing when diagnostics are off, even if the list holds entries.
    ''' </summary>
    Public Function GetLastIteration() As Stream
        GetLastIteration = Nothing
        If (mIterations Is Nothing) Then Exit Function
        If (mSolutionModel.EnableDiagnostics) Then
            Dim count As Integer = mIterations.Count
            If (0 < count) Then
                GetLastIteration = mIterations(count - 1)
            End If
        End If
    End Function
    Public Function RemoveLastIteration() As Stream
        RemoveLastIteration = Nothing
        If (mIterations Is Nothing) Then Exit Function
        If (mSolutionModel.EnableDiagnostics) Then
            Dim count As Integer = mIterations.Count
            If (0 < count) Then
                RemoveLastIteration = mIterations(count - 1)
                mIterations.RemoveAt(count - 1)
            End If
        End If
    End Function
    ''' <summary>
    ''' SaveRW and RevertRW act on every node in the stream; a revert reruns each node's CHNLGZ.
    ''' </summary>
    Public Sub SaveRW()
        For Each n As Node In Me.Nodes
            n.SaveRW()
        Next
    End Sub
    Public Sub RevertRW()
        For Each n As Node In Me.Nodes
            n.RevertRW()
            n.CHNLGZ()
        Next
    End Sub
    ''' <summary>
    ''' Halves every entry, including the spare slot beyond the last node.
    ''' </summary>
    Private Sub DivByTwoDQsDYs()
        For i As Integer = 0 To DQ.GetUpperBound(0)
            DQ(i) = DQ(i) / 2
            DY(i) = DY(i) / 2
        Next
    End Sub
    ''' <summary>
    ''' For periods 2, 3 and 4, the 12 stored totals are averaged by phase and each phase average is
    ''' compared with the current total using Utilities.ThisClose at 0.00001. For period 3, phase k
    ''' sums entries k, k+3, k+6 and k+9 and divides by 4.
    ''' </summary>
    Private Function CheckOscillatingDQsDYs() As Boolean
        Dim oscillatingDQsDYs As Boolean = False
        Dim oscillatingRC As Boolean = False
        Dim oscillatingRM As Boolean = False
        For i As Integer = 2 To 4
            Dim rc(i - 1) As Double
            For j As Integer = 0 To RcRmHistoryBound Step i
                For k As Integer = 0 To (i - 1)
                    rc(k) = rc(k) + mHistoryRC(j + k)
                Next
            Next
            For k As Integer = 0 To (i - 1)
                rc(k) = rc(k) / (12 / i)
                If (Utilities.ThisClose(rc(k), mTotalRC, 0.00001)) Then
                    oscillatingRC = True
                    Exit For
                End If
            Next
            Dim rm(i - 1) As Double
            For j As Integer = 0 To RcRmHistoryBound Step i
                For k As Integer = 0 To (i - 1)
                    rm(k) = rm(k) + mHistoryRM(j + k)
                Next
            Next
            For k As Integer = 0 To (i - 1)
                rm(k) = rm(k) / (12 / i)
                If (Utilities.ThisClose(rm(k), mTotalRM, 0.00001)) Then
                    oscillatingRM = True
                    Exit For
                End If
            Next
        Next
        ' The comparison uses the previous 12 totals; only afterwards is the window shifted left
        ' and the current totals stored at the end.
        For i As Integer = 0 To 10
            mHistoryRC(i) = mHistoryRC(i + 1)
            mHistoryRM(i) = mHistoryRM(i + 1)
        Next
        mHistoryRC(RcRmHistoryBound) = mTotalRC
        mHistoryRM(RcRmHistoryBound) = mTotalRM
        ' Corrections are halved only when both the RC and RM totals look periodic.
        If (oscillatingRC And oscillatingRM) Then
            Call Me.DivByTwoDQsDYs()
            oscillatingDQsDYs = True
        End If
        CheckOscillatingDQsDYs = oscillatingDQsDYs
    End Function                         ' CheckOscillatingDQsDYs
    ''' <summary>
    ''' Only in the two advance modes: up to three scans, each halving all corrections on the first
    ''' node whose Q + DQ is negative (or Y + DY in Readvance). Two halvings followed by a clean
    ''' scan return 0.25, and after three halvings the result may still hold negative values.
    ''' </summary>
    Private Function CheckAdvanceDQsDYs() As Double
        CheckAdvanceDQsDYs = 1
        Dim nodeCount As Integer = mNodes.Count
        Select Case Me.MODE
            Case MODES.DtKnownDxaUnknown, MODES.DxaKnownDtUnknown
                For k As Integer = 1 To 3
                    Dim i As Integer
                    For i = 0 To (nodeCount - 1)
                        Dim n As Node = mNodes(i)
                        If ((n.Q + DQ(i)) < 0) Then
                            Call Me.DivByTwoDQsDYs()
                            CheckAdvanceDQsDYs = CheckAdvanceDQsDYs / 2
                            Exit For
                        ElseIf (Me.RBFLG = SolutionModel.RBFLGS.Readvance) AndAlso _
                               ((n.Y + DY(i)) < 0) Then
                            Call Me.DivByTwoDQsDYs()
                            CheckAdvanceDQsDYs = CheckAdvanceDQsDYs / 2
                            Exit For
                        End If
                    Next    ' For i = 0 To (nodeCount - 1)
                    ' A scan that completes leaves i past the last node, meaning no node needed
                    ' halving, so further scans are skipped.
                    If ((nodeCount - 1) < i) Then Exit For
                Next    ' For k = 1 To 3
        End Select
    End Function
    ''' <summary>
    ''' Applies DQ and DY to every node and classifies each negative depth by position. With 10
    ''' nodes, indexes 0 to 2 count as beginning, 7 to 9 as end and 3 to 6 as middle. Beginning
    ''' outranks end, and end outranks middle, in the returned code.
    ''' </summary>
    Private Function UpdateQsYs(ByVal T As Double) _
                           As StreamErrorCodes
        UpdateQsYs = StreamErrorCodes.NoError
        mErrMsg = String.Empty
        mErrNode = Nothing
        mBERcount = 0
        mMIRcount = 0
        mFERcount = 0
        Dim nodeCount As Integer = mNodes.Count
        Dim firstNonBeNode As Integer = 3
        Dim firstFeNode As Integer = nodeCount - 4
        ' Short streams shrink the regions: with 4 nodes, 0 and 1 are beginning and 2 and 3 end;
        ' with 2 nodes, node 0 is beginning and node 1 end.
        If (nodeCount <= 2) Then
            firstNonBeNode = 1
            firstFeNode = 0
        ElseIf (nodeCount <= 4) Then
            firstNonBeNode = 2
            firstFeNode = nodeCount - 3
        End If

        For i As Integer = 0 To (nodeCount - 1)
            Dim n As Node = mNodes(i)
            n.T = T
            n.Q = (n.Q + DQ(i))
            n.Y = (n.Y + DY(i))
            ' Negative depths are kept, not clamped; the deepest one is remembered for the error
            ' message the caller throws.
            If (n.Y < 0) Then
                If (mErrNode Is Nothing) Then
                    mErrNode = n
                ElseIf (n.Y < mErrNode.Y) Then
                    mErrNode = n
                End If
                If (i < firstNonBeNode) Then
                    mBERcount += 1
                ElseIf (firstFeNode < i) Then
                    mFERcount += 1
                Else
                    mMIRcount += 1
                End If
            End If
            n.CHNLGZ()
        Next    ' For i = 0 To (nodeCount - 1)
        If Not (mErrNode Is Nothing) Then
            mErrMsg = "Y = " & mErrNode.Y.ToString & _
                      " at X = " & mErrNode.X.ToString
        End If
        If (0 < mBERcount) Then
            UpdateQsYs = StreamErrorCodes.ExcessiveBER
        ElseIf (0 < mFERcount) Then
            UpdateQsYs = StreamErrorCodes.ExcessiveFER
        ElseIf (0 < mMIRcount) Then
            UpdateQsYs = StreamErrorCodes.ExcessiveMIR
        End If

    End Function                         '  UpdateQsYs 
    ''' <summary>
    ''' Cells draw their own nodes; nodes are drawn directly only when the stream has no cells.
    ''' </summary>
    Public Sub Draw(ByVal pen1 As Pen, ByVal brush As Brush, _
                    ByVal view As Viewport)
        If (0 < mCells.Count) Then
            For Each cell As Cell In mCells
                cell.Draw(pen1, brush, view)
                cell.DrawNodes(pen1, view)
            Next
        ElseIf (0 < mNodes.Count) Then
            For Each n As Node In mNodes
                n.Draw(pen1, view)
            Next
        End If
    End Sub                   ' Draw
    ''' <summary>
    ''' Cells whose Stream has been cleared are skipped; converged cells get brush1 and the others
    ''' brush2.
    ''' </summary>
    Public Sub HighlightCells(ByVal brush1 As Brush, ByVal brush2 As Brush, _
                              ByVal view As Viewport)
        If (0 < mCells.Count) Then
            For Each cell As Cell In mCells
                If (Not (cell.Stream Is Nothing)) Then
                    If (cell.Converged) Then
                        cell.Highlight(brush1, view)
                    Else
                        cell.Highlight(brush2, view)
                    End If
                End If
            Next
        End If
    End Sub                   ' HighlightCells
    Public Sub HighlightNodes(ByVal pen1 As Pen, ByVal view As Viewport)
        If (0 < mCells.Count) Then
            For Each cell As Cell In mCells
                cell.DrawNodes(pen1, view)
            Next
        End If
    End Sub                   ' HighlightNodes
    ''' <summary>
    ''' Only the X coordinate is tested, over a span that reaches one last-cell width beyond the
    ''' tip; Node0.X 0, tip 50 and penultimate 45 accept X from 0 to 55.
    ''' </summary>
    Public Function Contains(ByVal ptF As PointF) As Boolean
        Contains = False
        If (0 < Me.Cells.Count) Then
            Dim XL As Single = ptF.X, YT As Single = ptF.Y
            Dim switchX As Double
            Dim nRight As Node = LastNode()
            Dim nLeft As Node = NextToLastNode()
            switchX = (nRight.X - nLeft.X)
            Dim nN0 As Node = Node0()
            If (nN0.X <= XL And XL <= nRight.X + switchX) Then Contains = True
        End If
    End Function
    ''' <summary>
    ''' Shows the first node's time, which SetT and the solvers keep equal across all nodes.
    ''' </summary>
    Public Function Tooltip() As String
        Tooltip = String.Empty
        If (0 < mNodes.Count) Then
            Dim nodeFirst As Node = Me.Node0
            Dim XT As Double = nodeFirst.T
            Tooltip = Utilities.HHMMSS(XT, 0)
        End If
    End Function
End Class            ' Stream
