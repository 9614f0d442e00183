Namespace OOCAcad

''' <summary>
''' A small popup at the mouse that lets the user pick one of several themes found at a point.
''' </summary>
Public Class F_ThemePopup

    Private pThemeSelected As LstItemTheme = Nothing

    ''' <summary>The theme picked; Nothing when the popup was closed without a pick.</summary>
    Public ReadOnly Property ThemeSelected As LstItemTheme
        Get
            Return pThemeSelected
        End Get
    End Property

    ''' <summary>
    ''' Shows the themes (LstItemTheme keyed by theme ID) at the screen position X, Y and waits for
    ''' the pick (modal).
    ''' </summary>
    Public Sub myShow(ByVal Themes As Microsoft.VisualBasic.Collection, ByVal X As Integer, ByVal Y As Integer)
        Throw New NotImplementedException()
    End Sub

End Class

End Namespace
