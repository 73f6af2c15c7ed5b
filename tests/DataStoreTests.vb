Imports System.IO
Imports DataStore

Public Class DataStoreTests

    ''' <summary>
    ''' The store is one shared instance. Removing the id first gives each caller an empty root,
    ''' even when an earlier test or form left a root of the same id behind.
    ''' </summary>
    Private Shared Function NewRoot(ByVal id As String) As ObjectNode
        Dim store As DataStore.DataStore = DataStore.DataStore.Instance
        store.RemoveRoot(id)
        Return store.AddRoot(id)
    End Function

    Private Class DoubleBox
        Inherits ctl_DoubleParameter
        ''' <summary>
        ''' Setting ValueText alone changes only the box. SaveNewValue is what writes the text into
        ''' the linked property, as leaving the box would.
        ''' </summary>
        Public Sub Type(ByVal text As String)
            ValueText = text
            SaveNewValue()
        End Sub
    End Class

    Private Class IntegerBox
        Inherits ctl_IntegerParameter
        ''' <summary>
        ''' The integer control is driven through its first inner TextBox, then saved the same way
        ''' as DoubleBox.
        ''' </summary>
        Public Sub Type(ByVal text As String)
            Controls.OfType(Of TextBox)().First().Text = text
            SaveNewValue()
        End Sub
    End Class

    ' A host's form: a field object with a length, a cell count, a kind and a wet flag, each bound
    ' to its control, the root keeping undo.
    Private Class FieldForm
        Inherits Form
        ''' <summary>
        ''' Each FieldForm calls NewRoot("FormRoot") while it is built. A new form therefore
        ''' replaces the previous form's root in the shared store.
        ''' </summary>
        Public Root As ObjectNode = NewRoot("FormRoot")
        Public Field As ObjectNode
        Public Length As New DoubleBox
        Public Count As New IntegerBox
        Public Kind As New ctl_SelectParameter
        Public Wet As New ctl_CheckParameter

        Public Sub New()
            ' Undo is enabled on the root before the Field object and its properties are added.
            ' The linked controls mark their undo steps on this root.
            Root.EnableUndoRedo = True
            Field = Root.AddObject("Field")
            Field.AddProperty("Length", "L", New DoubleParameter(100.0, UnitsDefinition.Units.Meters))
            Field.AddProperty("Count", "N", New IntegerParameter(20))
            Field.AddProperty("Kind", "K", New IntegerParameter(1))
            Field.AddProperty("Wet", "W", New BooleanParameter(False))
            Count.Top = 30
            Kind.Top = 60
            Wet.Top = 90
            Controls.AddRange(New Control() {Length, Count, Kind, Wet})
            ' The form is shown before the controls are linked, so they are linked only once they
            ' have handles.
            Show()
            Length.LinkToModel(Root, Field.GetProperty("Length"))
            Count.LinkToModel(Root, Field.GetProperty("Count"))
            ' The choices are added after linking. Kind holds 1 at the start, which maps to
            ' "Border"; index 1 in the list maps to the value 2, "Furrow".
            Kind.LinkToModel(Root, Field.GetProperty("Kind"))
            Kind.Add("Border", 1)
            Kind.Add("Furrow", 2)
            Kind.UpdateUI()
            Wet.LinkToModel(Root, Field.GetProperty("Wet"))
        End Sub
    End Class

    ''' <summary>
    ''' The recorder's script text box is found by its name "Script" among all of its nested
    ''' controls.
    ''' </summary>
    Private Shared Function ScriptText(ByVal recorder As ScriptRecorder) As String
        Return recorder.Controls.Find("Script", True)(0).Text
    End Function

    <Fact>
    Public Sub ControlsShowAndWriteBackValuesAndRecordThem()
        Using form As New FieldForm, recorder As New ScriptRecorder
            recorder.Show()
            ' Script recording is a shared flag. It is turned on only once the recorder is
            ' showing, and the Finally block turns it off so later tests do not record.
            DataStore.DataStore.EnableScriptRecording = True
            Try
                Assert.Equal("100", form.Length.ValueText)
                Assert.Equal("Border", form.Kind.Text)
                Assert.False(form.Wet.Checked)

                ' Each of the four edits goes through its control, so each one both writes the
                ' tree and appends one line to the script.
                form.Length.Type("150")
                form.Count.Type("25")
                form.Kind.SelectedIndex = 1
                form.Wet.Checked = True

                Assert.Equal(150.0, form.Field.GetDoubleParameter("Length").Value)
                Assert.Equal(25, form.Field.GetIntegerParameter("Count").Value)
                Assert.Equal(2, form.Field.GetIntegerParameter("Kind").Value)
                Assert.True(form.Field.GetProperty("Wet").GetBooleanParameter().Value)
                ' The recorded lines give the length with its unit ("150m") and the kind by its
                ' choice name. Splitting on both CR and LF with RemoveEmptyEntries turns CRLF line
                ' ends into no empty entries.
                Assert.Equal({"Length 150m", "Count 25", "Kind Furrow", "Wet True"},
                             ScriptText(recorder).Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
            Finally
                DataStore.DataStore.EnableScriptRecording = False
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UndoAndRedoFollowTheControls()
        Using form As New FieldForm
            ' The two edits make two undo steps. The first Undo reverts only Wet, and the second
            ' reverts Length to 100, after which nothing is left to undo.
            form.Length.Type("150")
            form.Wet.Checked = True
            Assert.True(form.Root.CanUndo())

            form.Root.Undo()
            Assert.False(form.Wet.Checked)
            Assert.Equal("150", form.Length.ValueText)
            form.Root.Undo()
            Assert.Equal("100", form.Length.ValueText)
            Assert.Equal(100.0, form.Field.GetDoubleParameter("Length").Value)
            Assert.False(form.Root.CanUndo())

            form.Root.Redo()
            Assert.Equal("150", form.Length.ValueText)
            ' A new edit after an undo drops what could be redone
            form.Count.Type("30")
            Assert.False(form.Root.CanRedo())
        End Using
    End Sub

    <Fact>
    Public Sub UndoAfterACommandRestoresTheValueBeforeIt()
        Using form As New FieldForm
            form.Length.Type("140")
            ' MarkForUndo saves the state before the command, which changes Length to 150 outside
            ' the controls. Undo returns to the marked 140, not to the 100 before it.
            form.Root.MarkForUndo("Command")
            form.Root.ParseCommand("Field.Length 150")
            form.Root.Undo()
            Assert.Equal("140", form.Length.ValueText)
        End Using
    End Sub

    <Fact>
    Public Sub RecordedScriptPlaysBackThroughTheHost()
        Using form As New FieldForm, recorder As New ScriptRecorder
            recorder.Show()
            recorder.ObjectNode = form.Root
            Dim menu As ToolStripItemCollection = CType(recorder.Controls.Find("MenuStrip", True)(0), MenuStrip).Items
            Dim scripting As ToolStripItemCollection = CType(menu("ScriptingMenu"), ToolStripMenuItem).DropDownItems
            scripting("ScriptRecordStopItem").PerformClick()
            form.Length.Type("150")
            form.Kind.SelectedIndex = 1
            form.Wet.Checked = True
            scripting("ScriptRecordStopItem").PerformClick()
            Assert.False(DataStore.DataStore.EnableScriptRecording)

            ' The three values are reset directly in the tree, so only a working playback can
            ' bring back 150, Furrow and True.
            form.Field.SetParameter("Length", New DoubleParameter(100.0, UnitsDefinition.Units.Meters))
            form.Field.SetParameter("Kind", New IntegerParameter(1))
            form.Field.SetParameter("Wet", New BooleanParameter(False))
            Dim results As New List(Of Integer)
            AddHandler recorder.RemoteCommand,
                Sub(command As String, ByRef result As Integer)
                    ' Blank commands are skipped. For each real line, ParseCommand is called with
                    ' True, as in the example form, because recorded lines name only the property
                    ' and it must be found inside Field. Each result is collected, and 0 means the
                    ' line was parsed.
                    If command <> String.Empty Then
                        result = form.Root.ParseCommand(command, True)
                        results.Add(result)
                    End If
                End Sub
            scripting("ScriptPlayItem").PerformClick()

            ' The three recorded edits play back as three successful commands. The linked controls
            ' then follow the restored values.
            Assert.Equal({0, 0, 0}, results.ToArray())
            Assert.Equal(150.0, form.Field.GetDoubleParameter("Length").Value)
            Assert.Equal("150", form.Length.ValueText)
            Assert.Equal("Furrow", form.Kind.Text)
            Assert.True(form.Wet.Checked)

            ' Listing the command language while recording keeps recording on
            scripting("ScriptRecordStopItem").PerformClick()
            scripting("ViewCommandLanguageItem").PerformClick()
            Assert.True(DataStore.DataStore.EnableScriptRecording)
            Assert.Contains("Kind Border | Furrow", ScriptText(recorder))
            scripting("ScriptRecordStopItem").PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub TreeHoldsTypedValues()
        Dim root As ObjectNode = NewRoot("TypedRoot")
        Dim field As ObjectNode = root.AddObject("Field")
        Dim table As New DataTable("Inflow")
        table.Columns.Add("T", GetType(Double))
        table.Rows.Add(12.5)

        field.AddProperty("Length", "L", New DoubleParameter(100.0, UnitsDefinition.Units.Meters))
        field.AddProperty("Cells", "N", New IntegerParameter(20))
        field.AddProperty("Name", "Nm", New StringParameter("North"))
        Dim dtp As New DataTableParameter()
        dtp.Value = table
        field.AddProperty("Table", "Tb", dtp)

        ' A dotted path from the store returns the very node that was added, not a copy of it.
        Dim same As ObjectNode = DataStore.DataStore.Instance.GetObject("TypedRoot.Field")
        Assert.Same(field, same)
        Assert.Equal(100.0, same.GetDoubleParameter("Length").Value)
        Assert.Equal(20, same.GetIntegerParameter("Cells").Value)
        Assert.Equal("North", same.GetStringParameter("Name").Value)
        Assert.Equal(12.5, CDbl(same.GetProperty("Table").GetDataTableParameter().Value.Rows(0)(0)))
        ' A missing intermediate object is not created
        Assert.Null(root.AddObject("Missing.Child"))
        ' A dotted path keeps the query-only flag
        Assert.True(root.AddProperty("Field.Area", "A", New DoubleParameter(5.0), True))
        Assert.True(field.GetProperty("Area").QueryOnly)
    End Sub

    <Fact>
    Public Sub TreeWithEveryParameterTypeIsSavedAndReopened()
        Dim store As DataStore.DataStore = DataStore.DataStore.Instance
        Dim root As ObjectNode = NewRoot("FileRoot")
        Dim table As New DataTable("Inflow")
        table.Columns.Add("Q", GetType(Double))
        table.Rows.Add(0.25)
        Dim tables As New DataSet("Inflows")
        tables.Tables.Add(table.Copy())
        ' Every parameter type below is added to the root, including limits on the integer. The
        ' read-back assertions then cover each one.
        Dim list As New ArrayList From {"a", 2}
        Dim count As New IntegerParameter(7)
        count.MinValue = 1
        count.MaxValue = 50
        Dim listParameter As New ArrayListParameter()
        listParameter.Array.AddRange(list)
        Dim tableParameter As New DataTableParameter()
        tableParameter.Value = table
        Dim box As New RectangleParameter()
        box.Value = New Rectangle(1, 2, 30, 40)
        root.AddProperty("Wet", New BooleanParameter(True))
        root.AddProperty("Count", count)
        root.AddProperty("Width", New SingleParameter(2.5F, UnitsDefinition.Units.Meters))
        root.AddProperty("Slope", "S0", New DoubleParameter(0.005))
        root.AddProperty("Name", New StringParameter("North"))
        root.AddProperty("Start", New DateTimeParameter(New Date(2020, 5, 1)))
        root.AddProperty("List", listParameter)
        root.AddProperty("Table", tableParameter)
        root.AddProperty("Tables", New DataSetParameter(tables))
        root.AddProperty("Box", box)
        Dim path As String = System.IO.Path.GetTempFileName()
        Try
            Using fs As New FileStream(path, FileMode.Create)
                store.WriteToFile(fs)
            End Using
            root.SetParameter("Slope", New DoubleParameter(0.5))
            ErrorHandler.ClearErrors()
            Using fs As New FileStream(path, FileMode.Open)
                store.ReadFromFile(fs)
            End Using
            Assert.Equal(0, ErrorHandler.ErrorCount)
        Finally
            File.Delete(path)
        End Try

        Dim read As ObjectNode = store.GetObject("FileRoot")
        Assert.True(read.GetProperty("Wet").GetBooleanParameter().Value)
        Dim readCount As IntegerParameter = read.GetIntegerParameter("Count")
        ' The integer's MinValue and MaxValue are saved and read back together with its value.
        Assert.Equal({7, 1, 50}, {readCount.Value, readCount.MinValue, readCount.MaxValue})
        Assert.Equal(2.5F, CType(read.GetProperty("Width").GetParameter(), SingleParameter).Value)
        Assert.Equal(0.005, read.GetDoubleParameter("Slope").Value)
        Assert.Equal("North", read.GetStringParameter("Name").Value)
        Assert.Equal(New Date(2020, 5, 1), read.GetProperty("Start").GetDateTimeParameter().Value)
        Assert.Equal(list.ToArray(), read.GetProperty("List").GetArrayListParameter().Array.ToArray())
        Assert.Equal(0.25, CDbl(read.GetProperty("Table").GetDataTableParameter().Value.Rows(0)(0)))
        Assert.Equal(0.25, CDbl(read.GetProperty("Tables").GetDataSetParameter().Value.Tables(0).Rows(0)(0)))
        Assert.Equal(New Rectangle(1, 2, 30, 40), read.GetProperty("Box").GetRectangleParameter().Value)

        ' A file holding a type that no parameter keeps is refused before that type is built
        listParameter.Array.Add(New Uri("file:///field"))
        read.AddProperty("Other", listParameter)
        Try
            Using fs As New FileStream(path, FileMode.Create)
                store.WriteToFile(fs)
            End Using
            Using fs As New FileStream(path, FileMode.Open)
                Assert.Throws(Of Runtime.Serialization.SerializationException)(Sub() store.ReadFromFile(fs))
            End Using
        Finally
            File.Delete(path)
        End Try
        ' After the failed read, the store still returns the same FileRoot node that was there
        ' before it.
        Assert.Same(read, store.GetObject("FileRoot"))

        ' The error log counts each error, repeats included
        ErrorHandler.DeserializationError(read, "Member not found")
        Assert.Equal(1, ErrorHandler.ErrorCount)
        ErrorHandler.DeserializationError(read, "Member not found")
        Assert.Equal(2, ErrorHandler.ErrorCount)
        ErrorHandler.ClearErrors()
    End Sub

    <Fact>
    Public Sub UnitsConvertBothWays()
        ' 60 minutes is 3600 s, checked to 6 decimal places, and UnitValue converts it back to 60.
        ' One inch is 0.0254 m. 0.00005 m is written as "50 microns".
        Dim si As Double = UnitsDefinition.SiValue(60.0, UnitsDefinition.Units.Minutes)
        Assert.Equal(3600.0, si, 6)
        Assert.Equal(60.0, UnitsDefinition.UnitValue(si, UnitsDefinition.Units.Minutes), 6)
        Assert.Equal(0.0254, UnitsDefinition.SiValue(1.0, UnitsDefinition.Units.Inches), 9)
        Assert.Equal("50 microns", UnitsDefinition.UnitTextWithUnits(0.00005, UnitsDefinition.Units.Microns))
    End Sub

    <Fact>
    Public Sub SwitchingTheUnitSystemRaisesUpdateUnitsAndConverts()
        Dim units As UnitsSystem = UnitsSystem.Instance()
        Dim reasons As New List(Of UnitsSystem.Reason)
        ' The handler is kept in a variable so the same delegate can be removed in the Finally
        ' block.
        Dim handler As UnitsSystem.UpdateUnitsEventHandler = Sub(reason) reasons.Add(reason)
        Using form As New FieldForm
            AddHandler units.UpdateUnits, handler
            Try
                ' Switching to English raises UpdateUnits once, with Reason.UnitsSystem. The
                ' linked box shows 100 m as 100 / 0.3048 ≈ 328.08 ft.
                units.UnitSystem = UnitsDefinition.UnitSystems.English
                Assert.Equal({UnitsSystem.Reason.UnitsSystem}, reasons.ToArray())
                Assert.Equal("328.08", form.Length.ValueText)
                Assert.Equal("ft", form.Length.Controls.Find("UnitsLabel", True)(0).Text)
                ' A length typed in feet is stored in meters
                form.Length.Type("10")
                Assert.Equal(3.048, form.Field.GetDoubleParameter("Length").Value, 9)
            Finally
                ' The unit system is shared, so it is put back to Metric before the handler is
                ' removed. After that, the stored 3.048 m shows as "3.05".
                units.UnitSystem = UnitsDefinition.UnitSystems.Metric
                RemoveHandler units.UpdateUnits, handler
            End Try
            Assert.Equal("3.05", form.Length.ValueText)
        End Using
    End Sub

    <Fact>
    Public Sub CommandsAndQueriesSetAndReadValuesOrReportErrors()
        Dim root As ObjectNode = NewRoot("ParseRoot")
        root.AddProperty("Count", "C", New IntegerParameter(1))
        Dim field As ObjectNode = root.AddObject("Field")
        field.AddProperty("Slope", "S0", New DoubleParameter(0.001))
        field.AddProperty("Width", New SingleParameter(2.0F))
        field.AddProperty("Name", New StringParameter("North"))

        ' A command can name a property by its full path, by its short name in any case ("c" for
        ' "C"), or by object plus short name ("Field.S0").
        Assert.Equal(Globals.ParseError.ParseOK, root.ParseCommand("ParseRoot.Count 7"))
        Assert.Equal(7, root.GetIntegerParameter("Count").Value)
        Assert.Equal(Globals.ParseError.ParseOK, root.ParseCommand("c 9"))
        Assert.Equal(Globals.ParseError.ParseOK, root.ParseCommand("Field.S0 0.002"))
        Assert.Equal(0.002, field.GetDoubleParameter("Slope").Value)

        ' In a command, an unknown object is reported as UnknownProperty. A name with no value
        ' gives NotEnoughTokens. Neither changes Count, which stays 9.
        Assert.Equal(Globals.ParseError.UnknownProperty, root.ParseCommand("NoSuchObject.Count 3"))
        Assert.Equal(Globals.ParseError.NotEnoughTokens, root.ParseCommand("Count"))
        Assert.Equal(9, root.GetIntegerParameter("Count").Value)

        Dim i As Integer, s As Single, d As Double, t As String = Nothing
        ' Each typed query reads through the same paths and short names as the commands and
        ' returns its value through the ByRef argument.
        Assert.Equal(Globals.ParseError.ParseOK, root.ParseIntegerQuery("ParseRoot.Count", i))
        Assert.Equal(Globals.ParseError.ParseOK, root.ParseSingleQuery("Field.Width", s))
        Assert.Equal(Globals.ParseError.ParseOK, root.ParseDoubleQuery("Field.S0", d))
        Assert.Equal(Globals.ParseError.ParseOK, root.ParseStringQuery("Field.Name", t))
        Assert.Equal({9.0, 2.0, 0.002}, {CDbl(i), CDbl(s), d})
        Assert.Equal("North", t)
        ' Every query names an unknown object alike
        Assert.Equal(Globals.ParseError.UnknownObject, root.ParseIntegerQuery("Nowhere.Count", i))
        Assert.Equal(Globals.ParseError.UnknownObject, root.ParseSingleQuery("Nowhere.Width", s))
        Assert.Equal(Globals.ParseError.UnknownObject, root.ParseDoubleQuery("Nowhere.S0", d))
        Assert.Equal(Globals.ParseError.UnknownObject, root.ParseStringQuery("Nowhere.Name", t))
        ' A plain name that matches no property on the root gives UnknownProperty, not
        ' UnknownObject.
        Assert.Equal(Globals.ParseError.UnknownProperty, root.ParseDoubleQuery("Missing", d))
    End Sub

    <Fact>
    Public Sub TranslationIsSavedAndLoadedAsTextAndBinary()
        Dim translator As Translator = Translator.Instance()
        ' A new folder named with a Guid keeps the saved language files apart from any earlier
        ' run.
        Dim folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Translations" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Using form As New Form With {.Name = "FieldForm"}
            Dim caption As New ctl_Label With {.Name = "LengthLabel"}
            caption.Text = "Length"
            form.Controls.Add(caption)
            ' The native set holds this form's texts, keyed by control name. "LengthLabel" is the
            ' key that the translation files carry.
            translator.DefineNativeControlSet("English (United States)")
            translator.AddNativeControlTable(form)
            Try
                ' An English variant is saved as text, to be translated by hand
                Assert.Equal(Translator.ErrorCode.OK, translator.SaveForeignLanuage(folder, "English (Canada)"))
                Dim text As String = System.IO.Path.Combine(folder, "English (Canada).txt")
                File.WriteAllLines(text, File.ReadAllLines(text).Select(
                    Function(line) If(line.StartsWith("LengthLabel" & ControlChars.Tab), "LengthLabel" & ControlChars.Tab & "Span", line)))
                ' The translator reads the language from a backslash path, as written on Windows
                Assert.Equal(Translator.ErrorCode.OK, translator.OpenForeignLanguage(folder & "\English (Canada).txt"))
                DataStore.DataStore.UpdateTranslation(form, "English (Canada)")
                Assert.Equal("Span", caption.Text)

                ' Another language, named in the new-language dialog, is saved as binary
                Dim name As String
                ' The dialog joins the language family and the variant typed into it as "German
                ' (Swiss)".
                Using dialog As New db_NewLanguage
                    dialog.Show()
                    dialog.Controls.Find("EnterLanguageVariantControl", True)(0).Text = "Swiss"
                    dialog.LanguageFamily = "German"
                    name = dialog.NewLanguage
                End Using
                Assert.Equal("German (Swiss)", name)
                ' The loaded translation, still holding "Span", is saved under the German name. No
                ' .txt file is written, and reopening the .bin file brings "Span" back.
                Assert.Equal(Translator.ErrorCode.OK, translator.SaveForeignLanuage(folder, name))
                Assert.False(File.Exists(System.IO.Path.Combine(folder, name & ".txt")))
                DataStore.DataStore.UpdateTranslation(form, "English (United States)")
                Assert.Equal("Length", caption.Text)
                Assert.Equal(Translator.ErrorCode.OK, translator.OpenForeignLanguage(folder & "\" & name & ".bin"))
                DataStore.DataStore.UpdateTranslation(form, name)
                Assert.Equal("Span", caption.Text)
            Finally
                ' The form's native texts and the shared native control set are restored, and the
                ' folder and its files are deleted, even when an assertion fails.
                DataStore.DataStore.UpdateTranslation(form, "English (United States)")
                translator.DefineNativeControlSet("English (United States)")
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    ' An n by n grid, X and Y 10 m apart, its one value rising by zStep a column, and its cells.
    Friend Shared Function RisingGrid(ByVal n As Integer, ByVal zStep As Single, ByVal units As UnitsDefinition.Units) As ContourGrid
        ' In an n by n grid, X and Y run from 0 to 10·(n−1), and Z is col·zStep, so values rise
        ' only along X.
        Dim grid As New ContourGrid(n, n)
        grid.ValueName(0) = "Depth"
        For row As Integer = 0 To n - 1
            For col As Integer = 0 To n - 1
                Dim point As New ContourPoint
                point.X = New SingleParameter(col * 10, UnitsDefinition.Units.Meters)
                point.Y = New SingleParameter(row * 10, UnitsDefinition.Units.Meters)
                point.Z.Add(New SingleParameter(col * zStep, units))
                grid.Point(row, col) = point
            Next
        Next
        For row As Integer = 0 To n - 2
            For col As Integer = 0 To n - 2
                ' The cells fill the (n−1) by (n−1) spaces between points, with corners in the
                ' same order as the example form. The edge flags mark the cells on the border of
                ' the grid.
                Dim cell As New ContourCell(row, col, grid.Point(row + 1, col), grid.Point(row + 1, col + 1), _
                    grid.Point(row, col), grid.Point(row, col + 1))
                cell.CellEdge = If(row = 0, ContourCell.Edge.Bottom, 0) Or If(row = n - 2, ContourCell.Edge.Top, 0) _
                    Or If(col = 0, ContourCell.Edge.Left, 0) Or If(col = n - 2, ContourCell.Edge.Right, 0)
                grid.Cell(row, col) = cell
            Next
        Next
        Return grid
    End Function

    <Fact>
    Public Sub ContourGridTracesTheBandAboveAValue()
        ' Values rise from 0 to 2 across three columns, so the band from 1 up covers the right half
        Dim grid As ContourGrid = RisingGrid(3, 1.0F, UnitsDefinition.Units.Meters)

        ' For n = 3 and zStep 1, the columns at X = 0, 10 and 20 hold 0, 1 and 2. The band from 1
        ' to 2 is one polygon from X 10 to 20 across the full Y range of 0 to 20.
        Dim band As ContourPolygons = grid.BuildValueContours("Depth", "D", 0, 1.0F, 2.0F, 0, UnitsDefinition.Units.Meters, 1, True)
        Assert.Equal(1, band.Polygons.Count)
        Dim corners = CType(band.Polygons(0), ArrayList).Cast(Of ContourPoint)().Select(Function(p) New PointF(p.X.Value, p.Y.Value)).ToList()
        Assert.Equal(10.0F, corners.Min(Function(p) p.X))
        Assert.Equal(20.0F, corners.Max(Function(p) p.X))
        Assert.Equal(0.0F, corners.Min(Function(p) p.Y))
        Assert.Equal(20.0F, corners.Max(Function(p) p.Y))
        ' No point reaches a value above the grid, so nothing is traced
        Assert.Empty(grid.BuildValueContours("Depth", "D", 0, 3.0F, 4.0F, 0, UnitsDefinition.Units.Meters, 2, True).Polygons)
    End Sub

    <Fact>
    Public Sub ExplorerListsTheTree()
        Using form As New FieldForm
            Dim explorer As DataStoreExplorer = DataStoreExplorer.Instance()
            explorer.DisplayObjectNode(form.Root)
            Dim tree As TreeView = CType(explorer.Controls.Find("DataStoreTreeView", True)(0), TreeView)
            Dim names As New List(Of String)
            Dim walk As Action(Of TreeNodeCollection) = Sub(nodes)
                                                            For Each node As TreeNode In nodes
                                                                names.Add(node.Text)
                                                                walk(node.Nodes)
                                                            Next
                                                        End Sub
            walk(tree.Nodes)
            Assert.Contains(names, Function(n) n.Contains("Field"))
            Assert.Contains(names, Function(n) n.Contains("Length"))
            ' Property entries in the explorer tree show their value as "Value = …".
            Assert.Contains(names, Function(n) n.Contains("Value = "))
        End Using
    End Sub

    ' A table of one column X holding 10 and the second value
    Private Shared Function TwoRowTable(ByVal second As Double) As DataTableParameter
        ' The table holds 10 in row 0 and second in row 1. The tests below edit it and insert rows
        ' between these two values.
        Dim table As New DataTable("Table")
        table.Columns.Add("X", GetType(Double))
        table.Rows.Add(10.0)
        table.Rows.Add(second)
        Dim dtp As New DataTableParameter()
        dtp.Value = table
        Return dtp
    End Function

    Private Class TableControl
        Inherits ctl_DataTableParameter
        ''' <summary>
        ''' The subclass makes InsertNRowsAfter callable from the tests.
        ''' </summary>
        Public Sub InsertAfter(ByVal row As Integer)
            InsertNRowsAfter(row)
        End Sub
    End Class

    <Fact>
    Public Sub UndoLeavesNoCellEditorWithTheOldValue()
        Dim root As ObjectNode = NewRoot("EditRoot")
        root.EnableUndoRedo = True
        root.AddObject("Field").AddProperty("Table", "Tb", TwoRowTable(100.0))
        Dim grid As New TableControl()
        Using host As New Form()
            host.Controls.Add(grid)
            host.Show()
            grid.LinkToModel(root, root.GetProperty("Field.Table"))
            grid.UpdateUI()
            ' Edit 100 to 120, move on, then come back so the editor shows 120
            grid.CurrentCell = New DataGridCell(1, 0)
            Dim editors = grid.Controls.OfType(Of TextBox)()
            editors.First(Function(t) t.Visible).Text = "120"
            grid.CurrentCell = New DataGridCell(0, 0)
            grid.CurrentCell = New DataGridCell(1, 0)
            Assert.Equal("120", editors.First(Function(t) t.Visible).Text)

            ' Undo puts 100 back in the table, and no visible editor may still hold the 120 that
            ' was edited before.
            root.Undo()
            Assert.Equal(100.0, CDbl(root.GetProperty("Field.Table").GetDataTableParameter().Value.Rows(1)(0)))
            Assert.DoesNotContain(editors, Function(t) t.Visible AndAlso t.Text = "120")
        End Using
    End Sub

    <Fact>
    Public Sub InsertNRowsAsksForTheCountAndInterpolates()
        Dim root As ObjectNode = NewRoot("GridRoot")
        root.AddProperty("Table", "Tb", TwoRowTable(20.0))

        Dim grid As New TableControl()
        grid.LinkToModel(root, root.GetProperty("Table"))
        Dim host As New Form()
        host.Controls.Add(grid)
        host.Show()
        grid.UpdateUI()
        ' InsertNRowsAfter waits in a modal dialog. The timer ticks on the UI thread during that
        ' dialog, answers 4 and closes it with OK.
        Dim answer As New Timer With {.Interval = 50}
        AddHandler answer.Tick,
            Sub()
                Dim db As db_GetIntegerValue = Application.OpenForms.OfType(Of db_GetIntegerValue).FirstOrDefault()
                If db IsNot Nothing AndAlso db.Visible Then
                    ' The dialog allows at most MaxRows − 2, the number of rows still free beside
                    ' the two the table already has.
                    Assert.Equal(grid.MaxRows - 2, db.MaxValue)
                    db.Value = 4
                    db.DialogResult = DialogResult.OK
                End If
            End Sub
        answer.Start()
        grid.InsertAfter(0)
        answer.Dispose()
        host.Close()

        Dim result As DataTable = root.GetProperty("Table").GetDataTableParameter().Value
        ' Four rows inserted between 10 and 20 are evenly spaced: the step is (20 − 10) / 5 = 2,
        ' giving 12, 14, 16 and 18.
        Assert.Equal({10.0, 12.0, 14.0, 16.0, 18.0, 20.0}, result.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub LeavingAnEmptyUndefinedBoxAddsNoUndoStep()
        Using form As New FieldForm
            ' An empty entry leaves the stored value as it was. After two empty entries, Undo
            ' still finds Length at 100 and, later, Count at 20.
            form.Length.Type("")
            form.Length.Type("")
            form.Root.Undo()
            Assert.Equal("100", form.Length.ValueText)
            form.Count.Type("")
            form.Count.Type("")
            form.Root.Undo()
            Assert.Equal(20, form.Field.GetIntegerParameter("Count").Value)
        End Using
    End Sub

    <Fact>
    Public Sub LongNumbersAreShownWhole()
        Using form As New FieldForm
            form.Field.SetParameter("Length", New DoubleParameter(123456789.0, UnitsDefinition.Units.Meters))
            form.Field.SetParameter("Count", New IntegerParameter(12345678))
            ' Large values are shown as plain digits, with no exponent.
            Assert.Equal("123456789", form.Length.ValueText)
            Assert.Equal("12345678", form.Count.Controls.OfType(Of TextBox)().First().Text)
        End Using
    End Sub

    <Fact>
    Public Sub TablesExportedSideBySideKeepTheirColumnsAndTheFirstImportsBack()
        Dim inflow As New DataTable("Inflow")
        inflow.Columns.Add("X (m)", GetType(Double))
        inflow.Columns.Add("Y (m)", GetType(Double))
        inflow.Rows.Add(1.0, 2.0)
        inflow.Rows.Add(3.0, 4.0)
        Dim outflow As New DataTable("Outflow")
        outflow.Columns.Add("U (m)", GetType(Double))
        outflow.Columns.Add("V (m)", GetType(Double))
        outflow.Rows.Add(5.0, 6.0)
        outflow.Rows.Add(7.0, 8.0)
        Dim tables As New DataSet()
        tables.Tables.Add(inflow)
        tables.Tables.Add(outflow)
        Dim root As ObjectNode = NewRoot("ExportRoot")
        root.AddProperty("Inflows", New DataSetParameter(tables))
        Dim parameter As DataSetParameter = root.GetProperty("Inflows").GetDataSetParameter()
        inflow = parameter.Value.Tables(0)
        Dim folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Tables" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            ' The file's second line holds the headings of both tables side by side. The third
            ' line holds the first row of each table.
            Assert.True(parameter.Export(folder & "\tables.txt"))
            Dim lines() As String = File.ReadAllLines(System.IO.Path.Combine(folder, "tables.txt"))
            Assert.Equal({"X (m)", "Y (m)", "U (m)", "V (m)"}, lines(1).Split(ControlChars.Tab))
            Assert.Equal({"1", "2", "5", "6"}, lines(2).Split(ControlChars.Tab))

            ' The second table's columns are extra fields for the first table
            inflow.Rows.Clear()
            ' Importing into the first table reads only its own two columns and restores its two
            ' rows.
            Assert.True(parameter.Import(folder & "\tables.txt"))
            Assert.Equal({1.0, 2.0, 3.0, 4.0}, inflow.Rows.Cast(Of DataRow).SelectMany(Function(r) {CDbl(r(0)), CDbl(r(1))}).ToArray())
            ' A failed import, as of a missing file, leaves the table its own name
            Assert.False(parameter.Import(folder & "\missing.txt"))
            Assert.Equal("Inflow", inflow.TableName)

            ' A file with a title and headings but no data lines is no table
            File.WriteAllLines(System.IO.Path.Combine(folder, "empty.txt"), {"Inflow", "X (m)" & ControlChars.Tab & "Y (m)"})
            Using reader As New StreamReader(System.IO.Path.Combine(folder, "empty.txt"))
                ' A file with a title and headings but no data lines is refused with False.
                Assert.False(DataStore.Utilities.ImportFromFile(inflow.Copy(), reader))
            End Using
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub PastedTextSkipsATitleEndingInAValue()
        Dim table As New DataTable("Advance")
        table.Columns.Add("X (m)", GetType(Double))
        table.Columns.Add("Z (m)", GetType(Double))
        table.Rows.Add(0.0, 0.0)
        Clipboard.SetText("Run 2 m" & vbCrLf & "X (m)" & vbTab & "Z (m)" & vbCrLf & "10" & vbTab & "60" & vbCrLf & "20" & vbTab & "150")
        ' The title and heading lines are skipped. The two data rows replace the table's single
        ' (0, 0) row.
        Assert.True(DataStore.Utilities.PasteFromClipboard(table, True))
        Assert.Equal({10.0, 60.0, 20.0, 150.0}, table.Rows.Cast(Of DataRow).SelectMany(Function(r) {CDbl(r(0)), CDbl(r(1))}).ToArray())
        ' Data with an extra column keeps its first line, though that line is taken for a title
        Clipboard.SetText("10" & vbTab & "60" & vbTab & "1" & vbCrLf & "20" & vbTab & "150" & vbTab & "2")
        Assert.True(DataStore.Utilities.PasteFromClipboard(table, True))
        Assert.Equal({10.0, 60.0, 20.0, 150.0}, table.Rows.Cast(Of DataRow).SelectMany(Function(r) {CDbl(r(0)), CDbl(r(1))}).ToArray())
    End Sub

    <Fact>
    Public Sub TranslatedControlsTakeNothingAsText()
        Dim controls() As Control = {New ctl_Label, New ctl_button, New ctl_CheckParameter, New ctl_GroupBox, New ctl_RadioButton}
        ' Each translated control accepts Nothing as Text after holding a value, and its Text is
        ' then Nothing or empty.
        For Each control As Control In controls
            control.Text = "Length"
            control.Text = Nothing
            Assert.True(String.IsNullOrEmpty(control.Text))
        Next
        Dim grid As New ctl_DataTableParameter
        grid.CaptionText = "Advance"
        grid.CaptionText = Nothing
        Assert.True(String.IsNullOrEmpty(grid.CaptionText))
    End Sub

    <Fact>
    Public Sub UnnamedTabPagesKeepTheirOwnTextsWhenTranslated()
        Using tabs As New ctl_TabControl
            tabs.TabPages.Add(New TabPage("Inputs"))
            tabs.TabPages.Add(New TabPage("Results"))
            ' Pages without names are not replaced by translation, so their texts are the same
            ' during translation and after it stops.
            tabs.StartTranslation()
            Assert.Equal({"Inputs", "Results"}, tabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Text).ToArray())
            tabs.StopTranslation()
            Assert.Equal({"Inputs", "Results"}, tabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Text).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub TableControlRangeChecksASingleRowAndKeepsItsFixedMenuShort()
        Dim root As ObjectNode = NewRoot("RangeRoot")
        Dim table As New DataTable("Table")
        table.Columns.Add("X", GetType(Double))
        table.Rows.Add(10.0)
        Dim dtp As New DataTableParameter()
        dtp.Value = table
        root.AddProperty("Table", "Tb", dtp)
        Using host As New Form()
            Dim grid As New TableControl()
            host.Controls.Add(grid)
            host.Show()
            grid.LinkToModel(root, root.GetProperty("Table"))
            grid.UpdateUI()
            ' The table's single value of 10 is above a first-column maximum of 5, so an error is
            ' set on the grid.
            grid.FirstColumnMaximum = 5.0
            Assert.NotEqual(String.Empty, grid.ErrorProvider.GetError(grid))

            grid.AllRowsFixed = True
            Dim edit As New MenuItem("Edit")
            ' With every row fixed, running the popup twice on the same menu leaves two items. The
            ' second popup does not add the items again.
            grid.EditMenu_Popup(edit)
            grid.EditMenu_Popup(edit)
            Assert.Equal(2, edit.MenuItems.Count)
        End Using
    End Sub

End Class
