Imports System.Configuration

''' <summary>
''' Mono reads application settings from the entry assembly's config file, and NUnit's agent has no entry assembly,
''' so before any test the Core's settings (My.MySettings) are given the values of this test assembly's app.config.
''' </summary>
<SetUpFixture>
Public Class CoreSettings
    <OneTimeSetUp>
    Public Sub FromTestConfig()
        Dim settings = CType(GetType(CabineTRACK_Core.SvcMain).Assembly.GetType("My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        For Each setting As SettingElement In CType(ConfigurationManager.GetSection("applicationSettings/My.MySettings"), ClientSettingsSection).Settings
            settings(setting.Name) = Convert.ChangeType(setting.Value.ValueXml.InnerText, settings.Properties(setting.Name).PropertyType)
        Next
    End Sub
End Class
