Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography

Public Class Translator

#Region " Class TString "

  Public Class TString
    Private mNative As String

    Public Sub New(ByVal Native As String)
      mNative = Native
    End Sub

    Public Function Native() As String
      Return mNative
    End Function

    Public Function Translated(Optional len As Integer = 0) As String
      Return Translator.Instance.Translate(mNative, len)
    End Function

    Public Overrides Function ToString() As String
      Return Translated()
    End Function

  End Class

#End Region

  '==========================================================================
  ' Error codes for Open and Save routines.
  '
  Public Enum ErrorCode
    NoData = -9
    InvalidData = -8
    InvalidFile = -7
    InvalidParentControl = -4
    InvalidLanguage = -3
    InvalidExtension = -2
    AccessDenied = -1
    OK = 0
  End Enum

#Region " TStrings "

  Public tTranslator As New TString("Translator")

  '--------------------------------------------------------------------------
  ' tNewLanguageForm:
  '   tNewLanguage, tNewLanguageInstruction
  '
  Public tNewLanguage As New TString("New Language")
  Public tNewLanguageInstruction As New TString("Languages covered by the ISO 8859-15 (aka Latin-9) character set can be specified.")
  Public tSaveForeignLanguageError As New TString("Save Foreign Language Error")
  Public tSaveNativeLanguageError As New TString("Save Native Language Error")
  Public tSelectLanguageFamily As New TString("Select Language Family")
  Public tEnterLanguageVariant As New TString("Enter Language Variant")
  Public tCancel As New TString("Cancel")

  '--------------------------------------------------------------------------
  ' tNewHelp:
  '   tHELP
  '
  Public tHelp As New TString("Help")

  '--------------------------------------------------------------------------
  ' tEnhancedParameterService
  '   EnhancedParameters.vb
  '   ctl_Parameter
  '
  Public tSetUnits As New TString("Set Units")
  Public tSetValue As New TString("Set Value")
  Public tClearValue As New TString("Clear Value")
  Public tCheckChange As New TString("Check Change")
  Public tRadioCheckChange As New TString("Radio Check Change")
  Public tSelectionChange As New TString("Selection Change")

  '--------------------------------------------------------------------------
  ' tDataTableServices
  '   DataTableParameter.vb
  '
  Public tImportTable As New TString("Import Table")
  Public tClearTable As New TString("Clear Table")
  Public tCopyTable As New TString("Copy Table")
  Public tPasteTable As New TString("Paste Table")
  Public tTableSelectionChange As New TString("Table Selection Change")
  Public tTableValueChange As New TString("Table Value Change")
  Public tInsertRows As New TString("Insert Row(s)")
  Public tInsertFirstRow As New TString("Insert First Row")
  Public tInsertRowBefore As New TString("Insert Row Before")
  Public tInsertNRowsBefore As New TString("Insert n Rows Before")
  Public tInsertRowAfter As New TString("Insert Row After")
  Public tInsertNRowsAfter As New TString("Insert n Rows After")
  Public tDeleteRow As New TString("Delete Row")
  Public tDeleteRows As New TString("Delete Row(s)")
  Public tImportFromFile As New TString("Import From File")
  Public tImportError As New TString("Import Error")
  Public tExportToFile As New TString("Export To File")
  Public tExportError As New TString("Export Error")
  Public tErrorOpeningWritingFile As New TString("Error opening or writing file")
  Public tPasteError As New TString("Paste Error")

  '--------------------------------------------------------------------------
  ' tDataTableParameter
  '   DataTableParameter.vb
  '   ctl_DataTablePanel
  '
  Public tEnterIntegerValue As New TString("Enter Integer Value")
  Public tEnterNumberRowsToInsert As New TString("Enter number of rows to insert")
  Public tMinimumRowsDataRequiredIs As New TString("Minimum rows of data required is")
  Public tMaximumRowsDataAllowedIs As New TString("Maximum rows of data allowed is")
  Public tInvalidNoDataInFile As New TString("Invalid or no data in file")
  Public tValue As New TString("Value")
  Public tValueInvalid As New TString("Value is invalid")
  Public tValueNotNumber As New TString("Value is Not a Number")
  Public tValueNotDouble As New TString("Value is not a double")
  Public tValueNotInteger As New TString("Value is not an integer")
  Public tFirstValueColumnMustBe As New TString("First value in column must be")
  Public tFirstValueColumnLessThan As New TString("First value in column is less than")
  Public tFirstValueColumnGreaterThan As New TString("First value in column is greater than")
  Public tValueColumnLessThan As New TString("Value in column is less than")
  Public tValueColumnGreaterThan As New TString("Value in column is greater than")
  Public tValuesColumnMustIncreaseMonotonically As New TString("Values in column must increase monotonically")
  Public tIncompatibleNoDataOnClipboard As New TString("Incompatible or no data on clipboard")
  Public tFileAccessError As New TString("File access error")
  Public tTranslationFileAlreadyExists As New TString("Translation file already exists")

  '--------------------------------------------------------------------------
  ' Misc
  '   ctl_IntegerParameter
  '   ctl_DataTableParameter
  '   ctl_GroupView
  '
  Public tAddText As New TString("Add Text")
  Public tCopyBitmap As New TString("Copy bitmap")
  Public tCopyData As New TString("Copy data")
  Public tCopyGrid As New TString("Copy grid")
  Public tCopyImage As New TString("Copy image")
  Public tDelete As New TString("Delete")
  Public tEditFont As New TString("Edit Font")
  Public tEditString As New TString("Edit String")
  Public tEditText As New TString("Edit Text")
  Public tEditStringToDisplayOnGraph As New TString("Edit string to display on graph.")
  Public tEnterStringToDisplayOnGraph As New TString("Enter string to display on graph.")
  Public tExportImageAs As New TString("Export image as")

  '--------------------------------------------------------------------------
  ' tGetString:
  '
  Public tGetString As New TString("Get String")

#End Region

  '==========================================================================
  '
  Protected Shared mNativeLanguage As String               ' Current native language.
  Protected Shared mForeignLanguage As String              ' Current selected foreign language.
  Protected Shared mNativeControlSet As DataSet            ' Contains UI text for all open native dialogs.
  Protected Shared mNativePhraseTable As DataTable         ' Contains native and translated phrases.
  Protected Shared mForeignControlSet As DataSet           ' Contains UI text for all open foreign dialogs.
  Protected Shared mForeignPhraseTable As DataTable        ' Contains native and translated phrases.
  Protected Shared mTranslator As Translator               ' Singleton used as interim storage of Native language., ie, English.
  Protected mControlTable As DataTable
  Protected Shared mPhraseTable As DataTable               ' Selected table, either Native or Foreign.
  Private mSkipUnknownControls As Boolean
  Private mCtrlIndent As Integer
  Private mMenuIndent As Integer
  Private mTab As Char = CType(vbTab, Char)
  Private mSeparators As Char() = {mTab}

  '--------------------------------------------------------------------------
  ' Column heading.
  '
  Public Shared sControlName As String = "Control Name"
  Public Shared sText As String = "UI Text"
  Public Shared sAccName As String = "Accessible Name"
  Public Shared sAccDesc As String = "Accessible Description"

  '--------------------------------------------------------------------------
  ' Column heading.
  '
  Public Shared sPhrases As String = "Phrases"
  Public Shared sNativePhrase As String = "Native Phrase"
  Public Shared sTranslatedPhrase As String = "Translated Phrase"
  Public Shared sDoNotModifyColumn As String = "Do not modify this column"
  Public Shared sTranslateColumn As String = "Translate this column"
  Public Shared sBlank As String = "Blank"
  Public Shared sLeaveBlank As String = "Leave Blank"

#Region " Properties "

  '==========================================================================
  '
  Public Property NativeLanguage() As String
    Set(ByVal Value As String)
      mNativeLanguage = Value
    End Set
    Get
      Return mNativeLanguage
    End Get
  End Property

  '==========================================================================
  '
  Public Shared Property ForeignLanguage() As String
    Set(ByVal Value As String)
      mForeignLanguage = Value
    End Set
    Get
      Return mForeignLanguage
    End Get
  End Property

  '==========================================================================
  '
  Public ReadOnly Property NativeControlSet() As DataSet
    Get
      Return mNativeControlSet.Copy()
    End Get
  End Property

  '==========================================================================
  '
  Public ReadOnly Property NativePhraseTable() As DataTable
    Get
      Return mNativePhraseTable.Copy()
    End Get
  End Property

  '==========================================================================
  '
  Public ReadOnly Property ForeignControlSet() As DataSet
    Get
      Return mForeignControlSet.Copy()
    End Get
  End Property

  '==========================================================================
  '
  Public ReadOnly Property ForeignPhraseTable() As DataTable
    Get
      Return mForeignPhraseTable.Copy()
    End Get
  End Property

#End Region

#Region " Constructors "

  '==========================================================================
  '   We use a Singleton here primarily to allow defining the TStrings before
  '   defining a foreign language.
  '
  Protected Sub New()
  End Sub

  '==========================================================================
  '
  Public Shared Function Instance() As Translator
    If mTranslator Is Nothing Then
      mTranslator = New Translator
      DefineNativePhraseTable(mTranslator)
    End If

    Return mTranslator
  End Function

#End Region

#Region " File Services "

  '==========================================================================
  ' MUST be called after instance is fetched and accessible .
  '   Can open .txt or .bin file forms.
  '
  Public Function OpenForeignLanguage(ByVal Path As String) As ErrorCode
    Dim Code As ErrorCode = ErrorCode.OK
    Dim DotIdx As Integer
    Dim LanguageExt As String
    Dim LanguagePath As String
    Dim LanguageName As String

    '------------------------------------------------------------------------
    ' Get language name and extension.
    '
    DotIdx = Path.LastIndexOf("\")
    LanguagePath = String.Empty
    LanguageName = Path
    LanguageExt = String.Empty

    If 0 <= DotIdx Then
      LanguagePath = Path.Substring(0, DotIdx)
      LanguageName = Path.Substring(DotIdx + 1)
    End If

    DotIdx = LanguageName.LastIndexOf(".")

    If 0 <= DotIdx Then
      LanguageExt = LanguageName.Substring(DotIdx + 1)
      LanguageName = LanguageName.Substring(0, DotIdx)
    End If

    If 0 < LanguageExt.Length Then
      Select Case LanguageExt
        Case "bin"
          Code = OpenBinForeignLanguage(Path, LanguageName)
        Case "txt"
          Code = OpenTxtForeignLanguage(Path, LanguageName)
        Case Else
          Code = ErrorCode.InvalidExtension
      End Select
    Else
      Code = ErrorCode.InvalidExtension
    End If

    If Code = ErrorCode.OK Then
      mControlTable = Nothing
    End If

    Return Code
  End Function

  '--------------------------------------------------------------------------
  '
  Private Function OpenBinForeignLanguage(ByVal Path As String, ByVal Language As String) As ErrorCode
    Dim Code As ErrorCode = ErrorCode.OK
    Dim Stream As FileStream = Nothing
    Dim Hasher As New SHA256Managed

    Try
      Dim Formatter As BinaryFormatter
      Dim Position As Integer
      Dim OldHash() As Byte
      Dim NewHash() As Byte
      Dim FilePhrases As DataTable
      Dim FileControls As DataSet
      Dim HashesDiffer As Boolean
      Dim OldByte As Byte
      Dim NewByte As Byte

      Stream = New FileStream(Path, FileMode.Open)
      Formatter = New BinaryFormatter
      Formatter.TypeFormat = FormatterTypeStyle.TypesAlways
      Formatter.Binder = New StoredTypesBinder()
      OldHash = CType(Formatter.Deserialize(Stream), Byte())
      Position = CInt(Stream.Position)
      NewHash = Hasher.ComputeHash(Stream)
      Stream.Position = Position
      Dim File As String = CType(Formatter.Deserialize(Stream), String)
      FileControls = CType(Formatter.Deserialize(Stream), DataSet)
      FilePhrases = CType(Formatter.Deserialize(Stream), DataTable)
      HashesDiffer = False

      If File = Language Then
        If OldHash.Length = NewHash.Length Then
          For Cdx As Integer = 0 To OldHash.Length - 1
            OldByte = OldHash(Cdx)
            NewByte = NewHash(Cdx)
            If OldByte <> NewByte Then
              HashesDiffer = True
              Exit For
            End If
          Next
        Else
          HashesDiffer = True
        End If
      Else
        HashesDiffer = True
      End If

      If Not HashesDiffer Then
        Dim ControlTable As DataTable

        ' No error.
        ' Copy native controls to foreign controls which will be overlayed with foreign values.
        '
        mForeignControlSet = mNativeControlSet.Copy

        ' Get controls from foreign language control file and overlay on control collection.
        '
        For Each ControlTable In FileControls.Tables
          OverlayForeignControl(ControlTable)
        Next

        ' File checks out. Copy native phrases to foreign phrases wich will be overlayed with foreign values.
        '
        mForeignPhraseTable = mNativePhraseTable.Copy

        ' Get phrases from foreign language phrase file and overlay on phrase table.
        '
        OverlayForeignPhrases(FilePhrases)

        ' Finally, set foreign language as the NativeLanguage.
        '
        mPhraseTable = mForeignPhraseTable.Copy
      Else
        ' Should not fail copy or this file.
        '
        Throw New Exception("Invalid file contents")
      End If

    Catch Ex As Exception
      Dim Message As String
      Dim Title As String

      Title = tFileAccessError.Translated()
      Message = Path + ControlChars.Cr
      Message += ControlChars.Cr
      Message += Ex.ToString() + ControlChars.Cr
      MsgBox(Message, MsgBoxStyle.Exclamation, Title)
      Code = ErrorCode.InvalidFile

    Finally
      If Stream IsNot Nothing Then
        Stream.Close()
      End If
    End Try

    Return Code
  End Function

  '--------------------------------------------------------------------------
  ' In generating a translation, only one translation file may be used.
  ' Translated objects that the project does not currently
  ' support are simply ignored. If these objects are subsequently utilized
  ' the UI Text or other text values will be used. This provides at least
  ' a limited translation.
  '
  Private Function OpenTxtForeignLanguage(ByVal Path As String, ByVal Language As String) As ErrorCode
    Dim Code As ErrorCode = ErrorCode.OK
    Dim Reader As StreamReader = Nothing

    Try
      Reader = New StreamReader(Path, Encoding.GetEncoding("iso-8859-15"))
    Catch Ex As Exception
      Dim Message As String
      Dim Title As String

      Title = tFileAccessError.Translated()
      Message = Path + ControlChars.Cr
      Message += ControlChars.Cr
      Message += Ex.ToString + ControlChars.Cr
      MsgBox(Message, MsgBoxStyle.Exclamation, Title)
      Return ErrorCode.InvalidFile
    End Try

    '------------------------------------------------------------------------
    ' File successfully opened. Read its contents into a list.
    '
    Try
      Dim List As New ArrayList
      Dim Line As String

      Line = Reader.ReadLine
      While Line IsNot Nothing
        List.Add(Line)
        Line = Reader.ReadLine()
      End While

      Reader.Close()
      Code = ParseForeignLanguage(List, Language)

    Catch Ex As Exception
      Dim Message As String
      Dim Title As String

      Title = tFileAccessError.Translated()
      Message = Path + ControlChars.Cr
      Message += ControlChars.Cr
      Message += Ex.ToString + ControlChars.Cr
      MsgBox(Message, MsgBoxStyle.Exclamation, Title)
      Return ErrorCode.InvalidData
    End Try

    Return Code
  End Function

  '--------------------------------------------------------------------------
  '   Parse TText strings and update mTStringTable.
  '
  Private Function ParseForeignLanguage(ByVal LanguageList As ArrayList, ByVal Language As String) As ErrorCode
    Dim Index As Integer = 0
    Dim Limit As Integer = LanguageList.Count
    Dim Line As String = Nothing

    If Index < Limit Then
      '----------------------------------------------------------------------
      ' First token must be foreign language.
      '
      Line = CStr(LanguageList(Index)).Trim()

      If Line <> Language Then
        Return ErrorCode.InvalidLanguage
      End If

      Index += 1
    Else
      Return ErrorCode.NoData
    End If

    '------------------------------------------------------------------------
    ' Copy native controls to foreign controls which will be overlayed with foreign values.
    '
    mForeignControlSet = mNativeControlSet.Copy

    ' The testing language is just English with a "t:" prefixed to translated phrases.
    '
    Dim Testing As Boolean = (Language = "English (Testing)")

    '------------------------------------------------------------------------
    ' Fetch foreign language Control tables and overlay on to native tables.
    '
    While Index < Limit
      '
      ' Move to next non-empty line.
      '
      Do
        Line = CStr(LanguageList(Index)).Trim()
        Index += 1
      Loop While ((Line = String.Empty) OrElse (Line(0) = ">")) AndAlso (Index < Limit)

      Dim Tokens() As String = ParseTokens(Line, 4)

      If 0 < Tokens.Length Then
        Dim ControlTable As DataTable
        Dim Caption As String

        Caption = Tokens(0)
        If Caption = sPhrases Then
          Exit While
        Else
          ControlTable = New DataTable(Caption)

          ' Prefix UI text with "t:" for testing language.
          '
          If 1 < Tokens.Length Then
            Dim Text As String = Tokens(1)  ' UI Text

            If Testing Then
              Text = "t:" + Text.ToString
            End If

            ControlTable.ExtendedProperties.Add("Text", Text)
          End If

          ControlTable.Columns.Add(sControlName, GetType(String))
          ControlTable.Columns.Add(sText, GetType(String))
          ControlTable.Columns.Add(sAccName, GetType(String))
          ControlTable.Columns.Add(sAccDesc, GetType(String))

          '------------------------------------------------------------------
          ' Skip to row data.
          '
          While Index < Limit
            Line = CStr(LanguageList(Index)).Trim()
            Index += 1
            If (Line <> String.Empty) AndAlso (Line(0) <> ">") Then
              Exit While
            End If
          End While

          '------------------------------------------------------------------
          ' Fetch rows from file.
          '
          While Line <> String.Empty
            Dim Row As DataRow

            Row = ControlTable.NewRow()
            Tokens = ParseTokens(Line, 4)

            Select Case Tokens.Length
              Case 1
                Row.Item(Translator.sControlName) = Tokens(0)           ' Control name.
                Row.Item(Translator.sText) = String.Empty               ' UI Text.
                Row.Item(Translator.sAccName) = String.Empty            ' Accessible name.
                Row.Item(Translator.sAccDesc) = String.Empty            ' Accessible description.

              Case 2
                Row.Item(Translator.sControlName) = Tokens(0)
                Row.Item(Translator.sText) = Tokens(1)
                Row.Item(Translator.sAccName) = String.Empty
                Row.Item(Translator.sAccDesc) = String.Empty

              Case 3
                Row.Item(Translator.sControlName) = Tokens(0)
                Row.Item(Translator.sText) = Tokens(1)
                Row.Item(Translator.sAccName) = Tokens(2)
                Row.Item(Translator.sAccDesc) = String.Empty

              Case 4
                Row.Item(Translator.sControlName) = Tokens(0)
                Row.Item(Translator.sText) = Tokens(1)
                Row.Item(Translator.sAccName) = Tokens(2)
                Row.Item(Translator.sAccDesc) = Tokens(3)
            End Select

            ' Prefix other data with "t:" for testing language.
            ' Note: Will overwrite non-empty existing values.
            ' This is intended as the controls values should be initially empty,
            If Testing Then
              If Row(Translator.sText) <> String.Empty Then
                Row(Translator.sText) = "t:" + Tokens(1)
              End If
              If Row(Translator.sAccName) <> String.Empty Then
                Row(Translator.sAccName) = "t:" + Tokens(2)
              End If
              If Row(Translator.sAccDesc) <> String.Empty Then
                Row(Translator.sAccDesc) = "t:" + Tokens(3)
              End If
            End If

            ControlTable.Rows.Add(Row)

            '----------------------------------------------------------------
            ' Skip to next row data.
            '
            If Index < Limit Then
              Line = CStr(LanguageList(Index)).Trim()
              Index += 1
            Else
              Exit While
            End If

          End While

          ' Overlay foreign control on native control.
          '
          OverlayForeignControl(ControlTable)
        End If
      Else
        Return ErrorCode.InvalidParentControl
      End If
    End While

    '------------------------------------------------------------------------
    ' Fetch Foreign Phrase table.
    '
    mForeignPhraseTable = mNativePhraseTable.Copy

    If Index < Limit Then
      '----------------------------------------------------------------------
      ' Skip to row data.
      '
      While Index < Limit
        Line = CStr(LanguageList(Index)).Trim()
        Index += 1
        If (Line <> String.Empty) AndAlso (Line(0) <> ">") Then
          Exit While
        End If
      End While

      '----------------------------------------------------------------------
      ' Fetch rows from file.
      '
      While Line <> String.Empty
        Dim NativePhrase As String
        Dim Row As DataRow

        Row = mForeignPhraseTable.NewRow
        Dim Tokens() As String = ParseTokens(Line, 2)

        ' Prefix foreign phrase with "t:" for Testing language.
        '
        Select Case Tokens.Length
          Case 1
            Row(Translator.sNativePhrase) = Tokens(0)
            Row(Translator.sTranslatedPhrase) = Tokens(0)
          Case 2
            Row(Translator.sNativePhrase) = Tokens(0)
            Row(Translator.sTranslatedPhrase) = Tokens(1)
        End Select

        If Testing Then
          Row(Translator.sTranslatedPhrase) = "t:" & Row(Translator.sTranslatedPhrase)
        End If

        ' Remove current Row.
        '
        NativePhrase = CType(Row(Translator.sNativePhrase), String)
        For Rdx As Integer = 0 To mForeignPhraseTable.Rows.Count - 1
          Dim CurrRow As DataRow = mForeignPhraseTable.Rows(Rdx)
          Dim CtrlName As String

          CtrlName = CType(CurrRow(Translator.sNativePhrase), String)

          If CtrlName = NativePhrase Then
            mForeignPhraseTable.Rows.RemoveAt(Rdx)

            ' Overlay foreign phrase on native phrase.
            '
            If Rdx < mForeignPhraseTable.Rows.Count Then
              mForeignPhraseTable.Rows.InsertAt(Row, Rdx)
            Else
              mForeignPhraseTable.Rows.Add(Row)
            End If

            Exit For
          End If
        Next

        '--------------------------------------------------------------------
        ' Skip to next row data.
        '
        If Index < Limit Then
          Line = CStr(LanguageList(Index)).Trim()
          Index += 1
        Else
          Exit While
        End If

      End While

      '----------------------------------------------------------------------
      ' Finally, set the chosen foreign language 
      '  to be the active language for the remainder of this run.
      '
      mPhraseTable = mForeignPhraseTable.Copy
    End If

    Return ErrorCode.OK
  End Function

  '==========================================================================
  ' Returns DataStore.Translator.ErrorCode.
  '
  Public Function SaveNativeLanguage(ByVal Path As String, ByVal Language As String) As ErrorCode
    Dim Code As ErrorCode = ErrorCode.OK

    Try
      Code = SaveTranslationAsTxt(Path, Language, True, mNativeControlSet, mNativePhraseTable)
    Catch Ex As Exception
      Dim Message As String
      Dim Title As String

      Title = mTranslator.tSaveNativeLanguageError.Translated()
      Message = Path + ControlChars.Cr
      Message += ControlChars.Cr
      Message += Ex.ToString
      MsgBox(Message, MsgBoxStyle.Exclamation, Title)
      Code = ErrorCode.InvalidFile
    End Try

    Return Code
  End Function

  '==========================================================================
  ' Default save foreign language is .bin file.
  ' For English-Variant (e.g. US, CA, AU, UK) texts 
  ' the default save foreign language is .txt file.
  ' Returns DataStore.Translator.ErrorCode.
  '
  Public Function SaveForeignLanuage(ByVal Path As String, Optional ByVal Language As String = "") As ErrorCode
    Dim Code As ErrorCode = ErrorCode.OK

    If Language = "" Then
      Language = mForeignLanguage
    End If

    Try
      If Not Language.StartsWith("English") Then
        Code = SaveTranslationAsBin(Path, Language, False, mForeignControlSet, mForeignPhraseTable)
      Else
        Code = SaveTranslationAsTxt(Path, Language, False, mForeignControlSet, mForeignPhraseTable)
      End If
    Catch Ex As Exception
      Dim Message As String
      Dim Title As String

      Title = mTranslator.tSaveForeignLanguageError.Translated()
      Message = Path + ControlChars.Cr
      Message += ControlChars.Cr
      Message += Ex.ToString
      MsgBox(Message, MsgBoxStyle.Exclamation, Title)
      Code = ErrorCode.InvalidFile
    End Try

    Return Code
  End Function

  '==========================================================================
  ' Returns DataStore.Translator.ErrorCode.
  '
  Private Function SaveTranslationAsTxt(ByVal Path As String, _
                                        ByVal Language As String, _
                                        ByVal Overwrite As Boolean, _
                                        ByVal ControlSet As DataSet, _
                                        ByVal PhraseTable As DataTable) As ErrorCode
    Dim Code As ErrorCode = ErrorCode.OK
    Dim CtrlName As String
    Dim Text As String
    Dim AccName As String
    Dim AccDesc As String
    Dim Row As String
    Dim NativePhrase As String

    If ControlSet IsNot Nothing Then
      Path = Path + "\" + Language + ".txt"

      '----------------------------------------------------------------------
      ' Open for output.
      '
      Dim Output As StreamWriter = Nothing

      Try
        If Overwrite Then
          Output = New StreamWriter(Path, False, Encoding.GetEncoding("iso-8859-15"))
        Else
          If File.Exists(Path) Then
            Dim Title As String
            Dim Message As String

            Title = mTranslator.tFileAccessError.Translated
            Message = Path + " - " + ControlChars.Cr + ControlChars.Cr
            Message += mTranslator.tTranslationFileAlreadyExists.Translated
            '
            MsgBox(Message, MsgBoxStyle.Exclamation, Title)
            Return ErrorCode.AccessDenied
          Else
            Output = New StreamWriter(Path, False, Encoding.GetEncoding("iso-8859-15"))
          End If
        End If
        Output.WriteLine(Language)
        Output.WriteLine()
      Catch Ex As Exception
        Return ErrorCode.AccessDenied
      End Try

      '----------------------------------------------------------------------
      ' Write Control Table Column Headers.
      '
      Row = ">Col 1: " + sControlName + ControlChars.Tab
      Row += "Col 2: " + sText + ControlChars.Tab
      Row += "Col 3: " + sAccName + ControlChars.Tab
      Row += "Col 4: " + sAccDesc
      Output.WriteLine(Row)
      Row = ">" + sDoNotModifyColumn + ControlChars.Tab
      Row += sTranslateColumn + ControlChars.Tab
      Row += sTranslateColumn + ControlChars.Tab
      Row += sTranslateColumn
      Output.WriteLine(Row)

      '----------------------------------------------------------------------
      ' Write Control Tables.
      '
      For Each ControlTable As DataTable In ControlSet.Tables
        CtrlName = ControlTable.TableName
        If ControlTable.ExtendedProperties.Contains("Text") Then
          Text = CType(ControlTable.ExtendedProperties("Text"), String)
          Row = CtrlName + ControlChars.Tab + Text
        Else
          Row = CtrlName
        End If

        Output.WriteLine()
        Output.WriteLine(Row)
        Output.WriteLine()

        For Each TheRow As DataRow In ControlTable.Rows
          CtrlName = CType(TheRow(sControlName), String)
          Try
            Text = CType(TheRow(sText), String)
          Catch ex As Exception
            Text = " "
          End Try
          Try
            AccName = CType(TheRow(sAccName), String)
          Catch ex As Exception
            AccName = " "
          End Try
          Try
            AccDesc = CType(TheRow(sAccDesc), String)
          Catch ex As Exception
            AccDesc = " "
          End Try

          Row = CtrlName + ControlChars.Tab + Text + ControlChars.Tab + AccName + ControlChars.Tab + AccDesc
          Output.WriteLine(Row)
        Next
      Next

      '----------------------------------------------------------------------
      ' Write Phrase Table.
      ' PhraseTable may be Nothing.
      '
      If PhraseTable IsNot Nothing Then
        Output.WriteLine()
        CtrlName = CStr(PhraseTable.TableName)
        Output.WriteLine(CtrlName)
        Output.WriteLine()

        ' Write Phrase Table Column Headers.
        '
        Row = ">Col 1: " + sNativePhrase + ControlChars.Tab
        Row += "Col 2: " + sTranslatedPhrase + ControlChars.Tab
        Row += "Col 3: " + sBlank + ControlChars.Tab
        Row += "Col 4: " + sBlank
        Output.WriteLine(Row)
        Row = ">" + sDoNotModifyColumn + ControlChars.Tab
        Row += sTranslateColumn + ControlChars.Tab
        Row += sLeaveBlank + ControlChars.Tab
        Row += sLeaveBlank
        Output.WriteLine(Row)
        Output.WriteLine()

        For Each TheRow As DataRow In PhraseTable.Rows
          Try
            NativePhrase = CType(TheRow(sNativePhrase), String)
          Catch ex As Exception
            NativePhrase = " "
          End Try
          Try
            Text = CType(TheRow(sTranslatedPhrase), String)
          Catch ex As Exception
            Text = " "
          End Try

          Row = NativePhrase + ControlChars.Tab + Text
          Output.WriteLine(Row)
        Next
      End If

      Output.Flush()
      Output.Close()
    End If

    Return Code
  End Function

  '==========================================================================
  ' Returns DataStore.Translator.ErrorCode.
  '
  Private Function SaveTranslationAsBin(ByVal Path As String, _
                                        ByVal Language As String, _
                                        ByVal Overwrite As Boolean, _
                                        ByVal ControlSet As DataSet, _
                                        ByVal PhraseTable As DataTable) As ErrorCode
    Dim Code As ErrorCode = ErrorCode.OK
    Dim Stream As FileStream = Nothing
    Dim Hasher As New SHA256Managed

    If ControlSet IsNot Nothing Then
      Path = Path + "\" + Language + ".bin"

      Try
        If File.Exists(Path) And Not Overwrite Then
          Dim Title As String
          Dim Message As String

          Title = mTranslator.tFileAccessError.Translated
          Message = Path + " - " + ControlChars.Cr + ControlChars.Cr
          Message += mTranslator.tTranslationFileAlreadyExists.Translated
          '
          MsgBox(Message, MsgBoxStyle.Exclamation, Title)
          Return ErrorCode.AccessDenied
        Else
          Dim MemoryStream As MemoryStream = Nothing
          MemoryStream = New MemoryStream
          Dim MemFormatter As New BinaryFormatter
          MemFormatter.TypeFormat = FormatterTypeStyle.TypesAlways
          MemFormatter.Serialize(MemoryStream, Language)
          MemFormatter.Serialize(MemoryStream, ControlSet)
          MemFormatter.Serialize(MemoryStream, PhraseTable)
          MemoryStream.Position = 0

          Dim Hash() As Byte = Hasher.ComputeHash(MemoryStream)

          Stream = New FileStream(Path, FileMode.Create)
          Dim Formatter As New BinaryFormatter
          Formatter.TypeFormat = FormatterTypeStyle.TypesAlways
          Formatter.Serialize(Stream, Hash)
          Formatter.Serialize(Stream, Language)
          Formatter.Serialize(Stream, ControlSet)
          Formatter.Serialize(Stream, PhraseTable)
        End If
      Catch ex As Exception
        Code = ErrorCode.InvalidData
      Finally
        If Stream IsNot Nothing Then
          Stream.Close()
        End If
      End Try
    End If

    Return Code
  End Function

#End Region

#Region " Establish TString Table "

  '--------------------------------------------------------------------------
  ' This table is comprised of all TStrings defined above.
  ' mPhraseTable actually contains two columns:
  '   Column 0 - contains the Native TStrings.
  '   Column 1 - contains the Translated TStrings, initially the same as Native.
  '
  Protected Shared Function DefineNativePhraseTable(ByVal translator As Translator) As DataTable
    Dim Row As DataRow

    '------------------------------------------------------------------------
    ' Initialize data tables.
    '
    mNativePhraseTable = New DataTable(sPhrases)
    mNativePhraseTable.Columns.Add(sNativePhrase, GetType(String))
    mNativePhraseTable.Columns.Add(sTranslatedPhrase, GetType(String))

    ' Define static Native Phrase Table.
    '
    Dim FieldInfos() As System.Reflection.FieldInfo = translator.GetType().GetFields()
    For Fdx As Integer = 0 To FieldInfos.Length - 1
      Dim info As System.Reflection.FieldInfo = FieldInfos(Fdx)

      If info.FieldType.Name = "TString" Then
        Dim nativeText As String
        Dim translatedText As String
        Dim NativeName As String = info.Name
        Dim value As Object = info.GetValue(translator)

        nativeText = CType(value.Native(), String)
        translatedText = CType(value.Translated(), String)

        Row = mNativePhraseTable.NewRow
        Row(sNativePhrase) = nativeText
        Row(sTranslatedPhrase) = translatedText
        mNativePhraseTable.Rows.Add(Row)
      End If
    Next

    ' Initialize PhraseTable as a clone of Native Table.
    '
    mForeignPhraseTable = mNativePhraseTable.Copy
    mPhraseTable = mNativePhraseTable.Copy

    ' Native and Phrase were loaded from the position dependent translator object above.
    ' The native language was assumed to be English.
    ' Return the translator.Native... table as its basic content may change
    ' based on the value of translator.NativeLanguage passed to DefineNativeControlTable.
    '
    Return mNativePhraseTable
  End Function

#End Region

#Region " Control Tables "

  '==========================================================================
  ' Called by constructors of top level dialogs to define new native control
  ' table.
  '
  ' If this is the first dialog in a session an alternate language can be selected 
  ' prior to instantiation of the first dialog.
  '
  ' This step would normally be in a new App.Initialize(). Since this project
  ' does not contain such a routine the first dialog instantiation modules
  ' can serve this initialization step, basically finding the TStrings and
  ' adding them to both the General Phrase Table and the general 
  ' Native and Foreign Control name tables.
  '
  Public Sub DefineNativeControlSet(ByVal nativeLanguage As String)
    If (nativeLanguage Is Nothing) Then
      Exit Sub
    ElseIf (nativeLanguage = String.Empty) Then
      Exit Sub
    Else
      mNativeLanguage = nativeLanguage

      '----------------------------------------------------------------------
      ' Reset Tables for this run.
      '
      If mNativeControlSet IsNot Nothing Then
        mNativeControlSet.Tables.Clear()
        mNativeControlSet.Clear()
        mNativeControlSet.Dispose()
        mNativeControlSet = Nothing
      End If

      If mForeignControlSet IsNot Nothing Then
        mForeignControlSet.Tables.Clear()
        mForeignControlSet.Clear()
        mForeignControlSet.Dispose()
        mForeignControlSet = Nothing
      End If

      mNativeControlSet = New DataSet(mNativeLanguage)
      mForeignControlSet = New DataSet(mNativeLanguage)
    End If
  End Sub

  '--------------------------------------------------------------------------
  ' Must be called in the compoent constructor after Initialize that
  ' defines the native control set.
  '
  Public Sub AddNativeControlTable(ByVal Ctrl As Control)
    ' Turn on skip unknown controls
    ' After finding a table.
    '
    mSkipUnknownControls = False

    Dim componentName As String = Ctrl.Name
    Dim componentTable As DataTable

    componentTable = New DataTable(componentName)
    componentTable.Columns.Add(sControlName, GetType(String))
    componentTable.Columns.Add(sText, GetType(String))
    componentTable.Columns.Add(sAccName, GetType(String))
    componentTable.Columns.Add(sAccDesc, GetType(String))

    mCtrlIndent = -1
    AddControl(Ctrl, componentTable)

    If Ctrl.GetType.IsSubclassOf(GetType(Form)) Then
      componentTable.ExtendedProperties.Add("Text", Ctrl.Text)
      Dim Frm As Form = CType(Ctrl, Form)
      If Frm.Menu IsNot Nothing Then
        Dim Menu As Menu = Frm.Menu

        mMenuIndent = 0
        AddMenu(Menu, componentTable)
      End If
    End If

    If mNativeControlSet IsNot Nothing Then
      mNativeControlSet.Tables.Add(componentTable)
    End If

    If mForeignControlSet IsNot Nothing Then
      mForeignControlSet.Tables.Add(componentTable.Copy)
    End If
  End Sub

  '--------------------------------------------------------------------------
  '   A Menu itself does not have a SubClass method.
  '
  Protected Sub AddMenu(ByVal ParentMenu As Menu, ByVal Table As DataTable)
    Dim Row As DataRow = Table.NewRow()

    Row(sControlName) = "Menu"
    Row(sText) = String.Empty
    Row(sAccName) = String.Empty
    Row(sAccDesc) = String.Empty
    Table.Rows.Add(Row)

    mMenuIndent += 1
    For Each item As MenuItem In ParentMenu.MenuItems
      AddMenuItem(item, Table)
    Next
    mMenuIndent -= 1
  End Sub

  '--------------------------------------------------------------------------
  '   A MenuItem itself does not not have a SubClass method.
  '
  Protected Sub AddMenuItem(ByVal Item As MenuItem, ByVal Table As DataTable)
    Dim Caption As String = Item.Text
    If Caption <> "-" Then
      Dim Row As DataRow = Table.NewRow()

      Row(sControlName) = Indent(Caption, mMenuIndent)
      Row(sText) = Caption
      Row(sAccName) = String.Empty
      Row(sAccDesc) = String.Empty
      Table.Rows.Add(Row)

      If 0 < Item.MenuItems.Count Then
        mMenuIndent += 1
        For Each subItem As MenuItem In Item.MenuItems
          AddMenuItem(subItem, Table)
        Next
        mMenuIndent -= 1
      End If
    End If
  End Sub

  '--------------------------------------------------------------------------
  '
  Protected Sub AddControl(ByVal ParentCtrl As Control, ByVal Table As DataTable)
    Dim AccName As String
    Dim AccDesc As String
    Dim Name As String = Nothing
    Dim Text As String = Nothing

    AccName = Nothing
    AccDesc = Nothing

    If ParentCtrl.GetType Is GetType(ctl_Label) Then
      '----------------------------------------------------------------------
      ' Label
      '
      Dim currCtrl As ctl_Label = CType(ParentCtrl, ctl_Label)
      Name = GetTranslatorName(currCtrl)
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

      For Each Row As DataRow In Table.Rows
        If CType(Row(sControlName), String).Trim = Name Then
          Row(sText) = Text
          Name = String.Empty
          Exit For
        End If
      Next

    ElseIf ParentCtrl.GetType Is GetType(ctl_DoubleParameter) Then
      '----------------------------------------------------------------------
      ' Double Parameter.
      '
      Dim currCtrl As ctl_DoubleParameter = CType(ParentCtrl, ctl_DoubleParameter)
      Name = GetTranslatorName(currCtrl)
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

      For Each Row As DataRow In Table.Rows
        If CType(Row(sControlName), String).Trim = Name Then
          Row(sAccName) = AccName
          Row(sAccDesc) = AccDesc
          Name = String.Empty
          Exit For
        End If
      Next

    ElseIf ParentCtrl.GetType Is GetType(ctl_IntegerParameter) Then
      '----------------------------------------------------------------------
      ' Integer Parameter.
      '
      Dim currCtrl As ctl_IntegerParameter = CType(ParentCtrl, ctl_IntegerParameter)
      Name = GetTranslatorName(currCtrl)
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

      For Each Row As DataRow In Table.Rows
        If CType(Row(sControlName), String).Trim = Name Then
          Row(sAccName) = AccName
          Row(sAccDesc) = AccDesc
          Name = String.Empty
          Exit For
        End If
      Next

    ElseIf ParentCtrl.GetType Is GetType(ctl_SelectParameter) Then
      '----------------------------------------------------------------------
      ' Select Parameter.
      '
      Dim currCtrl As ctl_SelectParameter = CType(ParentCtrl, ctl_SelectParameter)
      Name = GetTranslatorName(currCtrl)
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

      For Each Row As DataRow In Table.Rows
        If CType(Row(sControlName), String).Trim = Name Then
          Row(sAccName) = AccName
          Row(sAccDesc) = AccDesc
          Name = String.Empty
          Exit For
        End If
      Next

    ElseIf ParentCtrl.GetType Is GetType(ctl_TabControl) Then
      Dim currCtrl As ctl_TabControl = CType(ParentCtrl, ctl_TabControl)
      Name = currCtrl.Name
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

    ElseIf ParentCtrl.GetType Is GetType(ctl_Panel) Then
      Dim currCtrl As ctl_Panel = CType(ParentCtrl, ctl_Panel)
      Name = currCtrl.Name
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

    ElseIf ParentCtrl.GetType Is GetType(ctl_GroupBox) Then
      Dim currCtrl As ctl_GroupBox = CType(ParentCtrl, ctl_GroupBox)
      Name = currCtrl.Name
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

    ElseIf ParentCtrl.GetType Is GetType(ctl_Button) Then
      Dim currCtrl As ctl_Button = CType(ParentCtrl, ctl_Button)
      Name = currCtrl.Name
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

    ElseIf ParentCtrl.GetType Is GetType(ctl_RadioButton) Then
      Dim currCtrl As ctl_RadioButton = CType(ParentCtrl, ctl_RadioButton)
      Name = currCtrl.Name
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

    ElseIf ParentCtrl.GetType Is GetType(ctl_CheckParameter) Then
      Dim currCtrl As ctl_CheckParameter = CType(ParentCtrl, ctl_CheckParameter)
      Name = currCtrl.Name
      Text = currCtrl.Text
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

    ElseIf ParentCtrl.GetType Is GetType(ctl_DataTableParameter) Then
      Dim currCtrl As ctl_DataTableParameter = CType(ParentCtrl, ctl_DataTableParameter)
      Name = currCtrl.Name
      Text = currCtrl.CaptionText
      AccName = currCtrl.AccessibleName
      AccDesc = currCtrl.AccessibleDescription

    Else
      '----------------------------------------------------------------------
      ' Unrecognized control type or no name. 
      ' All controls of recognized type must have a name.
      ' Ignore name and iterate all contained controls.
      '
      If mSkipUnknownControls Then
        Exit Sub
      Else
        Name = String.Empty
      End If
    End If

    '------------------------------------------------------------------------
    ' Add Control if name is valid.
    '
    If Name <> String.Empty Then
      ' Add control with indent.
      '
      Dim Row As DataRow = Table.NewRow()
      Row(sControlName) = Indent(Name, mCtrlIndent)
      Row(sText) = Text
      Row(sAccName) = AccName
      Row(sAccDesc) = AccDesc
      Table.Rows.Add(Row)

    End If

    '------------------------------------------------------------------------
    ' Iterate contained controls.
    '
    If 0 < ParentCtrl.Controls.Count Then
      '----------------------------------------------------------------------
      ' Indent before iterating contained controls.
      '
      mCtrlIndent += 1

      '----------------------------------------------------------------------
      ' For TabControls, contained controls must be added via
      ' TabPages. Note: TabControl already handled.
      ' For other controls, simply iterate without indent.
      '
      If ParentCtrl.GetType Is GetType(ctl_TabControl) Then
        '--------------------------------------------------------------------
        ' Add tab pages that are in contianed controls.
        ' Turn on skip unknown controls.
        '
        mSkipUnknownControls = True

        For Each Ctrl As Control In ParentCtrl.Controls

          If Ctrl.GetType Is GetType(TabPage) Then
            ' Add TabPage with indent.
            '
            Dim Row As DataRow = Table.NewRow()
            Row(sControlName) = Indent(Ctrl.Name, mCtrlIndent)
            Row(sText) = Ctrl.Text
            Row(sAccName) = Ctrl.AccessibleName
            Row(sAccDesc) = Ctrl.AccessibleDescription
            Table.Rows.Add(Row)

            '----------------------------------------------------------------
            ' Indent between TabPage and iterating contained controls.
            '
            mCtrlIndent += 1

            '----------------------------------------------------------------
            ' Recursively add control.
            '
            For Each subCtrl As Control In Ctrl.Controls
              AddControl(subCtrl, Table)
            Next
            mCtrlIndent -= 1
          End If

        Next
      Else
        '--------------------------------------------------------------------
        ' Add all contianed controls.
        '
        For Each Ctrl As Control In ParentCtrl.Controls
          AddControl(Ctrl, Table)
        Next
      End If

      '----------------------------------------------------------------------
      ' Decrement Indent
      '
      mCtrlIndent -= 1
    End If
  End Sub

  '--------------------------------------------------------------------------
  '
  Protected Function Indent(ByVal text As String, ByVal count As Integer) As String
    Dim value As String = text

    While 0 < count
      value = "   " + value
      count -= 1
    End While

    Return value
  End Function

  '==========================================================================
  ' Called to merge two (2) tables.
  '
  Protected Sub OverlayForeignControl(ByVal CtrlTable As DataTable)
    Dim CtrlName As String

    CtrlName = CtrlTable.TableName
    mControlTable = FindControlTranslator(CtrlName)

    If mControlTable IsNot Nothing Then
      ' Overlay Text from CtrlTable on TextControlTable.
      '
      If mControlTable.ExtendedProperties.Contains("Text") And CtrlTable.ExtendedProperties.Contains("Text") Then
        Dim Text As String

        Text = CType(CtrlTable.ExtendedProperties("Text"), String)
        mControlTable.ExtendedProperties.Remove("Text")
        mControlTable.ExtendedProperties.Add("Text", Text)
      End If

      ' CtrlTable rows are the foreign language controls
      ' ControlTable rows are the native language controls.
      '
      For Each Row As DataRow In CtrlTable.Rows
        Dim ForeignName As String
        Dim NativeName As String
        Dim CurrRow As DataRow
        Dim NewRow As DataRow

        ForeignName = CType(Row(sControlName), String)
        For Rdx As Integer = 0 To mControlTable.Rows.Count - 1
          CurrRow = mControlTable.Rows(Rdx)
          NativeName = CType(CurrRow(sControlName), String)
          Try
            If ForeignName.Trim = NativeName.Trim Then
              NewRow = mControlTable.NewRow
              NewRow(sControlName) = NativeName
              NewRow(sText) = Row(sText)
              NewRow(sAccName) = Row(sAccName)
              NewRow(sAccDesc) = Row(sAccDesc)
              mControlTable.Rows.RemoveAt(Rdx)

              ' Overlay foreign control on native control.
              '
              If Rdx < mControlTable.Rows.Count Then
                mControlTable.Rows.InsertAt(NewRow, Rdx)
              Else
                mControlTable.Rows.Add(NewRow)
              End If
              Exit For
            End If
          Catch Ex As Exception
          End Try
        Next
      Next
    Else
      ' Not for this translation, ignore.
    End If
  End Sub

  '==========================================================================
  ' Called to merge two (2) tables.
  '
  Protected Sub OverlayForeignPhrases(ByVal PhraseTable As DataTable)
    Dim NativePhrase As String
    Dim ForeignPhrase As String

    For Each Row As DataRow In PhraseTable.Rows
      NativePhrase = CType(Row(sNativePhrase), String)
      For Rdx As Integer = 0 To mForeignPhraseTable.Rows.Count - 1
        Dim CurrRow As DataRow = mForeignPhraseTable.Rows(Rdx)

        ForeignPhrase = CType(CurrRow(sNativePhrase), String)

        Try
          If NativePhrase = ForeignPhrase Then
            Dim NewRow As DataRow = mForeignPhraseTable.NewRow
            NewRow(sNativePhrase) = ForeignPhrase
            NewRow(sTranslatedPhrase) = Row(sTranslatedPhrase)
            mForeignPhraseTable.Rows.RemoveAt(Rdx)

            ' Overlay foreign phrases on native phrases.
            '
            If Rdx < mForeignPhraseTable.Rows.Count Then
              mForeignPhraseTable.Rows.InsertAt(NewRow, Rdx)
            Else
              mForeignPhraseTable.Rows.Add(NewRow)
            End If
            Exit For
          End If
        Catch Ex As Exception
        End Try
      Next
    Next
  End Sub

  '==========================================================================
  ' Returns correct foerign language for specified native language.
  ' Blank (len 0), left justified (len negative), right justifed (len positive).
  '
  Public Function Translate(ByVal nativePhrase As String, Optional ByVal len As Integer = 0) As String
    Dim foreignPhrase As String = nativePhrase

    If (nativePhrase IsNot Nothing) AndAlso (nativePhrase <> String.Empty) AndAlso (mNativeLanguage <> mForeignLanguage) AndAlso (mPhraseTable IsNot Nothing) Then
      For Each Row As DataRow In mPhraseTable.Rows
        If Row(sNativePhrase) = nativePhrase Then
          If Row(sTranslatedPhrase) <> String.Empty Then
            foreignPhrase = CType(Row(sTranslatedPhrase), String)
          End If
          Exit For
        End If
      Next
    End If

    If len < 0 Then
      len = -len
      If foreignPhrase.Length < len Then
        foreignPhrase = foreignPhrase.PadRight(len)
      End If
      foreignPhrase = foreignPhrase.Substring(0, len)
    ElseIf 0 < len Then
      If foreignPhrase.Length < len Then
        foreignPhrase = foreignPhrase.PadLeft(len)
      End If
      foreignPhrase = foreignPhrase.Substring(0, len)
    End If

    Return foreignPhrase
  End Function

  '==========================================================================
  '   Fetch Foreign Control Text.
  '
  Public Function ControlText(ByVal Ctrl As Control) As String
    Dim Title As String = Ctrl.Text

    ' mControlTable is defined after these calls.
    '
    mControlTable = FindControlTranslator(Ctrl)

    If mControlTable IsNot Nothing Then
      If mControlTable.ExtendedProperties.Contains("Text") Then
        Title = CType(mControlTable.ExtendedProperties("Text"), String)
      End If
    End If

    Return Title
  End Function

  '==========================================================================
  '   Find correct foreign language string for specified control text.
  '   Called by GetTranslatorName which is called by TranslateX.
  '
  Public Function TranslateText(ByVal Ctrl As Control, ByVal Text As String) As String
    Dim foreignText As String = Text

    ' mControlTable is defined after these calls.
    '
    mControlTable = FindControlTranslator(Ctrl)
    If mControlTable IsNot Nothing Then
      Dim translatorName As String = GetTranslatorName(Ctrl)

      For Each Row As DataRow In mControlTable.Rows
        If CType(Row(sControlName), String).Trim = translatorName Then
          If Row(sText) <> String.Empty Then
            foreignText = CType(Row(sText), String)
          End If
          Exit For
        End If
      Next
    End If

    Return foreignText
  End Function

  '==========================================================================
  '   Find correct foreign language string for specified control.
  '
  Public Function TranslateAccName(ByVal Ctrl As Control, ByVal AccName As String) As String
    Dim foreignAccName As String = AccName

    ' mControlTable is defined after these calls.
    '
    mControlTable = FindControlTranslator(Ctrl)
    If mControlTable IsNot Nothing Then
      Dim translatorName As String = GetTranslatorName(Ctrl)

      For Each Row As DataRow In mControlTable.Rows
        If CType(Row(sControlName), String).Trim = translatorName Then
          If Not Row(sAccName).GetType Is GetType(DBNull) Then
            If Row(sAccName) <> String.Empty Then
              foreignAccName = CType(Row(sAccName), String)
            End If
            Exit For
          End If
        End If
      Next
    End If

    Return foreignAccName
  End Function

  '==========================================================================
  '   Find correct foreign language string for specified control.
  '
  Public Function TranslateAccDesc(ByVal Ctrl As Control, ByVal AccDesc As String) As String
    Dim foreignAccDesc As String = AccDesc

    ' mControlTable is defined after these calls.
    '
    mControlTable = FindControlTranslator(Ctrl)
    If mControlTable IsNot Nothing Then
      Dim translatorName As String = GetTranslatorName(Ctrl)

      For Each Row As DataRow In mControlTable.Rows
        If CType(Row(sControlName), String).Trim = translatorName Then
          If Row(sAccDesc).GetType Is GetType(DBNull) Then
            Exit For
          Else
            If Row(sAccDesc) <> String.Empty Then
              foreignAccDesc = CType(Row(sAccDesc), String)
            End If
            Exit For
          End If
        End If
      Next
    End If

    Return foreignAccDesc
  End Function

  '==========================================================================
  '
  Protected Function FindControlTranslator(ByVal Ctrl As Control) As DataTable
    If (Ctrl IsNot Nothing) AndAlso (mForeignControlSet IsNot Nothing) AndAlso (0 < mForeignControlSet.Tables.Count) Then
      Dim currCtrl As Control = Ctrl

      While currCtrl IsNot Nothing
        For Each mControlTable In mForeignControlSet.Tables
          If mControlTable.TableName = currCtrl.Name Then
            Return mControlTable
          End If
        Next
        currCtrl = currCtrl.Parent
      End While
    End If

    mControlTable = Nothing
    Return mControlTable
  End Function

  '==========================================================================
  ' This overload of method is needed for the variables: TText, TMsg ...
  ' used in dialog create and message functions.
  '
  Protected Function FindControlTranslator(ByVal CtrlName As String) As DataTable
    If (mForeignControlSet IsNot Nothing) AndAlso (0 < mForeignControlSet.Tables.Count) Then

      For Each mControlTable In mForeignControlSet.Tables
        If mControlTable.TableName = CtrlName Then
          Return mControlTable
        End If
      Next
    End If

    mControlTable = Nothing
    Return mControlTable
  End Function

  '==========================================================================
  ' Translate Menu items.
  '   - Setup work normally expected in a AccessTranslator.SetupMenu class.
  ' Caption is unique within menu.
  ' Tag holds native Caption.
  ' Note: Text holds translated string, if it is different from native string.
  '
  Friend Sub StartMenuTranslation(ByVal Ctrl As Control, ByVal CtrlMenu As Menu)
    Dim Row As DataRow

    '------------------------------------------------------------------------
    ' Find controls context.
    ' mCtrlTable is defined after these calls.
    '
    mControlTable = FindControlTranslator(Ctrl)

    '------------------------------------------------------------------------
    ' mControlTable.Rows and CtrlMenu.MenuItem.Text will have the same
    ' value when English is the native language.
    '
    If mControlTable IsNot Nothing Then
      Dim Mdx As Integer
      For Mdx = 0 To mControlTable.Rows.Count - 1

        Row = mControlTable.Rows(Mdx)
        If CType(Row(sControlName), String).Trim = "Menu" Then
          For Each item As MenuItem In CtrlMenu.MenuItems

            '----------------------------------------------------------------
            ' Events will set the menu item's Text equal to the foreign language
            ' string so that the foreign strings are automatically displayed.
            '
            ' If item.Tag is not set then set Tag to initial text, the native value.
            ' If the Tag remains celn after the event it indicates that the menu item was deleted.
            '
            If item.Tag = Nothing Then
              item.Tag = item.Text
            End If

            ' item.Text and item.Tag will be equal when Translatored Language first selected is English
            ' for the first time in a dialog. Native and Translator text will be the same.
            ' 
            ' But, if the first language translation is not English we need to move the native text
            ' to the Tag and set the Text for Translation.
            ' Later, if Langauge is set to English again the Translator text will be stored in the
            ' Tag and the English text restored.
            '
            If item.Tag = item.Text Then
              StartItemTranslation(item, Mdx)
            Else
              ' Menu has been translated before.
              '
              Dim NativeText As String = item.Text
              item.Text = CType(item.Tag, String)
              StartItemTranslation(item, Mdx)
              If item.Text = item.Tag Then
                ' The Tag is all we want for native text.
                ' We only needed them for the translation process.
                '
                item.Text = NativeText
              End If
            End If
          Next
          Exit For
        End If
      Next

    End If
  End Sub

  '==========================================================================
  ' Translate Menu items.
  '   - Setup work normally expected in a AccessTranslator.SetupMenu class.
  ' Caption is unique within menu.
  '
  Friend Sub StartMenuTranslation(ByVal CtrlName As String, ByVal CtrlMenu As Menu)
    Dim Row As DataRow

    '------------------------------------------------------------------------
    ' Find controls context.
    ' mControlTable is defined after these calls.
    '
    mControlTable = FindControlTranslator(CtrlName)

    '------------------------------------------------------------------------
    ' Foreign Control table row names are the native menu item strings.
    '
    If mControlTable IsNot Nothing Then
      Dim Mdx As Integer
      For Mdx = 0 To mControlTable.Rows.Count - 1

        Row = mControlTable.Rows(Mdx)
        If CType(Row(sControlName), String).Trim = "Menu" Then
          For Each item As MenuItem In CtrlMenu.MenuItems

            '----------------------------------------------------------------
            ' Events will set the menu item's Text equal to the foreign language
            ' string so that the foreign strings are automatically displayed.
            '
            ' If item.Tag is not set then set Tag to initial text, the native value.
            ' If the Tag remains celn after the event it indicates that the menu item was deleted.
            '
            If item.Tag = Nothing Then
              item.Tag = item.Text
            End If

            ' item.Text and item.Tag will be equal when Translatored Language first selected is English
            ' for the first time in a dialog. Native and Translator text will be the same.
            ' 
            ' But, if the first language translation is not English we need to move the native text
            ' to the Tag and set the Text for Translation.
            ' Later, if Langauge is set to English again the Translator text will be stored in the
            ' Tag and the English text restored.
            '
            item.Text = CType(item.Tag, String)
            StartItemTranslation(item, Mdx)
          Next
          Exit For
        End If
      Next
    End If
  End Sub

  '==========================================================================
  '
  Protected Sub StartItemTranslation(item As MenuItem, ByVal mdx As Integer)
    If item IsNot Nothing Then
      Dim Row As DataRow
      Dim Ndx As Integer

      For Ndx = mdx + 1 To mControlTable.Rows.Count - 1
        Row = mControlTable.Rows(Ndx)
        Dim CtrlName As String = CType(Row(sControlName), String).Trim
        If CtrlName = item.Text Then
          item.Text = CType(Row(sText), String).Trim
          For Each subItem As MenuItem In item.MenuItems

            If subItem.Tag = Nothing Then
              subItem.Tag = subItem.Text
            End If
            If subItem.Tag = subItem.Text Then
              StartItemTranslation(subItem, Ndx)
            End If
          Next
          Exit For
        End If
      Next
    End If
  End Sub

  '==========================================================================
  ' Stop Translation Menu tiems
  ' param Ctrl  - used to locate control context.
  ' param Menu  - control menu collection containing 
  '
  Friend Sub StopMenuTranslation(ByVal Ctrl As Control, ByVal CtrlMenu As Menu)
    If Ctrl IsNot Nothing Then
      If Ctrl.Name <> String.Empty Then
        Dim Row As DataRow

        '--------------------------------------------------------------------
        ' Find controls context.
        ' mControlTable is defined after these calls.
        '
        mControlTable = FindControlTranslator(Ctrl)

        '--------------------------------------------------------------------
        ' Foreign Control table row names are the native menu item strings.
        '
        If mControlTable IsNot Nothing Then
          Dim Mdx As Integer
          For Mdx = 0 To mControlTable.Rows.Count - 1

            Row = mControlTable.Rows(Mdx)
            If CType(Row(sControlName), String).Trim = "Menu" Then
              For Each item As MenuItem In CtrlMenu.MenuItems
                StopItemTranslation(item, Mdx)
              Next
              Exit For
            End If
          Next
        End If
      End If
    End If
  End Sub

  '==========================================================================
  '
  Friend Sub StopMenuTranslation(ByVal CtrlName As String, ByVal CtrlMenu As Menu)
    Dim Row As DataRow

    '------------------------------------------------------------------------
    ' Find controls context.
    ' mControlTable is defined after these calls.
    '
    mControlTable = FindControlTranslator(CtrlName)

    '------------------------------------------------------------------------
    ' Foreign Control table row names are the native menu item strings.
    '
    If mControlTable IsNot Nothing Then
      Dim Mdx As Integer
      For Mdx = 0 To mControlTable.Rows.Count - 1

        Row = mControlTable.Rows(Mdx)
        If CType(Row(sControlName), String).Trim = "Menu" Then
          For Each item As MenuItem In CtrlMenu.MenuItems
            StopItemTranslation(item, Mdx)
          Next
          Exit For
        End If
      Next
    End If
  End Sub

  '==========================================================================
  '
  Protected Sub StopItemTranslation(ByVal item As MenuItem, ByVal mdx As Integer)
    If item IsNot Nothing Then
      Dim Row As DataRow
      Dim Ndx As Integer
      Dim Text As String

      If item.Text = item.Tag Then
        ' Keep going into sub-menu, since menu item was not tranlated.
        '
        For Each subitem As MenuItem In item.MenuItems
          StopItemTranslation(subitem, mdx)
        Next
      Else
        For Ndx = mdx + 1 To mControlTable.Rows.Count - 1
          Row = mControlTable.Rows(Ndx)
          Text = CType(Row(sText), String).Trim
          If Text = item.Text Then
            item.Text = CType(Row(sControlName), String).Trim
            For Each subitem As MenuItem In item.MenuItems
              StopItemTranslation(subitem, Ndx)
            Next
            Exit For
          End If
        Next
      End If
    End If
  End Sub

  '==========================================================================
  ' Given a control return associated name based on UI conventions.
  ' The returned name must exist as the translator's native language.
  '
  ' Label control name must be "nnnnLabel"
  '         translator name is "nnnn" 
  '         if next control is a control with name "nnnnControl". 
  ' Text must occur before the control name. 
  ' Advanced labeled controls (double parameter, integer parmeter, select parameterss) name must be "nnnnControl".
  '         translator name is "nnnn" 
  '         if the control is proceeded by a label with name "nnnnLabel"
  ' All other controls have translator name values the same as their control names.
  '
  Shared Function GetTranslatorName(ByVal Ctrl As Control) As String
    Dim CtrlName As String = String.Empty

    If Ctrl IsNot Nothing Then
      CtrlName = Ctrl.Name

      If Ctrl.GetType Is GetType(ctl_Label) Then
        '----------------------------------------------------------------------
        ' Label
        '
        Dim LabelIdx As Integer = Ctrl.Name.IndexOf("Label")

        If 0 < LabelIdx Then
          Dim LabelName As String
          Dim ParentCtrl As Control

          LabelName = Ctrl.Name.Substring(0, LabelIdx)
          ParentCtrl = Ctrl.Parent

          If ParentCtrl IsNot Nothing Then
            Dim NextCtrl As Control = ParentCtrl.GetNextControl(Ctrl, True)

            If NextCtrl IsNot Nothing Then
              Dim ControlIdx As Integer = NextCtrl.Name.IndexOf("Control")

              If 0 < ControlIdx Then
                Dim NextLabelName As String

                NextLabelName = NextCtrl.Name.Substring(0, ControlIdx)
                If LabelName = NextLabelName Then
                  CtrlName = LabelName
                End If
              End If
            End If
          End If
        Else
          '--------------------------------------------------------------------
          ' No label suffix, try searching for a control.
          '
          Dim ControlIdx As Integer = Ctrl.Name.IndexOf("Control")

          If 0 < ControlIdx Then
            Dim ControlName As String
            Dim ParentCtrl As Control

            ControlName = Ctrl.Name.Substring(0, ControlIdx)
            ParentCtrl = Ctrl.Parent

            If ParentCtrl IsNot Nothing Then
              For Each SomeCtrl As Control In ParentCtrl.Controls
                LabelIdx = SomeCtrl.Name.IndexOf("Label")

                If 0 < LabelIdx Then
                  Dim NextCtrl As Control = ParentCtrl.GetNextControl(SomeCtrl, True)

                  If NextCtrl Is Ctrl Then
                    Dim LabelName As String

                    LabelName = SomeCtrl.Name.Substring(0, LabelIdx)
                    If LabelName = ControlName Then
                      CtrlName = ControlName
                      Exit For
                    End If
                  End If
                End If
              Next
            End If
          End If
        End If
      ElseIf Ctrl.GetType Is GetType(ctl_DoubleParameter) Or Ctrl.GetType Is GetType(ctl_IntegerParameter) Or Ctrl.GetType Is GetType(ctl_SelectParameter) Then
        '----------------------------------------------------------------------
        ' Advanced labeled control, try searching for its label.
        '
        Dim ControlIdx As Integer = Ctrl.Name.IndexOf("Control")

        If 0 < ControlIdx Then
          Dim ControlName As String
          Dim ParentCtrl As Control

          ControlName = Ctrl.Name.Substring(0, ControlIdx)
          ParentCtrl = Ctrl.Parent

          If ParentCtrl IsNot Nothing Then
            For Each SomeCtrl As Control In ParentCtrl.Controls
              Dim LabelIdx As Integer = SomeCtrl.Name.IndexOf("Label")

              If 0 < LabelIdx Then
                Dim NextCtrl As Control = ParentCtrl.GetNextControl(SomeCtrl, True)

                If NextCtrl Is Ctrl Then
                  Dim LabelName As String

                  LabelName = SomeCtrl.Name.Substring(0, LabelIdx)
                  If LabelName = ControlName Then
                    CtrlName = ControlName
                    Exit For
                  End If
                End If
              End If
            Next
          End If
        End If
      End If
    End If

    Return CtrlName
  End Function

  '==========================================================================
  '  Tokens may be delimited by tab only. Tokens ecnlosed in double quotes
  '  are treated as a single token.
  '
  Protected Function ParseTokens(ByVal Line As String, ByVal NumCols As Integer) As String()
    Dim Tokens() As String = Line.Split(mSeparators, NumCols)

    For Idx As Integer = 0 To Tokens.Length - 1
      Tokens(Idx) = Tokens(Idx).Trim
      If Tokens(Idx).StartsWith(ControlChars.Quote) Then
        Tokens(Idx) = Tokens(Idx).Substring(1)
      End If
      If Tokens(Idx).EndsWith(ControlChars.Quote) Then
        Tokens(Idx) = Tokens(Idx).Substring(0, Tokens(Idx).Length - 1)
      End If
      Tokens(Idx) = Tokens(Idx).Trim
    Next

    Return Tokens
  End Function

#End Region

End Class
