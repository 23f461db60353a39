Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono saves a setting that user.config does not hold yet as empty, read or not, and so loses
        ''' a String's default (PayPal's ApiUrl) and what was added in place to a collection still at its
        ''' default (CommonScripts, pdsettings). Each value is set to itself, so it is saved as it stands.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.SettingsSaving
            For Each value As Global.System.Configuration.SettingsPropertyValue In PropertyValues
                value.PropertyValue = value.PropertyValue
            Next
        End Sub
    End Class
End Namespace
