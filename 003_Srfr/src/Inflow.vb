''' <summary>
''' Inflow base class
''' </summary>
<Serializable()> _
Public MustInherit Class Inflow
#Region " Member Variables and Constants "

    Public Sub New()
    End Sub

    Public Const sInflow As String = "Inflow"
    ''' <summary>
    ''' With the defaults, DTdd = 1200 / 20 = 60 s.
    ''' </summary>
    Public Const DefaultTdd As Double = 1200
    Public Const DefaultNYUBC As Integer = 20
    Public Const sQ0 As String = "Q0 (m³/s)"
    ''' <summary>
    ''' Flow depth at the first node at the end of inflow. Used for the calculation of dYdTdd
    ''' </summary>
    ''' <remarks></remarks>
    Private mY0tco As Double
    Protected mL As Double = 0
    Protected mNumberOfSurges As Integer = 1
    Protected mQ0 As Double = 0.1
    Protected mQcb As Double = 0.05 ' m3/s
    ''' <summary>
    ''' Double.MaxValue means not set. NominalAverageInflowRate tests for it and then falls back to
    ''' Q0.
    ''' </summary>
    Protected mTco As Double = Double.MaxValue
    Protected mTcb As Double = Double.MaxValue ' used to control inflow
    Protected mTdd As Double = DefaultTdd
    Protected mNYUBC As Integer = DefaultNYUBC 'number of timesteps per Tdd
    Protected mDreq As Double = 0.1
    Protected mUnitWaterCost As Double = 44
    Protected mUnitLaborCost As Double = 7
    ''' <summary>
    ''' Inflow Additional Timesteps
    ''' </summary>
    Protected mAdditionalTimesteps As Integer = 0
    ''' <summary>
    ''' NaN marks the cache as not yet computed. Once NominalAverageInflowRate fills it, later calls
    ''' return the stored value even if Q0 or Tco change.
    ''' </summary>
    Protected mNominalAverageInflowRate As Double = Double.NaN

#End Region

#Region " Properties "

    Public Property L() As Double
        Get
            Return mL
        End Get
        Set(ByVal length As Double)
            mL = length
        End Set
    End Property
    Public ReadOnly Property NumberOfSurges() As Integer
        Get
            Return mNumberOfSurges
        End Get
    End Property
    Public Overridable Property Q0() As Double
        Get
            Return mQ0
        End Get
        Set(ByVal value As Double)
            mQ0 = value
        End Set
    End Property
    Public Overridable Property Qcb() As Double
        Get
            Return mQcb
        End Get
        Set(ByVal value As Double)
            mQcb = value
        End Set
    End Property
    Public Overridable Property Tco() As Double
        Get
            Return mTco
        End Get
        Set(ByVal value As Double)
            mTco = value
        End Set
    End Property
    Public Overridable Property Tcb() As Double
        Get
            Return mTcb
        End Get
        Set(ByVal value As Double)
            mTcb = value
        End Set
    End Property
    Public Property Tdd() As Double
        Get
            Return mTdd
        End Get
        Set(ByVal value As Double)
            mTdd = value
        End Set
    End Property
    Friend Property NYUBC() As Integer
        Get
            Return mNYUBC
        End Get
        Set(ByVal numTimesteps As Integer)
            mNYUBC = numTimesteps
        End Set
    End Property
    ''' <summary>
    ''' Time step length (s)
    ''' </summary>
    ''' <returns>Time step length (s)</returns>
    ''' <remarks></remarks>
    Public Function DTdd() As Double
        ' This is plain Double division: NYUBC = 0 yields infinity rather than an exception.
        ' Example: 1200 / 20 = 60 s.
        Dim timestepLength As Double = Tdd / NYUBC
        Return timestepLength
    End Function
    ''' <summary>
    ''' Initial rate of change of flow depth (m/s) at Tco
    ''' </summary>
    ''' <returns>dY0/dT0 = mY0tco / tdd</returns>
    Public Function dYdTdd() As Double
        ' mY0tco stays 0 until TimestepComplete sees inflow end, so this returns 0 before then.
        ' Example: 0.06 m / 1200 s = 5e-5 m/s.
        Dim dydt As Double = mY0tco / Tdd
        Return dydt
    End Function
    ''' <summary>
    ''' Required Depth of Infiltration (m)
    ''' </summary>
    Public Property Dreq() As Double
        Get
            Return mDreq
        End Get
        Set(ByVal q As Double)
            mDreq = q
        End Set
    End Property
    ''' <summary>
    ''' UnitWaterCost
    ''' </summary>
    Public Property UnitWaterCost() As Double
        Get
            Return mUnitWaterCost
        End Get
        Set(ByVal value As Double)
            mUnitWaterCost = value
        End Set
    End Property
    ''' <summary>
    ''' UnitLaborCost
    ''' </summary>
    Public Property UnitLaborCost() As Double
        Get
            Return mUnitLaborCost
        End Get
        Set(ByVal value As Double)
            mUnitLaborCost = value
        End Set
    End Property
    Friend ReadOnly Property AdditionalTimesteps() As Integer
        Get
            Return mAdditionalTimesteps
        End Get
    End Property
#End Region

#Region " Inflow Methods "

    ''' <summary>
    ''' Particular inflow class must implement a SimulationInflowTable
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function SimulationInflowTable() As VaryByTime

    ''' <summary>
    ''' Inflow rate at time T
    ''' </summary>
    ''' <param name="T"></param>
    ''' <returns></returns>
    ''' <remarks>Particular inflow class must implement a inflow rate method</remarks>
    Public MustOverride Function InflowRate(ByVal T As Double) As Double
    ''' <summary>
    ''' Cumulative inflow volume at time T
    ''' </summary>
    ''' <param name="T"></param>
    ''' <returns></returns>
    ''' <remarks>Particular inflow class must implement an applied volume method</remarks>
    Public MustOverride Function AppliedVolume(ByVal T As Double) As Double

    ''' <summary>
    ''' Average inflow rate (m^3 / s)
    ''' </summary>
    ''' <param name="T">Time (s)</param>
    ''' <returns>Applied volume divided by time</returns>
    Public Function AverageInflowRate(ByVal T As Double) As Double
        Dim rate As Double = Double.NaN
        Try
            ' A time of zero or less returns 0 instead of dividing by zero or by a negative time.
            ' Example: 120 m³ at T = 1200 s gives 0.1 m³/s.
            If 0 < T Then
                Dim volume As Double = AppliedVolume(T)
                rate = volume / T
            Else
                rate = 0
            End If
        Catch ex As Exception
            Throw New Exception("Inflow:AverageInflowRate() ", ex)
        End Try
        Return rate
    End Function
    ''' <summary>
    ''' Which surge number is being applied?
    ''' Default returns 1.
    ''' </summary>
    ''' <param name="T"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function SurgeNumber(ByVal T As Double) As Integer
        Dim number As Integer = 1
        Return number
    End Function
    Public Overridable Function TimeOfFirstInflow() As Double
        Dim tau As Double = 0
        Return tau
    End Function
    ''' <summary>
    ''' The base list is always empty, so NearInflowDist returns False unless a subclass overrides
    ''' this.
    ''' </summary>
    Friend Overridable Function InflowDists(ByVal CellWidth As Double) As ObjectModel.ReadOnlyCollection(Of Double)
        Dim distList As New List(Of Double)
        Dim readonlyList As Global.System.Collections.ObjectModel.ReadOnlyCollection(Of Double) = distList.AsReadOnly
        Return readonlyList
    End Function
    Friend Function NearInflowDist(ByVal dist As Double, ByVal range As Double, ByVal CellWidth As Double) As Boolean
        Dim isNear As Boolean = False
        Dim distList As ObjectModel.ReadOnlyCollection(Of Double) = InflowDists(CellWidth)
        If distList IsNot Nothing Then
            For Each inflowDist As Double In distList
                ' The bounds are strict: a distance exactly range away does not count as near, and
                ' range = 0 never matches.
                If inflowDist - range < dist And dist < inflowDist + range Then
                    isNear = True
                    Exit For
                End If
            Next
        End If
        Return isNear
    End Function

    Friend Overridable Function DistName(ByVal dist As Double) As String
        ' Returns a dist Name (Dtco, Dfro, etc.) if the dist is a specific dist
        Dim name As String = String.Empty
        Return name
    End Function
    Friend Overridable Function InflowTimes(ByVal width As Double) As ObjectModel.ReadOnlyCollection(Of Double)
        Dim inflowTimeList As New List(Of Double)
        Dim readOnlyList As ObjectModel.ReadOnlyCollection(Of Double) = inflowTimeList.AsReadOnly
        Return readOnlyList
    End Function
    Friend Function NearInflowTime(ByVal time As Double, ByVal range As Double, ByVal width As Double) As Boolean
        Dim isNear As Boolean = False
        Dim inflowTimeList As ObjectModel.ReadOnlyCollection(Of Double) = InflowTimes(width)
        If inflowTimeList IsNot Nothing Then
            For Each inflowTime As Double In inflowTimeList
                ' The bounds are strict here too: a time exactly range away does not count as
                ' near, and range = 0 never matches.
                If inflowTime - range < time And time < inflowTime + range Then
                    isNear = True
                    Exit For
                End If
            Next
        End If
        Return isNear
    End Function

    ''' <summary>
    ''' Returns a Time Name (Tco, Tcb, etc.) if the time is a specific time
    ''' </summary>
    ''' <param name="time"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overridable Function TimeName(ByVal time As Double) As String
        Dim name As String = String.Empty
        ' This is exact floating-point equality. Tco is tested first, so when Tco equals Tcb (both
        ' unset at Double.MaxValue, for example) the name is "Tco".
        If time = mTco Then
            name = "Tco"
        ElseIf time = mTcb Then
            name = "Tcb"
        End If
        Return name
    End Function

    ''' <summary>
    ''' NominalAverageInflowRate
    ''' </summary>
    ''' <returns>Applied volume at Tco divided by Tco, or Q0 if Tco is not set</returns>
    Friend Overridable Function NominalAverageInflowRate() As Double
        Try
            If Double.IsNaN(mNominalAverageInflowRate) Then
                ' There are three outcomes: an unset Tco gives Q0, Tco <= 0 gives 0, and otherwise
                ' the result is AppliedVolume(Tco) / Tco. Example: 120 m³ / 1200 s = 0.1 m³/s.
                If mTco < Double.MaxValue Then
                    If mTco <= 0 Then
                        mNominalAverageInflowRate = 0
                    Else
                        Dim volume As Double = AppliedVolume(mTco)
                        mNominalAverageInflowRate = volume / mTco
                    End If
                Else
                    mNominalAverageInflowRate = mQ0
                End If
            End If
        Catch ex As Exception
            Throw New Exception("Inflow:NominalAverageInflowRate() ", ex)
        End Try
        Return mNominalAverageInflowRate
    End Function

    ''' <summary>
    ''' NrcsInflowRate
    ''' </summary>
    ''' <param name="T">Time</param>
    ''' <remarks>Used by NRCS based Modified Kostiakov</remarks>
    Friend Overridable Function NrcsInflowRate(ByVal T As Double) As Double
        Dim qn As Double = NominalAverageInflowRate()
        Return qn
    End Function

    ''' <summary>
    ''' Tooltip for inflow hydro
    ''' </summary>
    ''' <param name="time"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overridable Function TimeTooltip(ByVal time As Double, ByVal width As Double) As String
        Dim tooltip As String = String.Empty
        Try
            Dim tipQ As Double
            Dim inflowTimeList As ObjectModel.ReadOnlyCollection(Of Double) = InflowTimes(width)
            ' Sampling one second later gives the rate in effect after a change at this instant,
            ' not the rate just before it.
            tipQ = InflowRate(time + 1) ' some inflows change and then change back at the same time
            If inflowTimeList.Contains(time) Then
                Dim index As Integer = inflowTimeList.IndexOf(time)
                ' The first listed time has no earlier time to compare against, so it gets the
                ' plain "Inflow is" text.
                If 0 < index Then
                    Dim priorInflowTime As Double = inflowTimeList.Item(index - 1)
                    Dim priorQ As Double = InflowRate(priorInflowTime + 1)
                    tooltip = "Inflow changing from " & Utilities.FlowString(priorQ, 0) & " to " & Utilities.FlowString(tipQ, 0)
                Else
                    tooltip = "Inflow is " & Utilities.FlowString(tipQ, 0)
                End If
            Else
                tooltip = "Inflow is " & Utilities.FlowString(tipQ, 0)
            End If
        Catch ex As Exception
        End Try
        Return tooltip
    End Function
    ''' <summary>
    ''' Tooltip for distance inflow
    ''' </summary>
    ''' <param name="dist"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overridable Function DistTooltip(ByVal dist As Double) As String
        Dim tooltip As String = String.Empty
        Return tooltip
    End Function
    ''' <summary>
    ''' Records the flow depth at the first node when inflow ends
    ''' </summary>
    ''' <param name="timestep"></param>
    Friend Overridable Function TimestepComplete(ByVal timestep As Timestep) As List(Of Double)
        Dim timestepList As New List(Of Double)
        ' This fires only on the first step after inflow stops, when the earlier step was in the
        ' Inflow state and this one is not. The depth recorded is node 0 of the last inflow step.
        If timestep.EarlierTimestep IsNot Nothing AndAlso timestep.EarlierTimestep.LBFLG = SolutionModel.LBFLGS.Inflow AndAlso timestep.LBFLG <> SolutionModel.LBFLGS.Inflow Then
            mY0tco = timestep.EarlierTimestep.Nodes(0).Y
        End If
        ' The returned list is always empty here.
        Return timestepList
    End Function
#End Region

#Region " Inflow Input Validation "

    ''' <summary>
    ''' Checks run in order and return at the first failure, so only the first invalid value is
    ''' reported.
    ''' </summary>
    Public Overridable Function ValidateProperties() As Boolean
        If Not SrfrAPI.ValidateL(L) Then Return False
        If Not SrfrAPI.ValidateTco(Tco) Then Return False
        If Not SrfrAPI.ValidateTcb(Tcb) Then Return False
        If Not SrfrAPI.ValidateTdd(Tdd) Then Return False
        If Not SrfrAPI.ValidateDreq(Dreq) Then Return False
        If Not SrfrAPI.ValidateLaborCost(UnitLaborCost) Then Return False
        If Not SrfrAPI.ValidateWaterCost(UnitWaterCost) Then Return False
        Return True
    End Function
#End Region

End Class
