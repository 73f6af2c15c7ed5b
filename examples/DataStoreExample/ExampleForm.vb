''' <summary>
''' A form whose parameter controls are bound to a DataStore tree, with menus for undo and redo,
''' saving and opening the tree, the script recorder, the explorer, units and languages.
''' </summary>
Public Class ExampleForm
  Inherits Form

  Private Const NativeLanguage As String = "English (United States)"

  Private mRoot As ObjectNode
  Private WithEvents mRecorder As ScriptRecorder
  Private mLanguageFolder As String = Environment.CurrentDirectory

  Private LengthControl As New ctl_DoubleParameter
  Private FurrowsControl As New ctl_IntegerParameter
  Private ShapeControl As New ctl_SelectParameter
  Private BlockedEnd As New ctl_CheckParameter
  Private Advance As New ctl_DataTableParameter
  Private UndoItem As New MenuItem("&Undo", AddressOf Undo_Click)
  Private RedoItem As New MenuItem("&Redo", AddressOf Redo_Click)
  Private MetricItem As New MenuItem("&Metric", AddressOf Units_Click)
  Private EnglishItem As New MenuItem("&English", AddressOf Units_Click)

  Public Shared Sub Main()
    Application.Run(New ExampleForm)
  End Sub

  Public Sub New()
    Me.Name = "ExampleForm"
    Me.Text = "DataStore example"
    Me.ClientSize = New Size(520, 430)

    ' The tree: a root with undo, and one object holding the parameters. Undo and redo walk the
    ' root's objects, so the properties sit one level down.
    mRoot = DataStore.DataStore.Instance().AddRoot("Example")
    mRoot.EnableUndoRedo = True
    Dim field As ObjectNode = mRoot.AddObject("Field")
    field.AddProperty("Length", New DoubleParameter(200, UnitsDefinition.Units.Meters))
    field.AddProperty("Furrows", New IntegerParameter(12))
    field.AddProperty("Shape", New IntegerParameter(2))
    field.AddProperty("BlockedEnd", New BooleanParameter(False))
    Dim table As New DataTable("Advance")
    table.Columns.Add("Distance (m)", GetType(Double))
    table.Columns.Add("Time (s)", GetType(Double))
    table.Rows.Add(0.0, 0.0)
    table.Rows.Add(100.0, 1800.0)
    table.Rows.Add(200.0, 5400.0)
    Dim advanceTable As New DataTableParameter
    advanceTable.Value = table
    field.AddProperty("Advance", advanceTable)

    ' Each label is named like its control ("LengthLabel", "LengthControl") so the translator
    ' pairs them.
    Dim group As New ctl_GroupBox
    group.Name = "FieldGroup"
    group.Text = "Field"
    group.SetBounds(10, 10, 500, 150)
    AddRow(group, "Length", LengthControl, 25)
    AddRow(group, "Furrows", FurrowsControl, 55)
    AddRow(group, "Shape", ShapeControl, 85)
    BlockedEnd.Name = "BlockedEnd"
    BlockedEnd.Text = "Blocked end"
    BlockedEnd.SetBounds(10, 115, 200, 24)
    group.Controls.Add(BlockedEnd)
    Advance.Name = "Advance"
    Advance.CaptionText = "Advance"
    Advance.SetBounds(10, 170, 500, 250)
    Me.Controls.Add(group)
    Me.Controls.Add(Advance)

    ' The translator finds menu items by caption, so each caption is used once.
    Dim editMenu As New MenuItem("&Edit", New MenuItem() {UndoItem, RedoItem})
    AddHandler editMenu.Popup, AddressOf EditMenu_Popup
    Dim unitsMenu As New MenuItem("U&nits", New MenuItem() {MetricItem, EnglishItem})
    AddHandler unitsMenu.Popup, AddressOf UnitsMenu_Popup
    Me.Menu = New MainMenu(New MenuItem() { _
      New MenuItem("&File", New MenuItem() { _
        New MenuItem("&Save...", AddressOf Save_Click), _
        New MenuItem("&Open...", AddressOf Open_Click)}), _
      editMenu, _
      New MenuItem("&Tools", New MenuItem() { _
        New MenuItem("&Script Recorder", AddressOf ScriptRecorder_Click), _
        New MenuItem("&DataStore Explorer", AddressOf Explorer_Click)}), _
      unitsMenu, _
      New MenuItem("&Language", New MenuItem() { _
        New MenuItem("&New...", AddressOf NewLanguage_Click), _
        New MenuItem("Open &Language...", AddressOf OpenLanguage_Click), _
        New MenuItem("&Save Translation", AddressOf SaveLanguage_Click), _
        New MenuItem("English (&US)", AddressOf English_Click)})})

    ' The native texts of this form and its menu, for translation files and for switching back.
    Translator.Instance().DefineNativeControlSet(NativeLanguage)
    Translator.Instance().AddNativeControlTable(Me)
  End Sub

  ''' <summary>
  ''' Links once the grid has its handle: under Mono the grid binds its data source again when the
  ''' handle is made, and a grid linked before that edits a table the control no longer watches.
  ''' </summary>
  Private Sub ExampleForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    LinkControls()
  End Sub

  Private Sub AddRow(ByVal group As Control, ByVal name As String, ByVal control As Control, ByVal top As Integer)
    Dim label As New ctl_Label
    label.Name = name & "Label"
    label.Text = name
    label.SetBounds(10, top + 3, 120, 20)
    control.Name = name & "Control"
    control.SetBounds(140, top, 160, 24)
    group.Controls.Add(label)
    group.Controls.Add(control)
  End Sub

  ''' <summary>
  ''' Binds the controls to the tree's properties; run again after Open, which replaces the tree's
  ''' objects.
  ''' </summary>
  Private Sub LinkControls()
    mRoot = DataStore.DataStore.Instance().GetRoot("Example")
    Dim field As ObjectNode = mRoot.GetObject("Field")
    ' The controls mark undo on the node they are linked with, so that is the root.
    LengthControl.LinkToModel(mRoot, field.GetProperty("Length"))
    FurrowsControl.LinkToModel(mRoot, field.GetProperty("Furrows"))
    ' The choices live on the property (its EnumList), so they are added after linking.
    ShapeControl.LinkToModel(mRoot, field.GetProperty("Shape"))
    ShapeControl.Clear()
    ShapeControl.Add("Border", 0)
    ShapeControl.Add("Basin", 1)
    ShapeControl.Add("Furrow", 2)
    ShapeControl.UpdateUI()
    BlockedEnd.LinkToModel(mRoot, field.GetProperty("BlockedEnd"))
    Advance.LinkToModel(mRoot, field.GetProperty("Advance"))
    Advance.UpdateUI()
    If mRecorder IsNot Nothing Then mRecorder.ObjectNode = mRoot
  End Sub

  ' Edit: the controls mark undo and follow the restored values through PropertyChanged.
  Private Sub EditMenu_Popup(ByVal sender As Object, ByVal e As EventArgs)
    UndoItem.Enabled = mRoot.CanUndo()
    RedoItem.Enabled = mRoot.CanRedo()
  End Sub

  Private Sub Undo_Click(ByVal sender As Object, ByVal e As EventArgs)
    mRoot.Undo()
  End Sub

  Private Sub Redo_Click(ByVal sender As Object, ByVal e As EventArgs)
    mRoot.Redo()
  End Sub

  ' File: the whole store, units included, in one binary file.
  Private Sub Save_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim dialog As New SaveFileDialog
    dialog.Filter = "DataStore files (*.dat)|*.dat"
    If dialog.ShowDialog(Me) = DialogResult.OK Then
      Using stream As New IO.FileStream(dialog.FileName, IO.FileMode.Create)
        DataStore.DataStore.Instance().WriteToFile(stream)
      End Using
    End If
  End Sub

  Private Sub Open_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim dialog As New OpenFileDialog
    dialog.Filter = "DataStore files (*.dat)|*.dat"
    If dialog.ShowDialog(Me) = DialogResult.OK Then
      Using stream As New IO.FileStream(dialog.FileName, IO.FileMode.Open)
        DataStore.DataStore.Instance().ReadFromFile(stream)
      End Using
      UnitsSystem.Instance().LinkToDataStore()
      LinkControls()
    End If
  End Sub

  ' Tools: the recorder lists and records edits; playing hands each line back to the tree.
  Private Sub ScriptRecorder_Click(ByVal sender As Object, ByVal e As EventArgs)
    If mRecorder Is Nothing OrElse mRecorder.IsDisposed Then
      mRecorder = New ScriptRecorder
      mRecorder.ObjectNode = mRoot
    End If
    mRecorder.Show()
  End Sub

  Private Sub Recorder_RemoteCommand(ByVal command As String, ByRef result As Integer) Handles mRecorder.RemoteCommand
    ' Recorded lines name only the property, so each command drills down to the object holding it.
    result = mRoot.ParseCommand(command, True)
  End Sub

  Private Sub Recorder_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles mRecorder.FormClosed
    DataStore.DataStore.EnableScriptRecording = False
  End Sub

  Private Sub Explorer_Click(ByVal sender As Object, ByVal e As EventArgs)
    DataStoreExplorer.Instance().DisplayObjectNode(DataStore.DataStore.Instance())
    DataStoreExplorer.Instance().Show()
  End Sub

  ' Units: the linked controls repaint on UnitsSystem.UpdateUnits.
  Private Sub UnitsMenu_Popup(ByVal sender As Object, ByVal e As EventArgs)
    MetricItem.Checked = UnitsSystem.Instance().UnitSystem = UnitsDefinition.UnitSystems.Metric
    EnglishItem.Checked = Not MetricItem.Checked
  End Sub

  Private Sub Units_Click(ByVal sender As Object, ByVal e As EventArgs)
    If sender Is MetricItem Then
      UnitsSystem.Instance().UnitSystem = UnitsDefinition.UnitSystems.Metric
    Else
      UnitsSystem.Instance().UnitSystem = UnitsDefinition.UnitSystems.English
    End If
  End Sub

  ' Language: New writes a text template of this form's texts under the new language's name; a
  ' translator fills its second column. Open reads a .txt or .bin and switches the texts.
  Private Sub NewLanguage_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim dialog As New db_NewLanguage
    If dialog.ShowDialog(Me) = DialogResult.OK Then
      Dim folder As New FolderBrowserDialog
      folder.SelectedPath = mLanguageFolder
      If folder.ShowDialog(Me) = DialogResult.OK Then
        mLanguageFolder = folder.SelectedPath
        If Translator.Instance().SaveNativeLanguage(mLanguageFolder, dialog.NewLanguage) = Translator.ErrorCode.OK Then
          MsgBox(IO.Path.Combine(mLanguageFolder, dialog.NewLanguage & ".txt") & " written: translate its second column, then open it with Language > Open Language.")
        End If
      End If
    End If
  End Sub

  Private Sub OpenLanguage_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim dialog As New OpenFileDialog
    dialog.Filter = "Translations (*.txt;*.bin)|*.txt;*.bin"
    dialog.InitialDirectory = mLanguageFolder
    If dialog.ShowDialog(Me) = DialogResult.OK Then
      ' The translator takes the language name from after the last backslash.
      If Translator.Instance().OpenForeignLanguage(dialog.FileName.Replace("/", "\")) = Translator.ErrorCode.OK Then
        mLanguageFolder = IO.Path.GetDirectoryName(dialog.FileName)
        SetLanguage(IO.Path.GetFileNameWithoutExtension(dialog.FileName))
      End If
    End If
  End Sub

  Private Sub SaveLanguage_Click(ByVal sender As Object, ByVal e As EventArgs)
    ' The open language goes next to the file it came from: a .bin, or a .txt for English variants.
    Translator.Instance().SaveForeignLanuage(mLanguageFolder)
  End Sub

  Private Sub English_Click(ByVal sender As Object, ByVal e As EventArgs)
    SetLanguage(NativeLanguage)
  End Sub

  Private Sub SetLanguage(ByVal language As String)
    Translator.ForeignLanguage = language
    DataStore.DataStore.UpdateTranslation(Me, language)
  End Sub

End Class
