Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono's settings provider writes every setting on each Save, and one that still holds its
        ''' default value (not assigned in this run, never saved before), or that was loaded and not
        ''' read yet, is written empty, so it reads back as "" at the next start. Each value is
        ''' assigned to itself first, so it is written as it is.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each oValor As System.Configuration.SettingsPropertyValue In Me.PropertyValues
                oValor.PropertyValue = oValor.PropertyValue
            Next
        End Sub
    End Class
End Namespace
