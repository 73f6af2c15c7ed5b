''' <summary>
''' Holds shared language-name constants, the ParseError and ValueSources enums, and functions that
''' choose a field's background color from its value source. Each color function checks the high
''' contrast setting when it is called, so a theme change shows up on the next call. In high
''' contrast every source gets the system Window color, and BackColor_Constant always returns the
''' Control color, so only system colors are used there. Outside high contrast each source maps to
''' its own fixed color.
''' </summary>
Public Module Globals
    Public Const sLanguage As String = "Language"
    Public Const sTranslator As String = "Translator"
    Public Const sNativeFamily As String = "English"
    Public Const sNativeVariation As String = "United States"
    Public Const sNativeLanguage As String = "English (United States)"
    Public Const sTestingLanguage As String = "English (Testing)"

    '*****
    'Procedures which parse text into objects and compare objects
    Public Enum ParseError
        ''' <summary>
        ''' LowLimit = -1 numbers the rest from zero: ParseOK is 0, ParseFailed 1, and so on up to
        ''' HighLimit at 6.
        ''' </summary>
        LowLimit = -1
        ParseOK
        ParseFailed
        UnknownObject
        UnknownProperty
        NotEnoughTokens
        BadValueType
        HighLimit
    End Enum

    Public Enum ValueSources
        'Values here should remain in 'lower-to-higher precedence'
        LowLimit = -1
        Undefined
        Defaulted
        Constant
        UserEntered
        Calculated
        Errored
        Remote
        HighLimit
    End Enum

    '*****
    'System colors (A function because there are features beyond standard colors)
    Public Function BackColor_Undefined() As System.Drawing.Color
        If System.Windows.Forms.SystemInformation.HighContrast Then
            Return System.Drawing.SystemColors.Window 'Hacker Mode
        Else
            Return Color.White
        End If
    End Function

    Public Function BackColor_Defaulted() As System.Drawing.Color
        If System.Windows.Forms.SystemInformation.HighContrast Then
            Return System.Drawing.SystemColors.Window 'Hacker Mode
        Else
            ' Both branches return the Window color, so a defaulted value looks like an ordinary
            ' field whether or not high contrast is on.
            Return System.Drawing.SystemColors.Window
        End If
    End Function

    Public Function BackColor_Constant() As System.Drawing.Color
        ' No high contrast check is needed here because the Control color already comes from the
        ' system theme.
        Return System.Drawing.SystemColors.Control
    End Function

    Public Function BackColor_UserEntered() As System.Drawing.Color
        If System.Windows.Forms.SystemInformation.HighContrast Then
            Return System.Drawing.SystemColors.Window 'Hacker Mode
        Else
            Return Color.LightGreen
        End If
    End Function

    Public Function BackColor_Calculated() As System.Drawing.Color
        If System.Windows.Forms.SystemInformation.HighContrast Then
            Return System.Drawing.SystemColors.Window 'Hacker Mode
        Else
            Return Color.LightBlue
        End If
    End Function

    Public Function BackColor_Errored() As System.Drawing.Color
        If System.Windows.Forms.SystemInformation.HighContrast Then
            Return System.Drawing.SystemColors.Window 'Hacker Mode
        Else
            Return Color.LightPink
        End If
    End Function

    Public Function BackColor_Remote() As System.Drawing.Color
        If System.Windows.Forms.SystemInformation.HighContrast Then
            Return System.Drawing.SystemColors.Window 'Hacker Mode
        Else
            Return Color.Aquamarine
        End If
    End Function

    Public Function BackColor_Warning() As System.Drawing.Color
        If System.Windows.Forms.SystemInformation.HighContrast Then
            Return System.Drawing.SystemColors.Window 'Hacker Mode
        Else
            Return Color.Yellow
        End If
    End Function

End Module
