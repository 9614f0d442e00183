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
        pThemeSelected = Nothing
        LST_Themes.DisplayMember = "Name"
        LST_Themes.Items.Clear()
        For Each Theme As LstItemTheme In Themes
            LST_Themes.Items.Add(Theme)
        Next
        Me.Location = New System.Drawing.Point(X, Y)
        Me.ShowDialog()
    End Sub

    ''' <summary>Choosing a theme in the list picks it and closes the popup.</summary>
    Private Sub LST_Themes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LST_Themes.SelectedIndexChanged
        If LST_Themes.SelectedItem Is Nothing Then Exit Sub
        pThemeSelected = CType(LST_Themes.SelectedItem, LstItemTheme)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class

End Namespace
