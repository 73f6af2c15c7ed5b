''' <summary>
''' Represents a cross-section of the inflow or upstream boundary tickmark
''' </summary>
''' <remarks>Cross-section computations are limited to the middle of the tickmark!</remarks>
Public NotInheritable Class XticNode
#Region "private data"
    Public Const sXticNode As String = "XticNode"
    'Shape parameters
    Protected mXX As Double 'cross-section x location

    'Hydraulic properties
    Protected mTX As Double 'free surface top width
    Protected mTadvX As Double 'wetted perimeter (advanced)
    Protected mVX As Double 'volume per unit length
    Protected mdTdX As Double 'Change in top width per unit of depth
    Protected mYX As Double 'normal depth
    Protected mQX As Double ' discharge at N + 1 time level
    Protected mZwpX As Double 'depth at wetted perimeter
    Protected mC As Double 'relevant hydraulic variable

#End Region

#Region "public properties"

    ''' <summary>
    ''' x location of cross-section
    ''' </summary>
    Public ReadOnly Property XX() As Double
        Get
            ' XX is set only by the constructors, so a node cannot change its location after it is
            ' created.
            Return mXX
        End Get
    End Property

    ''' <summary>
    ''' Free surface top width
    ''' </summary>
    Public Property TX() As Double
        Get
            Return mTX
        End Get
        Protected Friend Set(ByVal value As Double)
            ' Every setter is Protected Friend and the class is NotInheritable, so only code in
            ' this assembly can change the hydraulic state. Outside callers get read-only values.
            mTX = value
        End Set
    End Property

    ''' <summary>
    ''' Advance wetted perimeter
    ''' </summary>
    Public Property TadvX() As Double
        Get
            Return mTadvX
        End Get
        Protected Friend Set(ByVal value As Double)
            mTadvX = value
        End Set
    End Property

    ''' <summary>
    ''' cross-section volume
    ''' </summary>
    Public Property VX() As Double
        Get
            Return mVX
        End Get
        Protected Friend Set(ByVal value As Double)
            mVX = value
        End Set
    End Property

    ''' <summary>
    ''' Change in top width per unit of depth
    ''' </summary>
    Public Property dTdX() As Double
        Get
            Return mdTdX
        End Get
        Protected Friend Set(ByVal value As Double)
            mdTdX = value
        End Set
    End Property

    ''' <summary>
    ''' normal depth
    ''' </summary>
    Public Property YX() As Double
        Get
            Return mYX
        End Get
        Protected Friend Set(ByVal value As Double)
            mYX = value
        End Set
    End Property

    ''' <summary>
    ''' discharge at N+1 time level
    ''' </summary>
    Public Property QX() As Double
        Get
            Return mQX
        End Get
        Protected Friend Set(ByVal value As Double)
            mQX = value
        End Set
    End Property

    ''' <summary>
    ''' Depth at wetted perimeter
    ''' </summary>
    Public Property ZwpX() As Double
        Get
            Return mZwpX
        End Get
        Protected Friend Set(ByVal value As Double)
            mZwpX = value
        End Set
    End Property

    ''' <summary>
    ''' Put the hydraulic property at this location
    ''' This is used for flux-volume computations.
    ''' </summary>
    Public Property C() As Double
        Get
            ' Neither constructor sets C. It stays 0.0 until the flux-volume code assigns it.
            Return mC
        End Get
        Protected Friend Set(ByVal value As Double)
            mC = value
        End Set
    End Property

#End Region

#Region "public methods"

    ''' <summary>
    ''' Only the location is set here. Every hydraulic value, including C, stays 0.0 until it is
    ''' assigned through the Friend setters.
    ''' </summary>
    Public Sub New(ByVal XX As Double)
        mXX = XX
    End Sub

    ''' <summary>
    ''' Creates a cross-section with its top width, discharge, volume, depth,
    ''' wetted perimeter depth and advance wetted perimeter.
    ''' </summary>
    Public Sub New(ByVal XX As Double, ByVal TX As Double, _
   ByVal QX As Double, ByVal VX As Double, ByVal YX As Double, _
   ByVal ZX As Double, ByVal TadvX As Double)
        ' The arguments come in the order TX, QX, VX, YX, ZX, TadvX, which is not the field order.
        ' Positional callers must follow the signature. ZX is stored as the wetted perimeter
        ' depth.
        mXX = XX
        mTX = TX
        mQX = QX
        mVX = VX
        mdTdX = 1.0# / VX
        mYX = YX
        mZwpX = ZX
        mTadvX = TadvX
    End Sub

#End Region
End Class
