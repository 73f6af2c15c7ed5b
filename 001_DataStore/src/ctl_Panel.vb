''' <summary>
''' Panel whose accessible name and description can be switched between native and translated
''' values.
''' </summary>
Public Class ctl_Panel

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Translation Support "

    ' original accName and accDesc of main control
    Protected mNativeAccName As String = String.Empty
    Protected mNativeAccDesc As String = String.Empty

    Public ReadOnly Property NativeAccName() As String
        Get
            Return mNativeAccName
        End Get
    End Property

    ''' <summary>
    ''' Overloads shadows by name: only sets through this type record the first non-empty value as
    ''' native, and later sets never replace it.
    ''' </summary>
    Public Overloads Property AccessibleName() As String
        Get
            Return MyBase.AccessibleName
        End Get
        Set(ByVal Value As String)
            If mNativeAccName = String.Empty Then
                mNativeAccName = Value
            End If
            MyBase.AccessibleName = Value
        End Set
    End Property

    Public ReadOnly Property NativeAccDesc() As String
        Get
            Return mNativeAccDesc
        End Get
    End Property

    Public Overloads Property AccessibleDescription() As String
        Get
            Return MyBase.AccessibleDescription
        End Get
        Set(ByVal Value As String)
            If mNativeAccDesc = String.Empty Then
                mNativeAccDesc = Value
            End If
            MyBase.AccessibleDescription = Value
        End Set
    End Property

    Public Sub StartTranslation()

        'accName and accDesc need changing
        Dim accDesc As String
        Dim accName As String
        With Translator.Instance
            accName = .TranslateAccName(Me, mNativeAccName)
            ' MyBase bypasses the recording setter, so a translation never becomes the native
            ' value.
            MyBase.AccessibleName = accName
            accDesc = .TranslateAccDesc(Me, mNativeAccDesc)
            MyBase.AccessibleDescription = accDesc
        End With
        'and the control has to repaint itself
        Me.Refresh()
    End Sub

    Public Sub StopTranslation()

        'reset control's accName and accDesc values after translation (they might not have been changed by translation)
        MyBase.AccessibleName = mNativeAccName
        MyBase.AccessibleDescription = mNativeAccDesc
        'and the control has to repaint itself
        Me.Refresh()
    End Sub

#End Region

End Class
