Imports System.IO
Imports DataStore

Public Class DataStoreTests

    Private Shared Function NewRoot(ByVal id As String) As ObjectNode
        Dim store As DataStore.DataStore = DataStore.DataStore.Instance
        store.RemoveRoot(id)
        Return store.AddRoot(id)
    End Function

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

        Dim same As ObjectNode = DataStore.DataStore.Instance.GetObject("TypedRoot.Field")
        Assert.Same(field, same)
        Assert.Equal(100.0, same.GetDoubleParameter("Length").Value)
        Assert.Equal(20, same.GetIntegerParameter("Cells").Value)
        Assert.Equal("North", same.GetStringParameter("Name").Value)
        Assert.Equal(12.5, CDbl(same.GetProperty("Table").GetDataTableParameter().Value.Rows(0)(0)))
        ' A missing intermediate object is not created
        Assert.Null(root.AddObject("Missing.Child"))
    End Sub

    <Fact>
    Public Sub UndoAndRedoRestoreAChange()
        Dim root As ObjectNode = NewRoot("UndoRoot")
        root.EnableUndoRedo = True
        Dim field As ObjectNode = root.AddObject("Field")
        field.AddProperty("Depth", "D", New DoubleParameter(1.0, UnitsDefinition.Units.Meters))

        root.MarkForUndo("Set depth")
        field.SetParameter("Depth", New DoubleParameter(2.0, UnitsDefinition.Units.Meters))
        Assert.Equal(2.0, field.GetDoubleParameter("Depth").Value)

        root.Undo()
        Assert.Equal(1.0, field.GetDoubleParameter("Depth").Value)
        Assert.Equal("Set depth", CStr(root.RedoList()(0)))

        root.Redo()
        Assert.Equal(2.0, field.GetDoubleParameter("Depth").Value)
        Assert.Null(root.RedoList())
    End Sub

    <Fact>
    Public Sub TreeIsWrittenToAFileAndReadBack()
        Dim store As DataStore.DataStore = DataStore.DataStore.Instance
        Dim root As ObjectNode = NewRoot("FileRoot")
        root.AddProperty("Slope", "S0", New DoubleParameter(0.005))
        Dim path As String = System.IO.Path.GetTempFileName()
        Try
            Using fs As New FileStream(path, FileMode.Create)
                store.WriteToFile(fs)
            End Using
            root.SetParameter("Slope", New DoubleParameter(0.5))
            Using fs As New FileStream(path, FileMode.Open)
                store.ReadFromFile(fs)
            End Using
            Assert.Equal(0.005, store.GetObject("FileRoot").GetDoubleParameter("Slope").Value)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub UnitsConvertBothWays()
        Dim si As Double = UnitsDefinition.SiValue(60.0, UnitsDefinition.Units.Minutes)
        Assert.Equal(3600.0, si, 6)
        Assert.Equal(60.0, UnitsDefinition.UnitValue(si, UnitsDefinition.Units.Minutes), 6)
        Assert.Equal(0.0254, UnitsDefinition.SiValue(1.0, UnitsDefinition.Units.Inches), 9)
    End Sub

    <Fact>
    Public Sub ParsedCommandsSetValuesOrReportErrors()
        Dim root As ObjectNode = NewRoot("ParseRoot")
        root.AddProperty("Count", "C", New IntegerParameter(1))

        Assert.Equal(Globals.ParseError.ParseOK, root.ParseCommand("ParseRoot.Count 7"))
        Assert.Equal(7, root.GetIntegerParameter("Count").Value)
        Assert.Equal(Globals.ParseError.ParseOK, root.ParseCommand("c 9"))
        Assert.Equal(9, root.GetIntegerParameter("Count").Value)

        Assert.Equal(Globals.ParseError.UnknownProperty, root.ParseCommand("NoSuchObject.Count 3"))
        Assert.Equal(Globals.ParseError.NotEnoughTokens, root.ParseCommand("Count"))
        Assert.Equal(9, root.GetIntegerParameter("Count").Value)
    End Sub

    Private Class TableControl
        Inherits ctl_DataTableParameter
        Public Sub InsertAfter(ByVal row As Integer)
            InsertNRowsAfter(row)
        End Sub
    End Class

    <Fact>
    Public Sub InsertNRowsAsksForTheCountAndInterpolates()
        Dim root As ObjectNode = NewRoot("GridRoot")
        Dim table As New DataTable("Table")
        table.Columns.Add("X", GetType(Double))
        table.Rows.Add(10.0)
        table.Rows.Add(20.0)
        Dim dtp As New DataTableParameter()
        dtp.Value = table
        root.AddProperty("Table", "Tb", dtp)

        Dim grid As New TableControl()
        grid.LinkToModel(root, root.GetProperty("Table"))
        Dim host As New Form()
        host.Controls.Add(grid)
        host.Show()
        grid.UpdateUI()
        Dim answer As New Timer With {.Interval = 50}
        AddHandler answer.Tick,
            Sub()
                Dim db As db_GetIntegerValue = Application.OpenForms.OfType(Of db_GetIntegerValue).FirstOrDefault()
                If db IsNot Nothing AndAlso db.Visible Then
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
        Assert.Equal({10.0, 12.0, 14.0, 16.0, 18.0, 20.0}, result.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))).ToArray())
    End Sub

End Class
