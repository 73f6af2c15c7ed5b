' Models a field inflow that runs at the constant rate mQ0 until a cutoff time mTco, and
' optionally drops to a reduced rate Qcb from a cutback time mTcb. The cutoff and cutback times
' are either fixed from user ratios or found during the run: TimestepComplete watches the advance
' front and node values each step and writes them into the shared mTco and mTcb. InflowRate,
' AppliedVolume and SimulationInflowTable read these times. The step at T = 0 must come first,
' because it resets them to the Double.MaxValue "not yet known" marker that the later checks test
' for. ValidateProperties checks only the parameters that the chosen method combination actually
' reads.
Option Strict On
''' <summary>
''' Standard hydrograph with one cutoff rule and one cutback rule; each ratio setting is a fraction
''' of the field length mL, of mQ0, of mTco, or of mDreq.
''' </summary>
Public Class StandardHydrograph
   Inherits Inflow

#Region "Constants"

   Public Const DefaultCutoffMethod As CutoffMethods = CutoffMethods.TimeBased
   Public Const DefaultCutbackMethod As CutbackMethods = CutbackMethods.NoCutback

   Public Const MinimumTco As Double = 0.0             'time (sec)

   Public Const DefaultTco As Double = 14400.0         'time (sec)
   Public Const DefaultTnR As Double = 7200.0          'time (sec)

   Public Const DefaultR As Double = 0.5               'ratio
   Public Const DefaultRcb As Double = 0.5             'ratio
   Public Const DefaultRQcb As Double = 0.5            'ratio
   Public Const DefaultRTcb As Double = 0.5            'ratio
   Public Const DefaultRDinf As Double = 1.0           'ratio
   Public Const DefaultRDup As Double = 1.0            'ratio

   ''' <summary>
   ''' LowLimit and HighLimit lie just outside the usable values 0 through 4.
   ''' </summary>
   Public Enum CutoffMethods As Integer
      LowLimit = -1
      TimeBased = 0
      DistanceBased = 1
      DistanceInfDepth = 2
      DistanceOppTime = 3
      UpstreamInfDepth = 4
      HighLimit = 5
   End Enum

   ''' <summary>
   ''' LowLimit and HighLimit lie just outside the usable values 0 through 2.
   ''' </summary>
   Public Enum CutbackMethods As Integer
      LowLimit = -1
      NoCutback = 0
      TimeBased = 1
      DistanceBased = 2
      HighLimit = 3
   End Enum

#End Region

#Region "Variables"

   Protected mCutoffMethod As CutoffMethods

   Protected mR As Double
   ''' <summary>
   ''' Latch set once the advance front reaches XAco. Depth and opportunity-time cutoffs keep
   ''' testing their condition on every later step after it is set.
   ''' </summary>
   Protected mXAcoReached As Boolean

   Protected mRDinf As Double
   Protected mTnR As Double
   Protected mRDup As Double

   Protected mCutbackMethod As CutbackMethods
   Protected mRQcb As Double
   Protected mRTcb As Double
   Protected mRXcb As Double
   ''' <summary>
   ''' Latch set once the advance front reaches XAcb under distance-based cutback.
   ''' </summary>
   Protected mXAcbReached As Boolean

#End Region

#Region "Constructor"

   ''' <summary>
   ''' Starts as time-based cutoff with no cutback; mTco and mTcb are not set here.
   ''' </summary>
   Public Sub New()
      mCutoffMethod = CutoffMethods.TimeBased

      mR = DefaultR
      mRDinf = DefaultRDinf
      mTnR = DefaultTnR
      mRDup = DefaultRDup

      mCutbackMethod = CutbackMethods.NoCutback
      mRQcb = DefaultRQcb
      mRTcb = DefaultRTcb
      mRXcb = DefaultRcb
   End Sub

#End Region

#Region "Properties"

   Public Property CutoffMethod() As CutoffMethods
      Get
         Return mCutoffMethod
      End Get
      Set(ByVal Value As CutoffMethods)
         mCutoffMethod = Value
      End Set
   End Property

   Public Property R() As Double
      Get
         Return mR
      End Get
      Set(ByVal Value As Double)
         mR = Value
      End Set
   End Property
   ''' <summary>
   ''' Gets the cutoff distance by clamping to the field length, e.g. mR = 0.5 and mL = 200 give
   ''' 100, and mR = 1.5 gives 200.
   ''' </summary>
   Public Function XAco() As Double
      If mR < 1.0 Then
         Return mR * mL
      Else
         Return mL
      End If
   End Function
   Friend ReadOnly Property XAcoReached() As Boolean
      Get
         Return mXAcoReached
      End Get
   End Property

   Public Property RDinf() As Double
      Get
         Return mRDinf
      End Get
      Set(ByVal Value As Double)
         mRDinf = Value
      End Set
   End Property

   Public Property TnR() As Double
      Get
         Return mTnR
      End Get
      Set(ByVal Value As Double)
         mTnR = Value
      End Set
   End Property

   Public Property RDup() As Double
      Get
         Return mRDup
      End Get
      Set(ByVal Value As Double)
         mRDup = Value
      End Set
   End Property

   Public Property CutbackMethod() As CutbackMethods
      Get
         Return mCutbackMethod
      End Get
      Set(ByVal Value As CutbackMethods)
         mCutbackMethod = Value
      End Set
   End Property

   Public Property RQcb() As Double
      Get
         Return mRQcb
      End Get
      Set(ByVal Value As Double)
         mRQcb = Value
      End Set
   End Property
   ''' <summary>
   ''' Stored as the ratio mRQcb, so the rate follows later changes to mQ0, e.g. RQcb 0.5 × Q0 0.1 =
   ''' 0.05. The setter divides by mQ0, so a zero mQ0 yields Infinity or NaN rather than an
   ''' exception.
   ''' </summary>
   Public Overrides Property Qcb() As Double
      Get
         Qcb = mRQcb * mQ0
      End Get
      Set(ByVal Value As Double)
         mRQcb = Value / mQ0
      End Set
   End Property

   Public Property RTcb() As Double
      Get
         Return mRTcb
      End Get
      Set(ByVal Value As Double)
         mRTcb = Value
      End Set
   End Property

   Public Property RXcb() As Double
      Get
         Return mRXcb
      End Get
      Set(ByVal Value As Double)
         mRXcb = Value
      End Set
   End Property
   ''' <summary>
   ''' Gets the cutback distance with the same clamp to mL that XAco uses.
   ''' </summary>
   Public Function XAcb() As Double
      If mRXcb < 1.0 Then
         Return mRXcb * mL
      Else
         Return mL
      End If
   End Function
   Friend ReadOnly Property XAcbReached() As Boolean
      Get
         Return mXAcbReached
      End Get
   End Property

#End Region

#Region "Other Methods"

   ''' <summary>
   ''' Builds a step table of the hydrograph. It has a start row, then a pair of rows at each known
   ''' change time and one second later, so that interpolation gives a near-vertical step. A change
   ''' time still at Double.MaxValue (unknown or none) adds no rows.
   ''' </summary>
   Public Overrides Function SimulationInflowTable() As VaryByTime
      Dim In0 As Double
      Dim row As DataRow

      Dim T As Double
      Dim table As New VaryByTime
      table.Columns.Add(sQ0, GetType(Double))

      row = table.NewRow
      T = 0.0
      ' Samples at 1 s instead of 0, because InflowRate returns 0 for T <= 0 and the start row
      ' must show the running rate.
      In0 = InflowRate(T + 1.0)
      row("Time (s)") = T
      row(sQ0) = In0
      table.Rows.Add(row)

      If mTcb < Double.MaxValue Then
         T = mTcb
         In0 = InflowRate(T)
         row = table.NewRow
         row("Time (s)") = T
         row(sQ0) = In0
         table.Rows.Add(row)

         T += 1.0
         In0 = InflowRate(T)
         row = table.NewRow
         row("Time (s)") = T
         row(sQ0) = In0
         table.Rows.Add(row)
      End If

      If mTco < Double.MaxValue Then
         T = mTco
         In0 = InflowRate(T)
         row = table.NewRow
         row("Time (s)") = T
         row(sQ0) = In0
         table.Rows.Add(row)

         T += 1.0
         In0 = InflowRate(T)
         row = table.NewRow
         row("Time (s)") = T
         row(sQ0) = In0
         table.Rows.Add(row)
      End If

      Return table
   End Function

   ''' <summary>
   ''' Gives 0 for T &lt;= 0 and after mTco. Without cutback the rate is mQ0 in between. With
   ''' cutback it is mQ0 up to mTcb and Qcb from mTcb to mTco. Example: Tcb = 3600 and Tco = 14400
   ''' give mQ0 at 3600 and Qcb at 3601.
   ''' </summary>
   Public Overrides Function InflowRate(ByVal T As Double) As Double
      Dim q As Double = Double.NaN

      Select Case CutbackMethod()
         Case CutbackMethods.NoCutback
            If (T <= 0.0) Then
               q = 0.0
            ElseIf (T <= mTco) Then
               q = mQ0
            Else
               q = 0.0
            End If

         ' When mTcb is still Double.MaxValue, this branch gives mQ0 until cutoff.
         Case Else 'time-based, Or distance-based cutback, so check time
            If (T <= 0.0) Then
               q = 0.0
            ElseIf (T <= mTcb And T <= mTco) Then
               q = mQ0
            ElseIf (T <= mTco) Then
               q = Me.Qcb
            Else
               q = 0.0
            End If
      End Select

      Return q
   End Function

   ''' <summary>
   ''' Integrates the piecewise-constant rate up to T. Example: Q0 = 0.1, Qcb = 0.05, Tcb = 3600,
   ''' Tco = 14400, T = 7200 gives 360 + 180 = 540. With no cutback, mTcb is Double.MaxValue and T
   ''' &gt;= Tco falls to the last branch, mQ0 × mTco.
   ''' </summary>
   Public Overrides Function AppliedVolume(ByVal T As Double) As Double
      Dim v As Double = Double.NaN
      Dim Qcb As Double = Me.Qcb

      If T <= 0.0 Then
         v = 0.0
      ElseIf T < mTcb And T < mTco Then
         v = mQ0 * T
      ElseIf mTcb <= T And T < mTco Then
         v = mQ0 * mTcb
         v += Qcb * (T - mTcb)
      ElseIf mTcb < mTco Then
         v = mQ0 * mTcb
         v += Qcb * (mTco - mTcb)
      Else
         v = mQ0 * mTco
      End If
      Return v
   End Function

   ''' <summary>
   ''' Collects x positions where the solver needs nodes: the cutoff distance and the distance-based
   ''' cutback distance, each clamped to mL like XAco and XAcb. Under any cutback it also adds extra
   ''' points inside the first cell.
   ''' </summary>
   Friend Overrides Function InflowDists(ByVal CellWidth As Double) As System.Collections.ObjectModel.ReadOnlyCollection(Of Double)
      Dim output As System.Collections.ObjectModel.ReadOnlyCollection(Of Double) = Nothing
      Dim lstDists As New Generic.List(Of Double)
      Dim eCutoffMethod As CutoffMethods = CutoffMethod()
      Dim eCutbackMethod As CutbackMethods = CutbackMethod()

      Select Case eCutoffMethod

         Case CutoffMethods.TimeBased
            Select Case eCutbackMethod
               Case CutbackMethods.DistanceBased
                  If mRXcb < 1.0 Then
                     lstDists.Add(mRXcb * mL)
                  Else
                     lstDists.Add(mL)
                  End If
            End Select

         Case CutoffMethods.DistanceBased, CutoffMethods.DistanceInfDepth, CutoffMethods.DistanceOppTime
            If mR < 1.0 Then
               lstDists.Add(mR * mL)
            Else
               lstDists.Add(mL)
            End If

            Select Case eCutbackMethod
               Case CutbackMethods.DistanceBased
                  If mRXcb < 1.0 Then
                     lstDists.Add(mRXcb * mL)
                  Else
                     lstDists.Add(mL)
                  End If
            End Select

         Case Else
            'do nothing
      End Select

      'add dist for cutback assist

      If eCutbackMethod <> CutbackMethods.NoCutback Then
         ' Short fields get more assist points. mL = 100 with CellWidth = 2 gives 50 cells, so
         ' NCells = 3, which adds 0.667 and 1.333. Above 80 cells none are added.
         Dim NCells As Integer = 0
         If 0.0 < mL Then
            Dim LengthInCells As Integer = CInt(mL / CellWidth)
            If LengthInCells <= 40 Then
               NCells = 4
            ElseIf LengthInCells <= 60 Then
               NCells = 3
            ElseIf LengthInCells <= 80 Then
               NCells = 2
            End If
         End If

         If NCells > 0 Then
            'do last cell later in WriteInflowDists
            Dim I As Integer
            For I = 1 To NCells - 1
               lstDists.Add(CellWidth * I / NCells)
            Next
         End If
      End If

      output = lstDists.AsReadOnly
      Return output
   End Function

   ''' <summary>
   ''' Labels a distance from InflowDists. Cutoff is tested before cutback. It uses exact equality,
   ''' which works because the same products are recomputed, and any other point counts as a cutback
   ''' assist point.
   ''' </summary>
   Friend Overrides Function DistTooltip(ByVal dist As Double) As String
      Dim sTooltip As String = String.Empty
      Dim eCutoffMethod As CutoffMethods = CutoffMethod()
      Dim eCutbackMethod As CutbackMethods = CutbackMethod()

      Select Case eCutoffMethod

         Case CutoffMethods.TimeBased
            Select Case eCutbackMethod
               Case CutbackMethods.DistanceBased
                  If mRXcb < 1.0 AndAlso dist = mRXcb * mL Then
                     sTooltip = "Cutback at RXcb = " & mRXcb.ToString
                     Return sTooltip
                  End If
            End Select

         Case CutoffMethods.DistanceBased, CutoffMethods.DistanceInfDepth, CutoffMethods.DistanceOppTime
            If mR < 1.0 AndAlso dist = mR * mL Then
               sTooltip = "Cutoff at R = " & mR.ToString
               Return sTooltip
            End If

            Select Case eCutbackMethod
               Case CutbackMethods.DistanceBased
                  If mRXcb < 1.0 AndAlso dist = mRXcb * mL Then
                     sTooltip = "Cutback at RXcb = " & mRXcb.ToString
                     Return sTooltip
                  End If
            End Select

         Case Else
            'do nothing
      End Select

      sTooltip = "Cutback assistance"
      Return sTooltip
   End Function

   ''' <summary>
   ''' Lists the known change times ahead of the run; distance-based cutoffs give only 0, because
   ''' their times are found during the simulation.
   ''' </summary>
   Friend Overrides Function InflowTimes(ByVal width As Double) As System.Collections.ObjectModel.ReadOnlyCollection(Of Double)
      Dim output As System.Collections.ObjectModel.ReadOnlyCollection(Of Double) = Nothing
      Dim lstTimes As New Generic.List(Of Double)

      lstTimes.Add(0.0)

      Select Case Me.CutoffMethod
         Case CutoffMethods.TimeBased
            Select Case Me.CutbackMethod
               Case CutbackMethods.TimeBased
                  ' Side effect: fixes mTcb here as well as returning it, e.g. Tco 14400 × RTcb
                  ' 0.5 = 7200.
                  mTcb = mTco * mRTcb
                  lstTimes.Add(mTcb)
               Case CutbackMethods.DistanceBased
                  If mTcb < Double.MaxValue Then
                     lstTimes.Add(mTcb)
                  End If
            End Select

            lstTimes.Add(mTco)

         Case CutoffMethods.DistanceBased   'T = time at which cutoff occurs at 'x = R*L' AND, DistanceBased cutback occurs at 'x = Rcb*L'

         Case CutoffMethods.DistanceInfDepth   'T = time at which cutoff occurs at 'x = RDinf*Dreq' AND, DistanceBased cutback occurs at 'x = Rcb*L'

         Case CutoffMethods.DistanceOppTime  'T = time at which cutoff occurs at 'x = tau = (Tnr + tcr) / 2' AND, DistanceBased cutback occurs at 'x = Rcb*L'

         Case CutoffMethods.UpstreamInfDepth   'T = time at which upstream cutoff occurs, At 'x = 0'

      End Select

      output = lstTimes.AsReadOnly
      Return output
   End Function

   ''' <summary>
   ''' Time-weighted mean assuming cutback at half of cutoff time, e.g. RQcb 0.5 gives 0.75 × mQ0.
   ''' Distance-based cutoff reports mQ0 because its times are not known.
   ''' </summary>
   Friend Overrides Function NominalAverageInflowRate() As Double
      Dim a As Double

      Select Case CutoffMethod()
         Case CutoffMethods.TimeBased
            Select Case CutbackMethod()
               Case CutbackMethods.NoCutback
                  a = mQ0
               Case Else
                  a = mQ0 * (1.0 + mRQcb) / 2.0
            End Select

         Case Else
            a = mQ0
      End Select

      Return a
   End Function

   ''' <summary>
   ''' Unlike InflowRate, this ignores cutoff and T &lt;= 0 and only switches between mQ0 and Qcb at
   ''' mTcb.
   ''' </summary>
   Friend Overrides Function NrcsInflowRate(ByVal T As Double) As Double
      Dim q As Double

      Select Case CutbackMethod()
         Case CutbackMethods.NoCutback
            q = mQ0
         Case Else 'time based, or distance based cutback
            If T <= mTcb Then
               q = mQ0
            Else
               q = Me.Qcb
            End If
      End Select

      Return q
   End Function

   ''' <summary>
   ''' Called after each step to find cutoff and cutback events. It returns the base class times
   ''' plus any newly found time. When cutoff is found the method returns at once, so cutback
   ''' detection waits for the next step.
   ''' </summary>
   Friend Overrides Function TimestepComplete(ByVal timestep As Timestep) As System.Collections.Generic.List(Of Double)
      Dim times As List(Of Double) = MyBase.TimestepComplete(timestep)
      Dim T As Double = timestep.T
      Dim xA As Double = timestep.XA
      Dim xCutoff As Double
      Dim xCutback As Double

      'check for cutoff time
      xCutoff = XAco()
      xCutback = XAcb()

      ' Distance and depth cutoffs start unknown; time-based cutoff keeps its preset mTco.
      If T = 0.0 Then
         Select Case CutoffMethod()
            Case CutoffMethods.DistanceBased, CutoffMethods.DistanceInfDepth, CutoffMethods.DistanceOppTime, CutoffMethods.UpstreamInfDepth
               mTco = Double.MaxValue
               mXAcoReached = False
            Case Else
               'do nothing
         End Select
      ElseIf mTco = Double.MaxValue Then
         Select Case CutoffMethod()
            Case CutoffMethods.TimeBased
               'do nothing

            Case CutoffMethods.DistanceBased    'x = R*L==xAco
               ' Front within the 0.01 ThisClose tolerance of XAco. When mR > 1 the front stops at
               ' mL, so the time is scaled, e.g. R = 1.5 with arrival at 3000 s gives Tco = 4500.
               If Utilities.ThisClose(xCutoff, xA, 0.01) Then
                  If mR <= 1 Then
                     mTco = T
                  Else
                     mTco = mR * T
                  End If
                  mXAcoReached = True
               End If

            Case CutoffMethods.DistanceInfDepth    'X = RDinf*Dreq
               If Utilities.ThisClose(xCutoff, xA, 0.01) Then
                  mXAcoReached = True
               End If

               If mXAcoReached Then
                  Dim cutoffNode As Node = timestep.NodeAtX(xCutoff)
                  Dim xZinf As Double = mRDinf * mDreq

                  ' Cuts off once the cutoff node's Zwp reaches RDinf × mDreq. This can be many
                  ' steps after the front passes.
                  If xZinf <= cutoffNode.Zwp Then
                     mTco = T
                  End If
               End If

            Case CutoffMethods.DistanceOppTime  'x = tau = (Tnr + tcr) / 2' AND, DistanceBased cutback occurs at 'x = Rcb*L'
               If Utilities.ThisClose(xCutoff, xA, 0.01) Then
                  mXAcoReached = True
               End If

               If mXAcoReached Then
                  Dim cutoffNode As Node = timestep.NodeAtX(xCutoff)
                  ' Cuts off once the cutoff node's Tau reaches mTnR.
                  If mTnR <= cutoffNode.Tau Then
                     mTco = T
                  End If
               End If

            Case CutoffMethods.UpstreamInfDepth  'x = RDup*Dreq
               ' Needs no front check; the first node's Zwp is tested against RDup × mDreq on
               ' every step.
               Dim upstreamNode As Node = timestep.FirstNode()
               Dim xZup As Double = mRDup * mDreq

               If xZup <= upstreamNode.Zwp Then
                  mTco = T
               End If
            Case Else
               'do nothing
         End Select

         If mTco < Double.MaxValue Then
            times.Add(mTco)
            Return times
         End If
      End If

      'check for cutback time
      If T = 0.0 Then
         Select Case CutbackMethod()
            Case CutbackMethods.NoCutback
               mTcb = Double.MaxValue

            Case CutbackMethods.TimeBased
               ' Under time-based cutoff mTco is known at the start, so mTcb is fixed immediately,
               ' e.g. 14400 × 0.5 = 7200.
               mTcb = mTco * mRTcb

            Case CutbackMethods.DistanceBased
               mTcb = Double.MaxValue
               mXAcbReached = False

            Case Else
               'do nothing
         End Select
      ElseIf mTcb = Double.MaxValue Then
         Select Case CutbackMethod()
            Case CutbackMethods.NoCutback
               'do nothing

            Case CutbackMethods.TimeBased
               ' Computes cutback only after cutoff is known and RTcb < 1; otherwise mTcb stays
               ' Double.MaxValue and no cutback occurs.
               If mTco <> Double.MaxValue Then
                  If mRTcb < 1.0 Then
                     mTcb = mTco * mRTcb
                  End If
               End If

            Case CutbackMethods.DistanceBased  'x = Rcb*L
               If Utilities.ThisClose(xCutback, xA, 0.01) Then
                  ' Same clamp-and-scale as distance cutoff, e.g. RXcb = 1.2 with arrival at 2500
                  ' s gives Tcb = 3000.
                  If mRXcb <= 1 Then
                     mTcb = T
                  Else
                     mTcb = T * mRXcb
                  End If
                  mXAcbReached = True
               End If

            Case Else
               'do nothing
         End Select

         If mTcb < Double.MaxValue Then
            times.Add(mTcb)
            Return times
         End If
      End If

      'nope, no changes
      Return times
   End Function

   ''' <summary>
   ''' Checks the base class first, then forces a single surge. Each failure prefixes the offending
   ''' field's name onto SrfrErrorMsg and returns False at the first bad value.
   ''' </summary>
   Public Overrides Function ValidateProperties() As Boolean
      If MyBase.ValidateProperties = False Then
         Return False
      End If

      mNumberOfSurges = 1

      If Not SrfrAPI.ValidateQ(mQ0) Then
         SrfrAPI.SrfrErrorMsg = "Q0 - " & SrfrAPI.SrfrErrorMsg
         Return False
      End If

      Dim eCutoffMethod As CutoffMethods = CutoffMethod()
      Dim eCutbackMethod As CutbackMethods = CutbackMethod()

      Select Case eCutoffMethod

         Case CutoffMethods.TimeBased
            If Not SrfrAPI.ValidateTime(mTco) Then
               SrfrAPI.SrfrErrorMsg = "Tco - " & SrfrAPI.SrfrErrorMsg
               Return False
            End If

            Select Case eCutbackMethod
               Case CutbackMethods.NoCutback
                  'do nothing

               Case CutbackMethods.TimeBased
                  If Not SrfrAPI.ValidateRatio(mRTcb) Then
                     SrfrAPI.SrfrErrorMsg = "RTcb - " & SrfrAPI.SrfrErrorMsg
                     Return False
                  End If
                  If Not SrfrAPI.ValidateRatio(mRQcb) Then
                     SrfrAPI.SrfrErrorMsg = "RQcb - " & SrfrAPI.SrfrErrorMsg
                     Return False
                  End If

               Case CutbackMethods.DistanceBased
                  If Not SrfrAPI.ValidateRatio(mRQcb) Then
                     SrfrAPI.SrfrErrorMsg = "RQcb - " & SrfrAPI.SrfrErrorMsg
                     Return False
                  End If
                  If Not SrfrAPI.ValidateRatio(mRXcb) Then
                     SrfrAPI.SrfrErrorMsg = "RXcb - " & SrfrAPI.SrfrErrorMsg
                     Return False
                  End If
            End Select

         Case CutoffMethods.DistanceBased, CutoffMethods.DistanceInfDepth, CutoffMethods.DistanceOppTime, CutoffMethods.UpstreamInfDepth
            ' Upstream-depth cutoff does not read mR, so mR is not checked for it.
            If eCutoffMethod <> CutoffMethods.UpstreamInfDepth Then
               If Not SrfrAPI.ValidateRatio(mR) Then
                  Return False
               End If
            End If

            Select Case eCutbackMethod
               Case CutbackMethods.NoCutback
                  'do nothing

               Case CutbackMethods.TimeBased
                  ' Rejected because time-based cutback needs mTco before the run starts, but here
                  ' mTco is only found during the run.
                  SrfrAPI.SrfrErrorMsg = "Time-Based Cutback not supported by Distance-Based Cutoff"
                  SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidSelection
                  Return False

               Case CutbackMethods.DistanceBased
                  If Not SrfrAPI.ValidateRatio(mRQcb) Then
                     SrfrAPI.SrfrErrorMsg = "RQcb - " & SrfrAPI.SrfrErrorMsg
                     Return False
                  End If
                  If Not SrfrAPI.ValidateRatio(mRXcb) Then
                     SrfrAPI.SrfrErrorMsg = "RXcb - " & SrfrAPI.SrfrErrorMsg
                     Return False
                  End If
            End Select

            If eCutoffMethod = CutoffMethods.DistanceInfDepth Then
               If Not SrfrAPI.ValidateRatio(mRDinf) Then
                  SrfrAPI.SrfrErrorMsg = "RDinf - " & SrfrAPI.SrfrErrorMsg
                  Return False
               End If
            ElseIf eCutoffMethod = CutoffMethods.DistanceOppTime Then
               If Not SrfrAPI.ValidateTime(mTnR) Then
                  SrfrAPI.SrfrErrorMsg = "TnR - " & SrfrAPI.SrfrErrorMsg
                  Return False
               End If
            ElseIf eCutoffMethod = CutoffMethods.UpstreamInfDepth Then
               If Not SrfrAPI.ValidateRatio(mRDup) Then
                  SrfrAPI.SrfrErrorMsg = "RDup - " & SrfrAPI.SrfrErrorMsg
                  Return False
               End If
            End If
      End Select

      Return True
   End Function

#End Region

End Class
