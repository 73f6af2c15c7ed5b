Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel

''' <summary>An infiltration class is used to determine the infiltrated volume both, at the
''' time of infiltration, and after the passage of the water front.</summary>
''' <remarks><para>For a description on infiltration see the 
''' <b><u>Theoretical discussion</u> Infiltration</b> chapter of the SRFR 
''' Reference Guide.</para></remarks>
<Serializable()>Public MustInherit Class Infiltration

	''' <summary>Used as the type when adding a new namespace to <see cref="Srfr.ModuleAPI">ModuleAPI</see>.</summary>
	''' <remarks><para>This constant is used as the infiltration type when adding a new 
	''' infiltration namespace to the simulation. The following is a typical example from the
	''' first item in the <see cref="Srfr.ModuleAPI.Load">ModuleAPI.Load()</see> function:</para>
	''' <para><b>VB.net:</b>
	''' <code>Api.AddNamespace(Infiltration.sInfiltration, GetType(Srfr.KostiakovFormula).ToString)</code><br/>
	''' <b>C#:</b>
	''' <code>Api.AddNamespace(Infiltration.sInfiltration, typeof(Srfr.KostiakovFormula).ToString());</code></para>
	''' <para>The second item is the infiltration class. Therefore, it is important that the
	''' the <b>type</b> contain the full namespace. This means that if the infiltration type
	''' resides in an assembly other than in <see cref="Srfr.ModuleAPI">ModuleAPI</see>, the assembly
	''' must be loaded first.</para></remarks>
	Public Const sInfiltration As String = "Infiltration"

	Public Const sSand As String = "Sand"
	Public Const sLoamySand As String = "Loamy Sand"
	Public Const sSandyLoam As String = "Sandy Loam"
	Public Const sLoam As String = "Loam"
	Public Const sSiltLoam As String = "Silt Loam"
	Public Const sSandyClayLoam As String = "Sandy Clay Loam"
	Public Const sClayLoam As String = "Clay Loam"
	Public Const sSiltyClayLoam As String = "Silty Clay Loam"
	Public Const sSandyClay As String = "Sandy Clay"
	Public Const sSiltyClay As String = "Silty Clay"
	Public Const sClay As String = "Clay"

	''' <summary>
	''' The order here matches the SoilTextures values Sand = 0 through Clay = 10 and the rows of
	''' SoilPropertiesTable, so an enum value can index any of the three. This field is per
	''' instance, unlike SoilPropertiesTable, which is Shared.
	''' </summary>
	Public SoilTextureNames() As String = New String() {sSand, sLoamySand, sSandyLoam, sLoam, sSiltLoam, sSandyClayLoam, sClayLoam, sSiltyClayLoam, sSandyClay, sSiltyClay, sClay}

	''' <summary>Creates a new instance of an infiltration class</summary>
	''' <remarks>This constructor initializes data to sensible default values</remarks>
	Sub New()
	End Sub

#Region " Public Properties "

	''' <summary>Required infiltrated depth to bring a field up to capacity, expressed 
	''' in millimeters</summary>
	''' <value>floating point value expressed in [mm]</value>
	''' <remarks><para>See the Soil Taxture table and value found the SRFR Reference Guide, in 
	''' the <b><u>Theoretical Discussion</u></b> section under the <b>Infiltration</b>
	''' chapter.</para></remarks>
	Public Property c() As Double
		Get
			Return mC
		End Get
		Set(ByVal Value As Double)
			mC = Value
		End Set
	End Property
	''' <summary>Maximum infiltrated depth expressed in [mm]</summary>
	''' <remarks><para>The simulation does not allow a wetting front to travel at a rate
	''' faster than the infiltration front if the Dlimit is exceeded.</para></remarks>
	Public Property Dlimit() As Double
		Get
			Return mDlimit
		End Get
		Set(ByVal Value As Double)
			mDlimit = Value
		End Set
	End Property
	''' <summary>Setting this property to <b>True</b> enables the Dlimit; 
	''' otherwise, it is ignored (default=FALSE)</summary>
	''' <remarks>In previous version of SRFR the Dlimit was set equal to infinity.</remarks>
	Public Property DlimitIsEnabled() As Boolean
		Get
			Return mDlimitIsEnabled
		End Get
		Set(ByVal Value As Boolean)
			mDlimitIsEnabled = Value
		End Set
	End Property
	''' <summary>Method used to calculate the depth after the passage of the water front.</summary>
	''' <value>The property value can be either:<br/>
	''' <list type="bullet">
	''' <item><see cref="Srfr.Infiltration.ReadvanceInfiltrationMethods.BlairSmerdon">BlairSmerdon</see> (default setting)</item>
	''' <item><see cref="Srfr.Infiltration.ReadvanceInfiltrationMethods.IzunoPodmore">IzunoPodmore</see></item>
	''' </list></value>
	''' <remarks>See the documentation under <see cref="Srfr.Infiltration.ReadvanceInfiltrationMethods">Infiltration.ReadvanceInfiltrationMethods</see> 
	''' for a more detailed discussion of the readvance infiltration method.</remarks>
	Public Property ReadvanceInfiltrationMethod() As ReadvanceInfiltrationMethods
		Get
			Return mReadvanceInfiltrationMethod
		End Get
		Set(ByVal Value As ReadvanceInfiltrationMethods)
			mReadvanceInfiltrationMethod = Value
		End Set
	End Property
	''' <summary>Method used to calculate the wetted perimeter during the infiltration 
	''' stage.</summary>
	''' <remarks>This property's default is <b><see cref="Srfr.Infiltration.WettedPerimeterMethods.FurrowSpacing">FurrowSpacing</see></b>. The 
	''' supported methods are discussed in more detail on
	''' the <see cref="Srfr.Infiltration.WettedPerimeterMethods">Infiltration.WettedPerimeterMethods</see> page.</remarks>
	Public Property WettedPerimeterMethod() As WettedPerimeterMethods
		Get
			Return mWettedPerimeterMethod
		End Get
		Set(ByVal Value As WettedPerimeterMethods)
			mWettedPerimeterMethod = Value
		End Set
	End Property
	''' <summary>Method of interpolation used within the SrfrAPI.VaryByLoc class for
	''' distance</summary>
	''' <value>The property value can be either:<br/>
	'''	<list type="bullet">
	'''	<item><see cref="Srfr.VaryByLoc.Interpolation.Nearest">Nearest</see> </item>
	'''	<item><see cref="Srfr.VaryByLoc.Interpolation.Upstream">Upstream</see> (this is the default behaviour)</item>
	'''	<item><see cref="Srfr.VaryByLoc.Interpolation.Linear">Linear</see></item>
	'''	<item><see cref="Srfr.VaryByLoc.Interpolation.Quadratic">Quadratic</see></item>
	'''	<item><see cref="Srfr.VaryByLoc.Interpolation.SecondDiff">SecondDiff</see></item>
	'''	</list></value>
	'''	<remarks><para>Regardless of the type of interpolation, the first and last points are
	'''	fixed and will always correspond to the values used to calculate the infiltrated 
	'''	volume over the infiltrated profile.</para>
	'''	<para>See the documentation on the function <see cref="Srfr.VaryByLoc.Interpolate">VaryByLoc.Interpolate()</see> in
	'''	the SrfrAPI assembly for a detailed discussion on the different methods of 
	'''	interpolation.</para></remarks>
	Public Property DistInterpolationMethod() As VaryByLoc.Interpolation
		Get
			Return mDistInterpolation
		End Get
		Set(ByVal Value As VaryByLoc.Interpolation)
			mDistInterpolation = Value
		End Set
	End Property
	''' <summary>Infiltration variations data set, or Nothing if no table has been added</summary>
	Protected ReadOnly Property InfiltrationDataSet() As VaryByLocTime
		Get
			Return mInfiltrationDataSet
		End Get
	End Property

#End Region

#Region " Protected Members "
	''' <summary>The property value is expressed in [mm]</summary>
	''' <remarks>Derived classes that make use of this property must set it into the 
	''' cumulative infiltration class using the <see cref="Srfr.Infiltration.mC">mC</see> data member.</remarks>
	Protected mC As Double = 0.0
	''' <summary>The property value is expressed in [mm]</summary>
	''' <remarks>Should the infiltrated depth exceed Dlimit, the simulation will not allow the advance pase of the water front to proceed at a faster rate
	''' The period of time during which the infiltration depth exceeds the Dlimit is the 
	''' time it takes for the infiltration front to catch up to the water front.</remarks>
	Protected mDlimit As Double = 1.0
	''' <summary>
	''' Disabled by default, so LimitingDepth returns 0.0 until this is set True.
	''' </summary>
	Protected mDlimitIsEnabled As Boolean = False
	Protected mReadvanceInfiltrationMethod As ReadvanceInfiltrationMethods = ReadvanceInfiltrationMethods.BlairSmerdon
	Protected mWettedPerimeterMethod As WettedPerimeterMethods = WettedPerimeterMethods.FurrowSpacing
	Protected mDistInterpolation As VaryByLoc.Interpolation = VaryByLoc.Interpolation.Upstream
	Private mInfiltrationDataSet As VaryByLocTime = Nothing
#End Region

#Region " Public Functions "

#Region " Infiltration Properties "

	''' <summary>
	''' This overload uses the class-level properties. The Protected Friend overload below
	''' interpolates the same quantities from the bounding table rows instead.
	''' </summary>
	Public MustOverride Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
	''' <summary>Calculates the new active set of infiltration properties and updates a 
	''' <see cref="Node">node object</see> with the new infiltration data.</summary>
	''' <param name="node">A reference to a <see cref="Node">node object</see> on 
	''' the invert profile.</param>
	''' <param name="uRow">A reference to a data row in the infiltration variations
	''' bounding at the upstream end <paramref name="node.X"/>.</param>
	''' <param name="dRow">A reference to a data row in the infiltration variations
	''' bounding at the downstream end <paramref name="node.X"/>.</param>
	''' <param name="C">Infiltrated depth required to bring the plant root 
	''' zone up to field capacity [mm]</param>
	''' <param name="Z">Accumulated infiltrated depth [mm] to on the invert profile.</param>
	''' <param name="dZdT">Infiltrated rate [mm/TimeUnit] on the invert profile.</param>
	''' <param name="Dlimit">Stable wetting front [mm].</param>
	Protected Friend MustOverride Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)

	''' <summary>Evaluates the cumulative infiltrated depth [mm] during the 
	''' infiltration phase of irrigation.</summary>
	''' <param name="node">Reference to an existing <see cref="Node">node object</see>.</param>
	''' <returns>Floating point value expressed in [mm]</returns>
	''' <remarks>The infiltrated component used depends on the irrigation phase at the node 
	''' and the time <paramref name="node">node.Tau</paramref> elapsed since the water 
	''' arrived to the node.</remarks>
	Public MustOverride Function InfiltrationDepth(ByVal node As Node) As Double
	''' <summary>Evaluates the cumulative infiltrated depth [mm] during the 
	''' infiltration phase of irrigation.</summary>
	''' <param name="tau">Floating point value expressed in seconds.</param>
	''' <returns>Floating point value expressed in [mm]</returns>
	Public MustOverride Function InfiltrationDepth(ByVal tau As Double) As Double
	''' <summary>Evaluates the infiltrated depth [mm] at given location on the 
	''' invert profile.</summary>
	''' <param name="node">Reference to an existing <see cref="Node">node object</see>.</param>
	''' <param name="Urow">Reference to a data row in the infiltration variations
	''' bounding at the upstream end <paramref name="node.X"/>.</param>
	''' <param name="Drow">Reference to a data row in the infiltration variations
	''' bounding at the downstream end <paramref name="node.X"/>.</param>
	''' <returns>Floating point value expressed in [mm]</returns>
	Protected Friend MustOverride Function InfiltrationDepth(ByVal node As Node, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double

	''' <summary>Evaluates the infiltration rate [mm/TimeUnit] at a given distance along
	''' the invert profile.</summary>
	''' <param name="node">Reference to an existing <see cref="Node">node object</see>.</param>
	''' <returns>Floating point value expressed in [mm-TimeUnit<sup>-1</sup>]</returns>
	Public MustOverride Function InfiltrationRate(ByVal node As Node) As Double
	''' <summary>Evaluates the infiltration rate [mm/TimeUnit] at a given distance along
	''' the invert profile.</summary>
	''' <param name="node">Reference to an existing <see cref="Node">node object</see>.</param>
	''' <param name="Urow">Reference to a data row in the infiltration variations
	''' bounding at the upstream end <paramref name="node.X"/>.</param>
	''' <param name="Drow">Reference to a data row in the infiltration variations
	''' bounding at the downstream end <paramref name="node.X"/>.</param>
	''' <returns>Floating point value expressed in [mm-TimeUnit<sup>-1</sup>]</returns>
	Protected Friend MustOverride Function InfiltrationRate(ByVal node As Node, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double
	''' <summary>Calculates the time necessary to infiltrate a given depth at a 
	''' point on the invert profile</summary>
	''' <param name="node">Reference to an existing <see cref="Node">node object</see>.</param>
	''' <returns>Floating point value expressed in both, seconds and [mm]</returns>
	''' <remarks>The infiltration at a certain location is assumed to start once the 
	''' wetting front passes a point, and stops as soon as the intake opportunity time
	''' elapses.</remarks>
	Public MustOverride Function InfiltrationTime(ByVal node As Node) As Double
	''' <summary>Calculates the time necessary to infiltrate a given depth at a 
	''' point on the invert profile</summary>
	''' <param name="node">Reference to an existing <see cref="Node">node object</see>.</param>
	''' <param name="Urow">Reference to a data row in the infiltration variations
	''' bounding at the upstream end <paramref name="node.X"/>.</param>
	''' <param name="Drow">Reference to a data row in the infiltration variations
	''' bounding at the downstream end <paramref name="node.X"/>.</param>
	''' <returns>Floating point value expressed in both seconds and [mm].</returns>
	''' <remarks><para>The infiltration at a certain location is assumed to start once the 
	''' wetting front passes a point, and stops as soon as the intake opportunity time
	''' elapses.</para></remarks>
	Protected Friend MustOverride Function InfiltrationTime(ByVal node As Node, ByVal Urow As DataRow, ByVal Drow As DataRow) As Double

#End Region

#Region " DataSet "

	''' <summary>Adds a variation table to the infiltration data set</summary>
	''' <param name="type">Describes the data set variation type</param>
	''' <param name="time">The location in the data set [time]</param>
	''' <returns>Infiltration variation uninitialized table</returns>
	Public Overridable Function AddInfiltrationTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc

		' A negative time is clamped to zero and written back through ByRef, so the caller sees
		' the time the table was actually stored under.
		If (time < 0) Then
			time = 0
		End If

		Dim tbl As VaryByLoc = Nothing

		' The data set is created on the first table added, so until then every lookup falls back
		' to the class-level properties.
		If (mInfiltrationDataSet Is Nothing) Then
			mInfiltrationDataSet = New VaryByLocTime
			mInfiltrationDataSet.DataSetName = "Infiltration Table"
		End If

		tbl = New VaryByLoc(type)
		' The table is named after its time, so a time of 30 gives "Time 30 sec", and time 0 gives
		' the same name that CreateInfiltrationVariations uses.
		tbl.TableName = "Time " & time.ToString & " sec"
		mInfiltrationDataSet.AddVaryByLoc(tbl, time)

		Return tbl
	End Function

	''' <summary>Copies the current properties into a data set</summary>
	''' <param name="type"><see cref="Srfr.VaryByLoc.LocTypes">VaryByLoc locations type</see></param>
	''' <returns>A <see cref="Srfr.VaryByLoc">VaryByLoc</see> data set populated with
	''' the current infiltration properties that have been set for this class.</returns>
	Public Overridable Function CreateInfiltrationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
		Dim dSet As New VaryByLoc(type)
		dSet.TableName = "Time 0 sec"
		Return dSet
	End Function

	''' <summary>Clears and sets the dataset to 'Nothing'</summary>
	Public Sub ClearInfiltrationDataSet()
		' Rows, tables and the data set itself are released in that order. Afterwards
		' InfiltrationTimes and InfiltrationDists report only 0.0, and the depth and rate
		' overloads use the class-level properties again.
		If (mInfiltrationDataSet IsNot Nothing) Then
			mInfiltrationDataSet.Clear()
			mInfiltrationDataSet.Tables.Clear()
			mInfiltrationDataSet.Dispose()
			mInfiltrationDataSet = Nothing
		End If
	End Sub

	''' <summary>Returns the available list of times for which the infiltration 
	''' properties are varying.</summary>
	''' <returns>A List(Of Double) object upon success; otherwise, it returns an empty
	''' list.</returns>
	Public Overridable Function InfiltrationTimes() As ReadOnlyCollection(Of Double)
		Dim times As ReadOnlyCollection(Of Double) = Nothing

		If (mInfiltrationDataSet IsNot Nothing) Then
			times = mInfiltrationDataSet.Times
		End If

		' With no data set, or no times, this returns a one-element list holding 0.0 rather than
		' an empty list, so callers always get at least one entry.
		If (times Is Nothing) Then
			Dim lst As New List(Of Double)
			lst.Add(0.0)
			times = lst.AsReadOnly
		End If

		Return times
	End Function

	''' <summary>Returns the available list of distances for which the infiltration
	''' properties are varying.</summary>
	''' <returns>A List(Of Double) object upon success; otherwise, it returns an empty
	''' list.</returns>
	''' <remarks>This function assumes that the first point at the first table matches
	''' the location of all other tables in the data set.</remarks>
	Public Overridable Function InfiltrationDists() As ReadOnlyCollection(Of Double)
		Dim dists As ReadOnlyCollection(Of Double) = Nothing

		If (mInfiltrationDataSet IsNot Nothing) Then
			If (0 < mInfiltrationDataSet.Tables.Count) Then
				' Only an exact VaryByLoc passes this test, and only the first table's distances
				' are reported. Any other first table yields the 0.0 default.
				If (mInfiltrationDataSet.Tables(0).GetType Is GetType(VaryByLoc)) Then
					Dim tbl As VaryByLoc = DirectCast(mInfiltrationDataSet.Tables(0), VaryByLoc)
					dists = tbl.Dists
				End If
			End If
		End If

		If (dists Is Nothing) Then
			Dim lst As New List(Of Double)
			lst.Add(0.0)
			dists = lst.AsReadOnly
		End If

		Return dists
	End Function

	''' <summary>Gets a reference to the row corresponding to the given time in the data set</summary>
	''' <param name="dist"><see cref="Srfr.Node">Node's</see> distance</param>
	''' <param name="time"><see cref="Srfr.Node">Node's</see> local time [CalculationTimeUnits]</param>
	''' <returns>The data row if found; otherwise, it returns Nothing</returns>
	''' <remarks>If a dataset has not yet been created, this function returns the
	''' single set of infiltration properties as a data row added to the dataset.</remarks>
	Public Function InfiltrationRowAtDistTime(ByVal dist As Double, ByVal time As Double) As DataRow
		Dim row As DataRow = Nothing

		' With no data set, a one-off table is built from the current properties, and the time
		' argument is ignored.
		If (mInfiltrationDataSet Is Nothing) Then
			Dim dataSet As VaryByLoc = CreateInfiltrationVariations(VaryByLoc.LocTypes.ByDist)
			row = dataSet.RowAtLoc(dist)
		Else
			row = mInfiltrationDataSet.RowAtLocTime(dist, time)
		End If

		Return row
	End Function

	''' <summary>Gets a collection of column names and types that are present in the dataset</summary>
	''' <returns>An ArrayList containing pairs: DataColumn name and type</returns>
	Public Function InfiltrationColumnNamesTypes() As ArrayList
		Dim dSet As VaryByLoc = Nothing

		If (mInfiltrationDataSet IsNot Nothing) Then
			If (0 < mInfiltrationDataSet.Tables.Count) Then
				' Unlike InfiltrationDists, this cast is unchecked, so a first table of another
				' type throws InvalidCastException.
				dSet = CType(mInfiltrationDataSet.Tables(0), VaryByLoc)
			End If
		End If

		If (dSet Is Nothing) Then
			dSet = CreateInfiltrationVariations(VaryByLoc.LocTypes.ByDist)
		End If

		Dim columns As New ArrayList

		Dim Col As DataColumn
		' Names and types are flattened into alternating entries: even indices hold column names
		' and odd indices hold System.Type objects.
		For Each Col In dSet.Columns
			columns.Add(Col.ColumnName)
			columns.Add(Col.DataType)
		Next

		Return columns
	End Function

	''' <summary>Evaluates the accumulated infiltrated depth when in dataset mode</summary>
	''' <param name="node"><see cref="Srfr.Node">Node</see> object</param>
	''' <remarks>In order to use the literature expression for the infiltration
	''' function, an infiltration dataset must be first created and set in this
	''' class.</remarks>
	Public Function InfiltrationDepth(ByVal node As Node, ByVal time As Double) As Double
		' The class-level depth is always computed first and is kept unless a table exists for the
		' given time.
		Dim Z As Double = InfiltrationDepth(node)

		If (mInfiltrationDataSet IsNot Nothing) Then
			Dim Dset As VaryByLoc = mInfiltrationDataSet.VaryByLocAtTime(time)
			If (Dset IsNot Nothing) Then

				Dim Urow, Drow As DataRow
				Urow = Nothing : Drow = Nothing
				' BoundingRows fills Urow and Drow through ByRef with the rows on either side of
				' node.X, and the derived class interpolates between them.
				Dset.BoundingRows(node.X, Urow, Drow)
				Z = InfiltrationDepth(node, Urow, Drow)

			End If
		End If

		Return Z
	End Function

	''' <summary>Evaluates the infiltration rate at the node when in dataset mode</summary>
	''' <param name="node"><see cref="Srfr.Node">Node</see> object</param>
	Public Function InfiltrationRate(ByVal node As Node, ByVal time As Double) As Double
		' The class-level rate is the fallback, exactly as in the depth overload.
		Dim r As Double = InfiltrationRate(node)

		If (mInfiltrationDataSet IsNot Nothing) Then
			Dim Dset As VaryByLoc = mInfiltrationDataSet.VaryByLocAtTime(time)
			If (Dset IsNot Nothing) Then
				Dim Urow, Drow As DataRow
				Urow = Nothing : Drow = Nothing
				Dset.BoundingRows(node.X, Urow, Drow)
				r = InfiltrationRate(node, Urow, Drow)
			End If
		End If

		Return r

	End Function

#End Region

#End Region

#Region " Protected Functions "

	''' <summary>Calculates the active infiltrating depth for the current simulation</summary>
	''' <returns>Floating point value</returns>
	''' <remarks><para>The value returned by this function depends on the infiltration 
	''' properties.</para></remarks>
	Protected Friend Function LimitingDepth() As Double
		Dim Dlimit As Double = 0.0

		' Returns 0.0 whenever the limit is disabled, whatever value mDlimit holds.
		If mDlimitIsEnabled Then Dlimit = mDlimit

		Return Dlimit
	End Function

#End Region

#Region " Virtual Functions "

	''' <summary>Returns a string containing the tooltip text that is used to report the
	''' changing properties along the distance of the irrigation domain.</summary>
	''' <param name="dist"><see cref="Node">Node</see>'s distance [L]</param>
	''' <returns>String buffer containing the message or Nothing if at this distance
	''' the infiltration properties are not changing</returns>
	Public Overridable Function Tooltip(ByVal dist As Double) As String
		Dim buf As String = String.Empty
		Dim dists As ReadOnlyCollection(Of Double) = InfiltrationDists()
		' Contains uses exact Double equality, so only a distance equal to a table breakpoint
		' matches. With no data set the list is {0.0}, so distance 0 always reports a change. An
		' empty string, not Nothing, means no change.
		If dists.Contains(dist) Then
			buf = "Infiltration properties changing"
		End If
		Return buf
	End Function

	Public Overridable Function ValidateProperties() As Boolean

		' Dlimit is checked even when DlimitIsEnabled is False.
		If (Not SrfrAPI.ValidateDlimit(Dlimit)) Then
			Return False
		End If

		Return True

	End Function

	Protected Shared Function ValidateInfiltrationVariations(ByVal dataSet As VaryByLocTime) As Boolean
		If VaryByLocTime.Validate(dataSet) Then
			Dim tbl As VaryByLoc
			' Each table is cast to VaryByLoc, so a table of any other type throws
			' InvalidCastException here.
			For Each tbl In dataSet.Tables

				'' test dist.. to make sure all dist are increasing monotonically..
				If (tbl.Columns.Contains("Dist (m)")) Then
					' Starting just below zero lets a first distance of 0 pass the strict test.
					' Distances must rise strictly, so 0, 50, 50 fails on the third row.
					Dim lastdist As Double = -Double.Epsilon
					Dim row As DataRow
					For Each row In tbl.Rows
						' CDbl on a DBNull cell throws InvalidCastException, so every row needs a
						' distance.
						Dim dist As Double = CDbl(row("Dist (m)"))
						If (Not SrfrAPI.ValidateL(dist)) Then
							SrfrAPI.SrfrErrorMsg = "Infiltration variations 'Dist (m)' - " & SrfrAPI.SrfrErrorMsg
							SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
							Return False
						End If
						If (lastdist < dist) Then
							lastdist = dist
						Else
							SrfrAPI.SrfrErrorMsg = "Infiltration variations 'Dist (m)' do not increase monotonically"
							SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidParameter
							Return False
						End If
					Next
				Else
					SrfrAPI.SrfrErrorMsg = "Infiltration variations does not contain 'Dist (m)' column"
					SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
					Return False
				End If

				'' test Dlimit
				If (tbl.Columns.Contains("Limit (mm)")) Then
					Dim row As DataRow
					For Each row In tbl.Rows
						Dim dlimit As Double = CDbl(row("Limit (mm)"))
						If (Not SrfrAPI.ValidateDlimit(dlimit)) Then
							SrfrAPI.SrfrErrorMsg = "Infiltration variations 'Limit (mm)' - " & SrfrAPI.SrfrErrorMsg
							Return False
						End If
					Next
				End If

			Next
		Else
			' VaryByLocTime.Validate has already set the message and code, and this only adds a
			' prefix.
			SrfrAPI.SrfrErrorMsg = "Infiltration variations - " & SrfrAPI.SrfrErrorMsg
			Return False
		End If
		Return True
	End Function


#End Region

#Region " Public Data "

	''' <summary>Standard soil properties for each soil textural class</summary>
	Public Shared SoilPropertiesTable() As SoilProperties = New SoilProperties() { _
		New SoilProperties("Sand", 0.417, 0.044, 0.10073, 5.833333333333333E-05), _
		New SoilProperties("Loamy Sand", 0.402, 0.077, 0.1252, 1.6972222222222224E-05), _
		New SoilProperties("Sandy Loam", 0.412, 0.138, 0.22553, 7.194444444444444E-06), _
		New SoilProperties("Loam", 0.436, 0.175, 0.1822, 3.666666666666667E-06), _
		New SoilProperties("Silt Loam", 0.486, 0.211, 0.34134, 1.888888888888889E-06), _
		New SoilProperties("Sandy Clay Loam", 0.33, 0.191, 0.44997, 1.1944444444444443E-06), _
		New SoilProperties("Clay Loam", 0.389, 0.25, 0.43089, 6.388888888888889E-07), _
		New SoilProperties("Silty Clay Loam", 0.431, 0.277, 0.56054, 4.1666666666666667E-07), _
		New SoilProperties("Sandy Clay", 0.321, 0.272, 0.49524, 3.333333333333333E-07), _
		New SoilProperties("Silty Clay", 0.423, 0.312, 0.6011099999999999, 2.5E-07), _
		New SoilProperties("Clay", 0.385, 0.322, 0.65342, 1.6666666666666665E-07)}

	''' <summary>Tool for infiltration computations for soil type</summary>
	''' <remarks>Class that defines the properties of soil texture</remarks>
	Public Class SoilProperties

		''' <summary>
		''' These names must stay equal to the sSand through sClay constants, because both lists
		''' describe the same textures.
		''' </summary>
		Public SoilTexture As String				  ''Soil name
		Public EffectivePorosity As Double		  ''Effective porosity
		Public InitialWaterContent As Double		  ''Initial water content
		Public WettingFrontPressureHead As Double	  ''Pressure at the wetting front
		Public HydraulicConductivity As Double	  ''Hydraulic conductivity [m s^-1]

		Public Sub New(ByVal SoilTexture As String, ByVal EffectivePorosity As Double, ByVal InitialWaterContent As Double, ByVal WettingFrontPressureHead As Double, ByVal HydraulicConductivity As Double)
			Me.SoilTexture = SoilTexture
			Me.EffectivePorosity = EffectivePorosity
			Me.InitialWaterContent = InitialWaterContent
			Me.WettingFrontPressureHead = WettingFrontPressureHead
			Me.HydraulicConductivity = HydraulicConductivity
		End Sub

	End Class

	''' <summary>Soil textural classes</summary>
	Public Enum SoilTextures
		''' <summary>
		''' LowLimit and HighLimit bracket the real values, so a valid value lies strictly between
		''' them.
		''' </summary>
		LowLimit = -1
		Sand = 0
		LoamySand = 1
		SandyLoam = 2
		Loam = 3
		SiltLoam = 4
		SandyClayLoam = 5
		ClayLoam = 6
		SiltyClayLoam = 7
		SandyClay = 8
		SiltyClay = 9
		Clay = 10
		HighLimit = 11
	End Enum

	''' <summary>Readvance infiltration methods</summary>
	''' <remarks>Two methods are available to calculate the infiltration depth after the 
	''' first irrigation event. The method of Blair and Smerdon, and the method of 
	''' Izuno and Podmore.</remarks>
	Public Enum ReadvanceInfiltrationMethods
		''' <summary>
		''' The sentinels bracket the two methods, so a valid value is 0 or 1.
		''' </summary>
		LowLimit = -1
		''' <summary>This method was developed by A.W. Blair and E.T. Smerdon in the paper 
		''' "Single-point Infiltration for readvance irrigation" published in 
		''' <i>Southern Conservations Funds Workshop</i> (1989).</summary>
		BlairSmerdon = 0
		''' <summary>This method was proposed by T. Izuno and C.L. Podmore in their paper: 
		''' <i>Seasonal correction factor for furrow infiltration, Technical Approach</i>, 
		''' 10(1):1-11 (1967)</summary>
		IzunoPodmore = 1
		HighLimit = 2
	End Enum

	''' <summary>Wetted perimeter methods</summary>
	Public Enum WettedPerimeterMethods
		''' <summary>
		''' Members after LowLimit are numbered implicitly, giving BorderWidth = 0 through
		''' RepresentativeUpstream = 4 and HighLimit = 5. Inserting a member shifts every later
		''' value.
		''' </summary>
		LowLimit = -1
		BorderWidth
		FurrowSpacing
		Local
		NRCS
		RepresentativeUpstream
		HighLimit
	End Enum

#End Region

End Class
