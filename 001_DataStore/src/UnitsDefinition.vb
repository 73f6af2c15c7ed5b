' Converts numbers between the internal SI-based units and the units a user sees, formats them as
' text with unit labels, and rewrites the unit labels inside column headings and chart labels.
' Every unit is a numbered member of the Units enum, and that number indexes parallel tables of
' labels (UnitsText), format patterns (UnitsFormat) and precision steps. Each family has a SiXxx
' and UnitXxx converter pair. SiValue and UnitValue pick the pair by enum range, and UnitText
' converts with a UnitXxx function before formatting. The XxxString helpers and the one-argument
' UnitLength and UnitTime read the current display unit from UnitsSystem.Instance() at call time,
' so their output follows whatever that object reports when they run.
Option Explicit On

''' <summary>
''' Everything here is a shared module member. The tables are public arrays, not ReadOnly, so any
''' code that assigns to an entry changes parsing and formatting for every caller.
''' </summary>
Public Module UnitsDefinition
    ''' <summary>
    ''' Metric is 0 and English is 1, which are the positions of their names in
    ''' UnitSystemSelections. LowLimit and HighLimit sit one step outside the real members and
    ''' bracket them.
    ''' </summary>
    Public Enum UnitSystems
        LowLimit = -1

        Metric

        English

        HighLimit
    End Enum

    ''' <summary>
    ''' Each family is a contiguous block bracketed by its XxxLow and XxxHigh aliases, which
    ''' share values with the family's first and last real members. Every member's numeric value
    ''' is used as an index into UnitsText, UnitsFormat, SiPrecision and UnitPrecision. Inserting
    ''' or reordering a member therefore shifts every later value, and all of those tables need
    ''' matching edits. Within a family the metric members come first,
    ''' and the Low member is what SiUnits reports as the family's internal unit.
    ''' </summary>
    Public Enum Units
        ''' <summary>
        ''' LowLimit (-1) and HighLimit (84) bracket the real members None (0) through Fraction
        ''' (83). The tables hold 84 entries, indices 0 to 83, so neither limit has a slot, and
        ''' indexing any table with one raises IndexOutOfRangeException.
        ''' </summary>
        LowLimit = -1

        None

        Text

        LengthLow
        ''' <summary>
        ''' Meters and LengthLow share the value 2, so Case Units.LengthLow in the converters below
        ''' matches Meters. The converters use the Low aliases as case labels throughout, so an
        ''' alias must keep pointing at the right member after any edit.
        ''' </summary>
        Meters = LengthLow
        Feet
        LengthHigh = Feet

        DepthLow
        ''' <summary>
        ''' DepthLow is Millimeters (value 4). DefaultMetricDepthUnits, DefaultDepthUnits and the
        ''' shape defaults all refer to millimeters through this alias.
        ''' </summary>
        Millimeters = DepthLow
        Centimeters
        Inches
        DepthHigh = Inches

        ParticleLow
        Microns = ParticleLow
        ParticleHigh = Microns

        AreaLow
        SquareMeters = AreaLow
        SquareKilometers

        SquareFeet

        SquareMiles

        Hectares
        Acres
        AreaHigh = Acres

        SideSlopeLow
        HorzPerVert = SideSlopeLow
        SideSlopeHigh = HorzPerVert

        SlopeLow
        ''' <summary>
        ''' Slope has metric and English sub-ranges, but UnitStrings and SiUnits use the outer
        ''' SlopeLow..SlopeHigh range (15 to 18). A single slope list therefore offers m/m, m/100m,
        ''' ft/ft and ft/100ft together.
        ''' </summary>
        SlopeMetricLow = SlopeLow
        MetersPerMeter = SlopeLow
        MetersPer100Meters
        SlopeMetricHigh = MetersPer100Meters
        SlopeEnglishLow
        FeetPerFoot = SlopeEnglishLow
        FeetPer100Feet
        SlopeEnglishHigh = FeetPer100Feet
        SlopeHigh = SlopeEnglishHigh

        TimeLow
        Seconds = TimeLow
        ''' <summary>
        ''' SystemTimeLow aliases Minutes (20). SiTime, UnitTime and UnitText use it as the case
        ''' label for minutes, so minutes have no case of their own under the Minutes name.
        ''' </summary>
        SystemTimeLow
        Minutes = SystemTimeLow
        Hours
        SystemTimeHigh = Hours
        TimeHigh = SystemTimeHigh

        VelocityLow
        VelocityMetricLow = VelocityLow
        MetersPerSecond = VelocityLow
        MillimetersPerMinute
        MillimetersPerHour
        CentimetersPerHour
        MetersPerHour
        VelocityMetricHigh = MetersPerHour
        VelocityEnglishLow
        InchesPerMinute = VelocityEnglishLow
        InchesPerHour
        FeetPerHour
        VelocityEnglishHigh = FeetPerHour
        VelocityHigh = VelocityEnglishHigh

        WaterCostLow
        ''' <summary>
        ''' Water cost holds two sub-families: area cost at 30 and 31, and volume cost at 32 and 33.
        ''' UnitStrings, SiUnits, SiValue and UnitValue all treat them as separate families, so $/ha
        ''' and $/ML are never mixed in one list or one converter.
        ''' </summary>
        WaterCostAreaLow = WaterCostLow
        DollarsPerHectare = WaterCostLow
        DollarsPerAcre
        WaterCostAreaHigh = DollarsPerAcre

        WaterCostVolumeLow
        DollarsPerML = WaterCostVolumeLow
        DollarsPerAcreFoot
        WaterCostVolumeHigh = DollarsPerAcreFoot
        WaterCostHigh = WaterCostVolumeHigh

        FlowRateLow
        FlowRateMetricLow = FlowRateLow
        Cms = FlowRateLow
        Lps
        Lpm
        FlowRateMetricHigh = Lpm
        FlowRateEnglishLow
        Cfs = FlowRateEnglishLow
        Gpm
        FlowRateEnglishHigh = Gpm
        FlowRateHigh = FlowRateEnglishHigh

        DragLow
        PerMeter = DragLow
        PerFoot
        DragHigh = PerFoot

        PercentLow
        Percentage = PercentLow
        PercentHigh = Percentage

        VolumeLow
        CubicMeters = VolumeLow
        Liters
        CubicFeet
        Gallons
        MegaLiter
        AcreFeet
        VolumeHigh = AcreFeet
        ''' <summary>
        ''' CapacityLow (48) follows VolumeHigh with no blank line between them. It is still a
        ''' separate family with its own range checks in every dispatcher.
        ''' </summary>
        CapacityLow
        MillimetersPerMeter = CapacityLow
        InchesPerFoot
        CapacityHigh = InchesPerFoot
        MassLow
        MassMetricLow = MassLow
        Kilograms = MassMetricLow
        Grams
        MassMetricHigh = Grams
        MassEnglishLow
        Pounds = MassEnglishLow
        Ounces
        MassEnglishHigh = Ounces
        MassHigh = MassEnglishHigh

        FlowRateMassLow
        FlowMassMetricLow = FlowRateMassLow
        KilogramsPerSecond = FlowRateMassLow
        KilogramsPerHour
        GramsPerSecond
        FlowMassMetricHigh = GramsPerSecond
        FlowMassEnglishLow
        PoundsPerSecond = FlowMassEnglishLow
        PoundsPerHour
        FlowMassEnglishHigh = PoundsPerHour
        FlowRateMassHigh = FlowMassEnglishHigh

        KinematicViscosityLow
        SquareMetersPerSecond = KinematicViscosityLow
        KinematicViscosityHigh = SquareMetersPerSecond

        MassDensityLow
        MassDensityMetricLow = MassDensityLow
        GramsPerLiter = MassDensityLow
        MassDensityMetricHigh = GramsPerLiter
        MassDensityEnglishLow
        PoundsPerCubicFoot = MassDensityEnglishLow
        MassDensityEnglishHigh = PoundsPerCubicFoot
        MassDensityHigh = MassDensityEnglishHigh

        MassAreaLow
        MassAreaMetricLow = MassAreaLow
        KilogramsPerSquareMeter = MassAreaLow
        MassAreaMetricHigh = KilogramsPerSquareMeter
        MassAreaEnglishLow
        PoundsPerSquareFoot = MassAreaEnglishLow
        MassAreaEnglishHigh = PoundsPerSquareFoot
        MassAreaHigh = MassAreaEnglishHigh

        MassLengthLow
        MassLengthMetricLow = MassLengthLow
        KilogramsPerMeter = MassLengthLow
        GramsPerMeter
        MassLengthMetricHigh = GramsPerMeter
        MassLengthEnglishLow
        PoundsPerFoot = MassLengthEnglishLow
        MassLengthEnglishHigh = PoundsPerFoot
        MassLengthHigh = MassLengthEnglishHigh

        PressureLow
        NewtonsPerSquareMeter = PressureLow
        PressureHigh = NewtonsPerSquareMeter

        TonsLow
        TonsMetricLow = TonsLow
        MetricTons = TonsLow
        TonsMetricHigh = MetricTons
        TonsEnglishLow
        ShortTons = TonsEnglishLow
        TonsEnglishHigh = ShortTons
        TonsHigh = TonsEnglishHigh

        TonsAreaLow
        TonsAreaMetricLow = TonsAreaLow
        MetricTonsPerHectare = TonsAreaLow
        TonsAreaMetricHigh = MetricTonsPerHectare
        TonsAreaEnglishLow
        ShortTonsPerArce = TonsAreaEnglishLow
        TonsAreaEnglishHigh = ShortTonsPerArce
        TonsAreaHigh = TonsAreaEnglishHigh

        ConcentrationLow
        ConcentrationMetricLow = ConcentrationLow
        LitersPerLiter = ConcentrationLow
        MillilitersPerLiter
        ConcentrationMetricHigh = MillilitersPerLiter
        ConcentrationEnglishLow
        GallonsPerGallon = ConcentrationEnglishLow
        ConcentrationEnglishHigh = GallonsPerGallon
        ConcentrationHigh = ConcentrationEnglishHigh

        TemperatureLow
        TemperatureMetricLow = TemperatureLow
        DegreesC = TemperatureLow
        TemperatureMetricHigh = DegreesC
        TemperatureEnglishLow
        DegreesF = TemperatureEnglishLow
        TemperatureEnglishHigh = DegreesF
        TemperatureHigh = TemperatureEnglishHigh

        SlownessLow
        SlownessMetricLow = SlownessLow
        SecondsPerMeter = SlownessLow
        SlownessMetricHigh = SecondsPerMeter
        SlownessHigh = SlownessMetricHigh

        KostiakovLow
        ''' <summary>
        ''' MetersPerSecond_A (78) is the SI member of this family. The _A suffix keeps these names
        ''' apart from the plain velocity members MillimetersPerHour (24) and InchesPerHour (28),
        ''' which have different values and a different converter.
        ''' </summary>
        MetersPerSecond_A = KostiakovLow
        MillimetersPerHour_A
        InchesPerHour_A
        KostiakovHigh = InchesPerHour_A

        ConcentrationLengthLow
        ConcentrationLengthMetricLow = ConcentrationLengthLow
        CentimetersPerCentimeter = ConcentrationLengthLow
        ConcentrationLengthMetricHigh = CentimetersPerCentimeter
        ConcentrationLengthEnglishLow
        InchesPerInch = ConcentrationLengthEnglishLow
        ConcentrationLengthEnglishHigh = InchesPerInch
        ConcentrationLengthHigh = ConcentrationLengthEnglishHigh

        FractionLow
        Fraction = FractionLow
        FractionHigh = Fraction

        HighLimit
    End Enum

    ''' <summary>
    ''' FormatDollars always shows two decimals, while the 0.# patterns drop trailing zeros:
    ''' Format(2.5, "0.00") gives 2.50, but Format(2.5, "0.##") gives 2.5. FormatExp is the VB named
    ''' format Scientific, which prints 0.001 as 1.00E-03.
    ''' </summary>
    Public Const FormatDollars As String = "0.00"
    Public Const FormatExp As String = "Scientific"
    Public Const Format0dp As String = "0"
    Public Const Format1dp As String = "0.#"
    Public Const Format2dp As String = "0.##"
    Public Const Format3dp As String = "0.###"
    Public Const Format4dp As String = "0.####"
    Public Const Format5dp As String = "0.#####"
    ''' <summary>
    ''' One format pattern per Units value, read by enum number. Entry 3 (Feet) is Format2dp,
    ''' entries 30 to 33 are the four water cost units in FormatDollars, and entry 59 (kinematic
    ''' viscosity) is scientific. UnitText reads this table whenever the caller passes no format, so
    ''' the order here must follow the enum exactly.
    ''' </summary>
    Public UnitsFormat() As String = {
            Format4dp,
            Format2dp,
            Format2dp,
            Format2dp,
            Format0dp,
            Format2dp,
            Format2dp,
            Format0dp,
            Format5dp,
            Format2dp,
            Format5dp,
            Format2dp,
            Format2dp,
            Format2dp,
            Format2dp,
            Format5dp,
            Format4dp,
            Format5dp,
            Format4dp,
            Format0dp,
            Format2dp,
            Format2dp,
            Format5dp,
            Format3dp,
            Format2dp,
            Format3dp,
            Format2dp,
            Format3dp,
            Format2dp,
            Format2dp,
            FormatDollars,
            FormatDollars,
            FormatDollars,
            FormatDollars,
            Format5dp,
            Format2dp,
            Format2dp,
            Format3dp,
            Format2dp,
            Format2dp,
            Format2dp,
            Format0dp,
            Format2dp,
            Format2dp,
            Format2dp,
            Format2dp,
            Format3dp,
            Format3dp,
            Format0dp,
            Format2dp,
            Format5dp,
            Format2dp,
            Format4dp,
            Format3dp,
            Format5dp,
            Format3dp,
            Format3dp,
            Format5dp,
            Format3dp,
            FormatExp,
            Format2dp,
            Format2dp,
            Format4dp,
            Format4dp,
            Format5dp,
            Format4dp,
            Format5dp,
            Format5dp,
            Format2dp,
            Format2dp,
            Format2dp,
            Format2dp,
            Format3dp,
            Format3dp,
            Format3dp,
            Format1dp,
            Format1dp,
            Format5dp,
            Format5dp,
            Format5dp,
            Format5dp,
            Format3dp,
            Format3dp,
            Format2dp
        }
    ''' <summary>
    ''' Precision step per unit expressed in SI terms, in the same row order as UnitsFormat. In rows
    ''' such as Feet, Inches, Minutes and Hours, the value is that row's UnitPrecision step
    ''' converted to SI: 0.01 ft becomes 0.003048 m, 0.01 in becomes 0.000254 m, 0.1 min becomes 6.0
    ''' s and 0.01 hr becomes 36.0 s.
    ''' </summary>
    Public SiPrecision() As Double = {
            0.0001, ' None
            0.01, ' Text
            0.01, ' M
            0.003048, ' Feet
            0.0001, ' Mm
            0.001, ' Cm
            0.000254, ' In
            0.0000001, ' Microns
            0.00001, ' M^2
            10000.0, ' Km^2
            0.00000092, ' ft^2
            25906.7, ' Mi^2
            100.0,  ' Ha
            40.48,  ' Acre
            0.01,   ' H/V
            0.00001, ' m/m
            0.001,   ' m/100m
            0.00001, ' ft/ft
            0.001,   ' ft/100ft
            1.0,  'Seconds
            6.0,  ' Minutes
            36.0,  ' Hours
            0.00001,   ' Velocity(m/s)
            1.666E-08, ' Velocity(mm/min)
            2.777E-09, ' Velocity(mm/hr)
            2.777E-08,   ' Velocity(cm/hr)
            2.777E-08,  ' Velocity(m/hr)
            4.233E-08, ' Velocity(in/min)
            7.055E-09, ' Velocity(in/hr)
            7.055E-09, ' Velocity(ft/hr)
            0.01, ' Water cost (/ha)
            0.01, ' Water cost (/ac)
            0.01, ' Water cost (/ML)
            0.01, ' Water cost (/ac-ft)
            0.00001, ' Flow Rate(m^3/s)
            0.000001, ' Flow Rate(l/s)
            1.666E-07, ' Flow Rate(lpm)
            2.832E-06,  ' Flow Rate(cfs)
            6.309E-07,  ' Flow Rate(gpm)
            0.01,           ' Drag
            0.003048,     ' Drag
            0.01, ' %
            0.01, ' Volume(m^3)
            0.00001, ' Volume(l)
            0.0002832, ' Volume(ft^3)
            0.0000378, ' Volume(gal)
            1.0,  ' ML
            1.233,  ' Ac-ft
            0.0001, ' MillimetersPerMeter
            0.000254, ' Inch / foot
            0.00001, ' Mass(kg)
            0.00001, ' Mass(g)
            0.00045359237, ' Mass(lb)
            0.00028349523125,  ' Mass(oz)
            0.00001, ' Mass flow (kg/s)
            3.6, ' Mass flow (kg/hr)
            0.00001, ' Mass flow (g/s)
            0.00045359237, ' Mass flow (lb/s)
            1.632932532, ' Mass flow (lb/hr)
            0.001, ' kinematic viscosity
            0.01,  ' mass density (g/l)
            0.1601846, ' mass density (lb/ft^3)
            0.0001, ' MassArea (kg/m^2)
            0.0004882428, ' MassArea (lb/ft^2)
            0.00001, ' Mass length (kg/m)
            0.00001, ' Mass length (g/m)
            0.00045359237, ' Mass length (lb/ft)
            0.00001, ' Pressure
            0.01, ' Tons (mt)
            0.090718474, ' Tons (st)
            0.01, ' Tons/ha (Mt)
            0.2241702, ' Tons/ac (st)
            0.001, ' Concentration (l/l)
            0.000001, ' Concentration (ml/l)
            0.001, ' Concentration (gal/gal)
            0.1, ' Temperature (C)
            0.1, ' Temperature (F)
            0.00001, ' Slowness (s/m)
            0.00001, ' Kostiakov k (m/s^a)
            0.00001, ' Kostiakov k (mm/hr^a)
            0.0000254, ' Kostiakov k (in/hr^a)
            0.001, ' Concentration Length(cm/cm)
            0.001, ' Concentration Length(in/in)
            0.01 '  Unitless ratio
        }
    ''' <summary>
    ''' Precision step in the display unit itself, one entry per Units value in the same order as
    ''' SiPrecision. Several entries, such as Millimeters, Microns and Seconds, are zero. The array
    ''' must keep 84 entries so that index 83 (Fraction) stays valid.
    ''' </summary>
    Public UnitPrecision() As Double = {
            0.0001, ' None
            0.01, ' Text
            0.01, ' M
            0.01, ' Feet
            0.0, ' Mm
            0.1, ' Cm
            0.01, ' In
            0.0, ' Microns
            0.00001, ' M^2
            0.01, ' Km^2
            0.00001, ' ft^2
            0.01, ' Mi^2
            0.01, ' Ha
            0.01, ' Acre
            0.01, ' H/V
            0.00001, ' m/m
            0.0001,   ' m/100m
            0.00001, ' ft/ft
            0.0001, ' ft/100ft
            0.0, 'Seconds
            0.1,  ' Minutes
            0.01,  ' Hours
            0.00001, ' Velocity(m/s)
            0.001, ' Velocity(mm/min)
            0.01, ' Velocity(mm/hr)
            0.01, ' Velocity(cm/hr)
            0.01, ' Velocity(m/hr)
            0.001,  ' Velocity(in/min)
            0.01,  ' Velocity(in/hr)
            0.01, ' Velocity(ft/hr)
            0.01, ' Water cost (/ha)
            0.01, ' Water cost (/ac)
            0.01, ' Water cost (/ML)
            0.01, ' Water cost (/ac-ft)
            0.00001, ' Flow Rate(m^3/s)
            0.01, ' Flow Rate(l/s)
            0.01, ' Flow Rate(lpm)
            0.0001, ' Flow Rate(cfs)
            0.01, ' Flow Rate(gpm)
            0.01, ' Drag
            0.01, ' Drag
            0.01,   ' %
            0.01, ' Volume(m^3)
            0.01, ' Volume(l)
            0.01, ' Volume(ft^3)
            0.01, ' Volume(gal)
            0.001, ' Volume(ML)
            0.001, ' Volume(ac-ft)
            0.0, ' MillimetersPerMeter
            0.01, ' Inch / foot
            0.00001, ' Mass(kg)
            0.01, ' Mass(g)
            0.0001, ' Mass(lb)
            0.001,  ' Mass(oz)
            0.00001, ' Mass flow (kg/s)
            0.001, ' Mass flow (kg/hr)
            0.01, ' Mass flow (g/s)
            0.0001, ' Mass flow (lb/s)
            0.01, ' Mass flow (lb/hr)
            0.0001, ' kinematic viscosity
            0.01,  ' mass density (g/l)
            0.01, ' mass density (lb/ft^3)
            0.0001, ' MassArea (kg/m^2)
            0.0001, ' MassArea (lb/ft^2)
            0.00001, ' Mass length (kg/m)
            0.01, ' Mass length (g/m)
            0.0001, ' Mass length (lb/ft)
            0.00001, ' Pressure
            0.01, ' Tons (mt)
            0.01, ' Tons (st)
            0.01, ' Tons/ha (Mt)
            0.01, ' Tons/ac (st)
            0.001, ' Concentration (l/l)
            0.0001, ' Concentration (ml/l)
            0.001, ' Concentration (gal/gal)
            0.1, ' Temperature (C)
            0.1, ' Temperature (F)
            0.00001, ' Slowness (s/m)
            0.00001, ' Kostiakov k (m/s^a)
            0.00001, ' Kostiakov k (mm/hr^a)
            0.00001, ' Kostiakov k (in/hr^a)
            0.001, ' Concentration Length(cm/cm)
            0.001, ' Concentration Length(in/in)
            0.01 '  Unitless ratio
        }
    ''' <summary>
    ''' Display label per Units value, used three ways. UnitTextWithUnits appends the label,
    ''' UnitStrings copies a family's slice for a pick list, and UnitsFromString searches from index
    ''' 0 and returns the first equal entry. A label repeated later in the table would therefore
    ''' always parse to the earlier member.
    ''' </summary>
    Public UnitsText() As String = {
        "",
        "text", 'Text
        "m", ' Meters
        "ft", ' Feet
        "mm", ' Millimeters
        "cm", ' Centimeters
        "in", ' Inches
        "microns",
        "m²", ' Square Meters
        "km²", ' Square Kilometers
        "ft²", ' Square Feet
        "mi²", ' Square Miles
        "ha", ' Hectares
        "acres", ' Acres
        "H/V", ' Horizontal over Vertical
        "m/m", ' Meters per Meters
        "m/100m", ' Meters per 100 Meters
        "ft/ft", ' Feet per Foot
        "ft/100ft", ' Feet per 100 feet
        "s", ' Seconds 
        "min", ' Minutes
        "hr", ' Hours
        "m/s", ' Meters per second
        "mm/min", ' Millimeters per Minute
        "mm/hr", ' Millimeters per Hour
        "cm/hr", ' Centimeters per Hour
        "m/hr", ' Meters per Hour
        "in/min", ' Inches per Minute
        "in/hr", ' Inches per Hour
        "ft/hr", ' Feet per Hour
        "$/ha", ' Dollars per Hectar
        "$/acre", ' Dollars per Acre
        "$/ML", ' Dollars per Million liters
        "$/acre-ft", ' Dollars per Acre Feet
        "m³/s", ' CubicMeter per Second
        "l/s", ' Liters per Second
        "l/m", ' Liters per Minute
        "cfs", ' CubicFeet per Second
        "gpm", ' Gallons per Minute
        "1/m", ' 1 / Meter
        "1/ft", ' 1 / Feet
        "%", ' Percent Percentage
        "m³", ' CubicMeters
        "l", ' Leters
        "ft³", ' CubicFeet
        "gal", ' Gallon
        "ML", ' Megaliter
        "acre-ft", ' Acre-Feet
        "mm/m", ' MillimetersPerMeter
        "in/ft", ' Inches per foot
        "kg", ' kilogram
        "g", ' gram
        "lb", ' Pound
        "oz", ' ounce
        "kg/s", ' kilogram per second
        "kg/hr", ' kilogram per hour
        "g/s", ' gram per second
        "lb/s", ' Pound per second
        "lb/hr", ' Pound per hour
        "m²/s", ' MetersSquares Per Second
        "g/l", ' gram per liter
        "lb/ft³", ' Pounds per cubic feet
        "kg/m²", ' Kilogram per square meter
        "lb/ft²", 'Pound Per Square Feet
        "kg/m", ' Kilogram per meter
        "g/m", ' Gram per meter
        "lb/ft", ' Pound per feet
        "N/m²", ' Newton per Square Meter
        "metric tons", ' MetricTon - 1000 kg -- megagram
        "tons", ' ShortTon - 2000 lb - 907.18474 kg
        "tons/ha", ' Metric Tons per Hectare
        "tons/acre", 'Short Tons Per Acre
        "L/L", ' For Concentration
        "mL/L", ' Concentration
        "gal/gal", ' Concentration ratio
        "°C", ' degrees Celsius
        "°F", ' degrees Fahrenheit
        "s/m", ' Travel Time, seconds per meter
        "m/s^a", ' "velocity at 1 second", " Kostiakov k at the first time increment"
        "mm/hr^a", ' "velocity at 1 hour", " Kostiakov k at the first time increment"
        "in/hr^a", ' "velocity at 1 hour", " Kostiakov k at the first time increment"
        "cm/cm", '  Unitless ratio
        "in/in", ' Unitless ratio
        ""
    }

    ''' <summary>
    ''' Each OneXxx constant gives one unit expressed in its SI base: meters for the lengths, cubic
    ''' meters for OneLiter and OneGallon, and seconds for the time spans further down.
    ''' </summary>
    Public Const OneMeter As Double = 1.0
    Public Const OneDecimeter As Double = 0.1
    Public Const OneCentimeter As Double = 0.01
    Public Const OneMillimeter As Double = 0.001
    Public Const OneMicrometer As Double = 0.000001
    Public Const OneMicron As Double = 0.000001
    Public Const EightMicrons As Double = 0.000008
    Public Const FiftyMicrons As Double = 0.00005
    ''' <summary>
    ''' Each XxxPerYyy constant is a ratio: multiplying a value in Yyy by XxxPerYyy gives Xxx.
    ''' SiLength multiplies feet by MetersPerFoot (0.3048), and UnitLength multiplies meters by
    ''' FeetPerMeter.
    ''' </summary>
    Public Const MicronsPerMeter As Double = 1000000.0
    Public Const MillimetersPerMeter As Double = 1000.0
    Public Const MillimetersPerInch As Double = 25.4
    Public Const CentimetersPerMeter As Double = 100.0
    Public Const CentimetersPerInch As Double = 2.54
    Public Const DecimetersPerMeter As Double = 10.0
    Public Const DecimetersPerInch As Double = 0.254
    Public Const InchesPerFoot As Double = 12.0
    Public Const InchesPerYard As Double = 36.0
    Public Const FeetPerYard As Double = 3.0
    Public Const YardsPerMile As Double = 1760.0
    Public Const FeetPerMile As Double = 5280.0
    Public Const OneInch As Double = 0.0254
    Public Const OneFoot As Double = 0.30479999999999996
    Public Const OneYard As Double = 0.9144
    Public Const OneMile As Double = 1609.3439999999998
    Public Const CentimetersPerFoot As Double = 30.48
    Public Const MetersPerDecimeter As Double = 0.1
    Public Const MetersPerCentimeter As Double = 0.01
    Public Const MetersPerMillimeter As Double = 0.001
    Public Const MetersPerInch As Double = 0.0254
    Public Const MetersPerFoot As Double = 0.3048
    Public Const MetersPerYard As Double = 0.9144000000000001
    Public Const MetersPerMile As Double = 1609.344
    Public Const MetersPerKilometer As Double = 1000.0
    Public Const KilometersPerMile As Double = 1.609344
    ''' <summary>
    ''' The reciprocals are stored as full doubles instead of being computed at each use. A round
    ''' trip through SiDepth and UnitDepth, such as 1 in to 0.0254 m and back, returns 1 within
    ''' floating-point rounding.
    ''' </summary>
    Public Const InchesPerMillimeter As Double = 0.03937007874015748
    Public Const InchesPerCentimeter As Double = 0.39370078740157477
    Public Const InchesPerMeter As Double = 39.37007874015748
    Public Const FeetPerMeter As Double = 3.280839895013123
    Public Const AcresPerSquareMile As Double = 640.0
    Public Const HectaresPerSquareKilometer As Double = 100.0
    Public Const SquareMetersPerSquareKilometer As Double = 1000000.0
    Public Const SquareFeetPerSquareMeter As Double = 10.76391041670972
    Public Const SquareFeetPerSquareMile As Double = 27878400.0
    Public Const SquareFeetPerAcre As Double = 43560.0
    Public Const SquareFeetPerHectare As Double = 107639.10416709722
    Public Const SquareFeetPerSquareKilometer As Double = 10763910.416709721
    Public Const SquareMetersPerSquareFoot As Double = 0.09290304
    Public Const SquareMetersPerHectare As Double = 10000.0
    Public Const SquareMetersPerAcre As Double = 4046.8564224000006
    Public Const SquareMetersPerSquareMile As Double = 2589988.1103360006
    Public Const SquareKilometersPerSquareMile As Double = 2.5899881103360003
    Public Const SquareKilometersPerAcre As Double = 0.0040468564224
    Public Const HectaresPerSquareMile As Double = 258.9988110336
    Public Const HectaresPerAcre As Double = 0.40468564224000003
    Public Const AcresPerHectare As Double = 2.471053814671653
    Public Const AcresPerSquareKilometer As Double = 247.10538146716533
    Public Const MillilitersPerLiter As Double = 1000.0
    Public Const LitersPerCubicMeter As Double = 1000.0
    Public Const LitersPerQuart As Double = 0.9463529
    Public Const LitersPerGallon As Double = 3.7854116
    Public Const LitersPerCubicFoot As Double = 28.316846592000008
    Public Const LitersPerMegaLiter As Double = 1000000.0
    Public Const OneLiter As Double = 0.001
    Public Const QuartsPerLiter As Double = 1.0566882607957349
    Public Const GallonsPerLiter As Double = 0.2641720651989337
    Public Const GallonsPerCubicFoot As Double = 7.48051984413003
    Public Const GallonsPerCubicMeter As Double = 264.1720651989337
    Public Const OneGallon As Double = 0.0037854116000000004
    Public Const CubicFeetPerCubicMeter As Double = 35.31466672148858
    Public Const CubicFeetPerLiter As Double = 0.03531466672148858
    Public Const CubicMetersPerLiter As Double = 0.001
    Public Const CubicMetersPerGallon As Double = 0.0037854116000000004
    Public Const CubicMetersPerCubicFoot As Double = 0.02831684659200001
    Public Const CubicMetersPerMegaLiter As Double = 1000.0
    Public Const CubicMetersPerAcreFt As Double = 1233.4818375475204
    ''' <summary>
    ''' AcreFt holds 43560, the number of cubic feet in one acre-foot (one acre of 43560 ft² at one
    ''' foot deep). It is a volume in cubic feet, unlike CubicMetersPerAcreFt, which is in cubic
    ''' meters.
    ''' </summary>
    Public Const AcreFt As Double = 43560.0
    Public Const AcreFeetPerCubicMeter As Double = 0.0008107131937899123
    Public Const MegaLitersPerAcreFt As Double = 1.2334818375475205
    Public Const CubicMeterPerSecond As Double = 1.0
    Public Const LiterPerSecond As Double = 0.001
    Public Const GallonPerSecond As Double = 0.0037854116000000004
    ''' <summary>
    ''' Seconds are the internal time unit, so the span constants from OneSecond to OneWeek are
    ''' counts of seconds: OneHour is 3600 and OneWeek is 7 × 86400 = 604800.
    ''' </summary>
    Public Const SecondsPerMinute As Double = 60.0
    Public Const MinutesPerHour As Double = 60.0
    Public Const HoursPerDay As Double = 24.0
    Public Const SecondsPerHour As Double = 3600.0
    Public Const SecondsPerDay As Double = 86400.0
    Public Const MinutesPerDay As Double = 1440.0
    Public Const OneSecond As Double = 1.0
    Public Const TenSeconds As Double = 10.0
    Public Const OneMinute As Double = 60.0
    Public Const TwoMinutes As Double = 120.0
    Public Const ThreeMinutes As Double = 180.0
    Public Const FourMinutes As Double = 240.0
    Public Const FiveMinutes As Double = 300.0
    Public Const TenMinutes As Double = 600.0
    Public Const TwentyMinutes As Double = 1200.0
    Public Const ThirtyMinutes As Double = 1800.0
    Public Const OneHour As Double = 3600.0
    Public Const TwoHours As Double = 7200.0
    Public Const ThreeHours As Double = 10800.0
    Public Const FourHours As Double = 14400.0
    Public Const FiveHours As Double = 18000.0
    Public Const TenHours As Double = 36000.0
    Public Const OneDay As Double = 86400.0
    Public Const OneWeek As Double = 604800.0
    ''' <summary>
    ''' The mass ratios start from the pound of 0.45359237 kg, and the rest follow from it:
    ''' 453.59237 g ÷ 16 = 28.349523125 g per ounce, which is GramsPerOunce.
    ''' </summary>
    Public Const KilogramsPerPound As Double = 0.45359237
    Public Const GramsPerKilogram As Double = 1000.0
    Public Const OuncesPerPound As Double = 16.0
    Public Const GramsPerPound As Double = 453.59237
    Public Const GramsPerOunce As Double = 28.349523125
    Public Const OuncesPerGram As Double = 0.035273961949580414
    Public Const OuncesPerKilogram As Double = 35.27396194958041
    Public Const PoundsPerKilogram As Double = 2.2046226218487757
    Public Const PoundsPerGram As Double = 0.002204622621848776
    Public Const PoundsPerOunce As Double = 0.0625
    Public Const KilogramsPerGram As Double = 0.001
    Public Const KilogramsPerOunce As Double = 0.028349523125
    Public Const MassDensityOfWater As Double = 1000.0
    ''' <summary>
    ''' These compound ratios convert a whole per-volume, per-area or per-length quantity in one
    ''' multiplication. For example, 1 lb/ft³ is 16.018 kg/m³, the factor SiMassDensity uses.
    ''' </summary>
    Public Const KilogramsPerCubicMeterPerPoundPerCubicFoot As Double = 16.018463373960135
    Public Const PoundsPerCubicFootPerKilogramPerCubicMeter As Double = 0.06242796057614463
    Public Const KilogramsPerSquareMeterPerPoundPerSquareFoot As Double = 4.88242763638305
    Public Const PoundsPerSquareFootPerKilogramPerSquareMeter As Double = 0.2048161436225217
    Public Const KilogramsPerMeterPerPoundPerFoot As Double = 1.4881639435695537
    Public Const PoundsPerFootPerKilogramPerMeter As Double = 0.6719689751395069
    ''' <summary>
    ''' Pascal (N/m²) ratios: 1 lbf/ft² is 47.88 Pa and 1 psi is 6894.76 Pa, and the next two
    ''' constants are their reciprocals.
    ''' </summary>
    Public Const PascalsPerPoundForcePerSquareFoot As Double = 47.88026
    Public Const PascalsPerPsi As Double = 6894.75744
    Public Const PoundsForcePerSquareFootPerPascal As Double = 0.02088543378837124
    Public Const PsiPerPascal As Double = 0.00014503773464146695
    ''' <summary>
    ''' One short ton is 2000 lb, which is 0.90718 metric tons. SiTons and UnitTons convert between
    ''' the two with the pair of ratios below.
    ''' </summary>
    Public Const PoundsPerMetricTon As Double = 2204.6226218487755
    Public Const PoundsPerShortTon As Double = 2000.0
    Public Const MetricTonsPerShortTon As Double = 0.9071847400000002
    Public Const ShortTonsPerMetricTon As Double = 1.1023113109243878
    Public Const MetricTonsPerHectarePerShortTonPerAcre As Double = 2.241702312388912
    Public Const ShortTonsPerAcrePerMetricTonPerHectare As Double = 0.44608956080985224
    ''' <summary>
    ''' Physical constants in SI units: gravity in m/s², the gravitational constant in m³/(kg·s²),
    ''' and a dimensionless specific gravity.
    ''' </summary>
    Public Const AccelerationDueToGravity As Double = 9.80665
    Public Const GravitationalConstant As Double = 6.67428E-11
    Public Const SpecificGravityOfSand As Double = 2.65

    ''' <summary>
    ''' Names shown for the unit systems, in UnitSystems order so that index 0 is Metric and index 1
    ''' is English.
    ''' </summary>
    Public UnitSystemSelections() As String = {"Metric", "English"}

    ''' <summary>
    ''' The plain DefaultXxx constants below repeat the metric choices, which matches
    ''' DefaultUnitSystem being Metric.
    ''' </summary>
    Public Const DefaultUnitSystem As UnitSystems = UnitSystems.Metric

    ''' <summary>
    ''' Because DepthLow is Millimeters, depth and shape default to mm in the metric system and to
    ''' inches in the English system.
    ''' </summary>
    Public Const DefaultMetricDepthUnits As Units = Units.DepthLow
    Public Const DefaultEnglishDepthUnits As Units = Units.Inches
    Public Const DefaultDepthUnits As Units = Units.DepthLow
    Public Const DefaultMetricShapeUnits As Units = Units.DepthLow
    Public Const DefaultEnglishShapeUnits As Units = Units.Inches
    Public Const DefaultShapeUnits As Units = Units.DepthLow

    ''' <summary>
    ''' Flow defaults are liters per second in the metric system and cubic feet per second
    ''' (FlowRateEnglishLow) in the English system.
    ''' </summary>
    Public Const DefaultMetricFlowRateUnits As Units = Units.Lps
    Public Const DefaultEnglishFlowRateUnits As Units = Units.Cfs
    Public Const DefaultFlowRateUnits As Units = Units.Lps

    Public Const DefaultSideSlopeUnits As Units = Units.HorzPerVert

    Public Const DefaultMetricSlopeUnits As Units = Units.MetersPerMeter
    Public Const DefaultEnglishSlopeUnits As Units = Units.FeetPerFoot
    ''' <summary>
    ''' SlopeLow is MetersPerMeter, so DefaultSlopeUnits equals DefaultMetricSlopeUnits.
    ''' </summary>
    Public Const DefaultSlopeUnits As Units = Units.SlopeLow

    ''' <summary>
    ''' Unlike the defaults above, this is a writable field rather than a Const, so other code can
    ''' change it at run time.
    ''' </summary>
    Public DefaultTimeUnits As Units = Units.Hours

    'This is a utility to convert older "deprecated" text representation 
    'to the better current UnitsText units
    Public Function ReconcileDeprecatedUnits(ByVal _unitsText As String) As String
        ' Only whole-string matches are replaced here. A legacy label with extra characters, such
        ' as "lps " with a trailing space, falls through to Case Else.
        Select Case _unitsText
            Case "cms"
                Return "m³/s"
            Case "lps"
                Return "l/s"
            Case "lpm"
                Return "l/m"
            Case "sec"
                Return "s"
            Case "gm/sec"
                Return "g/s"
            ' Any text that is not one of the five legacy labels keeps everything except its ^2
            ' and ^3 markers, so "m^3/s" becomes "m³/s". Text already in the current form passes
            ' through unchanged, so calling this twice gives the same result as calling it once.
            Case Else
                ' replace "^2" and "^3" with new superscripts
                _unitsText = _unitsText.Replace("^2", "²")
                _unitsText = _unitsText.Replace("^3", "³")
                Return _unitsText
        End Select
    End Function

    ''' <summary>
    ''' Parses a unit label into its Units member. It first normalises legacy spellings, then scans
    ''' UnitsText and casts the matching index back to Units. For example, "cms" becomes "m³/s",
    ''' which is found at index 34, so the result is Cms.
    ''' </summary>
    Public Function UnitsFromString(ByVal _unitsText As String) As Units
        _unitsText = ReconcileDeprecatedUnits(_unitsText)

        ' The cast back to Units works only because each table index equals an enum value, which
        ' is why the table order must follow the enum.
        For i As Integer = 0 To UnitsText.Length - 1
            If _unitsText = UnitsText(i) Then
                Return CType(i, Units)
            End If
        Next

        ' A label missing from the table yields Text rather than an error, so callers cannot tell
        ' an unknown label from the "text" label itself.
        Return Units.Text
    End Function

    ''' <summary>
    ''' Works like the one-argument overload, but accepts only labels that appear in _unitsStrings,
    ''' such as a family list from UnitStrings. With {"m", "ft"}, the text "ft" gives Feet, while
    ''' "mm" gives Text even though mm is a known unit.
    ''' </summary>
    Public Function UnitsFromString(ByVal _unitsText As String, _
                                ByVal _unitsStrings As String()) As Units
        _unitsText = ReconcileDeprecatedUnits(_unitsText)

        ' The comparison uses the already reconciled text, so a legacy spelling such as "lps"
        ' still matches a list that contains "l/s".
        For i As Integer = 0 To _unitsStrings.Length - 1
            If _unitsText = _unitsStrings(i) Then
                ' The one-argument overload reconciles the text a second time, which leaves it
                ' unchanged, and then finds the member's position in the full table.
                Return UnitsFromString(_unitsText)
            End If
        Next

        ' Text doubles as the rejection value here as well.
        Return Units.Text
    End Function

    ''' <summary>
    ''' Returns the labels of every unit in the same family as _units, in enum order, by finding
    ''' that family's Low and High bounds and copying that slice of UnitsText. For example,
    ''' Units.Inches lies in DepthLow..DepthHigh (4 to 6), so the result is {"mm", "cm", "in"}.
    ''' </summary>
    Public Function UnitStrings(ByVal _units As Units) As String()
        Dim _lowUnits As Integer
        Dim _highUnits As Integer

        ' Cases are tested top to bottom, but the family ranges do not overlap, so at most one
        ' case matches.
        Select Case _units
            Case Units.None
                _lowUnits = Units.None
                _highUnits = Units.None

            Case Units.Text
                _lowUnits = Units.Text
                _highUnits = Units.Text

            Case Units.LengthLow To Units.LengthHigh
                _lowUnits = Units.LengthLow
                _highUnits = Units.LengthHigh

            Case Units.DepthLow To Units.DepthHigh
                _lowUnits = Units.DepthLow
                _highUnits = Units.DepthHigh

            Case Units.ParticleLow To Units.ParticleHigh
                _lowUnits = Units.ParticleLow
                _highUnits = Units.ParticleHigh

            Case Units.AreaLow To Units.AreaHigh
                _lowUnits = Units.AreaLow
                _highUnits = Units.AreaHigh

            Case Units.SideSlopeLow To Units.SideSlopeHigh
                _lowUnits = Units.SideSlopeLow
                _highUnits = Units.SideSlopeHigh

            Case Units.SlopeLow To Units.SlopeHigh
                _lowUnits = Units.SlopeLow
                _highUnits = Units.SlopeHigh

            Case Units.VelocityLow To Units.VelocityHigh
                _lowUnits = Units.VelocityLow
                _highUnits = Units.VelocityHigh

            Case Units.FlowRateLow To Units.FlowRateHigh
                _lowUnits = Units.FlowRateLow
                _highUnits = Units.FlowRateHigh

            Case Units.WaterCostLow To Units.WaterCostAreaHigh
                _lowUnits = Units.WaterCostLow
                _highUnits = Units.WaterCostAreaHigh

            Case Units.WaterCostVolumeLow To Units.WaterCostVolumeHigh
                _lowUnits = Units.WaterCostVolumeLow
                _highUnits = Units.WaterCostVolumeHigh

            Case Units.TimeLow To Units.TimeHigh
                _lowUnits = Units.TimeLow
                _highUnits = Units.TimeHigh

            Case Units.DragLow To Units.DragHigh
                _lowUnits = Units.DragLow
                _highUnits = Units.DragHigh

            Case Units.PercentLow To Units.PercentHigh
                _lowUnits = Units.PercentLow
                _highUnits = Units.PercentHigh

            Case Units.VolumeLow To Units.VolumeHigh
                _lowUnits = Units.VolumeLow
                _highUnits = Units.VolumeHigh

            Case Units.CapacityLow To Units.CapacityHigh
                _lowUnits = Units.CapacityLow
                _highUnits = Units.CapacityHigh

            Case Units.MassLow To Units.MassHigh
                _lowUnits = Units.MassLow
                _highUnits = Units.MassHigh

            Case Units.FlowRateMassLow To Units.FlowRateMassHigh
                _lowUnits = Units.FlowRateMassLow
                _highUnits = Units.FlowRateMassHigh

            Case Units.KinematicViscosityLow To Units.KinematicViscosityHigh
                _lowUnits = Units.KinematicViscosityLow
                _highUnits = Units.KinematicViscosityHigh

            Case Units.MassDensityLow To Units.MassDensityHigh
                _lowUnits = Units.MassDensityLow
                _highUnits = Units.MassDensityHigh

            Case Units.MassAreaLow To Units.MassAreaHigh
                _lowUnits = Units.MassAreaLow
                _highUnits = Units.MassAreaHigh

            Case Units.MassLengthLow To Units.MassLengthHigh
                _lowUnits = Units.MassLengthLow
                _highUnits = Units.MassLengthHigh

            Case Units.PressureLow To Units.PressureHigh
                _lowUnits = Units.PressureLow
                _highUnits = Units.PressureHigh

            Case Units.TonsLow To Units.TonsHigh
                _lowUnits = Units.TonsLow
                _highUnits = Units.TonsHigh

            Case Units.TonsAreaLow To Units.TonsAreaHigh
                _lowUnits = Units.TonsAreaLow
                _highUnits = Units.TonsAreaHigh

            Case Units.ConcentrationLow To Units.ConcentrationHigh
                _lowUnits = Units.ConcentrationLow
                _highUnits = Units.ConcentrationHigh

            Case Units.TemperatureLow To Units.TemperatureHigh
                _lowUnits = Units.TemperatureLow
                _highUnits = Units.TemperatureHigh

            Case Units.SlownessLow To Units.SlownessHigh
                _lowUnits = Units.SlownessLow
                _highUnits = Units.SlownessHigh

            Case Units.KostiakovLow To Units.KostiakovHigh
                _lowUnits = Units.KostiakovLow
                _highUnits = Units.KostiakovHigh

            Case Units.ConcentrationLengthLow To Units.ConcentrationLengthHigh
                _lowUnits = Units.ConcentrationLengthLow
                _highUnits = Units.ConcentrationLengthHigh

            Case Units.FractionLow To Units.FractionHigh
                _lowUnits = Units.FractionLow
                _highUnits = Units.FractionHigh

            ' Values outside every family, such as LowLimit and HighLimit, get the whole table,
            ' indices 0 to 83.
            Case Else
                _lowUnits = 0
                _highUnits = UnitsText.Length - 1
        End Select

        ' VB array bounds are inclusive, so this allocates High − Low + 1 slots. A one-member
        ' family such as Percent gets a single slot.
        Dim _unitsArray(_highUnits - _lowUnits) As String

        ' Subtracting the family's Low value shifts its first member to slot 0, so Inches (6)
        ' lands in slot 2 of the depth list.
        For i As Integer = _lowUnits To _highUnits
            _unitsArray(i - _lowUnits) = UnitsText(i)
        Next

        Return _unitsArray
    End Function

    ''' <summary>
    ''' Maps any member to the Low member of its family: Feet becomes Meters, Hours becomes Seconds,
    ''' Inches becomes DepthLow (Millimeters), and DollarsPerAcre becomes DollarsPerHectare. Values
    ''' that match no case, such as LowLimit and HighLimit, come back unchanged. SiHeading relies on
    ''' this mapping to relabel headings.
    ''' </summary>
    Public Function SiUnits(ByVal _units As Units) As Units
        Select Case _units
            Case Units.None : _units = Units.None
            Case Units.Text : _units = Units.Text

            Case Units.PercentLow To Units.PercentHigh : _units = Units.PercentLow
            Case Units.LengthLow To Units.LengthHigh : _units = Units.LengthLow
            Case Units.DepthLow To Units.DepthHigh : _units = Units.DepthLow
            Case Units.ParticleLow To Units.ParticleHigh : _units = Units.ParticleLow

            Case Units.SideSlopeLow To Units.SideSlopeHigh : _units = Units.SideSlopeLow
            Case Units.SlopeLow To Units.SlopeHigh : _units = Units.SlopeLow
            Case Units.TimeLow To Units.TimeHigh : _units = Units.TimeLow
            Case Units.VelocityLow To Units.VelocityHigh : _units = Units.VelocityLow
            Case Units.WaterCostLow To Units.WaterCostAreaHigh : _units = Units.WaterCostLow
            Case Units.WaterCostVolumeLow To Units.WaterCostVolumeHigh : _units = Units.WaterCostVolumeLow
            Case Units.FlowRateLow To Units.FlowRateHigh : _units = Units.FlowRateLow

            Case Units.DragLow To Units.DragHigh : _units = Units.DragLow
            Case Units.AreaLow To Units.AreaHigh : _units = Units.AreaLow
            Case Units.VolumeLow To Units.VolumeHigh : _units = Units.VolumeLow
            Case Units.CapacityLow To Units.CapacityHigh : _units = Units.CapacityLow

            Case Units.MassLow To Units.MassHigh : _units = Units.MassLow
            Case Units.FlowRateMassLow To Units.FlowRateMassHigh : _units = Units.FlowRateMassLow
            Case Units.KinematicViscosityLow To Units.KinematicViscosityHigh : _units = Units.KinematicViscosityLow
            Case Units.MassDensityLow To Units.MassDensityHigh : _units = Units.MassDensityLow
            Case Units.MassAreaLow To Units.MassAreaHigh : _units = Units.MassAreaLow
            Case Units.MassLengthLow To Units.MassLengthHigh : _units = Units.MassLengthLow
            Case Units.PressureLow To Units.PressureHigh : _units = Units.PressureLow
            Case Units.TonsLow To Units.TonsHigh : _units = Units.TonsLow
            Case Units.TonsAreaLow To Units.TonsAreaHigh : _units = Units.TonsAreaLow
            Case Units.ConcentrationLow To Units.ConcentrationHigh : _units = Units.ConcentrationLow

            Case Units.TemperatureLow To Units.TemperatureHigh : _units = Units.TemperatureLow
            Case Units.SlownessLow To Units.SlownessHigh : _units = Units.SlownessLow
            Case Units.KostiakovLow To Units.KostiakovHigh : _units = Units.KostiakovLow
            Case Units.ConcentrationLengthLow To Units.ConcentrationLengthHigh : _units = Units.ConcentrationLengthLow
            Case Units.FractionLow To Units.FractionHigh : _units = Units.FractionLow
        End Select

        Return _units
    End Function

#Region "Length"
    ''' <summary>
    ''' Feet are multiplied by MetersPerFoot, so 10 ft becomes 3.048 m. Meters, and any unit outside
    ''' the length family, come back unchanged, so passing a depth unit here does no conversion.
    ''' </summary>
    Public Function SiLength(ByVal _unitLength As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.LengthLow
                Return _unitLength
            Case Units.Feet
                Return _unitLength * MetersPerFoot
            Case Else
                Return _unitLength
        End Select
    End Function

    ''' <summary>
    ''' Inverse of SiLength: meters times FeetPerMeter gives feet, so 3.048 m becomes 10 ft.
    ''' </summary>
    Public Function UnitLength(ByVal _siLength As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.LengthLow
                Return _siLength
            Case Units.Feet
                Return _siLength * FeetPerMeter
            Case Else
                Return _siLength
        End Select
    End Function

    ''' <summary>
    ''' Converts to the LengthUnits that the UnitsSystem.Instance() object reports at the moment of
    ''' the call, so the same SI value can give different results once that setting changes.
    ''' </summary>
    Public Function UnitLength(ByVal _siLength As Double) As Double
        Dim _units As Units

        Dim _units_System As UnitsSystem = UnitsSystem.Instance()
        _units = _units_System.LengthUnits

        Return UnitLength(_siLength, _units)
    End Function
#End Region

#Region "FlowArea, Area"
    ''' <summary>
    ''' Handles only m² and ft²: 10.7639 ft² become 1 m². Every other area unit, including acres and
    ''' hectares, passes through unchanged, which is why SiValue sends only these two members here.
    ''' </summary>
    Public Function SiFlowArea(ByVal _unitArea As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.AreaLow
                Return _unitArea
            Case Units.SquareFeet
                Return _unitArea / SquareFeetPerSquareMeter
            Case Else
                Return _unitArea
        End Select
    End Function

    ''' <summary>
    ''' Inverse of SiFlowArea: square meters are multiplied by SquareFeetPerSquareMeter, and any
    ''' other unit passes through.
    ''' </summary>
    Public Function UnitFlowArea(ByVal _siArea As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.AreaLow
                Return _siArea
            Case Units.SquareFeet
                Return _siArea * SquareFeetPerSquareMeter
            Case Else
                Return _siArea
        End Select
    End Function

    ''' <summary>
    ''' Converts any area unit to square meters with one or two factors. Acres go through hectares:
    ''' 1 acre × 10000 ÷ 2.47105 ≈ 4046.86 m². Square miles go through square feet: 1 mi² ÷ 10.7639
    ''' × 27,878,400 ≈ 2,589,988 m².
    ''' </summary>
    Public Function SiArea(ByVal _unitArea As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.AreaLow
                Return _unitArea
            Case Units.SquareKilometers
                Return _unitArea * SquareMetersPerSquareKilometer
            Case Units.SquareFeet
                Return _unitArea / SquareFeetPerSquareMeter
            Case Units.SquareMiles
                Return _unitArea / SquareFeetPerSquareMeter * SquareFeetPerSquareMile
            Case Units.Hectares
                Return _unitArea * SquareMetersPerHectare
            Case Units.Acres
                Return _unitArea * SquareMetersPerHectare / AcresPerHectare
            Case Else
                Return _unitArea
        End Select
    End Function

    ''' <summary>
    ''' Inverse of SiArea, taking the same routes in reverse. For example, 20,000 m² ÷ 10,000 gives
    ''' 2 ha, and 20,000 × 2.47105 ÷ 10,000 gives about 4.94 acres.
    ''' </summary>
    Public Function UnitArea(ByVal _siArea As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.AreaLow
                Return _siArea
            Case Units.SquareKilometers
                Return _siArea / SquareMetersPerSquareKilometer
            Case Units.SquareFeet
                Return _siArea * SquareFeetPerSquareMeter
            Case Units.SquareMiles
                Return _siArea / SquareFeetPerSquareMile * SquareFeetPerSquareMeter
            Case Units.Hectares
                Return _siArea / SquareMetersPerHectare
            Case Units.Acres
                Return _siArea * AcresPerHectare / SquareMetersPerHectare
            Case Else
                Return _siArea
        End Select
    End Function
#End Region

#Region "Depth"
    ''' <summary>
    ''' Accepts the three depth units and also the two length units, so a value in meters or feet
    ''' can be passed with its own unit, and every case ends in meters. For example, 25.4 mm ÷ 1000
    ''' = 0.0254 m, and 1 in ÷ 39.37 gives the same 0.0254 m.
    ''' </summary>
    Public Function SiDepth(ByVal _unitDepth As Double, ByVal _units As Units) As Double
        Select Case _units

            Case Units.LengthLow '  m
                Return _unitDepth
            Case Units.DepthLow '  mm
                Return _unitDepth / MillimetersPerMeter
            Case Units.Centimeters
                Return _unitDepth / CentimetersPerMeter
            Case Units.Feet
                Return _unitDepth / FeetPerMeter
            Case Units.Inches
                Return _unitDepth / InchesPerMeter
            Case Else
                Return _unitDepth
        End Select
    End Function

    ''' <summary>
    ''' Inverse of SiDepth: meters are multiplied by the matching per-meter constant, so 0.05 m
    ''' becomes 50 mm, 5 cm or about 1.97 in.
    ''' </summary>
    Public Function UnitDepth(ByVal _siDepth As Double, ByVal _units As Units) As Double
        Select Case _units

            Case Units.LengthLow '  m
                Return _siDepth
            Case Units.DepthLow '  mm
                Return _siDepth * MillimetersPerMeter
            Case Units.Centimeters
                Return _siDepth * CentimetersPerMeter
            Case Units.Feet
                Return _siDepth * FeetPerMeter
            Case Units.Inches
                Return _siDepth * InchesPerMeter
            Case Else
                Return _siDepth
        End Select
    End Function
#End Region

#Region "Particle"
    ''' <summary>
    ''' Microns are the only particle unit: 50 microns ÷ 1,000,000 = 0.00005 m, which is the value
    ''' of FiftyMicrons. The literal 1000000 equals MicronsPerMeter.
    ''' </summary>
    Public Function SiParticle(ByVal _unitParticle As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.ParticleLow
                Return _unitParticle / 1000000
            Case Else
                Return _unitParticle
        End Select
    End Function

    ''' <summary>
    ''' Inverse: 0.000008 m × 1,000,000 = 8 microns.
    ''' </summary>
    Public Function UnitParticle(ByVal _siParticle As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.ParticleLow
                Return _siParticle * 1000000
            Case Else
                Return _siParticle
        End Select
    End Function
#End Region

#Region "Slope"
    ''' <summary>
    ''' Slopes are stored as a plain rise-over-run ratio, which is the same in both systems. So m/m
    ''' and ft/ft pass through, and the per-100 units are divided by 100: 2 ft/100ft becomes 0.02.
    ''' Through their aliases, Case SlopeLow matches MetersPerMeter and Case SlopeEnglishLow matches
    ''' FeetPerFoot.
    ''' </summary>
    Public Function SiSlope(ByVal _unitSlope As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.SlopeLow
                Return _unitSlope

            Case Units.MetersPer100Meters
                Return _unitSlope / 100.0#

            Case Units.SlopeEnglishLow
                Return _unitSlope

            Case Units.FeetPer100Feet
                Return _unitSlope / 100.0#

            Case Else
                Return _unitSlope
        End Select
    End Function

    ''' <summary>
    ''' Inverse: the ratio 0.02 × 100 gives 2 m/100m or 2 ft/100ft.
    ''' </summary>
    Public Function UnitSlope(ByVal _siSlope As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.SlopeLow
                Return _siSlope

            Case Units.MetersPer100Meters
                Return _siSlope * 100.0#

            Case Units.SlopeEnglishLow
                Return _siSlope

            Case Units.FeetPer100Feet
                Return _siSlope * 100.0#

            Case Else
                Return _siSlope
        End Select
    End Function
#End Region

#Region "Percent"
    ''' <summary>
    ''' Percentage is the only member of its family, and it is stored as a fraction: 25 % becomes
    ''' 0.25.
    ''' </summary>
    Public Function SiPercent(ByVal _unitPercent As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.PercentLow
                Return _unitPercent / 100.0#

            Case Else
                Return _unitPercent
        End Select
    End Function

    ''' <summary>
    ''' Inverse: the fraction 0.25 is shown as 25.
    ''' </summary>
    Public Function UnitPercent(ByVal _siPercent As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.PercentLow
                Return _siPercent * 100.0#

            Case Else
                Return _siPercent
        End Select
    End Function


#End Region

#Region "Time"
    ''' <summary>
    ''' Case SystemTimeLow is Minutes, multiplied by the literal 60, which equals SecondsPerMinute.
    ''' Hours use SecondsPerHour, so 1.5 hr becomes 5400 s.
    ''' </summary>
    Public Function SiTime(ByVal _unitTime As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.TimeLow
                Return _unitTime
            Case Units.SystemTimeLow
                Return _unitTime * 60.0#
            Case Units.Hours
                Return _unitTime * SecondsPerHour
            Case Else
                Return _unitTime
        End Select
    End Function

    ''' <summary>
    ''' Inverse: 5400 s ÷ 3600 gives 1.5 hr, and 5400 s ÷ 60 gives 90 min.
    ''' </summary>
    Public Function UnitTime(ByVal _siTime As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.TimeLow
                Return _siTime
            Case Units.SystemTimeLow
                Return _siTime / 60.0#
            Case Units.Hours
                Return _siTime / SecondsPerHour
            Case Else
                Return _siTime
        End Select
    End Function

    ''' <summary>
    ''' Uses the TimeUnits that UnitsSystem.Instance() reports at the moment of the call.
    ''' </summary>
    Public Function UnitTime(ByVal _siTime As Double) As Double
        Dim _units As Units

        Dim _units_System As UnitsSystem = UnitsSystem.Instance()
        _units = _units_System.TimeUnits

        Return UnitTime(_siTime, _units)
    End Function
#End Region

#Region "Velocity"
    ''' <summary>
    ''' Each unit is first scaled to meters, then divided by its time base in seconds. For example,
    ''' 36 mm/hr × 0.001 ÷ 3600 = 0.00001 m/s, and 1 in/hr × 0.0254 ÷ 3600 ≈ 0.00000706 m/s. Case
    ''' VelocityEnglishLow is InchesPerMinute.
    ''' </summary>
    Public Function SiVelocity(ByVal _unitVelocity As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.VelocityLow ' m/sec
                Return _unitVelocity
            Case Units.MillimetersPerMinute 'mm/min
                Return _unitVelocity * MetersPerMillimeter / 60.0#
            Case Units.MillimetersPerHour 'mm/hr
                Return _unitVelocity * MetersPerMillimeter / 3600.0#
            Case Units.CentimetersPerHour 'cm/hr
                Return _unitVelocity * MetersPerCentimeter / 3600.0#
            Case Units.MetersPerHour 'm/hr
                Return _unitVelocity / 3600.0#
            Case Units.VelocityEnglishLow 'in/min
                Return _unitVelocity * MetersPerInch / 60.0#
            Case Units.InchesPerHour ' in/hr
                Return _unitVelocity * MetersPerInch / 3600.0#
            Case Units.FeetPerHour 'ft/hr
                Return _unitVelocity * MetersPerFoot / 3600.0#

            Case Else
                Return _unitVelocity
        End Select
    End Function

    ''' <summary>
    ''' Inverse: 0.00001 m/s × 1000 × 3600 = 36 mm/hr.
    ''' </summary>
    Public Function UnitVelocity(ByVal _siVelocity As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.VelocityLow ' m/sec
                Return _siVelocity
            Case Units.MillimetersPerMinute 'mm/min
                Return _siVelocity * MillimetersPerMeter * 60.0#
            Case Units.MillimetersPerHour 'mm/hr
                Return _siVelocity * MillimetersPerMeter * 3600.0#
            Case Units.CentimetersPerHour 'cm/hr
                Return _siVelocity * CentimetersPerMeter * 3600.0#
            Case Units.MetersPerHour 'm/hr
                Return _siVelocity * 3600.0#
            Case Units.VelocityEnglishLow 'in/min
                Return _siVelocity * InchesPerMeter * 60.0#
            Case Units.InchesPerHour ' in/hr
                Return _siVelocity * InchesPerMeter * 3600.0#
            Case Units.FeetPerHour 'ft/hr
                Return _siVelocity * FeetPerMeter * 3600.0#

            Case Else
                Return _siVelocity
        End Select
    End Function
#End Region

#Region "WaterCost"
    ''' <summary>
    ''' The SI basis for area cost is dollars per hectare, not per square meter. A cost per acre is
    ''' divided by HectaresPerAcre (0.40469), so $100/acre becomes about $247.11/ha.
    ''' </summary>
    Public Function SiWaterCostArea(ByVal _unitCost As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.WaterCostLow
                Return _unitCost

            Case Units.DollarsPerAcre
                Return _unitCost / HectaresPerAcre

            Case Else
                Return _unitCost
        End Select
    End Function

    ''' <summary>
    ''' Inverse: $247.11/ha × 0.40469 gives back about $100/acre.
    ''' </summary>
    Public Function UnitWaterCostArea(ByVal _siCost As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.WaterCostLow
                Return _siCost

            Case Units.DollarsPerAcre
                Return _siCost * HectaresPerAcre

            Case Else
                Return _siCost
        End Select
    End Function

    ''' <summary>
    ''' The SI basis for volume cost is dollars per megaliter. One acre-foot is 1.23348 ML, so
    ''' $123.35 per acre-foot becomes about $100/ML.
    ''' </summary>
    Public Function SiWaterCostVolume(ByVal _unitCost As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.WaterCostVolumeLow
                Return _unitCost

            Case Units.DollarsPerAcreFoot
                Return _unitCost / MegaLitersPerAcreFt

            Case Else
                Return _unitCost
        End Select
    End Function

    ''' <summary>
    ''' Inverse: $100/ML × 1.23348 gives about $123.35 per acre-foot.
    ''' </summary>
    Public Function UnitWaterCostVolume(ByVal _siCost As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.WaterCostVolumeLow
                Return _siCost

            Case Units.DollarsPerAcreFoot
                Return _siCost * MegaLitersPerAcreFt

            Case Else
                Return _siCost
        End Select
    End Function
#End Region

#Region "Volume"
    ''' <summary>
    ''' Cubic meters are the base, and every other unit is multiplied by its size in cubic meters: 1
    ''' acre-foot × 1233.48 = 1233.48 m³, and 2 ML × 1000 = 2000 m³. The liter factor is the literal
    ''' 0.001, which equals CubicMetersPerLiter.
    ''' </summary>
    Public Function SiVolume(ByVal _unitVolume As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.VolumeLow ' m^3
                Return _unitVolume

            Case Units.Liters 'l
                Return _unitVolume * 0.001

            Case Units.CubicFeet
                Return _unitVolume * CubicMetersPerCubicFoot

            Case Units.Gallons
                Return _unitVolume * CubicMetersPerGallon

            Case Units.MegaLiter ' ML
                Return _unitVolume * CubicMetersPerMegaLiter

            Case Units.AcreFeet
                Return _unitVolume * CubicMetersPerAcreFt

            Case Else
                Return _unitVolume
        End Select
    End Function

    ''' <summary>
    ''' Inverse: each unit multiplies by its per-cubic-meter ratio, except megaliters, which divide
    ''' by CubicMetersPerMegaLiter, so 2500 m³ becomes 2.5 ML.
    ''' </summary>
    Public Function UnitVolume(ByVal _siVolume As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.VolumeLow ' m^3
                Return _siVolume

            Case Units.Liters 'l
                Return _siVolume * 1000.0#

            Case Units.CubicFeet
                Return _siVolume * CubicFeetPerCubicMeter

            Case Units.Gallons
                Return _siVolume * GallonsPerCubicMeter

            Case Units.MegaLiter ' ML
                Return _siVolume / CubicMetersPerMegaLiter

            Case Units.AcreFeet
                Return _siVolume * AcreFeetPerCubicMeter

            Case Else
                Return _siVolume
        End Select
    End Function
#End Region

#Region "FlowRate"
    ''' <summary>
    ''' Every flow unit reaches m³/s by way of liters. A cfs value is divided by 1000 and by
    ''' CubicFeetPerLiter, so 1 cfs ≈ 0.0283 m³/s. Per-minute units are also divided by 60, so 1 gpm
    ''' ≈ 0.0000631 m³/s.
    ''' </summary>
    Public Function SiFlowRate(ByVal _unitFlowRate As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.FlowRateLow ' m^3/s
                Return _unitFlowRate

            Case Units.Lps 'l/s
                Return _unitFlowRate / LitersPerCubicMeter

            Case Units.Lpm 'l/m
                Return _unitFlowRate / LitersPerCubicMeter / 60.0#

            Case Units.FlowRateEnglishLow 'CubicFeet
                Return _unitFlowRate / LitersPerCubicMeter / CubicFeetPerLiter

            Case Units.Gpm
                Return _unitFlowRate / LitersPerCubicMeter / GallonsPerLiter / 60.0#

            Case Else
                Return _unitFlowRate
        End Select
    End Function

    ''' <summary>
    ''' Inverse of SiFlowRate; the literal 1000 equals LitersPerCubicMeter. For example, 0.05 m³/s
    ''' becomes 50 l/s or 3000 l/m.
    ''' </summary>
    Public Function UnitFlowRate(ByVal _siFlowRate As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.FlowRateLow ' m^3/s
                Return _siFlowRate

            Case Units.Lps 'l/s
                Return _siFlowRate * 1000.0#

            Case Units.Lpm 'l/m
                Return _siFlowRate * 1000.0# * 60.0#

            Case Units.FlowRateEnglishLow 'cfs
                Return _siFlowRate * 1000.0# * CubicFeetPerLiter

            Case Units.Gpm
                Return _siFlowRate * 1000.0# * GallonsPerLiter * 60.0#

            Case Else
                Return _siFlowRate
        End Select
    End Function

#End Region

#Region "Drag"
    ''' <summary>
    ''' Drag is a per-length quantity, so the factor runs the opposite way to lengths: 1 per foot
    ''' equals 3.2808 per meter.
    ''' </summary>
    Public Function SiDrag(ByVal _unitDrag As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.DragLow
                Return _unitDrag

            Case Units.PerFoot
                Return _unitDrag * FeetPerMeter

            Case Else
                Return _unitDrag
        End Select
    End Function

    ''' <summary>
    ''' Inverse: 3.2808 per meter ÷ FeetPerMeter gives 1 per foot.
    ''' </summary>
    Public Function UnitDrag(ByVal _siDrag As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.DragLow
                Return _siDrag
            Case Units.PerFoot
                Return _siDrag / FeetPerMeter
            Case Else
                Return _siDrag
        End Select
    End Function
#End Region

#Region "Capacity"
    ''' <summary>
    ''' Both capacity units reduce to the same dimensionless ratio: 100 mm/m ÷ 1000 and 1.2 in/ft ÷
    ''' 12 each give 0.1. Case CapacityLow is MillimetersPerMeter.
    ''' </summary>
    Public Function SiCapacity(ByVal _unitCapacity As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.CapacityLow
                Return _unitCapacity / MillimetersPerMeter
            Case Units.InchesPerFoot
                Return _unitCapacity / InchesPerFoot
            Case Else
                Return _unitCapacity
        End Select
    End Function

    ''' <summary>
    ''' Inverse: the ratio 0.1 becomes 100 mm/m or 1.2 in/ft.
    ''' </summary>
    Public Function UnitCapacity(ByVal _siCapacity As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.CapacityLow
                Return _siCapacity * MillimetersPerMeter
            Case Units.InchesPerFoot
                Return _siCapacity * InchesPerFoot
            Case Else
                Return _siCapacity
        End Select
    End Function
#End Region

#Region "Mass"
    ''' <summary>
    ''' Kilograms are the base, and Case MassEnglishLow is Pounds. So 2 lb × 0.45359237 = 0.90718
    ''' kg, and 32 oz × 0.02835 gives the same result.
    ''' </summary>
    Public Function SiMass(ByVal _unitMass As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.MassLow ' kgs
                Return _unitMass
            Case Units.Grams
                Return _unitMass * KilogramsPerGram
            Case Units.MassEnglishLow
                Return _unitMass * KilogramsPerPound
            Case Units.Ounces
                Return _unitMass * KilogramsPerOunce
            Case Else
                Return _unitMass
        End Select
    End Function

    ''' <summary>
    ''' Inverse: 1 kg gives 1000 g, 2.20462 lb or 35.274 oz.
    ''' </summary>
    Public Function UnitMass(ByVal _siMass As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.MassLow ' kgs
                Return _siMass
            Case Units.Grams
                Return _siMass * GramsPerKilogram
            Case Units.MassEnglishLow
                Return _siMass * PoundsPerKilogram
            Case Units.Ounces
                Return _siMass * OuncesPerKilogram
            Case Else
                Return _siMass
        End Select
    End Function
#End Region

#Region "FlowRate [Mass]"
    ''' <summary>
    ''' The base is kg/s, and the per-hour units are divided by 3600. So 3600 kg/hr becomes 1 kg/s,
    ''' and 3600 lb/hr becomes 0.45359 kg/s.
    ''' </summary>
    Public Function SiFlowRateMass(ByVal _unitFlowRateMass As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.FlowRateMassLow ' kg/sec
                Return _unitFlowRateMass
            Case Units.KilogramsPerHour ' kg/hr
                Return _unitFlowRateMass / 3600.0#
            Case Units.GramsPerSecond ' gm/sec
                Return _unitFlowRateMass * KilogramsPerGram
            Case Units.FlowMassEnglishLow ' lb/sec
                Return _unitFlowRateMass * KilogramsPerPound
            Case Units.PoundsPerHour ' lb/hr
                Return _unitFlowRateMass * KilogramsPerPound / 3600.0#
            Case Else
                Return _unitFlowRateMass
        End Select
    End Function

    ''' <summary>
    ''' Inverse: 1 kg/s gives 3600 kg/hr, 1000 g/s or about 7936.6 lb/hr.
    ''' </summary>
    Public Function UnitFlowRateMass(ByVal _siFlowRateMass As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.FlowRateMassLow ' kg/sec
                Return _siFlowRateMass
            Case Units.KilogramsPerHour ' kg/hr
                Return _siFlowRateMass * 3600.0#
            Case Units.GramsPerSecond ' gm/sec
                Return _siFlowRateMass * GramsPerKilogram
            Case Units.FlowMassEnglishLow ' lb/sec
                Return _siFlowRateMass * PoundsPerKilogram
            Case Units.PoundsPerHour ' lb/hr
                Return _siFlowRateMass * PoundsPerKilogram * 3600.0#
            Case Else
                Return _siFlowRateMass
        End Select
    End Function
#End Region

#Region "Kinematic Viscosity"
    ''' <summary>
    ''' The family has only m²/s, so both branches return the value unchanged. A new member would
    ''' need its own case here and in UnitKinematicViscosity.
    ''' </summary>
    Public Function SiKinematicViscosity(ByVal _unitViscosity As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.KinematicViscosityLow
                Return _unitViscosity

            Case Else
                Return _unitViscosity
        End Select
    End Function

    ''' <summary>
    ''' Identity for the same reason; keep this in step with SiKinematicViscosity.
    ''' </summary>
    Public Function UnitKinematicViscosity(ByVal _siViscosity As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.KinematicViscosityLow
                Return _siViscosity

            Case Else
                Return _siViscosity
        End Select
    End Function
#End Region

#Region "Mass Density"

    ''' <summary>
    ''' g/l is numerically equal to kg/m³, so the metric member passes through unchanged. The pound
    ''' member is multiplied: 1 lb/ft³ × 16.0185 gives 16.0185 g/l.
    ''' </summary>
    Public Function SiMassDensity(ByVal _unitDensity As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.MassDensityLow
                Return _unitDensity
            Case Units.MassDensityEnglishLow
                Return _unitDensity * KilogramsPerCubicMeterPerPoundPerCubicFoot
            Case Else
                Return _unitDensity
        End Select
    End Function

    ''' <summary>
    ''' Inverse divides by the same factor, so 1000 g/l (MassDensityOfWater) gives about 62.43
    ''' lb/ft³.
    ''' </summary>
    Public Function UnitMassDensity(ByVal _siDensity As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.MassDensityLow
                Return _siDensity
            Case Units.MassDensityEnglishLow
                Return _siDensity / KilogramsPerCubicMeterPerPoundPerCubicFoot
            Case Else
                Return _siDensity
        End Select
    End Function
#End Region

#Region "Mass Area"
    ''' <summary>
    ''' The base is kg/m², so 1 lb/ft² × 4.88243 = 4.88243 kg/m².
    ''' </summary>
    Public Function SiMassArea(ByVal _unitMassArea As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.MassAreaLow
                Return _unitMassArea

            Case Units.MassAreaEnglishLow
                Return _unitMassArea * KilogramsPerSquareMeterPerPoundPerSquareFoot

            Case Else
                Return _unitMassArea
        End Select
    End Function

    ''' <summary>
    ''' Inverse divides by the same factor, so 4.88243 kg/m² gives back 1 lb/ft².
    ''' </summary>
    Public Function UnitMassArea(ByVal _siMassArea As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.MassAreaLow
                Return _siMassArea

            Case Units.MassAreaEnglishLow
                Return _siMassArea / KilogramsPerSquareMeterPerPoundPerSquareFoot

            Case Else
                Return _siMassArea
        End Select
    End Function
#End Region

#Region "Mass Length"
    ''' <summary>
    ''' The base is kg/m. Grams per meter are multiplied by 0.001, and 1 lb/ft × 1.48816 = 1.48816
    ''' kg/m.
    ''' </summary>
    Public Function SiMassLength(ByVal _unitMassLength As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.MassLengthLow
                Return _unitMassLength
            Case Units.GramsPerMeter
                Return _unitMassLength * KilogramsPerGram
            Case Units.MassLengthEnglishLow
                Return _unitMassLength * KilogramsPerMeterPerPoundPerFoot
            Case Else
                Return _unitMassLength
        End Select
    End Function

    ''' <summary>
    ''' Inverse: 1 kg/m gives 1000 g/m or about 0.672 lb/ft.
    ''' </summary>
    Public Function UnitMassLength(ByVal _siMassLength As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.MassLengthLow
                Return _siMassLength
            Case Units.GramsPerMeter
                Return _siMassLength * GramsPerKilogram
            Case Units.MassLengthEnglishLow
                Return _siMassLength / KilogramsPerMeterPerPoundPerFoot
            Case Else
                Return _siMassLength
        End Select
    End Function
#End Region

#Region "Pressure"
    ''' <summary>
    ''' Only N/m² exists in this family, so the conversion is the identity.
    ''' </summary>
    Public Function SiPressure(ByVal _unitPressure As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.PressureLow
                Return _unitPressure

            Case Else
                Return _unitPressure
        End Select
    End Function

    ''' <summary>
    ''' Identity, matching SiPressure.
    ''' </summary>
    Public Function UnitPressure(ByVal _siPressure As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.PressureLow
                Return _siPressure

            Case Else
                Return _siPressure
        End Select
    End Function
#End Region

#Region "Tons"
    ''' <summary>
    ''' The SI basis for tons is the metric ton, not the kilogram: 10 short tons × 0.90718 = 9.0718
    ''' metric tons.
    ''' </summary>
    Public Function SiTons(ByVal _unitTons As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.TonsLow
                Return _unitTons
            Case Units.TonsEnglishLow
                Return _unitTons * MetricTonsPerShortTon
            Case Else
                Return _unitTons
        End Select
    End Function

    ''' <summary>
    ''' Inverse: 9.0718 metric tons × 1.10231 gives back 10 short tons.
    ''' </summary>
    Public Function UnitTons(ByVal _siTons As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.TonsLow
                Return _siTons
            Case Units.TonsEnglishLow
                Return _siTons * ShortTonsPerMetricTon
            Case Else
                Return _siTons
        End Select
    End Function
#End Region

#Region "Tons Area"
    ''' <summary>
    ''' The base is metric tons per hectare, so 1 short ton per acre × 2.2417 = 2.2417 t/ha.
    ''' </summary>
    Public Function SiTonsArea(ByVal _unitTonsArea As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.TonsAreaLow
                Return _unitTonsArea

            Case Units.TonsAreaEnglishLow
                Return _unitTonsArea * MetricTonsPerHectarePerShortTonPerAcre

            Case Else
                Return _unitTonsArea
        End Select
    End Function

    ''' <summary>
    ''' Inverse multiplies by the reciprocal constant 0.44609 rather than dividing, so 2.2417 t/ha
    ''' gives back 1 ton per acre.
    ''' </summary>
    Public Function UnitTonsArea(ByVal _siTonsArea As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.TonsAreaLow
                Return _siTonsArea

            Case Units.TonsAreaEnglishLow
                Return _siTonsArea * ShortTonsPerAcrePerMetricTonPerHectare

            Case Else
                Return _siTonsArea
        End Select
    End Function
#End Region

#Region "Concentration"
    ''' <summary>
    ''' The base is the volume ratio L/L. A mL/L value is divided by MillimetersPerMeter, whose
    ''' value 1000 equals MillilitersPerLiter, so 5 mL/L becomes 0.005. gal/gal is already a volume
    ''' ratio and passes through.
    ''' </summary>
    Public Function SiConcentration(ByVal _unitConcentration As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.ConcentrationLow
                Return _unitConcentration

            Case Units.MillilitersPerLiter
                Return _unitConcentration / MillimetersPerMeter

            Case Units.ConcentrationEnglishLow
                Return _unitConcentration

            Case Else
                Return _unitConcentration
        End Select
    End Function

    ''' <summary>
    ''' Inverse: the ratio 0.005 becomes 5 mL/L.
    ''' </summary>
    Public Function UnitConcentration(ByVal _siConcentration As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.ConcentrationLow
                Return _siConcentration

            Case Units.MillilitersPerLiter
                Return _siConcentration * MillimetersPerMeter

            Case Units.ConcentrationEnglishLow
                Return _siConcentration

            Case Else
                Return _siConcentration
        End Select
    End Function
#End Region

#Region "Concentration Length"
    ''' <summary>
    ''' cm/cm and in/in are both pure ratios, so every branch returns the value unchanged.
    ''' </summary>
    Public Function SiConcentrationLength(ByVal _unitConcentrationLength As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.ConcentrationLengthLow
                Return _unitConcentrationLength

            Case Units.ConcentrationLengthEnglishLow
                Return _unitConcentrationLength

            Case Else
                Return _unitConcentrationLength
        End Select
    End Function

    ''' <summary>
    ''' Identity, matching SiConcentrationLength.
    ''' </summary>
    Public Function UnitConcentrationLength(ByVal _siConcentrationLength As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.ConcentrationLengthLow
                Return _siConcentrationLength

            Case Units.ConcentrationLengthEnglishLow
                Return _siConcentrationLength

            Case Else
                Return _siConcentrationLength
        End Select
    End Function
#End Region

#Region "Temperature"
    ''' <summary>
    ''' The base is degrees Celsius. The offset of 32 makes this a conversion of readings, not of
    ''' differences: 212 °F gives (212 − 32) × 5 / 9 = 100 °C, while a rise of 18 °F passed here
    ''' would give −7.8 rather than 10.
    ''' </summary>
    Public Function SiTemperature(ByVal _unitTemp As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.TemperatureLow
                Return _unitTemp

            Case Units.TemperatureEnglishLow
                Return (_unitTemp - 32.0#) * 5 / 9

            Case Else
                Return _unitTemp
        End Select
    End Function

    ''' <summary>
    ''' Inverse: 100 °C × 9 / 5 + 32 = 212 °F.
    ''' </summary>
    Public Function UnitTemperature(ByVal _siTemp As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.TemperatureLow '  C
                Return _siTemp

            Case Units.TemperatureEnglishLow '  F
                Return _siTemp * 9 / 5 + 32.0

            Case Else
                Return _siTemp
        End Select
    End Function
#End Region

#Region "Slowness"
    ''' <summary>
    ''' Only s/m exists in this family, so slowness passes through unchanged.
    ''' </summary>
    Public Function SiSlowness(ByVal _unitSlowness As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.SlownessLow
                Return _unitSlowness

            Case Else
                Return _unitSlowness
        End Select
    End Function

    ''' <summary>
    ''' Identity, matching SiSlowness.
    ''' </summary>
    Public Function UnitSlowness(ByVal _siSlowness As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.SlownessLow
                Return _siSlowness

            Case Else
                Return _siSlowness
        End Select
    End Function
#End Region

#Region "Kostiakov k("
    ''' <summary>
    ''' Converts a Kostiakov k whose unit depends on the exponent a, which the caller must pass in
    ''' SI form. VB's ^ binds tighter than * and /, so the line computes k × 0.001 ÷ (3600 ^ a).
    ''' With a = 0.5, 3600 ^ 0.5 = 60, so k = 6 mm/hr^a becomes 6 × 0.001 ÷ 60 = 0.0001 m/s^a.
    ''' </summary>
    Public Function SiKostiakovK(ByVal _unitKostiakovK As Double, ByVal _siKostiakovA As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.KostiakovLow '  m/sec
                Return _unitKostiakovK
            Case Units.MillimetersPerHour_A '  mm/hr
                Return _unitKostiakovK * MetersPerMillimeter / 3600.0# ^ _siKostiakovA
            Case Units.InchesPerHour_A '  inches/hr
                Return _unitKostiakovK * MetersPerInch / 3600.0# ^ _siKostiakovA
            Case Else
                Return _unitKostiakovK
        End Select
    End Function

    ''' <summary>
    ''' Inverse with the same precedence, computing k × 1000 × (3600 ^ a), so 0.0001 with a = 0.5
    ''' gives back 6 mm/hr^a.
    ''' </summary>
    Public Function UnitKostiakovK(ByVal _siKostiakovK As Double, ByVal _siKostiakovA As Double, ByVal _units As Units) As Double
        Select Case _units
            Case Units.KostiakovLow '  m/sec
                Return _siKostiakovK
            Case Units.MillimetersPerHour_A '  mm/hr
                Return _siKostiakovK * MillimetersPerMeter * 3600.0# ^ _siKostiakovA
            Case Units.InchesPerHour_A   '  inches/hr
                Return _siKostiakovK * InchesPerMeter * 3600.0# ^ _siKostiakovA
            Case Else
                Return _siKostiakovK
        End Select
    End Function
#End Region

#Region "Fraction"
    ''' <summary>
    ''' A fraction has a single unit, so _units is ignored and the value comes back as given.
    ''' </summary>
    Public Function SiFraction(ByVal _unitFraction As Double, ByVal _units As Units) As Double
        Return _unitFraction
    End Function

    ''' <summary>
    ''' Identity, matching SiFraction.
    ''' </summary>
    Public Function UnitFraction(ByVal _siFraction As Double, ByVal _units As Units) As Double
        Return _siFraction
    End Function
#End Region

#Region "Value"
    ''' <summary>
    ''' Converts a value in any unit to its SI form. It finds the family that contains _units and
    ''' calls that family's SiXxx function with the unit unchanged, so the family function picks the
    ''' exact factor. H/V side slopes, None and Text fall in no range and reach the final Else.
    ''' </summary>
    Public Function SiValue(ByVal _unitValue As Double, ByVal _units As Units) As Double

        ' The bounds are each family's Low and High members. The branches do not overlap
        ' except for the area case below, so their order matters only there.
        If Units.LengthLow <= _units And _units <= Units.LengthHigh Then '  m / ft
            Return SiLength(_unitValue, _units)

        ElseIf Units.DepthLow <= _units And _units <= Units.DepthHigh Then '  mm / cm / in
            Return SiDepth(_unitValue, _units)

        ElseIf Units.ParticleLow <= _units And _units <= Units.ParticleHigh Then ' microns
            Return SiParticle(_unitValue, _units)

        ElseIf Units.PercentLow <= _units And _units <= Units.PercentHigh Then
            Return SiPercent(_unitValue, _units)

        ElseIf Units.TimeLow <= _units And _units <= Units.TimeHigh Then ' Seconds / Minutes / Hours
            Return SiTime(_unitValue, _units)

        ElseIf Units.FlowRateLow <= _units And _units <= Units.FlowRateHigh Then ' cms / lps / lpm / cfs / gpm
            Return SiFlowRate(_unitValue, _units)

        ElseIf _units = Units.AreaLow Or _units = Units.SquareFeet _
        Then '  FlowArea Low To _ Hight  ' m^2 ft ^2
            ' m² and ft² go to SiFlowArea first. For those two units SiFlowArea and SiArea compute
            ' the same expression, so this early branch changes no result.
            Return SiFlowArea(_unitValue, _units)

        ElseIf Units.AreaLow <= _units And _units <= Units.AreaHigh Then '  m^2 - Hectares - ft^2 - mi^2 - acres
            Return SiArea(_unitValue, _units)

        ElseIf Units.SlopeLow <= _units And _units <= Units.SlopeHigh Then
            Return SiSlope(_unitValue, _units)

        ElseIf Units.VelocityLow <= _units And _units <= Units.VelocityHigh Then
            Return SiVelocity(_unitValue, _units)

        ElseIf Units.WaterCostLow <= _units And _units <= Units.WaterCostAreaHigh Then '  $/Ha - $/Ac
            Return SiWaterCostArea(_unitValue, _units)

        ElseIf Units.WaterCostVolumeLow <= _units And _units <= Units.WaterCostVolumeHigh Then '  $/ML - $/Ac-foot
            Return SiWaterCostVolume(_unitValue, _units)

        ElseIf Units.VolumeLow <= _units And _units <= Units.VolumeHigh Then
            Return SiVolume(_unitValue, _units)

        ElseIf Units.DragLow <= _units And _units <= Units.DragHigh Then
            Return SiDrag(_unitValue, _units)

        ElseIf Units.CapacityLow <= _units And _units <= Units.CapacityHigh Then '  mm/m - in/ft
            Return SiCapacity(_unitValue, _units)

        ElseIf Units.MassLow <= _units And _units <= Units.MassHigh Then ' kg g lb oz
            Return SiMass(_unitValue, _units)

        ElseIf Units.FlowRateMassLow <= _units And _units <= Units.FlowRateMassHigh Then ' kg/s kgs/hr g/s lb/s lbs/hr
            Return SiFlowRateMass(_unitValue, _units)

        ElseIf Units.KinematicViscosityLow <= _units And _units <= Units.KinematicViscosityHigh Then ' m^2/Sec
            Return SiKinematicViscosity(_unitValue, _units)

        ElseIf Units.MassDensityLow <= _units And _units <= Units.MassDensityHigh Then ' g/l  lb/ft^3
            Return SiMassDensity(_unitValue, _units)

        ElseIf Units.MassAreaLow <= _units And _units <= Units.MassAreaHigh Then ' kg/m^2  lb/ft^2 
            Return SiMassArea(_unitValue, _units)

        ElseIf Units.MassLengthLow <= _units And _units <= Units.MassLengthHigh Then ' kg/m g/m lb/ft
            Return SiMassLength(_unitValue, _units)

        ElseIf Units.PressureLow <= _units And _units <= Units.PressureHigh Then ' N/M^2
            Return SiPressure(_unitValue, _units)

        ElseIf Units.TonsLow <= _units And _units <= Units.TonsHigh Then ' metric tons tons
            Return SiTons(_unitValue, _units)

        ElseIf Units.TonsAreaLow <= _units And _units <= Units.TonsAreaHigh Then ' metric tons / ha tons / ac
            Return SiTonsArea(_unitValue, _units)

        ElseIf Units.ConcentrationLow <= _units And _units <= Units.ConcentrationHigh Then ' l / l ml / l gal / gal
            Return SiConcentration(_unitValue, _units)

        ElseIf Units.TemperatureLow <= _units And _units <= Units.TemperatureHigh Then '' deg C 	deg F
            Return SiTemperature(_unitValue, _units)

        ElseIf Units.SlownessLow <= _units And _units <= Units.SlownessHigh Then ' s/m
            Return SiSlowness(_unitValue, _units)

        ElseIf Units.ConcentrationLengthLow <= _units And _units <= Units.ConcentrationLengthHigh Then ' m/m ' in/in
            Return SiConcentrationLength(_unitValue, _units)

        ElseIf Units.FractionLow <= _units And _units <= Units.FractionHigh Then
            Return SiFraction(_unitValue, _units)

        Else
            ' LowLimit, HighLimit and any member without a branch come back as given rather than
            ' raising an error.
            Return _unitValue
        End If

    End Function

    ''' <summary>
    ''' Inverse of SiValue, with the same ranges and the same pass-through cases, so the
    ''' two methods must be kept in step. Kostiakov k again comes back unchanged and needs
    ''' UnitKostiakovK with the exponent.
    ''' </summary>
    Public Function UnitValue(ByVal _siValue As Double, ByVal _units As Units) As Double
        ' Uses the same family ranges as SiValue, but tests percent after slope instead of before
        ' length. The ranges do not overlap, so that difference in order changes nothing.
        If Units.LengthLow <= _units And _units <= Units.LengthHigh Then
            Return UnitLength(_siValue, _units)

        ElseIf Units.DepthLow <= _units And _units <= Units.DepthHigh Then
            Return UnitDepth(_siValue, _units)

        ElseIf Units.ParticleLow <= _units And _units <= Units.ParticleHigh Then ' microns
            Return UnitParticle(_siValue, _units)

        ElseIf Units.TimeLow <= _units And _units <= Units.TimeHigh Then
            Return UnitTime(_siValue, _units)

        ElseIf Units.FlowRateLow <= _units And _units <= Units.FlowRateHigh Then
            Return UnitFlowRate(_siValue, _units)

        ElseIf _units = Units.AreaLow Or _units = Units.SquareFeet _
        Then '  FlowArea Low To _ Hight  ' m^2 ft ^2
            ' As in SiValue, UnitFlowArea and UnitArea return the same numbers for m² and ft², so
            ' 1 m² gives 10.7639 ft² whichever branch runs.
            Return UnitFlowArea(_siValue, _units)

        ElseIf Units.AreaLow <= _units And _units <= Units.AreaHigh Then
            Return UnitArea(_siValue, _units)

        ElseIf Units.SlopeLow <= _units And _units <= Units.SlopeHigh Then
            Return UnitSlope(_siValue, _units)

        ElseIf Units.PercentLow <= _units And _units <= Units.PercentHigh Then
            Return UnitPercent(_siValue, _units)

        ElseIf Units.VelocityLow <= _units And _units <= Units.VelocityHigh Then
            Return UnitVelocity(_siValue, _units)

        ElseIf Units.WaterCostLow <= _units And _units <= Units.WaterCostAreaHigh Then
            Return UnitWaterCostArea(_siValue, _units)

        ElseIf Units.WaterCostVolumeLow <= _units And _units <= Units.WaterCostVolumeHigh Then
            Return UnitWaterCostVolume(_siValue, _units)

        ElseIf Units.VolumeLow <= _units And _units <= Units.VolumeHigh Then
            Return UnitVolume(_siValue, _units)

        ElseIf Units.DragLow <= _units And _units <= Units.DragHigh Then
            Return UnitDrag(_siValue, _units)

        ElseIf Units.CapacityLow <= _units And _units <= Units.CapacityHigh Then
            Return UnitCapacity(_siValue, _units)

        ElseIf Units.MassLow <= _units And _units <= Units.MassHigh Then
            Return UnitMass(_siValue, _units)

        ElseIf Units.FlowRateMassLow <= _units And _units <= Units.FlowRateMassHigh Then
            Return UnitFlowRateMass(_siValue, _units)

        ElseIf Units.KinematicViscosityLow <= _units And _units <= Units.KinematicViscosityHigh Then ' m^2/Sec
            Return UnitKinematicViscosity(_siValue, _units)

        ElseIf Units.MassDensityLow <= _units And _units <= Units.MassDensityHigh Then ' g/l  lb/ft^3
            Return UnitMassDensity(_siValue, _units)

        ElseIf Units.MassAreaLow <= _units And _units <= Units.MassAreaHigh Then ' kg/m^2  lb/ft^2 
            Return UnitMassArea(_siValue, _units)

        ElseIf Units.MassLengthLow <= _units And _units <= Units.MassLengthHigh Then ' kg/m g/m lb/ft
            Return UnitMassLength(_siValue, _units)

        ElseIf Units.PressureLow <= _units And _units <= Units.PressureHigh Then ' N/M^2
            Return UnitPressure(_siValue, _units)

        ElseIf Units.TonsLow <= _units And _units <= Units.TonsHigh Then ' metric tons tons
            Return UnitTons(_siValue, _units)

        ElseIf Units.TonsAreaLow <= _units And _units <= Units.TonsAreaHigh Then ' metric tons / ha tons / ac
            Return UnitTonsArea(_siValue, _units)

        ElseIf Units.ConcentrationLow <= _units And _units <= Units.ConcentrationHigh Then ' l / l ml / l gal / gal
            Return UnitConcentration(_siValue, _units)

        ElseIf Units.TemperatureLow <= _units And _units <= Units.TemperatureHigh Then ' deg C 	deg F
            Return UnitTemperature(_siValue, _units)

        ElseIf Units.SlownessLow <= _units And _units <= Units.SlownessHigh Then ' s/m
            Return UnitSlowness(_siValue, _units)

        ElseIf Units.ConcentrationLengthLow <= _units And _units <= Units.ConcentrationLengthHigh Then ' m/m ' in/in
            Return UnitConcentrationLength(_siValue, _units)

        ElseIf Units.FractionLow <= _units And _units <= Units.FractionHigh Then
            Return UnitFraction(_siValue, _units)

        Else
            ' Side slopes, None, Text and the limit values pass through unchanged.
            Return _siValue
        End If

    End Function

    ''' <summary>
    ''' Formats an SI value in _units with the table's pattern, appends a space and the unit label,
    ''' and then pads the whole string. For example, 0.5 m in Feet gives "1.64 ft", and _len = 10
    ''' turns that into "   1.64 ft".
    ''' </summary>
    Public Function UnitTextWithUnits(ByVal _siValue As Double, _
                                  ByVal _units As Units, _
                                  Optional ByVal _len As Integer = 0) As String
        ' Passing length 0 keeps UnitText from padding the bare number, so padding happens once,
        ' after the label is added. The blank format makes UnitText use UnitsFormat(_units).
        Dim _text As String = UnitText(_siValue, _units, 0, "")
        ' _units must lie between None (0) and Fraction (83); LowLimit or HighLimit raises
        ' IndexOutOfRangeException here or earlier, inside UnitText.
        Dim _unitsText As String = UnitsText(_units)

        If _unitsText <> "" Then
            _text &= " " & _unitsText
        End If

        ' A positive _len pads on the left, which right-aligns the text; a negative _len pads on
        ' the right. Text already as long as |_len| is left whole, never cut.
        If 0 < _len Then
            While _text.Length < _len
                _text = " " & _text
            End While
        ElseIf _len < 0 Then
            ' Negating gives the loop a positive target; _len is ByVal, so the caller's variable
            ' keeps its sign.
            _len = -_len
            While _text.Length < _len
                _text &= " "
            End While
        End If

        Return _text
    End Function

    ''' <summary>
    ''' Same as the first overload, except that _format replaces the UnitsFormat entry. UnitText
    ''' still overrides the pattern for hours, minutes and second counts of one million or more.
    ''' </summary>
    Public Function UnitTextWithUnits(ByVal _siValue As Double, _
                                  ByVal _units As Units, _
                                  ByVal _format As String, _
                                  Optional ByVal _len As Integer = 0) As String
        ' This argument order, the format string and then 0, selects the UnitText overload that
        ' takes the format directly.
        Dim _text As String = UnitText(_siValue, _units, _format, 0)
        Dim _unitsText As String = UnitsText(_units)

        If _unitsText <> "" Then
            _text &= " " & _unitsText
        End If

        If 0 < _len Then
            While _text.Length < _len
                _text = " " & _text
            End While
        ElseIf _len < 0 Then
            _len = -_len
            While _text.Length < _len
                _text &= " "
            End While
        End If

        Return _text
    End Function

    ''' <summary>
    ''' Fills in the table pattern when the caller gives none, then forwards to the main overload.
    ''' Nothing and a blank string both count as none, so UnitsFormat(_units) is read, which throws
    ''' for LowLimit and HighLimit.
    ''' </summary>
    Public Function UnitText(ByVal _siValue As Double, _
                             ByVal _units As Units, _
                             Optional ByVal _len As Integer = 0, _
                             Optional ByVal _format As String = "") As String

        If _format Is Nothing Then
            _format = UnitsFormat(_units)
        ElseIf _format = "" Then
            _format = UnitsFormat(_units)
        End If

        Return UnitText(_siValue, _units, _format, _len)
    End Function

    ''' <summary>
    ''' Converts an SI value to _units with the family's UnitXxx function, formats it, then applies
    ''' a fix-up for zero results and optional padding. Depth, velocity, flow rate, volume, mass and
    ''' mass flow keep the converted number in _preciseValue, so only they get the zero fix-up.
    ''' Hours, minutes and large second counts choose their own pattern by size.
    ''' </summary>
    Public Function UnitText(ByVal _siValue As Double, _
                     ByVal _units As Units, _
                     ByVal _format As String, _
                     Optional ByVal _len As Integer = 0) As String
        ' _unitValue is set only by the three time branches. _preciseValue stays 0 in every branch
        ' that does not assign it, and that 0 is what switches off the later zero fix-up for those
        ' units.
        Dim _unitValue As Double = 0.0#
        Dim _preciseValue As Double = 0.0#
        ' Units with no Case below keep this placeholder as their text: the three Kostiakov
        ' units, whose conversion needs the exponent a, plus LowLimit or HighLimit when a format
        ' is passed in explicitly.
        Dim _unitsText As String = "#####"

        ' Every branch converts the same _siValue, and each case names one member rather than a
        ' range, so a unit must have its own case here to be converted at all.
        Select Case _units

            ' None and Text format the raw number with no conversion.
            Case Units.None
                _unitsText = Format(_siValue, _format)

            Case Units.Text
                _unitsText = Format(_siValue, _format)

            ' The stored fraction 0.25 prints as "25" with Format0dp. This branch does not set
            ' _preciseValue, so 0.004 prints as "0".
            Case Units.PercentLow
                _unitsText = Format(UnitPercent(_siValue, Units.PercentLow), _format)

            Case Units.LengthLow
                _unitsText = Format(UnitLength(_siValue, Units.LengthLow), _format)
                ' A positive length that rounds to "0", such as 0.001 m under "0.##", is reprinted
                ' in scientific form as 1.00E-03, so a tiny length does not read as zero. The test
                ' requires _siValue > 0, so it applies only to positive lengths.
                If _unitsText = "0" And _siValue > 0.0# Then
                    _unitsText = Format(UnitLength(_siValue, Units.LengthLow), FormatExp)
                End If

            Case Units.Feet
                _unitsText = Format(UnitLength(_siValue, Units.Feet), _format)
                If _unitsText = "0" And _siValue > 0.0# Then
                    _unitsText = Format(UnitLength(_siValue, Units.Feet), FormatExp)
                End If

            Case Units.DepthLow
                ' Storing the converted depth lets the check after the Select reformat a value the
                ' pattern rounds to "0". For example, 0.0003 m is 0.3 mm, which Format0dp prints
                ' as "0" and the fix-up prints as "0.3".
                _preciseValue = UnitDepth(_siValue, Units.DepthLow)
                _unitsText = Format(_preciseValue, _format)

            Case Units.Centimeters
                _preciseValue = UnitDepth(_siValue, Units.Centimeters)
                _unitsText = Format(_preciseValue, _format)

            ' Particle sizes do not set _preciseValue, so a value that rounds to "0" under
            ' Format0dp stays "0".
            Case Units.Microns
                _unitsText = Format(UnitParticle(_siValue, Units.Microns), _format)

            Case Units.Inches
                _preciseValue = UnitDepth(_siValue, Units.Inches)
                _unitsText = Format(_preciseValue, _format)

            Case Units.AreaLow
                ' m² and ft² use the flow-area converter, and the other area units use UnitArea;
                ' for these two units the converters give the same numbers.
                _unitsText = Format(UnitFlowArea(_siValue, Units.AreaLow), _format)

            Case Units.SquareFeet
                _unitsText = Format(UnitFlowArea(_siValue, Units.SquareFeet), _format)

            Case Units.SquareKilometers
                _unitsText = Format(UnitArea(_siValue, Units.SquareKilometers), _format)

            Case Units.SquareMiles
                _unitsText = Format(UnitArea(_siValue, Units.SquareMiles), _format)

            Case Units.Hectares
                _unitsText = Format(UnitArea(_siValue, Units.Hectares), _format)

            Case Units.Acres
                _unitsText = Format(UnitArea(_siValue, Units.Acres), _format)

            ' H/V side slopes have no converter here, so the stored ratio prints as it is.
            Case Units.SideSlopeLow
                _unitsText = Format(_siValue, _format)

            ' Slope branches call UnitSlope with their own member, so 0.02 prints as "0.02" in m/m
            ' and as "2" in m/100m.
            Case Units.SlopeLow
                _unitsText = Format(UnitSlope(_siValue, Units.SlopeLow), _format)

            Case Units.MetersPer100Meters
                _unitsText = Format(UnitSlope(_siValue, Units.MetersPer100Meters), _format)

            Case Units.SlopeEnglishLow
                _unitsText = Format(UnitSlope(_siValue, Units.SlopeEnglishLow), _format)

            Case Units.FeetPer100Feet
                _unitsText = Format(UnitSlope(_siValue, Units.FeetPer100Feet), _format)

            ' Hours ignore _format and choose a pattern by size. So 1.5 hr prints as "1.5", 250 hr
            ' as "250", 1500.4 hr as "1500", and anything over 10,000 hr in scientific form.
            Case Units.Hours
                _unitValue = UnitTime(_siValue, Units.Hours)
                If 10000.0# < _unitValue Then
                    _unitsText = Format(_unitValue, FormatExp)
                ElseIf 1000.0# < _unitValue Then
                    _unitsText = Format(_unitValue, Format0dp)
                ElseIf 100.0# < _unitValue Then
                    _unitsText = Format(_unitValue, Format1dp)
                Else
                    _unitsText = Format(_unitValue, Format2dp)
                End If

            ' Minutes follow the same scheme, but the one-decimal band starts above 10 instead of
            ' above 100, so 12.34 min prints as "12.3" and 9.876 min prints as "9.88".
            Case Units.SystemTimeLow
                _unitValue = UnitTime(_siValue, Units.SystemTimeLow)
                If 10000.0# < _unitValue Then
                    _unitsText = Format(_unitValue, FormatExp)
                ElseIf 1000.0# < _unitValue Then
                    _unitsText = Format(_unitValue, Format0dp)
                ElseIf 10.0# < _unitValue Then
                    _unitsText = Format(_unitValue, Format1dp)
                Else
                    _unitsText = Format(_unitValue, Format2dp)
                End If

            Case Units.TimeLow
                _unitValue = UnitTime(_siValue, Units.TimeLow)

                ' Seconds keep _format up to 999,999 and switch to scientific form at one million,
                ' where Format0dp would otherwise print seven or more digits.
                If 1000000 <= _unitValue Then
                    _unitsText = Format(_unitValue, FormatExp)
                Else
                    _unitsText = Format(_unitValue, _format)
                End If

            Case Units.VelocityLow
                _preciseValue = UnitVelocity(_siValue, Units.VelocityLow)
                _unitsText = Format(_preciseValue, _format)

            Case Units.MillimetersPerMinute
                _preciseValue = UnitVelocity(_siValue, Units.MillimetersPerMinute)
                _unitsText = Format(_preciseValue, _format)

            Case Units.MillimetersPerHour
                _preciseValue = UnitVelocity(_siValue, Units.MillimetersPerHour)
                _unitsText = Format(_preciseValue, _format)

            Case Units.CentimetersPerHour
                _preciseValue = UnitVelocity(_siValue, Units.CentimetersPerHour)
                _unitsText = Format(_preciseValue, _format)

            Case Units.MetersPerHour
                _preciseValue = UnitVelocity(_siValue, Units.MetersPerHour)
                _unitsText = Format(_preciseValue, _format)

            Case Units.VelocityEnglishLow
                _preciseValue = UnitVelocity(_siValue, Units.VelocityEnglishLow)
                _unitsText = Format(_preciseValue, _format)

            Case Units.InchesPerHour
                _preciseValue = UnitVelocity(_siValue, Units.InchesPerHour)
                _unitsText = Format(_preciseValue, _format)

            Case Units.FeetPerHour
                _preciseValue = UnitVelocity(_siValue, Units.FeetPerHour)
                _unitsText = Format(_preciseValue, _format)

            Case Units.DollarsPerAcre
                _unitsText = Format(UnitWaterCostArea(_siValue, Units.DollarsPerAcre), _format)

            Case Units.WaterCostLow
                _unitsText = Format(UnitWaterCostArea(_siValue, Units.WaterCostLow), _format)

            Case Units.DollarsPerAcreFoot
                _unitsText = Format(UnitWaterCostVolume(_siValue, Units.DollarsPerAcreFoot), _format)

            Case Units.WaterCostVolumeLow
                _unitsText = Format(UnitWaterCostVolume(_siValue, Units.WaterCostVolumeLow), _format)

            ' Flow-rate branches store _preciseValue the way depth does. For example, 0.00002 m³/s
            ' under the Cms pattern "0.#####" prints as "0.00002", and the fix-up only acts if a
            ' caller's pattern rounds the value to "0".
            Case Units.FlowRateLow
                _preciseValue = UnitFlowRate(_siValue, Units.FlowRateLow)
                _unitsText = Format(_preciseValue, _format)

            Case Units.Lps
                _preciseValue = UnitFlowRate(_siValue, Units.Lps)
                _unitsText = Format(_preciseValue, _format)

            Case Units.Lpm
                _preciseValue = UnitFlowRate(_siValue, Units.Lpm)
                _unitsText = Format(_preciseValue, _format)

            Case Units.Gpm
                _preciseValue = UnitFlowRate(_siValue, Units.Gpm)
                _unitsText = Format(_preciseValue, _format)

            ' FlowRateEnglishLow is Cfs, so 0.0283168 m³/s prints as "1" under Format3dp.
            Case Units.FlowRateEnglishLow
                _preciseValue = UnitFlowRate(_siValue, Units.FlowRateEnglishLow)
                _unitsText = Format(_preciseValue, _format)

            Case Units.VolumeLow
                _preciseValue = UnitVolume(_siValue, Units.VolumeLow)
                _unitsText = Format(_preciseValue, _format)

            Case Units.Liters
                _preciseValue = UnitVolume(_siValue, Units.Liters)
                _unitsText = Format(_preciseValue, _format)

            Case Units.Gallons
                _preciseValue = UnitVolume(_siValue, Units.Gallons)
                _unitsText = Format(_preciseValue, _format)

            Case Units.CubicFeet
                _preciseValue = UnitVolume(_siValue, Units.CubicFeet)
                _unitsText = Format(_preciseValue, _format)
            Case Units.MegaLiter
                _preciseValue = UnitVolume(_siValue, Units.MegaLiter)
                _unitsText = Format(_preciseValue, _format)
            Case Units.AcreFeet
                _preciseValue = UnitVolume(_siValue, Units.AcreFeet)
                _unitsText = Format(_preciseValue, _format)

            ' Drag and capacity format inline without setting _preciseValue, so a value that
            ' rounds to "0" stays "0".
            Case Units.DragLow
                _unitsText = Format(UnitDrag(_siValue, Units.DragLow), _format)

            Case Units.PerFoot
                _unitsText = Format(UnitDrag(_siValue, Units.PerFoot), _format)

            Case Units.CapacityLow
                _unitsText = Format(UnitCapacity(_siValue, Units.CapacityLow), _format)

            Case Units.InchesPerFoot
                _unitsText = Format(UnitCapacity(_siValue, Units.InchesPerFoot), _format)

            ' The mass and mass-flow branches store _preciseValue, so the zero fix-up below covers
            ' them.
            Case Units.MassLow
                _preciseValue = UnitMass(_siValue, Units.MassLow)
                _unitsText = Format(_preciseValue, _format)
            Case Units.Grams
                _preciseValue = UnitMass(_siValue, Units.Grams)
                _unitsText = Format(_preciseValue, _format)
            Case Units.MassEnglishLow
                _preciseValue = UnitMass(_siValue, Units.MassEnglishLow)
                _unitsText = Format(_preciseValue, _format)
            Case Units.Ounces
                _preciseValue = UnitMass(_siValue, Units.Ounces)
                _unitsText = Format(_preciseValue, _format)

            Case Units.FlowRateMassLow
                _preciseValue = UnitFlowRateMass(_siValue, Units.FlowRateMassLow)
                _unitsText = Format(_preciseValue, _format)
            Case Units.KilogramsPerHour
                _preciseValue = UnitFlowRateMass(_siValue, Units.KilogramsPerHour)
                _unitsText = Format(_preciseValue, _format)
            Case Units.GramsPerSecond
                _preciseValue = UnitFlowRateMass(_siValue, Units.GramsPerSecond)
                _unitsText = Format(_preciseValue, _format)
            Case Units.FlowMassEnglishLow
                _preciseValue = UnitFlowRateMass(_siValue, Units.FlowMassEnglishLow)
                _unitsText = Format(_preciseValue, _format)
            Case Units.PoundsPerHour
                _preciseValue = UnitFlowRateMass(_siValue, Units.PoundsPerHour)
                _unitsText = Format(_preciseValue, _format)

            ' From kinematic viscosity down to fraction, every branch formats the converted number
            ' inline and leaves _preciseValue at 0.
            Case Units.KinematicViscosityLow
                _unitsText = Format(UnitKinematicViscosity(_siValue, Units.KinematicViscosityLow), _format)

            Case Units.MassDensityLow
                _unitsText = Format(UnitMassDensity(_siValue, Units.MassDensityLow), _format)

            Case Units.MassDensityEnglishLow
                _unitsText = Format(UnitMassDensity(_siValue, Units.MassDensityEnglishLow), _format)

            Case Units.MassAreaLow
                _unitsText = Format(UnitMassArea(_siValue, Units.MassAreaLow), _format)

            Case Units.MassAreaEnglishLow
                _unitsText = Format(UnitMassArea(_siValue, Units.MassAreaEnglishLow), _format)

            Case Units.MassLengthLow
                _unitsText = Format(UnitMassLength(_siValue, Units.MassLengthLow), _format)

            Case Units.GramsPerMeter
                _unitsText = Format(UnitMassLength(_siValue, Units.GramsPerMeter), _format)

            Case Units.MassLengthEnglishLow
                _unitsText = Format(UnitMassLength(_siValue, Units.MassLengthEnglishLow), _format)

            Case Units.PressureLow
                _unitsText = Format(UnitPressure(_siValue, Units.PressureLow), _format)

            Case Units.TonsLow
                _unitsText = Format(UnitTons(_siValue, Units.TonsLow), _format)

            Case Units.TonsEnglishLow
                _unitsText = Format(UnitTons(_siValue, Units.TonsEnglishLow), _format)

            Case Units.TonsAreaLow
                _unitsText = Format(UnitTonsArea(_siValue, Units.TonsAreaLow), _format)

            Case Units.TonsAreaEnglishLow
                _unitsText = Format(UnitTonsArea(_siValue, Units.TonsAreaEnglishLow), _format)

            Case Units.MillilitersPerLiter
                _unitsText = Format(UnitConcentration(_siValue, Units.MillilitersPerLiter), _format)

            Case Units.ConcentrationLow
                _unitsText = Format(UnitConcentration(_siValue, Units.ConcentrationLow), _format)

            Case Units.ConcentrationEnglishLow
                _unitsText = Format(UnitConcentration(_siValue, Units.ConcentrationEnglishLow), _format)

            ' Temperature goes through the offset conversion first, so 100 °C prints as "212"
            ' under the °F pattern Format1dp.
            Case Units.TemperatureLow
                _unitsText = Format(UnitTemperature(_siValue, Units.TemperatureLow), _format)

            Case Units.TemperatureEnglishLow
                _unitsText = Format(UnitTemperature(_siValue, Units.TemperatureEnglishLow), _format)

            Case Units.SlownessLow
                _unitsText = Format(UnitSlowness(_siValue, Units.SlownessLow), _format)

            Case Units.ConcentrationLengthLow
                _unitsText = Format(UnitConcentrationLength(_siValue, Units.ConcentrationLengthLow), _format)

            Case Units.ConcentrationLengthEnglishLow
                _unitsText = Format(UnitConcentrationLength(_siValue, Units.ConcentrationLengthEnglishLow), _format)

            Case Units.FractionLow
                _unitsText = Format(UnitFraction(_siValue, Units.FractionLow), _format)

        End Select

        ' Fix-up for a nonzero value that the pattern rounded to "0": a magnitude below 1 is
        ' retried with one decimal, and anything else goes to scientific form. A value too small
        ' even for one decimal, such as 0.04, still prints "0" after the retry.
        If _unitsText = "0" And _preciseValue <> 0.0 Then
            If 0 < Math.Abs(_preciseValue) And Math.Abs(_preciseValue) < 1.0# Then
                _unitsText = Format(_preciseValue, UnitsDefinition.Format1dp)
            Else
                _unitsText = Format(_preciseValue, FormatExp)
            End If
        End If

        ' Same padding rule as UnitTextWithUnits: a positive _len right-aligns, a negative _len
        ' left-aligns, and longer text is not cut.
        If 0 < _len Then
            While _unitsText.Length < _len
                _unitsText = " " & _unitsText
            End While
        ElseIf _len < 0 Then
            _len = -_len
            While _unitsText.Length < _len
                _unitsText &= " "
            End While
        End If

        Return _unitsText
    End Function
#End Region

#Region "String Utilities"
    'Time
    Public Function TimeString(ByVal _siTime As Double, _
                               Optional ByVal _len As Integer = 0) As String
        ' Formats an SI time in seconds with the TimeUnits that UnitsSystem.Instance() reports,
        ' unit label included. With Hours selected, 5400 gives "1.5 hr".
        Dim _timeString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _timeString = UnitTextWithUnits(_siTime, _unitsSystem.TimeUnits, _len)

        Return _timeString
    End Function

    Public Function TimeString(ByVal _time As String, _
                               Optional ByVal _len As Integer = 0) As String
        Dim _value As Double

        ' Trimming first lets a suffix still be found when it is followed by trailing spaces.
        _time = _time.Trim()
        ' Drops a trailing "sec" or "s"; for example, "90 s" and "90 sec" both become "90".
        ' The number is taken as seconds, whatever the display unit is.
        If _time.EndsWith("sec") Then
            _time = _time.Substring(0, _time.Length - 3).Trim()
        ElseIf _time.EndsWith("s") Then
            _time = _time.Substring(0, _time.Length - 1).Trim()
        End If

        ' Double.Parse uses the current culture, so the decimal separator in the text must match
        ' that culture. Text that fails to parse, such as "abc", is returned trimmed instead of
        ' raising an error.
        Try
            _value = Double.Parse(_time)
        Catch _ex As Exception
            ' Assigning the function name and then exiting returns the text, the same as a Return
            ' would.
            TimeString = _time
            Exit Function
        End Try

        Return TimeString(_value, _len)
    End Function

    ''' <summary>
    ''' Formats an SI length in meters with the LengthUnits that UnitsSystem.Instance() reports.
    ''' With Feet selected, 3.048 gives "10 ft".
    ''' </summary>
    Public Function LengthString(ByVal _siLength As Double, _
                                 Optional ByVal _len As Integer = 0) As String
        Dim _lengthString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _lengthString = UnitTextWithUnits(_siLength, _unitsSystem.LengthUnits, _len)

        Return _lengthString
    End Function

    Public Function LengthString(ByVal _length As String, _
                                 Optional ByVal _len As Integer = 0) As String
        Dim _value As Double

        ' A trailing m is taken as the meter label and dropped, so "12.5 m" parses as 12.5 m and
        ' shows as "41.01 ft" when Feet is selected.
        _length = _length.Trim()
        If _length.EndsWith("m") Then
            _length = _length.Substring(0, _length.Length - 1).Trim()
        End If

        ' Text that does not parse, such as "12 ft", comes back trimmed but otherwise unchanged.
        Try
            _value = Double.Parse(_length)
        Catch _ex As Exception
            LengthString = _length
            Exit Function
        End Try

        Return LengthString(_value, _len)
    End Function

    ''' <summary>
    ''' Area follows AreaUnits. The value passes through UnitText, so m² and ft² use the flow-area
    ''' converter and the other area units use UnitArea.
    ''' </summary>
    Public Function AreaString(ByVal _siArea As Double, _
                               Optional ByVal _len As Integer = 0) As String
        Dim _areaString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _areaString = UnitTextWithUnits(_siArea, _unitsSystem.AreaUnits, _len)

        Return _areaString
    End Function

    ''' <summary>
    ''' Depth reads DepthUnits, a setting separate from ShapeUnits, even though both default to
    ''' Millimeters.
    ''' </summary>
    Public Function DepthString(ByVal _siDepth As Double, _
                               Optional ByVal _len As Integer = 0) As String
        Dim _depthString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _depthString = UnitTextWithUnits(_siDepth, _unitsSystem.DepthUnits, _len)

        Return _depthString
    End Function

    ''' <summary>
    ''' Shape reads ShapeUnits; it converts and formats the same way as DepthString, since both
    ''' settings name depth units by default.
    ''' </summary>
    Public Function ShapeString(ByVal _siShape As Double, _
                                Optional ByVal _len As Integer = 0) As String
        Dim _shapeString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _shapeString = UnitTextWithUnits(_siShape, _unitsSystem.ShapeUnits, _len)

        Return _shapeString
    End Function

    ''' <summary>
    ''' Slopes follow SlopeUnits: 0.02 shows as "0.02 m/m" under Format5dp, or as "2 ft/100ft" under
    ''' Format4dp.
    ''' </summary>
    Public Function SlopeString(ByVal _siSlope As Double, _
                                Optional ByVal _len As Integer = 0) As String
        Dim _slopeString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _slopeString = UnitTextWithUnits(_siSlope, _unitsSystem.SlopeUnits, _len)

        Return _slopeString
    End Function

    ''' <summary>
    ''' Side slopes always use the fixed H/V unit, whatever the unit system is, and print the stored
    ''' ratio unconverted; 2 gives "2 H/V".
    ''' </summary>
    Public Function SideSlopeString(ByVal _siSlope As Double, _
                                Optional ByVal _len As Integer = 0) As String
        Dim _slopeString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _slopeString = UnitTextWithUnits(_siSlope, Units.SideSlopeLow, _len)

        Return _slopeString
    End Function

    ''' <summary>
    ''' Infiltration rate reads its own setting, InfiltrationRateUnits. If that setting is
    ''' MillimetersPerHour, 0.00001 shows as "36 mm/hr".
    ''' </summary>
    Public Function InfiltrationRateString(ByVal _siInfiltrationRate As Double, _
                                           Optional ByVal _len As Integer = 0) As String
        Dim _infiltrationString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _infiltrationString = UnitTextWithUnits(_siInfiltrationRate, _unitsSystem.InfiltrationRateUnits, _len)

        Return _infiltrationString
    End Function

    ''' <summary>
    ''' Flow rates in m³/s follow FlowRateUnits, so 0.05 with Lps selected gives "50 l/s".
    ''' </summary>
    Public Function FlowRateString(ByVal _siFlowRate As Double, _
                                   Optional ByVal _len As Integer = 0) As String
        Dim _flowString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _flowString = UnitTextWithUnits(_siFlowRate, _unitsSystem.FlowRateUnits, _len)

        Return _flowString
    End Function

    ''' <summary>
    ''' Velocity reads VelocityUnits, a setting separate from InfiltrationRateUnits.
    ''' </summary>
    Public Function VelocityString(ByVal _si_Velocity As Double, _
                                   Optional ByVal _len As Integer = 0) As String
        Dim _velocityString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _velocityString = UnitTextWithUnits(_si_Velocity, _unitsSystem.VelocityUnits, _len)

        Return _velocityString
    End Function

    ''' <summary>
    ''' Reads VolumeUnits; FieldVolumeString below reads a different setting and adds a switch for
    ''' small megaliter values.
    ''' </summary>
    Public Function VolumeString(ByVal _siVolume As Double, _
                                  Optional ByVal _len As Integer = 0) As String
        Dim _volumeString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _volumeString = UnitTextWithUnits(_siVolume, _unitsSystem.VolumeUnits, _len)

        Return _volumeString
    End Function

    ''' <summary>
    ''' Reads FieldVolumeUnits, but shows megaliter amounts under 1000 m³ (one ML) in cubic meters.
    ''' So 500 m³ prints as "500 m³" instead of "0.5 ML", while 2500 m³ still prints as "2.5 ML".
    ''' </summary>
    Public Function FieldVolumeString(ByVal _siVolume As Double, _
                               Optional ByVal _len As Integer = 0) As String
        Dim _volumeString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()
        Dim _units As Units = _unitsSystem.FieldVolumeUnits

        ' Only the local copy of the unit changes; the setting in UnitsSystem stays as it is.
        If _units = Units.MegaLiter And _siVolume < 1000 Then
            _units = Units.VolumeLow 'CubicMeters
        End If

        _volumeString = UnitTextWithUnits(_siVolume, _units, _len)

        Return _volumeString
    End Function

    ''' <summary>
    ''' Volume cost in $/ML follows WaterCostVolumeUnits. The dollar units use FormatDollars, so 100
    ''' prints as "100.00 $/ML".
    ''' </summary>
    Public Function VolumeCostString(ByVal _siVolumeCost As Double, _
                                            Optional ByVal _len As Integer = 0) As String
        Dim _costString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _costString = UnitTextWithUnits(_siVolumeCost, _unitsSystem.WaterCostVolumeUnits, _len)

        Return _costString
    End Function

    ''' <summary>
    ''' Area cost in $/ha follows WaterCostAreaUnits, so 247.105 with acres selected prints "100.00
    ''' $/acre".
    ''' </summary>
    Public Function AreaCostString(ByVal _siAreaCost As Double, _
                                            Optional ByVal _len As Integer = 0) As String
        Dim _costString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _costString = UnitTextWithUnits(_siAreaCost, _unitsSystem.WaterCostAreaUnits, _len)

        Return _costString
    End Function

    ''' <summary>
    ''' A plain money amount with a leading $ and two decimals, not tied to any unit, so 12.5 gives
    ''' "$12.50".
    ''' </summary>
    Public Function CostString(ByVal _siCost As Double, _
                            Optional ByVal _len As Integer = 0) As String
        Dim _costString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _costString = "$" & Format(_siCost, FormatDollars)

        ' Only a positive _len pads, on the left; with a negative _len this loop never runs.
        While _costString.Length < _len
            _costString = " " & _costString
        End While


        Return _costString
    End Function

    ''' <summary>
    ''' Shows a stored fraction as a percent with Format0dp, so 0.25 prints "25 %".
    ''' </summary>
    Public Function PercentageString(ByVal _siPercentage As Double, _
                               Optional ByVal _len As Integer = 0) As String
        Dim _percentageString As String

        _percentageString = UnitTextWithUnits(_siPercentage, _
                                              Units.PercentLow, _len)

        Return _percentageString
    End Function

    ''' <summary>
    ''' Ratios print with up to three decimals and no conversion or label, so 0.12345 gives "0.123".
    ''' </summary>
    Public Function RatioString(ByVal _siRatio As Double, _
                       Optional ByVal _len As Integer = 0) As String
        Dim _ratioString As String

        _ratioString = Format(_siRatio, Format3dp)
        While _ratioString.Length < _len
            _ratioString = " " & _ratioString
        End While

        Return _ratioString
    End Function

    ''' <summary>
    ''' Each remaining helper reads one display-unit setting from UnitsSystem.Instance() and passes
    ''' it to UnitTextWithUnits. Kinematic viscosity uses the table's scientific pattern, so
    ''' 0.000001 m²/s prints as "1.00E-06 m²/s".
    ''' </summary>
    Public Function KinematicViscosityString(ByVal _siViscosity As Double, _
                                  Optional ByVal _len As Integer = 0) As String
        Dim _viscosityString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _viscosityString = UnitTextWithUnits(_siViscosity, _unitsSystem.KinematicViscosityUnits, _len)

        Return _viscosityString
    End Function

    ''' <summary>
    ''' Density in g/l: 1000 g/l in lb/ft³ prints as "62.43 lb/ft³" under the table's two decimals.
    ''' </summary>
    Public Function MassDensityString(ByVal _siDensity As Double, _
                                          Optional ByVal _len As Integer = 0) As String
        Dim _densityString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _densityString = UnitTextWithUnits(_siDensity, _unitsSystem.MassDensityUnits, _len)

        Return _densityString
    End Function

    ''' <summary>
    ''' The _siArea parameter holds a mass per area in kg/m², not an area.
    ''' </summary>
    Public Function MassAreaString(ByVal _siArea As Double, _
                                          Optional ByVal _len As Integer = 0) As String
        Dim _areaString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _areaString = UnitTextWithUnits(_siArea, _unitsSystem.MassAreaUnits, _len)

        Return _areaString
    End Function

    ''' <summary>
    ''' The _siLength parameter holds a mass per length in kg/m, not a length.
    ''' </summary>
    Public Function MassLengthString(ByVal _siLength As Double, _
                                          Optional ByVal _len As Integer = 0) As String
        Dim _lengthString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _lengthString = UnitTextWithUnits(_siLength, _unitsSystem.MassLengthUnits, _len)

        Return _lengthString
    End Function

    ''' <summary>
    ''' With PressureUnits set to NewtonsPerSquareMeter, the SI number prints unchanged followed by
    ''' "N/m²".
    ''' </summary>
    Public Function PressureString(ByVal _siPressure As Double, _
                                          Optional ByVal _len As Integer = 0) As String
        Dim _pressureString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _pressureString = UnitTextWithUnits(_siPressure, _unitsSystem.PressureUnits, _len)

        Return _pressureString
    End Function

    Public Function ConcentrationString(ByVal _siConcentration As Double, _
                                          Optional ByVal _len As Integer = 0) As String
        Dim _concentrationString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _concentrationString = UnitTextWithUnits(_siConcentration, _unitsSystem.ConcentrationUnits, _len)

        Return _concentrationString
    End Function

    ''' <summary>
    ''' Temperature goes through the offset conversion: 100 °C with DegreesF selected prints "212
    ''' °F".
    ''' </summary>
    Public Function TemperatureString(ByVal _siTemp As Double, _
                                          Optional ByVal _len As Integer = 0) As String
        Dim _temperatureString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _temperatureString = UnitTextWithUnits(_siTemp, _unitsSystem.TemperatureUnits, _len)

        Return _temperatureString
    End Function

    ''' <summary>
    ''' Slowness has one member, so only the format and label depend on SlownessUnits.
    ''' </summary>
    Public Function SlownessString(ByVal _siSlowness As Double, _
                                   Optional ByVal _len As Integer = 0) As String
        Dim _slownessString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _slownessString = UnitTextWithUnits(_siSlowness, _unitsSystem.SlownessUnits, _len)

        Return _slownessString
    End Function

    Public Function KostiakovKString(ByVal _siKostiakovK As Double, _
                           Optional ByVal _len As Integer = 0) As String
        Dim _kostiakovString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _kostiakovString = UnitTextWithUnits(_siKostiakovK, _unitsSystem.KostiakovKUnits, _len)

        Return _kostiakovString
    End Function

    ''' <summary>
    ''' Concentration length values are pure ratios, so only the label changes between "cm/cm" and
    ''' "in/in".
    ''' </summary>
    Public Function ConcentrationLengthString(ByVal _siConcentrationLength As Double, _
                                      Optional ByVal _len As Integer = 0) As String
        Dim _concentrationLengthString As String
        Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

        _concentrationLengthString = UnitTextWithUnits(_siConcentrationLength, _unitsSystem.ConcentrationLengthUnits, _len)

        Return _concentrationLengthString
    End Function

#End Region

#Region "Heading Utilities"
    ''' <summary>
    ''' Returns the heading text before its last "(", trimmed: "Depth (mm)" gives "Depth".
    ''' </summary>
    Public Function HeadingLabel(ByVal _heading As String) As String
        Dim _index As Integer
        Dim _unitsText As String

        _heading = _heading.Trim()
        _index = _heading.LastIndexOf("(")
        ' The test needs an index above 0, so a heading with no "(", or one that starts with "(",
        ' is returned whole.
        If 0 < _index Then
            _unitsText = _heading.Substring(0, _index).Trim()
            Return _unitsText
        End If

        Return _heading
    End Function

    ''' <summary>
    ''' Parses the unit label between the last "(" and the last ")". In "Flow (l/s)" the label
    ''' starts at index 6 and runs 3 characters, giving "l/s" and therefore Units.Lps. A label that
    ''' UnitsFromString does not know comes back as Text, not None.
    ''' </summary>
    Public Function HeadingUnits(ByVal _heading As String) As Units
        Dim _unitsText As String
        Dim _index As Integer
        Dim _length As Integer
        Dim _units As Units

        _heading = _heading.Trim()
        ' Adding 1 steps past the "(" and also turns a missing "(" (-1) into 0, which the test
        ' below rejects.
        _index = _heading.LastIndexOf("(") + 1
        _length = _heading.LastIndexOf(")") - _index

        ' None is returned when there is no "(", when the parentheses are empty, or when the ")"
        ' comes before the "(".
        If 0 < _index And 0 < _length Then
            _unitsText = _heading.Substring(_index, _length)
            _units = UnitsFromString(_unitsText)
            Return _units
        End If

        Return Units.None
    End Function

    ''' <summary>
    ''' Rewrites a heading whose label is an SI unit into the display unit chosen by
    ''' UnitsSystem.DisplayUnits, so "Depth (mm)" could become "Depth (in)". A heading with no label
    ''' is only trimmed.
    ''' </summary>
    Public Function UnitHeading(ByVal _siHeading As String) As String
        Dim _unitsHeading As String
        Dim _index As Integer
        Dim _units As Units

        _units = HeadingUnits(_siHeading)
        _unitsHeading = _siHeading.Trim()
        If _units <> Units.None Then
            Dim _unitsSystem As UnitsSystem = UnitsSystem.Instance()

            ' The display unit depends on the heading's parsed unit, so headings from different
            ' families map independently.
            _units = _unitsSystem.DisplayUnits(_units)
            _index = _unitsHeading.LastIndexOf("(") + 1
            ' A Text display unit keeps the original, untrimmed heading.
            If _units = Units.Text Then
                _unitsHeading = _siHeading
            Else
                ' Everything after the "(" is replaced by the new label and a closing ")", so any
                ' text that followed the old ")" is dropped.
                _unitsHeading = _unitsHeading.Substring(0, _index) & UnitsText(_units) & ")"
            End If
        End If

        Return _unitsHeading
    End Function

    ''' <summary>
    ''' Same rewrite as UnitHeading, but the display unit comes from
    ''' Utilities.DataColumnDisplayUnits for this column. HeadingUnits only checks that the name
    ''' carries a label; the parsed unit itself is replaced.
    ''' </summary>
    Public Function DataColumnUnitHeading(ByVal _siDataColumn As DataColumn) As String
        Dim _unitsHeading As String = _siDataColumn.ColumnName.Trim()
        Dim _units As Units
        Dim _index As Integer
        Dim _siHeading As String = _unitsHeading

        _units = HeadingUnits(_unitsHeading)
        If _units <> Units.None Then
            ' The label found in the column name decides only whether a rewrite happens, not which
            ' unit is shown.
            _units = Utilities.DataColumnDisplayUnits(_siDataColumn)

            _index = _siHeading.LastIndexOf("(") + 1
            ' Unlike UnitHeading, a Text result here keeps the trimmed column name.
            If _units <> Units.Text Then
                _unitsHeading = _siHeading.Substring(0, _index) & UnitsText(_units) & ")"
            End If
        End If

        Return _unitsHeading
    End Function

    ''' <summary>
    ''' Rewrites a heading's label to the Low member of its family via SiUnits: "Depth (in)" becomes
    ''' "Depth (mm)", and "Length (ft)" becomes "Length (m)".
    ''' </summary>
    Public Function SiHeading(ByVal _unitHeading As String) As String
        Dim _siHeading As String
        Dim _index As Integer
        Dim _units As Units

        _units = HeadingUnits(_unitHeading)
        _siHeading = _unitHeading.Trim()
        If _units <> Units.None Then
            ' An unknown label parses as Text, and SiUnits keeps Text, so that heading is returned
            ' exactly as given by the branch below.
            _units = SiUnits(_units)
            _index = _siHeading.LastIndexOf("(") + 1
            If _units = Units.Text Then
                _siHeading = _unitHeading
            Else
                _siHeading = _siHeading.Substring(0, _index) & _
                  UnitsText(_units) & ")"
            End If
        End If

        Return _siHeading
    End Function

#End Region

#Region "Label Utilities"
    ''' <summary>
    ''' Rewrites a chart label of the form "Title [T = value] (units)". A time or distance value
    ''' inside the brackets is reformatted in the current units, any trailing "(...)" is removed,
    ''' and " (label)" for _units is appended unless _units is None. With Feet selected, "Profile [X
    ''' = 100] (m)" and Units.Feet give "Profile [X =328.08 ft] (ft)".
    ''' </summary>
    Public Function LabelUnits(ByVal _label As String, ByVal _units As Units) As String
        Dim _index As Integer
        Dim _equIndex As Integer
        Dim _closeIndex As Integer
        Dim _prefix As String
        Dim _variable As String
        Dim _value As String
        Dim _oldvalue As String
        Dim _close As String

        _index = _label.IndexOf("[")
        _equIndex = _label.IndexOf("=")
        _closeIndex = _label.IndexOf("]")
        ' All three markers are found by their first occurrence, and they must appear in the order
        ' [ then = then ]; otherwise the bracket part is left alone.
        If -1 < _index And _index < _equIndex And _equIndex < _closeIndex Then
            ' The prefix keeps everything up to and including "=", and the value is trimmed, so
            ' the rebuilt text has no space between "=" and the value.
            _prefix = _label.Substring(0, _equIndex + 1)

            _variable = _label.Substring(_index + 1, _equIndex - _index - 1).Trim()
            _value = _label.Substring(_equIndex + 1, _closeIndex - _equIndex - 1).Trim()

            _oldvalue = _value
            _close = _label.Substring(_closeIndex)

            ' Only the names T and X are rewritten; any other name keeps its trimmed value.
            Select Case _variable
                Case "T" ' Time
                    ' A value containing ":" (a date and time) or "." (fractional seconds) is kept
                    ' as written. Only a whole number of seconds goes through TimeString, so
                    ' "5400" becomes "1.5 hr" when Hours is selected.
                    _index = _oldvalue.IndexOf(":")
                    If 0 <= _index Then ' yyyy-mm-dd hh:mm:ss
                        'Do nothing
                    Else
                        _index = _oldvalue.IndexOf(".")
                        If 0 <= _index Then ' ssss.ss seconds
                            'Do nothing
                        Else
                            _value = TimeString(_oldvalue)
                        End If
                    End If

                Case "X" ' Distance or height in meters
                    ' The distance is read as meters, so "100" becomes "328.08 ft" when
                    ' LengthUnits is Feet.
                    _value = LengthString(_oldvalue)

            End Select

            _label = _prefix & _value & _close
        End If

        ' Only the text from the last "(" onward is removed, so any earlier parentheses in the
        ' title survive.
        _index = _label.LastIndexOf("(")
        If -1 < _index Then
            _label = _label.Substring(0, _index).Trim()
        End If

        ' Append units to the label
        If _units = Units.None Then
            ' Do Nothing
        Else
            ' The label is looked up by enum number, so _units must lie between None and Fraction.
            _label &= " (" & UnitsText(_units) & ")"
        End If

        Return _label
    End Function
#End Region

End Module
