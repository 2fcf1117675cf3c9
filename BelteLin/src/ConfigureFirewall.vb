Imports CPLibrary

''' <summary>
''' Opens and closes the Windows Firewall for the printer and EFTPOS ports with netsh advfirewall.
''' Each function returns "" on success, else the message.
''' </summary>
Module ConfigureFirewall
    Public Const PrinterRuleName As String = "ConneX Printer API"
    Public Const EftposRuleName As String = "ConneX PC-EFTPOS API"

    Public Function CheckAndAddExceptionForEftpos() As String
        Return CheckAndAddException(EftposRuleName, Common.EftposAPIPort)
    End Function

    Public Function CheckAndAddExceptionForPrinting() As String
        Return CheckAndAddException(PrinterRuleName, Common.PrinterAPIPort)
    End Function

    Public Function RemoveExceptionForEftpos() As String
        Return RemoveException(EftposRuleName)
    End Function

    Public Function RemoveExceptionForPrinting() As String
        Return RemoveException(PrinterRuleName)
    End Function

    Private Function CheckAndAddException(ruleName As String, portNo As Integer) As String
        Try
            ' An inbound rule of that name already lets the port through.
            If RuleExists(ruleName) Then
                Return ""
            End If
            Return RunNetsh($"advfirewall firewall add rule name=""{ruleName}"" dir=in action=allow protocol=TCP localport={portNo}")
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Function RemoveException(ruleName As String) As String
        Try
            ' Nothing to remove when no rule of that name is there.
            If Not RuleExists(ruleName) Then
                Return ""
            End If
            Return RunNetsh($"advfirewall firewall delete rule name=""{ruleName}""")
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Function RuleExists(ruleName As String) As Boolean
        Return RunNetsh($"advfirewall firewall show rule name=""{ruleName}""") = ""
    End Function

    ''' <summary>
    ''' Runs netsh with the arguments: "" when it succeeds, else a message with what it printed.
    ''' </summary>
    Private Function RunNetsh(arguments As String) As String
        Dim netshStartInfo As New ProcessStartInfo("netsh", arguments) With {
            .CreateNoWindow = True,
            .UseShellExecute = False,
            .RedirectStandardOutput = True
        }

        Using p As Process = Process.Start(netshStartInfo)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return If(p.ExitCode = 0, "", $"netsh {arguments} failed: {output.Trim()}")
        End Using
    End Function
End Module
