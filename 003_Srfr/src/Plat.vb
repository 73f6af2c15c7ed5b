''' <summary>
''' Plat combines a cross section, a roughness and an infiltration object into one surface and
''' answers geometry, roughness and infiltration queries, mostly by passing them straight to one of
''' the three. CoalesceDisturbances collects every distance and time at which any of the three
''' varies into sorted, de-duplicated lists. It then builds one table per time, with one row per
''' distance that merges the columns of all three sources, and registers each table through the
''' inherited AddVaryByLoc. CD, dCDdY, CNV and dCNVdY read those tables: they find the bounding rows
''' for a distance in the table in effect at a time and cache them under a shared dist/time key.
''' Until CoalesceDisturbances has run there are no tables, so these four fall back to the roughness
''' object's own dist/time lookups.
''' </summary>
Friend Class Plat
    Inherits VaryByLocTime

#Region " Functions "

#Region " Plat "

    ''' <summary>
    ''' The three component objects are set once by the constructor; every property and most
    ''' functions below read them on each call rather than copying their values.
    ''' </summary>
    Friend mCrossSection As CrossSection
    Friend mRoughness As Roughness
    Friend mInfiltration As Infiltration

    ''' <summary>
    ''' mUErow and mDErow are filled by VaryByLoc.BoundingRows inside CD, dCDdY, CNV and dCNVdY, and
    ''' those functions reuse them only when the requested dist and time equal mCacheDist and
    ''' mCacheTime.
    ''' </summary>
    Private mUErow As DataRow
    Private mULrow As DataRow
    Private mDErow As DataRow
    Private mDLrow As DataRow
    ''' <summary>
    ''' Starting the key at NaN makes the first cache test fail for any input, because NaN compares
    ''' unequal to every Double, itself included, so the first lookup always searches the tables.
    ''' </summary>
    Private mCacheDist As Double = Double.NaN
    Private mCacheTime As Double = Double.NaN

    ''' <summary>
    ''' The geometry read-outs from here down to FurrowSpacing return the cross section's current
    ''' value, so a change made to mCrossSection shows up here at once.
    ''' </summary>
    Public ReadOnly Property Length() As Double
        Get
            Return mCrossSection.Length
        End Get
    End Property

    Public ReadOnly Property Width() As Double
        Get
            Return mCrossSection.Width
        End Get
    End Property

    Public ReadOnly Property Area() As Double
        Get
            Return mCrossSection.Area
        End Get
    End Property

    Public ReadOnly Property BorderWidth() As Double
        Get
            Return mCrossSection.BorderWidth
        End Get
    End Property

    Public ReadOnly Property FurrowsPerSet() As Double
        Get
            Return mCrossSection.FurrowsPerSet
        End Get
    End Property

    Public ReadOnly Property FurrowSpacing() As Double
        Get
            Return mCrossSection.FurrowSpacing
        End Get
    End Property

    Public ReadOnly Property UpstreamBoundary() As CrossSection.UpstreamConditions
        Get
            Return mCrossSection.UpstreamBoundary
        End Get
    End Property

    Public ReadOnly Property DownstreamBoundary() As CrossSection.DownstreamConditions
        Get
            Return mCrossSection.DownstreamBoundary
        End Get
    End Property

    ''' <summary>
    ''' These three come from the infiltration object, not the cross section.
    ''' </summary>
    Public ReadOnly Property WettedPerimeterMethod() As Infiltration.WettedPerimeterMethods
        Get
            Return mInfiltration.WettedPerimeterMethod
        End Get
    End Property

    Public ReadOnly Property DlimitIsEnabled() As Boolean
        Get
            Return mInfiltration.DlimitIsEnabled
        End Get
    End Property

    Public ReadOnly Property Dlimit() As Double
        Get
            Return mInfiltration.Dlimit
        End Get
    End Property

    ''' <summary>
    ''' dist and time do not affect the result; the value depends only on the runtime type of
    ''' mInfiltration.
    ''' </summary>
    Public Function KostiakovA(ByVal dist As Double, ByVal time As Double) As Double

        ' 0.5 is what callers get for any infiltration type other than the two checked below.
        Const AMOD As Double = 0.5
        Dim A As Double = AMOD
        ' Comparing the exact type and then IsSubclassOf accepts ModifiedKostiakov and anything
        ' derived from it, so a derived infiltration class still yields its own a.
        If mInfiltration.GetType() Is GetType(ModifiedKostiakov) Or _
           mInfiltration.GetType().IsSubclassOf(GetType(ModifiedKostiakov)) Then

            Dim MK As ModifiedKostiakov = CType(mInfiltration, ModifiedKostiakov)
            A = MK.a

        ElseIf mInfiltration.GetType() Is GetType(BranchFunction) Or _
               mInfiltration.GetType().IsSubclassOf(GetType(BranchFunction)) Then

            Dim BF As BranchFunction = CType(mInfiltration, BranchFunction)
            A = BF.a

        End If

        Return A

    End Function

    ' Disturbance Locations.
    Private mDists As List(Of Double)
    ''' <summary>
    ''' mDists is kept sorted ascending and always begins with 0 and Length once seeded; mTimes is
    ''' kept sorted with no implicit time 0. Both are Nothing until the first non-Nothing collection
    ''' arrives and again after ClearPlat.
    ''' </summary>
    Private mTimes As List(Of Double)

    ''' <summary>
    ''' Dists and Times wrap the live lists. They throw NullReferenceException while the list is
    ''' Nothing, that is, before CoalesceDisturbances or after ClearPlat.
    ''' </summary>
    Public ReadOnly Property Dists() As ObjectModel.ReadOnlyCollection(Of Double)
        Get
            Return mDists.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property Times() As ObjectModel.ReadOnlyCollection(Of Double)
        Get
            Return mTimes.AsReadOnly()
        End Get
    End Property

    ''' <summary>
    ''' Only stores the references. Dists, Times and the per-time tables stay empty until
    ''' CoalesceDisturbances is called.
    ''' </summary>
    Public Sub New(ByVal crossSection As CrossSection, _
                   ByVal roughness As Roughness, _
                   ByVal infiltration As Infiltration)

        mCrossSection = crossSection
        mRoughness = roughness
        mInfiltration = infiltration

    End Sub

    ''' <summary>
    ''' distProximity and timeProximity set how close two candidate points may be before the later
    ''' one is dropped. Calling this again rebuilds everything from the current state of the three
    ''' sources.
    ''' </summary>
    Public Sub CoalesceDisturbances(ByVal distProximity As Double, ByVal timeProximity As Double)

        ' Clearing first keeps points and tables from an earlier call from mixing with the new
        ' ones.
        ClearPlat()
        ' Sources are merged in the order elevation, cross section, roughness, infiltration. A
        ' candidate near an already kept point is dropped, so when two sources disagree slightly
        ' the earlier source's distance is the one kept.
        AddDists(mCrossSection.ElevationDists(), distProximity)
        AddDists(mCrossSection.CrossSectionDists(), distProximity)
        AddDists(mRoughness.RoughnessDists(), distProximity)
        AddDists(mInfiltration.InfiltrationDists(), distProximity)
        AddTimes(mCrossSection.ElevationTimes(), timeProximity)
        AddTimes(mCrossSection.CrossSectionTimes(), timeProximity)
        AddTimes(mRoughness.RoughnessTimes(), timeProximity)
        AddTimes(mInfiltration.InfiltrationTimes(), timeProximity)

        ' The template is cloned once per time below. It is never given a "Dist (m)" column here,
        ' yet every row writes that column, so the ByDist table evidently provides it, which is
        ' why each column loop skips that name.
        Dim template As New VaryByLoc(VaryByLoc.LocTypes.ByDist)

        ' Each ColumnNamesTypes list alternates name and Type. The i += 1 inside the loop moves to
        ' the Type and Next moves past it, so each pass consumes one pair. For {"Dist (m)",
        ' Double, "Elev", Double}, the pass at i=0 skips the distance pair and the pass at i=2
        ' adds Elev. A list with an odd count would index past its end.
        Dim elevationColumnsNamesTypes As ArrayList = _
        mCrossSection.ElevationColumnNamesTypes()
        Dim i As Integer
        For i = 0 To (elevationColumnsNamesTypes.Count() - 1)

            Dim columnName As String = _
                CType(elevationColumnsNamesTypes.Item(i), String)
            i += 1
            Dim columnType As Type = _
                CType(elevationColumnsNamesTypes.Item(i), Type)
            If columnName = "Dist (m)" Then Continue For
            template.Columns.Add(columnName, columnType)

        Next i

        ' Columns are appended source by source. A name that appears in two sources would make
        ' Columns.Add throw a DuplicateNameException, so the four sources must use distinct column
        ' names apart from "Dist (m)".
        Dim crossSectionColumnsNamesTypes As ArrayList = _
            mCrossSection.CrossSectionColumnNamesTypes()
        For i = 0 To (crossSectionColumnsNamesTypes.Count() - 1)

            Dim columnName As String = _
                CType(crossSectionColumnsNamesTypes.Item(i), String)
            i += 1
            Dim columnType As Type = _
                CType(crossSectionColumnsNamesTypes.Item(i), Type)
            If columnName = "Dist (m)" Then Continue For
            template.Columns.Add(columnName, columnType)

        Next i

        Dim roughnessColumnsNamesTypes As ArrayList = _
            mRoughness.RoughnessColumnNamesTypes()
        For i = 0 To (roughnessColumnsNamesTypes.Count() - 1)

            Dim columnName As String = _
                CType(roughnessColumnsNamesTypes.Item(i), String)
            i += 1
            Dim columnType As Type = _
                CType(roughnessColumnsNamesTypes.Item(i), Type)
            If columnName = "Dist (m)" Then Continue For
            template.Columns.Add(columnName, columnType)

        Next i

        Dim infiltrationColumnsNamesTypes As ArrayList = _
            mInfiltration.InfiltrationColumnNamesTypes()
        For i = 0 To (infiltrationColumnsNamesTypes.Count() - 1)

            Dim columnName As String = _
                CType(infiltrationColumnsNamesTypes.Item(i), String)
            i += 1
            Dim columnType As Type = _
                CType(infiltrationColumnsNamesTypes.Item(i), Type)
            If columnName = "Dist (m)" Then Continue For
            template.Columns.Add(columnName, columnType)

        Next i

        ' Loops over mTimes, so at least one source must return a non-Nothing time collection, or
        ' the For Each meets Nothing.
        Dim timeTable As VaryByLoc = Nothing
        Dim Vars As VaryByLoc = Nothing
        Dim dr As DataRow = Nothing
        For Each time As Double In mTimes

            ' A fresh clone per time gives every time its own table with the merged columns.
            timeTable = CType(template.Clone(), VaryByLoc)
            ' A time of 600 gives the table name "Time 600 sec".
            timeTable.TableName = "Time " & time.ToString() & " sec"
            For Each dist As Double In mDists

                dr = timeTable.NewRow()
                dr.Item("Dist (m)") = dist

                ' A Nothing row means the elevation source defines nothing at this dist and time.
                ' The row is then taken from its default by-distance variations at dist, so every
                ' merged row gets a value in every column.
                Dim uERow As DataRow = mCrossSection.ElevationRowAtDistTime(dist, time)
                If uERow Is Nothing Then
                    Vars = mCrossSection.DefaultElevationVariations(VaryByLoc.LocTypes.ByDist)
                    uERow = Vars.RowAtLoc(dist)
                End If
                ' Copies each non-distance column by name from the source row into the merged row.
                ' The source row must therefore carry every column listed by
                ' ElevationColumnNamesTypes.
                For i = 0 To (elevationColumnsNamesTypes.Count() - 1)

                    Dim columnName As String = _
                        CType(elevationColumnsNamesTypes.Item(i), String)
                    i += 1
                    Dim columnType As Type = _
                        CType(elevationColumnsNamesTypes.Item(i), Type)
                    If columnName = "Dist (m)" Then Continue For
                    dr.Item(columnName) = uERow.Item(columnName)

                Next i

                ' Same lookup and default fallback as elevation, applied to the cross-section
                ' columns.
                Dim uXSRow As DataRow = mCrossSection.CrossSectionRowAtDistTime(dist, time)
                If uXSRow Is Nothing Then
                    Vars = mCrossSection.DefaultCrossSectionVariations(VaryByLoc.LocTypes.ByDist)
                    uXSRow = Vars.RowAtLoc(dist)
                End If
                For i = 0 To (crossSectionColumnsNamesTypes.Count() - 1)

                    Dim columnName As String = _
                        CType(crossSectionColumnsNamesTypes.Item(i), String)
                    i += 1
                    Dim columnType As Type = _
                        CType(crossSectionColumnsNamesTypes.Item(i), Type)
                    If columnName = "Dist (m)" Then Continue For
                    dr.Item(columnName) = uXSRow.Item(columnName)

                Next i

                ' Same pattern for roughness, falling back to DefaultRoughnessVariations.
                Dim uRwgRow As DataRow = mRoughness.RoughnessRowAtDistTime(dist, time)
                If uRwgRow Is Nothing Then
                    Vars = mRoughness.DefaultRoughnessVariations(VaryByLoc.LocTypes.ByDist)
                    uRwgRow = Vars.RowAtLoc(dist)
                End If
                For i = 0 To (roughnessColumnsNamesTypes.Count() - 1)

                    Dim columnName As String = _
                        CType(roughnessColumnsNamesTypes.Item(i), String)
                    i += 1
                    Dim columnType As Type = _
                        CType(roughnessColumnsNamesTypes.Item(i), Type)
                    If columnName = "Dist (m)" Then Continue For
                    dr.Item(columnName) = uRwgRow.Item(columnName)

                Next i

                ' The infiltration fallback comes from CreateInfiltrationVariations rather than a
                ' Default method, but it is used the same way, through RowAtLoc(dist).
                Dim uInfRow As DataRow = mInfiltration.InfiltrationRowAtDistTime(dist, time)
                If uInfRow Is Nothing Then
                    Vars = mInfiltration.CreateInfiltrationVariations(VaryByLoc.LocTypes.ByDist)
                    uInfRow = Vars.RowAtLoc(dist)
                End If
                For i = 0 To (infiltrationColumnsNamesTypes.Count() - 1)

                    Dim columnName As String = _
                        CType(infiltrationColumnsNamesTypes.Item(i), String)
                    i += 1
                    Dim columnType As Type = _
                        CType(infiltrationColumnsNamesTypes.Item(i), Type)
                    If columnName = "Dist (m)" Then Continue For
                    dr.Item(columnName) = uInfRow.Item(columnName)

                Next i

                ' Rows go in the order of mDists, which is sorted, so each time table is in
                ' ascending distance order.
                timeTable.Rows.Add(dr)

            Next dist
            ' The finished table is registered under its time. That registration is what Tables
            ' and VaryByLocAtTime see in the roughness lookups below.
            AddVaryByLoc(timeTable, time)

        Next time

    End Sub

    ''' <summary>
    ''' Returns True when dist lies strictly inside (d - range, d + range) for some kept distance d.
    ''' With d = 50 and range = 2, dist 51.9 gives True and dist 52 gives False. Because 0 and
    ''' Length are always kept, points near either end of the field count as near once distances
    ''' exist.
    ''' </summary>
    Public Function NearDistDisturbance(ByVal dist As Double, _
                                        ByVal range As Double) As Boolean

        Dim nearDist As Boolean = False
        ' With no coalesced distances the answer is False rather than an error.
        If Not mDists Is Nothing Then

            For Each distTime As Double In mDists

                If distTime - range < dist And _
                   dist < distTime + range Then
                    nearDist = True
                    Exit For
                End If
            Next distTime
        End If

        Return nearDist

    End Function

    ''' <summary>
    ''' Returns the first non-empty tooltip, asking the cross section, then roughness, then
    ''' infiltration. In VB a Nothing string compares equal to String.Empty, so a Nothing from one
    ''' source also moves on to the next.
    ''' </summary>
    Public Function DistTooltip(ByVal dist As Double) As String

        Dim tooltip As String = mCrossSection.Tooltip(dist)
        If tooltip = String.Empty Then
            tooltip = mRoughness.Tooltip(dist)
        End If
        If tooltip = String.Empty Then
            tooltip = mInfiltration.Tooltip(dist)
        End If
        Return tooltip

    End Function

    ''' <summary>
    ''' uRow and dRow are passed through, so the caller chooses which bounding rows the cross
    ''' section uses at dist.
    ''' </summary>
    Public Sub CrossSectionProperties(ByVal dist As Double, _
                                      ByVal uRow As DataRow, _
                                      ByVal dRow As DataRow, _
                                      ByRef S0 As Double, _
                                      ByRef Z0 As Double, _
                                      ByRef Z0SS As Double)

        ' With SrfrAPI.Optimized set, one combined call fills all three outputs. Otherwise three
        ' separate calls are made, and Z0SS is built here as elevation plus depth.
        If SrfrAPI.Optimized Then

            mCrossSection.Properties(dist, uRow, dRow, _
                                     S0, Z0, Z0SS)

        Else

            S0 = mCrossSection.Slope(dist, uRow, dRow)
            Z0 = mCrossSection.Elevation(dist, uRow, dRow)
            Z0SS = Z0 + mCrossSection.Depth(dist, uRow, dRow)

        End If

    End Sub

    Public Function Exponent(ByVal dist As Double, _
                             ByVal time As Double) As Double

        Return mCrossSection.Exponent(dist, time)

    End Function

    ''' <summary>
    ''' The value returned comes from mCrossSection.Slope at dist and time.
    ''' </summary>
    Public Function S0(ByVal dist As Double, _
                       ByVal time As Double) As Double
        Dim dr As DataRow = RowAtLocTime(dist, time)
        Return mCrossSection.Slope(dist, time)

    End Function

    Public Function S0avg(ByVal time As Double) As Double

        Return mCrossSection.AverageSlope(time)

    End Function

    Public Function ContainsZeroOrNegativeSlope() As Boolean

        Return mCrossSection.ContainsZeroOrNegativeSlope()

    End Function

    Public Function GetElevationTable(ByVal type As VaryByLoc.LocTypes, _
                                      ByVal time As Double) As DataTable

        Dim dt As DataTable

        dt = mCrossSection.GetElevationTable(type, time, True)

        Return dt

    End Function

    ''' <summary>
    ''' With no argument, time defaults to 0.0, so callers get the minimum of the time-zero
    ''' elevation data.
    ''' </summary>
    Public Function MinElevation(Optional ByVal time As Double = 0.0) As Double

        Return mCrossSection.MinElevation(time)

    End Function

    Public Function MaxElevation(Optional ByVal time As Double = 0.0) As Double

        Return mCrossSection.MaxElevation(time)

    End Function

    Public Function Z0(ByVal dist As Double, _
                       ByVal time As Double) As Double
        Dim dr As DataRow = RowAtLocTime(dist, time)
        Return mCrossSection.Elevation(dist, time)

    End Function

    ''' <summary>
    ''' Adds bed elevation and depth at the same dist and time. For example, elevation 100.00 and
    ''' depth 0.15 give 100.15.
    ''' </summary>
    Public Function Z0SS(ByVal dist As Double, _
                         ByVal time As Double) As Double
        Dim dr As DataRow = RowAtLocTime(dist, time)
        Dim Zbed As Double = mCrossSection.Elevation(dist, time)
        Dim Depth As Double = mCrossSection.Depth(dist, time)
        Dim Z As Double = Zbed + Depth
        Return Z
    End Function

    ''' <summary>
    ''' This overload lets the roughness object locate its own data. The next overload takes dist
    ''' and explicit rows so the caller's bounding rows are used.
    ''' </summary>
    Public Sub RoughnessProperties(ByVal B As Double, _
                                   ByVal AY As Double, _
                                   ByVal WP As Double, _
                                   ByVal dWPdY As Double, _
                                   ByRef CD As Double, _
                                   ByRef dCDdy As Double, _
                                   ByRef CNV As Double, _
                                   ByRef dCNVdY As Double)

        mRoughness.RoughnessProperties(B, AY, WP, dWPdY, _
                                       CD, dCDdy, CNV, dCNVdY)

    End Sub

    Public Sub RoughnessProperties(ByVal B As Double, _
                                   ByVal AY As Double, _
                                   ByVal WP As Double, _
                                   ByVal dWPdY As Double, _
                                   ByVal dist As Double, _
                                   ByVal uRow As DataRow, _
                                   ByVal dRow As DataRow, _
                                   ByRef CD As Double, _
                                   ByRef dCDdy As Double, _
                                   ByRef CNV As Double, _
                                   ByRef dCNVdY As Double)

        mRoughness.RoughnessProperties(B, AY, WP, dWPdY, _
                                       dist, uRow, dRow, _
                                       CD, dCDdy, CNV, dCNVdY)

    End Sub

    ''' <summary>
    ''' Tries sources in this order. First, if dist and time equal the cached key, it reuses the
    ''' cached rows with no search. If no tables exist, it uses the roughness dist/time overload.
    ''' Otherwise it takes bounding rows from the table in effect at time and caches them. When
    ''' there is no such table, or anything throws, it uses the dist/time overload.
    ''' </summary>
    Public Function CD(ByVal AY As Double, _
                       ByVal WP As Double, _
                       ByVal dist As Double, _
                       ByVal time As Double) As Double

        Try

            ' This is exact Double equality, so only repeated calls at the very same point hit the
            ' cache, as when CD and its derivative are asked for at one node. Any difference in
            ' dist forces a new search.
            If dist = mCacheDist And _
               time = mCacheTime Then

                Return mRoughness.DragCoefficient(AY, WP, dist, _
                                                  mUErow, mDErow)

            End If

            ' Tables.Count cannot be negative, so the ElseIf below covers every nonzero count.
            If 0 = Tables.Count Then

                Return mRoughness.DragCoefficient(AY, WP, dist, time)

            ElseIf 1 <= Tables.Count Then

                ' Bounding rows come from the table in effect at this time.
                Dim V00 As VaryByLoc = VaryByLocAtTime(time)
                If Not V00 Is Nothing Then

                    ' BoundingRows is handed the two shared row fields to fill for dist.
                    V00.BoundingRows(dist, mUErow, mDErow)
                    ' The key is written only after BoundingRows returns, so if it throws, the
                    ' Catch runs and the key still names the previous point.
                    mCacheDist = dist : mCacheTime = time
                    Return mRoughness.DragCoefficient(AY, WP, dist, _
                                                      mUErow, mDErow)

                Else

                    Return mRoughness.DragCoefficient(AY, WP, dist, time)

                End If

            End If

        Catch ex As Exception

            ' Any exception on the table path is absorbed by recomputing with the dist/time
            ' overload. An exception from that call is not caught here.
            Return mRoughness.DragCoefficient(AY, WP, dist, time)

        End Try

    End Function

    ''' <summary>
    ''' Same lookup order as CD: cached rows, then the table at this time, then the roughness's
    ''' own lookup.
    ''' </summary>
    Public Function dCDdY(ByVal B As Double, _
                          ByVal AY As Double, _
                          ByVal WP As Double, _
                          ByVal dWPdY As Double, _
                          ByVal dist As Double, _
                          ByVal time As Double) As Double

        Try

            If dist = mCacheDist And _
               time = mCacheTime Then

                Return mRoughness.DragCoefficientDY(B, AY, WP, dWPdY, dist, _
                                                    mUErow, mDErow)

            End If

            If 0 = Tables.Count Then

                Return mRoughness.DragCoefficientDY(B, AY, WP, dWPdY, dist, time)

            ElseIf 1 <= Tables.Count Then

                Dim V00 As VaryByLoc = VaryByLocAtTime(time)
                If Not V00 Is Nothing Then

                    V00.BoundingRows(dist, mUErow, mDErow)
                    mCacheDist = dist : mCacheTime = time
                    Return mRoughness.DragCoefficientDY(B, AY, WP, dWPdY, dist, _
                                                        mUErow, mDErow)

                Else

                    Return mRoughness.DragCoefficientDY(B, AY, WP, dWPdY, dist, time)

                End If

            End If

        Catch ex As Exception

            Return mRoughness.DragCoefficientDY(B, AY, WP, dWPdY, dist, time)

        End Try

    End Function

    ''' <summary>
    ''' Shares mCacheDist, mCacheTime, mUErow and mDErow with CD, dCDdY and dCNVdY. A call to any of
    ''' the four at a new point replaces the cached rows for all of them.
    ''' </summary>
    Public Function CNV(ByVal AY As Double, _
                        ByVal WP As Double, _
                        ByVal dist As Double, _
                        ByVal time As Double) As Double

        Try

            If dist = mCacheDist And _
               time = mCacheTime Then

                Return mRoughness.Conveyance(AY, WP, dist, _
                                             mUErow, mDErow)

            End If

            If 0 = Tables.Count Then

                Return mRoughness.Conveyance(AY, WP, dist, time)

            ElseIf 1 <= Tables.Count Then

                Dim V00 As VaryByLoc = VaryByLocAtTime(time)
                If Not V00 Is Nothing Then

                    V00.BoundingRows(dist, mUErow, mDErow)
                    mCacheDist = dist : mCacheTime = time
                    Return mRoughness.Conveyance(AY, WP, dist, _
                                                 mUErow, mDErow)

                Else

                    Return mRoughness.Conveyance(AY, WP, dist, time)

                End If

            End If

        Catch ex As Exception

            Return mRoughness.Conveyance(AY, WP, dist, time)

        End Try

    End Function

    ''' <summary>
    ''' Same lookup order and shared cache as CNV, applied to ConveyanceDY.
    ''' </summary>
    Public Function dCNVdY(ByVal B As Double, _
                           ByVal AY As Double, _
                           ByVal WP As Double, _
                           ByVal dWPdY As Double, _
                           ByVal dist As Double, _
                           ByVal time As Double) As Double

        Try

            If dist = mCacheDist And _
               time = mCacheTime Then

                Return mRoughness.ConveyanceDY(B, AY, WP, dWPdY, dist, _
                                               mUErow, mDErow)

            End If

            If 0 = Tables.Count Then

                Return mRoughness.ConveyanceDY(B, AY, WP, dWPdY, dist, time)

            ElseIf 1 <= Tables.Count Then

                Dim V00 As VaryByLoc = VaryByLocAtTime(time)
                If Not V00 Is Nothing Then

                    V00.BoundingRows(dist, mUErow, mDErow)
                    mCacheDist = dist : mCacheTime = time
                    Return mRoughness.ConveyanceDY(B, AY, WP, dWPdY, dist, _
                                               mUErow, mDErow)

                Else

                    Return mRoughness.ConveyanceDY(B, AY, WP, dWPdY, dist, time)

                End If

            End If

        Catch ex As Exception

            Return mRoughness.ConveyanceDY(B, AY, WP, dWPdY, dist, time)

        End Try

    End Function

    ''' <summary>
    ''' This overload leaves row lookup to the infiltration object. The next one passes
    ''' caller-chosen bounding rows.
    ''' </summary>
    Public Sub InfiltrationProperties(ByVal node As Node, _
                                      ByRef C As Double, _
                                      ByRef Z As Double, _
                                      ByRef dZdT As Double, _
                                      ByRef Dlimit As Double)

        mInfiltration.InfiltrationProperties(node, C, Z, dZdT, Dlimit)

    End Sub

    Public Sub InfiltrationProperties(ByVal node As Node, _
                                      ByVal uRow As DataRow, _
                                      ByVal dRow As DataRow, _
                                      ByRef C As Double, _
                                      ByRef Z As Double, _
                                      ByRef dZdT As Double, _
                                      ByRef Dlimit As Double)

        mInfiltration.InfiltrationProperties(node, uRow, dRow, C, Z, dZdT, Dlimit)

    End Sub

    ''' <summary>
    ''' Z and dZdT each make one call on the infiltration object for a single node, reading
    ''' InfiltrationDepth and InfiltrationRate respectively.
    ''' </summary>
    Public Function Z(ByVal node As Node) As Double

        Return mInfiltration.InfiltrationDepth(node)

    End Function

    Public Function dZdT(ByVal node As Node) As Double

        Return mInfiltration.InfiltrationRate(node)

    End Function

    ''' <summary>
    ''' One call fills all eight outputs for depth Y and FS. The next overload adds dist and
    ''' explicit rows so the caller's bounding rows are used.
    ''' </summary>
    Public Sub SurfaceFlowProperties(ByVal Y As Double, _
                                     ByVal FS As Double, _
                                     ByRef B As Double, _
                                     ByRef dBdY As Double, _
                                     ByRef AY As Double, _
                                     ByRef dAYdY As Double, _
                                     ByRef WP As Double, _
                                     ByRef dWPdY As Double, _
                                     ByRef RH As Double, _
                                     ByRef PF As Double)

        mCrossSection.FlowProperties(Y, FS, B, dBdY, AY, dAYdY, _
                                     WP, dWPdY, RH, PF)

    End Sub

    Public Sub SurfaceFlowProperties(ByVal Y As Double, _
                                     ByVal FS As Double, _
                                     ByVal dist As Double, _
                                     ByVal uRow As DataRow, _
                                     ByVal dRow As DataRow, _
                                     ByRef B As Double, _
                                     ByRef dBdY As Double, _
                                     ByRef AY As Double, _
                                     ByRef dAYdY As Double, _
                                     ByRef WP As Double, _
                                     ByRef dWPdY As Double, _
                                     ByRef RH As Double, _
                                     ByRef PF As Double)

        mCrossSection.FlowProperties(Y, FS, dist, uRow, dRow, _
                                     B, dBdY, AY, dAYdY, WP, _
                                     dWPdY, RH, PF)

    End Sub

    ''' <summary>
    ''' Y goes from a flow area to a depth through FlowDepth. B through PF below each go from a
    ''' depth Y to a single quantity at dist and time, each through its own cross-section method.
    ''' </summary>
    Public Function Y(ByVal AY As Double, _
                      ByVal dist As Double, _
                      ByVal time As Double) As Double
        Return mCrossSection.FlowDepth(AY, dist, time)
    End Function

    Public Function MaxDepth() As Double
        Return mCrossSection.MaxDepth
    End Function

    Public Function B(ByVal Y As Double, _
                      ByVal dist As Double, _
                      ByVal time As Double) As Double
        Return mCrossSection.FlowWidth(Y, dist, time)
    End Function

    Public Function dBdY(ByVal Y As Double, _
                         ByVal dist As Double, _
                         ByVal time As Double) As Double
        Return mCrossSection.FlowWidthDY(Y, dist, time)
    End Function

    Public Function AY(ByVal Y As Double, _
                       ByVal dist As Double, _
                       ByVal time As Double) As Double
        Return mCrossSection.FlowArea(Y, dist, time)
    End Function

    Public Function dAYdY(ByVal Y As Double, _
                          ByVal dist As Double, _
                          ByVal time As Double) As Double
        Return mCrossSection.FlowAreaDY(Y, dist, time)
    End Function

    Public Function WP(ByVal Y As Double, _
                       ByVal dist As Double, _
                       ByVal time As Double) As Double
        Return mCrossSection.WettedPerimeter(Y, dist, time)
    End Function

    Public Function dWPdY(ByVal Y As Double, _
                          ByVal dist As Double, _
                          ByVal time As Double) As Double
        Return mCrossSection.WettedPerimeterDY(Y, dist, time)
    End Function

    Public Function RH(ByVal Y As Double, _
                       ByVal dist As Double, _
                       ByVal time As Double) As Double
        Return mCrossSection.HydraulicRadius(Y, dist, time)
    End Function

    Public Function PF(ByVal Y As Double, _
                       ByVal dist As Double, _
                       ByVal time As Double) As Double
        Return mCrossSection.PressureForce(Y, dist, time)
    End Function

    ''' <summary>
    ''' Reads Q, S0, X and T from the node, so the result matches the four-argument overload called
    ''' with dist = node.X and time = node.T.
    ''' </summary>
    Public Function Yn(ByVal node As Node) As Double

        Return SrfrAPI.NormalDepth(node.Q, node.S0, mCrossSection, _
                                   mRoughness, node.X, node.T)

    End Function

    Public Function Yn(ByVal Q As Double, _
                       ByVal S0 As Double, _
                       ByVal dist As Double, _
                       ByVal time As Double) As Double

        Return SrfrAPI.NormalDepth(Q, S0, mCrossSection, _
                                   mRoughness, dist, time)

    End Function

    ''' <summary>
    ''' Passes both component objects to SrfrAPI.FrictionSlope, so the result depends on the current
    ''' cross section and roughness at dist and time.
    ''' </summary>
    Public Function Sf(ByVal Q As Double, _
                       ByVal Y As Double, _
                       ByVal dist As Double, _
                       ByVal time As Double) As Double

        Return SrfrAPI.FrictionSlope(Q, Y, mCrossSection, _
                                     mRoughness, dist, time)

    End Function

    ''' <summary>
    ''' Neither dist nor time is passed here; SrfrAPI.UpstreamParameters works only from Q0 and the
    ''' two component objects to fill the five outputs.
    ''' </summary>
    Public Sub UpstreamParameters(ByVal Q0 As Double, _
                                  ByRef Y0 As Double, _
                                  ByRef AY0 As Double, _
                                  ByRef R0 As Double, _
                                  ByRef WP0 As Double, _
                                  ByRef Sf0 As Double)

        SrfrAPI.UpstreamParameters(Q0, mCrossSection, _
                                   mRoughness, _
                                   Y0, AY0, R0, WP0, Sf0)

    End Sub

#End Region

#Region " VaryByLoc "

    ''' <summary>
    ''' Sets both lists to Nothing, so the next AddDists seeds 0 and Length again and the next
    ''' AddTimes starts an empty list. ClearVaryByLocTime discards the per-time tables.
    ''' </summary>
    Protected Sub ClearPlat()

        ClearTimes()
        ClearDists()
        ClearVaryByLocTime()

    End Sub

    ''' <summary>
    ''' A Nothing collection changes nothing and does not even seed the list.
    ''' </summary>
    Protected Sub AddDists(ByVal dists As ObjectModel.ReadOnlyCollection(Of Double), _
                           ByVal distProximity As Double)

        If Not dists Is Nothing Then

            ' Seeding with 0 and Length before any candidate guarantees both field ends are
            ' present. Any candidate close to either end is then dropped as a near-duplicate.
            If mDists Is Nothing Then
                mDists = New List(Of Double)()
                mDists.Add(0)
                mDists.Add(Length)
            End If

            For Each distNew As Double In dists

                ' A value within 0.01 of Length snaps to Length. Since Length is already kept, it
                ' is then dropped. Other values round up to the next hundredth: 12.341 becomes
                ' Ceiling(1234.1) / 100 = 12.35.
                If Utilities.ThisClose(distNew, Length, 0.01) Then
                    distNew = Length
                Else
                    distNew = Math.Ceiling(distNew * 100) / 100
                End If

                Dim found As Boolean = False
                For Each dist As Double In mDists

                    ' Each candidate is compared with every distance kept so far, including ones
                    ' added earlier in this same batch. The order of the input can therefore
                    ' decide which of two close values survives.
                    If Utilities.ThisClose(distNew, dist, distProximity) Then
                        found = True
                        Exit For
                    End If

                Next dist
                ' Values at or beyond Length are discarded, so every kept distance lies in [0,
                ' Length].
                If Not found AndAlso distNew < Length Then
                    mDists.Add(distNew)
                End If

            Next distNew
            ' New entries are appended out of order. Sorting restores the ascending order that
            ' CoalesceDisturbances uses to add rows.
            mDists.Sort()

        End If

    End Sub

    ''' <summary>
    ''' Clear runs before the reference is dropped, so any read-only view returned earlier by Dists
    ''' becomes empty as well.
    ''' </summary>
    Protected Sub ClearDists()

        If Not mDists Is Nothing Then
            mDists.Clear()
            mDists = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Unlike AddDists, times are not seeded, not rounded and not bounded above. Only the proximity
    ''' test filters them.
    ''' </summary>
    Protected Sub AddTimes(ByVal times As ObjectModel.ReadOnlyCollection(Of Double), _
                           ByVal timeProximity As Double)

        If Not times Is Nothing Then

            If mTimes Is Nothing Then
                ' 0 sec variations start with first time, not time 0.
                ' Therefore it's not necessary to add another 0 sec definition.
                mTimes = New List(Of Double)
            End If

            ' Each candidate is checked against all times kept so far, including ones from this
            ' batch. If ThisClose treats 103 as within timeProximity of 100, then 103 is dropped
            ' once 100 is kept, and the earlier value wins.
            For Each timeNew As Double In times

                Dim found As Boolean = False
                For Each time As Double In mTimes

                    If Utilities.ThisClose(timeNew, time, timeProximity) Then
                        found = True
                        Exit For
                    End If

                Next time
                If Not found Then
                    mTimes.Add(timeNew)
                End If

            Next timeNew
            ' Sorting keeps the per-time tables in CoalesceDisturbances created in ascending time
            ' order.
            mTimes.Sort()

        End If

    End Sub

    ''' <summary>
    ''' As with ClearDists, clearing before dropping the reference also empties any view returned
    ''' earlier by Times.
    ''' </summary>
    Protected Sub ClearTimes()

        If Not mTimes Is Nothing Then
            mTimes.Clear()
            mTimes = Nothing
        End If

    End Sub

#End Region

#End Region

End Class
