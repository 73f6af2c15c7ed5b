Imports System.Reflection

''' <summary>
''' SrfrAPI - Surface Irrigation Simulator
''' </summary>
''' 
<CLSCompliant(True)> _
Public Class SrfrAPI
    Public Const sSrfr As String = "SRFR"
    Public Enum SrfrErrorCodes
        NoError = 0
        MissingInput = 1
        InvalidParameter = 2
        InvalidSelection = 3
        InvalidVaryByLoc = 4
        InvalidVaryByTime = 5
        InvalidVaryByLocTime = 6
        InvalidSolutionModel = 7
        SimulationFailed = 101
        SimulationStopped = 102
        OperationFailed = 103
        QinTooSmall = 104
    End Enum

    ''' <summary>
    ''' These are Shared, so one error code and message serve all instances and every static helper.
    ''' Any validator that passes clears them.
    ''' </summary>
    Private Shared mSrfrErrorCode As SrfrErrorCodes, mSrfrErrorMsg As String
    ''' <summary>
    ''' Get or Set a SrfrErrorCode
    ''' </summary>
    ''' <value>SrfrErrorCodes</value>
    ''' <returns>SrfrErrorCode</returns>
    ''' <remarks>Takes on values from the SrfrErrorCodes enumeration</remarks>
    Public Shared Property SrfrErrorCode() As SrfrErrorCodes
        Get
            Return mSrfrErrorCode
        End Get
        Set(ByVal Value As SrfrErrorCodes)
            mSrfrErrorCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Get or Set a SrfrErrorMsg
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>SrfrErrorMsg</returns>
    ''' <remarks>an error message string to go with SrfrErrorCode</remarks>
    Public Shared Property SrfrErrorMsg() As String
        Get
            Return mSrfrErrorMsg
        End Get
        Set(ByVal Value As String)
            mSrfrErrorMsg = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears all defined SrfrErrors
    ''' </summary>
    Public Shared Sub ClearSrfrErrors()
        SrfrErrorCode = SrfrErrorCodes.NoError
        SrfrErrorMsg = String.Empty
    End Sub

    ''' <summary>Retrieves the assembly product name.</summary>
    Public Shared Function AssemblyTitle() As String

        ' Get all Title attributes on this assembly
        Dim attributes As Object() = _
           System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes( _
               GetType(AssemblyTitleAttribute), False)
        Dim Title As AssemblyTitleAttribute = Nothing

        ' Return the value of the Title attribute
        Title = CType(attributes(0), AssemblyTitleAttribute)
        ' This throws when the assembly lacks the attribute, because attributes(0) is read without
        ' a length check.
        Return Title.Title.ToString

    End Function

    ''' <summary>Retrieves the assembly company name.</summary>
    Public Shared Function AssemblyCompany() As String

        ' Get all Company attributes on this assembly
        Dim attributes As Object() = _
           System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes( _
               GetType(AssemblyCompanyAttribute), False)
        Dim Company As AssemblyCompanyAttribute = Nothing

        ' Return the value of the Company attribute
        Company = CType(attributes(0), AssemblyCompanyAttribute)
        Return Company.Company.ToString

    End Function

    ''' <summary>Retrieves the assembly copyright info.</summary>
    Public Shared Function AssemblyCopyright() As String

        ' Get all Copyright attributes on this assembly
        Dim attributes As Object() = _
           System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes( _
               GetType(AssemblyCopyrightAttribute), False)
        Dim Copyright As AssemblyCopyrightAttribute = Nothing

        ' Return the value of the Copyright attribute
        Copyright = CType(attributes(0), AssemblyCopyrightAttribute)
        Return Copyright.Copyright.ToString

    End Function

    ''' <summary>Retrieves the assembly description.</summary>
    Public Shared Function AssemblyDescription() As String

        ' Get all Description attributes on this assembly
        Dim attributes As Object() = _
           System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes( _
               GetType(AssemblyDescriptionAttribute), False)
        Dim Description As AssemblyDescriptionAttribute = Nothing

        ' Return the value of the Description attribute
        Description = CType(attributes(0), AssemblyDescriptionAttribute)
        Return Description.Description.ToString

    End Function

    Private mCrossSection As CrossSection
    ''' <summary>
    ''' Get or Set the crosssection object
    ''' </summary>
    Public Property CrossSection() As CrossSection
        Get
            Return mCrossSection
        End Get
        Set(ByVal value As CrossSection)
            mCrossSection = value
        End Set
    End Property

    Private mRoughness As Roughness
    ''' <summary>
    ''' Get or Set the Roughness object
    ''' </summary>
    Public Property Roughness() As Roughness
        Get
            Return mRoughness
        End Get
        Set(ByVal value As Roughness)
            mRoughness = value
        End Set
    End Property

    Private mInfiltration As Infiltration
    ''' <summary>
    ''' Get or Set the Infiltration object
    ''' </summary>
    Public Property Infiltration() As Infiltration
        Get
            Return mInfiltration
        End Get
        Set(ByVal value As Infiltration)
            mInfiltration = value
        End Set
    End Property

    Private mInflow As Inflow
    ''' <summary>
    ''' Get or Set the Inflow object
    ''' </summary>
    Public Property Inflow() As Inflow
        Get
            Return mInflow
        End Get
        Set(ByVal value As Inflow)
            mInflow = value
        End Set
    End Property

    Private mPlat As Plat
    Friend ReadOnly Property Plat() As Plat
        Get
            Return mPlat
        End Get
    End Property

    Private mContinuum As Continuum
    Friend ReadOnly Property Continuum() As Continuum
        Get
            Return mContinuum
        End Get
    End Property

    ''' <summary>
    ''' Shared and True by default, so the setting applies to all instances.
    ''' </summary>
    Private Shared mOptimized As Boolean = True
    Friend Shared Property Optimized() As Boolean
        Get
            Return mOptimized
        End Get
        Set(ByVal value As Boolean)
            mOptimized = value
        End Set
    End Property

    Private Shared mBreakpointsEnabled As Boolean
    Friend Shared Property BreakpointsEnabled() As Boolean
        Get
            Return mBreakpointsEnabled
        End Get
        Set(ByVal value As Boolean)
            mBreakpointsEnabled = value
        End Set
    End Property

    Private Shared mTimestepBreakpoint As Integer
    Friend Shared Property TimestepBreakpoint() As Integer
        Get
            Return mTimestepBreakpoint
        End Get
        Set(ByVal value As Integer)
            mTimestepBreakpoint = value
        End Set
    End Property

    Private Shared mIrrigation As Irrigation
    Public Shared ReadOnly Property Irrigation() As Irrigation
        Get
            Return mIrrigation
        End Get
    End Property

    Private Shared mNodeDetails As List(Of Globals.PropertyDetail)

    Public Shared Function NodeDetails() As List(Of Globals.PropertyDetail)
        ' Built on the first call and reused afterwards.
        If mNodeDetails Is Nothing Then
            mNodeDetails = New List(Of Globals.PropertyDetail)
            ' (PropertyInfo() To PropertyDetail and List(Of PropertyDetail)
            Dim nodeType As Type = GetType(Node)
            Dim nodePropertyInfoList As PropertyInfo() = _
                nodeType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)

            ' build a PropertyDetail object for each reflected property.
            Dim propInfo As PropertyInfo
            For Each propInfo In nodePropertyInfoList
                ' GetGetMethod(False) returns only public getters, so properties without one are
                ' left out.
                Dim getMethod As MethodInfo = propInfo.GetGetMethod(False)
                If Not getMethod Is Nothing Then
                    Dim symbol As String = propInfo.Name
                    Dim propertyType As Type = propInfo.PropertyType
                    Dim name As String = String.Empty
                    Dim unit As String = String.Empty
                    Dim access As Globals.PropAccess = Globals.PropAccess.RW
                    If propInfo.CanRead And Not propInfo.CanWrite Then
                        access = Globals.PropAccess.RO
                    ElseIf propInfo.CanWrite And Not propInfo.CanRead Then
                        access = Globals.PropAccess.WO
                    End If
                    ' Name and unit are passed empty for every detail built here.
                    Dim j As New Globals.PropertyDetail(symbol, name, unit, propertyType, access, getMethod)
                    mNodeDetails.Add(j)
                End If
            Next
        End If
        Return mNodeDetails
    End Function

    Public Shared Function NodeDetail(ByVal symbol As String) As Globals.PropertyDetail
        ' Nothing or an empty symbol returns Nothing without searching.
        If symbol Is Nothing OrElse symbol = String.Empty Then Return Nothing
        Dim details As List(Of Globals.PropertyDetail) = NodeDetails()
        ' iterate through the details looking for the PropertyDetail (j) with Symbol = symbol.
        ' Return j if found
        For Each j As Globals.PropertyDetail In details
            If j.Symbol = symbol Then Return j
        Next

        'Return Nothing if nothing was found.
        Return Nothing
    End Function

    ''' <summary>
    ''' Validate the Inputs for SrfrAPI.Simulate()
    ''' </summary>
    ''' <returns>SrfrErrorCodes</returns>
    ''' <remarks>SrfrErrorCode = NoError on valid inputs</remarks>
    Public Function ValidateInputs() As SrfrErrorCodes
        Dim myErrCode As SrfrErrorCodes = SrfrErrorCodes.NoError

        ' Order matters here. ValidateInflow reads mCrossSection.Length, so the cross section is
        ' checked first, and the first failure stops the chain.
        myErrCode = ValidateCrossSection()
        If myErrCode <> SrfrErrorCodes.NoError Then Return myErrCode

        myErrCode = ValidateRoughness()
        If myErrCode <> SrfrErrorCodes.NoError Then Return myErrCode

        myErrCode = ValidateInfiltration()
        If myErrCode <> SrfrErrorCodes.NoError Then Return myErrCode

        myErrCode = ValidateInflow()
        If myErrCode <> SrfrErrorCodes.NoError Then Return myErrCode

        Return myErrCode
    End Function

    ''' <summary>
    ''' Validate the all the Cross-Section Properties
    ''' </summary>
    ''' <returns>SrfrErrorCodes</returns>
    ''' <remarks>SrfrErrorCode = NoError on valid properties</remarks>
    Public Function ValidateCrossSection() As SrfrErrorCodes

        If mCrossSection Is Nothing Then
            SrfrErrorMsg = "CrossSection object is not defined"
            SrfrErrorCode = SrfrErrorCodes.MissingInput
            Return SrfrErrorCode
        End If

        ' On failure the returned code is whatever the shared SrfrErrorCode holds after
        ' ValidateProperties. Only the message gains the prefix.
        If Not mCrossSection.ValidateProperties() Then
            SrfrErrorMsg = "CrossSection: " & SrfrErrorMsg
            Return SrfrErrorCode
        Else
            Return SrfrErrorCodes.NoError
        End If

    End Function

    ''' <summary>
    ''' Validate the all the Roughness Properties
    ''' </summary>
    ''' <returns>SrfrErrorCodes</returns>
    ''' <remarks>SrfrErrorCode = NoError on valid properties</remarks>
    Public Function ValidateRoughness() As SrfrErrorCodes
        If mRoughness Is Nothing Then
            SrfrErrorMsg = "Roughness object is not defined"
            SrfrErrorCode = SrfrErrorCodes.MissingInput
            Return SrfrErrorCode
        End If

        If Not mRoughness.ValidateProperties() Then
            SrfrErrorMsg = "Roughness: " & SrfrErrorMsg
            Return SrfrErrorCode
        Else
            Return SrfrErrorCodes.NoError
        End If

    End Function

    ''' <summary>
    ''' Validate the all the Infiltration Properties
    ''' </summary>
    ''' <returns>SrfrErrorCodes</returns>
    ''' <remarks>SrfrErrorCode = NoError on valid properties</remarks>
    Public Function ValidateInfiltration() As SrfrErrorCodes
        If mInfiltration Is Nothing Then
            SrfrErrorMsg = "Infiltration object is not defined"
            SrfrErrorCode = SrfrErrorCodes.MissingInput
            Return SrfrErrorCode
        End If

        If Not mInfiltration.ValidateProperties() Then
            SrfrErrorMsg = "Infiltration: " & SrfrErrorMsg
            Return SrfrErrorCode
        Else
            Return SrfrErrorCodes.NoError
        End If

    End Function

    ''' <summary>
    ''' Validate the all the Inflow Properties
    ''' </summary>
    ''' <returns>SrfrErrorCodes</returns>
    ''' <remarks>SrfrErrorCode = NoError on valid properties</remarks>
    Public Function ValidateInflow() As SrfrErrorCodes
        If mInflow Is Nothing Then
            SrfrErrorMsg = "Inflow object is not defined"
            SrfrErrorCode = SrfrErrorCodes.MissingInput
            Return SrfrErrorCode
        End If


        ' A successful check overwrites the inflow's L with the cross-section length, so any L set
        ' on the Inflow is replaced. That step reads mCrossSection; ValidateInputs checks it
        ' first, but a direct call with no cross section set throws a NullReferenceException.
        If Not mInflow.ValidateProperties() Then
            SrfrErrorMsg = "Inflow: " & SrfrErrorMsg
            Return SrfrErrorCode
        Else
            'hidden override of system length
            mInflow.L = mCrossSection.Length
            Return SrfrErrorCodes.NoError
        End If

    End Function

    ''' <summary>
    ''' Simulate an irrigation event
    ''' </summary>
    ''' <param name="solmod">defines the solution modle to be used by the simulator</param>
    ''' <param name="name">to identify the simulation</param>
    ''' <remarks>Irrigation.ErrCode = NoError on successful simulation</remarks>
    Public Sub Simulate(ByVal solmod As SolutionModel, ByVal name As String)

        ' A missing solution model returns before validation and leaves the earlier Plat,
        ' Continuum and Irrigation in place.
        If solmod Is Nothing Then
            SrfrErrorCode = SrfrErrorCodes.InvalidParameter
            SrfrErrorMsg = "Solution Model is not defined"
            Return
        End If

        'validate inputs for simulaltion
        SrfrErrorCode = ValidateInputs()

        ' The validators set the shared code and message themselves. The code is also reassigned
        ' from the return value of ValidateInputs.
        If SrfrErrorCode = SrfrErrorCodes.NoError Then
            'reset Plat table
            If mPlat IsNot Nothing Then
                ' The previous Plat is cleared and disposed before a new one is built from the
                ' current inputs, so tables from an earlier run never carry over.
                mPlat.Tables.Clear()
                mPlat.Clear()
                mPlat.Dispose()
                mPlat = Nothing
            End If

            'create a new Plat for every sim - may change its charactersitics
            mPlat = New Plat(mCrossSection, mRoughness, mInfiltration)

            'create a new continuum for every sim as well
            'a different solution model may pertain
            If mContinuum IsNot Nothing Then
                mContinuum = Nothing
            End If

            mContinuum = New Continuum(mCrossSection, mRoughness, mInfiltration, mInflow, solmod)

            ' mIrrigation is Shared. A Simulate on any instance deletes and replaces the
            ' Irrigation seen through every SrfrAPI instance.
            If mIrrigation IsNot Nothing Then
                'reset the irrigation 
                mIrrigation.Delete()
                mIrrigation = Nothing
            End If

            mIrrigation = New Irrigation(mPlat, mInflow, mContinuum)

            'link the irrigation to the SrfrAPI
            Try
                ' The solution model is linked back to this instance before the run starts.
                solmod.SrfrAPI = Me
                mIrrigation.Simulate(solmod, name)
                SrfrErrorCode = mIrrigation.ErrCode
                SrfrErrorMsg = mIrrigation.ErrMsg
            Catch ex As Exception
                ' The irrigation's code and message are copied before rethrowing. Callers receive
                ' a new Exception carrying that message and can still read SrfrErrorCode.
                SrfrErrorCode = mIrrigation.ErrCode
                SrfrErrorMsg = mIrrigation.ErrMsg
                Throw New Exception(SrfrErrorMsg)
            End Try

        Else
            'could not validate inputs
            SrfrErrorMsg = "Input validation failed: " & SrfrErrorMsg
        End If

    End Sub

#Region "Hydraulic Properties Computed Directly from the Y,Ymax Input Parameters"

    Public Shared Function BorderStripFlowDepth(ByVal AY As Double, ByVal B As Double) As Double
        'returns the maximum possible flow depth given the area and top width and the limitation that it
        'can not be greater than Ymax.
        Dim Y As Double = 0
        ' The area spreads over width B with no Ymax limit. A nonpositive area or width returns 0.
        If 0 < AY And 0 < B Then Y = AY / B
        Return Y
    End Function

    Public Shared Function TrapezoidFlowDepth(ByVal AY As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                       ByVal BW As Double, ByVal SS As Double) As Double
        'returns the maximum possible flow depth given the area and other trapezoid parameters and the limitation.
        'also that it cannot be greater than Ymax.
        Dim Y As Double = 0
        If 0 < AY And 0 < BW And 0 < SS Then
            ' Positive root of SS*Y^2 + BW*Y - AY = 0. Example: BW = 0.2, SS = 1 and AY = 0.05
            ' give Y of about 0.145. SS = 0 or BW = 0 fails the guard and returns 0.
            Y = (-BW + Math.Sqrt((BW ^ 2) + 4 * SS * AY)) / (2 * SS)
            If Ymax < Y Then
                Dim YmaxArea As Double
                ' Above the bank the remaining area spreads over the flux surface width, so depth
                ' rises by (AY - area at Ymax)/FS. FS = 0 divides by zero.
                YmaxArea = BW * Ymax + SS * Ymax ^ 2
                'reduce AY and compute depth, Y that is greater than Ymax
                AY = AY - YmaxArea
                Y = Ymax + AY / FS
            End If
        End If
        Return Y
    End Function

    Public Shared Function PowerLawFlowDepth(ByVal AY As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                       ByVal C As Double, ByVal M As Double) As Double
        'returns the maximum possible flow depth given the area and other power law parameters and the 
        'existence of a cross-section limitation of Ymax and a width of FS
        Dim Y As Double = 0
        If 0 < AY And 0 < C And 0 < M Then
            ' Inverts A = C*Y^(M+1)/(M+1) through base-10 logs. Example: C = 1, M = 0.5 and AY =
            ' 0.01 give Y of about 0.061. M = 0 fails the guard and returns 0.
            Y = 10 ^ (Math.Log10((AY * (M + 1)) / C) / (M + 1))

            If Ymax < Y Then
                Dim YmaxArea As Double = C * Ymax ^ (M + 1) / (M + 1)
                AY = AY - YmaxArea
                Y = Ymax + AY / FS
            End If
        End If
        Return Y
    End Function

    Public Shared Sub BorderStripFlowProperties(ByVal Y As Double, ByVal Ymax As Double, ByVal W As Double, _
                                 ByRef B As Double, ByRef dBdY As Double, _
                                 ByRef AY As Double, ByRef dAYdY As Double, _
                                 ByRef WP As Double, ByRef dWPdY As Double, _
                                 ByRef RH As Double, ByRef PF As Double)


        Try
            ' A dry or negative depth returns every property as zero, so no division by a zero
            ' perimeter happens.
            If Y <= 0 Then
                B = 0
                dBdY = 0
                AY = 0
                dAYdY = 0
                WP = 0
                dWPdY = 0
                RH = 0
                PF = 0
                Return
            End If

            B = W
            dBdY = 0
            AY = B * Y
            dAYdY = B
            ' The perimeter counts both side walls, 2*Y.
            WP = B + 2 * Y
            dWPdY = 2
            RH = AY / WP
            ' PF is the first moment of the flow area about the water surface, B*Y^2/2 for a
            ' rectangle. Ymax plays no part for border strips.
            PF = (B * Y ^ 2) / 2
        Catch ex As Exception
            Throw New Exception("BorderStripFlowProperties()", ex)
        End Try
    End Sub

    Public Shared Sub TrapezoidFlowProperties(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                          ByVal BW As Double, ByVal SS As Double, _
                          ByRef B As Double, ByRef dBdY As Double, _
                          ByRef AY As Double, ByRef dAYdY As Double, _
                          ByRef WP As Double, ByRef dWPdY As Double, _
                          ByRef RH As Double, ByRef PF As Double)
        'given Y, W0, SS and limitations in Ymax and Width Y, W0, SS, Ymax and FS, returns B, dBdY, Area, dAdY, WP, and RH

        Dim ASub As Double, BSub As Double, PSub As Double

        Dim YDelta As Double

        Try
            If Y <= 0 Then
                B = 0
                dBdY = 0
                AY = 0
                dAYdY = 0
                WP = 0
                dWPdY = 0
                RH = 0
                PF = 0
                Return
            End If

            If 0 < Y And Y <= Ymax Then
                B = BW + 2 * SS * Y
                dBdY = 2 * SS
                AY = BW * Y + SS * Y ^ 2
                dAYdY = BW + 2 * SS * Y
                ' Each sloped side adds Sqrt(SS^2 + 1) of perimeter per unit depth.
                WP = BW + 2 * Math.Sqrt((SS ^ 2) + 1) * Y
                dWPdY = 2 * Math.Sqrt((SS ^ 2) + 1)
                RH = AY / WP
                ' First moment of the trapezoid: BW*Y^2/2 for the rectangle plus SS*Y^3/3 for the
                ' two side triangles.
                PF = (Y ^ 2) * (Y * SS / 3 + BW / 2)
            Else
                ' Above Ymax the section is the bank-full trapezoid topped by a rectangle of width
                ' FS.
                YDelta = Y - Ymax
                BSub = BW + 2 * SS * Ymax

                ASub = BW * Ymax + SS * Ymax ^ 2

                PSub = BW + 2 * Math.Sqrt((SS ^ 2) + 1) * Ymax

                ' Raising the surface by YDelta adds ASub*YDelta for the bank-full area and
                ' FS*YDelta^2/2 for the new strip.
                PF = (Ymax ^ 2) * (Ymax * SS / 3 + BW / 2) + YDelta * (ASub + YDelta * FS / 2)
                B = FS
                dBdY = 0
                AY = (ASub + FS * YDelta)
                dAYdY = FS

                ' Above the bank the perimeter gains FS minus the bank top width and no longer
                ' grows with depth, which is why dWPdY is 0.
                WP = (PSub + FS - BSub)
                dWPdY = 0
                RH = AY / WP
            End If

        Catch ex As Exception
            Throw New Exception("TrapezoidFlowProperties()", ex)
        End Try
    End Sub

    Public Shared Sub PowerLawFlowProperties(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                          ByVal C As Double, ByVal M As Double, _
                          ByRef B As Double, ByRef dBdY As Double, _
                          ByRef AY As Double, ByRef dAYdY As Double, _
                          ByRef WP As Double, ByRef dWPdY As Double, _
                          ByRef RH As Double, ByRef PF As Double)


        'given Y, C, M and limitations in Ymax and, Y, C, M, Ymax, returns B, dBdY, Area, dAdY, WP, and RH
        Dim ASub As Double, BSub As Double, PSub As Double

        Dim YDelta As Double

        Try
            If Y <= 0 Then
                B = 0
                dBdY = 0
                AY = 0
                dAYdY = 0
                WP = 0
                dWPdY = 0
                RH = 0
                PF = 0
                Return
            End If

            If 0 < Y And Y <= Ymax Then

                B = C * Y ^ M
                dBdY = M * C * Y ^ (M - 1)
                AY = C * Y ^ (M + 1) / (M + 1)
                ' This equals C*Y^M, the top width B, as dA/dY must.
                dAYdY = (M + 1) * C * Y ^ M / (M + 1)
                WP = PowerLawWettedPerimeter(Y, Ymax, FS, C, M)
                ' Each side grows by Sqrt(1 + (dB/dY/2)^2) per unit depth. Doubling that gives
                ' Sqrt(4 + dBdY^2).
                dWPdY = Math.Sqrt(4 + dBdY ^ 2)
                RH = AY / WP
                ' First moment of the power-law area about the surface.
                PF = B * Y ^ 2 / ((M + 1) * (M + 2))
            Else
                YDelta = Y - Ymax
                BSub = C * Ymax ^ M

                ASub = C * Ymax ^ (M + 1) / (M + 1)

                PSub = PowerLawWettedPerimeter(Ymax, Ymax, FS, C, M)

                ' Bank-full first moment plus the strip above it, as in TrapezoidFlowProperties.
                PF = (BSub * Ymax ^ 2 / ((M + 1) * (M + 2))) + YDelta * (ASub + YDelta * FS / 2)
                B = FS
                dBdY = 0
                AY = (ASub + FS * YDelta)
                dAYdY = FS

                WP = (PSub + FS - BSub)
                dWPdY = 0
                RH = AY / WP

            End If

        Catch ex As Exception
            Throw New Exception("PowerLawFlowProperties()", ex)
        End Try
    End Sub


#End Region

#Region "Cross-Sectional Geometry Functions of Depth, Y - over the depth range,0<Y<Ymax Only"

    '"Squirreled away are implementations for Y<-0."" leave to the derived classes.
    'In Squirreled Away, the input Ymax and FluxSurface parameters are either
    'not applicable, or have a special definition.  
    'background review
    'm is meaningless for the border-strip flow segment and cn should give 
    'the flow width and area for the unobstructed flow segment.
    'for the acss-section geometry functions, check the Dim and Set statements.

    ''' <summary>
    ''' returns the flow width, W given the flow width (Y > 0)
    ''' </summary>
    ''' <param name="W"></param>
    ''' <returns>W</returns>
    ''' <remarks>W can be arbitrarily large as BorderStripFlow has no depth limit.</remarks>
    Public Shared Function BorderStripFlowWidth(ByVal Y As Double, ByVal Ymax As Double, ByVal W As Double) As Double
        ' Y <= 0 returns 0, and no Ymax limit applies.
        Dim myW As Double = 0
        'validation
        If 0 < Y Then
            myW = W
        End If
        Return myW
    End Function

    ''' <summary>
    ''' returns the flow width derivative w.r.t. depth, dW/dY (Y > 0)
    ''' </summary>
    ''' <param name="W"></param>
    ''' <returns>0</returns>
    ''' <remarks>W can be arbitrarily large as BorderStripFlow has no depth limit.</remarks>
    Public Shared Function BorderStripFlowWidthDY(ByVal Y As Double, ByVal Ymax As Double, ByVal W As Double) As Double
        ' A border strip has constant width, so dW/dY is 0 at any depth.
        Dim dWdY As Double = 0
        'derivation
        Return dWdY
    End Function

    ''' <summary>
    ''' Return the Trapezoid Section Flow Width, W
    ''' </summary>
    ''' <param name="Y, the depth of flow (Y > 0)"></param>
    ''' <param name="BW, the bottom width (BW >= 0)"></param>
    ''' <param name="SS, the side slope (SS >= 0) such that SS*Y >= 0"></param>
    ''' <param name="Ymax, the maximum flow depth before breaking the channel bank (0 <= Ymax)"></param>
    ''' <param name="FS, the flux surface width (0 <= FS)"></param>
    ''' <returns>W</returns>
    ''' <remarks>W is clipped to FS for Y > Ymax</remarks>
    Public Shared Function TrapezoidFlowWidth(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                       ByVal BW As Double, ByVal SS As Double) As Double
        'validate parameters
        Dim W As Double = 0
        ' Y <= 0 gives 0. Above Ymax the width jumps to FS, which matches the bank top width only
        ' when FS = BW + 2*SS*Ymax.
        If 0 < Y And Y <= Ymax Then
            W = BW + 2 * SS * Y
        ElseIf Ymax < Y Then
            W = FS
        End If
        'return the result
        Return W
    End Function

    ''' <summary>
    ''' Return the Trapezoid Section Flow Width Derivative w.r.t. Y, dW/dY
    ''' </summary>
    ''' <param name="Y, the depth of flow (Y > 0)"></param>
    ''' <param name="BW, the bottom width (BW >= 0)"></param>
    ''' <param name="SS, the side slope (SS >= 0) such that SS*Y >= 0"></param>
    ''' <param name="Ymax, the maximum flow depth before breaking the channel bank (0 <= Ymax)"></param>
    ''' <param name="FS, the flux surface width (0 <= FS)"></param>
    ''' <returns>dWdY</returns>
    ''' <remarks></remarks>
    Public Shared Function TrapezoidFlowWidthDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                       ByVal BW As Double, ByVal SS As Double) As Double
        'Calculate W derivative.
        Dim dWdY As Double = 0
        If 0 < Y And Y <= Ymax Then
            dWdY = 2 * SS
        ElseIf Ymax < Y Then
            dWdY = 0
        End If
        'return the result
        Return dWdY
    End Function

    Public Shared Function PowerLawFlowWidth(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                      ByVal C As Double, ByVal M As Double) As Double


        'Request for the flow width
        Dim W As Double = 0
        If 0 < Y And Y <= Ymax Then
            W = C * Y ^ M
        ElseIf Ymax < Y Then
            W = FS
        End If

        'Send the result
        Return W
    End Function

    Public Shared Function PowerLawFlowWidthDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                      ByVal C As Double, ByVal M As Double) As Double

        'Derivation
        Dim dWdY As Double = 0
        If 0 < Y And Y <= Ymax Then
            dWdY = M * C * Y ^ (M - 1)
        ElseIf Ymax < Y Then
            dWdY = 0
        End If

        'Send the result
        Return dWdY
    End Function

    Public Shared Function BorderStripFlowArea(ByVal Y As Double, ByVal Ymax As Double, ByVal B As Double) As Double
        'Validation and Derivation
        Dim myArea As Double = 0
        If 0 < Y Then
            myArea = B * Y
        End If
        'Return the result to the user.
        Return myArea
    End Function

    Public Shared Function BorderStripFlowAreaDY(ByVal Y As Double, ByVal Ymax As Double, ByVal B As Double) As Double
        'Validation and Derivation
        Dim dAdY As Double = 0
        If 0 < Y Then
            dAdY = B
        End If

        'Return the result to the user.
        Return dAdY
    End Function

    Public Shared Function TrapezoidFlowArea(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                      ByVal BW As Double, ByVal SS As Double) As Double
        'Derivation
        'Area supported by the bottom with the side slope over the entire depth of flow (0 < Y <= Ymax)
        Dim YmaxArea As Double = 0
        Dim Area As Double = 0
        'validate and derive
        If 0 < Y And Y <= Ymax Then
            Area = BW * Y + SS * Y ^ 2
        ElseIf Ymax < Y Then
            Dim YDelta As Double = Y - Ymax
            YmaxArea = BW * Ymax + SS * Ymax ^ 2

            ' Above the bank the area grows by FS per unit depth.
            Area = YmaxArea + FS * YDelta
        End If

        Return Area
    End Function

    Public Shared Function TrapezoidFlowAreaDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                      ByVal BW As Double, ByVal SS As Double) As Double


        'Derivation
        'Area derivative w.r.t depth supported by the bottom with the side slope over the 
        'entire depth of flow (0 < Y <= Ymax)
        Dim dAdY As Double = 0
        If 0 < Y And Y <= Ymax Then
            dAdY = BW + 2 * SS * Y
        ElseIf Ymax < Y Then
            ' dA/dY is the width, which is FS above Ymax.
            dAdY = FS
        End If

        'Send the result to the user.
        Return dAdY
    End Function

    Public Shared Function PowerLawFlowArea(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                      ByVal C As Double, ByVal M As Double) As Double

        Dim YmaxArea As Double = 0           'local sub-area for depths > Ymax
        Dim Area As Double = 0            'flow area for Y>0 and Y<=YMax

        If 0 < Y And Y <= Ymax Then
            Area = C * Y ^ (M + 1) / (M + 1)
        ElseIf Ymax < Y Then
            Dim YDelta As Double = Y - Ymax
            YmaxArea = C * Ymax ^ (M + 1) / (M + 1)
            ' Above the bank the area grows by FS per unit depth.
            Area = YmaxArea + FS * YDelta
        End If

        Return Area
    End Function


    Public Shared Function PowerLawFlowAreaDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                      ByVal C As Double, ByVal M As Double) As Double

        '  Derivative of the flow area with respect to the depth of flow at Y.  
        '  Area derivative w.r.t depth supported by the bottom with the side slope over the 
        '  entire depth of flow (0 < Y <= Ymax)
        'Derivation
        Dim dAdY As Double = 0           'local value of flow area derivative w.r.t. depth for Y>0 and Y<=YMax

        If 0 < Y And Y <= Ymax Then
            dAdY = (M + 1) * C * Y ^ M / (M + 1)
        ElseIf Ymax < Y Then
            dAdY = FS
        End If

        'Send the result to the user.
        Return dAdY
    End Function

    Public Shared Function BorderStripWettedPerimeter(ByVal Y As Double, ByVal Ymax As Double, ByVal B As Double) As Double

        Dim myWP As Double = 0

        'Validation and Derivation
        If 0 < Y Then
            myWP = B + 2 * Y
        End If

        'Send the result to the user.
        Return myWP
    End Function

    Public Shared Function BorderStripWettedPerimeterDY(ByVal Y As Double, ByVal Ymax As Double, ByVal B As Double) As Double

        Dim dPdY As Double = 0           'local value of wetted perimeter derivative w.r.t. depth
        If 0 < Y Then
            dPdY = 2
        End If

        'Send the result to the user.
        Return dPdY
    End Function
    Public Shared Function TrapezoidWettedPerimeter(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                             ByVal BW As Double, ByVal SS As Double) As Double

        Dim WP As Double = 0
        If 0 < Y And Y <= Ymax Then
            WP = BW + 2 * Math.Sqrt((SS ^ 2) + 1) * Y
        ElseIf Ymax < Y Then
            ' ASub here holds the top width at Ymax. The perimeter above the bank adds the part of
            ' FS beyond that width and stays constant with depth.
            Dim ASub As Double = TrapezoidFlowWidth(Ymax, Ymax, FS, BW, SS)
            WP = BW + 2 * Math.Sqrt((SS ^ 2) + 1) * Ymax + FS - ASub
        End If

        Return WP
    End Function

    Public Shared Function TrapezoidWettedPerimeterDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                          ByVal BW As Double, ByVal SS As Double) As Double

        Dim dWPdY As Double = 0
        If 0 < Y And Y <= Ymax Then
            dWPdY = 2 * Math.Sqrt((SS ^ 2) + 1)
        ElseIf Ymax < Y Then
            dWPdY = 0
        End If

        Return dWPdY

    End Function

    Public Shared Function PowerLawWettedPerimeter(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                          ByVal C As Double, ByVal M As Double) As Double

        Dim PxTM As Double, eta As Double
        Dim myWP As Double = 0, IsYgtYmax As Boolean = False

        Try
            If Y <= 0 Then Return myWP

            ' Above Ymax the curved part is measured at Ymax and the flux surface excess is added
            ' afterwards. The perimeter is therefore constant above the bank.
            If Ymax < Y Then
                Y = Ymax
                IsYgtYmax = True
            End If

            'width at Y or Ymax
            Dim F As Double = PowerLawFlowWidth(Y, Ymax, FS, C, M) 'width at Y

            ' Each range of M has its own form. M below 0.01 is treated as a rectangle of width F.
            ' M of 1 or more uses Y*Sqrt(C^2 + 4), the exact perimeter of the triangle that M = 1
            ' describes.
            If M < 0.01 Then
                myWP = F + 2 * Y
            ElseIf M < 0.5 Then
                'Approximation A1 - (0.01 <= M < 0.5): - Max 2% error
                eta = 2 * Y / (M * F)
                ' eta = 2*Y/(M*F) is dimensionless. The test on eta < 1 switches between the two
                ' series forms.
                If eta < 1 Then
                    myWP = (1 - 0.02 * M) * (1 + 0.5 * (M / (2 - M)) * eta ^ 2) * F
                Else
                    Dim PxT As Double = 0.5 * (((M / (2 - M)) - (M / (2 * M - 1)) - 2 * (M - 1)) * eta ^ (M / (M - 1)))
                    Dim PxTP As Double = M * eta + 0.5 * (M / (2 * M - 1)) * (eta ^ -1)
                    myWP = (1 - 0.02 * M) * (PxTP + PxT) * F
                End If
            ElseIf M = 0.5 Then
                'Approximation A2 - (M=0.5): Exact Solution
                eta = 2 * Y / (M * F)
                ' Only an M exactly equal to 0.5 reaches this closed form. Values near it use the
                ' neighbouring approximations.
                myWP = 0.5 * (Math.Sqrt(1 + eta ^ 2) + (1 / eta) * Math.Log(eta + Math.Sqrt(1 + eta ^ 2))) * F
            ElseIf M < 1 Then
                'Approximation A3 - (0.5 < M < 1):- Similar to Approximation A1
                PxTM = 4.8
                Dim PxT As Double = F + 2 * Y
                Dim PxU = Math.Sqrt(F ^ 2 + 4 * Y ^ 2)
                ' Blend between the rectangular perimeter F + 2*Y and the straight-side perimeter
                ' Sqrt(F^2 + 4*Y^2), weighted by Exp(-4.8*M). Example: M = 0.75 puts a weight of
                ' about 0.027 on the rectangular form.
                myWP = PxU + (PxT - PxU) * Math.Exp(-PxTM * M)
            Else
                'Approximation A4 - (M > =1): Max 10% error decreasing - Triangle Base
                myWP = Y * Math.Sqrt(C ^ 2 + 4)
            End If

            If IsYgtYmax Then
                Dim FS0 As Double = PowerLawFlowWidth(Ymax, Ymax, FS, C, M)
                ' Adds only the part of FS wider than the section at Ymax.
                myWP += FS - FS0
            End If

        Catch ex As Exception
            Throw New Exception("PowerLawWettedPerimeter()", ex)
        End Try
        Return myWP
    End Function

    Public Shared Function PowerLawWettedPerimeterDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                          ByVal C As Double, ByVal M As Double) As Double

        Dim myDPDY As Double = 0           'local value of wetted perimeter derivative w.r.t. depth
        If 0 < Y And Y <= Ymax Then
            Dim F As Double = PowerLawFlowWidthDY(Y, Ymax, FS, C, M)
            ' Perimeter slope Sqrt(4 + (dW/dY)^2) for a symmetric section. Above Ymax the
            ' perimeter is constant, so the slope is 0.
            myDPDY = Math.Sqrt(4 + F ^ 2)
        Else
            myDPDY = 0
        End If

        'Send the result to the user.
        Return myDPDY
    End Function

    Public Shared Function BorderStripHydraulicRadius(ByVal Y As Double, ByVal Ymax As Double, ByVal B As Double) As Double

        Dim RH As Double = 0           'local value of hydraulic radius
        If 0 < Y Then
            Dim A As Double = BorderStripFlowArea(Y, Ymax, B)
            Dim P As Double = BorderStripWettedPerimeter(Y, Ymax, B)
            RH = A / P
        End If

        'Send the result to the user.
        Return RH
    End Function

    Public Shared Function BorderStripHydraulicRadiusDY(ByVal Y As Double, ByVal Ymax As Double, ByVal B As Double) As Double

        Dim dRHdY As Double = 0           'local value of hydraulic radius derivative w.r.t. depth
        If 0 < Y Then
            ' Derivative of B*Y/(B + 2*Y). Example: B = 1 and Y = 0.05 give 1/1.21, about 0.826.
            dRHdY = B ^ 2 / (B + 2 * Y) ^ 2
        End If

        'Send the result to the user.
        Return dRHdY
    End Function

    Public Shared Function TrapezoidHydraulicRadius(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                             ByVal BW As Double, ByVal SS As Double) As Double

        Dim RH As Double = 0           'local value of hydraulic radius
        If 0 < Y Then
            Dim A As Double = TrapezoidFlowArea(Y, Ymax, FS, BW, SS)
            Dim P As Double = TrapezoidWettedPerimeter(Y, Ymax, FS, BW, SS)
            RH = A / P
        End If

        'Send the result to the user.
        Return RH
    End Function

    Public Shared Function TrapezoidHydraulicRadiusDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                             ByVal BW As Double, ByVal SS As Double) As Double

        Dim dRHdY As Double = 0           'local value of hydraulic radius derivative w.r.t. depth
        If 0 < Y And Y <= Ymax Then
            dRHdY = (BW ^ 2 + 2 * BW * SS * Y + 2 * SS * Math.Sqrt(SS ^ 2 + 1) * Y ^ 2) / (BW + 2 * Math.Sqrt(SS ^ 2 + 1) * Y) ^ 2
        ElseIf Ymax < Y Then
            ' Above Ymax the perimeter is constant, so dRH/dY reduces to (dA/dY)/P.
            Dim dAdY As Double = TrapezoidFlowAreaDY(Y, Ymax, FS, BW, SS)
            Dim P As Double = TrapezoidWettedPerimeter(Y, Ymax, FS, BW, SS)

            dRHdY = dAdY / P
        End If

        'Send the result to the user.
        Return dRHdY
    End Function

    Public Shared Function PowerLawHydraulicRadius(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                             ByVal C As Double, ByVal M As Double) As Double

        Dim RH As Double = 0           'local value of hydraulic radius
        If 0 < Y Then
            Dim A As Double = PowerLawFlowArea(Y, Ymax, FS, C, M)
            Dim P As Double = PowerLawWettedPerimeter(Y, Ymax, FS, C, M)
            RH = A / P
        End If

        'Send the result to the user.
        Return RH
    End Function

    Public Shared Function PowerLawHydraulicRadiusDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                             ByVal C As Double, ByVal M As Double) As Double
        Dim dRHdY As Double = 0           'local value of hydraulic radius derivative w.r.t. depth
        If 0 < Y And Y <= Ymax Then
            Dim P As Double = PowerLawWettedPerimeter(Y, Ymax, FS, C, M)
            dRHdY = (PowerLawFlowWidth(Y, Ymax, FS, C, M) * P - PowerLawFlowArea(Y, Ymax, FS, C, M) * PowerLawWettedPerimeterDY(Y, Ymax, FS, C, M)) / P ^ 2
        ElseIf Ymax < Y Then

            ' Same reduction as for the trapezoid above the bank.
            Dim dAdY As Double = PowerLawFlowAreaDY(Y, Ymax, FS, C, M)
            Dim P As Double = PowerLawWettedPerimeter(Y, Ymax, FS, C, M)
            dRHdY = dAdY / P
        End If

        'Send the result to the user.
        Return dRHdY
    End Function

    'New End Point Method

    Public Shared Function BorderStripPressureForce(ByVal Y As Double, ByVal Ymax As Double, ByVal B As Double) As Double
        Dim PF As Double = 0
        If 0 < Y Then
            PF = B * Y ^ 2 / 2
        End If
        Return PF
    End Function

    Public Shared Function BorderStripPressureForceDY(ByVal Y As Double, ByVal Ymax As Double, ByVal B As Double) As Double
        Dim dPFdY As Double = 0
        If 0 < Y Then
            ' dPF/dY equals the flow area B*Y.
            dPFdY = B * Y
        End If
        Return dPFdY
    End Function

    Public Shared Function TrapezoidPressureForce(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                           ByVal BW As Double, ByVal SS As Double) As Double
        'New End Point Method
        Dim PF As Double = 0
        If 0 < Y And Y <= Ymax Then
            PF = (Y ^ 2) * (Y * SS / 3 + BW / 2)
        ElseIf Ymax < Y Then
            Dim ASub As Double, YDelta As Double = Y - Ymax
            ASub = TrapezoidFlowArea(Ymax, Ymax, FS, BW, SS)
            ' Same bank-full plus strip first moment as in TrapezoidFlowProperties.
            PF = (Ymax ^ 2) * (Ymax * SS / 3 + BW / 2) + YDelta * (ASub + YDelta * FS / 2)
        End If
        Return PF
    End Function

    Public Shared Function TrapezoidPressureForceDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                         ByVal BW As Double, ByVal SS As Double) As Double

        Dim dPFdY As Double = 0
        If 0 < Y And Y <= Ymax Then
            ' dPF/dY equals the flow area: BW*Y + SS*Y^2 within the bank and ASub + FS*YDelta
            ' above it.
            dPFdY = Y ^ 2 * SS + Y * BW

        ElseIf Ymax < Y Then
            Dim ASub As Double, YDelta As Double = Y - Ymax
            ASub = TrapezoidFlowArea(Ymax, Ymax, FS, BW, SS)
            dPFdY = ASub + FS * YDelta
        End If
        Return dPFdY
    End Function

    Public Shared Function PowerLawPressureForce(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                        ByVal C As Double, ByVal M As Double) As Double

        Dim PF As Double = 0
        'New End Point Method
        Dim B As Double = PowerLawFlowWidth(Y, Ymax, FS, C, M)
        If 0 < Y And Y <= Ymax Then
            PF = B * Y ^ 2 / ((M + 1) * (M + 2))
        ElseIf Ymax < Y Then
            Dim ASub As Double, YDelta As Double = Y - Ymax
            ASub = PowerLawFlowArea(Ymax, Ymax, FS, C, M)
            PF = C * Ymax ^ M * Ymax ^ 2 / ((M + 1) * (M + 2)) + YDelta * (ASub + YDelta * FS / 2)
        End If
        Return PF
    End Function

    Public Shared Function PowerLawPressureForceDY(ByVal Y As Double, ByVal Ymax As Double, ByVal FS As Double, _
                                          ByVal C As Double, ByVal M As Double) As Double
        'New End Point Method
        Dim dPFdY As Double = 0
        Dim B As Double = PowerLawFlowWidth(Y, Ymax, FS, C, M)
        If 0 < Y And Y <= Ymax Then
            dPFdY = B * Y / (M + 1)
        ElseIf Ymax < Y Then
            Dim ASub As Double, YDelta As Double = Y - Ymax
            ASub = PowerLawFlowArea(Ymax, Ymax, FS, C, M)
            dPFdY = ASub + FS * YDelta
        End If
        Return dPFdY
    End Function

#End Region

#Region "Roughness"

    '    "Squirreled away are implementations for Y<-0."" leave to the derived classes.
    '     
    'In Squirreled Away, the (Ymax and FluxSurface) parameters are either
    'not applicable, or have a special definition.  
    'background review
    'm is meaningless for the border-strip flow segment and cn should give 
    'the flow width and area for the unobstructed flow segment.
    'for the acss-section geometry functions, check the Dim and Set statements.

    ''' <summary>
    ''' RoughnessProperties - Rougness Properties as a function of Mannings's Roughness Coefficient
    ''' </summary>
    ''' <param name="B">Width</param>
    ''' <param name="AY">Flow Area</param>
    ''' <param name="WP">Wetted Area</param>
    ''' <param name="dWPdY">Wetted Perimeter Derivative w.r.t. flow depth</param>
    ''' <param name="Cn">Constant - related to n by n = Cn * (Y ^ (1/6))</param>
    ''' <param name="An">Coefficient - related to n by n = Cn * (Y ^ (CF/6))</param>
    ''' <param name="CD">Drag Coefficient</param>
    ''' <param name="dCDdY">Drag Coeffieent Deriviative w.r.t. Y</param>
    ''' <param name="CNV">Conveyance</param>
    ''' <param name="dCNVdY">Conveyance Derivaative w.r.t Y</param>
    ''' <remarks>Valid Theta: 0.67 &lt; Theta &lt; 1.5 where FVc = Cn * (R^(CF/6)) and FVn = R^(2/3)</remarks>
    Public Shared Sub ManningRoughnessProperties(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, _
                                          ByVal dWPdY As Double, _
                                          ByVal Cn As Double, ByVal An As Double, ByVal VegDensity As Double, _
                                          ByRef CD As Double, ByRef dCDdY As Double, _
                                          ByRef CNV As Double, ByRef dCNVdY As Double)

        'consturct local sub variables
        Try
            Dim dPdy As Double
            ' A nonpositive area or perimeter (a dry section) returns all zeros instead of
            ' dividing by zero.
            If 0 < AY And 0 < WP Then
                'roughness parameter
                dPdy = dWPdY / WP

                ' Define A and P.
                Dim A As Double = AY
                Dim P As Double = WP
                'define local constants
                Dim BdY As Double = B / A
                Dim PdY As Double = dPdy
                'compute drag and conveyance
                Dim ReF As Double
                Dim RH As Double = A / P

                ' Logarithmic derivative of the drag coefficient. CD is proportional to
                ' 1/(A*RH^(4/3 - 2An)); with BdY = (dA/dY)/A and PdY = (dP/dY)/P this yields the
                ' two weighted terms, which are multiplied by CD below.
                dCDdY = (4 / 3 - 2 * An) * PdY - (7 / 3 - 2 * An) * BdY

                ReF = (RH ^ (1 / 6 - An)) / Cn

                ' With An = 0 this is n^2/(A*RH^(4/3)), so Q^2*CD/A is the Manning friction slope
                ' and Sqrt(A/CD) is the conveyance A*RH^(2/3)/n. Example: B = 1, Y = 0.1 (A = 0.1,
                ' P = 1.1), Cn = 0.04 and An = 0 give CD of about 0.39 and CNV of about 0.506.
                CD = (1 / (ReF ^ 2 * A * RH))
                dCDdY = CD * dCDdY

                If 0 < VegDensity Then
                    ' Vegetation drag VegDensity/(2*g*A), with g = 9.80665, is added to CD. Its
                    ' derivative is -cf*B/A because dA/dY = B.
                    Dim cf As Double = VegDensity / (G * 2 * A)
                    CD = CD + cf
                    dCDdY = dCDdY - cf * BdY
                End If


                'Historical conveyance
                CNV = Math.Sqrt(A / CD)
                ' From CNV = Sqrt(A/CD): dCNV/CNV = (B/A - dCD/CD)/2.
                dCNVdY = 1 / 2 * CNV * (BdY - (dCDdY / CD))
            Else
                CD = 0
                dCDdY = 0
                CNV = 0
                dCNVdY = 0
            End If

        Catch ex As Exception
            Throw New Exception("ManningRoughnessProperties()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' RoughnessProperties - Rougness Properties as a function of Sayre-Chi Roughness Coefficient
    ''' </summary>
    ''' <param name="B">Width</param>
    ''' <param name="AY">Flow Area</param>
    ''' <param name="WP">Wetted Area</param>
    ''' <param name="dWPdY">Wetted Perimeter Derivative w.r.t. flow depth</param>
    ''' <param name="Chi">Roughness Parameter</param>
    ''' <param name="CD">Drag Coefficient</param>
    ''' <param name="dCDdY">Drag Coeffieent Deriviative w.r.t. Y</param>
    ''' <param name="CNV">Conveyance</param>
    ''' <param name="dCNVdY">Conveyance Derivaative w.r.t Y</param>
    ''' <remarks></remarks>
    Public Shared Sub SayreChiRoughnessProperties( _
                                          ByVal B As Double, ByVal AY As Double, ByVal WP As Double, _
                                          ByVal dWPdY As Double, _
                                          ByVal Chi As Double, ByVal VegDensity As Double, _
                                          ByRef CD As Double, ByRef dCDdY As Double, _
                                          ByRef CNV As Double, ByRef dCNVdY As Double)
        Try
            Dim dPdy As Double
            If 0 < AY And 0 < WP Then
                'roughness parameter
                dPdy = dWPdY / WP

                ' Define A and P.
                Dim A As Double = AY
                Dim P As Double = WP
                'define local constants
                Dim BdY As Double = B / A
                Dim PdY As Double = dPdy
                'compute drag and conveyance
                Dim t1 As Double, t3 As Double

                ' t1 = 6.06*Sqrt(g) scales the log law. Every Sayre-Chi routine computes it the
                ' same way.
                t1 = 6.06 * Math.Sqrt(G)
                t3 = A / P

                ' Chi is clipped to 0.8*RH, so Log10(RH/Chi) is at least Log10(1.25), about 0.097,
                ' and conveyance stays positive. Chi is ByVal, so the caller's value is untouched.
                If Chi > t3 * 0.8 Then Chi = t3 * 0.8
                If Chi < t3 Then
                    Dim CNVrough As Double = (t1 * Math.Log10(t3 / Chi))
                    ' 0.4342944 is 1/ln(10). It turns the natural-log derivative of RH, B/A - PdY,
                    ' into the derivative of Log10(RH/Chi).
                    Dim dCdy As Double = (t1 * 0.4342944 * (BdY - PdY))
                    CNV = CNVrough * AY * Math.Sqrt(t3)
                    ' From CNV = U*A*Sqrt(RH): dCNV/CNV = dU/U + B/A + (B/A - PdY)/2. The dU term
                    ' is carried separately as A*Sqrt(RH)*dCdy.
                    dCNVdY = CNV * (1.5 * BdY - 0.5 * PdY) + AY * Math.Sqrt(t3) * dCdy

                    'Conveyance computation is similar to any other roughness equation.
                    CD = A / (CNV ^ 2)
                    ' With CD = A/CNV^2 it follows that dCD/CD = B/A - 2*dCNV/CNV.
                    dCDdY = CD * (BdY - 2 * dCNVdY / CNV)
                Else
                    CD = 0
                    dCDdY = 0
                    CNV = 0
                    dCNVdY = 0
                End If

                If 0 < VegDensity Then
                    Dim cf As Double = VegDensity / (G * 2 * A)
                    CD = CD + cf
                    dCDdY = dCDdY - cf * BdY
                End If
            Else
                CD = 0
                dCDdY = 0
                CNV = 0
                dCNVdY = 0
            End If
        Catch ex As Exception
            Throw New Exception("SayreChiRoughnessProperties()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' RoughnessProperties - Rougness Properties as a function of Chezy's DragCoefficient
    ''' </summary>
    ''' <param name="B">Width</param>
    ''' <param name="AY">Flow Area</param>
    ''' <param name="WP">Wetted Area</param>
    ''' <param name="dWPdY">Wetted Perimeter Derivative w.r.t. flow depth</param>
    ''' <param name="ChezyC">Chezy's Drag Coefficient - Constant</param>
    ''' <param name="CD">Drag Coefficient</param>
    ''' <param name="dCDdY">Drag Coeffieent Deriviative w.r.t. Y</param>
    ''' <param name="CNV">Conveyance</param>
    ''' <param name="dCNVdY">Conveyance Derivaative w.r.t Y</param>
    ''' <remarks></remarks>
    Public Shared Sub ChezyRoughnessProperties(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, _
                                         ByVal dWPdY As Double, _
                                         ByVal ChezyC As Double, ByVal VegDensity As Double, _
                                         ByRef CD As Double, ByRef dCDdY As Double, _
                                         ByRef CNV As Double, ByRef dCNVdY As Double)

        'constuct local sub variables
        Try
            Dim dPdy As Double
            If 0 < AY And 0 < WP Then
                'roughness parameter
                dPdy = dWPdY / WP

                ' Define A and P.
                Dim A As Double = AY
                Dim P As Double = WP
                'define local constants
                Dim BdY As Double = B / A
                Dim PdY As Double = dPdy
                'compute drag and conveyance
                Dim RH As Double = A / P
                ' In the Chezy form, ln CD = -2*ln A + ln P, so dCD/CD = PdY - 2*BdY.
                CD = 1 / (ChezyC ^ 2 * A * RH)

                'dCD/dY
                dCDdY = CD * (PdY - 2 * BdY)

                If 0 < VegDensity Then
                    Dim cf As Double = VegDensity / (G * 2 * A)
                    CD = CD + cf
                    dCDdY = dCDdY - cf * BdY
                End If


                'Historical conveyance
                CNV = ChezyC * A * Math.Sqrt(RH)
                ' CNV = C*A*Sqrt(RH) gives dCNV/CNV = 1.5*BdY - 0.5*PdY.
                dCNVdY = CNV * (1.5 * BdY - 0.5 * PdY)
            Else
                CD = 0
                dCDdY = 0
                CNV = 0
                dCNVdY = 0
            End If

        Catch ex As Exception
            Throw New Exception("ChezyDragCoefficientDY()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Manning's Drag Coefficient
    ''' </summary>
    ''' <param name="AY">AY, the local flow area</param>
    ''' <param name="WP">WP, the local wetted perimeter</param>
    ''' <param name="Cn">Cn, the Manning roughness constant</param>
    ''' <param name="An">An, the Manning roughness power</param>
    ''' <param name="VegDensity">VegDensity, Vegetative roughnes constant (0 = default)</param>
    ''' <remarks>Manning's Drag Coefficient and Conveyance as a Function of Flow Depth, Y</remarks>
    Public Shared Function ManningDragCoefficient(ByVal AY As Double, ByVal WP As Double, _
                                         ByVal Cn As Double, ByVal An As Double, _
                                         Optional ByVal VegDensity As Double = 0) As Double
        'Function of depth Y - cross-section area AY, wetted perimeter WP 
        'Manning's constant n: Cn and An
        'Veg constant Dv.
        Dim myCD As Double = 0
        If 0 < AY And 0 < WP Then
            Dim ReF As Double
            Dim RH As Double = AY / WP
            ReF = (RH ^ (1 / 6 - An)) / Cn

            myCD = (1 / (ReF ^ 2 * AY * RH))

            If 0 < VegDensity Then
                Dim cf As Double = VegDensity / (G * 2 * AY)
                myCD += cf
            End If
        End If
        'return the result
        Return myCD
    End Function

    ''' <summary>
    ''' Manning's Drag Coefficient derivative wrt Y
    ''' </summary>
    ''' <param name="B">B, the local flow width</param>
    ''' <param name="AY">AY, the local flow area</param>
    ''' <param name="WP">WP, the local wetted perimeter</param>
    ''' <param name="dWPdY">dWPdY, the local wetted perimeter gradient wrt to Y</param>
    ''' <param name="Cn">Cn, the Manning roughness constant</param>
    ''' <param name="An">An, the Manning roughness power</param>
    ''' <param name="VegDensity">VegDensity, Vegetative roughnes constant (0 = default)</param>
    ''' <remarks>Manning's Drag Coefficient and Conveyance as a Function of Flow Depth, Y</remarks>
    Public Shared Function ManningDragCoefficientDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, _
                                         ByVal dWPdY As Double, _
                                         ByVal Cn As Double, ByVal An As Double, _
                                         Optional ByVal VegDensity As Double = 0) As Double
        'Function of depth Y - cross-section area AY, wetted perimeter WP 
        'Manning's constant n: Cn and An
        'Veg constant Dv.
        'dCDdY local variable object

        Dim myCDdY As Double = 0
        If 0 < AY And 0 < WP Then
            Dim ReF As Double
            Dim PdY As Double = dWPdY / WP
            Dim BdY As Double = B / AY
            Dim RH As Double

            myCDdY = (4 / 3 - 2 * An) * PdY - (7 / 3 - 2 * An) * BdY


            RH = AY / WP
            ReF = (RH ^ (1 / 6 - An)) / Cn

            Dim CD As Double = (1 / (ReF ^ 2 * AY * RH))
            myCDdY = CD * myCDdY


            If 0 < VegDensity Then
                Dim cf As Double = VegDensity / (G * 2 * AY)
                myCDdY -= cf * BdY
            End If

        End If
        'return the result
        Return myCDdY
    End Function

    Public Shared Function SayreChiDragCoefficient(ByVal AY As Double, ByVal WP As Double, _
                                         ByVal Chi As Double, _
                                         Optional ByVal VegDensity As Double = 0) As Double
        ' A dry section (AY or WP not positive) returns Double.MaxValue here, not 0 as the Manning
        ' and Chezy drag functions do.
        Dim myCD As Double = Double.MaxValue
        Dim t1 As Double = 6.06 * Math.Sqrt(G)
        If 0 < AY And 0 < WP Then
            Dim t3 As Double = AY / WP
            If Chi > t3 * 0.8 Then Chi = t3 * 0.8
            If Chi < t3 Then
                Dim CNVrough As Double = (t1 * Math.Log10(t3 / Chi))
                Dim myCNV As Double = CNVrough * AY * Math.Sqrt(t3)
                myCD = AY / (myCNV ^ 2)
            End If

            If 0 < VegDensity Then
                Dim cf As Double = VegDensity / (G * 2 * AY)
                myCD += cf
            End If
        End If
        Return myCD
    End Function

    Public Shared Function SayreChiDragCoefficientDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, _
                                          ByVal dWPdY As Double, _
                                         ByVal Chi As Double, _
                                         Optional ByVal VegDensity As Double = 0) As Double
        'Function of depth Y - cross-section area AY, wetted perimeter WP 
        'Roughness of Sayre and Chi local variable object

        Dim myCDdY As Double = 0
        Dim t1 As Double = 6.06 * Math.Sqrt(G)

        If 0 < AY And 0 < WP Then
            Dim BdY As Double = B / AY
            Dim PdY As Double = dWPdY / WP

            Dim t3 As Double = AY / WP
            If Chi > t3 * 0.8 Then Chi = t3 * 0.8
            If Chi < t3 Then
                Dim CNVrough As Double = (t1 * Math.Log10(t3 / Chi))
                Dim dCdy As Double = (t1 * 0.4342944 * (BdY - PdY))
                Dim myCNV As Double = CNVrough * AY * Math.Sqrt(t3)
                Dim dCNVdY As Double = myCNV * (1.5 * BdY - 0.5 * PdY) + AY * Math.Sqrt(t3) * dCdy
                Dim myCD As Double = AY / myCNV ^ 2
                myCDdY = myCD * (BdY - 2 * dCNVdY / myCNV)
            End If

            If 0 < VegDensity Then
                Dim cf As Double = VegDensity / (G * 2 * AY)
                myCDdY = myCDdY - cf * BdY
            End If
        End If
        'return the result
        Return myCDdY
    End Function

    ''' <summary>
    ''' Chezy's Drag Coefficient
    ''' </summary>
    ''' <param name="AY">AY, the local flow area</param>
    ''' <param name="WP">WP, the local wetted perimeter</param>
    ''' <param name="ChezyC">ChezyC, Chezy's dimensional drag coefficient</param>
    ''' <param name="VegDensity">VegDensity, Vegetative roughnes constant (0 = default)</param>
    ''' <remarks>Chezy's Drag Coefficient as a Function of Flow Depth, Y</remarks>
    Public Shared Function ChezyDragCoefficient(ByVal AY As Double, ByVal WP As Double, ByVal ChezyC As Double, _
                                       Optional ByVal VegDensity As Double = 0) As Double
        Dim myCD As Double = 0
        If 0 < AY And 0 < WP Then
            Dim RH As Double = AY / WP
            myCD = (1 / (ChezyC ^ 2 * AY * RH))
            If 0 < VegDensity Then
                Dim cf As Double = VegDensity / (G * 2 * AY)
                myCD += cf
            End If
        End If

        Return myCD
    End Function

    ''' <summary>
    ''' Chezy's Drag Coefficient Derivative w.r.t Y
    ''' </summary>
    ''' <param name="B">B, the local flow width</param>
    ''' <param name="AY">AY, the local flow area</param>
    ''' <param name="WP">WP, the local wetted perimeter</param>
    ''' <param name="dWPdY">dWPdY, the local wetted perimeter gradient wrt to Y</param>
    ''' <param name="ChezyC">ChezyC, Chezy's dimensional drag coefficient</param>
    ''' <param name="VegDensity">VegDensity, Vegetative roughnes constant (0 = default)</param>
    ''' <remarks>Chezy's Drag Coefficient Derivative wrt Y as a Function of Flow Depth, Y</remarks>
    Public Shared Function ChezyDragCoefficientDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, _
                                       ByVal dWPdY As Double, ByVal ChezyC As Double, _
                                       Optional ByVal VegDensity As Double = 0) As Double

        'local objects
        Dim myCDdY As Double = 0
        If 0 < AY And 0 < WP Then
            Dim BdY As Double = B / AY
            Dim PdY As Double = dWPdY / WP
            Dim RH As Double = AY / WP
            Dim CD As Double = (1 / (ChezyC ^ 2 * AY * RH))
            myCDdY = CD * (PdY - 2 * BdY)

            If 0 < VegDensity Then
                Dim cf As Double = VegDensity / (G * 2 * AY)
                myCDdY -= cf * BdY
            End If
        End If
        Return myCDdY
    End Function

    ''' <summary>
    ''' Manning's Conveyance
    ''' </summary>
    ''' <param name="AY">AY, the local flow area</param>
    ''' <param name="WP">WP, the local wetted perimeter</param>
    ''' <param name="Cn">Cn, the Manning roughness constant</param>
    ''' <param name="An">An, the Manning roughness power</param>
    ''' <param name="VegDensity">VegDensity, Vegetative roughnes constant (0 = default)</param>
    ''' <remarks>Manning's Conveyance as a Function of Flow Depth, Y</remarks>
    Public Shared Function ManningConveyance(ByVal AY As Double, ByVal WP As Double, _
                                    ByVal Cn As Double, ByVal An As Double, _
                                    Optional ByVal VegDensity As Double = 0) As Double
        Dim myCNV As Double = 0
        If 0 < AY And 0 < WP Then
            Dim ReF As Double
            Dim RH As Double = AY / WP
            ReF = (RH ^ (1 / 6 - An)) / Cn

            Dim CD As Double = (1 / (ReF ^ 2 * AY * RH))

            If 0 < VegDensity Then
                Dim cf As Double = VegDensity / (G * 2 * AY)
                CD += cf
            End If

            'Historical conveyance
            myCNV = Math.Sqrt(AY / CD)
        End If
        Return myCNV
    End Function

    ''' <summary>
    ''' Manning's Conveyance derivative w.r.t Y
    ''' </summary>
    ''' <param name="B">B, the local flow width</param>
    ''' <param name="AY">AY, the local flow area</param>
    ''' <param name="WP">WP, the local wetted perimeter</param>
    ''' <param name="dWPdY">dWPdY, the local wetted perimeter gradient wrt to Y</param>
    ''' <param name="Cn">Cn, the Manning roughness constant</param>
    ''' <param name="An">An, the Manning roughness power</param>
    ''' <param name="VegDensity">VegDensity, Vegetative roughnes constant (0 = default)</param>
    ''' <remarks>Manning's Conveyance Derivative wrt Y as a Function of Flow Depth, Y</remarks>
    Public Shared Function ManningConveyanceDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, _
                                    ByVal dWPdY As Double, _
                                    ByVal Cn As Double, ByVal An As Double, _
                                    Optional ByVal VegDensity As Double = 0) As Double
        Dim myCNVdY As Double = 0

        If 0 < AY And 0 < WP Then
            Dim ReF As Double, ReFdY As Double
            Dim BdY As Double = B / AY
            Dim PdY As Double = dWPdY / WP

            Dim t1 As Double = (5 / 3 - An)
            Dim t3 As Double = (1 / 6 - An)
            Dim RH As Double

            ' ReFdY is d(ln CNV)/dY for CNV = A*RH^(2/3 - An)/Cn, which equals (5/3 - An)*B/A -
            ' (2/3 - An)*PdY.
            ReFdY = t1 * BdY - (2 / 3 - An) * PdY

            RH = AY / WP
            ReF = (RH ^ t3) / Cn

            Dim CD As Double = (1 / (ReF ^ 2 * AY * RH))
            Dim CnVdY As Double = CD * (BdY - 2 * ReFdY)

            Dim myCNV As Double = Math.Sqrt(AY / CD)
            myCNVdY = myCNV * ReFdY

            If 0 < VegDensity Then
                Dim cf As Double = VegDensity / (G * 2 * AY)
                CD = CD + cf
                CnVdY = CnVdY - cf * BdY
                myCNV = Math.Sqrt(AY / CD)
                myCNVdY = 0.5 * myCNV * (BdY - CnVdY / CD)
            End If
        End If
        Return myCNVdY
    End Function

    Public Shared Function SayreChiConveyance(ByVal AY As Double, ByVal WP As Double, _
                                    ByVal Chi As Double, _
                                    Optional ByVal VegDensity As Double = 0) As Double

        Dim myCNV As Double = 0
        Dim t1 As Double = 6.06 * Math.Sqrt(G)
        If 0 < AY And 0 < WP Then
            Dim t3 As Double = AY / WP
            If Chi > t3 * 0.8 Then Chi = t3 * 0.8
            If Chi < t3 Then

                Dim URough As Double = (t1 * Math.Log10(t3 / Chi))
                ' ut is the drag coefficient A/CNV^2 written directly in U. This lets vegetation
                ' drag be added before the conveyance is formed.
                Dim ut As Double = 1 / (URough ^ 2 * AY * t3)

                If 0 < VegDensity Then
                    Dim cf As Double = VegDensity / (G * 2 * AY)
                    ut += cf
                End If

                'Historical conveyance
                myCNV = Math.Sqrt(AY / ut)
            End If
        End If
        Return myCNV
    End Function

    Public Shared Function SayreChiConveyanceDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, _
                                        ByVal dWPdY As Double, _
                                        ByVal Chi As Double, _
                                        Optional ByVal VegDensity As Double = 0) As Double
        Dim myCNVdY As Double = 0
        Dim t1 As Double = 6.06 * Math.Sqrt(G)
        If 0 < AY And 0 < WP Then
            Dim BdY As Double = B / AY
            Dim PdY As Double = dWPdY / WP
            Dim t3 As Double = AY / WP

            If Chi > t3 * 0.8 Then Chi = t3 * 0.8
            If Chi < t3 Then

                Dim URough As Double = (t1 * Math.Log10(t3 / Chi))
                Dim dudy As Double = (t1 * 0.4342944 * (BdY - PdY))
                Dim MyCNV As Double = URough * AY * Math.Sqrt(t3)
                myCNVdY = MyCNV * (1.5 * BdY - 0.5 * PdY) + AY * Math.Sqrt(t3) * dudy
                Dim ut As Double = 1 / (URough ^ 2 * AY * t3)
                ' Derivative of ut taken from dCNVdY. It is used only when vegetation drag changes
                ' ut and the conveyance derivative is rebuilt from it.
                Dim utdy As Double = ut * (BdY - 2 * myCNVdY / MyCNV)

                If 0 < VegDensity Then
                    Dim cf As Double = VegDensity / (G * 2 * AY)
                    ut += cf
                    utdy -= cf * BdY
                    MyCNV = Math.Sqrt(AY / ut)


                    myCNVdY = 0.5 * MyCNV * (BdY - utdy / ut)
                End If
            End If
        End If
        Return myCNVdY
    End Function

    Public Shared Function ChezyConveyance(ByVal AY As Double, ByVal WP As Double, ByVal ChezyC As Double, _
                                  Optional ByVal VegDensity As Double = 0) As Double
        Dim myCNV As Double = 0
        If 0 < AY And 0 < WP Then
            Dim RH As Double = AY / WP
            myCNV = AY * ChezyC * Math.Sqrt(RH)
        End If
        Return myCNV
    End Function

    Public Shared Function ChezyConveyanceDY(ByVal B As Double, ByVal AY As Double, ByVal WP As Double, _
                                  ByVal dWPdY As Double, ByVal ChezyC As Double, _
                                  Optional ByVal VegDensity As Double = 0) As Double
        Dim myCNVdY As Double = 0
        If 0 < AY And 0 < WP Then
            Dim BdY As Double = B / AY
            Dim PdY As Double = dWPdY / WP
            Dim RH As Double = AY / WP
            Dim CNV As Double = ChezyC * AY * Math.Sqrt(RH)
            myCNVdY = CNV * (1.5 * BdY - 0.5 * PdY)
        End If
        Return myCNVdY
    End Function


#End Region

#Region "Infiltration"

#Region "Modified Kostiakiov"
    Public Shared Sub InfiltrationPropertiesMK(ByVal Tau As Double, ByVal k As Double, ByVal a As Double, ByVal b As Double, _
                                               ByVal c As Double, ByRef Z As Double, ByRef dZdT As Double)

        'Compute the basic infiltration depth
        Try
            ' Z = k*Tau^a + b*Tau + c. For a negative Tau and a non-integer a, Tau^a is NaN, so Z
            ' is NaN while the rate below is still defined.
            Z = k * Tau ^ a + b * Tau + c

            ' At Tau <= 0 the slope a*k*Tau^(a-1) is infinite for 0 < a < 1. The rate is therefore
            ' taken from its limits: b when a = 0, k + b when a = 1, and 0 otherwise.
            If Tau <= 0 Then
                If a = 0 Then
                    dZdT = b
                ElseIf a = 1 Then
                    dZdT = k + b
                Else
                    dZdT = 0
                End If
            Else
                ' For positive Tau the rate is the exact derivative of the depth expression above.
                dZdT = a * k * Tau ^ (a - 1) + b
            End If

        Catch ex As Exception
            Throw New Exception("InfiltrationPropertiesMK()", ex)
        End Try
    End Sub

    Public Shared Function InfiltrationRateMK(ByVal Tau As Double, ByVal k As Double, ByVal a As Double, ByVal b As Double) As Double
        Dim dZdT As Double = Double.NaN
        Try
            If Tau <= 0 Then
                If a = 0 Then
                    dZdT = b
                ElseIf a = 1 Then
                    dZdT = k + b
                Else
                    dZdT = 0
                End If
            Else
                dZdT = a * k * Tau ^ (a - 1) + b
            End If
        Catch ex As Exception
            Throw New Exception("InfiltrationRate(MK)", ex)
        End Try
        Return dZdT
    End Function

    Public Shared Function InfiltrationDepthMK(ByVal Tau As Double, ByVal k As Double, ByVal a As Double,
                                               ByVal b As Double, ByVal c As Double) As Double
        Dim Z As Double = Double.NaN
        Try
            Z = k * Tau ^ a + b * Tau + c

        Catch ex As Exception
            Throw New Exception("InfiltrationDepthMK()", ex)
        End Try
        Return Z
    End Function
    Public Shared Function InfiltrationTimeMK(ByVal Z As Double, ByVal k As Double, ByVal a As Double, _
                                               Optional ByVal b As Double = 0, Optional ByVal c As Double = 0) As Double
        Dim Tau As Double = 0
        Dim Tau0 As Double = 0

        Try
            ' A depth at or below c is reached at time zero.
            If Z <= c Then
                Tau = 0
            ElseIf k <= 0 Then
                ' With no power term the curve is linear. A b of 0 here divides by zero.
                Tau = (Z - c) / b
            ElseIf b <= 0 Then
                Z -= c
                ' With no linear term the power law is inverted in closed form. Example: k = 0.01,
                ' a = 0.5 and Z - c = 0.02 give Tau = 2^2 = 4.
                Tau = (Z / k) ^ (1 / a)
            Else
                'Z>c & k>0 & b>0
                Dim high As Double = 0.0
                ' When both terms are present the time is found by bisection. The bracket runs
                ' from 0 to the time the same depth needs with b dropped; since b > 0 only adds
                ' depth, the answer lies at or below that time.
                Dim low As Double = InfiltrationTimeMK(Z, k, a, , c)
                Dim count As Integer = 0, Zc As Double
                Do
                    count += 1
                    If count > 100 Then Exit Do
                    Tau = (high + low) / 2
                    Zc = InfiltrationDepthMK(Tau, k, a, b, c)
                    ' A computed depth short of Z moves high up to Tau, and one beyond Z moves low
                    ' down to Tau. The loop stops within 0.0001 of Z or after 100 passes,
                    ' returning the last midpoint either way.
                    If Zc < (Z - 0.0001) Then
                        high = Tau
                    ElseIf Zc > (Z + 0.0001) Then
                        low = Tau
                    Else
                        Exit Do
                    End If
                Loop

            End If

        Catch ex As Exception
            Throw New Exception("InfiltrationTimeMK()", ex)
        End Try
        Return Tau - Tau0
    End Function

    Public Shared Function KostiakovK(ByVal Zn As Double, ByVal Tn As Double, ByVal a As Double) As Double
        'Infiltration Rate is known for a given time  0 point.
        Dim k As Double
        ' k is chosen so the curve passes through (Tn, Zn). Example: Zn = 0.05, Tn = 100 and a =
        ' 0.5 give k = 0.005.
        k = Zn / Tn ^ a
        Return k
    End Function

    Public Shared Function KostiakovK(ByVal Tn As Double) As Double
        ' This overload fixes the rating depth at 0.1 and takes a from NrcsA, so k*Tn^a = 0.1.
        Dim a As Double = NrcsA(Tn)
        Dim k As Double = 0.1 / Tn ^ a
        Return k
    End Function

    Public Shared Function KostiakovA(ByVal Zn As Double, ByVal Tn As Double, ByVal k As Double) As Double
        ' Inverse of KostiakovK for a. Tn = 1 makes the denominator zero.
        Dim a As Double

        'Infiltration Rate is known for a given time far from zero point (NRCS rating point).
        a = Math.Log10(Zn / k) / Math.Log10(Tn)
        Return a
    End Function

    Public Shared Function FindTimeRatedT0(ByVal Zn As Double, ByVal Tn As Double) As Double
        'Given the Infiltration Rating Point (Zn, Tn), Finds the a given t0
        'For Equation:  Z = k (tau - t0) ^ a + InfRate[t0]*(tau-to)

        Dim Znp As Double = 0.1
        ' Searches for the time n at which a curve, with a from NrcsA(n), reaches depth 0.1 while
        ' also passing through (Tn, Zn).
        Dim i, n As Double, nmax As Double
        Dim aFit As Double
        Dim NRCSk As Double
        Dim Zfit As Double

        ' The rating point is already at depth 0.1, so n is Tn itself.
        If Zn = Znp Then
            Return Tn
        ElseIf Zn < Znp Then
            ' A rating depth shallower than 0.1 means 0.1 is reached later, so n lies between Tn
            ' and 100*Tn; a deeper one puts n between 0 and Tn. Throughout, i holds the later end
            ' and nmax the earlier.
            nmax = Tn
            i = Tn * 100
        ElseIf Znp < Zn Then
            nmax = 0
            i = Tn
        End If

        For count As Integer = 1 To 20
            n = (nmax + i) / 2
            aFit = NrcsA(n)
            ' A midpoint whose a falls outside 0 to 1 is not fitted. Because NrcsA falls as n
            ' grows, a < 0 pulls the later end in and a > 1 raises the earlier end.
            If aFit < 0 Then
                i = n
                Continue For
            ElseIf aFit > 1 Then
                nmax = n
                Continue For
            End If

            NRCSk = KostiakovK(Znp, n, aFit)
            Zfit = InfiltrationDepthMK(Tn, NRCSk, aFit, 0, 0)

            ' A fitted depth short of Zn at Tn means n is too late. The search stops within 0.001
            ' of Zn or after 20 halvings, and the last midpoint is returned either way.
            If Zfit < (Zn - 0.001) Then
                i = n
            ElseIf Zfit > (Zn + 0.001) Then
                nmax = n
            Else
                Exit For
            End If
        Next count
        Return n
    End Function

    Public Shared Function FindCharacteristicT0(ByVal Zn As Double, ByVal Tn As Double, ByVal a As Double) As Double
        'Given the Infiltration Rating Point (Zn, Tn), Finds the a given t0
        'For Equation:  Z = k * InfilRate[0] * (tau - t0)

        Dim Znp As Double = 0.1
        ' Works like FindTimeRatedT0 but with a held fixed. Here i holds the earlier end and nmax
        ' the later.
        Dim n As Double, nmax As Double, i As Double
        Dim NRCSk As Double
        Dim Zfit As Double

        If Zn = Znp Then
            Return Tn
        ElseIf Zn < Znp Then
            i = Tn
            nmax = Tn * 100
        ElseIf Znp < Zn Then
            i = 0
            nmax = Tn
        End If

        For count As Integer = 1 To 20
            n = (i + nmax) / 2
            NRCSk = KostiakovK(Znp, n, a)
            Zfit = InfiltrationDepthMK(Tn, NRCSk, a, 0, 0)

            ' A fitted depth short of Zn means n is too late, so the later end moves in. The same
            ' 20 passes and 0.001 tolerance apply.
            If Zfit < (Zn - 0.001) Then
                nmax = n
            ElseIf Zfit > (Zn + 0.001) Then
                i = n
            Else
                Exit For
            End If
        Next count

        Return n

    End Function

    Public Shared Function NrcsA(ByVal Tn As Double) As Double
        Dim myA As Double = Double.NaN
        Try
            ' a falls by 0.2125 per tenfold increase of Tn relative to 3600. Tn = 3600 gives 0.675
            ' and Tn = 36000 gives 0.4625. Tn <= 0 makes the log infinite or NaN without raising,
            ' so the Catch does not see it.
            myA = 0.675 - 0.2125 * Math.Log10(Tn / 3600)
        Catch ex As Exception
            Throw New Exception("NrcsA()", ex)
        End Try
        Return myA
    End Function

    Public Shared Sub InfiltrationPropertiesMKTO(ByVal Tau As Double, ByVal k As Double, ByVal a As Double,
                                                 ByVal b As Double, ByVal c As Double, ByRef Z As Double, ByRef dZdT As Double)
        Try
            ' A positive c is turned into a time shift. Tau is advanced by the time the curve
            ' without c needs to reach depth c, then c is dropped, so Z at Tau = 0 still equals c
            ' but the rate follows the shifted curve. Example: k = 0.01, a = 0.5, b = 0, c = 0.01
            ' gives a shift of 1, and Z(0) = 0.01*1^0.5 = 0.01.
            If c > 0 Then
                Dim Tauoffset As Double = InfiltrationTimeMKTO(c, k, a, b, 0)
                Tau += Tauoffset
                c = 0.0
            End If

            Z = k * Tau ^ a + b * Tau + c

            If Tau <= 0 Then
                If a = 0 Then
                    dZdT = b
                ElseIf a = 1 Then
                    dZdT = k + b
                Else
                    dZdT = 0
                End If
            Else
                dZdT = a * k * Tau ^ (a - 1) + b
            End If

        Catch ex As Exception
            Throw New Exception("InfiltrationPropertiesMKTO()", ex)
        End Try
    End Sub

    Public Shared Function InfiltrationRateMKTO(ByVal Tau As Double, ByVal k As Double, ByVal a As Double, ByVal b As Double) As Double
        Dim dZdT As Double = Double.NaN
        Try
            If Tau <= 0 Then
                If a = 0 Then
                    dZdT = b
                ElseIf a = 1 Then
                    dZdT = k + b
                Else
                    dZdT = 0
                End If
            Else
                dZdT = a * k * Tau ^ (a - 1) + b
            End If
        Catch ex As Exception
            Throw New Exception("InfiltrationRateMKTO()", ex)
        End Try
        Return dZdT
    End Function

    Public Shared Function InfiltrationDepthMKTO(ByVal Tau As Double, ByVal k As Double, ByVal a As Double,
                                                 ByVal b As Double, ByVal c As Double) As Double
        Dim Z As Double = Double.NaN
        Try
            ' Same time shift as InfiltrationPropertiesMKTO, so depth and rate come from one
            ' curve.
            If c > 0 Then
                Dim Tauoffset As Double = InfiltrationTimeMKTO(c, k, a, b, 0)
                Tau += Tauoffset
                c = 0.0
            End If
            Z = k * Tau ^ a + b * Tau + c

        Catch ex As Exception
            Throw New Exception("InfiltrationDepthMKTO()", ex)
        End Try
        Return Z
    End Function
    Public Shared Function InfiltrationTimeMKTO(ByVal Z As Double, ByVal k As Double, ByVal a As Double,
                                                Optional ByVal b As Double = 0, Optional ByVal c As Double = 0) As Double
        Dim Tau As Double = 0
        Dim Tau0 As Double = 0

        Try
            ' Tau0 is the shift for c. The time found below is on the shifted curve, and
            ' subtracting Tau0 returns it to the caller's time origin. Because c is zeroed first,
            ' the Z <= c test only catches Z <= 0, and a Z between 0 and the original c gives a
            ' negative result.
            If c > 0 Then
                Tau0 = InfiltrationTimeMKTO(c, k, a, b, 0)
                c = 0.0
            End If

            If Z <= c Then
                Tau = 0
            ElseIf k <= 0 Then
                Tau = (Z - c) / b
            ElseIf b <= 0 Then
                Z -= c
                Tau = (Z / k) ^ (1 / a)
            Else
                'Z>c & k>0 & b>0
                Dim high As Double = 0.0
                ' The upper bracket comes from the same curve with b dropped, as in
                ' InfiltrationTimeMK.
                Dim low As Double = InfiltrationTimeMKTO(Z, k, a, 0, c)
                Dim count As Integer = 0, Zc As Double
                Do
                    count += 1
                    If count > 100 Then Exit Do
                    Tau = (high + low) / 2
                    Zc = InfiltrationDepthMKTO(Tau, k, a, b, c)
                    If Zc < (Z - 0.0001) Then
                        high = Tau
                    ElseIf Zc > (Z + 0.0001) Then
                        low = Tau
                    Else
                        Exit Do
                    End If
                Loop

            End If
        Catch ex As Exception
            Throw New Exception("InfiltrationTimeMKTO()", ex)
        End Try

        Return Tau - Tau0
    End Function
#End Region

#Region "Tabulated Rate"
    ' The rate table: column 0 the opportunity time (s), column 1 the infiltration rate (m/s),
    ' rows in ascending time. The rate is linear between rows and held at the first and last
    ' rows' values outside them; the depth is its integral from Tau = 0.
    Public Shared Sub InfiltrationPropertiesTabRate(ByVal Tau As Double, ByVal table As DataTable, _
                                                    ByRef Z As Double, ByRef dZdT As Double)
        Try
            Z = 0
            dZdT = CDbl(table.Rows(0).Item(1))
            If Tau <= 0 Then Return
            Dim t0 As Double = 0, r0 As Double = dZdT
            For Each row As DataRow In table.Rows
                Dim t1 As Double = CDbl(row.Item(0)), r1 As Double = CDbl(row.Item(1))
                If t0 < t1 Then
                    If Tau <= t1 Then
                        dZdT = Interpolate(r0, r1, (Tau - t0) / (t1 - t0))
                        Z += (r0 + dZdT) / 2 * (Tau - t0)
                        Return
                    End If
                    Z += (r0 + r1) / 2 * (t1 - t0)
                    t0 = t1
                End If
                r0 = r1
            Next
            dZdT = r0
            Z += r0 * (Tau - t0)
        Catch ex As Exception
            Throw New Exception("InfiltrationPropertiesTabRate()", ex)
        End Try
    End Sub

    Public Shared Function InfiltrationTimeTabRate(ByVal Z As Double, ByVal table As DataTable) As Double
        Dim Tau As Double = 0
        Try
            If Z <= 0 Then Return 0
            Dim t0 As Double = 0, r0 As Double = CDbl(table.Rows(0).Item(1)), Z0 As Double = 0
            For Each row As DataRow In table.Rows
                Dim t1 As Double = CDbl(row.Item(0)), r1 As Double = CDbl(row.Item(1))
                If t0 < t1 Then
                    Dim Z1 As Double = Z0 + (r0 + r1) / 2 * (t1 - t0)
                    If Z <= Z1 Then
                        ' Solve Z - Z0 = r0*dt + (r1 - r0)/(t1 - t0)*dt^2/2 for dt
                        Dim s As Double = (r1 - r0) / (t1 - t0)
                        If s = 0 Then Return t0 + (Z - Z0) / r0
                        Return t0 + (-r0 + Math.Sqrt(r0 * r0 + 2 * s * (Z - Z0))) / s
                    End If
                    Z0 = Z1
                    t0 = t1
                End If
                r0 = r1
            Next
            Tau = t0 + (Z - Z0) / r0
        Catch ex As Exception
            Throw New Exception("InfiltrationTimeTabRate()", ex)
        End Try
        Return Tau
    End Function
#End Region

    Public Shared Sub InfiltrationPropertiesBF(ByVal Tau As Double, ByVal k As Double, ByVal a As Double, _
                                 ByVal b As Double, ByVal c As Double, ByRef Z As Double, ByRef dZdT As Double)
        'Compute the Infiltration Depth and Rate from the Branch Function
        'General Point solution for Z, 
        Try
            'Compute the branch time
            Dim tBranch As Double
            tBranch = BranchTime(k, a, b)

            ' At or before zero time Z is 0 regardless of c. The rate uses the same limits as the
            ' Kostiakov form without b.
            If Tau <= 0 Then
                'Tau <=0
                Z = 0
                If a = 0 Then
                    dZdT = 0
                ElseIf a = 1 Then
                    dZdT = k
                Else
                    'a > 1
                    dZdT = 0
                End If
            ElseIf Tau <= tBranch Then
                'Tau <= Branchtime
                Z = k * Tau ^ a + c
                dZdT = a * k * Tau ^ (a - 1)
            Else
                'BranchTime <= Tau
                Z = k * (tBranch) ^ a + c
                ' Past the branch point Z continues linearly at rate b from the Kostiakov depth at
                ' tBranch. Depth and rate are both continuous there.
                Z += (Tau - tBranch) * b
                dZdT = b
            End If

        Catch ex As Exception
            Throw New Exception("InfiltrationPropertiesBF()", ex)
        End Try

    End Sub

    Public Shared Function InfiltrationDepthBF(ByVal Tau As Double, ByVal k As Double, ByVal a As Double, _
                               ByVal b As Double, ByVal c As Double) As Double
        'Compute the NEW Infiltration Depth from the Branch Function
        'General Point solution for Z, 
        Dim Z As Double = Double.NaN
        Try
            'Compute the branch time
            Dim tBranch As Double = BranchTime(k, a, b)

            ' There is no Tau <= 0 case here. Tau = 0 gives c, and a negative Tau with a
            ' fractional a gives NaN.
            If Tau <= tBranch Then
                'Tau <= Branchtime
                Z = k * Tau ^ a + c
            Else
                'BranchTime <= Tau
                Z = k * (tBranch) ^ a + c
                Z += (Tau - tBranch) * b
            End If

        Catch ex As Exception
            Throw New Exception("InfiltrationDepthBF()", ex)
        End Try

        Return Z
    End Function
    Public Shared Function InfiltrationRateBF(ByVal Tau As Double, ByVal k As Double, ByVal a As Double, ByVal b As Double) As Double
        'Compute the Infiltration Rate from the Branch Function
        Dim dZdT As Double = Double.NaN
        Try
            'Compute the branch time
            Dim tBranch As Double = BranchTime(k, a, b)

            ' At or before zero time the rate ignores b: 0 when a = 0, k when a = 1.
            If Tau <= 0 Then
                'tau <=0
                If a = 0 Then
                    dZdT = 0
                ElseIf a = 1 Then
                    dZdT = k
                Else
                    'a > 1
                    dZdT = 0
                End If
            ElseIf Tau <= tBranch Then
                'tau <= Branchtime
                dZdT = a * k * Tau ^ (a - 1)
            Else
                'BranchTime <= tau
                dZdT = b
            End If
        Catch ex As Exception
            Throw New Exception("InfiltrationRateBranch()", ex)
        End Try
        Return dZdT
    End Function

    Public Shared Function InfiltrationTimeBF(ByVal Z As Double, ByVal k As Double, ByVal a As Double, _
                                        ByVal b As Double, ByVal c As Double) As Double
        'Compute the Infiltration Time from the Branch Function
        Dim Tau As Double = Double.NaN
        Try
            'Compute the branch time
            Dim tBranch As Double = BranchTime(k, a, b)
            'Compute the deposition time from a modified Kostiakov
            Tau = InfiltrationTimeMK(Z, k, a, , c)
            ' The time is first taken from the Kostiakov curve without b. Only when that time lies
            ' more than 18 past the branch time is it replaced by the linear-branch time measured
            ' from the depth at tBranch; otherwise the Kostiakov time is kept.
            If Tau > tBranch + 18 Then
                'Increase in Time - Decrease accuracy of given Depth
                Dim BranchDepth As Double = InfiltrationDepthMK(tBranch, k, a, 0, c)
                Tau = tBranch + (Z - BranchDepth) / b
            Else
                'The Kostiakov infiltration time is as accurate as the general solution

            End If

        Catch ex As Exception
            Throw New Exception("InfiltrationTimeBranch()", ex)
        End Try
        Return Tau
    End Function

    Public Shared Function BranchTime(ByVal k As Double, ByVal a As Double, ByVal b As Double) As Double
        'Compute the Branch Time from the Branch Function
        Dim myBranchTime As Double = Double.NaN
        Try
            ' The branch time is where the Kostiakov rate a*k*Tau^(a-1) falls to b. Example: k =
            ' 0.01, a = 0.5, b = 0.0001 give (0.0001/0.005)^(-2) = 2500. With b = 0 and a < 1 the
            ' power of zero is infinite, so the linear branch is never reached.
            myBranchTime = (b / (k * a)) ^ (1 / (a - 1))
        Catch ex As Exception
            Throw New Exception("BranchTime()", ex)
        End Try
        Return myBranchTime
    End Function

    Public Shared Sub InfiltrationPropertiesBFTO(ByVal Tau As Double, ByVal k As Double, ByVal a As Double, _
                                 ByVal b As Double, ByVal c As Double, ByRef Z As Double, ByRef dZdT As Double)
        'Compute the Infiltration Depth and Rate from the Branch Function
        'General Point solution for Z, 
        Try
            ' Same c-to-time shift as the MKTO forms, using the branch-function time for depth c.
            If c > 0 Then
                Dim Tauoffset As Double = InfiltrationTimeBFTO(c, k, a, b, 0)
                Tau += Tauoffset
                c = 0.0
            End If


            'Compute the branch time
            Dim tBranch As Double = BranchTime(k, a, b)

            If Tau <= 0 Then
                'Tau <=0
                Z = 0
                If a = 0 Then
                    dZdT = 0
                ElseIf a = 1 Then
                    dZdT = k
                Else
                    'a > 1
                    dZdT = 0
                End If
            ElseIf Tau <= tBranch Then
                'Tau <= Branchtime
                Z = k * Tau ^ a + c
                dZdT = a * k * Tau ^ (a - 1)
            Else
                'BranchTime <= Tau
                Z = k * (tBranch) ^ a + c
                Z += (Tau - tBranch) * b
                dZdT = b
            End If

        Catch ex As Exception
            Throw New Exception("InfiltrationPropertiesBFTO()", ex)
        End Try

    End Sub

    Public Shared Function InfiltrationDepthBFTO(ByVal Tau As Double, ByVal k As Double, ByVal a As Double,
                                                 ByVal b As Double, ByVal c As Double) As Double
        'Compute the NEW Infiltration Depth from the Branch Function
        'General Point solution for Z, 
        Dim Z As Double = Double.NaN
        Try
            If c > 0 Then
                Dim Tauoffset As Double = InfiltrationTimeBFTO(c, k, a, b, 0)
                Tau += Tauoffset
                c = 0.0
            End If

            'Compute the branch time
            Dim tBranch As Double = BranchTime(k, a, b)

            If Tau <= tBranch Then
                'Tau <= Branchtime
                Z = k * Tau ^ a + c
            Else
                'BranchTime <= Tau
                Z = k * (tBranch) ^ a + c
                Z += (Tau - tBranch) * b
            End If

        Catch ex As Exception
            Throw New Exception("InfiltrationDepthBFTO()", ex)
        End Try

        Return Z
    End Function
    Public Shared Function InfiltrationRateBFTO(ByVal Tau As Double, ByVal k As Double, ByVal a As Double, ByVal b As Double) As Double
        'Compute the Infiltration Rate from the Branch Function
        Dim dZdT As Double = Double.NaN
        Try
            'Compute the branch time
            Dim tBranch As Double = BranchTime(k, a, b)

            If Tau <= 0 Then
                'tau <=0
                If a = 0 Then
                    dZdT = 0
                ElseIf a = 1 Then
                    dZdT = k
                Else
                    'a > 1
                    dZdT = 0
                End If
            ElseIf Tau <= tBranch Then
                'tau <= Branchtime
                dZdT = a * k * Tau ^ (a - 1)
            Else
                'BranchTime <= tau
                dZdT = b
            End If
        Catch ex As Exception
            Throw New Exception("InfiltrationRateBFTO()", ex)
        End Try
        Return dZdT
    End Function
    Public Shared Function InfiltrationTimeBFTO(ByVal Z As Double, ByVal k As Double, ByVal a As Double, _
                                        ByVal b As Double, ByVal c As Double) As Double
        'Compute the Infiltration Time from the Branch Function
        Dim Tau As Double = Double.NaN
        Dim Tauoffset As Double = 0
        Try
            If c > 0 Then
                Tauoffset = InfiltrationTimeBFTO(c, k, a, b, 0)
                c = 0.0
            End If

            'Compute the branch time
            Dim tBranch As Double = BranchTime(k, a, b)
            'Compute the deposition time from a modified Kostiakov
            Tau = InfiltrationTimeMK(Z, k, a, , c)
            If Tau > tBranch + 18 Then
                'Increase in Time - Decrease accuracy of given Depth
                Dim BranchDepth As Double = InfiltrationDepthMK(tBranch, k, a, 0, c)
                Tau = tBranch + (Z - BranchDepth) / b
            Else
                'The Kostiakov infiltration time is as accurate as the general solution

            End If

        Catch ex As Exception
            Throw New Exception("InfiltrationTimeBFTO()", ex)
        End Try
        Return Tau - Tauoffset
    End Function

    Public Shared Sub InfiltrationPropertiesGA(ByVal Tau As Double, ByVal SWD As Double, ByVal h0 As Double, _
                             ByVal hf As Double, ByVal Ks As Double, _
                             ByVal TauPrev As Double, ByVal Zprev As Double, _
                             ByRef Z As Double, ByRef dZdT As Double)

        ' A negative time or a nonpositive SWD, Ks or h0 would make the logs and divisions below
        ' undefined. In that case the previous depth is returned unchanged with a zero rate.
        If Tau < 0 Or SWD <= 0 Or Ks <= 0 Or h0 <= 0 Then
            'Checks are provided to these actions so that these options are not
            'inadvertently allowed during the solution process

            Z = Zprev
            dZdT = 0
            Return
        End If

        'Green-Ampt Infiltration Algorithm (modified Green and Ampt infiltration model)
        Dim H As Double = h0 + Math.Abs(hf)
        Dim i As Integer
        ' Fi is the previous depth divided by SWD. Di is the Green-Ampt time for that scaled
        ' depth, which lets the solve continue from Zprev instead of from a dry start.
        Dim Fi As Double = Zprev / SWD
        Dim Di As Double = SWD / Ks * (Fi - H * Math.Log((Fi + H) / H))
        Dim Dx As Double = Tau + Di
        ' Starting guess for the scaled depth F. Dx is only used here to form the guess and is
        ' recomputed on the first pass.
        Dim F As Double = 10 * Ks * Dx / SWD
        Dim f1 As Double = 0
        Dim Fd As Double
        Dim ZeroFound As Boolean = False
        ' Newton iteration on F, at most 20 passes. The residual f1 is zero when the Green-Ampt
        ' time of F equals Tau + Di - TauPrev. If it never gets within 0.000001, Z and dZdT keep
        ' the values of the last iterate.
        For i = 0 To 19
            If ZeroFound = True Then
                Exit For
            End If
            ' Dx is the Green-Ampt time for scaled depth F: SWD/Ks*(F - H*ln((F+H)/H)).
            Dx = SWD / Ks * (F - H * Math.Log((F + H) / H))
            Z = F * SWD
            ' Green-Ampt rate Ks*(F+H)/F. It grows without bound as F approaches 0.
            dZdT = Ks * (F + H) / F
            f1 = (Tau + Di) - TauPrev - Dx
            If Math.Abs(f1) < 0.000001 Then
                ZeroFound = True
            Else
                Fd = dZdT
                ' The derivative of Dx with respect to F is SWD/Ks*F/(F+H), which equals SWD/dZdT.
                ' Adding dZdT*f1/SWD is therefore a full Newton step.
                F = F + Fd * f1 / SWD
            End If
        Next

    End Sub

    Public Shared Function InfiltrationDepthGA(ByVal Tau As Double, ByVal SWD As Double, ByVal h0 As Double, _
                                        ByVal hf As Double, ByVal Ks As Double, _
                                        ByVal TauPrev As Double, ByVal Zprev As Double) As Double
        'Compute the NEW Infiltration Depth from the Green-Ampt Solution
        Dim Z As Double = Zprev, dZdT As Double = 0
        'Validation
        InfiltrationPropertiesGA(Tau, SWD, h0, hf, Ks, TauPrev, Zprev, Z, dZdT)
        Return Z
    End Function
    Public Shared Function InfiltrationRateGA(ByVal Tau As Double, ByVal SWD As Double, ByVal h0 As Double, _
                                        ByVal hf As Double, ByVal Ks As Double, _
                                        ByVal TauPrev As Double, ByVal Zprev As Double) As Double
        'Compute the Infiltration Rate from the Green-Ampt Solution
        Dim Z As Double = Zprev, dZdT As Double = 0
        InfiltrationPropertiesGA(Tau, SWD, h0, hf, Ks, TauPrev, Zprev, Z, dZdT)
        Return dZdT
    End Function
    Public Shared Function InfiltrationTimeGA(ByVal Z As Double, ByVal SWD As Double, ByVal h0 As Double, _
                                        ByVal hf As Double, ByVal Ks As Double, _
                                        ByVal TauPrev As Double, ByVal Zprev As Double) As Double
        'Compute the Infiltration Time from the Green-Ampt Solution
        'Return the input to avoid being overly intrusive.

        Dim Tau As Double = TauPrev 'Depth is assumed to be monotone increasing in time
        ' Same parameter guards as InfiltrationPropertiesGA. Invalid parameters return TauPrev, so
        ' the caller's time is left as it was.
        If SWD <= 0 Or Ks <= 0 Or h0 <= 0 Then Return Tau
        'Green-Ampt Infiltration Algorithm

        Dim H As Double = h0 + Math.Abs(hf)
        Dim Fi As Double = Zprev / SWD
        Dim Di As Double = SWD / Ks * (Fi - H * Math.Log((Fi + H) / H))
        Dim F2 As Double = Z / SWD
        Dim Dx As Double = SWD / Ks * (F2 - H * Math.Log((F2 + H) / H))
        ' Direct inverse of the relation that InfiltrationPropertiesGA solves iteratively. The
        ' time to grow from Zprev to Z is the difference of their Green-Ampt times, added to
        ' TauPrev.
        Tau = (Dx - Di) + TauPrev
        Return Tau
    End Function

    'Backwater Curve Functionality
    Public Shared Function NormalDepth(ByVal Q As Double, ByVal S0 As Double, ByVal geometry As CrossSection, _
                                       ByVal roughness As Roughness) As Double
        'Computes and returns the normal depth.
        Dim Yn As Double = 0

        Try
            Dim H1 As Double, H2 As Double, tol As Double
            Dim Qc As Double

            Dim AY As Double, CNV As Double, Frsq As Double

            ' Same bisection as the cached overload, with the depth limited to the range 0 to 1.
            H1 = 0                           'initial lower bound = 0
            H2 = 1.0#                        'initial upper bound = 1 m
            ' This tolerance is ten times tighter than in the cached overload.
            tol = 0.0000001                  'tolerance for convergence near zero

            ' S0 is not clamped here. A zero slope makes Qc 0 at every depth, so for positive Q
            ' the search climbs toward the upper bound of 1.
            Frsq = Math.Sqrt(S0)             'must compute roots on conveyance

            Yn = (H1 + H2) / 4.0#
            ' Iteratively find solution.
            For count As Integer = 1 To 25
                ' Compute both flow area and channel capacity.
                AY = geometry.FlowArea(Yn)
                CNV = roughness.Conveyance(AY, geometry.WettedPerimeter(Yn))
                Qc = CNV * Frsq
                Dim Err As Double = Qc - Q '  Compute normalized difference in flow.
                If Err < -tol Then
                    H1 = Yn                   '  If its negative bound from below.
                ElseIf tol < Err Then
                    H2 = Yn                   '  If its positive bound from above.
                Else
                    Exit For
                End If
                Yn = (H1 + H2) / 2.0#       ' Bisect the bounding interval for the solution.
                ' check for convergence
                If Utilities.ThisClose(H1, H2, 0.00001) Then Return Yn
            Next count

        Catch ex As Exception
            Throw New Exception("NormalDepth()", ex)
        End Try
        Return Yn
    End Function

    ''' <summary>
    ''' Single-entry cache shared by every caller of the cached NormalDepth overload. Any new set of
    ''' inputs replaces the entry.
    ''' </summary>
    Private Shared YnQ As Double, YnS0 As Double
    Private Shared YnGeometry As CrossSection
    Private Shared YnRoughess As Roughness
    Private Shared YnDist As Double, YnTime As Double
    Private Shared Yn As Double

    Friend Shared Function NormalDepth(ByVal Q As Double, ByVal S0 As Double, ByVal geometry As CrossSection, _
                                ByVal roughness As Roughness, ByVal dist As Double, ByVal time As Double) As Double

        ' Reuses the last result when Q, S0, dist and the same geometry and roughness objects
        ' repeat. time is stored but never compared, so a call at another time with otherwise
        ' equal inputs gets the cached depth. S0 is compared before the clamp below.
        If Q = YnQ And S0 = YnS0 AndAlso geometry Is YnGeometry And roughness Is YnRoughess AndAlso dist = YnDist Then
            Return Yn
        End If

        YnQ = Q
        YnS0 = S0
        YnGeometry = geometry
        YnRoughess = roughness
        YnDist = dist
        YnTime = time
        Yn = 0.0

        Try

            ' Zero flow has zero normal depth, and Yn stays 0 in the cache.
            If Q = 0 Then
                Return 0.0
            End If

            ' A zero or negative slope would make Sqrt(S0) zero or NaN and leave the bisection
            ' without a target. The slope is therefore floored at 0.00001.
            S0 = Math.Max(S0, 0.00001)
            Dim H1 As Double, H2 As Double, tol As Double
            Dim Qc As Double

            Dim AY As Double, CNV As Double, Frsq As Double

            Dim xSecDataRowLess As DataRow = Nothing, xSecDataRowMore As DataRow = Nothing
            Dim xSecTable0 As VaryByLoc = Nothing
            ' Geometry and roughness are resolved independently. Each uses its location-dependent
            ' form only when table 0 of its data set yields both bounding rows for dist; otherwise
            ' it uses the uniform form.
            If geometry.CrossSectionDataSet IsNot Nothing AndAlso 0 < geometry.CrossSectionDataSet.Tables.Count Then
                xSecTable0 = geometry.CrossSectionDataSet.Tables(0)
                If xSecTable0 IsNot Nothing Then
                    xSecTable0.BoundingRows(dist, xSecDataRowLess, xSecDataRowMore)
                End If
            End If

            Dim roughnessDataRowLess As DataRow = Nothing, roughnessDataRowMore As DataRow = Nothing
            Dim roughnessTable0 As VaryByLoc = Nothing
            If roughness.RoughnessDataSet IsNot Nothing AndAlso 0 < roughness.RoughnessDataSet.Tables.Count Then
                roughnessTable0 = roughness.RoughnessDataSet.Tables(0)
                If roughnessTable0 IsNot Nothing Then
                    roughnessTable0.BoundingRows(dist, roughnessDataRowLess, roughnessDataRowMore)
                End If
            End If

            ' H2 is never raised, so the depth found always lies between 0 and 1.
            H1 = 0                           'initial lower bound = 0
            H2 = 1.0#                        'initial upper bound = 1 m
            tol = 0.000001                  'tolerance for convergence near zero

            Frsq = Math.Sqrt(S0)             'must compute roots on conveyance

            ' The first guess is a quarter of the bracket, not its middle.
            Yn = (H1 + H2) / 4.0#
            ' Iteratively find solution.
            For count As Integer = 1 To 25
                ' Compute both flow area and channel capacity.
                If xSecDataRowLess IsNot Nothing And xSecDataRowMore IsNot Nothing Then
                    AY = geometry.FlowArea(Yn, dist, xSecDataRowLess, xSecDataRowMore)
                    Dim wp As Double = geometry.WettedPerimeter(Yn, dist, xSecDataRowLess, xSecDataRowMore)
                    If roughnessDataRowLess IsNot Nothing And roughnessDataRowMore IsNot Nothing Then
                        CNV = roughness.Conveyance(AY, wp, dist, roughnessDataRowLess, roughnessDataRowMore)
                    Else
                        CNV = roughness.Conveyance(AY, wp)
                    End If
                Else
                    AY = geometry.FlowArea(Yn)
                    If roughnessDataRowLess IsNot Nothing And roughnessDataRowMore IsNot Nothing Then
                        CNV = roughness.Conveyance(AY, geometry.WettedPerimeter(Yn), dist, roughnessDataRowLess, roughnessDataRowMore)
                    Else
                        CNV = roughness.Conveyance(AY, geometry.WettedPerimeter(Yn))
                    End If
                End If

                ' Normal flow is conveyance times the square root of the slope. A Qc below Q means
                ' the depth is too small, and one above Q means it is too large. The search stops
                ' within 0.000001 of Q, when the bracket closes to 0.00001 by ThisClose, or after
                ' 25 passes.
                Qc = CNV * Frsq
                Dim Err As Double = Qc - Q '  Compute normalized difference in flow.
                If Err < -tol Then
                    H1 = Yn                   '  If its negative bound from below.
                ElseIf tol < Err Then
                    H2 = Yn                   '  If its positive bound from above.
                Else
                    Exit For
                End If
                Yn = (H1 + H2) / 2.0#       ' Bisect the bounding interval for the solution.
                ' check for convergence
                If Utilities.ThisClose(H1, H2, 0.00001) Then Return Yn
            Next count

        Catch ex As Exception
            Throw New Exception("NormalDepth()", ex)
        End Try
        Return Yn
    End Function

    ''' <summary>
    ''' Compute the frikction slop at the specified depth, q
    ''' </summary>
    ''' <param name="Q">specifies flow rate (m3/s)</param>
    ''' <param name="Y">specifies depth (m)</param>
    ''' <param name="geometry">specifies the crossect object</param>
    ''' <param name="roughness">specifies the roughness object</param>
    ''' <returns>friction slope (m/m)</returns>
    ''' <remarks>Note conveyance capacity is Q^2/Sf by definition</remarks>
    Public Shared Function FrictionSlope(ByVal Q As Double, ByVal Y As Double, ByVal geometry As CrossSection, _
                                        ByVal roughness As Roughness) As Double

        'Compute the Friction SLope
        Dim Sf0 As Double = Double.NaN
        Try
            Dim AY As Double, CNV As Double
            ' Compute both flow area and channel capacity.
            AY = geometry.FlowArea(Y)
            ' The friction slope below is Q^2/CNV^2. Example: Q = 0.01 and CNV = 0.1 give 0.01. A
            ' zero conveyance gives Infinity, or NaN when Q is also 0.
            CNV = roughness.Conveyance(AY, geometry.WettedPerimeter(Y))
            'Friction Slope
            Sf0 = (Q ^ 2) / (CNV ^ 2)

        Catch ex As Exception
            Throw New Exception("FrictionSlope()", ex)
        End Try
        Return Sf0
    End Function

    Friend Shared Function FrictionSlope(ByVal Q As Double, ByVal Y As Double, ByVal geometry As CrossSection, _
                                       ByVal roughness As Roughness, ByVal dist As Double, ByVal time As Double) As Double

        'Compute the Friction SLope
        Dim Sf0 As Double = Double.NaN
        Try
            Dim AY As Double, CNV As Double
            ' Compute both flow area and channel capacity.
            Dim xSecDataRowLess As DataRow = Nothing, xSecDataRowMore As DataRow = Nothing
            Dim xSecTable0 As VaryByLoc = Nothing
            If geometry.CrossSectionDataSet IsNot Nothing AndAlso 0 < geometry.CrossSectionDataSet.Tables.Count Then
                xSecTable0 = geometry.CrossSectionDataSet.Tables(0)
                If xSecTable0 IsNot Nothing Then
                    xSecTable0.BoundingRows(dist, xSecDataRowLess, xSecDataRowMore)
                End If
            End If

            Dim roughnessDataRowLess As DataRow = Nothing, roughnessDataRowMore As DataRow = Nothing
            Dim roughnessTable0 As VaryByLoc = Nothing
            If roughness.RoughnessDataSet IsNot Nothing AndAlso 0 < roughness.RoughnessDataSet.Tables.Count Then
                roughnessTable0 = roughness.RoughnessDataSet.Tables(0)
                If roughnessTable0 IsNot Nothing Then
                    roughnessTable0.BoundingRows(dist, roughnessDataRowLess, roughnessDataRowMore)
                End If
            End If

            Dim wp As Double

            ' Geometry and roughness each switch to their location form only when both of their
            ' bounding rows were found.
            If xSecDataRowLess IsNot Nothing And xSecDataRowMore IsNot Nothing Then
                AY = geometry.FlowArea(Y, dist, xSecDataRowLess, xSecDataRowMore)
                wp = geometry.WettedPerimeter(Y, dist, xSecDataRowLess, xSecDataRowMore)
            Else
                AY = geometry.FlowArea(Y)
                wp = geometry.WettedPerimeter(Y)
            End If

            If roughnessDataRowLess IsNot Nothing And roughnessDataRowMore IsNot Nothing Then
                CNV = roughness.Conveyance(AY, wp, dist, roughnessDataRowLess, roughnessDataRowMore)
            Else
                CNV = roughness.Conveyance(AY, wp)
            End If
            'Friction Slope
            Sf0 = (Q ^ 2) / (CNV ^ 2)

        Catch ex As Exception
            Throw New Exception("FrictionSlope()", ex)
        End Try
        Return Sf0
    End Function


    'Upstream Boundary Conditions
    Public Shared Function NrcsHydraulicGradient(ByVal Q As Double, ByVal L As Double) As Double
        'Nrcs Equation, eqn 30

        Dim hgrad As Double = Double.NaN
        ' An invalid Q or L returns NaN, with the shared error set by the failing validator. L = 0
        ' passes ValidateL and yields Infinity.
        If ValidateQ(Q) AndAlso ValidateL(L) Then

            Try
                hgrad = 0.928259 * Q ^ 0.3419 / L
            Catch ex As Exception
                Throw New Exception("NrcsHydraulicGradient()", ex)
            End Try
        End If
        Return hgrad
    End Function
    Public Shared Sub UpstreamParameters(ByVal Q0 As Double, ByVal geometry As CrossSection, _
                                   ByVal roughness As Roughness, _
                                   ByRef Y0 As Double, ByRef AY0 As Double, ByRef R0 As Double, _
                                   ByRef WP0 As Double, ByRef Sf0 As Double)
        Dim L As Double = geometry.Length
        Dim S0 As Double = geometry.AverageSlope(0.0)
        Try
            'Initial Friction Slope parameters)
            Sf0 = Math.Max(S0, 0.00001)

            Dim Y1 As Double, F1 As Double, AY1 As Double, R1 As Double
            Dim Y2 As Double, F2 As Double, AY2 As Double, R2 As Double

            ' The lower end of the bracket is a near-dry depth of 0.0001. The upper end is 1.1
            ' times the normal depth computed with the floored slope Sf0.
            Y1 = 0.0001
            ' Compute the initial flow area and hydraulic radius.
            AY1 = geometry.FlowArea(Y1)
            R1 = geometry.HydraulicRadius(Y1)
            ' Compute the two corresponding functional values.
            F1 = ZeroInertiaResidual(Q0, S0, Y1, geometry, roughness)

            'Guess Initial YN
            Y2 = NormalDepth(Q0, Sf0, geometry, roughness) * 1.1
            ' Compute the initial flow area and hydraulic radius.
            AY2 = geometry.FlowArea(Y2)
            R2 = geometry.HydraulicRadius(Y2)
            ' Compute the two corresponding functional values.
            F2 = ZeroInertiaResidual(Q0, S0, Y2, geometry, roughness)

            ' Bisection needs a sign change of the residual. F1*F2 <= 0 also admits an exact zero
            ' at either end.
            If F1 * F2 <= 0 Then

                ' Ya is kept on the side where the residual is negative, and ib is the signed
                ' distance to the other end. Each pass halves ib and tries Ya + ib.
                Dim Ya As Double = Y2, ib As Double = Y1 - Y2, F0 As Double
                If F1 < 0 Then
                    Ya = Y1
                    ib = Y2 - Y1
                End If

                ' Begin bisection with the two values of the function.
                For count As Integer = 1 To 25
                    ib *= 0.5
                    Y0 = Ya + ib
                    AY0 = geometry.FlowArea(Y0)
                    WP0 = geometry.WettedPerimeter(Y0)
                    R0 = AY0 / WP0
                    ' At a root of ZeroInertiaResidual the friction slope equals S0 + 0.45*Y0/L.
                    ' Sf0 is therefore set from that relation rather than recomputed from
                    ' conveyance.
                    Sf0 = S0 + 0.45 * Y0 / L
                    ' Compute the functional value at the current estimate.
                    F0 = ZeroInertiaResidual(Q0, S0, Y0, geometry, roughness)
                    ' Y0, AY0, WP0, R0 and Sf0 always describe the last estimate tried. This also
                    ' holds when 25 passes end before the step falls below 0.000001.
                    If Math.Abs(ib) < 0.000001 Or F0 = 0 Then Exit Sub 'conergence test
                    ' Assign the function value to one of the two previous estimates.
                    If F0 <= 0 Then
                        Ya = Y0
                    End If
                Next count

            Else
                ' Root is apparently out of range.
                Y0 = geometry.MaxDepth
                ' With no sign change the outputs fall back to the maximum depth with Sf0 = S0.
                ' The shared error is set to OperationFailed and nothing is thrown, so callers
                ' must check SrfrErrorCode.
                AY0 = geometry.FlowArea(Y0)
                R0 = geometry.HydraulicRadius(Y0)
                WP0 = geometry.WettedPerimeter(Y0)
                Sf0 = S0
                SrfrErrorMsg = "Root outside search bounds"
                SrfrErrorCode = SrfrErrorCodes.OperationFailed
            End If


        Catch ex As Exception
            Throw New Exception("UpstreamParameters()", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Provides the kinematic viscosity at tempC
    ''' </summary>
    ''' <returns>(m^2/s)</returns>
    ''' <remarks></remarks>
    Public Shared Function KinematicViscosity(ByVal tempC As Double) As Double
        ' Example: at 20 C the denominator is about 991723, giving about 1.008e-6 m^2/s.
        Dim myViscosity As Double
        'returns kv in (m^2/s) at tempC in (C)
        myViscosity = 1 / (558695.9254 + 19061.4851 * tempC + 139.3290437 * tempC ^ 2 - 0.49179417 * tempC ^ 3)
        Return myViscosity
    End Function

    Public Shared Function NrcsUpstreamWettedPerimeter(ByVal Q0 As Double, ByVal S0 As Double, ByVal n As Double) As Double
        'NRCS Nomogram Fit to 10%
        ' Calculated P0 is also compared to Y0 to ensure validity.
        Dim P0 As Double = Double.NaN
        Try
            ' S0 = 0 makes the base infinite.
            P0 = 0.265 * (1000 * Q0 * n / (S0 ^ 0.5)) ^ 0.4247 + 0.227
        Catch ex As Exception
            Throw New Exception("NrcsUpstreamWettedPerimeter()", ex)
        End Try
        Return P0
    End Function
    Public Shared Function PowerLawC(ByVal W100 As Double, ByVal M As Double) As Double
        'Defined C for the standard depth of 0.1 m
        'Wo = W100 = C*0.1^m
        Dim C As Double = W100 / 0.1 ^ M
        ' C is chosen so the width at depth 0.1 equals W100. Example: W100 = 0.3 and M = 0.5 give
        ' C of about 0.949.
        Return C
    End Function

    Public Shared Function ZeroInertiaResidual(ByVal Q As Double, ByVal S0 As Double, ByVal Y As Double, _
                                        ByVal geometry As CrossSection, ByVal roughness As Roughness) As Double
        Dim ZIR As Double = 0
        Try
            ' The residual below is zero when the friction slope exceeds the bed slope by
            ' 0.45*Y/L. A zero geometry Length divides by zero.
            Dim Sf0 As Double = FrictionSlope(Q, Y, geometry, roughness)

            ' Compute The Zero Inertia Residuals
            ZIR = (Sf0 - S0) - (0.45 * Y / geometry.Length)
        Catch ex As Exception
            Throw New Exception("ZeroInertiaResidual()", ex)
        End Try
        Return ZIR
    End Function

    Public Shared Function ProfileArea(ByVal profile As DataTable) As Double
        Dim Total As Double = 0
        Dim Ntotal As Integer = profile.Rows.Count
        If Ntotal > 1 Then
            ' Trapezoid rule over rows holding distance in column 0 and depth in column 1.
            ' Example: rows (0, 0.1) and (10, 0.2) give 1.5. Fewer than two rows gives 0, and a
            ' decreasing distance subtracts area.
            Dim DRCurrent As DataRow = profile.Rows(0)
            Dim FCur As Double = DRCurrent.Item(0)
            Dim YCur As Double = DRCurrent.Item(1)
            For i As Integer = 1 To profile.Rows.Count - 1
                DRCurrent = profile.Rows(i)
                Dim Fi As Double = DRCurrent.Item(0)
                Dim Yi As Double = DRCurrent.Item(1)
                Dim dAi As Double = (Fi - FCur) * ((Yi + YCur) / 2)
                Total += dAi
                FCur = Fi
                YCur = Yi
            Next
        End If
        Return Total
    End Function

    Public Shared Function ProfileLQ(ByVal profile As DataTable) As Double
        'Function computes the average depth over the lowest quarter of the profile
        Dim Total As Double = 0
        Dim Ntotal As Integer = profile.Rows.Count
        Dim NEnd As Integer = Ntotal - 1
        ' An empty table throws here, before any row count check.
        Dim DRcurrent As DataRow = profile.Rows(NEnd)
        Dim FEnd As Double = DRcurrent.Item(0)
        ' q is a quarter of the last distance. It equals a quarter of the profile length only when
        ' the first row is at distance 0.
        Dim q As Double = FEnd / 4
        If 0 < NEnd Then
            'must sort the profile by y
            Dim Fs(NEnd - 1) As Double, Ys(NEnd - 1) As Double
            ' Each of the NEnd segments becomes one entry, with its length in Fs and its mean
            ' depth in Ys.
            DRcurrent = profile.Rows(0)
            Dim FCur As Double = DRcurrent.Item(0)
            Dim YCur As Double = DRcurrent.Item(1)
            For i As Integer = 1 To profile.Rows.Count - 1
                DRcurrent = profile.Rows(i)
                Dim Fi As Double = DRcurrent.Item(0)
                Dim Yi As Double = DRcurrent.Item(1)
                Fs(i - 1) = Fi - FCur
                Ys(i - 1) = (Yi + YCur) / 2
                FCur = Fi
                YCur = Yi
            Next
            'sort the profile, ascending order
            For i As Integer = 0 To NEnd
                ' Bubble sort by mean depth that keeps each length paired with its depth. It stops
                ' early once a pass makes no swap.
                Dim yswapped As Boolean = False
                For j As Integer = 0 To (NEnd - 1) - 1
                    Dim yj As Double = Ys(j)
                    Dim yj1 As Double = Ys(j + 1)
                    If yj1 < yj Then
                        yswapped = True
                        FCur = Fs(j)
                        Fs(j) = Fs(j + 1)
                        Fs(j + 1) = FCur
                        YCur = Ys(j)
                        Ys(j) = Ys(j + 1)
                        Ys(j + 1) = YCur
                    End If
                Next
                If Not yswapped Then Exit For
            Next

            Dim SummationF As Double = 0
            For i As Integer = 0 To NEnd - 1
                Dim dFi As Double = Fs(i)
                Dim YC As Double = Ys(i)
                ' Lengths of the shallowest segments are added until they reach q, and the
                ' crossing segment contributes only the remainder. Total/q is then a
                ' length-weighted mean depth.
                If SummationF + dFi < q Then
                    SummationF += dFi
                    Total += YC * dFi
                Else
                    Dim dRem As Double = q - SummationF
                    SummationF += dRem
                    Total += YC * dRem
                    Exit For
                End If
            Next
            Total /= q
        End If
        Return Total
    End Function

    Public Shared Function ProfileDP(ByVal profile As DataTable, ByVal Ydp As Double) As Double
        'Average depth of the profile in excess of Ydp over the profile length
        Dim Total As Double = 0
        Dim Ntotal As Integer = profile.Rows.Count
        Dim NEnd As Integer = Ntotal - 1
        ' An empty table throws here as well.
        Dim DRcurrent As DataRow = profile.Rows(NEnd)
        Dim FEnd As Double = DRcurrent.Item(0)
        If 0 < NEnd Then
            DRcurrent = profile.Rows(0)
            Dim FCur As Double = DRcurrent.Item(0)
            Dim YCur As Double = DRcurrent.Item(1)
            For i As Integer = 1 To profile.Rows.Count - 1
                DRcurrent = profile.Rows(i)
                Dim Fi As Double = DRcurrent.Item(0)
                Dim Yi As Double = DRcurrent.Item(1)
                ' A segment crossing Ydp contributes only the triangle above Ydp, with depth taken
                ' as linear along the segment. Example: depths 0.1 to 0.3 over length 10 with Ydp
                ' = 0.2 give 0.25.
                If YCur < Ydp And Ydp < Yi Then
                    'profile rises through Ydp
                    Dim dYi As Double = Yi - Ydp
                    Total += dYi ^ 2 * (Fi - FCur) / ((Yi - YCur) * 2)
                ElseIf Yi < Ydp And Ydp < YCur Then
                    'profile falls through Ydp
                    Dim dYCur As Double = YCur - Ydp
                    Total += dYCur ^ 2 * (Fi - FCur) / ((YCur - Yi) * 2)
                ElseIf Ydp <= YCur And Ydp <= Yi Then
                    'both are greater than or equal to Ydp
                    Dim dYCur As Double = YCur - Ydp
                    Dim dYi As Double = Yi - Ydp
                    ' A segment wholly at or above Ydp contributes its full trapezoid of excess. A
                    ' segment wholly below Ydp contributes nothing.
                    Total += (dYCur + dYi) / 2 * (Fi - FCur)
                End If
                FCur = Fi
                YCur = Yi
            Next
            ' The result is normalized by the last distance, so FEnd = 0 gives NaN or Infinity.
            Total /= FEnd
        End If
        Return Total

    End Function

    Public Shared Function ProfileMax(ByVal profile As DataTable) As Double
        'Get the maximum of a profile table (assumed assorted).
        Dim Ymax As Double = 0
        ' An empty profile returns 0.
        If 0 < profile.Rows.Count Then
            Dim DRrow As DataRow = profile.Rows(0)
            Ymax = DRrow.Item(1)
            For i As Integer = 1 To profile.Rows.Count - 1
                DRrow = profile.Rows(i)
                Ymax = Math.Max(Ymax, CDbl(DRrow.Item(1)))
            Next
        End If
        Return Ymax
    End Function

    Public Shared Function ProfileMin(ByVal profile As DataTable) As Double
        'Get the minimum of a profile table (assumed assorted).
        Dim Ymin As Double = 0
        If 0 < profile.Rows.Count Then
            Dim DRrow As DataRow = profile.Rows(0)
            Ymin = DRrow.Item(1)
            For i As Integer = 1 To profile.Rows.Count - 1
                DRrow = profile.Rows(i)
                Ymin = Math.Min(Ymin, CDbl(DRrow.Item(1)))
            Next
        End If
        Return Ymin
    End Function

#End Region

#Region "Property Validations"


    ''' <summary>
    ''' Pattern shared by all validators. A pass clears the shared error and returns True. A failure
    ''' sets the message and InvalidParameter, then falls off the end, returning the Boolean default
    ''' False. A pass also clears errors left by earlier calls.
    ''' </summary>
    Friend Shared Function ValidateL(ByVal L As Double) As Boolean
        Dim Lmin = 0.0#
        If L < Lmin Then
            SrfrErrorMsg = "L[" & L.ToString & "] < " & Lmin.ToString
        Else
            ClearSrfrErrors()
            ValidateL = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateW(ByVal W As Double) As Boolean
        Dim Wmin = 0.0#
        If W < Wmin Then
            SrfrErrorMsg = "W[" & W.ToString & "] < " & Wmin.ToString
        Else
            ClearSrfrErrors()
            ValidateW = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateY(ByVal Y As Double) As Boolean
        Dim Ymin = 0.0#
        If Y < Ymin Then
            SrfrErrorMsg = "Y[" & Y.ToString & "] < " & Ymin.ToString
        Else
            ClearSrfrErrors()
            ValidateY = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateS0(ByVal S0 As Double) As Boolean
        Dim S0max = 0.1#
        ' Only an upper bound applies, so zero and negative slopes pass.
        If S0max < S0 Then
            SrfrErrorMsg = S0max.ToString & " < S0[" & S0.ToString & "]"
        Else
            ClearSrfrErrors()
            ValidateS0 = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateWL(ByVal W As Double, ByVal L As Double) As Boolean
        If ValidateW(W) AndAlso ValidateL(L) Then Return True
        ' Nothing converts to False for a Boolean return.
        Return Nothing
    End Function


    Friend Shared Function ValidateBW(ByVal BW As Double) As Boolean
        Dim BWmin = 0.0#
        If BW < BWmin Then
            SrfrErrorMsg = "BW[" & BW.ToString & "] < " & BWmin.ToString
        Else
            ClearSrfrErrors()
            ValidateBW = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateSS(ByVal SS As Double) As Boolean
        Dim SSmin = 0.0#
        If SS < SSmin Then
            SrfrErrorMsg = "SS[" & SS.ToString & "] < " & SSmin.ToString
        Else
            ClearSrfrErrors()
            ValidateSS = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateBWSS(ByVal BW As Double, ByVal SS As Double) As Boolean
        If ValidateBW(BW) AndAlso ValidateSS(SS) Then Return True
        Return False
    End Function
    Friend Shared Function ValidateBWSSL(ByVal BW As Double, ByVal SS As Double, ByVal L As Double) As Boolean
        If ValidateBW(BW) AndAlso ValidateSS(SS) AndAlso ValidateL(L) Then Return True
        Return False
    End Function

    Friend Shared Function ValidateM(ByVal M As Double) As Boolean
        Dim Mmin = 0.0#
        Dim Mmax = 1.0#
        If M < Mmin Then
            SrfrErrorMsg = "M[" & M.ToString & "] < " & Mmin.ToString
        ElseIf Mmax < M Then
            SrfrErrorMsg = Mmax.ToString & " < M[" & M.ToString & "]"
        Else
            ClearSrfrErrors()
            ValidateM = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateCM(ByVal C As Double, ByVal M As Double) As Boolean
        If ValidateC(C) AndAlso ValidateM(M) Then Return True
        Return False
    End Function
    Friend Shared Function ValidateCML(ByVal C As Double, ByVal M As Double, ByVal L As Double) As Boolean
        If ValidateC(C) AndAlso ValidateM(M) AndAlso ValidateL(L) Then Return True
        Return False
    End Function
    Friend Shared Function ValidateWM(ByVal W As Double, ByVal M As Double) As Boolean
        If ValidateW(W) AndAlso ValidateM(M) Then Return True
        Return False
    End Function

    Friend Shared Function ValidateN(ByVal n As Double) As Boolean
        Dim Nmin = 0.014
        Dim Nmax = 0.4
        If n < Nmin Then
            SrfrErrorMsg = "n[" & n.ToString & "] < " & Nmin.ToString
        ElseIf Nmax < n Then
            SrfrErrorMsg = Nmax.ToString & " < n[" & n.ToString & "]"
        Else
            ClearSrfrErrors()
            ValidateN = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    ''' <summary>
    ''' Cn uses the same 0.014 to 0.4 bounds as n.
    ''' </summary>
    Friend Shared Function ValidateCn(ByVal Cn As Double) As Boolean
        Dim Nmin = 0.014
        Dim Nmax = 0.4
        If Cn < Nmin Then
            SrfrErrorMsg = "Cn[" & Cn.ToString & "] < " & Nmin.ToString
        ElseIf Nmax < Cn Then
            SrfrErrorMsg = Nmax.ToString & " < Cn[" & Cn.ToString & "]"
        Else
            ClearSrfrErrors()
            ValidateCn = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateAn(ByVal An As Double) As Boolean
        Dim Amin = -1 / 6
        Dim Amax = 1 / 6
        If An < Amin Then
            SrfrErrorMsg = "An[" & An.ToString & "] < " & Amin.ToString
        ElseIf Amax < An Then
            SrfrErrorMsg = Amax.ToString & " < An[" & An.ToString & "]"
        Else
            ClearSrfrErrors()
            ValidateAn = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateCnAn(ByVal Cn As Double, ByVal An As Double) As Boolean
        If ValidateCn(Cn) AndAlso ValidateAn(An) Then Return True
        Return False
    End Function

    Friend Shared Function ValidateChi(ByVal Chi As Double) As Boolean
        Dim Chimin = 0.001
        If Chi < Chimin Then
            SrfrErrorMsg = "Chi[" & Chi.ToString & "] < " & Chimin.ToString
        Else
            ClearSrfrErrors()
            ValidateChi = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateChezy(ByVal Chezy As Double) As Boolean
        Dim Chezymin = 0.0#
        If Chezy < Chezymin Then
            SrfrErrorMsg = "Chezy[" & Chezy.ToString & "] < " & Chezymin.ToString
        Else
            ClearSrfrErrors()
            ValidateChezy = True
            Return True
        End If

        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateVegDensity(ByVal vegDensity As Double) As Boolean
        Dim VegDensityMin As Double = 0.0#
        If vegDensity < VegDensityMin Then
            SrfrErrorMsg = "Vegetative Density[" & vegDensity.ToString & "] < " & VegDensityMin.ToString
        Else
            ClearSrfrErrors()
            ValidateVegDensity = True
            Return True
        End If

        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateTn(ByVal Tn As Double) As Boolean
        ' Tn shares the Tau check, so its messages read "Tau/Tn".
        Return ValidateTau(Tn)
    End Function

    Friend Shared Function ValidateTau(ByVal Tau As Double) As Boolean
        Dim Tmin As Double = 0
        If Tau < Tmin Then
            SrfrErrorMsg = "Tau/Tn[" & Tau.ToString & "] < " & Tmin.ToString
        Else
            ClearSrfrErrors()
            ValidateTau = True
            Return True
        End If

        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateDlimit(ByVal Dlimit As Double) As Boolean
        Dim Dmin As Double = 0
        If Dlimit < Dmin Then
            SrfrErrorMsg = "Dlimit[" & Dlimit.ToString & "] < " & Dmin.ToString
        Else
            ClearSrfrErrors()
            ValidateDlimit = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateZ(ByVal Z As Double) As Boolean
        Dim Zmin As Double = 0
        If Z < Zmin Then
            SrfrErrorMsg = "Z[" & Z.ToString & "] < " & Zmin.ToString
        Else
            ClearSrfrErrors()
            ValidateZ = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateK(ByVal k As Double) As Boolean
        Dim Kmin = 0.0#
        Dim Kmax = 0.1#
        If k < Kmin Then
            SrfrErrorMsg = "k[" & k.ToString & "] < " & Kmin.ToString
        ElseIf Kmax < k Then
            SrfrErrorMsg = Kmax.ToString & " < k"
        Else
            ClearSrfrErrors()
            ValidateK = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateA(ByVal a As Double) As Boolean
        Dim Amin = 0.0#
        Dim Amax = 1.0#
        If a < Amin Then
            SrfrErrorMsg = "a[" & a.ToString & "] < " & Amin.ToString
        ElseIf Amax < a Then
            SrfrErrorMsg = Amax.ToString & " < a"
        Else
            ClearSrfrErrors()
            ValidateA = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateB(ByVal b As Double) As Boolean
        Dim Bmin = 0.0#
        ' The upper bound is 0.1/3600, about 2.78e-5.
        Dim Bmax = 0.1 / 3600
        If b < Bmin Then
            SrfrErrorMsg = "b[" & b.ToString & "] < " & Bmin.ToString
        ElseIf Bmax < b Then
            SrfrErrorMsg = Bmax.ToString & " < b"
        Else
            ClearSrfrErrors()
            ValidateB = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateC(ByVal c As Double) As Boolean
        Dim cmin = 0.0#
        Dim cmax = 0.1
        If c < cmin Then
            SrfrErrorMsg = "c[" & c.ToString & "] < " & cmin.ToString
        ElseIf cmax < c Then
            SrfrErrorMsg = cmax.ToString & " < c"
        Else
            ClearSrfrErrors()
            ValidateC = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateABC(ByVal a As Double, ByVal b As Double, ByVal c As Double) As Boolean
        If ValidateA(a) AndAlso ValidateB(b) AndAlso ValidateC(c) Then Return True
        Return False
    End Function
    Friend Shared Function ValidateKA(ByVal k As Double, ByVal a As Double) As Boolean
        If ValidateK(k) AndAlso ValidateA(a) Then
            Return True
        End If
        Return False
    End Function
    Friend Shared Function ValidateKAB(ByVal k As Double, ByVal a As Double, ByVal b As Double) As Boolean
        If ValidateK(k) AndAlso ValidateA(a) AndAlso ValidateB(b) Then Return True
        Return False
    End Function
    Friend Shared Function ValidateKAC(ByVal k As Double, ByVal a As Double, ByVal c As Double) As Boolean
        If ValidateK(k) AndAlso ValidateA(a) AndAlso ValidateC(c) Then Return True
        Return False
    End Function
    Friend Shared Function ValidateKBC(ByVal k As Double, ByVal b As Double, ByVal c As Double) As Boolean
        If ValidateK(k) AndAlso ValidateB(b) AndAlso ValidateC(c) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' AndAlso stops at the first failing check, so the shared message names only that parameter.
    ''' </summary>
    Friend Shared Function ValidateKABC(ByVal k As Double, ByVal a As Double, ByVal b As Double, ByVal c As Double) As Boolean
        If ValidateK(k) AndAlso ValidateA(a) AndAlso ValidateB(b) AndAlso ValidateC(c) Then Return True
        Return False
    End Function

    Friend Shared Function ValidateTheta(ByVal theta As Double) As Boolean
        Dim Thetamin = 0.0#
        Dim Thetamax = 1.0#
        ' Theta must lie strictly between 0 and 1, so both ends fail.
        If theta <= Thetamin Then
            SrfrErrorMsg = "Theta[" & theta.ToString & "] < " & Thetamin.ToString
        ElseIf Thetamax <= theta Then
            SrfrErrorMsg = Thetamax.ToString & " < Theta[" & theta.ToString & "]"
        Else
            ClearSrfrErrors()
            ValidateTheta = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidatePressure(ByVal pressure As Double) As Boolean
        Dim pressuremin = 0.0#
        ' Zero fails as well as negative values, and the conductivity check behaves the same way.
        If pressure <= pressuremin Then
            SrfrErrorMsg = "Pressure[" & pressure.ToString & "] < " & pressuremin.ToString
        Else
            ClearSrfrErrors()
            ValidatePressure = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateConductivity(ByVal conductivity As Double) As Boolean
        Dim Kminmin = 0.0#
        If conductivity <= Kminmin Then
            SrfrErrorMsg = "Conductivity[" & conductivity.ToString & "] < " & Kminmin.ToString
        Else
            ClearSrfrErrors()
            ValidateConductivity = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateQ(ByVal Q As Double) As Boolean
        Dim Qmin = 0.0#
        If Q < Qmin Then
            SrfrErrorMsg = "Q[" & Q.ToString & "] < " & Qmin.ToString
        Else
            ClearSrfrErrors()
            ValidateQ = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateTime(ByVal time As Double) As Boolean
        Dim minTime As Double = 0.0#
        If time < minTime Then
            SrfrErrorMsg = "Time " & time.ToString & "] < " & minTime.ToString
        Else
            ClearSrfrErrors()
            ValidateTime = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateLaborCost(ByVal cost As Double) As Boolean
        Dim myMin = 0.0#
        If cost < myMin Then
            SrfrErrorMsg = "Labor Cost[" & cost.ToString & "] < " & myMin.ToString
        Else
            ClearSrfrErrors()
            ValidateLaborCost = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateWaterCost(ByVal cost As Double) As Boolean
        Dim myMin = 0.0#
        If cost < myMin Then
            SrfrErrorMsg = "Water Cost[" & cost.ToString & "] < " & myMin.ToString
        Else
            ClearSrfrErrors()
            ValidateWaterCost = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateRatio(ByVal ratio As Double) As Boolean
        Dim myMin = 0.0#
        If ratio < myMin Then
            SrfrErrorMsg = "Ratio[" & ratio.ToString & "] < 0"
        Else
            ClearSrfrErrors()
            ValidateRatio = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateDreq(ByVal Dreq As Double) As Boolean
        Dim Dreqmin = 0.0#
        Dim Dreqmax = 1.0#
        If Dreq < Dreqmin Then
            SrfrErrorMsg = "Dreq[" & Dreq.ToString & "] < " & Dreqmin.ToString
        ElseIf Dreqmax < Dreq Then
            SrfrErrorMsg = Dreqmax.ToString & " < Dreq"
        Else
            ClearSrfrErrors()
            ValidateDreq = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function
    Friend Shared Function ValidateTco(ByVal Tco As Double) As Boolean
        Dim Rmin As Double = 0
        If Tco < Rmin Then
            SrfrErrorMsg = "Tco[" & Tco.ToString & "] < " & Rmin.ToString
        Else
            ClearSrfrErrors()
            ValidateTco = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateTcb(ByVal Tcb As Double) As Boolean
        Dim Rmin As Double = 0
        If Tcb < Rmin Then
            SrfrErrorMsg = "Tcb[" & Tcb.ToString & "] < " & Rmin.ToString
        Else
            ClearSrfrErrors()
            ValidateTcb = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateTdd(ByVal Tdd As Double) As Boolean
        Dim Rmin As Double = 0
        If Tdd < Rmin Then
            SrfrErrorMsg = "Tdd[" & Tdd.ToString & "] < " & Rmin.ToString
        Else
            ClearSrfrErrors()
            ValidateTdd = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateAY(ByVal AY As Double) As Boolean
        Dim minAY As Double = 0.0#
        If AY < minAY Then
            SrfrErrorMsg = "AY[" & AY.ToString & "] < " & minAY.ToString
        Else
            ClearSrfrErrors()
            ValidateAY = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateWP(ByVal WP As Double) As Boolean
        Dim minWP As Double = 0.0#
        If WP < minWP Then
            SrfrErrorMsg = "WP[" & WP.ToString & "] < " & minWP.ToString
        Else
            ClearSrfrErrors()
            ValidateWP = True
            Return True
        End If
        SrfrErrorCode = SrfrErrorCodes.InvalidParameter
    End Function

    Friend Shared Function ValidateAYWP(ByVal AY As Double, ByVal WP As Double) As Boolean
        If ValidateAY(AY) AndAlso ValidateWP(WP) Then Return True
        Return False
    End Function

    Friend Shared Function ValidateWAYWP(ByVal W As Double, ByVal AY As Double, ByVal WP As Double) As Boolean
        If ValidateW(W) AndAlso ValidateAY(AY) AndAlso ValidateWP(WP) Then Return True
        Return False
    End Function

    Private Shared Function ValidateQS0(ByVal Q As Double, ByVal S0 As Double) As Boolean
        If ValidateQ(Q) AndAlso ValidateS0(S0) Then Return True
        Return False
    End Function

    Private Shared Function ValidateQY(ByVal Q As Double, ByVal Y As Double) As Boolean
        If ValidateQ(Q) AndAlso ValidateY(Y) Then Return True
        Return False
    End Function

    Private Shared Function ValidateQS0Y(ByVal Q As Double, ByVal S0 As Double, ByVal Y As Double) As Boolean
        If ValidateQ(Q) AndAlso ValidateS0(S0) AndAlso ValidateY(Y) Then Return True
        Return False
    End Function

#End Region

End Class
