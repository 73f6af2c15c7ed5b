Option Strict On
Option Explicit On

Imports DataStore.UnitsDefinition

''' <summary>
''' Numeric parameter holding its value in SI units, with limits, units text and a validity state
''' kept in Source.
''' </summary>
<Serializable()> Public Class DoubleParameter
    Inherits Parameter

#Region " Declarations "
	Const sValue As String = "DoubleValue"
    Protected mValue As Double

	Const sMinValue As String = "MinValue"
    ''' <summary>
    ''' With the default limits of 0 to Double.MaxValue, any negative value is marked Errored.
    ''' </summary>
    Protected mMinValue As Double = 0

	Const sMaxValue As String = "MaxValue"
    Protected mMaxValue As Double = Double.MaxValue


#Region " Units "
	''' <summary>
	''' SI Units of the value.
	''' </summary>
    Const sUnits As String = "Units"

	''' <summary>
	''' The SI Units value of the value.
	''' </summary>
    Protected mUnits As UnitsDefinition.Units = UnitsDefinition.Units.None

	''' <summary>
	''' If Units = Text, holds the units text string.
	''' </summary>
    Const sTextUnits As String = "TextUnits"
    Protected mTextUnits As String = String.Empty

	''' <summary>
	''' Alternative UnitSet to use instead of UnitsSystem definitions.
	''' </summary>
	''' <remarks>This will cause default UnitText and DisplayUnits
	''' functions to not use te UnitsSystem defaults, but instead
	''' use the units specified in mAltUnitSet instead.</remarks>
    Protected mAltUnitSet As UnitsSystem.UnitSet

	''' <summary>
	''' Alternative format for units display.
	''' </summary>
    Protected mAltFormat As String = ""
#End Region

	''' <summary>
	''' Hold last value source state.
	''' </summary>
    Private mLastValidSource As Globals.ValueSources = Globals.ValueSources.LowLimit

    Private mTranslator As Translator = Translator.Instance

	''' <summary>
	''' The valid number for this parameter.
	''' </summary>
    Public Property Value() As Double
        Get
            Return mValue
        End Get
        Set(ByVal Value As Double)
            mValue = Value
            ' Value, MinValue and MaxValue all revalidate, so changing a limit alone can move
            ' Source to or from Errored.
            ValidateValue()
        End Set
    End Property

	''' <summary>
	''' The lowest valid number for the Value.
	''' </summary>
    Public Property MinValue() As Double
        Get
            Return mMinValue
        End Get
        Set(ByVal Value As Double)
            mMinValue = Value
            ValidateValue()
        End Set
    End Property

	''' <summary>
	''' The highest valid number for the Value.
	''' </summary>
    Public Property MaxValue() As Double
        Get
            Return mMaxValue
        End Get
        Set(ByVal Value As Double)
            mMaxValue = Value
            ValidateValue()
        End Set
    End Property

	''' <summary>
	''' SI Units of the value.
	''' </summary>
	''' <remarks>"Zero" units such as slug are allwed.</remarks>
    Public Property Units() As Units
        Get
            Return mUnits
        End Get
        Set(ByVal Value As Units)
            mUnits = Value
            If mUnits <> UnitsDefinition.Units.Text Then
                mTextUnits = UnitsDefinition.UnitsText(CInt(mUnits))
            End If
        End Set
    End Property

	''' <summary>
	''' If Units = Text, holds the units text string.
	''' </summary>
	''' <remarks>Is to accommodate non-SI units such as rod.</remarks>
    Public Property TextUnits() As String
        Get
            Return mTextUnits
        End Get
        Set(ByVal Value As String)
            mTextUnits = Value
        End Set
    End Property

	''' <summary>
	''' Use the specifried AltUnitSet for units display.
	''' </summary>
    Public Property AltUnitSet() As UnitsSystem.UnitSet
        Get
            Return mAltUnitSet
        End Get
        Set(ByVal Value As UnitsSystem.UnitSet)
            mAltUnitSet = Value
        End Set
    End Property

	''' <summary>
	''' Alternative format for units display
	''' </summary>
    Public Property AltFormat() As String
        Get
            Return mAltFormat
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                mAltFormat = ""
            Else
                mAltFormat = Value
            End If
        End Set
    End Property
#End Region

#Region "  Construction  "
	''' <summary>
	''' Default constructor.
	''' </summary> 
	''' <remarks>
	''' For streaming only.
	''' Do not use!
	''' </remarks>
    Sub New()                       ' For streaming only. Don not use!

    End Sub

	''' <summary>
	''' Constructor for the number.
	''' </summary>
    Sub New(ByVal _default As Double, ByVal _unitsText As String)
        Me.New(_default, UnitsDefinition.Units.Text)
        ' Set after the chained constructor so the given text replaces whatever that constructor
        ' stored.
        mTextUnits = _unitsText
    End Sub

	''' <summary>
	''' Constructor for the number.
	''' </summary>
    Sub New(ByVal _default As Double, ByVal _units As Units)
        mValue = _default
        ' Units are normalized to SI, and the units text comes from the normalized units, not from
        ' the ones passed in.
        mUnits = UnitsDefinition.SiUnits(_units)
        If mUnits <> UnitsDefinition.Units.Text Then
            mTextUnits = UnitsDefinition.UnitsText(CInt(mUnits))
        End If
    End Sub

	''' <summary>
	''' Copy constructor.
	''' </summary>
	''' <remarks>Used mainly by ParameterList.Copy
	''' to copy non-text parameters to a new list.
	''' </remarks>
    Protected Friend Sub New(ByVal _parameter As DoubleParameter)
        MyBase.New(_parameter)
        mValue = _parameter.Value
        mMinValue = _parameter.MinValue
        mMaxValue = _parameter.MaxValue
        mUnits = _parameter.Units
        mTextUnits = _parameter.TextUnits
        mLastValidSource = _parameter.mLastValidSource
        mAltFormat = _parameter.mAltFormat
        mAltUnitSet = _parameter.mAltUnitSet
    End Sub

#End Region

#Region " Methods "

    Sub New(ByVal _default As Double, Optional ByVal _queryOnly As Boolean = False)
        mValue = _default
    End Sub

#Region "  Serialization  "

    Overrides Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, _
        ByVal _context As System.Runtime.Serialization.StreamingContext)

        MyBase.GetObjectData(_info, _context)
        ' Resume Next logs a failing AddValue and still runs the remaining ones.
        On Error GoTo L0
        With _info
            .AddValue(sValue, mValue, GetType(Double))
            .AddValue(sMinValue, mMinValue, GetType(Double))
            .AddValue(sMaxValue, mMaxValue, GetType(Double))
            ' mUnits is not written. Deserialization rebuilds it from this text, so the text must
            ' map back to the same units.
            .AddValue(sTextUnits, mTextUnits, GetType(String))
        End With
        Exit Sub
L0:
        SerializationError(Me, Err)
        Resume Next
    End Sub

    Public Sub New(ByVal _info As System.Runtime.Serialization.SerializationInfo, _
        ByVal _context As System.Runtime.Serialization.StreamingContext)

        MyBase.New(_info, _context)
        ' Set default values
        mValue = 0
        mMinValue = 0
        mMaxValue = Double.MaxValue
        mUnits = UnitsDefinition.Units.None
        mTextUnits = ""

        On Error GoTo L0
        With _info
            ' Fields are assigned directly, so ValidateValue does not run during deserialization.
            mValue = CDbl(.GetValue(sValue, GetType(Double)))
            mMinValue = CDbl(.GetValue(sMinValue, GetType(Double)))
            mMaxValue = CDbl(.GetValue(sMaxValue, GetType(Double)))
            mTextUnits = CStr(.GetValue(sTextUnits, GetType(String)))
        End With

        ' This runs even after a failed read, and then works from the default empty text.
        mUnits = UnitsDefinition.UnitsFromString(mTextUnits)
        Exit Sub
L0:
        DeserializationError(Me, Err)
        Resume Next
    End Sub


#End Region

#Region " Units and Conversions "

    Public Overridable Function DisplayUnits() As UnitsDefinition.Units
        ' Determine which Units to use.
        If Not mAltUnitSet Is Nothing Then
            Return mAltUnitSet.DisplayUnits
        Else
            Return UnitsSystem.Instance.DisplayUnits(Units)
        End If
    End Function

    ''' <summary>
    ''' Returns formatted text for the input value of the parameter in display units.
    ''' </summary>
    ''' <remarks>The function will use the units from the appropriate
    ''' default unit set, or mAltUnitSet if specified.</remarks>
    Public Function Text() As String
        Dim _value As String = Text(DisplayUnits)
        Return _value
    End Function

    ''' <summary>
    ''' Returns formatted text for the input value of the parameter in input units.
    ''' </summary>
    Public Function Text(ByVal _units As UnitsDefinition.Units) As String
        ' mAltFormat is Protected, so it can be Nothing even though the AltFormat setter maps
        ' Nothing to an empty string.
        If mAltFormat Is Nothing Then
            Return UnitText(Value, _units, 0, "")
        ElseIf mAltFormat = "" Then
            Return UnitText(Value, _units, 0, "")
        Else
            Return UnitText(Value, _units, mAltFormat, 0)
        End If
    End Function

    Public Overrides Function ValueString(Optional ByVal WithUnits As Boolean = True) As String
        Dim _str As String
        If WithUnits Then
            ' Text units are not converted. The number is formatted without units, then a space
            ' and the translated units text are added.
            If Units = Units.Text Then
                _str = UnitText(Value, UnitsDefinition.Units.None, 0, "")
                Dim _textUnits As String = TextUnits
                _textUnits = mTranslator.Translate(_textUnits, 0)
                _str = _str & " " & _textUnits
            Else
                _str = UnitTextWithUnits(Value, DisplayUnits, 0)
            End If
        Else
            If Units = Units.Text Then
                _str = UnitText(Value, UnitsDefinition.Units.None, 0, "")
            Else
                _str = UnitText(Value, DisplayUnits, 0, "")
            End If
        End If
        Return _str
    End Function

    Public Overrides Function UnitsString() As String
        Dim _units As UnitsDefinition.Units = DisplayUnits()
        Dim _str As String = UnitsDefinition.UnitsText(CInt(_units))
        Return _str
    End Function

    Public Overrides Function TypeString() As String
        Return "double"
    End Function

    Public Overrides Function EnumString() As String
        Dim _str As String = Parent.EnumName(Value)
        Return _str
    End Function

    Public Function FullText() As String
        Dim _str As String = Name & " = " & ValueString()
        Return _str
    End Function

    Public Function FullText(ByVal _len As Integer) As String
        Dim _str As String = FullText()
        ' Pads with spaces up to _len. For example, a 12-character string with _len 20 gets 8
        ' spaces. Longer strings are returned unchanged, not cut.
        Do While _str.Length < _len
            _str = _str & " "
        Loop
        Return _str
    End Function


    Public Function FullXlateText() As String
        Dim _str As String = mTranslator.Translate(Name, 0)
        _str = _str & " = " & ValueString()
        Return _str
    End Function

    Public Function FullXlateText(ByVal _len As Integer) As String
        Dim _str As String = FullXlateText()
        Do While _str.Length < _len
            _str = _str & " "
        Loop
        Return _str
    End Function

    ''' <summary>
    ''' Sets Value given a value in specified units.
    ''' </summary>
    Public Overloads Sub SetValue(ByVal _value As Double, ByVal _units As UnitsDefinition.Units)

        ' Value is stored in SI. The setter then validates the converted number against the SI
        ' limits.
        Value = UnitsDefinition.SiValue(_value, _units)

    End Sub

	''' <summary>
	'''  Sets Value given a value in the DisplayUnts.
	''' </summary>
    Public Overloads Sub SetValue(ByVal _value As Double)
        ' The meaning of _value depends on DisplayUnits, and so on AltUnitSet.
        SetValue(_value, DisplayUnits)
    End Sub


    Public Overloads Overrides Function ParseAndSetValue(ByVal _value As String) As Boolean
        Return ParseAndSetValue(_value, Nothing)
    End Function
    Public Overloads Function ParseAndSetValue(ByVal _value As String, _
        ByVal _altUnitSet As UnitsSystem.UnitSet) As Boolean

        ' A given unit set is kept for later display. Nothing leaves the current one in place.
        If Not _altUnitSet Is Nothing Then
            mAltUnitSet = _altUnitSet
        End If

        Dim _enum As Object = Nothing
        ' Enum names are tried first, and only when a parent node exists. A matched enum value is
        ' stored without unit conversion.
        If Not mParentNode Is Nothing Then
            'is this an enum?
            _enum = mParentNode.EnumValue(_value)
        End If

        If _enum Is Nothing Then
            Dim _units As UnitsDefinition.Units
            Dim _number As Double
            If ParseValueWithUnits(_value, _number, _units) Then
                ' A bare number is read in display units and converted to SI. A number with
                ' explicit units is stored as parsed.
                If _units = UnitsDefinition.Units.None Then
                    _units = DisplayUnits()
                    _number = UnitsDefinition.SiValue(_number, _units)
                End If
                ' Returns True once parsing succeeds, even if validation then marks the value
                ' Errored. On a failed parse, Value is unchanged and the result is False.
                Value = _number
                Return True
            End If
        Else
            Value = CDbl(_enum)
            Return True
        End If
        Return False
    End Function


	''' <summary>
	''' Returns Value in specified units
	''' </summary>
    Public Overloads Function GetValue(ByVal _units As UnitsDefinition.Units) As Double
        Return UnitsDefinition.UnitValue(Value, _units)
    End Function

	''' <summary>
	''' Returns Value in the default DisplayUnits.
	''' </summary>
    Public Overloads Function GetValue() As Double
        Return GetValue(DisplayUnits())
    End Function
    ''' <summary>
    ''' Returns True if Parameter is currently storing a no-error value.
    ''' </summary>
    ''' <remarks>If False, the Parameter stores an Error Constant, otherwise the Parameter 
    ''' is valid and will not report an error when Validated.</remarks>
    Public Function ValidateValue() As Boolean
        ' A Constant source is never checked and always returns True. Errored is never recorded as
        ' the last valid source.
        If Source <> Globals.ValueSources.Constant Then
            If Source <> Globals.ValueSources.Errored Then
                mLastValidSource = Source
            End If
            ' NaN is tested separately because every comparison with NaN is False and would let it
            ' pass the limits.
            If Double.IsNaN(Value) Or Value < MinValue Or Value > MaxValue Then
                Source = Globals.ValueSources.Errored
                Return False
            ElseIf Source = Globals.ValueSources.Errored Then
                ' For example, with limits 0 to 10, setting 12 marks Source Errored and returns
                ' False, and setting 5 then restores the earlier source. LowLimit, the initial
                ' value of mLastValidSource, is never restored, so Source then stays Errored
                ' although True is returned.
                If mLastValidSource <> Globals.ValueSources.LowLimit Then
                    Source = mLastValidSource
                End If
            End If
        End If
        Return True
    End Function

    Public Overrides Sub Copy()
        ' Copies the stored SI value, not the display-unit value.
        CopyToClipboard(Value)
    End Sub


#End Region

#End Region

End Class
