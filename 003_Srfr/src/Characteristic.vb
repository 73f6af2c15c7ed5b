''' <summary>
''' A characteristic curve holds nodes in the order they were added along a path through distance
''' and time, starting at injection time TX0.
''' </summary>
Public NotInheritable Class Characteristic

    Public Const sCharacteristic As String = "Characteristic"
    Public Const sXTIC As String = "XTIC"

    Private mIrrigation As Irrigation         ' Parent object
    Private mTX0 As Double                    ' Time at which characteristic is injected, seconds
    Private mXticCurve As List(Of XticNode)   ' Array of nodes defining characteristic curve
    Private mType As XticType

    ''' <summary>
    ''' A sentinel meaning "interpolate the inlet velocity", so -1 cannot be passed as a real
    ''' starting velocity.
    ''' </summary>
    Friend Const NoVX0 As Double = -1

    ' **************************************************************************
    ' **************************************************************************
    ' **************************************************************************
    ' Public members

    ' TX0 -- Return the time at which cahracteristic is injected, seconds
    Public ReadOnly Property TX0() As Double
        Get
            Return mTX0
        End Get
    End Property

    ' XticCurve -- Return the xtic curve
    Public ReadOnly Property XticCurve() As List(Of XticNode)
        Get
            ' This is the live list, so any change a caller makes alters this curve.
            Return mXticCurve
        End Get
    End Property

    ' NumNodes -- Return the number of nodes currently defining the characteristic curve
    Public ReadOnly Property NumNodes() As Integer
        Get
            Dim n As Integer = mXticCurve.Count
            Return n
        End Get
    End Property

    ' Node -- Return an xticNode from the characteristic curve
    '   Input: index of desired node
    '   Output: the reference to the node
    Public Function Node(ByVal xdx As Integer) As XticNode
        Dim xticnode As XticNode = Nothing

        ' An index out of range yields Nothing rather than an exception.
        If 0 <= xdx And xdx < mXticCurve.Count Then
            xticnode = mXticCurve.Item(xdx)
        End If
        Return xticnode
    End Function

    Public Function FirstXticNode() As XticNode
        Dim firstnode As XticNode = Node(0)
        Return firstnode
    End Function

    Public Function LastXticNode() As XticNode
        ' On an empty curve this asks for index -1 and so returns Nothing.
        Dim lastnode As XticNode = Node(mXticCurve.Count - 1)
        Return lastnode
    End Function

    ' Type -- Return/set the type of characteristic
    Public Property Type As XticType
        Get
            Return mType
        End Get
        Set(ByVal value As XticType)
            mType = value
        End Set
    End Property

    ' New -- Create the Characteristic object
    Friend Sub New(ByVal Type As XticType, ByVal TX0 As Double, ByVal Irrigation As Irrigation)
        mType = Type
        mTX0 = TX0
        mIrrigation = Irrigation
        mXticCurve = New List(Of XticNode)
    End Sub

    ' ExtendFertigationCurve -- Fill in the fertigation curve using second database table
    Friend Function ExtendFertigationCurve(ByVal C As Double, ByVal Curve As DataTable) As Boolean
        Dim lastnode As XticNode = Nothing
        Dim n As Integer
        Dim rowxx As DataRow = Nothing
        Dim nodex As Integer = 0
        Dim stat As Boolean = False

        ' When the curve already has nodes, the table is joined after the last node's XX.
        n = mXticCurve.Count
        ' Initialize XX and TX to the last node on the curve
        Dim xx As Double = 0
        Dim tx As Double = 0
        If 0 < n Then
            lastnode = mXticCurve.Item(n - 1)
            xx = lastnode.XX
            tx = lastnode.TX
        End If
        ' Find the income row for the node
        For nodex = 0 To Curve.Rows.Count - 1
            rowxx = Curve.Rows(nodex)
            ' On an exact match of XX, the last curve node is removed and re-added from the table
            ' row, so XX is not duplicated. If no row qualifies, nodex ends at Rows.Count and
            ' nothing is added.
            If xx = CDbl(rowxx.Item(0)) Then
                ' replace existing node with the lastnode XX
                If 0 < n Then
                    mXticCurve.RemoveAt(n - 1)
                End If
                Exit For
            ElseIf xx < CDbl(rowxx.Item(0)) Then
                ' add node with the next XX
                Exit For
            End If
        Next
        ' Add succeeding nodes along the income curve
        Do While nodex < Curve.Rows.Count
            Dim q, V, Y, Zwp, tadv As Double
            rowxx = Curve.Rows(nodex)
            xx = CDbl(rowxx.Item(0))
            tx = CDbl(rowxx.Item(1))
            ' Column 0 is X and column 1 is time. Values are read from the simulated node at that
            ' X in the timestep containing that time, without interpolation.
            Dim ts As Timestep = mIrrigation.TimestepAtTime(tx)
            Dim nd As Node = ts.NodeAtX(xx)
            q = nd.Q
            V = nd.V
            Y = nd.Y
            Zwp = nd.Zwp
            tadv = nd.Tadv
            lastnode = New XticNode(xx, tx, q, V, Y, Zwp, tadv)
            lastnode.C = C
            mXticCurve.Add(lastnode)
            n += 1
            nodex += 1
        Loop

        ' Done!
        stat = (0 < n)
        ' True whenever the curve holds at least one node, including nodes that existed before
        ' this call.
        Return stat
    End Function

    Friend Function ExtendFertigationCurve(ByVal C As Double, Optional ByVal VX0 As Double = NoVX0) As Boolean
        Const eps_tolerance As Double = 0.000001

        Dim success As Boolean = False
        Dim b As Double
        Dim tx As Double        ' time of the last node on the characteristic
        Dim tx2 As Double       ' time of the node being calculated
        Dim xx As Double        ' X location of the last node on the characteristic
        Dim xx2 As Double       ' X location of the node being calculated
        Dim ts As Timestep
        Dim tsprev As Timestep
        Dim tsx As Timestep
        Dim ndprev As Node
        Dim ndnext As Node
        Dim tn As Node
        Dim q1 As Double
        Dim V1 As Double
        Dim Y1 As Double
        Dim Zwp1 As Double
        Dim q2 As Double
        Dim V2 As Double
        Dim Y2 As Double
        Dim Zwp2 As Double
        Dim tadv2 As Double
        Dim vx As Double        ' velocity of the characteristic
        Dim Vavg As Double
        Dim f As Double
        Dim pxx As Double
        Dim nextnode As XticNode = Nothing   ' The node being calculated extending the characteristic curve

        ' Get the length of the field
        b = mIrrigation.Plat.Length

        ' An empty curve starts at the field inlet (X = 0) at the injection time mTX0.
        If 0 = mXticCurve.Count Then

            ' No characteristics, define first node
            tx = mTX0
            xx = 0

            ' Evaluate first timestep
            ts = mIrrigation.TimestepAtTime(tx)
            If ts Is Nothing Then
                Return success
            End If
            ' The first node needs a pair of timesteps around tx. If ts is the first timestep, the
            ' pair moves one step forward.
            tsprev = mIrrigation.PrevTimestep(ts)
            If tsprev Is Nothing Then
                tsprev = ts
                ts = mIrrigation.NextTimestep(tsprev)
                If ts Is Nothing Then
                    Return success
                End If
            End If
            ' Does this timestep start at node 0?
            If tsprev.T = 0 And tx < ts.T Then
                ' Yes, move to next timestep
                tx = ts.T
            End If

            ' Evaluate initial node from initial timestep
            ndprev = tsprev.FirstNode
            ndnext = ts.FirstNode
            ' When tx falls exactly on ts.T, ts becomes the earlier bracket and the first node
            ' takes its values unweighted (f = 0).
            If ts.T = tx Then
                ' Is the next timestep something we have already evaluated? (occurs after first node)
                ' If so, then move to next timestep
                tsprev = ts
                ts = mIrrigation.NextTimestep(tsprev)
                If ts Is Nothing Then
                    Return success
                End If
                ndprev = tsprev.FirstNode
                ndnext = ts.FirstNode
                f = 0
            Else
                ' Find weighted average of node 1 and node 2
                If ndnext.T <= ndprev.T Then
                    ' Inlet times must increase between the two timesteps; otherwise the weighting
                    ' below would divide by zero or reverse. For example, tx = 30 between inlet
                    ' times 0 and 60 gives f = 0.5.
                    Return success
                End If
                f = (tx - ndprev.T) / (ndnext.T - ndprev.T)
            End If
            ' Weighted averaging (or use the initial value)
            If VX0 = NoVX0 Then
                ' With VX0 left at NoVX0 the inlet velocity is interpolated; any other VX0 is used
                ' as given.
                V1 = ndprev.V + (ndnext.V - ndprev.V) * f
            Else
                V1 = VX0
            End If
            q1 = ndprev.Q + (ndnext.Q - ndprev.Q) * f
            Y1 = ndprev.Y + (ndnext.Y - ndprev.Y) * f
            Zwp1 = ndprev.Zwp + (ndnext.Zwp - ndprev.Zwp) * f
            nextnode = New XticNode(xx, tx, q1, V1, Y1, Zwp1, tadv2)
            nextnode.C = C
            ' Store node
            success = ExtendCharacteristicCurve(nextnode)
        Else
            ' We already have characteristic begin, find the last node
            nextnode = LastXticNode()
            xx = nextnode.XX
            tx = nextnode.TX
            q1 = nextnode.QX
            V1 = nextnode.VX
            Y1 = nextnode.YX
            Zwp1 = nextnode.ZwpX
            ts = mIrrigation.TimestepAtTime(tx)
            If ts Is Nothing Then
                Return success
            End If
            ' When resuming from a last node that sits exactly on a timestep boundary, that
            ' timestep becomes the earlier bracket.
            If ts.T = tx Then
                tsprev = ts
                ts = mIrrigation.NextTimestep(tsprev)
            Else
                tsprev = mIrrigation.PrevTimestep(ts)
            End If
        End If

        ' Loop for every node until arrive at end of field
        Do While ts IsNot Nothing
            ' Evaluate one node of the characteristic
            ndnext = ts.NodeAtX(xx)
            ndprev = tsprev.NodeAtX(xx)
            tn = ts.NextNode(ndnext)
            If tn Is Nothing Then
                Return success
            End If
            xx2 = tn.X
            vx = nextnode.VX
            ' This is a fixed-point iteration of at most 20 passes. vx is replaced by the average
            ' of the start and end velocities until the two differ by less than eps_tolerance. If
            ' it has not converged by then, the values from the last pass are used.
            For iter As Integer = 1 To 20
                ' tx2 is the time at which the characteristic, moving at vx, reaches the next
                ' node's X. For example, xx = 10, xx2 = 15 and vx = 0.5 give tx2 = tx + 10 s. A
                ' zero vx would divide by zero here.
                tx2 = nextnode.TX + (xx2 - xx) / vx
                ' Find location in timestep at wetting front
                Do While tn.T <= tx2
                    ' ts is stepped forward until the node past xx in that timestep is later than
                    ' tx2. This leaves tx2 bracketed by tsprev and ts.
                    ts = mIrrigation.NextTimestep(ts)
                    If ts Is Nothing Then
                        ' Reached the end of the timesteps
                        ts = mIrrigation.NextTimestep(tsprev)
                        While ts IsNot Nothing
                            ' Extend down the back side of the characteristic
                            ndnext = ts.NodeAtX(ndprev.X)
                            tn = ts.NextNode(ndnext)
                            If tn Is Nothing Then
                                Return success
                            End If
                            ' Check to see if node X location is outside of the field.  If so then we are done
                            If tn.V <= 0 And tn.X < b Then
                                Return success
                            End If
                            tx2 = ts.T
                            vx = nextnode.VX
                            For iter1 As Integer = 1 To 20
                                ' Time is fixed at ts.T here, so X is derived from it. For
                                ' example, tx2 - tx = 60 s with vx = 0.2 gives xx2 = XX + 12.
                                xx2 = nextnode.XX + (tx2 - tx) * vx
                                ' f is the fraction of the way from ndprev.X to tn.X at which xx2
                                ' lies. ndnext was located at ndprev.X, so it serves as the lower
                                ' end of the interpolation.
                                f = (xx2 - ndprev.X) / (tn.X - ndprev.X)
                                q2 = ndnext.Q + (tn.Q - ndnext.Q) * f
                                V2 = ndnext.V + (tn.V - ndnext.V) * f
                                Y2 = ndnext.Y + (tn.Y - ndnext.Y) * f
                                Zwp2 = ndnext.Zwp + (tn.Zwp - ndnext.Zwp) * f
                                tadv2 = ndnext.Tadv + (tn.Tadv - ndnext.Tadv) * f
                                Vavg = (V1 + V2) / 2
                                ' Check to see if converged on an X location
                                If Math.Abs(vx - Vavg) < eps_tolerance Then Exit For
                                vx = Vavg
                            Next
                            ' Check to see if X isn't in the timestep
                            tsx = mIrrigation.TimestepAtTime(tx2)
                            If tsx Is Nothing Then
                                Return success
                            End If
                            ' The curve ends if xx2 lies past the advance front XA of the timestep
                            ' containing tx2.
                            If tsx.XA < xx2 Then
                                Return success
                            End If
                            ' Check to make sure that we are not making the curve shorter
                            If xx <= xx2 And tx < tx2 Then
                                ' add another node
                                If ndnext.V <= 0 Then
                                    ' Make last node on the characteristic the one where V=0
                                    xx2 = ndnext.X + (tn.X - ndnext.X) * f
                                    ' For the V = 0 ending, X and T are interpolated between
                                    ' ndnext and tn with the same f. This puts the final node on
                                    ' the segment where flow stops.
                                    tx2 = ndnext.T + (tn.T - ndnext.T) * f
                                    nextnode = New XticNode(xx2, tx2, q2, V2, Y2, Zwp2, tadv2)
                                    nextnode.C = C
                                    success = ExtendCharacteristicCurve(nextnode)
                                    ' ... and we are done
                                    Return success
                                End If
                                nextnode = New XticNode(xx2, tx2, q2, V2, Y2, Zwp2, tadv2)
                                nextnode.C = C
                                success = ExtendCharacteristicCurve(nextnode)
                                ' ... and continue
                                xx = xx2
                                tx = tx2
                                q1 = q2
                                V1 = V2
                                Y1 = Y2
                                Zwp1 = Zwp2
                                ' Go to back up to next timestep
                                ts = mIrrigation.NextTimestep(ts)
                            Else
                                ' backing up or same node, indicates curve can't be fully extended
                                Return success
                            End If
                        End While
                        ' If we stepped through all timesteps and V isn't reached 0 or field length then bad inputs
                        ' Just return with previous erorr code
                        Return success
                    End If
                    ' Node positions differ between timesteps, so the node at xx is found again in
                    ' the new ts.
                    ndnext = ts.NodeAtX(xx)
                    tn = ts.NextNode(ndnext)
                    If tn Is Nothing Then
                        Return success
                    End If
                Loop
                If tn Is Nothing Or ndprev Is Nothing Then
                    Return success
                End If
                ' Check for when V is zero for next node
                If tn.V <= 0 Then
                    ' Now need to find next node for characteristic back in the previous timestep
                    ts = mIrrigation.NextTimestep(tsprev)
                    While ts IsNot Nothing
                        ' Extend down the back side of the characteristic
                        ndnext = ts.NodeAtX(ndprev.X)
                        tn = ts.NextNode(ndnext)
                        If tn Is Nothing Then
                            Return success
                        End If
                        tx2 = ts.T
                        vx = nextnode.VX
                        ' Check to see if node X location is outside of the field.  If so then we are done
                        If tn.V <= 0 And tn.X < b Then
                            ' At the end then add one more node between current node and previous node
                            ndprev = ndnext.EarlierNode
                            If ndprev IsNot Nothing Then
                                ' When the characteristic is slower than the flow at ndnext, the
                                ' last node is placed at the velocity ratio along the segment;
                                ' otherwise it is placed at the midpoint. For example, vx = 0.1
                                ' and V = 0.4 give f = 0.25.
                                If vx < ndnext.V Then
                                    f = vx / ndnext.V
                                Else
                                    f = 0.5
                                End If
                                xx2 = ndprev.X + (tn.X - ndprev.X) * f
                                tx2 = ndprev.T + (tn.T - ndprev.T) * f
                                q2 = ndprev.Q + (tn.Q - ndprev.Q) * f
                                V2 = ndprev.V + (tn.V - ndprev.V) * f
                                Y2 = ndprev.Y + (tn.Y - ndprev.Y) * f
                                Zwp2 = ndprev.Zwp + (tn.Zwp - ndprev.Zwp) * f
                                tadv2 = ndprev.Tadv + (tn.Tadv - ndprev.Tadv) * f
                                nextnode = New XticNode(xx2, tx2, q2, V2, Y2, Zwp2, tadv2)
                                nextnode.C = C
                                success = ExtendCharacteristicCurve(nextnode)
                            End If
                            Return success
                        End If
                        For iter2 As Integer = 1 To 20
                            xx2 = nextnode.XX + (tx2 - tx) * vx
                            f = (xx2 - ndprev.X) / (tn.X - ndprev.X)
                            q2 = ndnext.Q + (tn.Q - ndnext.Q) * f
                            V2 = ndnext.V + (tn.V - ndnext.V) * f
                            Y2 = ndnext.Y + (tn.Y - ndnext.Y) * f
                            Zwp2 = ndnext.Zwp + (tn.Zwp - ndnext.Zwp) * f
                            tadv2 = ndnext.Tadv + (tn.Tadv - ndnext.Tadv) * f
                            Vavg = (V1 + V2) / 2
                            ' Check to see if converged on an X location
                            If Math.Abs(vx - Vavg) < eps_tolerance Then Exit For
                            vx = Vavg
                        Next
                        ' Check to see if X isn't in the timestep
                        tsx = mIrrigation.TimestepAtTime(tx2)
                        If tsx Is Nothing Then
                            Return success
                        End If
                        If tsx.XA < xx2 Then
                            Return success
                        End If
                        ' Check to make sure that we are not making the curve shorter
                        If xx <= xx2 And tx < tx2 Then
                            ' add another node
                            nextnode = New XticNode(xx2, tx2, q2, V2, Y2, Zwp2, tadv2)
                            nextnode.C = C
                            success = ExtendCharacteristicCurve(nextnode)
                            ' ... and continue
                            xx = xx2
                            tx = tx2
                            q1 = q2
                            V1 = V2
                            Y1 = Y2
                            Zwp1 = Zwp2
                            ' Go to back up to next timestep
                            ts = mIrrigation.NextTimestep(ts)
                        Else
                            ' backing up or same node, indicates curve can't be extended
                            Return success
                        End If
                    End While
                    ' If we stepped through all timesteps and V isn't reached 0 or field length then bad inputs
                    ' Just return with previous erorr code
                    Return success
                End If
                ' Find the next node on the current fertigation...
                f = (tx2 - tsprev.T) / (ts.T - tsprev.T)
                ' f is the fraction of the way tx2 lies between tsprev.T and ts.T. For example,
                ' tsprev.T = 100, ts.T = 160 and tx2 = 130 give f = 0.5. A negative f means tx2
                ' precedes tsprev, so the curve cannot continue. The interpolation runs from
                ' ndprev (at xx in tsprev) to tn (the next node in ts), so it crosses both time
                ' and space.
                If f < 0 Then
                    Return success
                End If
                q2 = ndprev.Q + (tn.Q - ndprev.Q) * f
                V2 = ndprev.V + (tn.V - ndprev.V) * f
                Y2 = ndprev.Y + (tn.Y - ndprev.Y) * f
                Zwp2 = ndprev.Zwp + (tn.Zwp - ndprev.Zwp) * f
                tadv2 = ndprev.Tadv + (tn.Tadv - ndprev.Tadv) * f
                Vavg = (V1 + V2) / 2
                ' Check to see if converged on an X location
                If Math.Abs(vx - Vavg) < eps_tolerance Then
                    ' X location has converged, V has converged
                    Exit For
                End If
                vx = Vavg
            Next
            ' At this point, xx2 and tx2 should be the location of the next node
            pxx = mIrrigation.XAatTime(tx2)
            ' pxx is the advance front at tx2. A node beyond the front is pulled back to pxx, and
            ' the curve ends there.
            If pxx < xx2 Then
                ' pxx is node before V=0, add node with max X location and carry keep y,q,and zwp the same
                If 0 < Zwp2 Then
                    ' While the front node still has a wetted perimeter, the values are taken from
                    ' the node before tn. With no earlier node, flow, velocity, depth and
                    ' perimeter are set to zero, and only Tadv is carried from ndprev.
                    tn = tn.EarlierNode     ' get y,q,and zwp from previous node
                    If tn IsNot Nothing Then
                        q2 = ndprev.Q + (tn.Q - ndprev.Q) * f
                        V2 = ndprev.V + (tn.V - ndprev.V) * f
                        Y2 = ndprev.Y + (tn.Y - ndprev.Y) * f
                        Zwp2 = ndprev.Zwp + (tn.Zwp - ndprev.Zwp) * f
                        tadv2 = ndprev.Tadv + (tn.Tadv - ndprev.Tadv) * f
                    Else
                        q2 = 0
                        V2 = 0
                        Y2 = 0
                        Zwp2 = 0
                        tadv2 = ndprev.Tadv
                    End If
                End If
                nextnode = New XticNode(pxx, tx2, q2, V2, Y2, Zwp2, tadv2)
                nextnode.C = C
                success = ExtendCharacteristicCurve(nextnode)
                Return success
            End If
            ' Add node at the converged location
            nextnode = New XticNode(xx2, tx2, q2, V2, Y2, Zwp2, tadv2)
            nextnode.C = C
            success = ExtendCharacteristicCurve(nextnode)
            ' ... now, set up to continue
            xx = xx2
            tx = tx2
            q1 = q2
            V1 = V2
            Y1 = Y2
            Zwp1 = Zwp2
            ' Go back up to the top of loop to calculate the next node
            tsprev = mIrrigation.PrevTimestep(ts)
        Loop
        Return success
    End Function

    Private Function ExtendCharacteristicCurve(ByVal node As XticNode) As Boolean
        ' Simply add the a node to the characteristic curve
        mXticCurve.Add(node)
        ' Always True after the Add.
        Return (0 < mXticCurve.Count)
    End Function


    ' NodeAtXX -- returns a copy of a virtual node on the characteristic curve for any XX
    '   THE RETURNED NODE DOES NOT BELONG TO THE DATA SET; DO NOT MODIFY.  
    '   Input: XX -- X location for the data
    '   Output: reference to the data node
    Friend Function NodeAtXX(ByVal XX As Double) As XticNode
        Dim xticnode As XticNode = Nothing
        Dim node As XticNode
        Dim prevnode As XticNode

        ' Test range
        prevnode = FirstXticNode()
        node = LastXticNode()

        ' validate conditions of the function
        If prevnode Is Nothing Or node Is Nothing Then Return xticnode
        ' XX outside the span of the curve, or an empty curve, yields Nothing.
        If XX < prevnode.XX Or node.XX < XX Then Return xticnode

        ' check for special condition when X is at first node.
        ' in other cases, interpolate to find the node
        If prevnode.XX = XX Then
            ' On an exact hit the stored node itself is returned, not a new one.
            xticnode = prevnode
            Return xticnode
        End If

        ' Search all but the first node
        For j As Integer = 1 To mXticCurve.Count - 1
            node = mXticCurve.Item(j)
            If node.XX = XX Then
                xticnode = node
                Exit For
            End If
            If prevnode.XX < XX And XX < node.XX Then
                Dim weight, tx, q, v, y, zwp, tadv As Double
                ' For example, prevnode.XX = 10, node.XX = 20 and XX = 14 give weight = 0.4.
                weight = (XX - prevnode.XX) / (node.XX - prevnode.XX)
                tx = prevnode.TX + weight * (node.TX - prevnode.TX)
                q = prevnode.QX + weight * (node.QX - prevnode.QX)
                v = prevnode.VX + weight * (node.VX - prevnode.VX)
                y = prevnode.YX + weight * (node.YX - prevnode.YX)
                zwp = prevnode.ZwpX + weight * (node.ZwpX - prevnode.ZwpX)
                tadv = prevnode.TadvX + weight * (node.TadvX - prevnode.TadvX)
                xticnode = New XticNode(XX, tx, q, v, y, zwp, tadv)
                ' Concentration is interpolated the same way as the flow values.
                xticnode.C = prevnode.C + weight * (node.C - prevnode.C)
                Exit For
            End If
            prevnode = node
        Next

        ' Return the node
        Return xticnode
    End Function

    ' AdvanceNodeAtXX -- returns a copy of a virtual node on the advance curve for any XX
    '   Input: XX -- X location for the data
    '   Output: reference to the data node
    Friend Function AdvanceNodeAtXX(ByVal XX As Double) As XticNode
        Dim xticnode As XticNode = Nothing

        Dim advtbl As DataTable = mIrrigation.AdvanceCurve

        Return xticnode
    End Function

    ' XticType -- Define enumerated type for the characteristic curve
    Public Enum XticType
        ''' <summary>
        ''' LowLimit is -1, below all the real curve types.
        ''' </summary>
        LowLimit = -1
        Advance = 0
        Erosion = 1
        Fertigation = 2
        WaterFraction = 3
        Recession = 4
    End Enum

End Class
