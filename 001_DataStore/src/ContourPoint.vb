' Holds one grid sample: X and Y coordinates, a list of Z values whose positions are named by the
' owning grid's value names, and warning and error flags with messages. HasError excludes a point
' from ContourForValue, and from RangeValues when requested. The class has no behaviour beyond a
' copy constructor and its serialization pair.
Imports System.Runtime.Serialization

<Serializable()> Public Class ContourPoint
   Implements ISerializable

   Public X As SingleParameter
   Public Y As SingleParameter
   Public Z As New ArrayList
   Public HasWarning As Boolean
   Public WarnMsg As String = String.Empty
   Public HasError As Boolean
   Public ErrMsg As String = String.Empty

   Public Sub New()

   End Sub

   ''' <summary>
   ''' Builds new SingleParameters from X, Y and, when includeZ is True, from each Z value;
   ''' otherwise Z stays empty. The loop variable's type casts each Z entry to SingleParameter, so
   ''' an entry of another type raises an error. GetContours uses this constructor to build polygon
   ''' points.
   ''' </summary>
   Public Sub New(ByVal contourPoint As ContourPoint, ByVal includeZ As Boolean)
      Me.New()

      Me.X = New SingleParameter(contourPoint.X)
      Me.Y = New SingleParameter(contourPoint.Y)
      Dim eachZ As SingleParameter
      If includeZ Then
         For Each eachZ In contourPoint.Z
            Me.Z.Add(New SingleParameter(eachZ))
         Next
      End If
      Me.HasWarning = contourPoint.HasWarning
      Me.WarnMsg = contourPoint.WarnMsg
      Me.HasError = contourPoint.HasError
      Me.ErrMsg = contourPoint.ErrMsg
   End Sub


   ''' <summary>
   ''' Writes all seven fields. An error is reported, and the remaining fields are still written.
   ''' </summary>
   Public Overridable Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData
      On Error GoTo EH
      With _info
         .AddValue("X", X, GetType(SingleParameter))
         .AddValue("Y", Y, GetType(SingleParameter))
         .AddValue("Z", Z, GetType(ArrayList))
         .AddValue("HasWarning", HasWarning, GetType(Boolean))
         .AddValue("WarnMsg", WarnMsg, GetType(String))
         .AddValue("HasError", HasError, GetType(Boolean))
         .AddValue("ErrMsg", ErrMsg, GetType(String))
      End With

      Exit Sub
EH:
      ErrorHandler.SerializationError(Me, Err)
      Resume Next
   End Sub

   ''' <summary>
   ''' A field that fails to read is skipped silently and keeps its initial value.
   ''' </summary>
   Public Sub New(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
      Me.New()
      On Error GoTo EH
      With _info
         X = CType(.GetValue("X", GetType(SingleParameter)), SingleParameter)
         Y = CType(.GetValue("Y", GetType(SingleParameter)), SingleParameter)
         Z = CType(.GetValue("Z", GetType(ArrayList)), ArrayList)
         HasWarning = CBool(.GetValue("HasWarning", GetType(Boolean)))
         WarnMsg = CStr(.GetValue("WarnMsg", GetType(String)))
         HasError = CBool(.GetValue("HasError", GetType(Boolean)))
         ErrMsg = CStr(.GetValue("ErrMsg", GetType(String)))
      End With
      Exit Sub

EH:
      Resume Next
   End Sub
End Class
