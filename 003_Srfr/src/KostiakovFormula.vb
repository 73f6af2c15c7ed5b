Option Strict Off
Option Explicit On
Option Infer Off
''' <summary>The Kostiakov Formula represents infiltration in mathematical terms 
''' using empirical coefficients.</summary>
''' <remarks><para>Infiltration is calculated using an empirical expression 
''' represented by a curve:</para>
''' <para align="center">Z = k&tau;<sup>a</sup></para>
''' <para align="center">dZ/d&tau; = a.k&tau;<sup>a-1</sup></para>
''' <para>This equation requires that values for coefficients <b><i>k</i></b> and 
''' <b><i>a</i></b>be obtained from a curve fitted to observed point data. These 
''' coefficients represent soil properties that can be determined only by observing 
''' the changing width of the wetting pattern with time at several stations along the 
''' field irrigation run.</para>
''' <para>Usually, a straight-line is fitted to a log-log plot of the observed 
''' intake opportunity time, <i>&tau;</i>, versus accumulated V/W or Z for the 
''' furrow. The intersection of the straight line with the log &tau;-axis is 
''' equal to log <i>k</i>, and the slope is equal to the coefficient <i>a</i>. For 
''' wide-wetting pattern soils, the observed point data will usually represent 
''' cumulative infiltration over time, V/W = Z, as described above. On narrower 
''' wetting pattern soils, the intake rate over time, dV/dT = dZ/d&tau;, is more 
''' likely to be the observed parameter. Then observed data points represent the 
''' instantaneous rate of infiltration, or advance rate, over the opportunity time 
''' corresponding to the furrow's current length of run. In this case, the 
''' straight-line fit of the log-log plot of velocity will yield the value of the 
''' product <i>ak</i> as its intersection with the log <i>&tau;</i>-axis. Equation 
''' above can then be used to determine the value of the Kostiakov equation 
''' coefficient, <i>k</i>, for any given <i>a</i>.</para>
''' <para>The <a href="Equations/KostiakovDepth.aspx">Kostiakov Formula</a> and the <a href="Equations/KostiakovRate.aspx">Rate</a> 
''' equations are the ones utilized in the SRFR Tuning model. In the SRFR Tuning 
''' model, either Z (depth) or dZ/d&tau; (rate) data is available from field 
''' intake opportunity time studies. If the Z data are used, then the slope of 
''' the straight lines of Equation above is simply the Kostiakov coefficient 
''' <i>a</i>, and <i>k</i> is determined from the intersection of the log-log &tau; 
''' axis. On the other hand, if the dZ/d&tau; data are used, then the slope of the 
''' straight line is 1 - <i>a</i>. The <i>ak</i> product can be determined from the 
''' intersection with the log &tau; axis.</para>
''' <para>For a description on infiltration see also <b><u>Theoretical discussion</u>
''' Infiltration</b> chapter of the SRFR Reference Guide.</para></remarks>
Public Class KostiakovFormula : Inherits ModifiedKostiakov

	''' <summary>Used as the type when adding a new Infiltration to an existing <see cref="Srfr.IReach">Reach class.</see>.</summary>
	Public Const sKostiakovFormula As String = "KostiakovFormula"

	''' <summary>Adds an infiltration variations table to the dataset</summary>
	''' <param name="type"><see cref="Srfr.VaryByLoc.LocTypes">VaryByLoc locations type</see></param>
	''' <returns><see cref="Srfr.VaryByLoc">VaryByLoc</see> data table with infiltration variations table</returns>
	Public Overrides Function AddInfiltrationTable(ByVal type As VaryByLoc.LocTypes, ByRef time As Double) As VaryByLoc
		' The base call clamps a negative time and names the table. The column names added after
		' it must match exactly the names read by Interpolate and by
		' ValidateInfiltrationVariations.
		Dim tbl As VaryByLoc = MyBase.AddInfiltrationTable(type, time)
		Dim Col As DataColumn = Nothing
		' The interpolation method stored in each column is the value at the moment the column is
		' created, so changing DistInterpolationMethod later leaves existing columns unchanged.
		Col = Nothing : Col = tbl.Columns.Add("k (m/s^a)", GetType(Double)) : Col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
		Col = Nothing : Col = tbl.Columns.Add("a", GetType(Double)) : Col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
		Col = Nothing : Col = tbl.Columns.Add("Limit (mm)", GetType(Double)) : Col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
		Return tbl
	End Function

	''' <summary>Copies the current infiltration variations into a data set</summary>
	''' <returns><see cref="Srfr.VaryByLoc">VaryByLoc</see> dataset containing
	''' the infiltration properties.</returns>
	Public Overrides Function CreateInfiltrationVariations(ByVal type As VaryByLoc.LocTypes) As VaryByLoc
		Dim tbl As VaryByLoc = MyBase.CreateInfiltrationVariations(type)
		Dim Col As DataColumn = Nothing
		Col = Nothing : Col = tbl.Columns.Add("k (m/s^a)", GetType(Double)) : Col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
		Col = Nothing : Col = tbl.Columns.Add("a", GetType(Double)) : Col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
		Col = Nothing : Col = tbl.Columns.Add("Limit (mm)", GetType(Double)) : Col.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)
		Dim row As DataRow = tbl.NewRow
		' Column 0 is the location column from the base table. A single row at location 0 means
		' the same values apply along the whole field.
		row(0) = 0.0 : row("k (m/s^a)") = k : row("a") = a : row("Limit (mm)") = Dlimit
		tbl.Rows.Add(row)
		Return tbl
	End Function

	''' <summary>Calculates the current infiltration properties</summary>
	''' <param name="node"><see cref="Srfr.Node">Node</see> object</param>
	''' <param name="C">Infiltrated depth required to bring the plant root 
	''' zone up to field capacity [mm]</param>
	''' <param name="Z">Accumulated infiltrated depth [mm]</param>
	''' <param name="dZdT">Infiltrated rate</param>
	''' <param name="Dlimit">Stable wetting front [mm]</param>
	''' <remarks>The current set of infiltration properties is returned by setting the 
	''' parameters of this function.</remarks>
	Public Overrides Sub InfiltrationProperties(ByVal node As Node, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
		' Kostiakov has no Zo or C term, so both are passed as zero, and C is also returned to the
		' caller as zero.
		Dim Zo As Double = 0.0
		C = 0.0
		' The class-level limit follows DlimitIsEnabled. The row overload below reads 'Limit (mm)'
		' from the table regardless of that flag.
		Dlimit = LimitingDepth()
        ' Both branches fill Z and dZdT. The optimized path does so in a single call.
        If (SrfrAPI.Optimized) Then
            SrfrAPI.InfiltrationPropertiesMK(node.Tau, mK, mA, Zo, C, Z, dZdT)
        Else
            Z = SrfrAPI.InfiltrationDepthMK(node.Tau, mK, mA, Zo, C)
            dZdT = SrfrAPI.InfiltrationRateMK(node.Tau, mK, mA, Zo)
        End If
    End Sub

	Protected Friend Overrides Sub InfiltrationProperties(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow, ByRef C As Double, ByRef Z As Double, ByRef dZdT As Double, ByRef Dlimit As Double)
		Try

			Dim dist As Double = node.X
			' Every coefficient is interpolated at node.X between the upstream and downstream
			' rows, using the class-level method rather than the method stored on each column.
			Dim k As Double = VaryByLoc.Interpolate(dist, "k (m/s^a)", mDistInterpolation, uRow, dRow)
			Dim a As Double = VaryByLoc.Interpolate(dist, "a", mDistInterpolation, uRow, dRow)
			Dim Zo As Double = 0.0
			C = 0.0
            Dlimit = VaryByLoc.Interpolate(dist, "Limit (mm)", mDistInterpolation, uRow, dRow)
            If (SrfrAPI.Optimized) Then
                SrfrAPI.InfiltrationPropertiesMK(node.Tau, k, a, Zo, C, Z, dZdT)
            Else
                Z = SrfrAPI.InfiltrationDepthMK(node.Tau, k, a, Zo, C)
                dZdT = SrfrAPI.InfiltrationRateMK(node.Tau, k, a, Zo)
            End If

		Catch exp As Exception
			' The original exception is kept as InnerException and the method name becomes the
			' message.
			Throw New Exception("KostiakovFormula:InfiltrationProperties()", exp)
		End Try
	End Sub

	''' <summary>Evaluates the accumulated infiltrated depth Z [mm] at point 
	''' <paramref name="node">node.X</paramref> during the infiltration phase 
	''' of irrigation.</summary>
	''' <param name="node">Reference to a <see cref="Node">Node instance</see> in the time-distance 
	''' grid.</param>
	''' <returns>Result is returned as a floating point value</returns>
	Protected Friend Overrides Function InfiltrationDepth(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
		Dim Z As Double = Double.NaN
		Dim dist As Double = node.X

		Try
			Dim k As Double = VaryByLoc.Interpolate(dist, "k (m/s^a)", mDistInterpolation, uRow, dRow)
			Dim a As Double = VaryByLoc.Interpolate(dist, "a", mDistInterpolation, uRow, dRow)
			Z = SrfrAPI.InfiltrationDepthMK(node.Tau, k, a, 0.0, 0.0)
		Catch exp As Exception
			Throw New Exception("KostiakovFormula:InfiltrationDepth()", exp)
		End Try

		Return Z
	End Function

	''' <summary>Calculates the <u>infiltration rate</u> at a given location on the 
	''' invert profile.</summary>
	''' <param name="node">Reference to a <see cref="Node">Node instance</see> in the
	''' time-distance grid.</param>
	''' <returns>Result is returned as a floating point value</returns>
	Protected Friend Overrides Function InfiltrationRate(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
		Dim rate As Double = Double.NaN
		Dim dist As Double = node.X

		Try
			Dim k As Double = VaryByLoc.Interpolate(dist, "k (m/s^a)", mDistInterpolation, uRow, dRow)
			Dim a As Double = VaryByLoc.Interpolate(dist, "a", mDistInterpolation, uRow, dRow)
			rate = SrfrAPI.InfiltrationRateMK(node.Tau, k, a, 0.0)
		Catch exp As Exception
			Throw New Exception("KostiakovFormula:InfiltrationRate()", exp)
		End Try

		Return rate
	End Function

	''' <summary>Evaluates the infiltration time as the arrival time plus the intake 
	''' opportunity time.</summary>
	''' <param name="node">Reference to a <see cref="Node">Node instance</see> in the
	''' time-distance grid.</param>
	''' <returns>Result is returned as a floating point value expressed in (Seconds)</returns>
	Public Overrides Function InfiltrationTime(ByVal node As Node) As Double
		' This is the inverse of the depth calculation: it gives the time needed to reach node.Z
		' using the class-level coefficients, so node.X plays no part.
		Dim time As Double = SrfrAPI.InfiltrationTimeMK(node.Z, mK, mA, 0.0, 0.0)
		Return time
	End Function

	Protected Friend Overrides Function InfiltrationTime(ByVal node As Node, ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
		Dim time As Double = Double.NaN
		Dim dist As Double = node.X
		Try
			Dim k As Double = VaryByLoc.Interpolate(dist, "k (m/s^a)", mDistInterpolation, uRow, dRow)
			Dim a As Double = VaryByLoc.Interpolate(dist, "a", mDistInterpolation, uRow, dRow)
			time = SrfrAPI.InfiltrationTimeMK(node.Z, k, a, 0.0, 0.0)
		Catch exp As Exception
			Throw New Exception("KostiakovFormula:InfiltrationTime()", exp)
		End Try
		Return time
	End Function


	Public Overrides Function ValidateProperties() As Boolean

		If (Not MyBase.ValidateProperties()) Then
			Return False
		End If

		' Variations are checked only after a table has been added. Otherwise the base Dlimit
		' check is the only test.
		If (InfiltrationDataSet IsNot Nothing) Then
			If (Not ValidateInfiltrationVariations(InfiltrationDataSet)) Then
				Return False
			End If
		End If

		Return True

	End Function

	''' <summary>
	''' Shadows hides the Shared base method by name. Calls made inside this class reach this
	''' version, and it runs the base distance and limit checks first.
	''' </summary>
	Protected Shared Shadows Function ValidateInfiltrationVariations(ByVal dataSet As VaryByLocTime) As Boolean
		If Infiltration.ValidateInfiltrationVariations(dataSet) Then
			Dim tbl As VaryByLoc
			For Each tbl In dataSet.Tables
				''test k
				If (tbl.Columns.Contains("k (m/s^a)")) Then
					' Both coefficient columns are required in every table. 'Limit (mm)' is only
					' checked, by the base, when it is present.
					If (tbl.Columns.Contains("a")) Then
						Dim row As DataRow
						For Each row In tbl.Rows
							' A DBNull cell makes CDbl throw rather than fail validation, so every
							' row needs both values.
							Dim k As Double = CDbl(row("k (m/s^a)"))
							If (Not SrfrAPI.ValidateK(k)) Then
								SrfrAPI.SrfrErrorMsg = "Kostiakov Formula variations: " & SrfrAPI.SrfrErrorMsg
								Return False
							End If
							Dim a As Double = CDbl(row("a"))
							If (Not SrfrAPI.ValidateA(a)) Then
								SrfrAPI.SrfrErrorMsg = "Kostiakov Formula variations: " & SrfrAPI.SrfrErrorMsg
								Return False
							End If
						Next
					Else
						SrfrAPI.SrfrErrorMsg = "Kostiakov Formula variations does not contain 'a' column"
						SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
						Return False
					End If
				Else
					SrfrAPI.SrfrErrorMsg = "Kostiakov Formula variations does not contain 'k (m/s^a)' column"
					SrfrAPI.SrfrErrorCode = SrfrAPI.SrfrErrorCodes.InvalidVaryByLocTime
					Return False
				End If
			Next
		Else
			SrfrAPI.SrfrErrorMsg = "Kostiakov Formula: " & SrfrAPI.SrfrErrorMsg
			Return False
		End If
		Return True
	End Function

End Class
