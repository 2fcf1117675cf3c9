''' <summary>
''' The settings that SettingsConfig keeps in its JSON file, one field for each key that GetProperty and SetProperty name.
''' </summary>
<Serializable()>
Public Class ApplicationConfigSettings
    Public CP_DefaultEpsonPrinterName As String = ""
    Public CP_DefaultEpsonPrinterIP As String = ""
    Public CP_EpsonPrinterName As String = ""
    Public CP_EpsonPrinterIP As String = ""
    Public CP_DefaultZebraPrinterName As String = ""
    Public CP_DefaultZebraPrinterIP As String = ""
    Public CP_ZebraPrinterName As String = ""
    Public CP_ZebraPrinterIP As String = ""
    Public CP_LicInfo As String = ""
    Public CP_HostName As String = ""
    Public CP_MachineIP As String = ""
    Public CP_LoginCode As String = ""
    Public CP_DisableTill As Boolean = False
    Public CP_Server_Key As String = ""
    Public CP_CertPassword As String = ""
    Public ExtensiveLogging As Boolean = False
End Class
