' Shows the table held by a PropertyNode's DataTableParameter in a Windows Forms DataGrid, in
' display units. The user can edit cells, insert, delete and clear rows, import and export text
' files, and copy and paste; accepted changes are written back to the property in SI units. Data
' flows from GetSiDataTable through GetDisplayDataTable into mDisplayDataTable, which UpdateUI
' binds through a DataView and a newly built DataGridTableStyle. Cell edits come back through
' mDisplayDataTable_ColumnChanged or the combo box handler, while row operations build an SI table
' and pass it to SaveDataTable. Until LinkToModel supplies a property, UpdateUI returns at once,
' and the flags mUpdatingUI, mSettingCurrentCell and mAdjustingColumnSizes stop handlers from
' reacting while the control changes the table, the current cell or the column widths itself.
Imports System.IO

Public Class ctl_DataTableParameter
	Inherits System.Windows.Forms.DataGrid

#Region "Local Properties "

	''' <summary>
	''' Store node set by LinkToModel; when it is not Nothing, saves call MarkForUndo on it with a
	''' reason text before writing the parameter, and when it is Nothing the undo mark is skipped.
	''' </summary>
	Protected mMyStore As ObjectNode = Nothing
	''' <summary>
	''' Property whose DataTableParameter holds the table in SI units; declared WithEvents so its
	''' PropertyChanged event reaches UpdateProperty_Handler. Many methods use it without a Nothing
	''' check, so LinkToModel has to supply it before the grid is used.
	''' </summary>
	Protected WithEvents mProperty As PropertyNode = Nothing
	''' <summary>
	''' Display-unit table currently bound to the grid; UpdateUI replaces it on every rebuild and
	''' moves the ColumnChanged handler from the old table to the new one by hand.
	''' </summary>
	Protected WithEvents mDisplayDataTable As DataTable
	''' <summary>
	''' True while SetCurrentCell moves the current cell, so that mDisplayDataTable_ColumnChanged
	''' ignores column changes raised during the move instead of saving them.
	''' </summary>
	Private mSettingCurrentCell As Boolean = False
    ''' <summary>
    ''' Shared units system; its UpdateUnits event calls UpdateUI, so the bound table is rebuilt and
    ''' reconverted into the newly chosen display units.
    ''' </summary>
    Protected WithEvents mUnitsSystem As UnitsSystem = UnitsSystem.Instance
	Protected mTranslator As Translator = Translator.Instance
	Protected mDataView As DataView
	Protected mTableStyle As DataGridTableStyle
	''' <summary>
	''' The grid's own vertical scroll bar. Its VisibleChanged event triggers a rebuild, and
	''' ClientWidth subtracts the width captured on the next line while the bar is visible.
	''' </summary>
	Protected WithEvents mVertScrollBar As ScrollBar = VertScrollBar
	Protected mVertScrollBarWidth As Integer = VertScrollBar.Width
	''' <summary>
	''' Drop-down hosted inside a column's text box editor when that column has a selection list
	''' (see OnCurrentCellChanged).
	''' </summary>
	Protected WithEvents mComboBox As New ComboBox
	''' <summary>
	''' Value of the current cell when the combo box was filled; the combo handler compares the new
	''' choice against it to skip saving an unchanged value.
	''' </summary>
	Protected mCellData As Object
	''' <summary>
	''' True while column widths are set in code, so DataGridTextBoxColumn_WidthChanged treats only
	''' widths changed while it is False as user resizes.
	''' </summary>
	Protected mAdjustingColumnSizes As Boolean = False
    Protected mAdjustedForVertScrollBar As Boolean = False
    Protected mTableReadonly As Boolean = False
	''' <summary>
	''' Last known current row and column. RowChanged and ColumnChanged are raised when these values
	''' change, and the row becomes -1 after the last row is deleted.
	''' </summary>
	Protected mRowSelected As Integer = 0
	Protected mColSelected As Integer = 0
	' First Column Minimum, First Column Maximum
	' Second Column Minimum, Second Column Maximum
	' First Column Increases, Second Column Increases
	Protected mMinRows As Integer = 0
    Protected mMaxRows As Integer = 50
	''' <summary>
	''' With AllRowsFixed, the menus offer only copy and paste. With FirstRowFixed, row 0 cannot be
	''' deleted or have a row inserted before it, its first cell is read-only, and import or paste
	''' must keep its first value within 0.001.
	''' </summary>
	Protected mAllRowsFixed As Boolean = False
	Protected mFirstRowFixed As Boolean = True
	''' <summary>
	''' Column bounds in SI units; the *Display properties convert them for the display table. A
	''' maximum of Double.MaxValue is treated as unbounded by InsertNRowsAfter.
	''' </summary>
	Protected mFirstColumnMinimum As Double = 0
	Protected mFirstColumnMaximum As Double = Double.MaxValue
	Protected mSecondColumnMinimum As Double = 0
	Protected mSecondColumnMaximum As Double = Double.MaxValue
	''' <summary>
	''' Read by ColumnErrors: when True, each later value in that column may not be smaller than the
	''' value before it.
	''' </summary>
	Protected mFirstColumnIncreases As Boolean = True
	Protected mSecondColumnIncreases As Boolean = False

    ' Column Mapping Name
	Protected mReadonlyColumns As New ArrayList
    ''' <summary>
    ''' SI headings of hidden columns; UpdateUI keeps these columns in the table style but shrinks
    ''' them to 1 pixel wide.
    ''' </summary>
    Protected mHiddenColumns As New ArrayList
    ' Column Mapping Name, selection array. Keep as object to allow various types.
    Protected mSelectionColumns As New ArrayList
    ''' <summary>
    ''' When True, PreSaveAction is raised before saves, and a handler can cancel the save by
    ''' clearing its ByRef flag.
    ''' </summary>
    Protected mEnableSaveActions As Boolean = False

    ' Translation
    Protected mBaseText As String = String.Empty
    ''' <summary>
    ''' Last caption assigned in native language, plus the accessible name and description captured
    ''' at the first caption assignment; StopTranslation restores these.
    ''' </summary>
    Protected mNativeText As String = String.Empty
    Protected mNativeAccName As String = String.Empty
    Protected mNativeAccDesc As String = String.Empty

    ''' <summary>
    ''' Set while UpdateUI rebuilds the binding, so a nested UpdateUI call (for example from the
    ''' scroll bar becoming visible) and ColumnChanged events raised during the rebuild are ignored.
    ''' </summary>
    Protected mUpdatingUI As Boolean = False

#End Region

    ''' <summary>
    ''' InitializeComponent must run first, because InitializeDataTableControl reads HeaderFont. As
    ''' the call is made from this constructor, derived overrides of the hook run before the derived
    ''' class's own field initializers.
    ''' </summary>
    Public Sub New()
        ' Initialize the component
        Me.InitializeComponent()
        ' initialize the rest
        Call Me.InitializeDataTableControl()
    End Sub

#Region "Accessors"

    ''' <summary>
    ''' In the shown code, this flag only disables menu entries; it does not make the grid cells
    ''' read-only.
    ''' </summary>
    Public Property TableReadonly() As Boolean
        Get
            Return mTableReadonly
        End Get
        Set(ByVal Value As Boolean)
            mTableReadonly = Value
        End Set
    End Property
    ''' <summary>
    ''' Index of the last selected row; it can be -1 after the table is emptied or after a right
    ''' click outside the rows.
    ''' </summary>
    Public ReadOnly Property RowSelected() As Integer
        Get
            Return mRowSelected
        End Get
    End Property
    Public ReadOnly Property ColumnSelected() As Integer
        Get
            Return mColSelected
        End Get
    End Property
    ''' <summary>
    ''' Negative values are ignored, so the limit keeps its previous value.
    ''' </summary>
    Public Property MinRows() As Integer
        Get
            Return mMinRows
        End Get
        Set(ByVal Value As Integer)
            If 0 <= Value Then mMinRows = Value
        End Set
    End Property
    ''' <summary>
    ''' Negative values are ignored. Insert menus disable once the displayed row count reaches this
    ''' value.
    ''' </summary>
    Public Property MaxRows() As Integer
        Get
            Return mMaxRows
        End Get
        Set(ByVal Value As Integer)
            If 0 <= Value Then mMaxRows = Value
        End Set
    End Property
    Public Property AllRowsFixed() As Boolean
        Get
            Return mAllRowsFixed
        End Get
        Set(ByVal Value As Boolean)
            mAllRowsFixed = Value
        End Set
    End Property
    Public Property FirstRowFixed() As Boolean
        Get
            Return mFirstRowFixed
        End Get
        Set(ByVal Value As Boolean)
            mFirstRowFixed = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting the bound re-runs the column 0 check in display units, so the ErrorProvider reflects
    ''' the new limit immediately. The same applies to the next three setters for their columns.
    ''' </summary>
    Public Property FirstColumnMinimum() As Double
        Get
            Return mFirstColumnMinimum
        End Get
        Set(ByVal Value As Double)
            mFirstColumnMinimum = Value
            If Me.mDisplayDataTable IsNot Nothing Then
                Me.ColumnErrors(mDisplayDataTable, 0, Me.FirstColumnMinimumDisplay, Me.FirstColumnMaximumDisplay)
            End If
        End Set
    End Property
    Public Property FirstColumnMaximum() As Double
        Get
            Return mFirstColumnMaximum
        End Get
        Set(ByVal Value As Double)
            mFirstColumnMaximum = Value
            If Me.mDisplayDataTable IsNot Nothing Then
                Me.ColumnErrors(mDisplayDataTable, 0, Me.FirstColumnMinimumDisplay, Me.FirstColumnMaximumDisplay)
            End If
        End Set
    End Property
    Public Property SecondColumnMinimum() As Double
        Get
            Return mSecondColumnMinimum
        End Get
        Set(ByVal Value As Double)
            mSecondColumnMinimum = Value
            If Me.mDisplayDataTable IsNot Nothing Then
                Me.ColumnErrors(mDisplayDataTable, 1, Me.SecondColumnMinimumDisplay, Me.SecondColumnMaximumDisplay)
            End If
        End Set
    End Property
    Public Property SecondColumnMaximum() As Double
        Get
            Return mSecondColumnMaximum
        End Get
        Set(ByVal Value As Double)
            mSecondColumnMaximum = Value
            If Me.mDisplayDataTable IsNot Nothing Then
                Me.ColumnErrors(mDisplayDataTable, 1, Me.SecondColumnMinimumDisplay, Me.SecondColumnMaximumDisplay)
            End If
        End Set
    End Property
    Public Property FirstColumnIncreases() As Boolean
        Get
            Return mFirstColumnIncreases
        End Get
        Set(ByVal Value As Boolean)
            mFirstColumnIncreases = Value
        End Set
    End Property
    Public Property SecondColumnIncreases() As Boolean
        Get
            Return mSecondColumnIncreases
        End Get
        Set(ByVal Value As Boolean)
            mSecondColumnIncreases = Value
        End Set
    End Property
    ' Column limits in display units
    Protected ReadOnly Property FirstColumnMinimumDisplay() As Double
        Get
            If Me.mDisplayDataTable IsNot Nothing AndAlso 0 < Me.mDisplayDataTable.Columns.Count Then
                Dim valueDisplay As Double
                Dim units As UnitsDefinition.Units = UnitsDefinition.HeadingUnits(Me.mDisplayDataTable.Columns(0).ColumnName)
                valueDisplay = UnitsDefinition.UnitValue(Me.FirstColumnMinimum, units)
                Return valueDisplay
            End If
            Return Double.NaN
        End Get
    End Property
    Protected ReadOnly Property FirstColumnMaximumDisplay() As Double
        Get
            If Me.mDisplayDataTable IsNot Nothing AndAlso 0 < Me.mDisplayDataTable.Columns.Count Then
                Dim valueDisplay As Double
                Dim units As UnitsDefinition.Units = UnitsDefinition.HeadingUnits(Me.mDisplayDataTable.Columns(0).ColumnName)
                valueDisplay = UnitsDefinition.UnitValue(Me.FirstColumnMaximum, units)
                Return valueDisplay
            End If
            Return Double.NaN
        End Get
    End Property
    ''' <summary>
    ''' Column 1's bounds need at least two columns; with one column this returns NaN, which
    ''' disables the check as above.
    ''' </summary>
    Protected ReadOnly Property SecondColumnMinimumDisplay() As Double
        Get
            If Me.mDisplayDataTable IsNot Nothing AndAlso 1 < Me.mDisplayDataTable.Columns.Count Then
                Dim valueDisplay As Double
                Dim units As UnitsDefinition.Units = UnitsDefinition.HeadingUnits(Me.mDisplayDataTable.Columns(1).ColumnName)
                valueDisplay = UnitsDefinition.UnitValue(Me.SecondColumnMinimum, units)
                Return valueDisplay
            End If
            Return Double.NaN
        End Get
    End Property
    Protected ReadOnly Property SecondColumnMaximumDisplay() As Double
        Get
            If Me.mDisplayDataTable IsNot Nothing AndAlso 1 < Me.mDisplayDataTable.Columns.Count Then
                Dim valueDisplay As Double
                Dim units As UnitsDefinition.Units = UnitsDefinition.HeadingUnits(Me.mDisplayDataTable.Columns(1).ColumnName)
                valueDisplay = UnitsDefinition.UnitValue(Me.SecondColumnMaximum, units)
                Return valueDisplay
            End If
            Return Double.NaN
        End Get
    End Property

    ' Set ReadonlyColumn by Column Mapping Name
    ' Is this column read only
    Default Public Property ReadonlyColumn(ByVal _columnName As String) As Boolean
        Get
            _columnName = UnitsDefinition.SiHeading(_columnName)
            Dim r As String
            For Each r In Me.mReadonlyColumns
                If r = _columnName Then
                    Return True
                End If
            Next
            Return False
        End Get
        Set(ByVal Value As Boolean)
            ' Adds only when absent, so the list holds no duplicates; clearing removes the single
            ' stored entry.
            _columnName = UnitsDefinition.SiHeading(_columnName)
            If Value Then
                If Me.ReadonlyColumn(_columnName) = False Then Me.mReadonlyColumns.Add(_columnName)
            Else
                If Me.ReadonlyColumn(_columnName) = True Then Me.mReadonlyColumns.Remove(_columnName)
            End If
        End Set
    End Property

    ' Set HiddenColumn by Column Mapping Name
    ' Is this column hidden
    Public Property HiddenColumn(ByVal _columnName As String) As Boolean
        Get
			' Matching is on the SI heading, as in ReadonlyColumn; the setter below likewise keeps
			' at most one entry per heading.
			_columnName = UnitsDefinition.SiHeading(_columnName)
			Dim displayName As String = UnitsDefinition.SiHeading(_columnName)
			Dim h As String
            For Each h In Me.mHiddenColumns
                If h = displayName Then
                    Return True
                End If
            Next
            Return False
		End Get
		Set(ByVal Value As Boolean)
			' Display name and mapping name
			_columnName = UnitsDefinition.SiHeading(_columnName)
			If Value Then
                If Me.HiddenColumn(_columnName) = False Then Me.mHiddenColumns.Add(_columnName)
			Else
                If Me.HiddenColumn(_columnName) = True Then Me.mHiddenColumns.Remove(_columnName)
			End If
		End Set
	End Property

    ' Set SelectionColumn by Column Mapping Name
    ' Does this column have a pick list
    Public Property SelectionColumn(ByVal _columnName As String) As Object()
        Get
			' Walks the even indices of the pair list and returns the choices that follow the
			' matching heading, or Nothing when the column has no list.
			_columnName = UnitsDefinition.SiHeading(_columnName)
			Dim i As Integer
            For i = 0 To Me.mSelectionColumns.Count - 1 Step 2
                Dim columnName As String = CType(Me.mSelectionColumns(i), String)
                If columnName = _columnName Then
                    Return CType(Me.mSelectionColumns(i + 1), Object())
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal Value As Object())
			_columnName = UnitsDefinition.SiHeading(_columnName)
			' An existing list for the same column is kept unchanged; to replace it, set Nothing
			' first and then the new array.
			If Value IsNot Nothing Then
                Dim current As Object() = Me.SelectionColumn(_columnName)
                If current Is Nothing Then        ' Add Column Style
                    Me.mSelectionColumns.Add(_columnName)
                    Me.mSelectionColumns.Add(Value)
                End If
            Else
                Dim cw As Object()
                Dim i As Integer
                ' Setting Nothing removes the pair. The array goes first; the heading is then
                ' removed by value, and the first equal string is the one at index i because
                ' earlier even entries did not match.
                For i = 0 To Me.mSelectionColumns.Count - 2 Step 2
                    Dim columnName As String = CType(Me.mSelectionColumns(i), String)
                    If columnName = _columnName Then
                        cw = CType(Me.mSelectionColumns(i + 1), Object())     ' Stored as (string, object() )
                        Me.mSelectionColumns.Remove(cw)
                        Me.mSelectionColumns.Remove(_columnName)
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property
#End Region

#Region " Public Methods "

    ' Save actions when locking or unlocking Cells is enabled when TRUE
    Public Property EnableSaveActions() As Boolean
        Get
            ' Flag read by SaveDataTable and mDisplayDataTable_ColumnChanged to decide whether
            ' PreSaveAction is raised.
            Return mEnableSaveActions
        End Get
        Set(ByVal Value As Boolean)
            mEnableSaveActions = Value

        End Set
    End Property
    ' Text translation support
    Public ReadOnly Property BaseText() As String
        Get
            Return mBaseText
        End Get
    End Property
    Public ReadOnly Property NativeText() As String
        Get
            Return mNativeText
        End Get
    End Property
    Public ReadOnly Property NativeAccName() As String
        Get
            Return mNativeAccName
        End Get
    End Property
    Public ReadOnly Property NativeAccDesc() As String
        Get
            Return mNativeAccDesc
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base caption. The first assignment records the base text and the native
    ''' accessible strings without translating. Later ones replace the first occurrence of the base
    ''' text with its translation; for example, with base "Flow", the value "Flow (2)" becomes the
    ''' translation of "Flow" followed by " (2)". A value that lacks the base text is shown
    ''' unchanged.
    ''' </summary>
    Public Overloads Property CaptionText() As String
        Get
            Return MyBase.CaptionText
        End Get
        Set(ByVal Value As String)
            ' Save it
            mNativeText = Value
            ' Then update
            Dim translatedText As String = Value
            If mBaseText = String.Empty Then
                mBaseText = Value
                mNativeAccName = Me.AccessibleName
                mNativeAccDesc = Me.AccessibleDescription
            Else
                ' Find and replace using locations in mNativeText which was
                ' set to Value above.
                Dim i As Integer = If(mNativeText Is Nothing, -1, mNativeText.IndexOf(mBaseText))
                If 0 <= i Then
                    Dim s1 As String = mNativeText.Substring(0, i)
                    Dim s2 As String = Translator.Instance.TranslateText(Me, mBaseText)
                    Dim s3 As String = mNativeText.Substring(i + mBaseText.Length)
                    translatedText = s1 + s2 + s3
                End If
            End If
            ' set the caption text
            MyBase.CaptionText = translatedText
        End Set
    End Property
    ''' <summary>
    ''' Reassigning the stored native caption through the shadowing setter reapplies the
    ''' translation; the accessible strings are translated from their native values captured at the
    ''' first caption assignment.
    ''' </summary>
    Public Sub StartTranslation()
        ' Translate the CaptionText
        Me.CaptionText = mNativeText
        ' Translate the AccessibleName
        Dim accName As String
        Dim accDesc As String
        Dim myTranslator As Translator = Translator.Instance
        accName = myTranslator.TranslateAccName(Me, mNativeAccName)
        Me.AccessibleName = accName
        accDesc = myTranslator.TranslateAccDesc(Me, mNativeAccDesc)
        Me.AccessibleDescription = accDesc

        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Writes MyBase.CaptionText directly, bypassing the translating setter, so the untranslated
    ''' caption appears.
    ''' </summary>
    Public Sub StopTranslation()
        ' Present the native caption text
        MyBase.CaptionText = mNativeText
        ' Present the native Accessible Properties
        Me.AccessibleName = mNativeAccName
        Me.AccessibleDescription = mNativeAccDesc

        Me.Refresh()
    End Sub
    ' Set local properties and other properties that the derived classes might want to change
    Protected Overridable Sub InitializeDataTableControl()
        ' Title style
        Dim captionFont As Font = Me.HeaderFont
        Dim captionSize As Single = captionFont.Size
        Dim captionFontNew As New Font(captionFont.Name, (captionSize * 2))
        Me.HeaderFont = captionFontNew

    End Sub
    ''' <summary>
    ''' Assigning the WithEvents field attaches PropertyChanged to UpdateProperty_Handler, and the
    ''' cleared styles are rebuilt by the next UpdateUI. When _property is Nothing, only the store
    ''' changes and any previous property stays linked.
    ''' </summary>
    Public Overridable Sub LinkToModel(ByVal _myDataStore As ObjectNode, ByVal _property As PropertyNode)
        mMyStore = _myDataStore
        ' Attach to the property
        If _property IsNot Nothing Then
            Me.TableStyles.Clear()
            Me.mProperty = _property
        End If
    End Sub
    ''' <summary>
    ''' Only ValueChanged rebuilds the grid; when visible, the current cell saved in the parameter
    ''' is then restored.
    ''' </summary>
    Private Sub UpdateProperty_Handler(ByVal _reason As PropertyNode.Reasons) Handles mProperty.PropertyChanged
        If _reason = PropertyNode.Reasons.ValueChanged Then
            ' Update the UI
			Me.UpdateUI()
			If Me.Visible Then Me.SetCurrentCell(Me.mProperty.GetDataTableParameter.CurrentCell)
		End If
	End Sub
    Private Sub UnitsSystem_UpdateUnits(ByVal _reason As UnitsSystem.Reason) Handles mUnitsSystem.UpdateUnits
        Me.UpdateUI()
    End Sub
	''' <summary>
	''' Rebuilds the binding from the parameter: a new display table, DataView and table style, then
	''' column widths, the ColumnChanged handler and the bound checks. It is skipped without a
	''' property or while a rebuild is already running.
	''' </summary>
	Public Overridable Sub UpdateUI()
        If Me.mProperty Is Nothing Then Exit Sub
        If mUpdatingUI = False Then
            mUpdatingUI = True
            ' The handler leaves the old table before it is replaced, so later changes to the
            ' stale table do not save.
            If Me.mDisplayDataTable IsNot Nothing Then
                RemoveHandler Me.mDisplayDataTable.ColumnChanged, AddressOf mDisplayDataTable_ColumnChanged
            End If
            Me.mDisplayDataTable = Me.GetDisplayDataTable()
            ' The flag is reset before leaving so later updates are not blocked.
            If Me.mDisplayDataTable Is Nothing Then
                mUpdatingUI = False
                Exit Sub
            End If

            ' Rows cannot be added or deleted through the view, so row counts change through the
            ' menu operations, which enforce the limits; cell edits are allowed.
            Me.mDataView = New DataView(Me.mDisplayDataTable)
            mDataView.AllowDelete = False
            mDataView.AllowEdit = True
            mDataView.AllowNew = False
            Me.mTableStyle = New DataGridTableStyle
            mTableStyle.MappingName = Me.mDisplayDataTable.TableName
            ' Do not allow column sorting
            mTableStyle.AllowSorting = False
            Dim column As DataColumn
            For Each column In Me.mDisplayDataTable.Columns
                Dim cs As New DataGridTextBoxColumn
                cs.MappingName = column.ColumnName
                ' The format comes from the units in the heading, unless the column has a "Format"
                ' extended property holding a string, which wins.
                Dim units As UnitsDefinition.Units = UnitsDefinition.HeadingUnits(column.ColumnName)
                Dim formatString As String = UnitsDefinition.UnitsFormat(units)
                If column.ExtendedProperties.Contains("Format") Then
                    Dim o As Object = column.ExtendedProperties("Format")
                    If o.GetType Is GetType(String) Then
                        formatString = CType(o, String)
                    End If
                End If
                cs.Format = formatString
                ' Disable editing by setting ReadOnly to true
                If Me(column.ColumnName) Then cs.ReadOnly = True
                ' Is this column hidden
                If Me.HiddenColumn(column.ColumnName) Then
                    cs.Width = 1
                End If
                ' Add an asterisk for locked columns
                Dim columnHeading As String = column.ColumnName
                ' Moves the units part of a heading to a second line, so "Length (m)" shows as
                ' "Length " over "(m)". A "(" at index 0 is left in place.
                Dim index As Integer = columnHeading.IndexOf("(")
                If 0 < index Then
                    columnHeading = columnHeading.Substring(0, index) + _
                        (ControlChars.Lf + columnHeading.Substring(index))
                End If
                If cs.ReadOnly Then columnHeading = columnHeading + " *"
                cs.HeaderText = columnHeading
                ' Make sure resize a column does not break the display
                AddHandler cs.WidthChanged, AddressOf Me.DataGridTextBoxColumn_WidthChanged
                mTableStyle.GridColumnStyles.Add(cs)
            Next

            mAdjustingColumnSizes = True    ' Widths set by the binding below are not user resizes
            ' An open cell editor is aborted first: under Mono it would stay on screen with its old
            ' value once its column style is replaced.
            Me.CancelEditing()
            Me.TableStyles.Clear()
            Me.TableStyles.Add(mTableStyle)
            Me.DataSource = mDataView
            ' Width scaling runs after binding, and AdjustColumnWidths clears
            ' mAdjustingColumnSizes when it finishes.
            Me.AdjustColumnWidths()

            AddHandler mDisplayDataTable.ColumnChanged, AddressOf mDisplayDataTable_ColumnChanged

            ' Test for column data maximums and minimums
            If Not Me.ColumnErrors(mDisplayDataTable, 0, Me.FirstColumnMinimumDisplay, Me.FirstColumnMaximumDisplay) Then
                Me.ColumnErrors(mDisplayDataTable, 1, Me.SecondColumnMinimumDisplay, Me.SecondColumnMaximumDisplay)
            End If
            mUpdatingUI = False
        End If
    End Sub
    ''' <summary>
    ''' Imports a text file into the SI table, checks row count and bounds in SI units, and saves.
    ''' Row-count failures, a changed fixed first value, or a file without data stop without saving.
    ''' A bound or ordering error shows its message and the table is still saved.
    ''' </summary>
    Public Overridable Sub Import()
        Dim importDialog As New OpenFileDialog()
        importDialog.Filter = "txt files (*.txt)|*.txt"
        importDialog.RestoreDirectory = True
        Dim siTable As DataTable = Me.GetSiDataTable
        Dim capText As String
        ' A table without columns gives nothing to import, so no dialog is shown.
        If 0 < siTable.Columns.Count Then
            Dim msg1 As String = mTranslator.tImportError.Translated(0)
            Dim columnName As String = siTable.Columns(0).ColumnName
            Dim sr As StreamReader = Nothing
            Try
                ' An empty table accepts any file; a table with rows goes through the second
                ' branch, which also checks the fixed first value.
                If siTable.Rows.Count = 0 Then
                    ' Let the user select a file
                    If importDialog.ShowDialog() = DialogResult.OK Then
                        Dim filename As String = importDialog.FileName
                        If filename.Length > 0 Then
                            sr = New StreamReader(filename)
                            If sr IsNot Nothing Then

                                If (Utilities.ImportFromFile(siTable, sr)) Then
                                    If siTable.Rows.Count < Me.MinRows Then
                                        capText = mTranslator.tMinimumRowsDataRequiredIs.Translated(0) + " " + Me.MinRows.ToString
                                        MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                        Exit Sub
                                    ElseIf Me.MaxRows <= siTable.Rows.Count Then
                                        capText = mTranslator.tMaximumRowsDataAllowedIs.Translated(0) + " " + Me.MaxRows.ToString
                                        MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                        Exit Sub
                                    Else
                                        ' Raw SI bounds are used because siTable is in SI units;
                                        ' the message is read back from the ErrorProvider that
                                        ' ColumnErrors set.
                                        If Me.ColumnErrors(siTable, 0, Me.FirstColumnMinimum, Me.FirstColumnMaximum) Then
                                            capText = Me.ErrorProvider.GetError(Me)
                                            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                        ElseIf Me.ColumnErrors(siTable, 1, Me.SecondColumnMinimum, Me.SecondColumnMaximum) Then
                                            capText = Me.ErrorProvider.GetError(Me)
                                            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                        End If
                                    End If
                                    Me.SaveDataTable(siTable, mTranslator.tImportTable.Translated(0))
                                Else
                                    capText = mTranslator.tInvalidNoDataInFile.Translated(0)
                                    MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                    Exit Sub
                                End If
                                sr.Close()
                            End If
                        End If
                    End If
                Else
                    ' Look at the first and last column values to set the fill values
                    Dim rowFirst As DataRow = siTable.Rows(0)
                    Dim rowLast As DataRow = siTable.Rows(siTable.Rows.Count - 1)
                    Dim col1min As Double = CType(rowFirst.Item(0), Double)
                    Dim col1max As Double = CType(rowLast.Item(0), Double)
                    ' Let the user select a file
                    If importDialog.ShowDialog() = DialogResult.OK Then
                        Dim filename As String = importDialog.FileName
                        If filename.Length > 0 Then
                            sr = New StreamReader(filename)
                            If sr IsNot Nothing Then
                                If (Utilities.ImportFromFile(siTable, sr)) Then
                                    If FirstRowFixed Then
                                        ' Check first value to be sure its unchanged
                                        Dim rowFirstNew As DataRow = siTable.Rows(0)
                                        Dim col1new As Double = CType(rowFirstNew.Item(0), Double)
                                        ' Tolerance of 0.001 in SI units; with an old first value
                                        ' of 0, a new value of 0.0005 passes and 0.002 is
                                        ' rejected.
                                        If col1new < col1min - 0.001 Or col1min + 0.001 < col1new Then
                                            capText = columnName + ": " + mTranslator.tFirstValueColumnMustBe.Translated(0) + " " + col1min.ToString
                                            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                            Exit Sub
                                        End If
                                    End If
                                    If siTable.Rows.Count < Me.MinRows Then
                                        capText = mTranslator.tMinimumRowsDataRequiredIs.Translated(0) + " " + Me.MinRows.ToString
                                        MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                        Exit Sub
                                    ElseIf Me.MaxRows <= siTable.Rows.Count Then
                                        capText = mTranslator.tMaximumRowsDataAllowedIs.Translated(0) + " " + Me.MaxRows.ToString
                                        MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                        Exit Sub
                                    Else
                                        If Me.ColumnErrors(siTable, 0, Me.FirstColumnMinimum, Me.FirstColumnMaximum) Then
                                            capText = Me.ErrorProvider.GetError(Me)
                                            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                        ElseIf Me.ColumnErrors(siTable, 1, Me.SecondColumnMinimum, Me.SecondColumnMaximum) Then
                                            capText = Me.ErrorProvider.GetError(Me)
                                            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                        End If
                                    End If
                                    Me.SaveDataTable(siTable, mTranslator.tImportTable.Translated(0))
                                Else
                                    capText = mTranslator.tInvalidNoDataInFile.Translated(0)
                                    MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception    ' Error opening or reading stream
                capText = mTranslator.tIncompatibleNoDataOnClipboard.Translated(0)
                capText += ControlChars.Cr + ControlChars.Cr
                capText += ex.Message
                MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
            Finally
                If sr IsNot Nothing Then sr.Close()
            End Try       ' Error opening or reading stream

        End If
    End Sub
    ''' <summary>
    ''' Writes the bound table, so exported values are in display units, not SI; the writer is
    ''' closed in Finally even when writing fails.
    ''' </summary>
    Public Overridable Sub Export()
        Dim exportDialog As New SaveFileDialog()
        exportDialog.Filter = "txt files (*.txt)|*.txt"
        exportDialog.RestoreDirectory = True
        Dim msg1 As String = mTranslator.tExportError.Translated(0)
        Dim capText As String
        Dim sw As StreamWriter = Nothing
        Try
            If exportDialog.ShowDialog() = DialogResult.OK Then
                Dim filename As String = exportDialog.FileName
                If filename.Length > 0 Then
                    sw = New StreamWriter(filename)
                    If sw IsNot Nothing Then
                        Utilities.ExportToFile(Me.mDisplayDataTable, sw)
                    End If
                End If
            End If
        Catch ex As Exception    ' Error opening or writing stream
            capText = mTranslator.tErrorOpeningWritingFile.Translated(0)
            capText += ControlChars.Cr + ControlChars.Cr
            capText += ex.Message
            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
        Finally
            If sw IsNot Nothing Then sw.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Moves the current cell with mSettingCurrentCell set, raises RowChanged and ColumnChanged
    ''' when the position changes, then makes column 0 read-only on the fixed first cell or when
    ''' column 0 is read-only. It expects the table style built by UpdateUI to exist.
    ''' </summary>
    Protected Overridable Sub SetCurrentCell(ByVal _cell As DataGridCell)

        mSettingCurrentCell = True
        Me.CurrentCell = _cell
        If mRowSelected <> Me.CurrentCell.RowNumber Then
            mRowSelected = Me.CurrentCell.RowNumber
            RaiseEvent RowChanged()
        End If
        If mColSelected <> Me.CurrentCell.ColumnNumber Then
            mColSelected = Me.CurrentCell.ColumnNumber
            RaiseEvent ColumnChanged()
        End If
        If Not Me.mDisplayDataTable Is Nothing AndAlso 0 < Me.mDisplayDataTable.Columns.Count Then
            Dim columnName As String = Me.mDisplayDataTable.Columns(0).ColumnName
            If (Me.ColumnSelected = 0 And Me.RowSelected = 0 And Me.FirstRowFixed) Or (Me.ColumnSelected = 0 And Me.ReadonlyColumn(columnName)) Then
                Me.TableStyles(0).GridColumnStyles(0).ReadOnly = True
            Else : Me.TableStyles(0).GridColumnStyles(0).ReadOnly = False
            End If
        End If
        mSettingCurrentCell = False
    End Sub
    ''' <summary>
    ''' Deletes rows from the end, skipping row 0 when FirstRowFixed and stopping once MinRows rows
    ''' remain. With MinRows above 1, the last row is kept as well. For example, 5 rows with MinRows
    ''' 2 and a fixed first row start at row 3, remove rows 3, 2 and 1, and keep the original rows 0
    ''' and 4.
    ''' </summary>
    Protected Overridable Sub ClearDataTable()
        Dim siDataTable As DataTable = Me.GetSiDataTable
        Dim i As Integer
        If 1 < Me.mMinRows Then
            i = 2
        Else
            i = 1
        End If
        For row As Integer = siDataTable.Rows.Count - i To 0 Step -1
            If Me.FirstRowFixed And row = 0 Then
                Continue For
            ElseIf mMinRows >= siDataTable.Rows.Count Then
                Exit For
            Else : siDataTable.Rows.RemoveAt(row)
            End If
        Next
        Me.SaveDataTable(siDataTable, "Clear Table")
    End Sub
    ' Get the SI version of the data table in the parameter
    ' NOTES:
    '	Get the parameter data table in SI units
    '	There might not be a table so we must handle that
    '	Incompatible tables are ignored - empty table formed 
    ' Does not change mDisplayDataTable
    Protected Overridable Function GetSiDataTable() As DataTable
        If Me.mProperty IsNot Nothing Then
            Dim tableParam As DataTableParameter = Me.mProperty.GetDataTableParameter
            If tableParam IsNot Nothing Then
                Dim siDataTable As DataTable = tableParam.Value
                If siDataTable IsNot Nothing Then
                    If 0 < siDataTable.Columns.Count Then
                        If siDataTable.Columns(0).ColumnName = "#" Then
                            siDataTable.Columns.RemoveAt(0)
                        End If
                    End If
                Else
                    siDataTable = New DataTable
                End If
                Return siDataTable
            End If
        End If
        Return Nothing
    End Function
    ' Get the display version of the data table in the parameter
    ' Does not change mDisplayDataTable
    Protected Overridable Function GetDisplayDataTable() As DataTable
        Dim displayDataTable As DataTable = Me.GetSiDataTable
        Dim cs As DataColumn
        For Each cs In displayDataTable.Columns
        Next
        Call Utilities.ConvertDataTableToDisplayUnits(displayDataTable)
        Return displayDataTable
    End Function
#End Region

    ' PreSaveAction - after parameter changes
    '                 before saving it to the property
    ' Things to do here:
    '   convert the data table to SI units
    '   set the current cell
    '   set to read only
    ' If saving action succeeds, saveOK should be set to true
    ' All data in the parameter should use SI units as its internal representation
    Public Event PreSaveAction(ByVal _siDataTable As DataTable, ByRef _saveOK As Boolean)
    ' New value is read back
    Public Event ValueUpdated()
    ' Row or column changed
    Public Event RowChanged()
    Public Event ColumnChanged()

    ' Save the data table as a parameter
    ' Save the current cell state
    ' Raise the ValueUpdated event
    Protected Overridable Sub SaveDataTable(ByVal _siDataTable As DataTable, ByVal _reason As String)
        ' Captures the current cell before events run so it can be stored with the parameter and
        ' restored afterwards. The order is: PreSaveAction veto, undo mark, parameter write,
        ' SetParameter, ValueUpdated, then cell restore.
        Dim currentCell As DataGridCell = Me.CurrentCell
        Dim tableParam As DataTableParameter
        Dim saveOK As Boolean = True
        ' Do a preliminary save to set the current cell
        If Me.EnableSaveActions Then
            RaiseEvent PreSaveAction(_siDataTable, saveOK)
            If Not saveOK Then Exit Sub
        End If

        ' Mark the node for undo, and create new variable set
        ' and a new property set
        If mMyStore IsNot Nothing Then
            mMyStore.MarkForUndo(_reason)
        End If
        ' Unlike the cell-edit paths, events stay enabled around SetParameter here, so any
        ' PropertyChanged it raises reaches UpdateProperty_Handler and rebuilds the grid.
        tableParam = mProperty.GetDataTableParameter
        tableParam.Value = _siDataTable
        tableParam.Source = Globals.ValueSources.UserEntered
        tableParam.CurrentCell = currentCell

        ' Save the parameter and property
        mProperty.SetParameter(tableParam)

        RaiseEvent ValueUpdated()
        If Me.Visible Then Me.SetCurrentCell(tableParam.CurrentCell)
    End Sub
    ' Copy table data to the clipboard
    Public Sub CopyToClipboard()
        ' Copies the bound table, so clipboard values are in display units.
        Utilities.CopyToClipboard(mDisplayDataTable)
    End Sub
    ' Widths - get the control client widths and table widths
    ' note that these widths do not include the width of the row headers
    ' Get the smallest client width
    ' Control's parent might be a plain container - look for general container class
    Protected Function ClientWidth() As Integer
        Dim cw As Integer = Me.Width - 5
        If Me.Dock = DockStyle.Fill Then
            Dim ct As Control = Me.Parent
            If (ct.GetType() Is GetType(Panel)) Or ct.GetType.IsSubclassOf(GetType(Panel)) Then
                Dim pnl As Panel = CType(ct, Panel)
                cw = pnl.Width - 4
            ElseIf (ct.GetType() Is GetType(System.Windows.Forms.TabPage)) Or ct.GetType.IsSubclassOf(GetType(System.Windows.Forms.TabPage)) Then
                Dim tsp As System.Windows.Forms.TabPage = CType(ct, System.Windows.Forms.TabPage)
                cw = tsp.Width
            Else : cw = ct.Width
            End If
        End If
        If Me.mTableStyle.RowHeadersVisible Then cw = cw - Me.mTableStyle.RowHeaderWidth
        If Me.mVertScrollBar.Visible Then cw = cw - mVertScrollBarWidth
        Return cw
    End Function
    ' Calculate the total width of the visible columns
    Protected Function TotalColumnWidth() As Integer
        ' Sums every column style, including hidden columns at width 1.
        Dim w As Integer = 0
        Dim columnStyle As DataGridTextBoxColumn
        For Each columnStyle In Me.mTableStyle.GridColumnStyles
            w = w + columnStyle.Width
        Next
        Return w
    End Function
    ' Add extra columns width to one column
    Protected Sub ResetColumnWidth(ByVal _columnStyle As DataGridTextBoxColumn)
        mAdjustingColumnSizes = True
        ' Add in the Visible ScrollBarWidth if necessary
        Dim widthTable As Integer = Me.ClientWidth
        Dim totalWidth As Integer = Me.TotalColumnWidth
        _columnStyle.Width = _columnStyle.Width + (widthTable - totalWidth)
        mAdjustingColumnSizes = False
    End Sub
    ' Adjust the widths of all visible columns
    Protected Sub AdjustColumnWidths()
        mAdjustingColumnSizes = True
        ' Subtract out the Visible ScrollBarWidth if necessary
        Dim tableWidth As Integer = Me.ClientWidth
        Dim columnStyle As DataGridTextBoxColumn
        Dim totalWidth As Integer = Me.TotalColumnWidth
        Dim otherWidth As Integer = 0
        For Each columnStyle In Me.mTableStyle.GridColumnStyles
            columnStyle.Width = (columnStyle.Width * tableWidth) / totalWidth
            otherWidth = otherWidth + columnStyle.Width
        Next
        ' Add to the width of the edit column
        If 0 < mTableStyle.GridColumnStyles.Count Then
            columnStyle = CType(mTableStyle.GridColumnStyles(0), DataGridTextBoxColumn)
            columnStyle.Width = columnStyle.Width + (tableWidth - otherWidth)
        End If
        mAdjustingColumnSizes = False
    End Sub
    ' Test for maximum and minimum value errors
    Protected Function ColumnErrors(ByVal _dataTable As DataTable, ByVal _column As Integer, ByVal _minValue As Double, ByVal _maxValue As Double) As Boolean
        Dim message As String = String.Empty
        Me.ErrorProvider.SetError(Me, message)
        ' A missing table or a column index past the end counts as no error, after the provider
        ' has been cleared.
        If _dataTable IsNot Nothing Then
            ' Null case
            If _dataTable.Columns.Count <= _column Then Return False
            ' Single row case
            ' Check to be sure the data is within bounds
            If 1 <= _dataTable.Rows.Count Then ' Check values are in range
                ' This point is reached with one or more rows, so a single row is also range
                ' checked.
                Dim columnName As String = _dataTable.Columns(_column).ColumnName
                Dim valueLast As Double = CType(_dataTable.Rows(0).Item(_column), Double)
                If valueLast < _minValue Then   ' Value too small
                    message = columnName + ": " + mTranslator.tFirstValueColumnLessThan.Translated(0) + " " + _minValue.ToString
                    ErrorProvider.SetError(Me, message)
                    Return True
                ElseIf _maxValue < valueLast Then ' Value too large
                    message = columnName + ": " + mTranslator.tFirstValueColumnGreaterThan.Translated(0) + " " + _maxValue.ToString
                    ErrorProvider.SetError(Me, message)
                    Return True
                End If
                ' Values are in range
                ' Check that values do not exceed allowed maximS
                Dim row As Integer
                Dim value As Double
                ' For example, with column 0 increasing, values 0, 5, 3 fail at row 2 because 3 <
                ' 5; equal neighbours pass, since the test is strict.
                For row = 1 To _dataTable.Rows.Count - 1
                    value = CType(_dataTable.Rows(row).Item(_column), Double)
                    If value < _minValue Then   ' Value too small
                        message = columnName + ": " + mTranslator.tValueColumnLessThan.Translated(0) + " " + _minValue.ToString
                        ErrorProvider.SetError(Me, message)
                        Return True
                    ElseIf _maxValue < value Then ' Value too large
                        message = columnName + ": " + mTranslator.tValueColumnGreaterThan.Translated(0) + " " + _maxValue.ToString
                        ErrorProvider.SetError(Me, message)
                        Return True
                    ElseIf (((_column = 0) And Me.FirstColumnIncreases) _
                        Or ((_column = 1) And Me.SecondColumnIncreases)) Then
                        If value < valueLast Then
                            message = columnName + ": " + mTranslator.tValuesColumnMustIncreaseMonotonically.Translated(0)
                            ErrorProvider.SetError(Me, message)
                            Return True
                        End If
                    End If
                    valueLast = value
                Next
            End If
        End If
        Return False
    End Function
    ' Insert row operations

    ' Before the first row
    Protected Sub InsertFirstRow()
        Dim siDataTable As DataTable = Me.GetSiDataTable
        If 0 = siDataTable.Rows.Count Then
            Dim rowNew As DataRow = siDataTable.NewRow
            Dim column As Integer
            For column = 0 To rowNew.ItemArray.Length - 1 Step 1
                If siDataTable.Columns(column).DataType Is GetType(Double) Then
                    rowNew.Item(column) = CType(0, Double)
                ElseIf siDataTable.Columns(column).DataType Is GetType(String) Then
                    rowNew.Item(column) = CType(String.Empty, String)
                End If
            Next
            siDataTable.Rows.Add(rowNew)
            Me.SaveDataTable(siDataTable, mTranslator.tInsertFirstRow.Translated(0))
        End If
    End Sub
    ' Between two given row numbers
    Protected Overloads Sub InsertNRowsBetween(ByVal _row1 As Integer, ByVal _row2 As Integer)
        ' The second argument is replaced by _row1 + 1, so new rows go between _row1 and the row
        ' after it.
        _row2 = _row1 + 1
        Dim siDataTable As DataTable = Me.GetSiDataTable
        ' Add no more to make the table too large
        Dim maximumRows As Integer = Me.MaxRows - siDataTable.Rows.Count
        If maximumRows < 1 Then Exit Sub
        ' Ask user for information

        Dim i As Integer = 1
        Dim db As New db_GetIntegerValue(1)
        db.Title = mTranslator.tEnterIntegerValue.Translated(0)
        db.Instructions = mTranslator.tEnterNumberRowsToInsert.Translated(0)
        db.MinValue = 1
        db.MaxValue = maximumRows
        Dim dr As DialogResult = db.ShowDialog()
        ' Set default interpolation step if user makes no specification
        If dr = DialogResult.OK Then
            i = db.Value
            Dim rowFirst As DataRow = siDataTable.Rows(_row1)
            Dim rowSecond As DataRow = siDataTable.Rows(_row2)
            Dim row As Integer
            Dim rowNew As DataRow
            ' Inserts interpolated rows, each one at _row2, which pushes earlier ones down. With
            ' values 10 and 20 and 4 rows requested, delta is 10 / 5 = 2, and the loop inserts 18,
            ' 16, 14 and 12 in turn, giving 10, 12, 14, 16, 18, 20. String columns copy the first
            ' row's value.
            For row = i To 1 Step -1
                rowNew = siDataTable.NewRow
                Dim column As Integer
                For column = 0 To rowNew.ItemArray.Length - 1 Step 1
                    If siDataTable.Columns(column).DataType Is GetType(Double) Then
                        Dim delta As Double
                        delta = (CType(rowSecond.Item(column), Double) - CType(rowFirst.Item(column), Double)) _
                            / (i + 1)
                        rowNew.Item(column) = CType(rowSecond.Item(column), Double) - ((i - row + 1) * delta)
                    ElseIf siDataTable.Columns(column).DataType Is GetType(String) Then
                        rowNew.Item(column) = rowFirst.Item(column)
                    End If
                Next
                siDataTable.Rows.InsertAt(rowNew, _row2)
            Next
            Me.SaveDataTable(siDataTable, mTranslator.tInsertRows.Translated(0))
        End If
    End Sub
    ' Before a given row number
    Protected Overloads Sub InsertNRowsBefore(ByVal _row As Integer)
        Dim siDataTable As DataTable = Me.GetSiDataTable
        If -1 < _row Then
            If _row <= 0 Then
                _row = 0
                If Me.FirstRowFixed Then
                    Exit Sub
                ElseIf Me.MaxRows <= siDataTable.Rows.Count Then
                    Exit Sub
                Else
                    Dim rowFirst As DataRow = siDataTable.Rows(_row)
                    Dim rowNew As DataRow = siDataTable.NewRow
                    Dim column As Integer
                    For column = 0 To rowNew.ItemArray.Length - 1 Step 1
                        If column = 0 Then
                            rowNew.Item(column) = CType(rowFirst.Item(column), Double) / 2
                        Else : rowNew.Item(column) = rowFirst.Item(column)
                        End If
                    Next
                    siDataTable.Rows.InsertAt(rowNew, 0)
                    Me.SaveDataTable(siDataTable, mTranslator.tInsertRows.Translated(0))
                End If
            Else : Me.InsertNRowsBetween(_row - 1, _row)
            End If
        End If
    End Sub
    ' After a given row number
    Protected Sub InsertNRowsAfter(ByVal _row As Integer)
        Dim siDataTable As DataTable = Me.GetSiDataTable
        If -1 < _row Then
            If _row >= siDataTable.Rows.Count - 1 Then
                _row = siDataTable.Rows.Count - 1
                If Me.MaxRows <= siDataTable.Rows.Count Then
                    Exit Sub
                Else
                    Dim rowFirst As DataRow = siDataTable.Rows(_row)
                    Dim rowNew As DataRow = siDataTable.NewRow
                    Dim column As Integer
                    For column = 0 To rowNew.ItemArray.Length - 1 Step 1
                        If column = 0 Then
                            Dim dataColumn As DataColumn = siDataTable.Columns(column)
                            Dim units As UnitsDefinition.Units = Utilities.DataColumnDisplayUnits(dataColumn)
                            Dim valueSi As Double = CType(rowFirst.Item(column), Double)
                            Dim valueDisplay As Double = _
                                       UnitsDefinition.UnitValue(valueSi, units)
                            Dim newValueDisplay As Double
                            If Me.FirstColumnMaximum = Double.MaxValue Then
                                newValueDisplay = valueDisplay + 1
                            Else : newValueDisplay = (valueDisplay + _
                                Me.FirstColumnMaximumDisplay) / 2
                            End If
                            rowNew.Item(column) = UnitsDefinition.SiValue(newValueDisplay, units)
                        Else : rowNew.Item(column) = rowFirst.Item(column)
                        End If
                    Next
                    siDataTable.Rows.Add(rowNew)
                    Me.SaveDataTable(siDataTable, mTranslator.tInsertRows.Translated(0))
                End If
            Else : Me.InsertNRowsBetween(_row, _row + 1)
            End If
        End If
    End Sub
    ' Delete row operations

    ' Delete a given row number
    Protected Overloads Sub DeleteRow(ByVal _row As Integer)
        Dim siDataTable As DataTable = Me.GetSiDataTable
        If Me.FirstRowFixed And _row <= 0 Then
            Exit Sub
        End If
        If 0 <= _row And _row <= siDataTable.Rows.Count - 1 Then
            siDataTable.Rows.RemoveAt(_row)
            If 0 = siDataTable.Rows.Count Then mRowSelected = -1
            Me.SaveDataTable(siDataTable, mTranslator.tDeleteRow.Translated(0))
        End If
    End Sub
    ' If rows are selected, delete the selected rows
    Protected Sub DeleteSelectedRows()
        Dim siDataTable As DataTable = Me.GetSiDataTable
        Dim row As Integer
        For row = siDataTable.Rows.Count - 1 To 0 Step -1
            If Me.IsSelected(row) Then
                If Me.FirstRowFixed And row = 0 Then
                    Continue For
                ElseIf mMinRows >= siDataTable.Rows.Count Then
                    Exit For
                Else
                    siDataTable.Rows.RemoveAt(row)
                End If
            End If
        Next
        Me.SaveDataTable(siDataTable, mTranslator.tDeleteRows.Translated(0))
    End Sub
    ' Delete a given number of rows
    Protected Overloads Sub DeleteRows(ByVal _deleteCount As Integer)

    End Sub
    ' Determine number of selected rows
    Protected Function SelectedRowCount() As Integer
        Dim count As Integer = 0
        If Me.mDisplayDataTable IsNot Nothing Then
            If 0 < Me.mDisplayDataTable.Rows.Count Then
                Dim row As Integer
                For row = 0 To Me.mDisplayDataTable.Rows.Count - 1
                    If Me.IsSelected(row) Then count = count + 1
                Next
            End If
        End If
        Return count
    End Function
#Region "Event Handlers"
    ' WidthChanged - make sure the width change cascades properly 

    Protected Sub DataGridTextBoxColumn_WidthChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Sender should always be a DataGridTextBoxColumn
        Dim cs As DataGridTextBoxColumn = CType(sender, DataGridTextBoxColumn)
        ' Column widths changed while mAdjustingColumnSizes is False are handed to
        ' ResetColumnWidth so the columns keep filling the client width.
        If sender.GetType Is GetType(DataGridTextBoxColumn) Then
            ' Is this a programmatic change or an interactive change.
            If Me.mAdjustingColumnSizes = False Then
                Me.ResetColumnWidth(cs)
            End If
        End If
    End Sub
    ' Handle the vertical scroll bar becoming visible
    Protected Sub VertScrollBarVisible_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles mVertScrollBar.VisibleChanged
        ' A change in scroll bar visibility changes the usable width, so the whole binding and
        ' widths are rebuilt once a table style exists.
        If mTableStyle IsNot Nothing Then Me.UpdateUI()
    End Sub
    ' CurrentCellChanged - make sure the combobox follows the click
    Protected Overrides Sub OnCurrentCellChanged(ByVal e As System.EventArgs)
        ' Make sure the current cell is in sync
        If mRowSelected <> Me.CurrentCell.RowNumber Then
            mRowSelected = Me.CurrentCell.RowNumber
            RaiseEvent RowChanged()
        End If
        If mColSelected <> Me.CurrentCell.ColumnNumber Then
            mColSelected = Me.CurrentCell.ColumnNumber
            RaiseEvent ColumnChanged()
        End If
        ' Which column are we in?

        Dim csTextBox As DataGridTextBoxColumn = CType(mTableStyle.GridColumnStyles(mColSelected), DataGridTextBoxColumn)
        Dim columnName As String = csTextBox.MappingName
        Dim selection() As Object = Me.SelectionColumn(columnName)
        If Not selection Is Nothing Then
            Dim tableParam As DataTableParameter = mProperty.GetDataTableParameter
            Dim displayDataTable As DataTable = tableParam.Value
            ' Get the selected row
            Dim displayDataRow As DataRow = displayDataTable.Rows(Me.mRowSelected)
            mCellData = displayDataRow.Item(Me.mColSelected)
            mComboBox.Items.Clear()
            Dim s As String
            Dim item As Object
            For Each item In selection
                s = CType(item, String)
                mComboBox.Items.Add(s)
            Next
            mComboBox.SelectedItem = mCellData
            mComboBox.Enabled = True
            mComboBox.Visible = True
            mComboBox.Dock = DockStyle.Fill
            mComboBox.Cursor = Cursors.Arrow
            mComboBox.DropDownStyle = ComboBoxStyle.DropDown
            csTextBox.TextBox.Controls.Add(mComboBox)
            mComboBox.BringToFront()
        End If
        ' The base call comes last, so CurrentCellChanged subscribers see the updated selection
        ' and combo box.
        MyBase.OnCurrentCellChanged(e)

    End Sub
    ' SelectedIndexChanged - make sure the selection is stored
    Protected Sub mComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mComboBox.SelectedIndexChanged
        If mDisplayDataTable IsNot Nothing Then
            Dim newValue As Object = Me.mComboBox.SelectedItem
            If Not newValue = mCellData Then
                If mMyStore IsNot Nothing Then
                    mMyStore.MarkForUndo(Translator.Instance.tTableSelectionChange.Translated(0))
                End If
                Dim displayDataTableCopy As DataTable = mDisplayDataTable.Copy
                ' Get the selected row
                Dim displayDataRowCopy As DataRow = displayDataTableCopy.Rows(Me.mRowSelected)
                displayDataRowCopy.Item(Me.mColSelected) = newValue
                Utilities.ConvertDataTableToSiUnits(displayDataTableCopy)
                Dim tableParam As DataTableParameter = mProperty.GetDataTableParameter
                tableParam.Value = displayDataTableCopy
                tableParam.Source = Globals.ValueSources.UserEntered
                tableParam.CurrentCell = Me.CurrentCell
                Me.mProperty.EventsEnabled = False
                Me.mProperty.SetParameter(tableParam)
                Me.mProperty.EventsEnabled = True
                Me.UpdateUI()
                RaiseEvent ValueUpdated()
            End If
        End If
    End Sub
    ' UpdateValues - ensures only valid changes are saved
    Protected Overridable Sub mDisplayDataTable_ColumnChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        If Me.mDisplayDataTable IsNot Nothing Then
            If mUpdatingUI Or mSettingCurrentCell Then Exit Sub
            Me.mDisplayDataTable.AcceptChanges()
            If Me.EnableSaveActions Then
                RemoveHandler mDisplayDataTable.ColumnChanged, AddressOf Me.mDisplayDataTable_ColumnChanged
                Call Utilities.ConvertDataTableToSiUnits(mDisplayDataTable)
                Dim saveOK As Boolean = True
                RaiseEvent PreSaveAction(mDisplayDataTable, saveOK)
                Call Utilities.ConvertDataTableToDisplayUnits(mDisplayDataTable)
                AddHandler mDisplayDataTable.ColumnChanged, AddressOf Me.mDisplayDataTable_ColumnChanged
                If Not saveOK Then Exit Sub
            End If
            If mMyStore IsNot Nothing Then
                mMyStore.MarkForUndo(Translator.Instance.tTableValueChange.Translated(0))
            End If
            Dim tableParam As DataTableParameter
            ' A copy is converted and saved so the bound table stays in display units; the bounds
            ' are then checked on the display table with display bounds.
            Dim displayDataTableCopy As DataTable = mDisplayDataTable.Copy
            Call Utilities.ConvertDataTableToSiUnits(displayDataTableCopy)
            tableParam = mProperty.GetDataTableParameter
            tableParam.Value = displayDataTableCopy
            tableParam.Source = Globals.ValueSources.UserEntered
            tableParam.CurrentCell = Me.CurrentCell
            Me.mProperty.EventsEnabled = False
            Me.mProperty.SetParameter(tableParam)
            Me.mProperty.EventsEnabled = True
            If Not Me.ColumnErrors(mDisplayDataTable, 0, Me.FirstColumnMinimumDisplay, Me.FirstColumnMaximumDisplay) Then
                Me.ColumnErrors(mDisplayDataTable, 1, Me.SecondColumnMinimumDisplay, Me.SecondColumnMaximumDisplay)
            End If
            RaiseEvent ValueUpdated()
        End If
    End Sub
    ''' <summary>
    ''' When focus has really left, syncs the selection fields and makes the current column editable
    ''' again, undoing the read-only state set for the fixed first cell or a read-only column.
    ''' </summary>
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        If Me.mDisplayDataTable IsNot Nothing Then
            If Not Me.Focused Then
                ' Update current cell data
                If mRowSelected <> Me.CurrentCell.RowNumber Then
                    mRowSelected = Me.CurrentCell.RowNumber
                    RaiseEvent RowChanged()
                End If
                If mColSelected <> Me.CurrentCell.ColumnNumber Then
                    mColSelected = Me.CurrentCell.ColumnNumber
                    RaiseEvent ColumnChanged()
                End If
				If 0 <= mColSelected And mColSelected < Me.mDisplayDataTable.Columns.Count Then
					Me.TableStyles(0).GridColumnStyles(mColSelected).ReadOnly = False
				End If
                End If
        End If
        MyBase.OnLostFocus(e)
    End Sub
    ''' <summary>
    ''' Uses a hit test to find the clicked cell; rows and columns are -1 outside the cells.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim mPointClicked As New Point(e.X, e.Y)
        Dim hti As DataGrid.HitTestInfo = Me.HitTest(e.X, e.Y)
        Dim row As Integer = hti.Row
        Dim column As Integer = hti.Column
        Select Case e.Button
            ' Left click: restores the previous column to editable, selects the clicked cell, and
            ' makes its column read-only for the fixed corner cell or a read-only column. This
            ' happens before MyBase.OnMouseDown handles the click.
            Case MouseButtons.Left
                ' Make column and row selected if available
                If Me.mDisplayDataTable IsNot Nothing Then
					If 0 <= mColSelected And mColSelected < Me.mDisplayDataTable.Columns.Count Then
						Me.TableStyles(0).GridColumnStyles(mColSelected).ReadOnly = False
					End If
					If 0 <= column And column < Me.mDisplayDataTable.Columns.Count Then
                        If mRowSelected <> row Then
                            mRowSelected = row
                            RaiseEvent RowChanged()
                        End If
                        If mColSelected <> column Then
                            mColSelected = column
                            RaiseEvent ColumnChanged()
                        End If
                        ' Always readonly on the corner cell
                        Dim columnName As String = Me.mDisplayDataTable.Columns(mColSelected).ColumnName
                        If (mColSelected = 0 And mRowSelected = 0 And Me.FirstRowFixed) _
                                OrElse (Me(columnName)) Then
                            Me.TableStyles(0).GridColumnStyles(mColSelected).ReadOnly = True
                        Else : Me.TableStyles(0).GridColumnStyles(mColSelected).ReadOnly = False
                        End If
                    End If
                End If

            ' Right click stores the hit row and column without raising events. A row header
            ' selects that row and opens the row menu, and empty space opens the table menu.
            Case MouseButtons.Right
                mRowSelected = row
                mColSelected = column
                Select Case hti.Type

                    Case DataGrid.HitTestType.RowHeader
                        Me.UnSelect(Me.CurrentRowIndex)
                        Me.Select(mRowSelected)
                        Me.CurrentRowIndex = mRowSelected
                        Me.RowContextMenu.Show(Me, mPointClicked)

                    Case DataGrid.HitTestType.Cell

                    Case DataGrid.HitTestType.None
                        Me.TableContextMenu.Show(Me, mPointClicked)
                    Case DataGrid.HitTestType.ColumnHeader
                        ' Do nothing for now
                    Case DataGrid.HitTestType.Caption
                        ' Do nothing for now

                End Select

        End Select
        MyBase.OnMouseDown(e)

    End Sub
    ''' <summary>
    ''' Enter on the last column moves to column 0 of the next row; past the last row it goes to row
    ''' 1. For example, with 3 columns and 3 rows, Enter at (2, 2) moves to (1, 0).
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If Me.mDisplayDataTable IsNot Nothing Then
            If e.KeyCode = Keys.Enter Then
                Dim row As Integer
                Dim column As Integer
                row = Me.CurrentCell.RowNumber
                column = Me.CurrentCell.ColumnNumber + 1
                If Me.mDisplayDataTable.Columns.Count <= column Then
                    column = 0
                    row = row + 1
                    If Me.mDisplayDataTable.Rows.Count <= row Then row = 1
                    Me.SetCurrentCell(New DataGridCell(row, column))
                End If
            End If
        End If
    End Sub
#End Region

#Region "Context Menu Support"
    ''' <summary>
    ''' Rebuilds the file menu on each popup; import is disabled for a read-only table, while export
    ''' stays enabled.
    ''' </summary>
    Public Sub FileMenu_Popup(ByVal _fileMenuItem As MenuItem)
        ' File Menu
        ' Import from file...
        ' Export to file...
        _fileMenuItem.MenuItems.Clear()
        _fileMenuItem.MenuItems.Add(mTranslator.tImportFromFile.Translated(0) + "...", AddressOf ImportFile_Click)
        _fileMenuItem.MenuItems.Add(mTranslator.tExportToFile.Translated(0) + "...", AddressOf ExportFile_Click)
        If TableReadonly Then
            _fileMenuItem.MenuItems(0).Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the edit menu, whose enable rules refer to fixed indices: 0 insert first, 2 before,
    ''' 3 after, 5 clear, 7 delete, 9 copy, 10 paste, with separators at 1, 4, 6 and 8. The rules
    ''' only disable items, so one failing condition is enough.
    ''' </summary>
    Public Sub EditMenu_Popup(ByVal _editMenuItem As MenuItem)
        ' Edit Menu
        '   Insert Row (First Entry - table empty) 
        '   Insert Row Before (First Row Selected)
        '   Insert Row Before...
        '   Insert Row After (Last Row Selected)
        '   Insert Row After...
        '   ------------
        '   Clear Table
        '   ------------
        '   Delete Row
        '   Delete Rows
        '   ------------
        '   Copy
        '   Paste
        Dim siDataTable As DataTable = Me.GetSiDataTable
        If Not Me.AllRowsFixed Then
            _editMenuItem.MenuItems.Clear()
            _editMenuItem.MenuItems.Add(mTranslator.tInsertFirstRow.Translated(0), AddressOf InsertFirst_Click)
            _editMenuItem.MenuItems.Add("-")
            ' A negative selection is treated as row 0 when rows exist, so the insert entries have
            ' a row to act on.
            If Me.RowSelected < 0 And 0 < siDataTable.Rows.Count Then
                mRowSelected = 0
            End If
            ' At the first or last row, the single-row labels are used, because those positions
            ' insert one row without asking for a count.
            If Me.RowSelected <= 0 Then
                _editMenuItem.MenuItems.Add(mTranslator.tInsertRowBefore.Translated(0), AddressOf Me.InsertBefore_Click)
            Else : _editMenuItem.MenuItems.Add(mTranslator.tInsertNRowsBefore.Translated(0) + "...", AddressOf Me.InsertBefore_Click)
            End If
            If Me.RowSelected = siDataTable.Rows.Count - 1 Then
                _editMenuItem.MenuItems.Add(mTranslator.tInsertRowAfter.Translated(0), AddressOf Me.InsertAfter_Click)
            Else : _editMenuItem.MenuItems.Add(mTranslator.tInsertNRowsAfter.Translated(0) + "...", AddressOf Me.InsertAfter_Click)
            End If
            If Me.TableReadonly Then
                _editMenuItem.MenuItems(0).Enabled = False
                _editMenuItem.MenuItems(2).Enabled = False
                _editMenuItem.MenuItems(3).Enabled = False
            End If
            If 0 < siDataTable.Rows.Count Then
                _editMenuItem.MenuItems(0).Enabled = False
            Else
                _editMenuItem.MenuItems(2).Enabled = False
                _editMenuItem.MenuItems(3).Enabled = False
            End If
            If Me.MaxRows <= mDisplayDataTable.Rows.Count Then
                _editMenuItem.MenuItems(2).Enabled = False
                _editMenuItem.MenuItems(3).Enabled = False
                ' disable after max
            End If
            If Me.RowSelected < 0 Then
                _editMenuItem.MenuItems(2).Enabled = False
                _editMenuItem.MenuItems(3).Enabled = False
            ElseIf Me.RowSelected = 0 Then
                If Me.FirstRowFixed Then _editMenuItem.MenuItems(2).Enabled = False
                If 0 < siDataTable.Rows.Count Then
                    ' Compared in SI units; inserting before row 0 is disabled once the first
                    ' value is at or below FirstColumnMinimum, since the new row takes half of it.
                    If CType(siDataTable.Rows(0).Item(0), Double) <= Me.FirstColumnMinimum Then
                        _editMenuItem.MenuItems(2).Enabled = False
                    End If
                End If
            End If
            _editMenuItem.MenuItems.Add("-")
            _editMenuItem.MenuItems.Add(mTranslator.tClearTable.Translated(0), AddressOf Me.Clear_Click)
            If Me.TableReadonly Then
                _editMenuItem.MenuItems(5).Enabled = False
            End If

            _editMenuItem.MenuItems.Add("-")
            If 1 < Me.SelectedRowCount Then
                _editMenuItem.MenuItems.Add(mTranslator.tDeleteRows.Translated(0), AddressOf Me.Delete_Click)
            Else : _editMenuItem.MenuItems.Add(mTranslator.tDeleteRow.Translated(0), AddressOf Me.Delete_Click)
            End If
            If Me.TableReadonly Then
                _editMenuItem.MenuItems(7).Enabled = False
            End If
            If Me.RowSelected < 0 Then
                _editMenuItem.MenuItems(7).Enabled = False
            End If
            If Me.RowSelected = 0 And Me.FirstRowFixed Then
                _editMenuItem.MenuItems(7).Enabled = False
            End If
            If Me.mDisplayDataTable.Rows.Count <= Me.mMinRows Then
                _editMenuItem.MenuItems(7).Enabled = False
            End If

            _editMenuItem.MenuItems.Add("-")
            _editMenuItem.MenuItems.Add(mTranslator.tCopyTable.Translated(0), AddressOf Me.Copy_Click)
            _editMenuItem.MenuItems.Add(mTranslator.tPasteTable.Translated(0), AddressOf Me.Paste_Click)
            If siDataTable.Rows.Count = 0 Then
                _editMenuItem.MenuItems(9).Enabled = False
            End If
            If Me.TableReadonly Then
                _editMenuItem.MenuItems(10).Enabled = False
            End If
            ' Paste stays enabled only when PasteFromClipboard, called with False, reports usable
            ' clipboard data.
            If Not Utilities.PasteFromClipboard(siDataTable, False) Then
                _editMenuItem.MenuItems(10).Enabled = False
            End If
        Else
            ' With every row fixed, only copy and paste are offered.
            _editMenuItem.MenuItems.Clear()
            _editMenuItem.MenuItems.Add(mTranslator.tCopyTable.Translated(0), AddressOf Me.Copy_Click)
            _editMenuItem.MenuItems.Add(mTranslator.tPasteTable.Translated(0), AddressOf Me.Paste_Click)
            If siDataTable.Rows.Count = 0 Then
                _editMenuItem.MenuItems(0).Enabled = False
            End If
            If Me.TableReadonly Then
                _editMenuItem.MenuItems(1).Enabled = False
            End If
            If Not Utilities.PasteFromClipboard(siDataTable, False) Then
                _editMenuItem.MenuItems(1).Enabled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Table menu for clicks outside the cells, with indices 0 insert first, 2 clear, 4 copy and 5
    ''' paste, and separators at 1 and 3.
    ''' </summary>
    Protected Sub TableContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles TableContextMenu.Popup
        Dim siDataTable As DataTable = Me.GetSiDataTable
        Me.TableContextMenu.MenuItems.Clear()
        If Not Me.AllRowsFixed Then
            Me.TableContextMenu.MenuItems.Add(mTranslator.tInsertFirstRow.Translated(0), AddressOf Me.InsertFirst_Click)
            If 0 < siDataTable.Rows.Count Then Me.TableContextMenu.MenuItems(0).Enabled = False
            Me.TableContextMenu.MenuItems.Add("-")
            Me.TableContextMenu.MenuItems.Add(mTranslator.tClearTable.Translated(0), AddressOf Me.Clear_Click)
            If Me.TableReadonly Then
                Me.TableContextMenu.MenuItems(2).Enabled = False
            End If

            Me.TableContextMenu.MenuItems.Add("-")
            Me.TableContextMenu.MenuItems.Add(mTranslator.tCopyTable.Translated(0), AddressOf Me.Copy_Click)
            Me.TableContextMenu.MenuItems.Add(mTranslator.tPasteTable.Translated(0), AddressOf Me.Paste_Click)
            If siDataTable.Rows.Count = 0 Then
                Me.TableContextMenu.MenuItems(4).Enabled = False
            End If
            If Me.TableReadonly Then
                Me.TableContextMenu.MenuItems(5).Enabled = False
            End If
            If Not Utilities.PasteFromClipboard(siDataTable, False) Then
                Me.TableContextMenu.MenuItems(5).Enabled = False
            End If
        Else
            Me.TableContextMenu.MenuItems.Add(mTranslator.tCopyTable.Translated(0), AddressOf Me.Copy_Click)
            Me.TableContextMenu.MenuItems.Add(mTranslator.tPasteTable.Translated(0), AddressOf Me.Paste_Click)
            If siDataTable.Rows.Count = 0 Then
                Me.TableContextMenu.MenuItems(0).Enabled = False
            End If
            If Me.TableReadonly Then
                Me.TableContextMenu.MenuItems(1).Enabled = False
            End If
            If Not Utilities.PasteFromClipboard(siDataTable, False) Then
                Me.TableContextMenu.MenuItems(1).Enabled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Row-header menu with 0 insert before and 1 insert after; the separator and delete at index 3
    ''' are added only when the selection is not a fixed first row.
    ''' </summary>
    Protected Sub RowContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles RowContextMenu.Popup
        ' Default: Everything enabled - then turn things off
        Dim siDataTable As DataTable = Me.GetSiDataTable
        Me.RowContextMenu.MenuItems.Clear()
        If Not Me.AllRowsFixed Then
            If Me.RowSelected < 0 And 0 < siDataTable.Rows.Count Then
                mRowSelected = 0
            End If
            If Me.RowSelected <= 0 Then
                Me.RowContextMenu.MenuItems.Add(mTranslator.tInsertRowBefore.Translated(0), AddressOf Me.InsertBefore_Click)
            Else : Me.RowContextMenu.MenuItems.Add(mTranslator.tInsertNRowsBefore.Translated(0) + "...", AddressOf Me.InsertBefore_Click)
            End If
            If Me.RowSelected = siDataTable.Rows.Count - 1 Then
                Me.RowContextMenu.MenuItems.Add(mTranslator.tInsertRowAfter.Translated(0), AddressOf Me.InsertAfter_Click)
            Else : Me.RowContextMenu.MenuItems.Add(mTranslator.tInsertNRowsAfter.Translated(0) + "...", AddressOf Me.InsertAfter_Click)
            End If
            If Me.TableReadonly Then
                Me.RowContextMenu.MenuItems(0).Enabled = False
                Me.RowContextMenu.MenuItems(1).Enabled = False
            End If
            If Me.MaxRows <= mDisplayDataTable.Rows.Count Then
                Me.RowContextMenu.MenuItems(0).Enabled = False
                Me.RowContextMenu.MenuItems(1).Enabled = False
                ' disable after max
            End If
            If 0 <= Me.RowSelected And Me.RowSelected < siDataTable.Rows.Count Then
                ' Insert before is disabled when the selected row's first value is at or below
                ' FirstColumnMinimum.
                If CType(siDataTable.Rows(Me.RowSelected).Item(0), Double) <= Me.FirstColumnMinimum Then
                    Me.RowContextMenu.MenuItems(0).Enabled = False
                End If
            End If
            If Me.RowSelected <= 0 And Me.FirstRowFixed Then
                Me.RowContextMenu.MenuItems(0).Enabled = False
            Else
                Me.RowContextMenu.MenuItems.Add("-")
                If 1 < Me.SelectedRowCount Then
                    Me.RowContextMenu.MenuItems.Add(mTranslator.tDeleteRows.Translated(0), AddressOf Me.Delete_Click)
                Else : Me.RowContextMenu.MenuItems.Add(mTranslator.tDeleteRow.Translated(0), AddressOf Me.Delete_Click)
                End If
                If Me.TableReadonly Then
                    Me.RowContextMenu.MenuItems(3).Enabled = False
                End If
                ' Delete is disabled once the table is at or below MinRows rows.
                If siDataTable.Rows.Count <= Me.mMinRows Then
                    Me.RowContextMenu.MenuItems(3).Enabled = False
                    ' disable below minimum
                End If
            End If
        End If
    End Sub
    ' Respond to Context Menu Selections
    Protected Sub ImportFile_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Menu click handlers forward to the operations, using RowSelected as set by the last
        ' click.
        Me.Import()
    End Sub
    Protected Sub ExportFile_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Export()
    End Sub
    Protected Sub InsertFirst_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.InsertFirstRow()
    End Sub
    Protected Sub InsertBefore_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.InsertNRowsBefore(Me.RowSelected)
    End Sub
    Protected Sub InsertAfter_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.InsertNRowsAfter(Me.RowSelected)
    End Sub
    Protected Sub Delete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Several selected rows are deleted together; otherwise the row in RowSelected is deleted.
        If 1 < SelectedRowCount() Then
            DeleteSelectedRows()
        Else : DeleteRow(Me.RowSelected)
        End If
    End Sub
    Protected Sub Clear_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ClearDataTable()
    End Sub
    Protected Sub Copy_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        CopyToClipboard()
    End Sub
    ' Paste the clipboard data as the new datatable
    Protected Sub Paste_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim siDataTable As DataTable = Me.GetSiDataTable
        If 0 < siDataTable.Columns.Count Then
            Dim msg1 As String = mTranslator.tPasteError.Translated(0)
            Dim columnName As String = siDataTable.Columns(0).ColumnName
            Dim capText As String
            Try
                If siDataTable.Rows.Count = 0 Then
                    If Utilities.PasteFromClipboard(siDataTable, True) Then
                        If siDataTable.Rows.Count < Me.mMinRows Then
                            capText = mTranslator.tMinimumRowsDataRequiredIs.Translated(0) + Me.mMinRows.ToString
                            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                        ElseIf Me.mMaxRows <= siDataTable.Rows.Count Then
                            capText = mTranslator.tMaximumRowsDataAllowedIs.Translated(0) + Me.mMaxRows.ToString
                            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                        Else
                            If Me.ColumnErrors(siDataTable, 0, Me.FirstColumnMinimum, Me.FirstColumnMaximum) Then
                                capText = Me.ErrorProvider.GetError(Me)
                                MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                            ElseIf Me.ColumnErrors(siDataTable, 1, Me.SecondColumnMinimum, Me.SecondColumnMaximum) Then
                                capText = Me.ErrorProvider.GetError(Me)
                                MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                            End If
                            Me.SaveDataTable(siDataTable, mTranslator.tPasteTable.Translated(0))
                        End If
                    Else
                        capText = mTranslator.tInvalidNoDataInFile.Translated(0)
                        MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                    End If
                Else
                    ' Look at the first and last column values to set the fill values
                    Dim rowFirst As DataRow = siDataTable.Rows(0)
                    Dim rowLast As DataRow = siDataTable.Rows(siDataTable.Rows.Count - 1)
                    Dim col1min As Double = CType(rowFirst.Item(0), Double)
                    Dim col1max As Double = CType(rowLast.Item(0), Double)
                    If Utilities.PasteFromClipboard(siDataTable, True) Then
                        If Me.FirstRowFixed Then
                            ' Check first value to be sure its unchanged
                            Dim rowFirstNew As DataRow = siDataTable.Rows(0)
                            Dim col1new As Double = CType(rowFirstNew.Item(0), Double)
                            If col1new < col1min - 0.001 _
                                    Or col1min + 0.001 < col1new Then
                                capText = columnName + ": " + mTranslator.tFirstValueColumnMustBe.Translated(0) + " " + col1min.ToString
                                MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                                Exit Sub
                            End If
                        End If
                        If siDataTable.Rows.Count < Me.mMinRows Then
                            capText = mTranslator.tMinimumRowsDataRequiredIs.Translated(0) + Me.mMinRows.ToString
                            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                            Exit Sub
                        ElseIf Me.mMaxRows < siDataTable.Rows.Count Then
                            capText = mTranslator.tMaximumRowsDataAllowedIs.Translated(0) + Me.mMaxRows.ToString
                            MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                        Else
                            If Me.ColumnErrors(siDataTable, 0, Me.FirstColumnMinimum, Me.FirstColumnMaximum) Then
                                capText = Me.ErrorProvider.GetError(Me)
                                MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                            ElseIf Me.ColumnErrors(siDataTable, 1, Me.SecondColumnMinimum, Me.SecondColumnMaximum) Then
                                capText = Me.ErrorProvider.GetError(Me)
                                MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                            End If
                            Me.SaveDataTable(siDataTable, mTranslator.tPasteTable.Translated(0))
                        End If
                    Else
                        capText = mTranslator.tIncompatibleNoDataOnClipboard.Translated(0)
                        MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
                        Exit Sub
                    End If

                End If
            Catch ex As Exception    ' Error reading clipboard data
                capText = mTranslator.tIncompatibleNoDataOnClipboard.Translated(0)
                MsgBox(capText, MsgBoxStyle.Exclamation, msg1)
            End Try
        End If

    End Sub
#End Region
End Class
