' A script recorder window that keeps a text script of commands, one per line. While recording is
' on, commands are appended to the script. Replay raises RemoteCommand once per line, in order.
' Scripts are saved to and opened from .txt files. The View items write a listing of the command
' and query syntax of mObjectNode's objects into the script. The shared state is mFilename and the
' EnableScriptRecording flag: Save falls back to Save As when no file name is set, and Save As
' stores the chosen path and then calls Save back to write it.
Option Explicit On

Public Class ScriptRecorder
    ''' <summary>
    ''' Holds the current script path; an empty value means no file yet, which makes SaveScript
    ''' prompt for one.
    ''' </summary>
    Private mFilename As String
    ''' <summary>
    ''' Root node whose mObjectList the View language items walk; while it is Nothing, those items
    ''' return without writing anything.
    ''' </summary>
    Private mObjectNode As ObjectNode
    Private mHelpFilepath As String
    ''' <summary>
    ''' Keyword passed to the help file's keyword index by the Command Line Scripts menu item.
    ''' </summary>
    Private mCommandLineHelp As String = "Command Line Scripts"

    Public ReadOnly Property Filename() As String
        Get
            Return mFilename
        End Get
    End Property
    Public Property ObjectNode() As ObjectNode
        Get
            Return mObjectNode
        End Get
        Set(ByVal value As ObjectNode)
            mObjectNode = value
        End Set
    End Property
    Public Property HelpFilepath() As String
        Get
            Return mHelpFilepath
        End Get
        Set(ByVal value As String)
            mHelpFilepath = value
        End Set
    End Property
    Public Property CommandLineHelp() As String
        Get
            Return mCommandLineHelp
        End Get
        Set(ByVal value As String)
            mCommandLineHelp = value
        End Set
    End Property
    Public Sub RecordCommand(ByVal Command As String)
        If EnableScriptRecording = True Then
            ' Commands are appended only while recording is on. Each is ended with a line feed, so
            ' Script.Lines later yields one entry per command.
            Script.AppendText(Command & ControlChars.Lf)
        End If
    End Sub
    ''' <summary>
    ''' Replays the script by raising RemoteCommand for each line of Script, top to bottom, and
    ''' waits for each handler to return before the next line. Result is passed ByRef and is not
    ''' reset between lines, and its value is never read here.
    ''' </summary>
    Public Sub PlayCommands()
        Dim Lines() As String = Script.Lines
        Dim Command As String
        Dim Result As Integer

        For Each Command In Lines
            RaiseEvent RemoteCommand(Command, Result)
            ' Lets the form process pending messages between commands, so the window stays
            ' responsive during a long replay.
            Application.DoEvents()
        Next
    End Sub
    Public Event RemoteCommand(ByVal [command] As String, ByRef result As Integer)
    ''' <summary>
    ''' On OK the chosen path is stored and SaveScript does the writing. On Cancel, mFilename and
    ''' the file are left as they were. Any exception is shown in a message box rather than raised.
    ''' </summary>
    Public Sub SaveAsScript()
        Dim Dlg As New SaveFileDialog
        Dim Msg As String
        Dim Sw As IO.StreamWriter = Nothing

        Dlg.Filter = "txt files (*.txt)|*.txt"
        Dlg.RestoreDirectory = True

        Try
            If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                mFilename = Dlg.FileName
                SaveScript()
            End If
        Catch ex As Exception
            Msg = "Error opening or writing file" & vbCr & vbCr & ex.Message
            MsgBox(Msg, MsgBoxStyle.Exclamation, Title:="Save Error")
        Finally
            If Not Sw Is Nothing Then
                Sw.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Saves to mFilename, overwriting that file. A Nothing or empty name goes to SaveAsScript,
    ''' which calls back here only after a name has been chosen, so a cancelled dialog ends the
    ''' round trip.
    ''' </summary>
    Public Sub SaveScript()
        Dim Msg As String
        Dim Line As String
        Dim Lines() As String
        Dim Sw As IO.StreamWriter = Nothing

        If mFilename Is Nothing Then
            SaveAsScript()
        ElseIf mFilename = String.Empty Then
            SaveAsScript()
        Else
            Try
                If 0 < mFilename.Length Then
                    Sw = New IO.StreamWriter(mFilename)
                    If Not Sw Is Nothing Then
                        Lines = Script.Lines
                        For Each Line In Lines
                            Sw.WriteLine(Line)
                        Next
                    End If
                    ' The title shows the path only when every line was written without an
                    ' exception.
                    Me.Text = "Script Recorder - " & mFilename
                End If
            Catch ex As Exception
                Msg = "Error opening or writing file" & vbCr & vbCr & ex.Message
                MsgBox(Msg, MsgBoxStyle.Exclamation, Title:="Save Error")
            Finally
                ' Closing in Finally flushes and releases the file even when writing fails
                ' partway.
                If Not Sw Is Nothing Then
                    Sw.Close()
                    Sw = Nothing
                End If
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Replaces the script with the contents of a chosen file, normalising each line as it is read.
    ''' Example: a tab, then "SET x", then a tab becomes " SET x " after the replace and "SET x"
    ''' after the trim. A line with only whitespace is skipped.
    ''' </summary>
    Public Sub OpenScript()
        Dim Dlg As New OpenFileDialog
        Dim Msg As String
        Dim Line As String
        Dim Sr As IO.StreamReader = Nothing

        Dlg.Filter = "txt files (*.txt)|*.txt"
        Dlg.RestoreDirectory = True

        Try
            If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' The path is stored before the file is read, so a later Save targets this file
                ' even if reading fails; the script then holds only the lines read before the
                ' error.
                mFilename = Dlg.FileName
                If 0 < mFilename.Length Then
                    Sr = New IO.StreamReader(mFilename)
                    If Not Sr Is Nothing Then
                        Script.Clear()

                        Line = Sr.ReadLine()
                        Do Until Line Is Nothing
                            ' Tabs become spaces and the line is trimmed. Blank lines are dropped,
                            ' and each kept line is re-ended with a line feed like a recorded
                            ' command.
                            Line = Line.Replace(ControlChars.Tab, " ").Trim()
                            If Line <> String.Empty Then
                                Script.AppendText(Line & ControlChars.Lf)
                            End If
                            Line = Sr.ReadLine
                        Loop
                    End If
                    Me.Text = "Script Recorder - " & mFilename
                End If
            End If
        Catch ex As Exception
            Msg = "Error opening or reading file" & vbCr & vbCr & ex.Message
            MsgBox(Msg, MsgBoxStyle.Exclamation, Title:="Open/Read Error")
        Finally
            If Not Sr Is Nothing Then
                Sr.Close()
                Sr = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Starting with an empty name makes the first Save prompt for a file. Registering the form in
    ''' DataStore.ScriptRecorder makes it reachable from elsewhere until FormClosed clears the
    ''' reference.
    ''' </summary>
    Private Sub ScriptRecorder_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mFilename = String.Empty
        DataStore.ScriptRecorder = Me
    End Sub

    Private Sub ScriptRecorder_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        DataStore.ScriptRecorder = Nothing
    End Sub

    ''' <summary>
    ''' Starts a new untitled script; the recording state is left unchanged.
    ''' </summary>
    Private Sub FileNewItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileNewItem.Click
        mFilename = String.Empty
        Script.Clear()
    End Sub

    Private Sub FileOpenItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileOpenItem.Click
        OpenScript()
    End Sub

    Private Sub FileSaveItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileSaveItem.Click
        SaveScript()
    End Sub

    Private Sub FileSaveAsItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileSaveAsItem.Click
        SaveAsScript()
    End Sub

    Private Sub FileExitItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileExitItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The menu text doubles as the recording state. Any text other than "&amp;Record Script"
    ''' counts as recording, so a click turns recording off, and the flag and the text always change
    ''' together.
    ''' </summary>
    Private Sub ScriptRecordStopItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScriptRecordStopItem.Click
        If ScriptRecordStopItem.Text = "&Record Script" Then
            EnableScriptRecording = True
            ScriptRecordStopItem.Text = "&Stop Recording"
        Else
            EnableScriptRecording = False
            ScriptRecordStopItem.Text = "&Record Script"
        End If
    End Sub

    Private Sub ScriptPlayItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScriptPlayItem.Click
        PlayCommands()
    End Sub

    ''' <summary>
    ''' For each object with properties, writes one syntax line per property. An enum property lists
    ''' its names: ID "P" with items On and Off gives "P On | Off". Any other property that has a
    ''' parameter and is not query-only gives its ID followed by the parameter's type string.
    ''' </summary>
    Private Sub ViewCommandLanguageItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewCommandLanguageItem.Click
        Dim ONode As ObjectNode
        Dim PNode As PropertyNode
        Dim Command As String
        Dim List As ArrayList
        Dim CLI As PropertyNode.EnumItem
        Dim FirstTime As Boolean
        Dim Prm As Parameter
        Dim Expr As String

        If mObjectNode Is Nothing Then Exit Sub

        ' Recording is forced on so RecordCommand writes the listing into the script. Its state is
        ' restored at the end.
        Dim Recording As Boolean = EnableScriptRecording
        EnableScriptRecording = True
        For Each ONode In mObjectNode.mObjectList
            If 0 < ONode.mPropertyList.Count Then
                ' False means this object's three-line comment header has not been written yet.
                ' The header goes out just before the object's first line, so objects that produce
                ' no lines get no header.
                FirstTime = False
                For Each PNode In ONode.mPropertyList
                    Command = Nothing

                    List = PNode.EnumList
                    If List IsNot Nothing Then
                        For Each CLI In List
                            If Command Is Nothing Then
                                Command = PNode.MyCompressedID & " " & CLI.mName
                            Else
                                Command &= " | " & CLI.mName
                            End If
                        Next
                    Else
                        Prm = PNode.GetParameter
                        If Prm IsNot Nothing Then
                            ' Query-only properties are left to the query language listing.
                            If PNode.QueryOnly Then
                                '   skip query-only property
                            Else
                                Expr = Prm.TypeString
                                If Expr IsNot String.Empty Then
                                    Command = PNode.MyCompressedID & " " & Expr
                                End If
                            End If
                        End If
                    End If

                    If Command IsNot Nothing Then
                        If FirstTime = False Then
                            RecordCommand("' ")
                            RecordCommand("' " & ONode.MyCompressedID & " command language:")
                            RecordCommand("' ")
                            FirstTime = True
                        End If
                        RecordCommand(Command)
                    End If
                Next
            End If
        Next
        ' Restores whatever recording state the user had before the listing.
        EnableScriptRecording = Recording
    End Sub

    ''' <summary>
    ''' Mirrors the command listing, but only for query-only properties that have a parameter. Each
    ''' line starts with CompressedSymbol when it is non-empty and with MyCompressedID otherwise,
    ''' followed by the parameter's type string.
    ''' </summary>
    Private Sub ViewQueryLanguageItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewQueryLanguageItem.Click
        Dim ONode As ObjectNode
        Dim PNode As PropertyNode
        Dim FirstTime As Boolean
        Dim Prm As Parameter
        Dim Expr As String
        Dim Query As String

        If mObjectNode Is Nothing Then Exit Sub

        Dim Recording As Boolean = EnableScriptRecording
        ' Forced on so RecordCommand writes the listing; the prior state is restored after the
        ' loop.
        EnableScriptRecording = True
        For Each ONode In mObjectNode.mObjectList
            If 0 < ONode.mPropertyList.Count Then
                FirstTime = False
                For Each PNode In ONode.mPropertyList
                    Query = Nothing

                    Prm = PNode.GetParameter
                    If Prm IsNot Nothing Then
                        If PNode.QueryOnly Then
                            Expr = Prm.TypeString()
                            If Expr IsNot String.Empty Then
                                If PNode.CompressedSymbol = String.Empty Then
                                    Query = PNode.MyCompressedID & " " & Expr
                                Else
                                    Query = PNode.CompressedSymbol & " " & Expr
                                End If
                            End If
                        End If
                    End If

                    If Query IsNot Nothing Then
                        If FirstTime = False Then
                            RecordCommand("' ")
                            RecordCommand("' " & ONode.MyCompressedID & " query language:")
                            RecordCommand("' ")
                            FirstTime = True
                        End If
                        RecordCommand(Query)
                    End If
                Next
            End If
        Next
        EnableScriptRecording = Recording
    End Sub

    ''' <summary>
    ''' Opens the help file at its keyword index, looking up mCommandLineHelp ("Command Line
    ''' Scripts" unless reassigned).
    ''' </summary>
    Private Sub CommandLineScriptsItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandLineScriptsItem.Click
        Help.ShowHelp(Me, mHelpFilepath, HelpNavigator.KeywordIndex, mCommandLineHelp)
    End Sub

End Class
