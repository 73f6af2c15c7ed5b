' Keeps one Single value together with lower and upper limits, a unit and its text, and shows or
' parses it in display units. Every write through Value, MinValue, MaxValue, SetValue or
' ParseAndSetValue runs ValidateValue, which marks the inherited Source as Errored while the value
' is NaN or out of range and restores it once the value is back in range. AltUnitSet, when set,
' replaces the global UnitsSystem choice of display units. Serialization writes the value, the
' limits and the unit text, and Units is rebuilt from that text on load.
#Region " Imports "

Imports System.Runtime.Serialization

#End Region

<Serializable()> _
Public Class SingleParameter
  Inherits Parameter

#Region " Member Variables "

  Private Const sValue As String = "SingleValue"
  Protected mValue As Single

  Private Const sMinValue As String = "MinValue"
  Protected mMinValue As Single = 0

  Private Const sMaxValue As String = "MaxValue"
  Protected mMaxValue As Single = System.Single.MaxValue

  Private Const sUnits As String = "Units"
  Protected mUnits As Units = Units.None

  Private Const sTextUnits As String = "TextUnits"
  Protected mTextUnits As String = String.Empty

  Protected mAltUnitSet As UnitsSystem.UnitSet
  Protected mAltFormat As String = ""

  ''' <summary>
  ''' Holds the Source that applied before a value went out of range. Its initial LowLimit means
  ''' that no such Source has been recorded yet.
  ''' </summary>
  Private mLastValidSource As ValueSources = ValueSources.LowLimit
  Private mTranslator As Translator = Translator.Instance()

#End Region

#Region " Properties "

  Public Property Value() As Single
    Get
      Return mValue
    End Get
    Set(ByVal Value As Single)
      mValue = Value
      ValidateValue()
    End Set
  End Property

  Public Property MinValue() As Single
    Get
      Return mMinValue
    End Get
    Set(ByVal Value As Single)
      ' Changing a limit re-checks the current value, so narrowing the range can flag a value that
      ' was already stored.
      mMinValue = Value
      ValidateValue()
    End Set
  End Property

  Public Property MaxValue() As Single
    Get
      Return mMaxValue
    End Get
    Set(ByVal Value As Single)
      mMaxValue = Value
      ValidateValue()
    End Set
  End Property

  Public ReadOnly Property Units() As Units
    Get
      Return mUnits
    End Get
  End Property

  Public ReadOnly Property TextUnits() As String
    Get
      Return mTextUnits
    End Get
  End Property

  Public Property AltUnitSet() As UnitsSystem.UnitSet
    Get
      Return mAltUnitSet
    End Get
    Set(ByVal _UnitSet As UnitsSystem.UnitSet)
      mAltUnitSet = _UnitSet
    End Set
  End Property

  Public Property AltFormat() As String
    Get
      Return mAltFormat
    End Get
    Set(ByVal _format As String)
      If _format Is Nothing Then
        mAltFormat = ""
      Else
        mAltFormat = _format
      End If
    End Set
  End Property

#End Region

#Region " Constructors "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal _default As Single, ByVal _unitsText As String)
    ' The given text replaces whatever unit text the chained constructor set.
    Me.New(_default, Units.Text)
    mTextUnits = _unitsText
  End Sub

  Public Sub New(ByVal _default As Single, ByVal _units As Units)
    MyBase.New()
    ' The default is assigned straight to the field, so ValidateValue does not run here.
    mValue = _default
    mUnits = SiUnits(_units)
    If mUnits <> Units.Text Then
      mTextUnits = UnitsText(mUnits)
    End If
  End Sub

  Protected Friend Sub New(ByVal _parameter As SingleParameter)
    MyBase.New(_parameter)
    mValue = _parameter.Value
    mMinValue = _parameter.MinValue
    mMaxValue = _parameter.MaxValue
    mUnits = _parameter.Units
    mTextUnits = _parameter.TextUnits
    ' The private fields are copied as well, so the copy restores Source and formats its value the
    ' same way as the original.
    mLastValidSource = _parameter.mLastValidSource
    mAltUnitSet = _parameter.mAltUnitSet
    mAltFormat = _parameter.mAltFormat
  End Sub

  Public Sub New(ByVal _default As Single)
    MyBase.New()
    mValue = _default
  End Sub

#End Region

#Region " Serialization "

  Public Overrides Sub GetObjectData( _
   ByVal _info As SerializationInfo, _
   ByVal _context As StreamingContext)

    MyBase.GetObjectData(_info, _context)
    ' The handler is armed only after the base call, so errors raised in the base class are not
    ' routed to it.
    On Error GoTo ErrorHandler
    With _info
      .AddValue(sValue, mValue, GetType(Single))
      .AddValue(sMinValue, mMinValue, GetType(Single))
      .AddValue(sMaxValue, mMaxValue, GetType(Single))
      .AddValue(sTextUnits, mTextUnits, GetType(String))
    End With
    Exit Sub

ErrorHandler:
    ErrorHandler.SerializationError(Me, Err)
    Resume Next
  End Sub

  Public Sub New( _
   ByVal _info As SerializationInfo, _
   ByVal _context As StreamingContext)

    MyBase.New(_info, _context)
    ' The defaults are set first because Resume Next skips any assignment that fails, and the
    ' field then keeps its default.
    mValue = 0
    mMinValue = 0
    mMaxValue = System.Single.MaxValue
    mUnits = Units.None
    mTextUnits = ""
    On Error GoTo ErrorHandler
    With _info
      mValue = CSng(.GetValue(sValue, GetType(Single)))
      mMinValue = CSng(.GetValue(sMinValue, GetType(Single)))
      mMaxValue = CSng(.GetValue(sMaxValue, GetType(Single)))
      mTextUnits = CStr(.GetValue(sTextUnits, GetType(String)))
    End With

    ' Units itself is never serialized and is derived from the stored text.
    mUnits = UnitsFromString(mTextUnits)

    Exit Sub

ErrorHandler:
    ErrorHandler.DeserializationError(Me, Err)
    Resume Next

  End Sub

#End Region

#Region " Methods "

  Overridable Function DisplayUnits() As Units
    ' An alternate unit set takes precedence over the global display units for this parameter's
    ' Units.
    If mAltUnitSet IsNot Nothing Then
      Return mAltUnitSet.DisplayUnits
    End If
    Return UnitsSystem.Instance.DisplayUnits(Units)
  End Function

  Function Text() As String
    Return Text(DisplayUnits)
  End Function

  Function Text(ByVal _units As Units) As String
    ' A Nothing or empty format uses the overload without a format string, and any other format is
    ' passed on.
    If mAltFormat Is Nothing Then
      Return UnitText(Value, _units, 0, "")
    ElseIf mAltFormat = "" Then
      Return UnitText(Value, _units, 0, "")
    Else
      Return UnitText(Value, _units, mAltFormat, 0)
    End If
  End Function

  Overrides Function ValueString( _
          Optional ByVal WithUnits As Boolean = True) As String

    If WithUnits Then
      ' Free-text units cannot be converted, so the number is formatted unitless and the
      ' translated unit text is appended after a space.
      If Units = Units.Text Then
        ValueString = UnitText(Value, Units.None, 0, "")
        Dim u As String = TextUnits
        u = mTranslator.Translate(u, 0)
        ValueString += " " & u
      Else
        ValueString = UnitTextWithUnits(Value, DisplayUnits, 0)
      End If
    Else
      If Units = Units.Text Then
        ValueString = UnitText(Value, Units.None, 0, "")
      Else
        ValueString = UnitText(Value, DisplayUnits, 0, "")
      End If
    End If
  End Function

  Overrides Function UnitsString() As String
    UnitsString = UnitsText(DisplayUnits)
  End Function

  Overrides Function TypeString() As String
    TypeString = "single"

  End Function

  Overrides Function EnumString() As String
    EnumString = Parent.EnumName(Value)
  End Function

  Function FullText() As String
    Return Name & " = " & ValueString()
  End Function

  Function FullText(ByVal _len As Integer) As String
    FullText = FullText()
    ' Pads on the right only and never truncates. For example, "Gain = 3" (8 characters) with _len
    ' 12 gets 4 spaces.
    Do While FullText.Length < _len
      FullText += " "
    Loop
  End Function

  Function FullXlateText() As String
    FullXlateText = mTranslator.Translate(Name, 0)
    FullXlateText += " = "
    FullXlateText = FullXlateText & ValueString()
  End Function

  Function FullXlateText(ByVal _len As Integer) As String
    FullXlateText = FullXlateText()
    Do While FullXlateText.Length < _len
      FullXlateText += " "
    Loop
  End Function

  Sub SetValue(ByVal _value As Single, ByVal _units As Units)
    Value = CSng(SiValue(_value, _units))
  End Sub

  Sub SetValue(ByVal _value As Single)
    ' A bare number is taken to be in display units.
    SetValue(_value, DisplayUnits)
  End Sub

  Overrides Function ParseAndSetValue(ByVal _value As String) As Boolean
    Return ParseAndSetValue(_value, Nothing)
  End Function
  Overloads Function ParseAndSetValue(ByVal _value As String, ByVal _altUnitSet As UnitsSystem.UnitSet) As Boolean
    Dim v As Double
    Dim u As Units
    Dim o As Object = Nothing

    ' A non-Nothing unit set is kept for later calls, and Nothing leaves the current one in place.
    If _altUnitSet IsNot Nothing Then
      mAltUnitSet = _altUnitSet
    End If

    If mParentNode IsNot Nothing Then
      ' Enumeration names are tried first, so text that matches one sets that entry's value and is
      ' not parsed as a number.
      o = mParentNode.EnumValue(_value)
    End If

    If o Is Nothing Then
      If ParseValueWithUnits(_value, v, u) Then
        ' Only a number without units is read as display units and converted with SiValue. A
        ' number that names its units is stored as ParseValueWithUnits returned it.
        If u = Units.None Then
          u = DisplayUnits()
          v = SiValue(v, u)
        End If
        ' True is returned even when the new value breaks the limits, and that case shows only in
        ' Source.
        Value = CSng(v)
        Return True
      End If
    Else
      Value = CType(o, Single)
      Return True
    End If
    ' Unparseable text leaves Value and Source unchanged.
    Return False
  End Function

  Function GetValue(ByVal _units As Units) As Single
    Return CSng(UnitValue(Value, _units))
  End Function

  Function GetValue() As Single
    Return GetValue(DisplayUnits)
  End Function

  Function ValidateValue() As Boolean
    ' A Constant source is never changed, and it always returns True.
    If Source <> ValueSources.Constant Then
      If Source <> ValueSources.Errored Then
        mLastValidSource = Source
      End If
      ' IsNaN is needed because comparisons with NaN are false and would let NaN pass the range
      ' test. For example, with limits 0 to 10, 12 sets Errored and a later 5 restores the
      ' recorded Source.
      If Single.IsNaN(Value) Or Value < MinValue Or MaxValue < Value Then
        Source = ValueSources.Errored
        Return False
      ElseIf Source = ValueSources.Errored Then
        If mLastValidSource <> ValueSources.LowLimit Then
          Source = mLastValidSource
        End If
      End If
    End If

    Return True
  End Function

  Overrides Sub Copy()
    CopyToClipboard(Value)
  End Sub

#End Region

End Class
