''' <summary>
''' An instance front of SettingsConfig: creating it loads the settings file.
''' </summary>
Public Class AppConfig
    Implements IDisposable

    Public Sub New()
        SettingsConfig.LoadConfigData()
    End Sub

    Public Function GetProperty(propertyName As String, Optional isEncrypted As Boolean = False) As String
        Return SettingsConfig.GetProperty(propertyName, isEncrypted)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
