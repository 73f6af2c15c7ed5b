' Holds the program's shared numbers and metadata in one module: physical constants, conversion
' factors, input bounds and defaults (all in SI base units: meters, seconds, cubic meters per
' second), tables that describe node properties by symbol, display name and SI units, and
' metric-to-English conversion factors. The soil bound functions scan
' Infiltration.SoilPropertiesTable anew on every call, so their results follow whatever that table
' holds at the time. The lookup helpers search only AdvancedPropertyDetails, linearly by symbol or
' name, and return the first match.
Imports System.Math

''' <summary>
''' Every quantity here is in SI base units, so other code writes a value as a multiple of a
''' constant, e.g. 5 * OneMinute = 300 seconds or 2 * Liter = 0.002 cubic meters.
''' </summary>
Public Module Globals
    ' Length
    Public Const TwoMeters As Double = 2.0
    Public Const OneMeter As Double = 1.0
    Public Const HalfMeter As Double = 0.5
    Public Const OneDecimeter As Double = 0.1
    Public Const OneCentimeter As Double = 0.01
    Public Const OneMillimeter As Double = 0.001
    Public Const TwoMillimeters As Double = 0.002
    Public Const HalfMillimeter As Double = 0.0005
    Public Const TenthMillimeter As Double = 0.0001
    Public Const HundrethMillimeter As Double = 0.00001
    Public Const OneMicron As Double = 0.000001
    Public Const TenthMicron As Double = 0.0000001

    Public Const MetersPerMillimeter As Double = 0.001
    ''' <summary>
    ''' Derived as a reciprocal (1 / 0.001 = 1000) so that the two length factors stay consistent
    ''' with each other.
    ''' </summary>
    Public Const MillimetersPerMeter As Double = 1.0 / MetersPerMillimeter
    Public Const CentimetersPerMeter As Double = 100.0

    ' Area
    Public Const HectaresPerSquareKilometer As Double = 100.0
    Public Const SquareMetersPerSquareKilometer As Double = 1000000.0
    Public Const SquareMetersPerHectare As Double = 10000.0

    ''' <summary>
    ''' Areas are in square meters, e.g. SquareCentimeter = 0.01 m × 0.01 m = 0.0001 m².
    ''' </summary>
    Public Const SquareCentimeter As Double = 0.0001
    Public Const SquareMillimeter As Double = 0.000001

    ' Depth
    Public Const Depth1mm = 0.001
    ''' <summary>
    ''' With no As clause, each of these constants takes the type of its literal, which is Double
    ''' here.
    ''' </summary>
    Public Const Depth7mm = 0.007
    Public Const Depth10mm = 0.01
    Public Const Depth50mm = 0.05
    Public Const Depth100mm = 0.1

    ' Volume
    Public Const LitersPerCubicMeter As Double = 1000.0
    ''' <summary>
    ''' One megaliter is 1,000,000 L, and at 1000 L per cubic meter that is 1000 m³.
    ''' </summary>
    Public Const CubicMetersPerMegaLiter As Double = 1000.0
    Public Const Liter As Double = 0.001
    Public Const HalfLiter As Double = 0.0005
    Public Const TenthLiter As Double = 0.0001

    ' Flow Rate: Volume per Time
    Public Const CubicMeterPerSecond As Double = 1.0
    ''' <summary>
    ''' Flow rates are in m³/s, so 1 L/s = 1 / 1000 = 0.001 m³/s, and FiveLitersPerSecond = 0.005
    ''' m³/s.
    ''' </summary>
    Public Const LiterPerSecond As Double = 1.0 / LitersPerCubicMeter
    Public Const TwoLitersPerSecond As Double = 2.0 / LitersPerCubicMeter
    Public Const FiveLitersPerSecond As Double = 5.0 / LitersPerCubicMeter
    Public Const TenLitersPerSecond As Double = 10.0 / LitersPerCubicMeter
    Public Const TenthLiterPerSecond As Double = 0.1 / LitersPerCubicMeter

    ' Time
    Public Const SecondsPerMinute As Double = 60.0
    Public Const MinutesPerHour As Double = 60.0
    ''' <summary>
    ''' 60 × 60 = 3600 seconds per hour; the durations below are built from this.
    ''' </summary>
    Public Const SecondsPerHour As Double = SecondsPerMinute * MinutesPerHour

    Public Const OneSecond As Double = 1.0
    Public Const TwoSeconds As Double = 2.0
    Public Const FiveSeconds As Double = 5.0
    Public Const SixSeconds As Double = 6.0
    Public Const TenSeconds As Double = 10.0
    Public Const TwentySeconds As Double = 20.0
    Public Const ThirtySeconds As Double = 30.0

    Public Const TenthSecond As Double = 0.1
    Public Const HundrethSecond As Double = 0.01
    Public Const MilliSecond As Double = 0.001
    Public Const MicroSecond As Double = 0.000001

    ''' <summary>
    ''' Durations are in seconds, e.g. FiveMinutes = 300 and HalfHour = 0.5 × 3600 = 1800.
    ''' </summary>
    Public Const OneMinute As Double = 1.0 * SecondsPerMinute
    Public Const TwoMinutes As Double = 2.0 * SecondsPerMinute
    Public Const FiveMinutes As Double = 5.0 * SecondsPerMinute
    Public Const TenMinutes As Double = 10.0 * SecondsPerMinute
    Public Const TwentyMinutes As Double = 20.0 * SecondsPerMinute
    Public Const ThirtyMinutes As Double = 30.0 * SecondsPerMinute
    Public Const HalfHour As Double = 0.5 * SecondsPerHour

    Public Const OneHour As Double = 1.0 * SecondsPerHour
    Public Const TwoHours As Double = 2.0 * SecondsPerHour
    ''' <summary>
    ''' Friend rather than Public, so it is visible only inside this assembly; it also supplies
    ''' CorrTimeDef (4 × 3600 = 14400 s).
    ''' </summary>
    Friend Const FourHours As Double = 4.0 * SecondsPerHour
    Public Const OneDay As Double = 24.0 * SecondsPerHour
    Public Const TwoDays As Double = 48.0 * SecondsPerHour

    Public Const OneWeek As Double = 7.0 * OneDay
    Public Const TwoWeeks As Double = 14.0 * OneDay
    Public Const FourWeeks As Double = 28.0 * OneDay

    ''' <summary>
    ''' A fixed 365-day year, 365 × 86400 = 31,536,000 s, with no leap-day adjustment.
    ''' </summary>
    Public Const OneYear As Double = 365.0 * OneDay

    ' Meters per Second Units
    Public Const MeterPerSecond As Double = 1.0
    ''' <summary>
    ''' G is standard gravity in m/s², and Pi is a rounded literal.
    ''' </summary>
    Public Const G As Double = 9.80665
    Public Const Pi As Double = 3.14159265359
    Public Const Beta As Double = 0.45

    ' Other Units
    Public Const CentimetersHour As Double = 360000.0


    ' Characteristics: Properties (Input and Output)
    Public Const Llo As Double = 0.0
    ''' <summary>
    ''' The lo/def pairs give the lower bound and the default for each input characteristic; lengths
    ''' are in meters, e.g. a default field of 100 m by 50 m.
    ''' </summary>
    Public Const Ldef As Double = 100.0 'm

    Public Const Wlo As Double = 0.0
    Public Const Wdef As Double = 50.0 ' m

    Public Const Ylo As Double = 0.0
    Public Const Ydef As Double = 0.3 ' m

    Public Const S0minKW As Double = 0.004 'specific to KW solution
    ''' <summary>
    ''' The slope bounds are in m/m; the default 0.005 lies inside 0.004–0.1, and the input steps by
    ''' 0.001.
    ''' </summary>
    Public Const S0max As Double = 0.1
    Public Const S0def As Double = 0.005
    Public Const S0inc As Double = 0.001

    Public Const FSlo As Double = 0.0
    Public Const FSdef As Double = 1.0

    Public Const BWlo As Double = 0.0
    Public Const BWdef As Double = 0.2 'm

    Public Const SSlo As Double = 0.0
    Public Const SSdef As Double = 1.0

    Public Const W100lo As Double = 0.0
    Public Const W100def As Double = 0.3

    ' Characteristics: Advanced Properties

    ' Roughness Coefficients
    Public Const Mlo As Double = 0.0
    Public Const Mdef As Double = 0.5
    Public Const Mhi As Double = 1.0

    ''' <summary>
    ''' The Manning-style roughness range and its step; the Cn constants repeat the same bounds and
    ''' step.
    ''' </summary>
    Public Const Nmin As Double = 0.014
    Public Const Ndef As Double = 0.04
    Public Const Nmax As Double = 0.4
    Public Const Ninc As Double = 0.001

    Public Const CnMin As Double = 0.014
    Public Const CnDef As Double = 0.04
    Public Const CnMax As Double = 0.4
    Public Const CnInc As Double = 0.001

    ''' <summary>
    ''' RHexp = 1/6 ≈ 0.1667, and AnMin and AnMax are built from it, so the An range is symmetric
    ''' about its default 0: −0.1667 to +0.1667.
    ''' </summary>
    Public Const RHexp As Double = 1.0 / 6.0 ' dimensionless
    Public Const AnMin As Double = -RHexp
    Public Const AnDef As Double = 0.0
    Public Const AnMax As Double = RHexp
    Public Const AnInc As Double = 0.001

    Public Const ChiMin As Double = 0.001
    Public Const ChiDef As Double = 0.002
    Public Const ChiMax As Double = 0.02
    Public Const ChiInc As Double = 0.001

    Public Const ChezyMin As Double = 0.0
    Public Const ChezyDef As Double = 1.0

    Public Const VegDensityDef As Double = 3.2
    Public Const VegDensityMin As Double = 0.0

    ' Boundaries
    Public Const ZnMin As Double = 0.0
    Public Const TnMin As Double = 0.0
    Public Const TauMin As Double = 0.0
    Public Const DreqMin As Double = 0.0
    Public Const DreqDef As Double = 0.1 'of infiltrated volume (absolute)
    Public Const DreqMax As Double = 1.0 'of infiltrated volume (absolute)
    Public Const ThetaMin As Double = 0.0
    Public Const ThetaMax As Double = 1.0
    Public Const PressureMin As Double = 0.0
    Public Const ConductivityMin As Double = 0.0

    ' Infiltration

    Public Const Amin As Double = 0.0
    Public Const Adef As Double = 0.5
    Public Const Amax As Double = 1.0
    Public Const Ainc As Double = 0.01
    Public Const Bmin As Double = 0.0
    Public Const Bdef As Double = 0.0
    Public Const Bmax As Double = 0.00002777777777777778 ' m/s or 100 cm/h
    Public Const Binc As Double = 0.00000027777777777777776
    Public Const Cmin As Double = 0.0
    Public Const Cdef As Double = 0.0
    Public Const Cmax As Double = 0.1
    Public Const Cinc As Double = 0.001

    Public Const Kmin As Double = 0.0
    Public Const Kdef As Double = 0.0008333333333333334
    Public Const Kmax As Double = 0.1
    Public Const Kinc As Double = 0.001

    Public Const BBdef As Double = 0.000001388888888888889 ' m/s2 or 5 cm/h2
    Public Const NNmax As Double = 25.0


    ' MWED Infiltration

    Public Const DlimitMin As Double = 0.0
    Public Const DlimitDef As Double = 1.0
    Public Const DlimitMax As Double = 1000.0
    Public Const CharDepthDef = 0.1
    ''' <summary>
    ''' Takes the type and value of FourHours, a Double of 14400 s.
    ''' </summary>
    Public Const CorrTimeDef = FourHours

    ' Solver Parameters

    Public Const Q0min As Double = 0.0
    Public Const Q0def As Double = 0.1 ' L/s (in SI)
    Public Const RQcbDef As Double = 0.5

    ' Maximum denominations to avoid values too high
    Public Const Tmin As Double = 0.0
    Public Const Qlo As Double = 0.0
    ''' <summary>
    ''' Qmin = 0.00001 m³/s, which is 0.01 L/s in terms of the flow constants above; the other
    ''' lo/min values are all zero.
    ''' </summary>
    Public Const Qmin As Double = 0.00001
    Public Const AYlo As Double = 0.0

    Public Const RHmin As Double = 0.0
    Public Const WPmin As Double = 0.0

    ' For the utilities Tool

    Public Const WaterCostMin As Double = 0.0
    Public Const WaterCostDef As Double = 44.0
    Public Const LaborCostMin As Double = 0.0
    Public Const LaborCostDef As Double = 7.0 'EC

    Public Const NumBaseCharacteristics As Integer = 40

    ''' <summary>
    ''' Describes one node property: its symbol, display name and SI unit string, plus an optional
    ''' .NET type, access mode and reflection getter. As a class it is shared by reference, so every
    ''' holder sees edits made to an instance.
    ''' </summary>
    Public Class PropertyDetail
        Public Symbol As String
        Public Name As String
        Public Type As System.Type
        Public SiUnits As String
        Public Access As PropAccess
        Public Getter As System.Reflection.MethodInfo
        ''' <summary>
        ''' The three-argument form leaves Type and Getter as Nothing, and leaves Access at 0, which
        ''' matches none of the PropAccess members.
        ''' </summary>
        Public Sub New( _
           ByVal Symbol As String, _
           ByVal Name As String, _
           ByVal SiUnits As String)
            Me.Symbol = Symbol
            Me.Name = Name
            Me.SiUnits = SiUnits
        End Sub
        ''' <summary>
        ''' The full form also records the type, the access mode and the MethodInfo used to read the
        ''' property.
        ''' </summary>
        Public Sub New( _
           ByVal Symbol As String, _
           ByVal Name As String, _
           ByVal SiUnits As String, _
           ByVal Type As System.Type, _
           ByVal Access As PropAccess, _
           ByVal Getter As System.Reflection.MethodInfo)
            Me.Symbol = Symbol
            Me.Name = Name
            Me.SiUnits = SiUnits
            Me.Type = Type
            Me.Access = Access
            Me.Getter = Getter
        End Sub
    End Class

    ''' <summary>
    ''' A shorter list whose seven entries also appear, with the same names and units, in
    ''' AdvancedPropertyDetails. ReadOnly fixes only the array reference; its elements can still be
    ''' replaced. No lookup function below consults this list.
    ''' </summary>
    Public ReadOnly StandardPropertyDetails() As PropertyDetail = { _
        New PropertyDetail("AY", "Flow Area", "m²"), _
        New PropertyDetail("AZ", "Infiltrated Area", "m²"), _
        New PropertyDetail("H", "Flow Elev.", "m"), _
        New PropertyDetail("Q", "Flow Rate", "m³/s"), _
        New PropertyDetail("V", "Velocity", "m/s"), _
        New PropertyDetail("Y", "Flow Depth", "mm"), _
        New PropertyDetail("Z", "Infiltrated Depth", "mm")}

    ''' <summary>
    ''' The table searched by all three lookup functions. Each symbol appears once, so a symbol
    ''' lookup hits at most one entry. Display names also differ: "Flow Area" and "Flow Area'" are
    ''' distinct strings with different units.
    ''' </summary>
    Public ReadOnly AdvancedPropertyDetails() As PropertyDetail = { _
        New PropertyDetail("AY", "Flow Area", "m²"), _
        New PropertyDetail("AZ", "Infiltrated Area", "m²"), _
        New PropertyDetail("B", "Flow Width", "m"), _
        New PropertyDetail("DAZ", "Delta Inf. Area", "m²"), _
        New PropertyDetail("DZ", "Delta Inf. Depth", "mm"), _
        New PropertyDetail("H", "Flow Elev.", "m"), _
        New PropertyDetail("PF", "Pressure Force", "N/m²"), _
        New PropertyDetail("Q", "Flow Rate", "m³/s"), _
        New PropertyDetail("RH", "Hydraulic Radius", "m"), _
        New PropertyDetail("S0", "Slope", "m/m"), _
        New PropertyDetail("T", "Time", "s"), _
        New PropertyDetail("Tau", "Opp. Time", "s"), _
        New PropertyDetail("V", "Velocity", "m/s"), _
        New PropertyDetail("WP", "Wetted Perimeter", "m"), _
        New PropertyDetail("X", "Distance", "m"), _
        New PropertyDetail("Y", "Flow Depth", "mm"), _
        New PropertyDetail("Z", "Infiltrated Depth", "mm"), _
        New PropertyDetail("Zwp", "Infiltrated Depth (WP)", "mm"), _
        New PropertyDetail("Z0", "Bottom Elev.", "m"), _
        New PropertyDetail("Z0SS", "Top Elev.", "m"), _
        New PropertyDetail("dAYdY", "Flow Area'", "m"), _
        New PropertyDetail("dAZdT", "Infiltrated Area' (dT)", "m²/s"), _
        New PropertyDetail("dAZdY", "Infiltrated Area' (dY)", "m"), _
        New PropertyDetail("dZdT", "Infiltrated Depth'", "mm/s")}


    ' Units conversion
    Public Const CentimetersPerInch As Double = 2.54
    ''' <summary>
    ''' Chain of conversion factors: InchesPerMillimeter = 1/25.4 ≈ 0.03937, InchesPerMeter ≈ 39.37,
    ''' and FeetPerMeter ≈ 39.37 / 12 ≈ 3.2808.
    ''' </summary>
    Public Const MillimetersPerInch As Double = 25.4
    Public Const InchesPerMillimeter As Double = 1.0 / MillimetersPerInch

    Public Const InchesPerMeter As Double = InchesPerMillimeter * MillimetersPerMeter
    Public Const InchesPerFoot As Double = 12.0
    Public Const FeetPerInch As Double = 1.0 / InchesPerFoot
    Public Const FeetPerMeter As Double = InchesPerMeter * FeetPerInch

    ''' <summary>
    ''' Maps each metric unit string to its English unit and a multiply factor. The area and volume
    ''' factors are the length factor squared and cubed, so 1 m² ≈ 3.2808² ≈ 10.764 ft². The metric
    ''' strings match the SiUnits text used in the property tables, e.g. "m²" and "mm".
    ''' </summary>
    Public UnitsConversion() As UnitConversion = { _
        New UnitConversion("m", "ft", FeetPerMeter), _
        New UnitConversion("m²", "ft²", FeetPerMeter ^ 2.0), _
        New UnitConversion("m³", "ft³", FeetPerMeter ^ 3.0), _
        New UnitConversion("mm", "in", InchesPerMillimeter)}

    ''' <summary>
    ''' One conversion pair: multiply a metric value by MetricToEnglish to get the English value,
    ''' e.g. 10 mm × 0.03937 ≈ 0.394 in.
    ''' </summary>
    Public Structure UnitConversion
        Public MetricUnit As String
        Public EnglishUnit As String
        Public MetricToEnglish As Double
        Public Sub New(ByVal MetricUnit As String, ByVal EnglishUnit As String, _
         ByVal MetricToEnglish As Double)
            Me.MetricUnit = MetricUnit
            Me.EnglishUnit = EnglishUnit
            Me.MetricToEnglish = MetricToEnglish
        End Sub
    End Structure

    ' Legends

    Public Const sDepthMM As String = "Depth (mm)"
    Public Const sElevationM As String = "Elevation (m)"

    Public Const sBWmm As String = "BW (mm)"
    Public Const sSS As String = "SS"
    Public Const sW100mm As String = "W100 (mm)"

    Public Const sM As String = "M"
    Public Const sK As String = "k (m/s^a)"
    Public Const sA As String = "a"
    Public Const sB As String = "b (m/s)"
    Public Const sC As String = "c (mm)"
    Public Const sLimit As String = "Limit (mm)"
    Public Const sCorrTime As String = "Corr. Time (s)"
    Public Const sCharTime As String = "Char. Time (s)"
    Public Const sCharDepth As String = "Char. Depth (mm)"
    Public Const sNrcsFamily As String = "NRCS Family"

    Public Const sPhi As String = "Phi (cm/cm)"
    Public Const sTheta0 As String = "Theta0 (cm/cm)"
    Public Const sHf As String = "hf (mm)"
    Public Const sKs As String = "Ks (m/s)"

    ' Functions to calculate Minimum and Maximum of Soil Properties

    ' Soil and Infiltration Parameters minimum and maximum values

    Public Function PhiMin() As Double
        ' Starts from Double.MaxValue so that any table entry replaces it; e.g. porosities 0.30
        ' and 0.45 give 0.30. With an empty table, Double.MaxValue itself is returned.
        Dim Min As Double = Double.MaxValue
        For Each Props As Infiltration.SoilProperties In Infiltration.SoilPropertiesTable
            With Props
                If Min > .EffectivePorosity Then Min = .EffectivePorosity
            End With
        Next
        Return Min
    End Function
    Public Function PhiMax() As Double
        ' Mirror of PhiMin: starts from Double.MinValue, a large negative number, which is what an
        ' empty table returns.
        Dim Max As Double = Double.MinValue
        For Each Props As Infiltration.SoilProperties In Infiltration.SoilPropertiesTable
            With Props
                If Max < .EffectivePorosity Then Max = .EffectivePorosity
            End With
        Next
        Return Max
    End Function

    Public Function Theta0Min() As Double
        ' Uses the same scan as PhiMin/PhiMax, applied to InitialWaterContent, with the same
        ' results for an empty table.
        Dim Min As Double = Double.MaxValue
        For Each Props As Infiltration.SoilProperties In Infiltration.SoilPropertiesTable
            With Props
                If Min > .InitialWaterContent Then Min = .InitialWaterContent
            End With
        Next
        Return Min
    End Function
    Public Function Theta0Max() As Double
        Dim Max As Double = Double.MinValue
        For Each Props As Infiltration.SoilProperties In Infiltration.SoilPropertiesTable
            With Props
                If Max < .InitialWaterContent Then Max = .InitialWaterContent
            End With
        Next
        Return Max
    End Function

    Public Function HfMin() As Double
        ' Uses the same scan, applied to WettingFrontPressureHead.
        Dim Min As Double = Double.MaxValue
        For Each Props As Infiltration.SoilProperties In Infiltration.SoilPropertiesTable
            With Props
                If Min > .WettingFrontPressureHead Then Min = .WettingFrontPressureHead
            End With
        Next
        Return Min
    End Function
    Public Function HfMax() As Double
        Dim Max As Double = Double.MinValue
        For Each Props As Infiltration.SoilProperties In Infiltration.SoilPropertiesTable
            With Props
                If Max < .WettingFrontPressureHead Then Max = .WettingFrontPressureHead
            End With
        Next
        Return Max
    End Function

    Public Function KsMin() As Double
        ' Uses the same scan, applied to HydraulicConductivity; each of these bound functions
        ' walks the whole table on every call.
        Dim Min As Double = Double.MaxValue
        For Each Props As Infiltration.SoilProperties In Infiltration.SoilPropertiesTable
            With Props
                If Min > .HydraulicConductivity Then Min = .HydraulicConductivity
            End With
        Next
        Return Min
    End Function
    Public Function KsMax() As Double
        Dim Max As Double = Double.MinValue
        For Each Props As Infiltration.SoilProperties In Infiltration.SoilPropertiesTable
            With Props
                If Max < .HydraulicConductivity Then Max = .HydraulicConductivity
            End With
        Next
        Return Max
    End Function

    ''' <summary>
    ''' Builds a label of the form "symbol (units)" and returns the display name and units through
    ''' the ByRef parameters. For example, "PF" returns "PF (N/m²)" with Name "Pressure Force". An
    ''' unknown symbol returns the symbol unchanged.
    ''' </summary>
    Public Function NodeProperyNameUnits( _
       ByVal Symbol As String, _
       ByRef Name As String, _
       ByRef Units As String) _
      As String
        Dim retVal As String = Symbol

        ' Cleared first so that an unmatched symbol leaves both outputs empty rather than holding
        ' the caller's earlier values.
        Name = String.Empty
        Units = String.Empty

        For Each propDetail As PropertyDetail In AdvancedPropertyDetails
            If propDetail.Symbol = Symbol Then
                Name = propDetail.Name
                Units = propDetail.SiUnits
                ' The unit is appended only on a match, and the loop stops at the first one.
                retVal &= " (" & Units & ")"
                Exit For
            End If
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the table's own instance, not a copy, so a caller that edits it changes the shared
    ''' entry. Returns Nothing when no symbol matches.
    ''' </summary>
    Public Function GetPropertyDetail(ByVal Symbol As String) As PropertyDetail
        For Each propDetail As PropertyDetail In AdvancedPropertyDetails
            If propDetail.Symbol = Symbol Then
                Return propDetail
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches either the symbol or the display name, e.g. "V" or "Velocity" both give "m/s".
    ''' Returns an empty string when nothing matches.
    ''' </summary>
    Public Function UnitsForProperty(ByVal propName As String) As String
        Dim Units As String = String.Empty

        For Node As Integer = 0 To AdvancedPropertyDetails.Length - 1
            Dim detail As PropertyDetail = AdvancedPropertyDetails(Node)
            ' Or evaluates both comparisons; the loop stops at the first entry where either one
            ' holds.
            If detail.Symbol = propName Or detail.Name = propName Then
                Units = detail.SiUnits
                Exit For
            End If
        Next

        Return Units
    End Function

    ''' <summary>
    ''' The values are chosen so that RW equals RO Or WO (1 Or 2 = 3), letting a bitwise And test
    ''' for read or write access.
    ''' </summary>
    Public Enum PropAccess
        RO = 1
        WO = 2
        RW = 3
    End Enum

End Module
