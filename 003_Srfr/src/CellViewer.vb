' A form that shows diagnostic detail for one simulation cell: its time step and position,
' geometry and flow values, mass and momentum residuals checked against the stream's limits, the
' nine equation values with their partial derivatives, and the readable properties of the cell's
' left and right nodes. Setting SelectedCell stores the cell and its two nodes, builds the three
' DataTables and their grid bindings once through InitCellViewer, then calls UpdateUI to rewrite
' the caption, status strip, labels and table values. The tables and node property lists come from
' the first cell shown and are reused for later cells, so UpdateUI fills rows by position. The
' previous and next buttons move to a neighbouring cell, asking the stream first and then the
' timestep, and pass the new selection to the sibling StreamViewer and the parent
' IrrigationViewer.
Imports System.ComponentModel
Imports System.Reflection

Public Class CellViewer
    Inherits Form

    Public sCellViewer As String = "SRFR Diagnostics Cell Viewer"

    ''' <summary>
    ''' Width in pixels given to every column of the mass and momentum grids.
    ''' </summary>
    Private Const ColumnWidth As Integer = 111
    ''' <summary>
    ''' Scientific notation with four decimals, used by the equation grids and by the node value
    ''' column; for example 0.0012345 is shown as 1.2345E-03.
    ''' </summary>
    Private OutputFormat As String = "0.0000E+00"

    ''' <summary>
    ''' The mass table holds four rows, for equations 1 to 4, and the momentum table five rows, for
    ''' equations 5 to 9; both keep a value column followed by five derivative columns.
    ''' </summary>
    Private mMassTable As DataTable
    Private mMomentumTable As DataTable

    Private sE As String = "E(.)"
    Private sF As String = "F(.)"

    ''' <summary>
    ''' Header text for the five derivative columns; column i + 1 of each table holds DFDV(equation,
    ''' i) for i = 1 to 5.
    ''' </summary>
    Private dFdV1 As String = "dFdYL(.)"
    Private dFdV2 As String = "dFdQL(.)"
    Private dFdV3 As String = "dFdYR(.)"
    Private dFdV4 As String = "dFdQR(.)"
    Private dFdV5 As String = "dFdPSI(.)"

    Private mPropTable As DataTable
    ''' <summary>
    ''' Property lists are read once in InitCellViewer and walked again by UpdateUI in the same
    ''' order, which is what keeps the value rows lined up with the name rows.
    ''' </summary>
    Private mNodeLProperties() As PropertyInfo
    Private mNodeRProperties() As PropertyInfo

    Private WithEvents mStreamViewer As StreamViewer       'Reference to CellViewer's Sibling StreamViewer
    Private mIrrigationViewer As IrrigationViewer 'Reference to CellViewer's parent IrrigationViewer
    ''' <summary>
    ''' The left and right nodes are copied from the cell whenever SelectedCell is set, so they
    ''' always belong to the cell being viewed.
    ''' </summary>
    Private mCell As Cell       'Reference to Cell being viewed
    Private mNodeL As Node      'Reference to Node L of Cell being viewed
    Private mNodeR As Node      'Reference to Node R of Cell being viewed


    'Public form properties
    '----------------------
    Public Property IrrigationViewer() As IrrigationViewer
        Get
            Return mIrrigationViewer
        End Get
        Set(ByVal Value As IrrigationViewer)
            mIrrigationViewer = Value
        End Set
    End Property

    Public Property StreamViewer() As StreamViewer
        Get
            Return mStreamViewer
        End Get
        Set(ByVal Value As StreamViewer)
            mStreamViewer = Value
        End Set
    End Property

    Public Property SelectedCell() As Cell
        Get
            Return mCell
        End Get
        Set(ByVal Value As Cell)
            ' Assigning Nothing is ignored, so the form keeps showing the previous cell.
            If Not Value Is Nothing Then
                mCell = Value
                mNodeL = mCell.L
                mNodeR = mCell.R
                ' The tables are built only on the first assignment; later cells reuse the same
                ' tables and the property lists taken from the first cell's nodes.
                If mMassTable Is Nothing Or mMomentumTable Is Nothing Or mPropTable Is Nothing Then
                    InitCellViewer()
                End If
                UpdateUI()
            End If
        End Set
    End Property


    'Cell viewer location variables
    '------------------------------
    Protected mFontName As String = Me.Font.FontFamily.Name
    ''' <summary>
    ''' At construction the monospace grid font is one point below this size, for example 9 at the
    ''' default of 10.
    ''' </summary>
    Protected mFontSize As Single = 10.0
    Protected mFont As New System.Drawing.Font(mFontName, mFontSize)
    Protected mBold As New System.Drawing.Font(mFont, FontStyle.Bold)
    Protected mCourier As New System.Drawing.Font("Courier New", mFontSize - 1)

    Public Property FontName() As String
        Get
            Return mFontName
        End Get
        Set(ByVal strFontName As String)
            ' All three fonts are rebuilt from the current name and size; grids that already
            ' received the monospace font keep the font object they were given.
            mFontName = strFontName
            mFont = New System.Drawing.Font(mFontName, mFontSize)
            mBold = New System.Drawing.Font(mFont, FontStyle.Bold)
            mCourier = New System.Drawing.Font("Courier New", mFontSize)
        End Set
    End Property

    Public Property FontSize() As Single
        Get
            Return mFontSize
        End Get
        Set(ByVal sngFontSize As Single)
            ' Rebuilds the fonts the same way as the FontName setter, here with the new size.
            mFontSize = sngFontSize
            mFont = New System.Drawing.Font(mFontName, mFontSize)
            mBold = New System.Drawing.Font(mFont, FontStyle.Bold)
            mCourier = New System.Drawing.Font("Courier New", mFontSize)
        End Set
    End Property

    ''' <summary>
    ''' Needs mNodeL and mNodeR set beforehand, since it reflects over their types; SelectedCell
    ''' sets them before calling here.
    ''' </summary>
    Private Sub InitCellViewer()
        If mCell Is Nothing Then
            mMassTable = New DataTable()
        Else
            ' The table is named after the cell's text form when a cell is present.
            mMassTable = New DataTable(mCell.ToString)
        End If
        mMassTable.Columns.Add(sF, GetType(System.Double))

        mMassTable.Columns.Add(dFdV1, GetType(System.Double))
        mMassTable.Columns.Add(dFdV2, GetType(System.Double))
        mMassTable.Columns.Add(dFdV3, GetType(System.Double))
        mMassTable.Columns.Add(dFdV4, GetType(System.Double))
        mMassTable.Columns.Add(dFdV5, GetType(System.Double))

        ' Binding before the column loop lets the grid create its columns from the table, so the
        ' loop below can style them.
        MassGridView.DataSource = mMassTable
        MassGridView.AllowUserToAddRows = False
        MassGridView.AllowUserToDeleteRows = False
        MassGridView.AllowUserToOrderColumns = False
        MassGridView.AllowUserToResizeRows = False
        MassGridView.AllowUserToResizeColumns = False
        MassGridView.Font = mCourier

        Dim C As DataGridViewColumn
        For Each C In MassGridView.Columns
            C.ReadOnly = True
            C.Width = ColumnWidth
            C.DefaultCellStyle.Format = OutputFormat
            C.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        ' Four empty rows are created here so that UpdateUI can write to Rows(0) to Rows(3) by
        ' index without adding rows.
        Dim Row As DataRow
        For I As Integer = 1 To 4
            Row = mMassTable.NewRow()
            mMassTable.Rows.Add(Row)
        Next
        MassGridView.DataSource = mMassTable

        If mCell Is Nothing Then
            mMomentumTable = New DataTable()
        Else
            mMomentumTable = New DataTable(SelectedCell.ToString)
        End If
        mMomentumTable.Columns.Add(sF, GetType(System.Double))

        mMomentumTable.Columns.Add(dFdV1, GetType(System.Double))
        mMomentumTable.Columns.Add(dFdV2, GetType(System.Double))
        mMomentumTable.Columns.Add(dFdV3, GetType(System.Double))
        mMomentumTable.Columns.Add(dFdV4, GetType(System.Double))
        mMomentumTable.Columns.Add(dFdV5, GetType(System.Double))

        MomentumGridView.DataSource = mMomentumTable
        MomentumGridView.AllowUserToAddRows = False
        MomentumGridView.AllowUserToDeleteRows = False
        MomentumGridView.AllowUserToOrderColumns = False
        MomentumGridView.AllowUserToResizeRows = False
        MomentumGridView.AllowUserToResizeColumns = False
        MomentumGridView.Font = mCourier

        For Each C In MomentumGridView.Columns
            C.ReadOnly = True
            C.Width = ColumnWidth
            C.DefaultCellStyle.Format = OutputFormat
            C.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        ' Five empty rows, one for each of equations 5 to 9; UpdateUI reaches them as Rows(Num -
        ' 5).
        For I As Integer = 5 To 9
            Row = mMomentumTable.NewRow()
            mMomentumTable.Rows.Add(Row)
        Next
        MomentumGridView.DataSource = mMomentumTable


        'Setup Property table

        mPropTable = New DataTable()
        mPropTable.Columns.Add("Property", GetType(System.String))
        mPropTable.Columns.Add("Access", GetType(System.String))
        mPropTable.Columns.Add("Type", GetType(System.String))
        mPropTable.Columns.Add("Node L", GetType(System.String))
        mPropTable.Columns.Add("Node R", GetType(System.String))

        ' Both public and non-public instance properties are collected, so private node state also
        ' appears in the grid.
        Dim t As Type = mNodeL.GetType
        mNodeLProperties = t.GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)

        t = mNodeR.GetType
        mNodeRProperties = t.GetProperties(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)

        Dim PropertyRow As DataRow
        Dim pi As PropertyInfo
        Dim mi As MethodInfo
        Dim sPropertyName As String
        Dim bReadOnly As Boolean
        Dim bWriteOnly As Boolean
        Dim bReadWrite As Boolean

        ' Only the left node's properties create rows; the Type column comes from the runtime type
        ' of the left node's value, and UpdateUI later writes both node columns into these rows.
        For Each pi In mNodeLProperties
            PropertyRow = mPropTable.NewRow()
            sPropertyName = pi.Name
            PropertyRow("Property") = sPropertyName
            bReadOnly = pi.CanRead And Not pi.CanWrite
            bWriteOnly = pi.CanWrite And Not pi.CanRead
            bReadWrite = Not (bReadOnly Or bWriteOnly)
            If bReadOnly Then
                PropertyRow("Access") = "ro"
            ElseIf bWriteOnly Then
                PropertyRow("Access") = "wo"
            Else
                PropertyRow("Access") = "rw"
            End If
            ' Passing True also returns non-public getters; a write-only property has no getter
            ' and gets no row.
            mi = pi.GetGetMethod(True)
            If Not mi Is Nothing Then
                Try
                    ' Properties that need index arguments, or whose getters throw, raise an
                    ' exception that the empty Catch absorbs, so they get no row; a Nothing value
                    ' also adds no row.
                    Dim oRet As Object = mi.Invoke(mNodeL, Nothing)
                    If Not oRet Is Nothing Then
                        If oRet.GetType Is GetType(Double) Then
                            Dim dblValue As Double = oRet
                            PropertyRow("Type") = "Double"
                        ElseIf oRet.GetType Is GetType(Single) Then
                            Dim sngValue As Single = oRet
                            PropertyRow("Type") = "Single"
                        ElseIf oRet.GetType Is GetType(Integer) Then
                            Dim intValue As Integer = oRet
                            PropertyRow("Type") = "Integer"
                        ElseIf oRet.GetType Is GetType(Boolean) Then
                            Dim blnValue As Boolean = oRet
                            PropertyRow("Type") = "Boolean"
                        ElseIf oRet.GetType Is GetType(Node) Then
                            'Execution should never get here; but if this object is a Node then ignore it.
                            Continue For
                        Else
                            ' Every runtime type not matched above, such as a string or an enum,
                            ' is labelled Enum.
                            PropertyRow("Type") = "Enum"
                        End If
                        mPropTable.Rows.Add(PropertyRow)
                    End If
                Catch ex As Exception

                End Try
            End If
        Next

        ' The node grid gets the same protections as the equation grids but keeps its own fixed
        ' column widths.
        NodeGridView.DataSource = mPropTable
        NodeGridView.AllowUserToAddRows = False
        NodeGridView.AllowUserToDeleteRows = False
        NodeGridView.AllowUserToOrderColumns = False
        NodeGridView.AllowUserToResizeRows = False
        NodeGridView.AllowUserToResizeColumns = False
        NodeGridView.Font = mCourier

        C = NodeGridView.Columns("Property")
        C.ReadOnly = True
        C.Width = 102
        C.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

        C = NodeGridView.Columns("Access")
        C.ReadOnly = True
        C.Width = 56
        C.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

        C = NodeGridView.Columns("Type")
        C.ReadOnly = True
        C.Width = 60
        C.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

        ' Node values are right-aligned so numbers in the two value columns line up.
        C = NodeGridView.Columns("Node L")
        C.ReadOnly = True
        C.Width = 86
        C.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        C = NodeGridView.Columns("Node R")
        C.ReadOnly = True
        C.Width = 86
        C.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    End Sub

    ''' <summary>
    ''' Rewrites every label and table value from the current cell, so it can be called again to
    ''' refresh the display after the cell's values change.
    ''' </summary>
    Friend Sub UpdateUI()

        If mCell Is Nothing Then
            Exit Sub
        End If

        'Declare objects to hold stream, timestep, and cell information
        Dim oStream As Stream
        Dim oTimestep As Timestep

        'Setup form
        Dim strFormText As String = sCellViewer
        Dim iStreamNo As Integer
        Dim iIteration As Integer
        Dim iStreamCellNo As Integer
        Dim iTimestepNo As Integer
        Dim iTimestepCell As Integer
        Dim Num As Integer = 0

        ' The timestep is used without a null check in both caption branches below, so a cell is
        ' expected to always have one.
        oTimestep = mCell.Timestep()
        oStream = mCell.Stream

        ' Produces captions such as "SRFR Diagnostics Cell Viewer (Timestep #12; Cell #3)" without
        ' a stream, or with " (Stream #1; Iteration #4; Cell #2)" appended when a stream is
        ' present.
        If oStream Is Nothing Then
            strFormText = strFormText & " ("
            strFormText = strFormText & "Timestep #" & oTimestep.TimestepNumber.ToString() & "; "
            strFormText = strFormText & "Cell #" & oTimestep.CellNumber(mCell).ToString
            strFormText = strFormText & ")"
        Else
            iStreamNo = oStream.StreamNo
            iIteration = oStream.IterationNumber
            iStreamCellNo = oStream.CellNumber(mCell)
            iTimestepNo = oTimestep.TimestepNumber
            iTimestepCell = oTimestep.CellNumber(mCell)

            ' A negative timestep cell number is replaced by the stream cell number plus the
            ' stream's KLB; for example stream cell 2 with KLB 5 gives timestep cell 7.
            If iTimestepCell < 0 Then
                iTimestepCell = iStreamCellNo + oStream.KLB
            End If

            '(Timestep #n; Cell #n) (Stream #n; Iteration #n; Cell #n)
            strFormText = strFormText & " ("
            strFormText = strFormText & "Timestep #" & iTimestepNo.ToString() & "; "
            strFormText = strFormText & "Cell #" & iTimestepCell.ToString
            strFormText = strFormText & ")"

            'Add space and left paren
            strFormText = strFormText & " ("
            strFormText = strFormText & "Stream #" & iStreamNo.ToString() & "; "
            strFormText = strFormText & "Iteration #" & iIteration.ToString() & "; "
            strFormText = strFormText & "Cell #" & iStreamCellNo.ToString
            strFormText = strFormText & ")"
        End If

        Me.Text = strFormText

        Dim sStatus As String = String.Empty

        If oStream Is Nothing Then
            sStatus = "Cell not within live Stream"

        Else
            ' A residual is out of limits only when its magnitude is strictly greater than the
            ' limit; with RCMAX 0.001, an RC of -0.002 fails and an RC of 0.001 passes.
            If oStream.RCMAX < Math.Abs(mCell.RC) Then
                sStatus = sStatus & "Mass Residual (RC) outside limits"
            End If
            If oStream.RMMAX < Math.Abs(mCell.RM) Then
                ' When both residuals fail, the two messages are joined with "; ".
                If sStatus <> String.Empty Then sStatus = sStatus & "; "
                sStatus = sStatus & "Momentum Residual (RM) outside limits"
            End If
            If sStatus = String.Empty Then sStatus = "Residuals within limits"
        End If

        StatusStripMsg.Text = sStatus


        'If cell didn't converge then set information 
        'bar, otherwise clear it
        If mCell.ErrCode = SrfrAPI.SrfrErrorCodes.NoError Then
            StatusStripErrCode.Visible = False
            StatusStripErrMsg.Visible = False

        Else
            StatusStripErrCode.Text = mCell.ErrCode.ToString()
            StatusStripErrCode.BackColor = Color.LightPink
            StatusStripErrCode.Visible = True

            StatusStripErrMsg.Text = mCell.ErrMsg
            StatusStripErrMsg.Visible = True
        End If

        With mCell
            ' The checks run in order and the first true flag sets the label, so a cell with
            ' several flags set is shown by the earliest match.
            If .IsAdvanceTipCell Then
                CellTypeValue.Text = "Tip - Advance"
            ElseIf .IsReadvanceTipCell Then
                CellTypeValue.Text = "Tip - Readvance"
            ElseIf .IsPenultimateCell Then
                CellTypeValue.Text = "Penultimate"
            ElseIf .IsInteriorFERCell Then
                CellTypeValue.Text = "FER"
            ElseIf .IsInteriorBERCell Then
                CellTypeValue.Text = "BER"
            ElseIf .IsInteriorCell Then
                CellTypeValue.Text = "Interior"
            Else
                CellTypeValue.Text = "???"
            End If
            CellTypeValue.Refresh()

            ' The time comes from the left node, and the step length is the left node's time minus
            ' J's time.
            Tvalue.Text = Utilities.HHMMSSFF(.L.T, 0)
            Tvalue.Refresh()

            DTvalue.Text = Utilities.HHMMSSFF(.L.T - .J.T, 0)
            DTvalue.Refresh()
        End With

        With mCell
            DXLRvalue.Text = Utilities.DistString(.DXLR(), 0)
            DXLRvalue.Refresh()

            AYAVLRvalue.Text = Utilities.FlowAreaString(.AYAVLR(), 0)
            AYAVLRvalue.Refresh()

            VYLRvalue.Text = Utilities.VolumeString(.VYLR(), 0)
            VYLRvalue.Refresh()

            AZAVLRvalue.Text = Utilities.FlowAreaString(.AZAVLR(), 0)
            AZAVLRvalue.Refresh()

            VZLRvalue.Text = Utilities.VolumeString(.VZLR(), 0)
            VZLRvalue.Refresh()

            DQLRvalue.Text = Utilities.FlowString(.DQLR(), 0)
            ' A zero or negative value is highlighted in yellow; positive values keep the normal
            ' background.
            If mCell.DQLR() <= 0 Then
                DQLRvalue.BackColor = Color.LightYellow
            Else
                DQLRvalue.BackColor = SystemColors.Control
            End If
            DQLRvalue.Refresh()

            QAVLRvalue.Text = Utilities.FlowString(.QAVLR(), 0)
            If mCell.QAVLR() <= 0 Then
                QAVLRvalue.BackColor = Color.LightYellow
            Else
                QAVLRvalue.BackColor = SystemColors.Control
            End If
            QAVLRvalue.Refresh()

            Dim sResult As String = Utilities.DepthString(.HLMHR(), 0)
            ' A minus sign is added when the value is negative but the formatted text lacks one;
            ' for example if the formatter gives "0.05" for -0.05, the text becomes "-0.05".
            If .HLMHR() < 0 And Not sResult(0) = "-"c Then
                sResult = "-" & sResult
            End If
            HLMHRvalue.Text = sResult
            HLMHRvalue.Refresh()

            CDLRvalue.Text = Utilities.EString(.CDLR(), 0)
            CDLRvalue.Refresh()

            PFLRvalue.Text = Utilities.EString(.PFLR(), 0)
            PFLRvalue.Refresh()

            DragLRvalue.Text = Utilities.EString(.DragLR(), 0)
            DragLRvalue.Refresh()

            THETAvalue.Text = mCell.SOLMOD.Theta.ToString
            THETAvalue.Refresh()

            FIAYLvalue.Text = mCell.PhiL.ToString
            FIAYLvalue.Refresh()

            FIAZLvalue.Text = .PhiAZL().ToString
            FIAZLvalue.Refresh()

            ' Without a stream there are no limits to compare against, so both residuals show NA,
            ' the limits are blank and the highlight colours are reset.
            If oStream Is Nothing Then
                RCvalue.Text = "NA"
                RCvalue.BackColor = SystemColors.Control
                RCvalue.Refresh()

                RCMAXvalue.Text = String.Empty
                RCMAXvalue.Refresh()

                RMvalue.Text = "NA"
                RMvalue.BackColor = SystemColors.Control
                RMvalue.Refresh()

                RMMAXvalue.Text = String.Empty
                RMMAXvalue.Refresh()
            Else
                RCvalue.Text = Utilities.FString(.RC, 0)
                ' Uses the same strict comparison as the status message, so the pink highlight and
                ' the status text always agree.
                If oStream.RCMAX < Math.Abs(.RC) Then
                    RCvalue.BackColor = Color.LightPink
                Else
                    RCvalue.BackColor = SystemColors.Control
                End If
                RCvalue.Refresh()

                ' The limit is shown in parentheses beside its residual.
                RCMAXvalue.Text = "(" & Utilities.FString(oStream.RCMAX, 0) & ")"
                RCMAXvalue.Refresh()

                RMvalue.Text = Utilities.FString(mCell.RM, 0)
                If oStream.RMMAX < Math.Abs(.RM) Then
                    RMvalue.BackColor = Color.LightPink
                Else
                    RMvalue.BackColor = SystemColors.Control
                End If
                RMvalue.Refresh()

                RMMAXvalue.Text = "(" & Utilities.FString(oStream.RMMAX, 0) & ")"
                RMMAXvalue.Refresh()
            End If
        End With

        ' Equation Num goes to row Num - 1; column 0 gets F(Num), and columns 1 to 5 get DFDV(Num,
        ' 1) to DFDV(Num, 5).
        For Num = 1 To 4
            Dim Row As DataRow = mMassTable.Rows(Num - 1)
            Row.Item(0) = mCell.F(Num)
            Row.Item(1) = mCell.DFDV(Num, 1)
            Row.Item(2) = mCell.DFDV(Num, 2)
            Row.Item(3) = mCell.DFDV(Num, 3)
            Row.Item(4) = mCell.DFDV(Num, 4)
            Row.Item(5) = mCell.DFDV(Num, 5)
        Next

        MassGridView.Refresh()

        ' The momentum equations are numbered 5 to 9 but are stored from row 0, so equation 7
        ' lands in row 2.
        For Num = 5 To 9
            Dim Row As DataRow = mMomentumTable.Rows(Num - 5)
            Row.Item(0) = mCell.F(Num)
            Row.Item(1) = mCell.DFDV(Num, 1)
            Row.Item(2) = mCell.DFDV(Num, 2)
            Row.Item(3) = mCell.DFDV(Num, 3)
            Row.Item(4) = mCell.DFDV(Num, 4)
            Row.Item(5) = mCell.DFDV(Num, 5)
        Next

        MomentumGridView.Refresh()

        ' Num counts rows and advances only when a property yields a non-Nothing value that is not
        ' a Node, the same rule InitCellViewer used to create rows. The rows stay aligned only
        ' while the same properties yield values, in the same order, as when the table was built.
        Dim oRetVal As Object = Nothing
        Num = 0

        For Each pi As PropertyInfo In mNodeLProperties
            Try
                ' A getter that throws, or a Num past the last row, raises an exception that the
                ' empty Catch absorbs; the property is skipped and Num does not advance.
                oRetVal = pi.GetValue(mNodeL, Nothing)
                If Not oRetVal Is Nothing Then
                    Dim PropertyRow As DataRow = mPropTable.Rows(Num)
                    If oRetVal.GetType Is GetType(Double) Then
                        Dim dblValue As Double = oRetVal
                        ' Floating-point values use the shared scientific format, integers and
                        ' booleans use ToString, and any other value, such as an enum, shows its
                        ' ToString text.
                        PropertyRow("Node L") = Format(dblValue, OutputFormat)
                    ElseIf oRetVal.GetType Is GetType(Single) Then
                        Dim sngValue As Single = oRetVal
                        PropertyRow("Node L") = Format(sngValue, OutputFormat)
                    ElseIf oRetVal.GetType Is GetType(Integer) Then
                        Dim intValue As Integer = oRetVal
                        PropertyRow("Node L") = intValue.ToString
                    ElseIf oRetVal.GetType Is GetType(Boolean) Then
                        Dim blnValue As Boolean = oRetVal
                        PropertyRow("Node L") = blnValue.ToString
                    ElseIf oRetVal.GetType Is GetType(Node) Then
                        'Execution should never get here; but if this object is a Node then ignore it.
                        Continue For
                    Else
                        PropertyRow("Node L") = oRetVal.ToString
                    End If
                    Num = Num + 1
                End If
            Catch ex As Exception
            End Try
        Next

        Num = 0

        ' Right-node values go into the rows named after the left node's properties, so a value
        ' lines up with its name only when the right node's properties yield values in the same
        ' sequence.
        For Each pi As PropertyInfo In mNodeRProperties
            Try
                oRetVal = pi.GetValue(mNodeR, Nothing)
                If Not oRetVal Is Nothing Then
                    Dim PropertyRow As DataRow = mPropTable.Rows(Num)
                    If oRetVal.GetType Is GetType(Double) Then
                        Dim dblValue As Double = oRetVal
                        PropertyRow("Node R") = Format(dblValue, OutputFormat)
                    ElseIf oRetVal.GetType Is GetType(Single) Then
                        Dim sngValue As Single = oRetVal
                        PropertyRow("Node R") = Format(sngValue, OutputFormat)
                    ElseIf oRetVal.GetType Is GetType(Integer) Then
                        Dim intValue As Integer = oRetVal
                        PropertyRow("Node R") = intValue.ToString
                    ElseIf oRetVal.GetType Is GetType(Boolean) Then
                        Dim blnValue As Boolean = oRetVal
                        PropertyRow("Node R") = blnValue.ToString
                    ElseIf oRetVal.GetType Is GetType(Node) Then
                        'Execution should never get here; but if this object is a Node then ignore it.
                        Continue For
                    Else
                        PropertyRow("Node R") = oRetVal.ToString
                    End If
                    Num = Num + 1
                End If
            Catch ex As Exception
            End Try
        Next

    End Sub

    Private Sub MyBase_Resize(ByVal sender As Object, ByVal e As EventArgs) _
            Handles MyBase.Resize

        ' Keeps the node grid sized to the panel whenever the form changes size.
        ResizeView()

    End Sub

    Private Sub ResizeView()

        Dim iHeight As Integer

        'Resize the NodeProperty GridView
        iHeight = CellViewerPanel.Height - NodeGridView.Location.Y - 20
        NodeGridView.Height = iHeight

    End Sub

    Private Sub PrevCellButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevCellButton.Click

        If mCell Is Nothing Then
            Exit Sub
        End If

        Dim oPrevCell As Cell = Nothing
        Dim oStream As Stream = mCell.Stream

        ' The stream's neighbour is tried first; the timestep is asked only when there is no
        ' stream or the stream has no previous cell.
        If Not oStream Is Nothing Then
            oPrevCell = oStream.PrevCell(mCell)
        End If
        If oPrevCell Is Nothing Then
            Dim oTimestep As Timestep = mCell.Timestep()

            If Not oTimestep Is Nothing Then
                oPrevCell = oTimestep.PrevCell(mCell)
            End If
        End If

        If Not oPrevCell Is Nothing Then
            ' Setting the property runs UpdateUI for the new cell; the sibling and parent viewers
            ' are then moved to the same cell so all three stay in step.
            SelectedCell = oPrevCell
            If Not mStreamViewer Is Nothing Then
                mStreamViewer.SelectedCell = oPrevCell
            End If
            If Not mIrrigationViewer Is Nothing Then
                ' mCell already holds the new cell here, because the SelectedCell assignment above
                ' replaced it.
                mIrrigationViewer.DisplayCell(mCell)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirrors PrevCellButton_Click, asking for the next cell instead: the stream first, then the
    ''' timestep, then syncing the other viewers.
    ''' </summary>
    Private Sub NextCellButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextCellButton.Click

        If mCell Is Nothing Then
            Exit Sub
        End If

        Dim oNextCell As Cell = Nothing
        Dim oStream As Stream = mCell.Stream

        If Not oStream Is Nothing Then
            oNextCell = oStream.NextCell(mCell)
        End If
        If oNextCell Is Nothing Then
            Dim oTimestep As Timestep = mCell.Timestep()

            If Not oTimestep Is Nothing Then
                oNextCell = oTimestep.NextCell(mCell)
            End If
        End If

        If Not oNextCell Is Nothing Then
            ' When neither the stream nor the timestep has a next cell, the selection stays on the
            ' current cell.
            SelectedCell = oNextCell
            If Not mStreamViewer Is Nothing Then
                mStreamViewer.SelectedCell = oNextCell
            End If
            If Not mIrrigationViewer Is Nothing Then
                mIrrigationViewer.DisplayCell(mCell)
            End If
        End If

    End Sub

End Class
