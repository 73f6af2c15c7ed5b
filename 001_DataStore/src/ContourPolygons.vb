' Holds the result of one contouring run. It carries the label fields stamped by the grid's Build
' methods (name, symbol, value index, low and high thresholds, units, level and direction flag).
' It also carries Polygons, whose entries are ArrayLists of ContourPoint, each forming one chain.
' Serialization writes and reads every field by name, and errors do not stop the remaining fields.
Imports System.Runtime.Serialization

<Serializable()> Public Class ContourPolygons
   Implements ISerializable

   Public Name As String
   Public Symbol As String
   Public Index As Integer
   Public LoValue As Single
   Public HiValue As Single
   Public Units As UnitsDefinition.Units = UnitsDefinition.Units.None
   Public Level As Integer
   Public BiggerIsBetter As Boolean
   ''' <summary>
   ''' Each element is one chain from GetContours. A chain is closed when its first and last points
   ''' coincide.
   ''' </summary>
   Public Polygons As New ArrayList

   Public Sub New()

   End Sub

   Public Overridable Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData
      On Error GoTo EH
      With _info
         .AddValue("Name", Name, GetType(String))
         .AddValue("Symbol", Symbol, GetType(String))
         .AddValue("Index", Index, GetType(Integer))
         .AddValue("LoValue", LoValue, GetType(Single))
         .AddValue("HiValue", HiValue, GetType(Single))
         .AddValue("Units", Units, GetType(UnitsDefinition.Units))
         .AddValue("Level", Level, GetType(Integer))
         .AddValue("BiggerIsBetter", BiggerIsBetter, GetType(Boolean))
         .AddValue("Polygons", Polygons, GetType(ArrayList))
      End With
      Exit Sub
EH:
      ErrorHandler.SerializationError(Me, Err)
      Resume Next
   End Sub

   Public Sub New(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
      Me.New()
      On Error GoTo EH
      With _info
         Name = CStr(.GetValue("Name", GetType(String)))
         Symbol = CStr(.GetValue("Symbol", GetType(String)))
         Index = CInt(.GetValue("Index", GetType(Integer)))
         LoValue = CSng(.GetValue("LoValue", GetType(Single)))
         HiValue = CSng(.GetValue("HiValue", GetType(Single)))
         ' Units is read back as an Integer and then cast to the enum.
         Units = CType(CInt(.GetValue("Units", GetType(UnitsDefinition.Units))), UnitsDefinition.Units)
         Level = CInt(.GetValue("Level", GetType(Integer)))
         BiggerIsBetter = CBool(.GetValue("BiggerIsBetter", GetType(Boolean)))
         Polygons = CType(.GetValue("Polygons", GetType(ArrayList)), ArrayList)
      End With
      Exit Sub

EH:
      Resume Next
   End Sub
End Class
