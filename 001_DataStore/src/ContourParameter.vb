' Holds a contour grid, a tuning point and a contour point as one serializable parameter that
' extends Parameter. Custom serialization lets the base class handle its own data first, then
' writes or reads the three values under fixed string keys. Both directions send failures to
' ErrorHandler and then continue with the next value.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class ContourParameter
    Inherits Parameter
    ''' <summary>
    ''' These keys are where GetObjectData stores each field and where the deserialization
    ''' constructor reads it back, so both sides must use the same strings.
    ''' </summary>
    Protected Const sValue As String = "ContourValue"
    Protected mValue As ContourGrid
    Protected Const sTuningPoint As String = "TuningPoint"
    Protected mTuningPoint As ContourPoint
    Protected Const sContourPoint As String = "ContourPoint"
    Protected mContourPoint As ContourPoint

#Region "Properties"
    Public Property Value() As ContourGrid
        Get
            Return mValue
        End Get
        Set(ByVal Value As ContourGrid)
            mValue = Value
        End Set
    End Property
    Public Property TuningPoint() As ContourPoint
        Get
            Return mTuningPoint
        End Get
        Set(ByVal Value As ContourPoint)
            mTuningPoint = Value
        End Set
    End Property
    Public Property ContourPoint() As ContourPoint
        Get
            Return mContourPoint
        End Get
        Set(ByVal Value As ContourPoint)
            mContourPoint = Value
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal grid As ContourGrid)
        mValue = grid
    End Sub
    ''' <summary>
    ''' The base part comes from Parameter's own constructor, then the three values are taken from
    ''' the source's properties.
    ''' </summary>
    Protected Friend Sub New(ByVal parameter As ContourParameter)
        MyBase.New(parameter)
        mValue = parameter.Value
        mTuningPoint = parameter.TuningPoint
        mContourPoint = parameter.ContourPoint
    End Sub
    Public Overrides Sub GetObjectData(ByVal _info As System.Runtime.Serialization.SerializationInfo, ByVal _context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(_info, _context)
        ' If an AddValue fails, the handler reports it and Resume Next continues with the
        ' following line, so one bad value does not stop the others from being written.
        On Error GoTo Err_Renamed

        With _info
            .AddValue(sValue, mValue, GetType(ContourGrid))
            .AddValue(sTuningPoint, mTuningPoint, GetType(ContourPoint))
            .AddValue(sContourPoint, mContourPoint, GetType(ContourPoint))
        End With
        Exit Sub
Err_Renamed:
        ErrorHandler.SerializationError(Me, Err)
        Resume Next
    End Sub
    Public Sub New(ByVal _info As SerializationInfo, ByVal _context As StreamingContext)
        MyBase.New(_info, _context)
        On Error GoTo Err_Renamed

        With _info
            mValue = CType(.GetValue(sValue, GetType(ContourGrid)), ContourGrid)
            mTuningPoint = CType(.GetValue(sTuningPoint, GetType(ContourPoint)), ContourPoint)
            mContourPoint = CType(.GetValue(sContourPoint, GetType(ContourPoint)), ContourPoint)
        End With
        Exit Sub
Err_Renamed:
        ' Only errors whose description mentions ContourGrid are reported. Any other failure is
        ' passed over silently and Resume Next moves on, leaving that field unset.
        If Err.Description.IndexOf("ContourGrid") >= 0 Then
            ErrorHandler.DeserializationError(Me, Err)
        End If
        Resume Next
    End Sub
#End Region

#Region "Methods"
    Public Overrides Sub Copy()
    End Sub
#End Region


End Class
