Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Before the settings are saved, each value read so far is set again, so that it is written
        ''' as it is: Mono's settings provider writes a value that was only read (never set) as an
        ''' empty text, which the next start would read instead of the default.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each Value As System.Configuration.SettingsPropertyValue In Me.PropertyValues
                Value.PropertyValue = Value.PropertyValue
            Next
        End Sub

    End Class

End Namespace
