Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono writes a setting that still holds its default as an empty value, which reads back
        ''' as "" or fails. Setting each value to itself before saving makes it write the value.
        ''' </summary>
        Private Sub MySettings_SettingsSaving(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.SettingsSaving
            For Each Setting As System.Configuration.SettingsPropertyValue In PropertyValues
                Setting.PropertyValue = Setting.PropertyValue
            Next
        End Sub

    End Class

End Namespace
