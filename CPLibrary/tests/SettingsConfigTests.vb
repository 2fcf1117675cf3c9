Imports System.IO
Imports Xunit

' The settings file is one per machine: every test that touches it is in this one class, so none run in parallel.
Public Class SettingsConfigTests
    <Fact>
    Public Sub SettingsComeBackFromTheFile()
        SettingsConfig.SetProperty("CP_LoginCode", "till-42")
        SettingsConfig.SetProperty("CP_Server_Key", "server-secret", Common.EncryptConfigFields)

        SettingsConfig.oApplicationSettings = New ApplicationConfigSettings
        SettingsConfig.LoadConfigData()

        Assert.Equal("till-42", SettingsConfig.GetProperty("CP_LoginCode"))
        Assert.Equal("server-secret", SettingsConfig.GetProperty("cp_server_key", Common.EncryptConfigFields))
        Assert.DoesNotContain("server-secret", File.ReadAllText(SettingsConfig.GetSettingsFilePath()))
    End Sub

    <Fact>
    Public Sub RulesThatSettingsRestOn()
        ' Only "true", whatever its case and spaces, turns an on/off key on.
        SettingsConfig.SetProperty("CP_DisableTill", " TRUE ")
        SettingsConfig.SetProperty("ExtensiveLogging", "1")
        Assert.Equal("True", SettingsConfig.GetProperty("CP_DisableTill"))
        Assert.Equal("False", SettingsConfig.GetProperty("ExtensiveLogging"))

        Assert.Equal("", SettingsConfig.GetProperty("CP_NoSuchKey"))

        Dim filePath As String = SettingsConfig.GetSettingsFilePath()
        Dim saved As String = File.ReadAllText(filePath)
        Try
            File.WriteAllText(filePath, "null")
            SettingsConfig.LoadConfigData()
            Dim ex = Assert.Throws(Of Exception)(Function() SettingsConfig.GetProperty("CP_HostName"))
            Assert.Contains("Configuration file missing some value", ex.Message)
        Finally
            File.WriteAllText(filePath, saved)
            SettingsConfig.LoadConfigData()
        End Try
    End Sub
End Class
