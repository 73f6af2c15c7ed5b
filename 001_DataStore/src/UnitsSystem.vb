''' <summary>
''' Keeps the user's unit preferences as integer parameters under one root node of the shared
''' DataStore, and turns each physical quantity into the unit it should currently be shown in. The
''' private constructor runs once for the shared instance: it creates the root node and seeds
''' default values. Stored settings go through range-checked getters that fall back to defaults, and
''' setters that write or create the node and then raise UpdateUnits with a Reason. Read-only
''' properties pick a unit from the stored UnitSystem or from a stored per-system choice.
''' DisplayUnits routes any unit of a quantity family to those properties, and the nested UnitSet
''' classes wrap the same lookups for particular unit columns.
''' </summary>
Public Class UnitsSystem

#Region " Private Members "
    ' Members for storing Software objects
    Private mDataStore As DataStore = DataStore.Instance()
    ''' <summary>
    ''' Root node that holds every stored setting of this class. It stays Nothing until the
    ''' constructor or LinkToDataStore assigns it, and the property accessors use it without a null
    ''' check.
    ''' </summary>
    Private WithEvents mMyStore As ObjectNode = Nothing

    ''' <summary>
    ''' Key of the root node; the constructor passes it to AddRoot and LinkToDataStore passes it to
    ''' GetRoot, so both must use the same string.
    ''' </summary>
    Public Const MyID As String = "UnitsSystem"
    ''' <summary>
    ''' Parameter names in the store are these string values, not the constant names. A getter whose
    ''' key is not found returns its default, so changing a string makes existing stores fall back
    ''' to defaults.
    ''' </summary>
    Private Const sUnitSystem As String = "UnitSystem"
    Public Const sAltUnitSet As String = "AltUnitSet"

    Public Const sMetricDepthUnits As String = "MetricDepthUnits"
    Public Const sEnglishDepthUnits As String = "EnglishDepthUnits"

    Public Const sMetricShapeUnits As String = "MetricShapeUnits"
    Public Const sEnglishShapeUnits As String = "EnglishShapeUnits"

    Public Const sMetricFlowRateUnits As String = "MetricFlowRateUnits"
    Public Const sEnglishFlowRateUnits As String = "EnglishFlowRateUnits"

    ''' <summary>
    ''' The stored names carry "Field" although the constants do not; only the string value matters
    ''' for lookups.
    ''' </summary>
    Private Const sMetricSlopeUnits As String = "MetricFieldSlopeUnits"
    Private Const sEnglishSlopeUnits As String = "EnglishFieldSlopeUnits"
    Private Const sTimeUnits As String = "TimeUnits"

    ''' <summary>
    ''' Rebinds mMyStore to the root the store currently holds under MyID. It uses GetRoot rather
    ''' than AddRoot, so unlike the constructor it creates no node and seeds no defaults.
    ''' </summary>
    Public Sub LinkToDataStore()
        ' With no store, the previous mMyStore binding is kept.
        If (mDataStore Is Nothing) Then Exit Sub
        mMyStore = mDataStore.GetRoot(MyID)
    End Sub
#End Region

#Region " Public A.R.M.A.Q.Web Interface "
    ''' <summary>
    ''' Sent with UpdateUnits so listeners can tell which group of settings changed; Metric and
    ''' English variants of one quantity share a single Reason.
    ''' </summary>
    Public Enum Reason
        UnitsSystem
        Depth
        FlowRate
        Slope
        Time
        Shape
    End Enum

    ''' <summary>
    ''' The master Metric/English switch that most derived unit properties below branch on.
    ''' </summary>
    Public Property UnitSystem() As UnitsDefinition.UnitSystems
        Get
            ' Unlike the per-quantity getters, this one does not range-check the stored integer
            ' before casting it.
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sUnitSystem)
            If (mNode IsNot Nothing) Then
                Return CType(mNode.Value, UnitsDefinition.UnitSystems)
            Else
                ' Also the answer when the root exists but holds no UnitSystem parameter.
                Return UnitsDefinition.UnitSystems.Metric
            End If
        End Get
        Set(ByVal Value As UnitsDefinition.UnitSystems)
            ' Only underlying values 0 and 1 pass; any other value is silently ignored with no
            ' event.
            If ((-1 < Value) And (Value < 2)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sUnitSystem)
                ' Unlike the other setters, a missing node is not recreated here, so the switch
                ' cannot be set on a store that lacks the parameter.
                If Not mNode Is Nothing Then
                    ' The event fires only on a real change, whereas the per-quantity setters
                    ' below raise it after every in-range assignment.
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sUnitSystem, mNode)
                        RaiseEvent UpdateUnits(Reason.UnitsSystem)
                    End If
                End If
            End If
        End Set
    End Property

#Region " Property Units "
    ''' <summary>
    ''' The derived properties from here on read UnitSystem from the store on every call and return
    ''' a fixed unit per system; they hold no stored choice of their own.
    ''' </summary>
    Public ReadOnly Property LengthUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.Feet
            Else
                Return UnitsDefinition.Units.LengthLow
            End If
        End Get
    End Property

    Public ReadOnly Property ParticleUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.ParticleLow
            Else
                Return UnitsDefinition.Units.ParticleLow
            End If
        End Get
    End Property

    Public ReadOnly Property AreaUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.Acres
            Else
                Return UnitsDefinition.Units.Hectares
            End If
        End Get
    End Property

    Public ReadOnly Property FlowAreaUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.SquareFeet
            Else
                Return UnitsDefinition.Units.AreaLow
            End If
        End Get
    End Property

    Public ReadOnly Property WaterCostAreaUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.DollarsPerAcre
            Else
                Return UnitsDefinition.Units.WaterCostLow
            End If
        End Get
    End Property

    Public ReadOnly Property WaterCostVolumeUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.DollarsPerAcreFoot
            Else
                Return UnitsDefinition.Units.WaterCostVolumeLow
            End If
        End Get
    End Property

    Public ReadOnly Property DragUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.PerFoot
            Else
                Return UnitsDefinition.Units.DragLow
            End If
        End Get
    End Property

    Public ReadOnly Property CapacityUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.InchesPerFoot
            Else
                Return UnitsDefinition.Units.CapacityLow
            End If
        End Get
    End Property

    Public ReadOnly Property MassUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.MassEnglishLow
            Else
                Return UnitsDefinition.Units.Grams
            End If
        End Get
    End Property

    Public ReadOnly Property FlowRateMassUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.FlowMassEnglishLow
            Else
                Return UnitsDefinition.Units.GramsPerSecond
            End If
        End Get
    End Property

    Public ReadOnly Property VelocityUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.InchesPerHour
            Else
                Return UnitsDefinition.Units.MillimetersPerHour
            End If
        End Get
    End Property

    Public ReadOnly Property KostiakovKUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.InchesPerHour_A
            Else
                Return UnitsDefinition.Units.MillimetersPerHour_A
            End If
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the stored per-system choice, so the result depends both on the switch and on
    ''' the Metric or English setting that is active.
    ''' </summary>
    Public ReadOnly Property DepthUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return EnglishDepthUnits
            Else
                Return MetricDepthUnits
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stored choice of depth unit used while the Metric system is active.
    ''' </summary>
    Public Property MetricDepthUnits() As UnitsDefinition.Units
        Get
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sMetricDepthUnits)
            If (mNode IsNot Nothing) Then
                Dim value As Integer = mNode.Value
                ' Accepts any value in the inclusive integer span DepthLow..Inches, so the metric
                ' key may hold any unit in that span, including Inches.
                If ((UnitsDefinition.Units.DepthLow <= value) And (value <= UnitsDefinition.Units.Inches)) Then
                    Return CType(value, UnitsDefinition.Units)
                End If
            End If
            ' Fallback for a missing key or an out-of-range value. The constructor seeds
            ' Centimeters instead, so a fresh store reports Centimeters while a store lacking the
            ' key reports DepthLow.
            Return UnitsDefinition.Units.DepthLow
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            ' Out-of-range values are dropped silently and raise no event.
            If ((UnitsDefinition.Units.DepthLow <= Value) And (Value <= UnitsDefinition.Units.Inches)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sMetricDepthUnits)
                If Not mNode Is Nothing Then
                    ' Writes back only on a change, but the event below is raised either way, so
                    ' assigning the current value still notifies listeners.
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sMetricDepthUnits, mNode)
                    End If
                Else
                    ' A missing key is recreated here, unlike in the UnitSystem setter.
                    mNode = New IntegerParameter(Value)
                    mMyStore.AddProperty(sMetricDepthUnits, mNode, False)
                End If
                RaiseEvent UpdateUnits(Reason.Depth)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same span as the metric key. Both the getter fallback and the constructor seed are Inches,
    ''' so a missing and a fresh setting agree.
    ''' </summary>
    Public Property EnglishDepthUnits() As UnitsDefinition.Units
        Get
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sEnglishDepthUnits)
            If (mNode IsNot Nothing) Then
                Dim value As Integer = mNode.Value
                If ((UnitsDefinition.Units.DepthLow <= value) And (value <= UnitsDefinition.Units.Inches)) Then
                    Return CType(value, UnitsDefinition.Units)
                End If
            End If
            Return UnitsDefinition.Units.Inches
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            If ((UnitsDefinition.Units.DepthLow <= Value) And (Value <= UnitsDefinition.Units.Inches)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sEnglishDepthUnits)
                If Not mNode Is Nothing Then
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sEnglishDepthUnits, mNode)
                    End If
                Else
                    mNode = New IntegerParameter(Value)
                    mMyStore.AddProperty(sEnglishDepthUnits, mNode, False)
                End If
                RaiseEvent UpdateUnits(Reason.Depth)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Mirrors DepthUnits but reads the separate shape settings, so shape and depth can differ
    ''' within one system.
    ''' </summary>
    Public ReadOnly Property ShapeUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return EnglishShapeUnits
            Else
                Return MetricShapeUnits
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the depth span DepthLow..Inches and the same defaults as MetricDepthUnits, but is
    ''' stored under its own key and raises Reason.Shape.
    ''' </summary>
    Public Property MetricShapeUnits() As UnitsDefinition.Units
        Get
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sMetricShapeUnits)
            If (mNode IsNot Nothing) Then
                Dim value As Integer = mNode.Value
                If ((UnitsDefinition.Units.DepthLow <= value) And (value <= UnitsDefinition.Units.Inches)) Then
                    Return CType(value, UnitsDefinition.Units)
                End If
            End If
            Return UnitsDefinition.Units.DepthLow
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            If ((UnitsDefinition.Units.DepthLow <= Value) And (Value <= UnitsDefinition.Units.Inches)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sMetricShapeUnits)
                If Not mNode Is Nothing Then
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sMetricShapeUnits, mNode)
                    End If
                Else
                    mNode = New IntegerParameter(Value)
                    mMyStore.AddProperty(sMetricShapeUnits, mNode, False)
                End If
                RaiseEvent UpdateUnits(Reason.Shape)
            End If
        End Set
    End Property

    ''' <summary>
    ''' English shape setting with Inches as the fallback; its changes are reported as Reason.Shape.
    ''' </summary>
    Public Property EnglishShapeUnits() As UnitsDefinition.Units
        Get
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sEnglishShapeUnits)
            If (mNode IsNot Nothing) Then
                Dim value As Integer = mNode.Value
                If ((UnitsDefinition.Units.DepthLow <= value) And (value <= UnitsDefinition.Units.Inches)) Then
                    Return CType(value, UnitsDefinition.Units)
                End If
            End If
            Return UnitsDefinition.Units.Inches
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            If ((UnitsDefinition.Units.DepthLow <= Value) And (Value <= UnitsDefinition.Units.Inches)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sEnglishShapeUnits)
                If Not mNode Is Nothing Then
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sEnglishShapeUnits, mNode)
                    End If
                Else
                    mNode = New IntegerParameter(Value)
                    mMyStore.AddProperty(sEnglishShapeUnits, mNode, False)
                End If
                RaiseEvent UpdateUnits(Reason.Shape)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The result also drives VolumeUnits and FieldVolumeUnits, so changing a flow-rate setting
    ''' changes the volume units too.
    ''' </summary>
    Public ReadOnly Property FlowRateUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return EnglishFlowRateUnits
            Else
                Return MetricFlowRateUnits
            End If
        End Get
    End Property

    ''' <summary>
    ''' Valid span is FlowRateLow..Lpm. The getter fallback Lps matches the constructor seed, so a
    ''' missing key and a fresh store agree.
    ''' </summary>
    Public Property MetricFlowRateUnits() As UnitsDefinition.Units
        Get
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sMetricFlowRateUnits)
            If (mNode IsNot Nothing) Then
                Dim value As Integer = mNode.Value
                If ((UnitsDefinition.Units.FlowRateLow <= value) And (value <= UnitsDefinition.Units.Lpm)) Then
                    Return CType(value, UnitsDefinition.Units)
                End If
            End If
            Return UnitsDefinition.Units.Lps
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            If ((UnitsDefinition.Units.FlowRateLow <= Value) And (Value <= UnitsDefinition.Units.Lpm)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sMetricFlowRateUnits)
                If Not mNode Is Nothing Then
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sMetricFlowRateUnits, mNode)
                    End If
                Else
                    mNode = New IntegerParameter(Value)
                    mMyStore.AddProperty(sMetricFlowRateUnits, mNode, False)
                End If
                RaiseEvent UpdateUnits(Reason.FlowRate)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Valid span is FlowRateEnglishLow..Gpm, with FlowRateEnglishLow as both the fallback and the
    ''' seed.
    ''' </summary>
    Public Property EnglishFlowRateUnits() As UnitsDefinition.Units
        Get
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sEnglishFlowRateUnits)
            If (mNode IsNot Nothing) Then
                Dim value As Integer = mNode.Value
                If ((UnitsDefinition.Units.FlowRateEnglishLow <= value) And (value <= UnitsDefinition.Units.Gpm)) Then
                    Return CType(value, UnitsDefinition.Units)
                End If
            End If
            Return UnitsDefinition.Units.FlowRateEnglishLow
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            If ((UnitsDefinition.Units.FlowRateEnglishLow <= Value) And (Value <= UnitsDefinition.Units.Gpm)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sEnglishFlowRateUnits)
                If Not mNode Is Nothing Then
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sEnglishFlowRateUnits, mNode)
                    End If
                Else
                    mNode = New IntegerParameter(Value)
                    mMyStore.AddProperty(sEnglishFlowRateUnits, mNode, False)
                End If
                RaiseEvent UpdateUnits(Reason.FlowRate)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Gives the same pair of units as VelocityUnits.
    ''' </summary>
    Public ReadOnly Property InfiltrationRateUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.InchesPerHour
            Else
                Return UnitsDefinition.Units.MillimetersPerHour
            End If
        End Get
    End Property

    ''' <summary>
    ''' Chosen from the active flow-rate unit rather than from the system. For example, English with
    ''' Gpm gives Gallons, English with FlowRateEnglishLow gives CubicFeet, Metric with Lps or Lpm
    ''' gives Liters, and any other in-range flow unit gives VolumeLow.
    ''' </summary>
    Public ReadOnly Property VolumeUnits() As UnitsDefinition.Units
        Get
            Select Case FlowRateUnits
                Case UnitsDefinition.Units.FlowRateEnglishLow
                    Return UnitsDefinition.Units.CubicFeet
                Case UnitsDefinition.Units.Gpm
                    Return UnitsDefinition.Units.Gallons
                Case UnitsDefinition.Units.Lps, UnitsDefinition.Units.Lpm
                    Return UnitsDefinition.Units.Liters
                Case Else
                    Return UnitsDefinition.Units.VolumeLow
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Chosen from the flow-rate unit as well: either English flow unit gives AcreFeet, and every
    ''' other value, including any metric one, gives MegaLiter.
    ''' </summary>
    Public ReadOnly Property FieldVolumeUnits() As UnitsDefinition.Units
        Get
            Select Case FlowRateUnits
                Case UnitsDefinition.Units.FlowRateEnglishLow, UnitsDefinition.Units.Gpm
                    Return UnitsDefinition.Units.AcreFeet
                Case Else
                    Return UnitsDefinition.Units.MegaLiter
            End Select
        End Get
    End Property


    Public ReadOnly Property SlopeUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return EnglishSlopeUnits
            Else
                Return MetricSlopeUnits
            End If
        End Get
    End Property

    ''' <summary>
    ''' Valid span is SlopeLow..MetersPer100Meters. SlopeLow is both the fallback and the
    ''' constructor seed.
    ''' </summary>
    Public Property MetricSlopeUnits() As UnitsDefinition.Units
        Get
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sMetricSlopeUnits)
            If (mNode IsNot Nothing) Then
                Dim value As Integer = mNode.Value
                If ((UnitsDefinition.Units.SlopeLow <= value) And (value <= UnitsDefinition.Units.MetersPer100Meters)) Then
                    Return CType(value, UnitsDefinition.Units)
                End If
            End If
            Return UnitsDefinition.Units.SlopeLow
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            If ((UnitsDefinition.Units.SlopeLow <= Value) And (Value <= UnitsDefinition.Units.MetersPer100Meters)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sMetricSlopeUnits)
                If Not mNode Is Nothing Then
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sMetricSlopeUnits, mNode)
                    End If
                Else
                    mNode = New IntegerParameter(Value)
                    mMyStore.AddProperty(sMetricSlopeUnits, mNode, False)
                End If
                RaiseEvent UpdateUnits(Reason.Slope)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Valid span is SlopeEnglishLow..FeetPer100Feet. Out-of-range stored values read back as
    ''' SlopeEnglishLow.
    ''' </summary>
    Public Property EnglishSlopeUnits() As UnitsDefinition.Units
        Get
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sEnglishSlopeUnits)
            If (mNode IsNot Nothing) Then
                Dim value As Integer = mNode.Value
                If ((UnitsDefinition.Units.SlopeEnglishLow <= value) And (value <= UnitsDefinition.Units.FeetPer100Feet)) Then
                    Return CType(value, UnitsDefinition.Units)
                End If
            End If
            Return UnitsDefinition.Units.SlopeEnglishLow
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            If ((UnitsDefinition.Units.SlopeEnglishLow <= Value) And (Value <= UnitsDefinition.Units.FeetPer100Feet)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sEnglishSlopeUnits)
                If Not mNode Is Nothing Then
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sEnglishSlopeUnits, mNode)
                    End If
                Else
                    mNode = New IntegerParameter(Value)
                    mMyStore.AddProperty(sEnglishSlopeUnits, mNode, False)
                End If
                RaiseEvent UpdateUnits(Reason.Slope)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A single setting shared by both systems; there is no Metric and English pair for time.
    ''' </summary>
    Public Property TimeUnits() As UnitsDefinition.Units
        Get
            Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sTimeUnits)
            If (mNode IsNot Nothing) Then
                Dim x As System.Type = GetType(UnitsDefinition.Units)

                Dim value As Integer = mNode.Value
                ' Stored values outside SystemTimeLow..Hours, like a missing key, read back as
                ' UnitsDefinition.DefaultTimeUnits, which is also the constructor seed.
                If ((UnitsDefinition.Units.SystemTimeLow <= value) And (value <= UnitsDefinition.Units.Hours)) Then
                    Return CType(value, UnitsDefinition.Units)
                Else : Return UnitsDefinition.DefaultTimeUnits
                End If
            End If
            Return UnitsDefinition.DefaultTimeUnits
        End Get
        Set(ByVal Value As UnitsDefinition.Units)
            ' Same write-or-create pattern as the other setters, reporting Reason.Time.
            If ((UnitsDefinition.Units.SystemTimeLow <= Value) And (Value <= UnitsDefinition.Units.Hours)) Then
                Dim mNode As IntegerParameter = mMyStore.GetIntegerParameter(sTimeUnits)
                If Not mNode Is Nothing Then
                    If (mNode.Value <> Value) Then
                        mNode.Value = Value
                        mMyStore.SetParameter(sTimeUnits, mNode)
                    End If
                Else
                    mNode = New IntegerParameter(Value)
                    mMyStore.AddProperty(sTimeUnits, mNode, False)
                End If
                RaiseEvent UpdateUnits(Reason.Time)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fixed regardless of the system; PressureUnits and FractionUnits below work the same way.
    ''' </summary>
    Public ReadOnly Property KinematicViscosityUnits() As UnitsDefinition.Units
        Get
            Return UnitsDefinition.Units.KinematicViscosityLow
        End Get
    End Property

    ''' <summary>
    ''' This and the following paired properties return a fixed unit for each system, with no stored
    ''' preference behind them.
    ''' </summary>
    Public ReadOnly Property MassDensityUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.MassDensityEnglishLow
            Else
                Return UnitsDefinition.Units.MassDensityLow
            End If
        End Get
    End Property

    Public ReadOnly Property MassAreaUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.MassAreaEnglishLow
            Else
                Return UnitsDefinition.Units.MassAreaLow
            End If
        End Get
    End Property

    Public ReadOnly Property MassLengthUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.MassLengthEnglishLow
            Else
                Return UnitsDefinition.Units.GramsPerMeter
            End If
        End Get
    End Property

    Public ReadOnly Property PressureUnits() As UnitsDefinition.Units
        Get
            Return UnitsDefinition.Units.PressureLow
        End Get
    End Property

    Public ReadOnly Property TonsUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.TonsEnglishLow
            Else
                Return UnitsDefinition.Units.TonsLow
            End If
        End Get
    End Property

    Public ReadOnly Property TonsAreaUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.TonsAreaEnglishLow
            Else
                Return UnitsDefinition.Units.TonsAreaLow
            End If
        End Get
    End Property

    Public ReadOnly Property ConcentrationUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.ConcentrationEnglishLow
            Else
                Return UnitsDefinition.Units.ConcentrationLow
            End If
        End Get
    End Property

    Public ReadOnly Property TemperatureUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.TemperatureEnglishLow
            Else
                Return UnitsDefinition.Units.TemperatureLow
            End If
        End Get
    End Property

    Public ReadOnly Property SlownessUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.SlownessLow
            Else
                Return UnitsDefinition.Units.SlownessLow
            End If
        End Get
    End Property

    Public ReadOnly Property ConcentrationLengthUnits() As UnitsDefinition.Units
        Get
            If (UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.ConcentrationLengthEnglishLow
            Else
                Return UnitsDefinition.Units.ConcentrationLengthLow
            End If
        End Get
    End Property

    Public ReadOnly Property FractionUnits() As UnitsDefinition.Units
        Get
            Return UnitsDefinition.Units.FractionLow
        End Get
    End Property

#End Region

#Region " DisplayUnits() "
    ''' <summary>
    ''' Maps any member of a quantity family, whether its base unit or a specific unit, to the unit
    ''' that family should be shown in now. For example, with English active and EnglishDepthUnits
    ''' stored as Inches, passing Centimeters returns Inches. Text and PercentLow pass through
    ''' unchanged, and any unit not listed returns None.
    ''' </summary>
    Public Function DisplayUnits(ByVal _siUnits As UnitsDefinition.Units) As UnitsDefinition.Units
        Dim mUnits As UnitsDefinition.Units = UnitsDefinition.Units.None
        Select Case _siUnits
            Case UnitsDefinition.Units.Text
                mUnits = UnitsDefinition.Units.Text
            Case UnitsDefinition.Units.PercentLow
                mUnits = UnitsDefinition.Units.PercentLow
            Case UnitsDefinition.Units.LengthLow, UnitsDefinition.Units.Feet
                mUnits = Me.LengthUnits
            ' Depth-family units always resolve through DepthUnits; the separate shape settings
            ' are reached only via ShapeUnitSet.
            Case UnitsDefinition.Units.DepthLow, UnitsDefinition.Units.Centimeters, UnitsDefinition.Units.Inches
                mUnits = Me.DepthUnits
            Case UnitsDefinition.Units.ParticleLow
                mUnits = Me.ParticleUnits
            Case UnitsDefinition.Units.SideSlopeLow
                mUnits = UnitsDefinition.Units.SideSlopeLow
            ' All four slope units route to SlopeUnits, so a metric slope unit is shown in the
            ' English unit while English is active, and the reverse.
            Case UnitsDefinition.Units.SlopeLow, UnitsDefinition.Units.SlopeEnglishLow, UnitsDefinition.Units.MetersPer100Meters, UnitsDefinition.Units.FeetPer100Feet
                mUnits = Me.SlopeUnits
            ' All three time members resolve to the single shared TimeUnits setting.
            Case UnitsDefinition.Units.TimeLow, UnitsDefinition.Units.Hours, UnitsDefinition.Units.SystemTimeLow
                mUnits = Me.TimeUnits
            Case UnitsDefinition.Units.VelocityLow, UnitsDefinition.Units.FeetPerHour, UnitsDefinition.Units.MillimetersPerMinute, UnitsDefinition.Units.MillimetersPerHour, UnitsDefinition.Units.CentimetersPerHour, UnitsDefinition.Units.InchesPerHour, UnitsDefinition.Units.VelocityEnglishLow, UnitsDefinition.Units.MetersPerHour
                mUnits = Me.VelocityUnits
            Case UnitsDefinition.Units.WaterCostLow, UnitsDefinition.Units.DollarsPerAcre
                mUnits = Me.WaterCostAreaUnits
            Case UnitsDefinition.Units.WaterCostVolumeLow, UnitsDefinition.Units.DollarsPerAcreFoot
                mUnits = Me.WaterCostVolumeUnits
            Case UnitsDefinition.Units.FlowRateLow, UnitsDefinition.Units.Lps, UnitsDefinition.Units.Lpm, UnitsDefinition.Units.FlowRateEnglishLow, UnitsDefinition.Units.Gpm
                mUnits = Me.FlowRateUnits
            Case UnitsDefinition.Units.DragLow, UnitsDefinition.Units.PerFoot
                mUnits = Me.DragUnits
            Case UnitsDefinition.Units.AreaLow, UnitsDefinition.Units.SquareKilometers, UnitsDefinition.Units.SquareFeet, UnitsDefinition.Units.SquareMiles, UnitsDefinition.Units.Hectares, UnitsDefinition.Units.Acres
                ' The area family is split. AreaLow and SquareFeet go to FlowAreaUnits (SquareFeet
                ' or AreaLow), and the rest go to AreaUnits; for example, SquareKilometers with
                ' Metric active gives Hectares.
                If ((UnitsDefinition.Units.AreaLow = _siUnits) Or (UnitsDefinition.Units.SquareFeet = _siUnits)) Then
                    mUnits = Me.FlowAreaUnits
                Else
                    mUnits = Me.AreaUnits
                End If
            Case UnitsDefinition.Units.VolumeLow, UnitsDefinition.Units.Liters, UnitsDefinition.Units.MegaLiter, UnitsDefinition.Units.CubicFeet, UnitsDefinition.Units.Gallons, UnitsDefinition.Units.AcreFeet
                ' Every volume unit, including AcreFeet and MegaLiter, resolves through
                ' VolumeUnits, which follows the flow-rate choice. So AcreFeet with Lps active
                ' gives Liters, not a field-volume unit.
                mUnits = Me.VolumeUnits
            Case UnitsDefinition.Units.CapacityLow, UnitsDefinition.Units.InchesPerFoot
                mUnits = Me.CapacityUnits
            Case UnitsDefinition.Units.MassLow, UnitsDefinition.Units.Grams, UnitsDefinition.Units.MassEnglishLow, UnitsDefinition.Units.Ounces
                mUnits = Me.MassUnits
            Case UnitsDefinition.Units.FlowRateMassLow, UnitsDefinition.Units.KilogramsPerHour, UnitsDefinition.Units.GramsPerSecond, UnitsDefinition.Units.FlowMassEnglishLow, UnitsDefinition.Units.PoundsPerHour
                mUnits = Me.FlowRateMassUnits
            Case UnitsDefinition.Units.KinematicViscosityLow
                mUnits = Me.KinematicViscosityUnits
            Case UnitsDefinition.Units.MassLengthLow, UnitsDefinition.Units.GramsPerMeter, UnitsDefinition.Units.MassLengthEnglishLow
                mUnits = Me.MassLengthUnits
            Case UnitsDefinition.Units.MassAreaLow, UnitsDefinition.Units.MassAreaEnglishLow
                mUnits = Me.MassAreaUnits
            Case UnitsDefinition.Units.MassDensityLow, UnitsDefinition.Units.MassDensityEnglishLow
                mUnits = Me.MassDensityUnits
            Case UnitsDefinition.Units.PressureLow
                mUnits = Me.PressureUnits
            Case UnitsDefinition.Units.TonsLow, UnitsDefinition.Units.TonsEnglishLow
                mUnits = Me.TonsUnits
            Case UnitsDefinition.Units.TonsAreaLow, UnitsDefinition.Units.TonsAreaEnglishLow
                mUnits = Me.TonsAreaUnits
            Case UnitsDefinition.Units.ConcentrationLow, UnitsDefinition.Units.MillilitersPerLiter, UnitsDefinition.Units.ConcentrationEnglishLow
                mUnits = Me.ConcentrationUnits
            Case UnitsDefinition.Units.TemperatureLow, UnitsDefinition.Units.TemperatureEnglishLow
                mUnits = Me.TemperatureUnits
            Case UnitsDefinition.Units.SlownessLow
                mUnits = Me.SlownessUnits
            Case UnitsDefinition.Units.MillimetersPerHour_A, UnitsDefinition.Units.InchesPerHour_A, UnitsDefinition.Units.KostiakovLow
                ' Both variants and the base Kostiakov unit resolve to KostiakovKUnits, which
                ' switches on the system.
                mUnits = Me.KostiakovKUnits
            Case UnitsDefinition.Units.ConcentrationLengthLow, UnitsDefinition.Units.ConcentrationLengthEnglishLow
                mUnits = Me.ConcentrationLengthUnits
            Case UnitsDefinition.Units.FractionLow
                mUnits = Me.FractionUnits
            Case Else
                mUnits = UnitsDefinition.Units.None
        End Select
        Return mUnits
    End Function

    ''' <summary>
    ''' Base for column unit sets: each subclass says which unit to show, and UnitsText stays
    ''' Nothing unless a subclass constructor fills it. mUnitsSystem is taken from the shared
    ''' instance when the set is created.
    ''' </summary>
    MustInherit Class UnitSet
        Protected mUnitsSystem As UnitsSystem = UnitsSystem.Instance()

        Public UnitsText() As String = Nothing
        Public MustOverride Function DisplayUnits() As UnitsDefinition.Units
        Public Overridable Function SiHeading(ByVal UnitHeading As String) As String
            ' By default the SI heading comes from UnitsDefinition.SiHeading.
            SiHeading = UnitsDefinition.SiHeading(UnitHeading)
        End Function
    End Class

    ''' <summary>
    ''' Follows the stored depth choice for the active system through DepthUnits.
    ''' </summary>
    Class DepthUnitSet
        Inherits UnitSet

        Sub New()
            Me.UnitsText = New String() {"m", "cm", "mm", "ft", "in"}
        End Sub

        Public Overrides Function DisplayUnits() As UnitsDefinition.Units
            DisplayUnits = Me.mUnitsSystem.DepthUnits
        End Function

        ''' <summary>
        ''' Replaces everything from the last "(" onward with "(mm)", so "Depth (in)" becomes "Depth
        ''' (mm)". If there is no "(" (index -1), or the heading begins with it (index 0, as in
        ''' "(in)"), the heading is returned unchanged.
        ''' </summary>
        Public Overrides Function SiHeading(ByVal UnitHeading As String) As String
            Dim i As Integer
            SiHeading = UnitHeading
            i = UnitHeading.LastIndexOf("(")
            If (0 < i) Then
                SiHeading = UnitHeading.Substring(0, i) + "(mm)"
            End If
        End Function
    End Class

    ''' <summary>
    ''' Same as DepthUnitSet, but it follows the separate shape settings through ShapeUnits.
    ''' </summary>
    Class ShapeUnitSet
        Inherits UnitSet

        Sub New()
            Me.UnitsText = New String() {"m", "cm", "mm", "ft", "in"}
        End Sub

        Public Overrides Function DisplayUnits() As UnitsDefinition.Units
            DisplayUnits = Me.mUnitsSystem.ShapeUnits
        End Function

        ''' <summary>
        ''' Same heading rewrite as DepthUnitSet: the text from the last "(" is replaced by "(mm)"
        ''' only when that "(" is past index 0.
        ''' </summary>
        Public Overrides Function SiHeading(ByVal UnitHeading As String) As String
            Dim i As Integer
            SiHeading = UnitHeading
            i = UnitHeading.LastIndexOf("(")
            If (0 < i) Then
                SiHeading = UnitHeading.Substring(0, i) + "(mm)"
            End If
        End Function
    End Class

    ''' <summary>
    ''' Picks a fixed pair of units from the system switch alone, ignoring stored per-quantity
    ''' choices; UnitsText stays Nothing.
    ''' </summary>
    Class MetersFeetPerHourUnitSet
        Inherits UnitSet

        Public Overrides Function DisplayUnits() As UnitsDefinition.Units
            If (Me.mUnitsSystem.UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.FeetPerHour
            Else
                Return UnitsDefinition.Units.MetersPerHour
            End If
        End Function
    End Class

    ''' <summary>
    ''' Fixed pair InchesPerHour or CentimetersPerHour, chosen from the system switch only;
    ''' UnitsText stays Nothing.
    ''' </summary>
    Class CentimetersInchesPerHourUnitSet
        Inherits UnitSet

        Public Overrides Function DisplayUnits() As UnitsDefinition.Units
            If (Me.mUnitsSystem.UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.InchesPerHour
            Else
                Return UnitsDefinition.Units.CentimetersPerHour
            End If
        End Function
    End Class

    ''' <summary>
    ''' Fixed pair Inches or Centimeters that does not follow the stored depth settings, though it
    ''' carries the same text list as DepthUnitSet.
    ''' </summary>
    Class CentimetersInchesUnitSet
        Inherits UnitSet

        Sub New()
            Me.UnitsText = New String() {"m", "cm", "mm", "ft", "in"}
        End Sub

        Public Overrides Function DisplayUnits() As UnitsDefinition.Units
            If (Me.mUnitsSystem.UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.Inches
            Else
                Return UnitsDefinition.Units.Centimeters
            End If
        End Function
    End Class

    ''' <summary>
    ''' Like CentimetersInchesUnitSet, but the metric side returns DepthLow.
    ''' </summary>
    Class MillimetersInchesUnitSet
        Inherits UnitSet

        Sub New()
            Me.UnitsText = New String() {"m", "cm", "mm", "ft", "in"}
        End Sub

        ''' <summary>
        ''' Only the system switch is read here; the stored MetricDepthUnits and EnglishDepthUnits
        ''' settings have no effect on this set.
        ''' </summary>
        Public Overrides Function DisplayUnits() As UnitsDefinition.Units
            If (Me.mUnitsSystem.UnitSystem = UnitsDefinition.UnitSystems.English) Then
                Return UnitsDefinition.Units.Inches
            Else
                Return UnitsDefinition.Units.DepthLow
            End If
        End Function
    End Class
#End Region

    ''' <summary>
    ''' Private, so the only instance is the shared one created below.
    ''' </summary>
    Private Sub New()
        If mDataStore Is Nothing Then
            Exit Sub
        End If
        ' Creates the root node under MyID. If the store or the new root is Nothing, the instance
        ' is left with mMyStore unset.
        mMyStore = mDataStore.AddRoot(MyID)
        If (mMyStore Is Nothing) Then Exit Sub
        Dim i As Integer = 0
        Dim mNode As Parameter = Nothing
        Dim mCount As Integer = 0
        i = 0
        ' Ten defaults are seeded in turn: Metric as the system, Centimeters and Inches for both
        ' depth and shape, Lps and FlowRateEnglishLow for flow rate, SlopeLow and SlopeEnglishLow
        ' for slope, and UnitsDefinition.DefaultTimeUnits for time.
        mNode = New IntegerParameter(UnitsDefinition.UnitSystems.Metric)
        mCount += CInt(mMyStore.AddProperty(sUnitSystem, mNode, False))
        i += 1

        ' The metric seeds for depth and shape are Centimeters, while the matching getters fall
        ' back to DepthLow when the key is missing.
        mNode = New IntegerParameter(UnitsDefinition.Units.Centimeters)
        mCount += CInt(mMyStore.AddProperty(sMetricDepthUnits, mNode, False))
        i += 1
        mNode = New IntegerParameter(UnitsDefinition.Units.Inches)
        mCount += CInt(mMyStore.AddProperty(sEnglishDepthUnits, mNode, False))
        i += 1

        mNode = New IntegerParameter(UnitsDefinition.Units.Centimeters)
        mCount += CInt(mMyStore.AddProperty(sMetricShapeUnits, mNode, False))
        i += 1
        mNode = New IntegerParameter(UnitsDefinition.Units.Inches)
        mCount += CInt(mMyStore.AddProperty(sEnglishShapeUnits, mNode, False))
        i += 1

        ' Each flow seed is the fallback of its own getter, so a fresh store and a missing key
        ' give the same flow units.
        mNode = New IntegerParameter(UnitsDefinition.Units.Lps)
        mCount += CInt(mMyStore.AddProperty(sMetricFlowRateUnits, mNode, False))
        i += 1
        mNode = New IntegerParameter(UnitsDefinition.Units.FlowRateEnglishLow)
        mCount += CInt(mMyStore.AddProperty(sEnglishFlowRateUnits, mNode, False))
        i += 1

        ' Both slope seeds equal their getter fallbacks, so a reset store and a missing key report
        ' the same slope units.
        mNode = New IntegerParameter(UnitsDefinition.Units.SlopeLow)
        mCount += CInt(mMyStore.AddProperty(sMetricSlopeUnits, mNode, False))
        i += 1
        mNode = New IntegerParameter(UnitsDefinition.Units.SlopeEnglishLow)
        mCount += CInt(mMyStore.AddProperty(sEnglishSlopeUnits, mNode, False))
        i += 1

        ' Time has one seed for both systems, matching the single TimeUnits setting.
        mNode = New IntegerParameter(UnitsDefinition.DefaultTimeUnits)
        mCount += CInt(mMyStore.AddProperty(sTimeUnits, mNode, False))
        i += 1
    End Sub

    ''' <summary>
    ''' Initialised once with the class, which runs the private constructor against whatever
    ''' DataStore.Instance() returns at that moment.
    ''' </summary>
    Private Shared mInstance As UnitsSystem = New UnitsSystem
    ''' <summary>
    ''' Every caller, including each UnitSet, gets the same object and therefore the same stored
    ''' settings and the same UpdateUnits event.
    ''' </summary>
    Public Shared Function Instance() As UnitsSystem
        Return UnitsSystem.mInstance
    End Function

#Region " Events "
    ''' <summary>
    ''' Raised by the setters with the Reason of the group that was assigned. UnitSystem raises it
    ''' only on an actual change, while the per-quantity setters raise it after any in-range
    ''' assignment.
    ''' </summary>
    Public Event UpdateUnits(ByVal _property As Reason)
#End Region

#End Region

End Class
