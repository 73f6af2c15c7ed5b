Option Strict On
Option Explicit On 

Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Adds translation to a tab control and its tab pages, keeping the untranslated strings so they
''' can be restored. The first time a page is seen, it records the page object followed by its Text,
''' AccessibleName and AccessibleDescription in one flat list, and later finds them by the page's
''' position in that list. A non-null mTranslator marks translation as active, so pages added later
''' are translated or restored to match the current mode.
''' </summary>
Public Class ctl_TabControl

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Translation methods "
    Protected mTranslator As Translator

    ''' <summary>
    ''' Groups of four: page, Text, AccessibleName, AccessibleDescription. Offsets +1, +2 and +3
    ''' from the page's index give its strings, e.g. a page at index 4 has its text at 5.
    ''' </summary>
    Protected mNativeTabPageStrings As New ArrayList

    Protected mNativeAccName As String = String.Empty
    Public ReadOnly Property NativeAccName() As String
        Get
            Return mNativeAccName
        End Get
    End Property
    ''' <summary>
    ''' The first non-empty value assigned becomes the native name. Assignments made through a
    ''' base-class reference bypass this setter.
    ''' </summary>
    Public Shadows Property AccessibleName() As String
        Get
            Return MyBase.AccessibleName
        End Get
        Set(ByVal value As String)
            If mNativeAccName = String.Empty Then
                mNativeAccName = value
            End If
            MyBase.AccessibleName = value
        End Set
    End Property

    Protected mNativeAccDesc As String = String.Empty
    Public ReadOnly Property NativeAccDesc() As String
        Get
            Return mNativeAccDesc
        End Get
    End Property
    Public Shadows Property AccessibleDescription() As String
        Get
            Return MyBase.AccessibleDescription
        End Get
        Set(ByVal value As String)
            If mNativeAccDesc = String.Empty Then
                mNativeAccDesc = value
            End If
            MyBase.AccessibleDescription = value
        End Set
    End Property
    Public Sub StartTranslation()
        mTranslator = Translator.Instance()
        Dim _accName As String = mTranslator.TranslateAccName(Me, mNativeAccName)
        MyBase.AccessibleName = _accName
        Dim _accDesc As String = mTranslator.TranslateAccDesc(Me, mNativeAccDesc)
        MyBase.AccessibleDescription = _accDesc
        Me.Refresh()

        For Each _ctrl As Control In Me.Controls
            If _ctrl.GetType() Is GetType(TabPage) _
            Or _ctrl.GetType().IsSubclassOf(GetType(TabPage)) Then
                ' A page not yet listed has its current strings captured as native before any
                ' translation, so the first call must come while pages still show native text.
                Dim _index As Integer = mNativeTabPageStrings.IndexOf(_ctrl)
                If _index < 0 Then
                    mNativeTabPageStrings.Add(_ctrl)
                    mNativeTabPageStrings.Add(_ctrl.Text)
                    mNativeTabPageStrings.Add(_ctrl.AccessibleName)
                    mNativeTabPageStrings.Add(_ctrl.AccessibleDescription)
                    _index = mNativeTabPageStrings.IndexOf(_ctrl)
                End If

                Dim _translatedText As String = mTranslator.TranslateText(_ctrl, CStr(mNativeTabPageStrings(_index + 1)))
                _ctrl.Text = _translatedText
                Dim _translatedAccName As String = mTranslator.TranslateAccName(_ctrl, CStr(mNativeTabPageStrings(_index + 2)))
                _ctrl.AccessibleName = _translatedAccName
                Dim _translatedAccDesc As String = mTranslator.TranslateAccDesc(_ctrl, CStr(mNativeTabPageStrings(_index + 3)))
                _ctrl.AccessibleDescription = _translatedAccDesc
                _ctrl.Refresh()
            End If
        Next
    End Sub

    Public Sub StopTranslation()
        ' Clearing the translator tells the ControlAdded handler to restore pages rather than
        ' translate them.
        mTranslator = Nothing
        MyBase.AccessibleName = mNativeAccName
        MyBase.AccessibleDescription = mNativeAccDesc
        Me.Refresh()

        For Each _ctrl As Control In Me.Controls
            If _ctrl.GetType() Is GetType(TabPage) _
            Or _ctrl.GetType().IsSubclassOf(GetType(TabPage)) Then
                Dim _index As Integer = mNativeTabPageStrings.IndexOf(_ctrl)
                ' Pages never seen by StartTranslation keep their current strings and are only
                ' repainted.
                If (-1 < _index) Then
                    _ctrl.Text = CType(mNativeTabPageStrings(_index + 1), String)
                    _ctrl.AccessibleName = CType(mNativeTabPageStrings(_index + 2), String)
                    _ctrl.AccessibleDescription = CType(mNativeTabPageStrings(_index + 3), String)
                End If
                _ctrl.Refresh()
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reapplies the current mode to every page whenever a control is added, so a new page matches
    ''' the others.
    ''' </summary>
    Private Sub MyBase_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles MyBase.ControlAdded
        If (Not (mTranslator Is Nothing)) Then
            StartTranslation()

        Else
            StopTranslation()
        End If
    End Sub

#End Region
End Class
