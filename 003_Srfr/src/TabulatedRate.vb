Imports System.Data
''' <summary>
''' Infiltration whose depth and rate come from tabulated rate tables. The tables may differ by
''' distance along the field and are interpolated between sample distances.
''' </summary>
Public Class TabulatedRate
    Inherits Infiltration
    Public Const sTabulatedRate As String = "TabulatedRate"
    Public Const sInfiltrationRateTable As String = "Infiltration Rate Table"

    Protected mInfiltrationRateTable As DataTable = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    '' <summary>
    '' Gets and sets the data table containing infiltration rate v time v location
    ''</summary>    
    Public Property InfiltrationRateTable() As DataTable
        Get
            Return mInfiltrationRateTable
        End Get
        Set(ByVal Value As DataTable)
            mInfiltrationRateTable = Value
        End Set
    End Property

    '' <summary>
    '' AddInfiltrationTable adds the provided time and creates a VaryByLoc 
    '' table on the VaryByLocTime InfiltrationDataSet at that time
    '' </summary>
    '' <param name="type">Provide the LocTypes - Node, Edge, etc.</param>
    '' <param name="time">Provide the desired output time in seconds</param>
    '' <remarks>This function assures that there is a unique output time in the data set and
    '' the time will be into the future.
    '' The time value is returned from this function</remarks>
    '' <returns>A VaryByLoc table is returned that specifies a point input at an exact time.</returns>
    '' <seealso cref="AddInfilRow">AddInfilRow</seealso> 
    '' <seealso cref="InfiltrationDataSet">InfiltrationDataSet</seealso>
    Public Overrides Overloads Function AddInfiltrationTable( _
       ByVal [type] As VaryByLoc.LocTypes, _
       ByRef time As Double) As VaryByLoc

        Dim at As VaryByLoc = _
           MyBase.AddInfiltrationTable([type], time)

        Dim dc As DataColumn = Nothing
        dc = at.Columns.Add( _
           sInfiltrationRateTable, GetType(DataTable))
        ' The column records the interpolation mode current at the time the column is created.
        dc.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        Return at
    End Function

    '' <summary>
    '' CreateInfiltrationVariations creates a VaryByLoc table 
    '' on the VaryByLocTime InfiltrationDataSet
    '' </summary>
    '' <param name="type">Provide the LocTypes - Node, Edge, etc.</param>
    '' <remarks>The varyions in time are done on the infiltration rate tables.</remarks>
    '' <returns>A VaryByLoc table configured to handle location variations in the simulation.</returns>
    Public Overrides Overloads Function CreateInfiltrationVariations( _
       ByVal [type] As VaryByLoc.LocTypes) As VaryByLoc

        Dim at As VaryByLoc = _
           MyBase.CreateInfiltrationVariations([type])

        Dim dc As DataColumn = Nothing
        dc = at.Columns.Add( _
           sInfiltrationRateTable, GetType(DataTable))
        dc.ExtendedProperties.Add("DistInterpolation", mDistInterpolation)

        ' Define the rows.  Need a row for Dist = 0
        Dim rw As DataRow = Nothing
        rw = at.NewRow
        ' Column 0 is taken to be the distance. A row at distance 0 means every node has an
        ' upstream bounding sample.
        rw.Item(0) = 0.0
        ' Copy gives the row its own table, so later edits to InfiltrationRateTable do not change
        ' this row, and the reverse also holds. This fails if InfiltrationRateTable is Nothing.
        rw.Item(sInfiltrationRateTable) = InfiltrationRateTable.Copy
        at.Rows.Add(rw)

        Return at
    End Function

    '' <summary>
    '' Determine the current depth of infiltration, the current potential infiltration
    '' rate, and the depth at which infiltration is limited at a node based on the Elapsed time (Node.Tau)
    '' and the location of that node in the tabulated infiltration rate row data set
    '' </summary>
    '' <param name="Z">Returns the depth of infiltration based on the Elapsed time</param>
    '' <param name="dZdT">Returns the infiltration rate based on the Elapsed time and location of the node</param>
    '' <param name="node">Node in the Srfr.Section.Nodes array</param>
    Public Overrides Overloads Sub InfiltrationProperties(ByVal node As Node, _
       ByRef C As Double, _
       ByRef Z As Double, _
       ByRef dZdT As Double, _
       ByRef Dlimit As Double)
        C = mC
        Dlimit = LimitingDepth()
        ' This overload ignores the node's location and always uses the single field-wide table.
        InfiltrationPropertiesTabRate(node.Tau, mInfiltrationRateTable, Z, dZdT)
    End Sub
    '' <summary>
    '' Determine the current depth of infiltration, the current potential infiltration
    '' rate, and the depth at which infiltration is limited at a node based on the Elapsed time (Node.Tau)
    '' and the location of that node in the tabulated infiltration rate row data set
    '' </summary>
    '' <param name="Z">Returns the depth of infiltration based on the Elapsed time</param>
    '' <param name="dZdT">Returns the infiltration rate based on the Elapsed time and location of the node</param>
    '' <param name="node">Node in the Srfr.Section.Nodes array</param>
    Protected Friend Overrides Overloads Sub InfiltrationProperties( _
       ByVal node As Node, _
       ByVal uRow As DataRow, _
       ByVal dRow As DataRow, _
       ByRef C As Double, _
       ByRef Z As Double, _
       ByRef dZdT As Double, _
       ByRef Dlimit As Double)
        C = mC
        Dlimit = LimitingDepth()
        Dim urate, drate As Object
        Dim utable, dtable As DataTable
        ' Any failure, such as no location tables or a missing row or column, falls back to the
        ' field-wide table instead of stopping the simulation.
        Try
            ' Location tables are always read at time 0. Later time entries are never used here.
            Dim vblrow As VaryByLoc = InfiltrationDataSet.VaryByLocAtTime(0.0)
            vblrow.BoundingRows(node.X, uRow, dRow)
            urate = uRow.Item(sInfiltrationRateTable)
            drate = dRow.Item(sInfiltrationRateTable)
            ' And does not short-circuit, so both cells are tested. A null cell throws and is
            ' caught below. A DBNull cell fails the type test and uses the field-wide table.
            If urate.GetType Is GetType(DataTable) _
            And drate.GetType Is GetType(DataTable) Then
                utable = CType(urate, DataTable)
                dtable = CType(drate, DataTable)

                ' Upstream and Downstream take one neighbour's table as it is. Every other mode
                ' interpolates linearly by distance.
                Select Case mDistInterpolation
                    Case VaryByLoc.Interpolation.Upstream
                        InfiltrationPropertiesTabRate(node.Tau, utable, Z, dZdT)
                        Exit Sub
                    Case VaryByLoc.Interpolation.Downstream
                        InfiltrationPropertiesTabRate(node.Tau, dtable, Z, dZdT)
                        Exit Sub
                    Case Else
                        Dim uX, dX, fract, dZ, dR, dnZ, dnR As Double
                        ' Distances are read by the column name "Dist (m)", while new rows write
                        ' distance into column 0. Both must refer to the same column.
                        uX = CType(uRow.Item("Dist (m)"), Double)
                        dX = CType(dRow.Item("Dist (m)"), Double)
                        ' This covers nodes with a single bounding sample or equal distances, and
                        ' avoids dividing by zero below.
                        If dX <= uX Then
                            InfiltrationPropertiesTabRate(node.Tau, utable, Z, dZdT)
                            Exit Sub
                        End If
                        'the dist of the node is between two sample dists - interpolate to the node dist
                        InfiltrationPropertiesTabRate(node.Tau, utable, dZ, dR)
                        InfiltrationPropertiesTabRate(node.Tau, dtable, dnZ, dnR)
                        ' Example: uX = 0, dX = 100, node.X = 25 gives fract = 0.25. Depths of
                        ' 0.04 and 0.08 then give Z = 0.05. fract is not clamped, so a node
                        ' outside the two samples is extrapolated.
                        fract = (node.X - uX) / (dX - uX)
                        Z = dZ + (dnZ - dZ) * fract
                        dZdT = dR + (dnR - dR) * fract
                        Exit Sub
                End Select
            End If
            ' Reached when either cell holds something other than a DataTable.
            InfiltrationPropertiesTabRate(node.Tau, mInfiltrationRateTable, Z, dZdT)
        Catch ex As System.Exception
            InfiltrationPropertiesTabRate(node.Tau, mInfiltrationRateTable, Z, dZdT)
            '' If error, use default
            '' Just keep going
        End Try
   End Sub

   '' <summary>
    '' Determine the current depth of infiltration at a node based on the Elapsed time (Node.Tau)
    '' and the location of that node in the tabulated infiltration rate row data set
    '' </summary>
    '' <param name="node">Node at which you want to know the depth of infiltration</param>
    '' <remarks>This routine determines the infiltration depth using the 
    '' the node.Tau value - Some other process must call this routine and 
    '' update the value of Node.Tau.  Not for use with the Solve function</remarks>
    '' <returns>Infiltration depth at the node.</returns>
   Public Overrides Overloads Function InfiltrationDepth( _
        ByVal node As Node) As Double
        ' All properties are computed, and only the depth is returned. C and Dlimit are discarded.
        Dim c, d, r, t As Double
        InfiltrationProperties(node, C:=c, Z:=d, dZdT:=r, Dlimit:=t)
        InfiltrationDepth = d
        Return InfiltrationDepth
    End Function

   Public Overrides Overloads Function InfiltrationDepth(ByVal tau As Double) As Double
        Dim d, r As Double
        InfiltrationPropertiesTabRate(tau, mInfiltrationRateTable, d, r)
        Return d
   End Function

   Protected Friend Overrides Overloads Function InfiltrationDepth( _
       ByVal node As Node, _
       ByVal Urow As DataRow, _
       ByVal Drow As DataRow) As Double
        Dim c, d, r, t As Double
        InfiltrationProperties(node, Urow, Drow, C:=c, Z:=d, dZdT:=r, Dlimit:=t)
        InfiltrationDepth = d
        Return InfiltrationDepth
   End Function
    '' <summary>
    '' Determine the infiltration rate at a node based on the Elapsed time 
    '' and the location of that node in the tabulated infiltration rate row data set
    '' </summary>
    '' <param name="node">Node at which you want to know the depth of infiltration</param>
    '' <remarks>This routine determines the infiltration depth using the 
    '' the node.Tau value - Some other process must call this routine and 
    '' update the value of Node.Tau.  Not for use with the Solve function</remarks>
    '' <returns>Infiltration rate at the node.</returns>
   Public Overrides Overloads Function InfiltrationRate(ByVal node As Node) As Double
        ' All properties are computed, and only the rate is returned.
        Dim c, d, r, t As Double
        InfiltrationProperties(node, C:=c, Z:=d, dZdT:=r, Dlimit:=t)
        InfiltrationRate = r
        Return InfiltrationRate
    End Function

   Protected Friend Overrides Overloads Function InfiltrationRate(ByVal node As Node, _
       ByVal Urow As DataRow, _
       ByVal Drow As DataRow) As Double
        Dim c, d, r, t As Double
        InfiltrationProperties(node, Urow, Drow, C:=c, Z:=d, dZdT:=r, Dlimit:=t)
        InfiltrationRate = r
        Return InfiltrationRate
   End Function

    '' <summary>
    '' Determine the time at which a specified depth is infiltrated based the depth in question
    '' (Node.Z) and the location of that node in the tabulated infiltration row dataset
    '' </summary>
    Public Overrides Overloads Function InfiltrationTime( _
       ByVal node As Node) As Double
        ' This uses only the field-wide table, whatever the node's location.
        InfiltrationTime = _
           InfiltrationTimeTabRate(node.Z, mInfiltrationRateTable)
    End Function
   Protected Friend Overrides Overloads Function InfiltrationTime( _
       ByVal node As Node, _
       ByVal uRow As DataRow, ByVal dRow As DataRow) As Double
        ' Unlike InfiltrationProperties, this ignores mDistInterpolation and always interpolates
        ' linearly between the bounding samples, even in Upstream or Downstream mode.
        Try
            Dim vblrow As VaryByLoc = InfiltrationDataSet.VaryByLocAtTime(0.0)
            vblrow.BoundingRows(node.X, uRow, dRow)
            Dim urate, drate As Object
            urate = uRow.Item(sInfiltrationRateTable)
            drate = dRow.Item(sInfiltrationRateTable)
            If urate.GetType Is GetType(DataTable) _
            And drate.GetType Is GetType(DataTable) Then
                Dim utable, dtable As DataTable
                utable = CType(urate, DataTable)
                dtable = CType(drate, DataTable)
                Dim uX, dX, iT, dT, fract As Double
                uX = CType(uRow.Item("Dist (m)"), Double)
                dX = CType(dRow.Item("Dist (m)"), Double)
                ' With equal distances or a single bound, the upstream table is used alone, which
                ' avoids dividing by zero.
                If dX <= uX Then
                    InfiltrationTime = _
                        InfiltrationTimeTabRate(node.Z, utable)
                    Exit Function
                End If
                'the dist of the node is between two sample dists - interpolate to the node dist
                iT = InfiltrationTimeTabRate(node.Z, utable)
                dT = InfiltrationTimeTabRate(node.Z, dtable)
                ' Example: iT = 600 s, dT = 900 s, node halfway between the samples gives fract =
                ' 0.5 and a time of 750 s.
                fract = (node.X - uX) / (dX - uX)
                InfiltrationTime = iT + (dT - iT) * fract
                Exit Function
            End If
            InfiltrationTime = _
                InfiltrationTimeTabRate(node.Z, mInfiltrationRateTable)
        Catch ex As System.Exception
            '' If error use default
            '' Keep going
            InfiltrationTime = _
                InfiltrationTimeTabRate(node.Z, mInfiltrationRateTable)
        End Try
    End Function

End Class
