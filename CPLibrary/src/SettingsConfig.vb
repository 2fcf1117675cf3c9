' Keeps the application's settings in one shared ApplicationConfigSettings object and saves them
' as JSON in Settings.json, in a ConneXLite folder under the common application data directory.
' GetSettingsFilePath makes sure the folder and file exist. LoadConfigData reads the file and
' replaces the shared object. GetProperty and SetProperty map case-insensitive names to fields.
' SetProperty saves the whole object and then reloads it, so after each successful set the shared
' object matches the file. ValidateVersionInfo is a separate plain record of version-check
' results.
Imports Newtonsoft.Json


''' <summary>
''' This will store all setting properties in JSON format in a file at Common Application folder for any user in that system.
''' </summary>
Public Class SettingsConfig
    ''' <summary>
    ''' Shared by every caller. It starts as a new instance so that the first GetSettingsFilePath
    ''' call can seed a missing file with its default values.
    ''' </summary>
    Public Shared oApplicationSettings As New ApplicationConfigSettings

#Region "Settings Configuration"
    ''' <summary>
    ''' GetSettingsFilePath runs first and creates the file if it is missing, so a first run reads
    ''' back the defaults it just wrote instead of failing.
    ''' </summary>
    Public Shared Sub LoadConfigData()
        Dim filePath As String = GetSettingsFilePath()
        Dim sConfigData As String = ""
        Using reader As New System.IO.StreamReader(filePath)
            sConfigData = reader.ReadToEnd
        End Using

        ' Replaces the shared object as a whole, so any in-memory change not yet saved is lost.
        oApplicationSettings = JsonConvert.DeserializeObject(Of ApplicationConfigSettings)(sConfigData)
    End Sub
    ''' <summary>
    ''' Unknown names fall through the Select and return "" with no error. GetProperty throws only
    ''' when the shared object is Nothing.
    ''' </summary>
    Public Shared Function GetProperty(propertyName As String, Optional isEncrypted As Boolean = False) As String
        If oApplicationSettings Is Nothing Then
            Throw New Exception("Configuration file missing some value. Can't read the property value for '" & propertyName & "'")
        End If

        Dim propertyValue As String = ""
        ' Matching ignores case, so "CP_HostName" and "cp_hostname" both match. A Nothing
        ' propertyName throws on ToLower.
        Select Case propertyName.ToLower()
            Case "cp_defaultepsonprintername"
                propertyValue = oApplicationSettings.CP_DefaultEpsonPrinterName
            Case "cp_defaultepsonprinterip"
                propertyValue = oApplicationSettings.CP_DefaultEpsonPrinterIP
            Case "cp_epsonprintername"
                propertyValue = oApplicationSettings.CP_EpsonPrinterName
            Case "cp_epsonprinterip"
                propertyValue = oApplicationSettings.CP_EpsonPrinterIP
            Case "cp_defaultzebraprintername"
                propertyValue = oApplicationSettings.CP_DefaultZebraPrinterName
            Case "cp_defaultzebraprinterip"
                propertyValue = oApplicationSettings.CP_DefaultZebraPrinterIP
            Case "cp_zebraprintername"
                propertyValue = oApplicationSettings.CP_ZebraPrinterName
            Case "cp_zebraprinterip"
                propertyValue = oApplicationSettings.CP_ZebraPrinterIP
            Case "cp_licinfo"
                propertyValue = oApplicationSettings.CP_LicInfo
            Case "cp_hostname"
                propertyValue = oApplicationSettings.CP_HostName
            Case "cp_machineip"
                propertyValue = oApplicationSettings.CP_MachineIP
            Case "cp_logincode"
                propertyValue = oApplicationSettings.CP_LoginCode
            Case "cp_disabletill"
                ' SetProperty stores only True or False here, and that value comes back as the
                ' string "True" or "False".
                propertyValue = oApplicationSettings.CP_DisableTill
            Case "cp_server_key"
                propertyValue = oApplicationSettings.CP_Server_Key
            Case "cp_certpassword"
                propertyValue = oApplicationSettings.CP_CertPassword
            Case "extensivelogging"
                propertyValue = oApplicationSettings.ExtensiveLogging
        End Select

        ' Applies the same Common.SimpleCrypt call that SetProperty uses before storing. Empty
        ' values skip it and come back as "".
        If isEncrypted AndAlso Not String.IsNullOrEmpty(propertyValue) Then
            propertyValue = Common.SimpleCrypt(propertyValue)
        End If
        Return propertyValue
    End Function
    ''' <summary>
    ''' Changes one field, then rewrites the whole file and reloads it. An unknown name changes
    ''' nothing, but the file is still rewritten.
    ''' </summary>
    Public Shared Sub SetProperty(propertyName As String, propertyValue As String, Optional isEncrypted As Boolean = False)
        ' Runs before the name match, so every case sees the transformed text, including the two
        ' Boolean ones compared with "true".
        If isEncrypted Then
            propertyValue = Common.SimpleCrypt(propertyValue)
        End If
        ' An empty or null settings file loads as Nothing; the setting is then saved over the defaults.
        If oApplicationSettings Is Nothing Then
            oApplicationSettings = New ApplicationConfigSettings
        End If

        Select Case propertyName.ToLower()
            Case "cp_defaultepsonprintername"
                oApplicationSettings.CP_DefaultEpsonPrinterName = propertyValue
            Case "cp_defaultepsonprinterip"
                oApplicationSettings.CP_DefaultEpsonPrinterIP = propertyValue
            Case "cp_epsonprintername"
                oApplicationSettings.CP_EpsonPrinterName = propertyValue
            Case "cp_epsonprinterip"
                oApplicationSettings.CP_EpsonPrinterIP = propertyValue
            Case "cp_defaultzebraprintername"
                oApplicationSettings.CP_DefaultZebraPrinterName = propertyValue
            Case "cp_defaultzebraprinterip"
                oApplicationSettings.CP_DefaultZebraPrinterIP = propertyValue
            Case "cp_zebraprintername"
                oApplicationSettings.CP_ZebraPrinterName = propertyValue
            Case "cp_zebraprinterip"
                oApplicationSettings.CP_ZebraPrinterIP = propertyValue
            Case "cp_licinfo"
                oApplicationSettings.CP_LicInfo = propertyValue
            Case "cp_hostname"
                oApplicationSettings.CP_HostName = propertyValue
            Case "cp_machineip"
                oApplicationSettings.CP_MachineIP = propertyValue
            Case "cp_logincode"
                oApplicationSettings.CP_LoginCode = propertyValue
            Case "cp_disabletill"
                ' Only text equal to "true" after trimming, ignoring case, sets True. For example,
                ' " TRUE " gives True, while "yes", "1", "" or Nothing give False.
                If Not String.IsNullOrEmpty(propertyValue) AndAlso propertyValue.Trim().ToLower() = "true" Then
                    oApplicationSettings.CP_DisableTill = True
                Else
                    oApplicationSettings.CP_DisableTill = False
                End If
            Case "cp_server_key"
                oApplicationSettings.CP_Server_Key = propertyValue
            Case "cp_certpassword"
                oApplicationSettings.CP_CertPassword = propertyValue
            Case "extensivelogging"
                ' Uses the same rule as CP_DisableTill: " True" enables it, and anything else
                ' disables it.
                If Not String.IsNullOrEmpty(propertyValue) AndAlso propertyValue.Trim().ToLower() = "true" Then
                    oApplicationSettings.ExtensiveLogging = True
                Else
                    oApplicationSettings.ExtensiveLogging = False
                End If
        End Select

        Dim sConfigFilePath As String = GetSettingsFilePath()
        ' Passing False for append overwrites the whole file with the serialized object.
        My.Computer.FileSystem.WriteAllText(sConfigFilePath, JsonConvert.SerializeObject(oApplicationSettings), False)
        ' Reading the file back replaces the shared object with a freshly deserialized copy of
        ' what was just written.
        LoadConfigData()
    End Sub
    ''' <summary>
    ''' When the file is missing, the current shared object is written as its first content. If
    ''' oApplicationSettings is Nothing at that point, the file gets the JSON text null, which
    ''' LoadConfigData turns back into Nothing.
    ''' </summary>
    Public Shared Function GetSettingsFilePath() As String
        Dim commonApplicationDirectoryPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ConneXLite")
        Dim configFilePath As String = IO.Path.Combine(commonApplicationDirectoryPath, "Settings.json")

        Try
            If Not IO.Directory.Exists(commonApplicationDirectoryPath) Then
                IO.Directory.CreateDirectory(commonApplicationDirectoryPath)
            End If
        Catch ex As Exception
            ' Only the inner exception's message is carried into the new exception, together with
            ' the folder path.
            Throw New Exception(String.Format("Exception while trying to Create Directory at path '{0}'. Following exception occurred: {1}", commonApplicationDirectoryPath, ex.Message))
        End Try

        Try
            If Not IO.File.Exists(configFilePath) Then
                ' This branch runs only when the file is absent, so existing settings are never
                ' overwritten here.
                Using writer As New System.IO.StreamWriter(configFilePath)
                    writer.Write(JsonConvert.SerializeObject(oApplicationSettings))
                    writer.Flush()
                    writer.Close()
                End Using
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Exception while trying to Create Settings File at path '{0}'. Following exception occurred: {1}", configFilePath, ex.Message))
        End Try

        Return configFilePath
    End Function
#End Region

End Class

''' <summary>
''' Public fields default to empty strings and False, so a new instance counts as neither valid nor
''' active until a caller sets them.
''' </summary>
<Serializable()>
Public Class ValidateVersionInfo
    Public ErrMsg As String = ""
    Public AppName As String = ""
    Public Version As String = ""
    Public IsValid As Boolean = False
    Public IsActive As Boolean = False
    Public DownloadLink As String = ""
    Public CurrentVersion As String = ""
End Class
