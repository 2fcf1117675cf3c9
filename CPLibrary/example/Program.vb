Imports CPLibrary

''' <summary>
''' The settings library's example: stores the key and value given on the command line through
''' SettingsConfig.SetProperty, encrypted as the programs read them, and prints what GetProperty reads back.
''' Usage: SettingsExample.exe KEY VALUE
''' </summary>
Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("Usage: SettingsExample.exe KEY VALUE")
            Return
        End If
        ' The activated licence information comes only from the licence activation, never from here.
        If args(0).ToLower() = "cp_licinfo" Then
            Console.WriteLine("CP_LicInfo is not set by this example.")
            Return
        End If

        SettingsConfig.SetProperty(args(0), args(1), Common.EncryptConfigFields)
        Console.WriteLine(args(0) & " = " & SettingsConfig.GetProperty(args(0), Common.EncryptConfigFields))
    End Sub
End Module
