Namespace My

    ''' <summary>
    ''' Takes the settings from the application's config as .NET Framework does: connection strings
    ''' from connectionStrings ("PrilaTor.My.MySettings.NAME"), the others from applicationSettings.
    ''' Mono's settings provider ignores the first and, in a host with no entry assembly, both.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings

        Private Sub MySettings_SettingsLoaded(ByVal sender As Object, ByVal e As Configuration.SettingsLoadedEventArgs) Handles Me.SettingsLoaded
            Dim section As Configuration.ClientSettingsSection = Configuration.ConfigurationManager.GetSection("applicationSettings/PrilaTor.My.MySettings")
            For Each setting As Configuration.SettingsProperty In Me.Properties
                Dim connection As Configuration.ConnectionStringSettings = Configuration.ConfigurationManager.ConnectionStrings("PrilaTor.My.MySettings." & setting.Name)
                If Not connection Is Nothing Then
                    Me(setting.Name) = connection.ConnectionString
                ElseIf Not section Is Nothing AndAlso Not section.Settings.Get(setting.Name) Is Nothing Then
                    Me(setting.Name) = section.Settings.Get(setting.Name).Value.ValueXml.InnerText
                End If
            Next
        End Sub

    End Class

End Namespace
