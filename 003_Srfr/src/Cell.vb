' Models one cell of a space-time grid. L and R are its nodes at the current time, and J and M are
' nodes from the previous timestep, which one constructor takes from an earlier cell. Using
' weights from the timestep's SolutionModel and geometry from its Plat, it averages depth, area,
' AZ and discharge across L-R and derives volumes, differences and the PFLR and DragLR terms. The
' JM variants read the same values from the earlier cell, so cells form a chain back in time. The
' wet or dry pattern of the four corners (Y > 0 or not) classifies the cell and drives edge-node
' selection and drawing. While Stream is unassigned, the tip tests return False and PhiAZL returns
' its stored value.
#Region "Imports statements"
Imports System.Drawing
#End Region

Public NotInheritable Class Cell


  ''' <summary>
  ''' Taken from the timestep at construction; the four Phi functions all delegate to it and pass
  ''' this cell.
  ''' </summary>
  Private mSolutionModel As SolutionModel
  Protected mTimestep As Timestep
  ''' <summary>
  ''' Supplies AY, WP, CD and infiltration parameters; the cell always queries it at L's X and T,
  ''' even when the value being evaluated is an average over the cell.
  ''' </summary>
  Private mPlat As Plat
  ''' <summary>
  ''' Stays Nothing until the Stream property is set; while Nothing, IsAdvanceTipCell,
  ''' IsReadvanceTipCell, IsPenultimateCell and IsCellLastInStream return False and PhiAZL does not
  ''' recompute.
  ''' </summary>
  Private mStream As Stream
  ''' <summary>
  ''' Eleven entries, indexes 0 to 10; ZeroFfunctions clears every entry and CopyData gives the copy
  ''' its own clone.
  ''' </summary>
  Friend F(10) As Double
  ''' <summary>
  ''' Eleven by six array, cleared by ZeroSensitivities and cloned by CopyData.
  ''' </summary>
  Friend DFDV(10, 5) As Double
  Friend RC As Double
  Friend RM as Double
  
#Region " Private member variables "
  
  'Refers to the leftmost node of the cell.
  Protected mL As Node
 
  'Refers to the rightmost node of the cell.
  protected mR As Node
  
  'Refers to the first node greater than the leftmost node in time of the cell
  '(the upstream corner of the cell's previous Timestep.
  protected mJ as Node
  
  
  'Refers to the second node greater than the leftmost node in time of the
  'cell (the downstream corner of the cell's previous Timestep.
  protected mM As Node
    
  ''' <summary>
  ''' Starts True, so a cell that was never solved counts as converged and Draw outlines it instead
  ''' of filling it.
  ''' </summary>
  Private mConverged As Boolean = True
  Private mErrCode As SrfrAPI.SrfrErrorCodes
  Private mErrMsg As String
  
#End Region


' Value of PhiAZL returned from constant surface area solution method for a
' single non-tip cell.
Public const DefaultPhiAZL As Double = 0.5

' PhiAZL as calculated for each cell by internal functions.
Private mPhiAZL As Double = DefaultPhiAZL

' Reference to the previous cell from which PhiAZL was copied used by
' solution.
Protected mEarlierCell as Cell

#Region " Constructors "

  'Constructors are marked Friend which prevents users of the control from creating
  'cells or even determining for a particular cell what its neighbors are.  Since
  'the move method has not been implemented yet, determination of neighbors might
  'be required for them to implement their own move method.  If such cases are found
  'these constructors and neighbor functions may become public at a later time.
  
  Friend Sub New(timestep As Timestep, L As Node, R As Node, _
                 EarlierCell As Cell)
    ' J and M become the earlier cell's L and R, so this cell's previous-time corners are exactly
    ' the earlier cell's current-time corners. The PhiAZL weight is inherited so it survives while
    ' no stream is attached. EarlierCell is dereferenced and must not be Nothing.
    Me.mTimestep = timestep
    mPlat = mTimestep.Plat()
    mSolutionModel = mTimestep.SOLMOD
    mEarlierCell = EarlierCell
    mL = L
    mR = R
    mJ = mEarlierCell.L
    mM = mEarlierCell.R
    mPhiAZL = EarlierCell.mPhiAZL
  End Sub

  ''' <summary>
  ''' Builds a cell without an earlier cell: VYJM and VZJM then give 0, DQJM falls back to J.Q,
  ''' HLMHR can end its search here with 0, and PhiAZL starts at DefaultPhiAZL. M may be omitted;
  ''' the classification, edge-node and drawing methods check mM for Nothing before reading it.
  ''' </summary>
  Friend Sub New(timestep As Timestep, L As Node, R As Node, J As Node, _
                 Optional M As Node = Nothing)
    Me.mTimestep = timestep
    mPlat = mTimestep.Plat()
    mSolutionModel = mTimestep.SOLMOD
    mEarlierCell = Nothing
    mL = L
    mR = R
    mJ = J
    mM = M
  End Sub

#End Region

#Region " Properties "

  Public Function SOLMOD() as SolutionModel
    Return Me.mSolutionModel
  End Function

  Public Function Timestep() As Timestep
    Return mTimestep
  End Function

  Friend Function Plat() As Plat
    Return mPlat
  End Function

  Friend Property Stream() As Stream
     Get
        Return mStream
     End Get
     Set 
        mStream = value
     End Set
  End Property

  Public ReadOnly Property L() as Node
   Get
      Return mL
   End Get
  End Property

  Public ReadOnly Property R() as Node
   Get
      Return mR
   End Get
  End Property
  
  Public ReadOnly Property J() as Node
   Get
      Return mJ
   End Get
  End Property

  Public ReadOnly Property M() as Node
   Get
      Return mM
   End Get
  End Property
  
  Public ReadOnly Property DTadv() As Double
    Get
      ' R's advance time minus L's; the result is negative when L's is later.
      Dim delta As Double = R.Tadv - L.Tadv
      Return delta
    End Get
  End Property

   'Used to determine whether the last solution through this cell
   'converged.
   Public Property Converged() As Boolean
      Get
         Return mConverged
      End Get
      Set 
         mConverged = Value
      End Set
   End Property


  Public ReadOnly Property ErrCode() As SrfrAPI.SrfrErrorCodes
     Get
        Return mErrCode
     End Get
  End Property

  Public ReadOnly Property ErrMsg() As String
     Get
        Return mErrMsg
     End Get
  End Property

#End Region
  
  '********************************Phi Functions********************************
  '***********************************************************************

#Region " Phi Functions "
    
  'PhiL
  Public Function PhiL() As Double
    ' Each Phi function returns the weight given to the L node; the averaging functions below give
    ' 1 minus that weight to R.
    PhiL = mSolutionModel.PhiL(Me)
  End Function

  'PhiYL
  Public Function PhiYL() As Double
    PhiYL = mSolutionModel.PhiYL(Me)
  End Function
  
  'PhiAYL
  Public Function PhiAYL() As Double
    PhiAYL = mSolutionModel.PhiAYL(Me)
  End Function

  'PhiQL
  Public Function PhiQL() As Double
    PhiQL = mSolutionModel.PhiQL(Me)
  End Function
  
#End Region

#Region " Wetted-Perimeter Methods "

#Region " Constant           Wetted-Perimeter Method "

#Region " Private helper function "

  'RAZ is used when calculating the default PhiAZL() weighting value.  This
  'function is used to determine whether only the infiltration rate is assumed
  'constant during the single solution of a Cell.  The default value of this
  'function is 0.5, where the infiltration rate is assumed to be constant during
  'the single solution of a Cell.  The value approaches zero as the infiltration
  'rate is assumed to be constant in an interval near the advance tip of the
  'stream.
  Private Function RAZ() as Double
    ' For example, KA = 0.5 gives 1/1.5, about 0.667, under any non-Local method; under Local, an
    ' exponent of 0.5 added to it gives 1/2 = 0.5.
    Dim KA As Double
    Dim X As Double = L.X
    Dim Tp As Double
    Tp = L.T

    Dim KxLp As Double
    'Set up nondimensional numbers
    KA = mPlat.KostiakovA(X, Tp)

    Select Case mPlat.WettedPerimeterMethod
       Case Infiltration.WettedPerimeterMethods.Local
          KxLp = mPlat.Exponent(X, Tp)
          RAZ = 1 / (1 + KA + KxLp)
          'Equations for KxLp Method
       Case Else
          RAZ = 1 / (1 + KA)
    End Select
  End Function

#End Region


#Region " Private functions "
  
  ''' <summary>
  ''' Estimates an exponent from how dAZdT at R and L relate to Tau at R and L on a log scale: Beta
  ''' = 1 + ln(AZR/AZL) / ln(R.Tau/L.Tau). With AZR/AZL = 0.5 and R.Tau/L.Tau = 0.25, ln 0.5 / ln
  ''' 0.25 = 0.5, giving Beta = 1.5. If either dAZdT is 0 or negative, the logarithms are skipped
  ''' and 0.5 is returned.
  ''' </summary>
  Private Function EXAZ() As Double
    Dim AZL As Double
    Dim AZR As Double
  
    Dim lnX As Double
    Dim lny as Double
    Dim Beta As Double = 0.5
    
    AZL = L.dAZdT
    AZR = R.dAZdT

    If 0.0 < AZL And 0.0 < AZR Then
      'Calculate temporary values for Beta determination.
      ' DEBUG 15 Mar 96 Beta had been only (y/x);  ln(y/x)/ln(tR/tL)=(y/x)-1
      lnX = Math.Log(AZR / AZL)
      lny = Math.Log(R.Tau / L.Tau)
      Beta = 1 + (lnX/lny)
    End If

    EXAZ = Beta
  End Function
#End Region

#End Region

#Region " Exponential            Wetted-Perimeter Method "

#Region " Private helper function "

  ''' <summary>
  ''' Ratio of AZ minus AZ0 at R to the same at L. It returns 0 when L's difference is exactly 0;
  ''' because 0 lies outside (0, 1), PhiAZL then keeps its 0.5 default.
  ''' </summary>
  Private Function RAZRL() as Double
    Dim RAZR as Double
    Dim RAZL as Double
    RAZR = R.AZ - R.AZ0
    RAZL = L.AZ - L.AZ0
    If RAZL = 0 Then
      RAZRL = 0
    Else
      RAZRL = RAZR / RAZL
    End If
  End Function

#End Region
    
#Region " Public functions "

  ''' <summary>
  ''' An advance-tip cell takes RAZ. Otherwise, a ratio r strictly between 0 and 1 and a positive
  ''' exponent b from EXAZ give (A + D) / (1 + b), with A = 1/(1 - r^(1/b)) and D = r*b/(r - 1). For
  ''' r = 0.5 and b = 1: A = 2, D = -1, result 0.5. For b = 2: A is about 3.414, D = -2, result
  ''' about 0.471. A negative A + D, or any other case, leaves 0.5. The result is stored, so later
  ''' calls without a stream return it.
  ''' </summary>
  Friend Function PhiAZL() As Double
    If mStream IsNot Nothing Then
      ' Initialize return value to constant wetted perimeter method.
      mPhiAZL = .5
      Dim RatioAZR2AZ1 As Double = RAZRL()
      If IsAdvanceTipCell() Then
        mPhiAZL = RAZ()
      ElseIf (0.0 < RatioAZR2AZ1) And (RatioAZR2AZ1 < 1.0) Then
        Dim expAZ As Double = EXAZ()
        If 0.0 < expAZ Then
          Dim A As Double
          Dim D As Double
          Dim C As Double = RatioAZR2AZ1 ^ (1/expAZ)
          A = 1/(1-C)
          D = RatioAZR2AZ1 * expAZ /(RatioAZR2AZ1-1)
          If 0.0 <= A+D Then
            mPhiAZL = (A+D) / (1+expAZ)
          End If
        End If
      End If
      
    End If
    Return mPhiAZL
  End Function

#End Region

#End Region

#End Region

#Region " Property functions "
#Region " DXLR "

  Public Function DXLR() as Double
    ' R.X minus L.X; YAREA, the volume functions, DragLR and AdjustSurfaceVolume all scale by it.
    DXLR = R.X - L.X
  End Function
#End Region
#Region " Advanced values of channel geometry .AVLR "
#Region " BAVLR "
  Public Function BAVLR() as Double
    Dim phiLeft as Double = PhiL()
    Dim phiRight as Double = 1 - phiLeft
    ' PhiL weight on L's B and its complement on R's B; YAREA multiplies the result by the cell
    ' length.
    BAVLR = phiLeft * L.B + phiRight * R.B
  End Function
#End Region
#Region " YAREA "

  Public Function YAREA() As Double
  
      YAREA = DXLR() * BAVLR()

  End Function

#End Region

#Region " YAVLR "

  Public Function YAVLR() as Double
    Dim phiYLeft as Double = PhiYL()
    Dim phiYRight as Double = 1- phiYLeft
    ' Depth average with the PhiYL weight; CDLR and dCDdYLR turn it into area and wetted perimeter
    ' through the plat.
    YAVLR = phiYLeft * L.Y + phiYRight * R.Y
  End Function

#End Region

#Region " AYAVLR "

  Public Function AYAVLR() as Double
    Dim phiAYLeft as Double = PhiAYL()
    Dim phiAYRight as Double = 1-phiAYLeft
    AYAVLR = phiAYLeft * L.AY + phiAYRight * R.AY
  End Function

#End Region

#Region " WPAVLR "

  Public Function WPAVLR() as Double
    Dim phiYLeft as Double = PhiYL()
    Dim phiYRight as Double = 1- phiYLeft
    ' Reuses the PhiYL depth weight rather than a separate wetted-perimeter weight.
    WPAVLR = phiYLeft * L.WP + phiYRight * R.WP
  End Function

#End Region

#Region " ZAVLR "

  Public Function ZAVLR() as Double
    ' Calling PhiAZL here can recompute and store the cell's weight when a stream is attached.
    Dim phiAZLeft as Double = PhiAZL()
    Dim phiAZRight as Double = 1-phiAZLeft
    ZAVLR = phiAZLeft * L.Z + phiAZRight * R.Z
  End Function

#End Region

#Region " Alternate interpretations of these functions "

#Region " AZAVLR "

  Public Function AZAVLR() as Double
    Dim phiAZLeft as Double = PhiAZL()
    Dim phiAZRight as Double = 1-phiAZLeft
    AZAVLR = phiAZLeft * L.AZ + phiAZRight * R.AZ
  End Function

#End Region

#End Region

#End Region
#End Region
#Region " Volume .VYLR and .VYJM VZLR and VZJM"

#Region " VYLR and VZLR "
  
  Public Function VYLR() as Double
    ' A later cell's VYJM reads this value through its EarlierCell link.
    VYLR = AYAVLR() * DXLR()
  End Function

#End Region

#Region " VYJM and VZJM "

  ''' <summary>
  ''' Volume at the same cell position one timestep back, read from the earlier cell, or 0 for a
  ''' cell built without one.
  ''' </summary>
  Public Function VYJM() as Double
    If EarlierCell IsNot Nothing Then
      VYJM = EarlierCell.VYLR
    Else
      VYJM = 0.0
    End If
  End Function

#End Region

#Region " alternate interpretations of these functions "

  Public Function VZLR() as Double
    ' Same pattern as VYLR and VYJM, applied to the AZ average weighted by PhiAZL.
    VZLR = AZAVLR() * DXLR()
  End Function
  
  Public Function VZJM() as Double
    If EarlierCell IsNot Nothing Then
      VZJM = EarlierCell.VZLR
    Else
      VZJM = 0.0
    End If
  End Function
 
 
#End Region

#End Region
#Region " DQLR(), DQJM(), QAVLR()"

#Region " DQLR "

  Public Function DQLR() as Double 
    ' Discharge at L minus discharge at R, so it is positive when more enters at L than leaves at
    ' R; for example, L.Q = 2 and R.Q = 1.5 give 0.5.
    DQLR = L.Q - R.Q
  End Function
    
#End Region

#Region " DQJM "

  Public Function DQJM() as Double 
    ' Takes the earlier cell's DQLR; without an earlier cell, J.Q is used alone with no M term.
    If EarlierCell IsNot Nothing Then
      DQJM = EarlierCell.DQLR
    Else
      DQJM = J.Q
    End If
  End Function

#End Region

    

#Region " QAVLR "

  Public Function QAVLR() as Double
    Dim phiQLeft as Double = PhiQL()
    Dim phiQRight as Double = 1-phiQLeft
    ' Weighted with PhiQL; DragLR calls this twice.
    QAVLR = phiQLeft * L.Q + phiQRight * R.Q
  End Function

#End Region
#End Region

#Region " HLMHR() "

  ''' <summary>
  ''' When L is wet, returns L.H minus R.H. When L.Y is 0 or below, it walks back through earlier
  ''' cells until one has a wet L, and returns 0 if the chain ends first.
  ''' </summary>
  Public Function HLMHR() as Double
    If (0.0 < L.Y) Then
      HLMHR = L.H - R.H
    ElseIf mEarlierCell IsNot Nothing Then
      HLMHR = mEarlierCell.HLMHR()
    Else
      HLMHR = 0.0
    End If
  End Function

#End Region

#Region " CDLR() "

  Public Function CDLR() as Double
    Dim X As Double = L.X
    Dim T As Double = L.T
    Dim yAvg As Double = YAVLR()
    ' Area and wetted perimeter are evaluated at the averaged depth but at L's position and time,
    ' then passed to the plat for CD.
    Dim AY As Double = mPlat.AY(yAvg,X,T)
    Dim WP As Double = mPlat.WP(yAvg,X,T)
    CDLR = mPlat.CD(AY, WP, X, T)
  End Function

#End Region
#Region " dCDdYLR() "

  Public Function dCDdYLR() as Double
    Dim X As Double = L.X
    Dim T As Double = L.T
    Dim B As Double = BAVLR()
    Dim yAvg As Double = YAVLR()
    Dim AY As Double = mPlat.AY(yAvg,X,T)
    Dim WP As Double = mPlat.WP(yAvg,X,T)
    Dim dWPdY As Double = mPlat.dWPdY(yAvg,X,T)
    ' Same inputs as CDLR plus the averaged B and dWPdY at the averaged depth, from which the plat
    ' returns dCDdY.
    dCDdYLR = mPlat.dCDdY(B, AY, WP, dWPdY, X, T)
  End Function

#End Region

#Region " PFLR() "

  Public Function PFLR() as Double
    PFLR = AYAVLR() * HLMHR()
  End Function

#End Region

#Region " DragLR()"

  Public Function DragLR() as Double
    ' Multiplying Q by its absolute value keeps the sign of the average discharge, so the term
    ' reverses with flow direction; Q = -2 contributes -4 times CD and DX.
    DragLR = CDLR() * QAVLR() * Math.Abs(QAVLR()) * DXLR()
  End Function

#End Region

#Region " Number "

  Friend Function Number() as Integer
    ' Position, IDs and neighbours are all delegated to the timestep, which owns the ordering of
    ' its cells.
    Number = mTimestep.CellNumber(Me)
  End Function

#End Region

#Region " CellID "

  Friend  Function CellID As String
    CellID = mTimestep.TimestepID & "; " & mTimestep.CellID(Me)
  End Function

#End Region

#Region " EarlierCell "

  Friend Function EarlierCell() As Cell
    EarlierCell = mEarlierCell
  End Function

#End Region
#Region " LaterCell "

  Friend Function LaterCell As Cell
    LaterCell = mTimestep.LaterCell(Me)
  End Function

#End Region
#Region " PrevCell "

  Friend Function PrevCell As Cell
    PrevCell = mTimestep.PrevCell(Me)
  End Function

#End Region
#Region " NextCell "

  Friend Function NextCell As Cell
    NextCell = mTimestep.NextCell(Me)
  End Function

#End Region
#Region " IsTipCell, IsAdvanceTipCell, IsReadvanceTipCell, IsPenultimateCell, "
#Region " IsExteriorCell, IsInteriorCell(), IsInteriorBERCell(), IsInteriorFERCell()"

  
#Region " IsTipCell "
  
  Public Function IsTipCell() as Boolean
    ' VB's Or is not short-circuit, so both tip tests run every time.
    IsTipCell = IsAdvanceTipCell Or IsReadvanceTipCell
   End Function

#End Region 
#Region " IsAdvanceTipCell "
  
  Public Function IsAdvanceTipCell As Boolean
     IsAdvanceTipCell = False
     If mStream IsNot Nothing Then
       ' Compared by reference: the test holds only when R is the very node object the stream
       ' reports.
       IsAdvanceTipCell = mR Is mStream.AdvanceTipNode
     End If
  End Function

#End Region
#Region " IsReadvanceTipCell "
  
  Public Function IsReadvanceTipCell As Boolean
     IsReadvanceTipCell = False
     if mStream IsNot Nothing Then
       isReadvanceTipCell = (mR is mStream.ReadvanceTipNode)
     End If
  End Function
  
#End Region 
#Region " IsPenultimateCell "
  
  Public Function IsPenultimateCell As Boolean
     IsPenultimateCell = False
     if mStream IsNot Nothing Then
       isPenultimateCell = (mR is mStream.PenultimateNode)
     End If
  End Function
  
#End Region 
#Region " IsExteriorCell "
      
  Public Function IsExteriorCell As Boolean
     IsExteriorCell = False
     ' Requires M; a cell without M never counts as exterior, even when L, R and J are all dry.
     If (mM IsNot Nothing) AndAlso (mL.Y <= 0 And mR.Y <= 0 _
        And mJ.Y <= 0 And mM.Y <= 0) Then
        IsExteriorCell = True
     End If
  End Function
  
#End Region
#Region " IsInteriorCell "
  Public Function IsInteriorCell As Boolean
    IsInteriorCell = True
    ' Interior means none of exterior, penultimate or tip; the BER and FER tests add their corner
    ' patterns on top of this.
    If IsExteriorCell or IsPenultimateCell or IsTipCell Then
       IsInteriorCell = False
    End If
  End Function

#End Region
#Region "isInteriorBERCell"

  Public Function IsInteriorBERCell As Boolean
    IsInteriorBERCell = False
    ' Holds for an interior cell with J and R dry and M wet.
    If (mM IsNot Nothing) AndAlso (IsInteriorCell) _
       AndAlso (mJ.Y <= 0 And mR.Y <= 0 _
       And 0 < mM.Y) Then
      IsInteriorBERCell = True
    End If
  End Function
     
#End Region
#Region "IsInteriorFERCell"
   
   Public Function IsInteriorFERCell As Boolean
      IsInteriorFERCell = False
      ' Holds for an interior cell with J wet and L and M dry.
      If (mM IsNot Nothing) AndAlso (IsInteriorCell) _
         AndAlso ( 0 < mJ.Y And mL.Y <= 0 _
         And mM.Y <= 0 ) Then
         IsInteriorFERCell = True
      End If
    End Function
   
#End Region
#End Region
#Region " IsCellLastInStream "

  Public Function IsCellLastInStream As Boolean
    IsCellLastInStream = False
    If mStream IsNot Nothing AndAlso Me Is mStream.LastCell() Then
       IsCellLastInStream = True
    End If
  End Function

#End Region

#End Region
#Region " AdjustSurfaceVolume() "

    ''' <summary>
    ''' Finds, by bisection, a new depth at R that adds DeltaVolume to the cell's volume. VOLT is
    ''' the current volume from the PhiAYL-weighted AY at L and R. The search varies only R's depth,
    ''' between half and twice its current value, for at most 20 passes, stopping when the volume
    ''' difference falls below 1e-7. The depth found is written to R.Y, and R.CHNLGZ is called after
    ''' the write.
    ''' </summary>
    Friend Sub AdjustSurfaceVolume(DeltaVolume As Double)
       Dim YMID As Double
       Dim YTOP As Double
       Dim YBOT As Double
       Dim DX As Double
       Dim WTT As Double
       Dim WTB As Double
       Dim WPT As Double
       Dim WPB As Double
       Dim AYT As Double
       Dim AYB As Double
       Dim VOLT As Double
       Dim VOLB As Double
       Dim DVOL As Double
       Dim COUNT As Integer
       Dim TOLER As Double
       YMID = R.Y
       YBOT = YMID * 0.5
       YTOP = YMID * 2.0
       DX = DXLR()
       ' Despite their names, WPT and WPB hold AY values; WPT stays fixed at L's area for the
       ' whole search.
       WTT = PhiAYL()    'PhiL(I)
       WTB = 1.0 - WTT
       WPT = mPlat.AY(L.Y, L.X, L.T)
       WPB = mPlat.AY(R.Y, R.X, R.T)
       AYT = WTT * WPT + WTB * WPB
       VOLT = AYT * DX
       WPB = mPlat.AY(YMID, R.X, R.T)
       AYB = WTT * WPT + WTB * WPB
       VOLB = AYB * DX
       TOLER = 0.0000001
       ' The first midpoint is R.Y itself, so VOLB starts equal to VOLT and the first difference
       ' is just DeltaVolume. A DeltaVolume smaller than the tolerance exits at once and leaves
       ' R.Y unchanged.
       COUNT = 1
       Do
          DVOL = VOLT + DeltaVolume - VOLB
          If Math.Abs (DVOL) < TOLER Then Exit Do
          ' Too much volume lowers the upper bound, and too little raises the lower. For R.Y = 0.1
          ' with positive DeltaVolume, the bounds move from 0.05-0.2 to 0.1-0.2, and the next
          ' trial is 0.15. A target outside the bounds ends near 0.05 or 0.2; R.Y = 0 keeps both
          ' bounds at 0.
          If DVOL < 0 Then
             YTOP = YMID
          Else
             YBOT = YMID
          End If
          YMID = (YBOT + YTOP) / 2.0
          WPB = mPlat.AY(YMID, R.X, R.T)
          AYB = WTT * WPT + WTB * WPB
          VOLB = AYB * DX
          COUNT = COUNT + 1
       Loop While COUNT <= 20
    
       R.Y=YMID
       R.CHNLGZ()
    
    End Sub

#End Region

#Region " Edge Nodes "

  ''' <summary>
  ''' Needs M and a wet L, then chooses by the pattern of R, J and M: R wet with J and M dry gives
  ''' R; R dry with J and M wet gives M; R and M dry with J wet gives J. Every other pattern gives
  ''' Nothing.
  ''' </summary>
  Public Function EdgeNodeStartingAtL() As Node
    EdgeNodeStartingAtL = Nothing
    If (mM IsNot Nothing) AndAlso (0 < mL.Y) Then
      If 0 < mR.Y And mJ.Y <= 0 And mM.Y <= 0 Then
        EdgeNodeStartingAtL = mR
      ElseIf mR.Y <= 0 And 0 < mJ.Y And 0 < mM.Y Then
        EdgeNodeStartingAtL = mM
      ElseIf mR.Y <= 0 And 0 < mJ.Y And mM.Y <= 0 Then
        EdgeNodeStartingAtL = mJ
      End If
    End If
  End Function

  ''' <summary>
  ''' With M present, the timestep's last cell whose four corners are all wet yields M. Otherwise R
  ''' must be wet, and the wet or dry pattern of L, J and M picks L, J or M. Without M, R, L and J
  ''' all wet yields J.
  ''' </summary>
  Public Function EdgeNodeStartingAtR() As Node
    EdgeNodeStartingAtR = Nothing
    If mM IsNot Nothing Then
      If mTimestep.NextCell(Me) Is Nothing AndAlso 0 < mR.Y _
         AndAlso (0 < mL.Y And 0 < mJ.Y And 0 < mM.Y) Then
        EdgeNodeStartingAtR = mM
      ElseIf 0 < mR.Y Then
        If 0 < mL.Y And mJ.Y <= 0 And mM.Y <= 0 Then
          EdgeNodeStartingAtR = mL
        ElseIf mL.Y <= 0 And 0 < mJ.Y And 0 < mM.Y Then
          EdgeNodeStartingAtR = mJ
        ElseIf mL.Y <= 0 And mJ.Y <= 0 And 0 < mM.Y Then
          EdgeNodeStartingAtR = mM
        ElseIf 0 < mL.Y And mJ.Y <= 0 And 0 < mM.Y Then
          EdgeNodeStartingAtR = mM
        End If
      End If
    ElseIf 0 < mR.Y AndAlso (0 < mL.Y And 0 < mJ.Y) Then
      EdgeNodeStartingAtR = mJ
    End If
  End Function

  ''' <summary>
  ''' With M present and J wet, the pattern of L, R and M picks M, R or L; with J dry, only L and R
  ''' wet with M dry gives R. Without M, the choice depends on L and R alone.
  ''' </summary>
  Public Function EdgeNodeStartingAtJ() As Node
    EdgeNodeStartingAtJ = Nothing
    If mM IsNot Nothing Then
      If 0 < mJ.Y Then
        If mL.Y <= 0 And mR.Y <= 0 And 0 < mM.Y Then
          EdgeNodeStartingAtJ = mM
        ElseIf mL.Y <= 0 And 0 < mR.Y And 0 < mM.Y Then
          EdgeNodeStartingAtJ = mR
        ElseIf 0 < mL.Y And 0 < mR.Y And mM.Y <= 0 Then
          EdgeNodeStartingAtJ = mR
        ElseIf 0 < mL.Y And mR.Y <= 0 And mM.Y <= 0 Then
          EdgeNodeStartingAtJ = mL
        End If
      ElseIf 0 < mL.Y And 0 < mR.Y And mM.Y <= 0 Then
        EdgeNodeStartingAtJ = mR
      End If
    ElseIf 0 < mL.Y And 0 < mR.Y Then
      EdgeNodeStartingAtJ = mR
    ElseIf 0 < mL.Y And mR.Y <= 0 Then
      EdgeNodeStartingAtJ = mL
    End If
  End Function

  ''' <summary>
  ''' For the timestep's last cell with M wet, two patterns are checked first and return early: all
  ''' corners wet gives R, and L dry with R and J wet gives J. After that, a wet M picks J, L or R
  ''' from the other corners. The result is Nothing when M is absent or dry.
  ''' </summary>
  Public Function EdgeNodeStartingAtM() As Node
    EdgeNodeStartingAtM = Nothing
    If mM IsNot Nothing Then
      If mTimestep.NextCell(Me) Is Nothing AndAlso 0 < mM.Y Then
        If 0 < mL.Y And 0 < mR.Y And 0 < mJ.Y Then
          EdgeNodeStartingAtM = mR
          Exit Function
        End If
        If mL.Y <= 0 And 0 < mR.Y And 0 < mJ.Y Then
          EdgeNodeStartingAtM = mJ
          Exit Function
        End If
      End If
      If 0 < mM.Y Then
        If mL.Y <= 0 And mR.Y <= 0 And 0 < mJ.Y Then
          EdgeNodeStartingAtM = mJ
        ElseIf 0 < mL.Y And mR.Y <= 0 And 0 < mJ.Y Then
          EdgeNodeStartingAtM = mL
        ElseIf mL.Y <= 0 And 0 < mR.Y And mJ.Y <= 0 Then
          EdgeNodeStartingAtM = mR
        ElseIf 0 < mL.Y And 0 < mR.Y And mJ.Y <= 0 Then
          EdgeNodeStartingAtM = mR
        End If
      End If
    End If
  End Function

#End Region

#Region " Cell lookup "

  Friend Shared Function CellInStream(InStream As Stream, Location As PointF) As Cell
    ' Only the point's X is used; its time component is ignored.
    Return CellInStream(InStream, Location.X)
  End Function

  Friend Shared Function CellInStream(InStream As Stream, X As Single) As Cell
    ' Scans every cell and keeps the last one whose half-open span (L.X, R.X] holds X, so an X
    ' exactly on a shared node belongs to the cell that ends there. Returns Nothing when no cell
    ' matches or the stream is Nothing.
    Dim found As Cell = Nothing
    Dim item As Cell
    If InStream IsNot Nothing Then
      For Each item In InStream.Cells
        If item.ContainsX(X) Then
          found = item
        End If
      Next
    End If
    Return found
  End Function

  Friend Shared Function IndexInStream(InStream As Stream, cell As Cell) As Integer
    ' Zero-based position found by reference identity; -1 when the cell is absent or the stream is
    ' Nothing.
    Dim index As Integer = -1
    If InStream IsNot Nothing Then
      For Each item As Cell In InStream.Cells
        index += 1
        If item Is cell Then
          Return index
        End If
      Next
    End If
    index = -1
    Return index
  End Function

  Public Shared Function CellInTimestep(InTimestep As Timestep, Location As PointF) As Cell
    Return CellInTimestep(InTimestep, Location.X)
  End Function

  Public Shared Function CellInTimestep(InTimestep As Timestep, X As Single) As Cell
    ' Same last-match search as CellInStream, over the timestep's cells.
    Dim found As Cell = Nothing
    Dim item As Cell
    If InTimestep IsNot Nothing Then
      For Each item In InTimestep.Cells
        If item.ContainsX(X) Then
          found = item
        End If
      Next
    End If
    Return found
  End Function

  Public Shared Function IndexInTimestep(InTimestep As Timestep, cell As Cell) As Integer
    ' Same reference search as IndexInStream, over the timestep's cells, with -1 for no match.
    Dim index As Integer = -1
    If InTimestep IsNot Nothing Then
      For Each item As Cell In InTimestep.Cells
        index += 1
        If item Is cell Then
          Return index
        End If
      Next
    End If
    index = -1
    Return index
  End Function

#End Region

#Region " ZeroFfunctions() "

   Friend Sub ZeroFfunctions()
     Dim I As Integer
     For I = F.GetLowerBound (0) To F.GetUpperBound (0)
        F (I) = 0.0
     Next I
   End Sub

#End Region
#Region " ZeroSensitivities() "

   Friend Sub ZeroSensitivities()
    Dim I As Integer
    Dim J As Integer
    For I = DFDV.GetLowerBound (0) To DFDV.GetUpperBound (0)
       For J = DFDV.GetLowerBound (1) To DFDV.GetUpperBound (1)
          DFDV (I, J) = 0.0
       Next J
    Next I
   End Sub

#End Region
#Region " CopyData() "
  
  Friend Sub CopyData(copy As Cell)
    ' Cloning the arrays keeps later edits to either cell's F or DFDV from reaching the other.
    ' Nodes, stream, earlier cell and PhiAZL are not copied.
    copy.F = CType(F.Clone, Double())
    copy.DFDV = CType(DFDV.Clone, Double(,))
    copy.RC = RC
    copy.RM = RM
    copy.mErrCode = mErrCode
    copy.mErrMsg = mErrMsg
    copy.mConverged = mConverged
  End Sub
        
#End Region

#Region " Interface Functions "

#Region " QatX() "

  Public Function QatX(X As Double) As Double
    ' Clamps to the end values outside the cell and interpolates linearly inside; L.X = 0, R.X =
    ' 10, L.Q = 2 and R.Q = 1 give 1.6 at X = 4.
    If X<L.X Then 
      QatX = L.Q
    ElseIF R.X<X Then
      QatX = R.Q
    Else 
      Dim ratio As Double = (X-L.X)/(R.X-L.X)
      Dim deltaQ As Double = R.Q-L.Q
      QatX = L.Q +ratio*deltaQ
    End If
  End Function
  
#End Region

#Region " YatX() "
  Public Function YatX(X As Double) As Double
    ' Same clamping and linear interpolation as QatX, applied to depth.
    If X<L.X Then 
      YatX = L.Y
    ElseIF R.X<X Then
      YatX = R.Y
    Else 
      Dim ratio As Double = (X-L.X)/(R.X-L.X)
      Dim deltaY As Double = R.Y-L.Y
      YatX = L.Y +ratio*deltaY
    End If
  End Function
#End Region

#End Region

#Region " Cell Location "

#Region " Contains() "
  Friend Function Contains (ptF As PointF) As Boolean
     Dim X As Single
     Dim T As Single
     Contains = False
     X = ptF.X
     ' The point's Y is read as time. Both ranges are open at the start and closed at the end, J.T
     ' < T <= L.T and L.X < X <= R.X, which ContainsX and ContainsT repeat separately.
     T = ptF.Y
    ' modified to tolerate a point on a line between two Cells.  
     If (mJ.T <  T And T <= mL.T) _
        AndAlso (mL.X < X And X <= mR.X) Then
           Contains = True
     End If
  End Function
  
#End Region

#Region " ContainsX() "

  'To interpolate Stream properties.
  Friend Function ContainsX(X As Double) As Boolean
    ContainsX = False
    If (mL.X < X) And (X <= mR.X) Then
      ContainsX = True
    End If
  End Function
  
#End Region

#Region " ContainsT() "
  Friend Function ContainsT(T As Double) As Boolean
    ContainsT = False
    If (mJ.T <  T) And (T <= mL.T) Then
      ContainsT = True
    End If
  End Function

#End Region

#End Region

#Region " Drawing Properties and Methods "

#Region " Rectangle Property "
   Friend  Function Rectangle() As RectangleF
      Dim left As Single 
      Dim top As Single
      Dim right As Single
      Dim bottom As Single
      Dim height As Single
      Dim width As Single
      
      ' Top-left is J's X at its timestep's T, and bottom-right is R's X at its timestep's T, so
      ' the height spans the step between the two timesteps.
      left = CType(mJ.X, Single)
      top = CType(mJ.Timestep.T, Single)
      right = CType(mR.X, Single)
      bottom = CType(mR.Timestep.T, Single)
      
      width = right - left
      height = bottom - top
      
      Rectangle = New RectangleF(left,top, width,height)
   End Function

#End Region
#Region " Frame() "

   Friend  Function Frame() As PointF()
     ' Builds a closed outline that repeats its first point at the end. Tip, BER and FER cells get
     ' triangles; penultimate and other interior cells get four-sided outlines. The test order
     ' matters, because the interior tests already exclude tip and penultimate cells. Exterior
     ' cells fall to the final branch and yield Nothing, which Draw and Highlight skip.
     Frame = Nothing
      Dim ptJ As PointF
      Dim JX As Single= CType(mJ.X, Single)
      Dim JT As Single = CType(mJ.Timestep.T, Single)

      Dim ptM As PointF
      Dim RX As Single = CType(mR.X, Single)
      Dim RT As Single = CType(mR.Timestep.T, Single)
      
      ' The point names follow drawing positions: ptM uses R's coordinates, ptL pairs J's X with
      ' R's time, and ptR pairs R's X with J's time.
      ptJ = New PointF(JX, JT) 'upper left
      ptM = New PointF(RX, RT) 'lower right
      Dim ptL As PointF = New PointF(JX, RT) 'lower left
      Dim ptR As PointF = New PointF(RX, JT) 'upper right
      Dim points as PointF()
       If IsTipCell Then
         points = New PointF(3){}
         points(0) = ptJ
         points(1) = ptM
         points(2) = ptL
         points(3) = ptJ
         Return points
       ElseIf IsPenultimateCell Then
         points = New PointF(4){}
         points(0) = ptL
         points(1) = ptM
         points(2) = ptR
         points(3) = ptJ
         points(4) = ptL
         Return points
       ElseIf IsInteriorBERCell Then
         points = New PointF(3){}
         points(0) = ptJ
         points(1) = ptM
         points(2) = ptR
         points(3) = ptJ
         Return points
       ElseIf IsInteriorFERCell Then
         points = New PointF(3){}
         points(0) = ptL
         points(1) = ptR
         points(2) = ptJ
         points(3) = ptL
         Return points
       ElseIf IsInteriorCell Then
         points = New PointF(4){}
         points(0) = ptL
         points(1) = ptM
         points(2) = ptR
         points(3) = ptJ
         points(4) = ptL
         Return points
       Else
         IsExteriorCell()
       End If
   End Function

#End Region

#Region " Draw() "

   Friend  Sub Draw(pen1 As Pen, brush As Brush, view As Viewport)
     Dim framePoints() as PointF = Frame
     if Not framePoints Is Nothing then
       ' Converged cells are outlined; a cell whose last solution did not converge is filled with
       ' the brush.
       if Converged then
         view.DrawPolygon(pen1,framePoints)
       else
         view.FillPolygon(brush, framePoints)
       end if
     end if
   End Sub

#End Region
#Region " DrawAdvance() "
  
    Friend Function DrawAdvance(pen1 As Pen, view As Viewport) As Boolean
      Dim ptR As PointF
      Dim ptL As PointF
      Dim doDraw As Boolean = False
      ' Draws one segment of the advance line through the cell, chosen from which corners are wet;
      ' J counts as a start when wet or at time zero, and L is the start otherwise. Returns
      ' whether a segment was drawn.
      If 0 < mJ.Y or 0 = mJ.T then
        ptR = New PointF(CType(mJ.X,Single), CType(mJ.Timestep.T,single))
        'cells SA height at flow section
        If mM Is nothing Then
          If 0 < mR.Y then
            'tail cell for entire stream
            ptL = New PointF(CType(mR.X,Single), CType(mR.Timestep.T,single))
            doDraw = True
          ElseIf 0 < mL.Y then
            ptL = New PointF(CType(mL.X,Single), CType(mL.Timestep.T,single))
            doDraw = true
          End if
        ElseIf mM.Y<=0 Then
          If 0 < mR.Y then
            ptL = New PointF(CType(mR.X,Single), CType(mR.Timestep.T,single))
            doDraw = True
          ElseIf 0 < mL.Y then
            ptL = New PointF(CType(mL.X,Single), CType(mL.Timestep.T,single))
            doDraw = true
          End If
        ElseIf 0< mL.Y and 0 < mR.Y Then
           ' With L, R and M all wet, only the timestep's last cell draws, from M to R.
           If mTimestep.NextCell(Me) Is Nothing Then
            ptR = New PointF(CType(mM.X,Single), CType(mM.Timestep.T,Single))
            ptL = New PointF(CType(mR.X,Single), CType(mR.Timestep.T,single))
            doDraw = True
          End If
        End If
      ElseIf 0 < mL.Y Then
        ptR = New PointF(CType(mL.X,Single), CType(mL.Timestep.T,single))
        If 0 < mR.Y Then
          If mM Is Nothing Then
            'No op, not a drawable cell.
          ElseIf mM.Y<=0 Then
            ptL = New PointF(CType(mR.X,Single), CType(mR.Timestep.T,single))
            doDraw = True
          End If
        End If
      End If
      If doDraw Then
          view.DrawLine(pen1, ptR, ptL)
      End If
      Return doDraw
    End Function

#End Region
#Region " DrawRecession "

    Friend Function DrawRecession(pen1 As Pen, view As Viewport) As Boolean
    Dim ptR As PointF
    Dim ptL As PointF
    Dim doDraw As Boolean = False
      ' Same approach for the recession line, starting from a wet J, or from a wet M when J is
      ' dry; the return value again reports whether a line was drawn.
      If 0 < mJ.Y Then
        ptR = New PointF(CType(mJ.X,Single), CType(mJ.Timestep.T,single))
        If mL.Y<= 0 Then
          If 0 < mR.Y Then
            ptL = New PointF(CType(mR.X,Single), CType(mR.Timestep.T,single))
            doDraw = True
          ElseIf mM Is nothing Then
            'No place to go.
          ElseIf 0 < mM.Y Then
            ptL = New PointF(CType(mM.X,Single), CType(mM.Timestep.T,single))
            doDraw = True
          End If
        ElseIf mR.Y<=0 Then
            ptR = New PointF(CType(mL.X,Single), CType(mL.Timestep.T,single))
            If (mM IsNot Nothing)  andalso (0 < mM.Y) Then
              ptL = New PointF(CType(mM.X,Single), CType(mM.Timestep.T,single))
              doDraw = True
            End If
        End If
      ElseIf mM Is Nothing then
        'No place to go.
      ElseIf 0 < mM.Y Then
        ptR = New PointF(CType(mM.X,Single), CType(mM.Timestep.T,single))
        If 0 < mR.Y Then
          If 0 < mL.Y then
            ptL = New PointF(CType(mL.X,Single), CType(mL.Timestep.T,single))
          Else
            ptL = New PointF(CType(mR.X,Single), CType(mR.Timestep.T,single))
          End if
          doDraw = True
        End If
      End If
      
      If doDraw Then
          view.DrawLine(pen1, ptR, ptL)
      End If
      Return doDraw
    End Function

#End Region
#Region " Highlight() "

   Friend  Sub Highlight(brush As Brush, view As Viewport)
     Dim framePoints() as PointF = Frame
     if framePoints IsNot Nothing then
       view.FillPolygon(brush, framePoints)
     end if
   End Sub

#End Region
#Region " DrawNode "

  Friend Sub DrawNodes(pen As Pen, view As Viewport)
    ' Exterior cells draw no nodes.
    if Not IsExteriorCell() then
      mL.Draw(pen, view)
      mR.Draw(pen, view)
    end if
  End Sub

#End Region
#Region " HighlightNode "

  Friend Sub HighlightNodes(brush As Brush, view As Viewport)
    if Not IsExteriorCell() then
      mL.Highlight(brush, view)
      mR.Highlight(brush, view)
    end if
  End Sub

#End Region
#Region " Tooltips() "

   Friend  Function Tooltip() As String
     ' Lines are separated by Chr(10), and a blank line divides the L and R block from the J and M
     ' block; the latter shows only J when M is absent.
     Tooltip = "X:  L) " & Utilities.DistString(L.X,9) & _
                "     R) " & Utilities.DistString(R.X,9) & _
                Chr(10) & _
                "Y:       " & Utilities.DepthString(L.Y,9) & _
                "          " & Utilities.DepthString(R.Y,9) & _
                Chr(10) & _
                "Z:       " & Utilities.DepthString(L.Z,9) & _
                "          " & Utilities.DepthString(R.Z,9) & _
                Chr(10) & _
                "T:       " & Utilities.HHMMSS(L.T,9) & _
                "          " & Utilities.HHMMSS(R.T,9)
     Tooltip &= (Chr(10)) & Chr(10)
     if M IsNot Nothing Then
       Tooltip &= "X:  J) " & Utilities.DistString(J.X,9) & _
              "     M) " & Utilities.DistString(M.X,9) & _
              Chr(10) & _
              "Y:       " & Utilities.DepthString(J.Y,9) & _
              "          " & Utilities.DepthString(M.Y,9) & _
              Chr(10) & _
              "Z:       " & Utilities.DepthString(J.Z,9) & _
              "          " & Utilities.DepthString(M.Z,9) & _
              Chr(10) & _
              "T:       " & Utilities.HHMMSS(J.T,9) & _
              "          " & Utilities.HHMMSS(M.T,9)
     Else
       Tooltip &= "X:  J) " & Utilities.DistString(J.X,9) & _
          Chr(10) & _
          "Y:       " & Utilities.DepthString(J.Y,9) & _
          Chr(10) & _
          "Z:       " & Utilities.DepthString(J.Z,9) & _
          Chr(10) & _
          "T:       " & Utilities.HHMMSS(J.T,9)
    End IF
   End Function

#End Region
#End Region

End Class
