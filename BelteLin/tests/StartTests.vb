Imports System.IO
Imports CPLibrary
Imports Xunit

' The settings file, netsh's tables and the certificate store are one per machine: no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    ''' <summary>
    ''' Runs BelteLin.exe under Mono as a user starts it, answers Enter, and gives what it printed.
    ''' </summary>
    Private Function RunBelteLin(arguments As String) As String
        Dim exePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BelteLin.exe")
        Dim startInfo As New ProcessStartInfo("mono", $"""{exePath}"" {arguments}") With {
            .UseShellExecute = False,
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True
        }
        Using p As Process = Process.Start(startInfo)
            p.StandardInput.WriteLine()
            Dim output As String = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(30000))
            Return output
        End Using
    End Function

    <Theory>
    <InlineData("setup", "http://127.0.0.1:8765/", "INVALID ARGUMENT RECEIVED - 'setup'.")>
    <InlineData("activate", "", "UNABLE TO READ CONFIG TO GET THE HOST NAME INFORMATION. CAN'T CONTINUE.")>
    <InlineData("deactivate", "http://127.0.0.1:8765/", "UNABLE TO READ ACTIVATED LICENSE INFORMATION. CAN'T CONTINUE.")>
    Public Sub MainStopsAtItsChecks(mode As String, hostName As String, message As String)
        SettingsConfig.SetProperty("CP_HostName", hostName, Common.EncryptConfigFields)

        Assert.Contains(message, RunBelteLin(mode))
    End Sub
End Class
