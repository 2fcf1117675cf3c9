Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports CPLibrary
Imports System.Net.Http

''' <summary>
''' Runs the machine setup that switches the local HTTPS services on or off, according to an
''' "activate" or "deactivate" argument. Main first reads the host name and the '@'-separated
''' license list from encrypted config and sets the module-level service flags. It then calls
''' GetMachineConfig, which also fills ConneXAppInfo, so it must run before ActivateMachine or
''' DeActivateMachine. Each of those runs its steps in order: the machine-store certificate and
''' netsh SSL/URL ACL bindings, then autostart registration, then firewall rules. The flags
''' isPrinterActivated and isEftposActivated decide which ports get these steps. Every step reports
''' through WriteLog and never stops the steps that follow it.
''' </summary>
Module MainWorker
    Private arrInfo As Byte()
    Private Const AssembliesRequiredFolder As String = "AssembliesRequired"
    ''' <summary>
    ''' Set by Main from the license string and read later by every activation and deactivation
    ''' step, so Main must assign it before those steps run.
    ''' </summary>
    Private isPrinterActivated As Boolean = False
    Private isEftposActivated As Boolean = False
    ''' <summary>
    ''' Filled by SetConneXLiteAppDetails during GetMachineConfig; ActivateMachine and
    ''' DeActivateMachine read its path, name and id afterwards.
    ''' </summary>
    Private ConneXAppInfo As ConneXAppDetails = New ConneXAppDetails

    Public Sub Main(args As String())
        WriteEmptyLine()

        Console.Clear()

        WriteEmptyLine()

        WriteLog("************************************************************************", False)
        WriteLog("CP ConneX Lite - PLEASE WAIT WHILE WE SETUP YOUR MACHINE ENVIRONMENT", False)
        WriteLog("************************************************************************", False)

        WriteEmptyLine()
        WriteEmptyLine()

        ' A missing, empty or null first argument falls back to activation, so running the tool
        ' with no arguments installs.
        Dim strMode = ""

        If args Is Nothing OrElse args.Length = 0 OrElse
             String.IsNullOrEmpty(args(0)) Then
            strMode = "activate"
        Else
            strMode = args(0)
        End If

        ' The check trims the mode and ignores case, so " Deactivate " is accepted. Any other
        ' value ends the run after a key press, before config is touched.
        If Not ((strMode.Trim().ToLower() = "activate") OrElse (strMode.Trim().ToLower() = "deactivate")) Then
            WriteLog($"INVALID ARGUMENT RECEIVED - '{strMode}'. CAN'T RUN THE APPLICATION. PLEASE RUN THE APPLICATION AGAIN WITH EITHER activate OR deactivate PARAMETER", True)
            Console.Read()
            Return
        End If

        Try
            Dim hostName = ""

            ' Each Using block disposes its AppConfig before the next read. Exit Try jumps to the
            ' Console.Read after the Try block, so each failed check still waits for a key press.
            Using appConfig As New AppConfig
                hostName = appConfig.GetProperty("CP_HostName", CPLibrary.Common.EncryptConfigFields)
            End Using

            If String.IsNullOrEmpty(hostName) Then
                WriteLog($"UNABLE TO READ CONFIG TO GET THE HOST NAME INFORMATION. CAN'T CONTINUE.", True)
                Exit Try
            End If

            Dim licenseInfo = ""

            Using appConfig As New AppConfig
                licenseInfo = appConfig.GetProperty("CP_LicInfo", CPLibrary.Common.EncryptConfigFields)
            End Using

            If String.IsNullOrEmpty(licenseInfo) Then
                WriteLog($"UNABLE TO READ ACTIVATED LICENSE INFORMATION. CAN'T CONTINUE.", True)
                Exit Try
            End If

            Dim activatedServices As List(Of String) = New List(Of String)
            ' The license string is split on '@' and each token is lowercased but not trimmed. For
            ' example, "Print@EFTPOS" sets both flags, while "print @eftpos" sets only the EFTPOS
            ' flag, because "print " keeps its space.
            Dim activatedServicesList As List(Of String) = licenseInfo.Split({"@"c}).ToList()

            ' Find out which between Printer API/EFTPOS has been licensed client. At least one should be switched on.

            ' Check if EFTPOS API service is activated
            isEftposActivated = activatedServicesList.Any(Function(x) x.ToLower() = "eftpos")

            ' Check if Printer API service is activated
            isPrinterActivated = activatedServicesList.Any(Function(x) x.ToLower() = "print")

            WriteLog("******************** SERVICES ACTIVATED *********************************", False)

            WriteLog("Is Printer Service Activated  - " & isPrinterActivated.ToString(), False)
            WriteLog("Is PC-EFTPOS Service Activated  - " & isEftposActivated.ToString(), False)

            WriteLog("*************************************************************************", False)

            ' The pair carries an error message as Key and the response bytes as Value. An empty
            ' Key means success, so any text there ends the run before either mode starts.
            Dim machineConfigInfo = GetMachineConfig()

            If (Not String.IsNullOrEmpty(machineConfigInfo.Key)) Then
                WriteLog($"EXCEPTION WHEN FETCHING MACHINE CONFIG DETAILS. {machineConfigInfo.Key}", True)
                Exit Try
            End If

            If strMode.Trim().ToLower() = "activate" Then
                ' Only activation requires at least one licensed service. Deactivation goes ahead
                ' with both flags false and still removes the certificate, the autostart entry and
                ' the EFTPOS firewall rule.
                If isEftposActivated = False AndAlso isPrinterActivated = False Then
                    WriteLog($"CAN'T CONTINUE WHEN BOTH Printing & Pc-EFTPOS Services are not configured.", True)
                    Exit Try
                End If
                WriteLog("************************************************************************", False)
                WriteLog("INITIATING THE ACTIVATION PROCESS", False)
                WriteLog("************************************************************************", False)
                ActivateMachine(hostName, machineConfigInfo.Value)
            Else
                WriteLog("************************************************************************", False)
                WriteLog("INITIATING THE DEACTIVATION PROCESS", False)
                WriteLog("************************************************************************", False)
                DeActivateMachine(hostName, machineConfigInfo.Value)
            End If

        Catch ex As Exception
            WriteLog($"FOLLOWING EXCEPTION OCCURRED: {ex.Message}", True)
        End Try
        ' Keeps the console window open until the user presses a key, on the success path and on
        ' every error path.
        Console.Read()
    End Sub

    ''' <summary>
    ''' Takes the server-supplied certificate bytes and runs three independent stages: certificate
    ''' and bindings, autostart, and firewall. Each stage has its own error handling, so a failure
    ''' in one is logged and the next still runs.
    ''' </summary>
    Private Sub ActivateMachine(hostName As String, cert As Byte())
        Dim retMsg = ""

        Try

            Dim certificate As X509Certificate2 = Nothing

            If isPrinterActivated OrElse isEftposActivated Then
                ' The bytes are loaded as a password-protected certificate. PersistKeySet with
                ' MachineKeySet keeps the private key in the machine key store after this object
                ' is gone, which the HTTP.SYS bindings added later need.
                Dim CertPassword As String = SettingsConfig.GetProperty("CP_CertPassword", CPLibrary.Common.EncryptConfigFields)
                certificate = New X509Certificate2(cert, CertPassword, X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.MachineKeySet)
            End If

            retMsg = ActivateCertificate(certificate, ConneXAppInfo.ApplicationId, hostName)
            ' An empty message means success. In that case WriteLog prints a blank line in the
            ' normal colour instead of an error.
            WriteLog(retMsg, Not String.IsNullOrEmpty(retMsg))
        Catch ex As Exception
            WriteLog($"EXCEPTION MSG: {ex.Message}", True)
        End Try

        ' AutoStartHandler reports failure as a non-empty string rather than by throwing.
        ' Exceptions are still caught so that the firewall stage always runs.
        Try
            WriteLog($"ADDING {ConneXAppInfo.AppName} TO STARTUP.", False)
            Dim autoStartHandler As New AutoStartHandler(ConneXAppInfo.AppName, ConneXAppInfo.AppPath)
            retMsg = autoStartHandler.EnableAutoStart()

            If retMsg.Length > 0 Then
                WriteLog($"EXCEPTION MSG: {retMsg}", True)
            Else
                WriteLog($"ADDED {ConneXAppInfo.AppName} TO STARTUP.", False)
            End If
        Catch ex As Exception
            WriteLog($"EXCEPTION WHEN TRYING TO PUT ConneX APPLICATION TO START AT THE TIME OF BOOT UP: {ex.Message}", True)
        End Try

        AddFirewallException()

        WriteLog("FINISHED THE REGISTRATION PROCESS... PRESS ENTER TO CLOSE THIS WINDOW.", False)

    End Sub

    ''' <summary>
    ''' Adds an inbound firewall exception for each licensed service's port. ConfigureFirewall
    ''' returns an empty string on success and error text otherwise.
    ''' </summary>
    Private Sub AddFirewallException()

        Dim retMsg = ""

        WriteLog("ADDING EXCEPTION TO WINDOWS FIREWALL - START", False)

        If isEftposActivated Then

            WriteLog($"Putting exception for PC-EFTPOS service (Port '{CPLibrary.Common.EftposAPIPort}')", False)

            retMsg = ConfigureFirewall.CheckAndAddExceptionForEftpos()

            If Not String.IsNullOrEmpty(retMsg) Then
                WriteLog($"Exception when attempting to put Windows Firewall Exception for PC-EFTPOS Service port {CPLibrary.Common.EftposAPIPort}. {retMsg}", True)
            Else
                WriteLog($"Windows Firewall Exception for PC-EFTPOS Service port {CPLibrary.Common.EftposAPIPort} added successfully.", False)
            End If
        End If

        If isPrinterActivated Then
            WriteLog($"Putting exception for Printer service (Port '{CPLibrary.Common.PrinterAPIPort}')", False)

            retMsg = ConfigureFirewall.CheckAndAddExceptionForPrinting()

            If Not String.IsNullOrEmpty(retMsg) Then
                WriteLog($"Exception when attempting to put Windows Firewall Exception for Printer Service port {CPLibrary.Common.PrinterAPIPort}. {retMsg}", True)
            Else
                WriteLog($"Windows Firewall Exception for Printer Service port {CPLibrary.Common.PrinterAPIPort} added successfully.", False)
            End If
        End If

        WriteLog("ADDING EXCEPTION TO WINDOWS FIREWALL - END", False)
    End Sub

    ''' <summary>
    ''' Installs the certificate into LocalMachine\My and then, for each licensed port, replaces the
    ''' SSL certificate binding and the URL ACL by running netsh. It returns "" on success or the
    ''' first exception message; an error in the store stage returns before any netsh command runs.
    ''' </summary>
    Private Function ActivateCertificate(certificate As X509Certificate2, appId As String, connexHostName As String) As String

        Dim retMessage As String
        Dim printerPortNo = Common.PrinterAPIPort
        Dim eftposPortNo = Common.EftposAPIPort

        If (isPrinterActivated Or isEftposActivated) Then
            ' Open the Personal folder in LocalMachine

            Dim store = New X509Store(StoreName.My, StoreLocation.LocalMachine)
            ' Tracks whether a certificate with the same thumbprint is already installed, so that
            ' running activation again does not add a duplicate.
            Dim exists As Boolean = False

            'Open the store in Read/Write mode
            store.Open(OpenFlags.ReadWrite)

            Try

                Dim storeEnumerator = store.Certificates.GetEnumerator()

                While storeEnumerator.MoveNext()
                    Dim currentCert = storeEnumerator.Current
                    ' Thumbprints are compared without regard to case, and certificates with no
                    ' thumbprint are skipped.
                    If currentCert.Thumbprint IsNot Nothing AndAlso currentCert.Thumbprint.Equals(certificate.Thumbprint, StringComparison.InvariantCultureIgnoreCase) Then
                        exists = True
                        Exit While
                    End If
                End While

                If exists = False Then
                    ' If Cert dont exist, add it
                    store.Add(certificate)
                End If
            Catch e As Exception
                ' A store failure returns here, but the Finally block below still closes the store
                ' first.
                retMessage = e.Message
                Return retMessage
            Finally

                store.Close()

            End Try
        End If

        ' All netsh calls share one ProcessStartInfo whose Arguments are rewritten before each
        ' start. Output is redirected so every netsh line is echoed through WriteLog.
        Try

            ' Create a new process for our netshell command, run one after the other...

            Dim p1 As Process = Nothing
            Dim commandProcess As Process = Nothing

            Dim netshStartInfo As New ProcessStartInfo() With {
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .RedirectStandardOutput = True
            }

            netshStartInfo.FileName = "netsh"
            If isPrinterActivated Then

                'Check if there are any SSL bindings to the port 
                netshStartInfo.Arguments = "http show sslcert ipport=0.0.0.0:" & printerPortNo

                WriteLog($"STARTING TO CHECK IF ANY PREVIOUS SSL CERTIFICATE BINDING EXISTS TO THE PORT {printerPortNo}...", False)

                ' The "show" call is for logging only; its output is echoed and decides nothing.
                p1 = Process.Start(netshStartInfo)

                ' Reading until end of stream keeps this loop going until netsh closes its output.
                ' In effect, each command has finished writing before the next one starts.
                While (p1 IsNot Nothing) AndAlso Not p1.StandardOutput.EndOfStream
                    WriteLog(p1.StandardOutput.ReadLine(), False)
                End While

                'Deleting if any SSL bindings to the port 
                netshStartInfo.Arguments = "http delete sslcert ipport=0.0.0.0:" & printerPortNo

                WriteLog($"DELETING IF ANY PREVIOUS SSL CERTIFICATE BINDING EXISTS TO THE PORT {printerPortNo}...", False)

                commandProcess = Process.Start(netshStartInfo)

                While (commandProcess IsNot Nothing) AndAlso Not commandProcess.StandardOutput.EndOfStream
                    WriteLog(commandProcess.StandardOutput.ReadLine(), False)
                End While

                ' Waits at most one second for the delete to exit. The add command set next
                ' lowercases the thumbprint. In the interpolated string, "{{{appId}}}" yields the
                ' id wrapped in braces, for example appid={1a2b...}.
                If commandProcess IsNot Nothing Then
                    commandProcess.WaitForExit(1000)
                End If

                '(Portno/certificate thumbprint/AppGuid are the only parameter that will change for the different machine installing it)
                netshStartInfo.Arguments = $"http add sslcert ipport=0.0.0.0:{printerPortNo} certhash={certificate.Thumbprint.ToLower()} appid={{{appId}}}"

                WriteLog($"ADDING NEW SSL CERTIFICATE BINDING TO THE PORT {printerPortNo}...", False)

                ' The binding ties the thumbprint of the certificate installed above to the port,
                ' so the certificate must already be in the store when this runs.
                Dim p As Process = Process.Start(netshStartInfo)

                While (p IsNot Nothing) AndAlso Not p.StandardOutput.EndOfStream
                    WriteLog(p.StandardOutput.ReadLine(), False)
                End While

                'Check Url ACL information
                netshStartInfo.Arguments = $"http show urlacl url=https://*:{printerPortNo}/"
                WriteLog($"CHECKING IF URLACL INFORMATION IS AVAILABLE AGAINST URL'https://*:{printerPortNo}/' ...", False)

                Dim p0 As Process = Process.Start(netshStartInfo)

                While (p0 IsNot Nothing) AndAlso Not p0.StandardOutput.EndOfStream
                    WriteLog(p0.StandardOutput.ReadLine(), False)
                End While

                netshStartInfo.Arguments = $"http delete urlacl url=https://*:{printerPortNo}/"
                WriteLog($"DELETING IF URLACL INFORMATION IS AVAILABLE AGAINST URL 'https://*:{printerPortNo}/' ...", False)

                Dim p01 As Process = Process.Start(netshStartInfo)

                While (p01 IsNot Nothing) AndAlso Not p01.StandardOutput.EndOfStream
                    WriteLog(p01.StandardOutput.ReadLine(), False)
                End While

                'add new url acl bindings
                netshStartInfo.Arguments = $"http add urlacl url=https://*:{printerPortNo}/ user=Everyone listen = yes"

                ' The new reservation grants the Everyone group permission to listen on the URL.
                WriteLog($"ADDING URLACL INFORMATION AGAINST URL 'https://*:{printerPortNo}/' ...", False)

                Dim p2 As Process = Process.Start(netshStartInfo)

                While (p2 IsNot Nothing) AndAlso Not p2.StandardOutput.EndOfStream
                    WriteLog(p2.StandardOutput.ReadLine(), False)
                End While
            End If

            ' Runs the same show, delete, wait, add sequence for SSL and URL ACL as the printing
            ' block, for the EFTPOS port with the same certificate and app id.
            If isEftposActivated Then

                'Check if there are any SSL bindings to the port 
                netshStartInfo.Arguments = "http show sslcert ipport=0.0.0.0:" & eftposPortNo

                WriteLog($"STARTING TO CHECK IF ANY PREVIOUS SSL CERTIFICATE BINDING EXISTS TO THE PORT {eftposPortNo}...", False)

                p1 = Process.Start(netshStartInfo)

                While (p1 IsNot Nothing) AndAlso Not p1.StandardOutput.EndOfStream
                    WriteLog(p1.StandardOutput.ReadLine(), False)
                End While

                'Deleting if any SSL bindings to the port 
                netshStartInfo.Arguments = "http delete sslcert ipport=0.0.0.0:" & eftposPortNo

                WriteLog($"DELETING IF ANY PREVIOUS SSL CERTIFICATE BINDING EXISTS TO THE PORT {eftposPortNo}...", False)

                commandProcess = Process.Start(netshStartInfo)

                While (commandProcess IsNot Nothing) AndAlso Not commandProcess.StandardOutput.EndOfStream
                    WriteLog(commandProcess.StandardOutput.ReadLine(), False)
                End While

                If commandProcess IsNot Nothing Then
                    commandProcess.WaitForExit(1000)
                End If

                '(Portno/certificate thumbprint/AppGuid are the only parameter that will change for the different machine installing it)
                netshStartInfo.Arguments = $"http add sslcert ipport=0.0.0.0:{eftposPortNo} certhash={certificate.Thumbprint.ToLower()} appid={{{appId}}}"

                WriteLog($"ADDING NEW SSL CERTIFICATE BINDING TO THE PORT {eftposPortNo}...", False)

                Dim p As Process = Process.Start(netshStartInfo)

                While (p IsNot Nothing) AndAlso Not p.StandardOutput.EndOfStream
                    WriteLog(p.StandardOutput.ReadLine(), False)
                End While

                'Check Url ACL information
                netshStartInfo.Arguments = $"http show urlacl url=https://*:{eftposPortNo}/"
                WriteLog($"CHECKING IF URLACL INFORMATION IS AVAILABLE AGAINST URL'https://*:{eftposPortNo}/' ...", False)

                Dim p0 As Process = Process.Start(netshStartInfo)

                While (p0 IsNot Nothing) AndAlso Not p0.StandardOutput.EndOfStream
                    WriteLog(p0.StandardOutput.ReadLine(), False)
                End While

                'Deleting if any Url ACL information is available against this URI
                netshStartInfo.Arguments = $"http delete urlacl url=https://*:{eftposPortNo}/"

                WriteLog($"DELETING IF URLACL INFORMATION IS AVAILABLE AGAINST URL 'https://*:{eftposPortNo}/' ...", False)

                Dim p3 As Process = Process.Start(netshStartInfo)

                While (p3 IsNot Nothing) AndAlso Not p3.StandardOutput.EndOfStream
                    WriteLog(p3.StandardOutput.ReadLine(), False)
                End While

                'add new url acl bindings
                netshStartInfo.Arguments = $"http add urlacl url=https://*:{eftposPortNo}/ user=Everyone listen = yes"

                WriteLog($"ADDING URLACL INFORMATION AGAINST URL 'https://*:{eftposPortNo}/' ...", False)

                Dim p01 As Process = Process.Start(netshStartInfo)

                While (p01 IsNot Nothing) AndAlso Not p01.StandardOutput.EndOfStream
                    WriteLog(p01.StandardOutput.ReadLine(), False)
                End While
            End If

        Catch ex As Exception
            ' Any failure to start netsh ends both port sequences and returns the message. Steps
            ' already run are not undone.
            retMessage = ex.Message
            Return retMessage
        End Try

        retMessage = ""

        Return retMessage

    End Function

    ''' <summary>
    ''' Mirrors ActivateMachine in reverse: certificate and bindings, then autostart removal, then
    ''' firewall removal. Each stage is isolated by its own error handling. The cert parameter is
    ''' not read here.
    ''' </summary>
    Private Sub DeActivateMachine(hostName As String, cert As Byte())
        Dim retMsg = ""

        Try

            retMsg = DeActivateCertificate(ConneXAppInfo.ApplicationId, hostName)

            WriteLog(retMsg, Not String.IsNullOrEmpty(retMsg))
        Catch ex As Exception
            WriteLog($"EXCEPTION MSG: {ex.Message}", True)
        End Try

        Try
            WriteLog($"REMOVING {ConneXAppInfo.AppName} FROM STARTUP.", False)
            Dim autoStartHandler As New AutoStartHandler(ConneXAppInfo.AppName, ConneXAppInfo.AppPath)
            retMsg = autoStartHandler.DisableAutoStart()

            If retMsg.Length > 0 Then
                WriteLog($"EXCEPTION MSG: {retMsg}", True)
            Else
                WriteLog($"REMOVED {ConneXAppInfo.AppName} FROM STARTUP.", False)
            End If
        Catch ex As Exception
            WriteLog($"EXCEPTION WHEN TRYING TO REMOVE ConneX APPLICATION FROM STARTUP: {ex.Message}", True)
        End Try

        RemoveFirewallException()

        WriteLog("FINISHED THE DEREGISTRATION PROCESS... PRESS ENTER TO CLOSE THIS WINDOW.", False)

    End Sub

    ''' <summary>
    ''' Removes one matching certificate from LocalMachine\My, then deletes the SSL bindings and URL
    ''' ACLs for each licensed port. It returns "" on success or the message of the first
    ''' netsh-stage exception.
    ''' </summary>
    Private Function DeActivateCertificate(appId As String, connexHostName As String) As String

        Dim retMessage As String
        Dim printerPortNo = Common.PrinterAPIPort
        Dim eftposPortNo = Common.EftposAPIPort
        Dim certRemoved = False
        Dim x509Store As X509Store = Nothing

        Try
            x509Store = New X509Store(StoreName.My, StoreLocation.LocalMachine)
            ' IncludeArchived also lists archived certificates, so they can be matched and removed
            ' too.
            x509Store.Open(OpenFlags.ReadWrite Or OpenFlags.IncludeArchived)

            Dim e As System.Security.Cryptography.X509Certificates.X509Certificate2Enumerator = x509Store.Certificates.GetEnumerator()

            While e.MoveNext()
                Dim curCert = e.Current
                ' The match is a substring test on the subject, not a thumbprint comparison. Only
                ' the first matching certificate is removed, because the loop exits right after
                ' it.
                If curCert.Subject.Contains("*.terminalapi.example") = True Then
                    WriteLog("Removing The Certificate -" + curCert.Subject, False)
                    x509Store.Remove(curCert)
                    certRemoved = True
                    Exit While
                End If
            End While

        Catch ex As Exception
            ' A store failure is only logged, so the netsh clean-up below still runs.
            WriteLog("Exception while trying to Remove ValsaVexAPI certificate - " + ex.Message, True)
        Finally
            If x509Store IsNot Nothing Then
                x509Store.Close()
            End If
        End Try

        If certRemoved = False Then
            WriteLog("ValsavexApi Certificate not found, so nothing to uninstall", False)
        End If

        ' Each service block builds its own ProcessStartInfo and catches its own errors. A failure
        ' in the printing block returns before the EFTPOS block runs.
        If (isPrinterActivated) Then
            Try

                ' Create a new process for our netshell command, run one after the other...

                Dim netshStartInfo As New ProcessStartInfo() With {
                        .CreateNoWindow = True,
                        .UseShellExecute = False,
                        .RedirectStandardOutput = True
                    }

                netshStartInfo.FileName = "netsh"

                ' Unlike activation, there is no "show" step; the delete runs directly, and its
                ' error output is only logged when nothing is bound.
                netshStartInfo.Arguments = "http delete sslcert ipport=0.0.0.0:" & printerPortNo

                WriteLog($"DELETING ANY SSL CERTIFICATE BINDING EXISTS TO THE PORT {printerPortNo}...", False)

                Dim p As Process = Process.Start(netshStartInfo)

                While (p IsNot Nothing) AndAlso Not p.StandardOutput.EndOfStream
                    WriteLog(p.StandardOutput.ReadLine(), False)
                End While

                If p IsNot Nothing Then
                    p.WaitForExit(1000)
                End If

                netshStartInfo.Arguments = $"http delete urlacl url=https://*:{printerPortNo}/"

                WriteLog($"DELETING IF URLACL INFORMATION IS AVAILABLE AGAINST URL 'https://*:{printerPortNo}/' ...", False)

                Dim p0 As Process = Process.Start(netshStartInfo)

                While (p0 IsNot Nothing) AndAlso Not p0.StandardOutput.EndOfStream
                    WriteLog(p0.StandardOutput.ReadLine(), False)
                End While
            Catch ex As Exception
                retMessage = ex.Message
                Return retMessage
            End Try
        End If

        ' Runs the same delete sequence for the EFTPOS port. It also issues one extra URL ACL
        ' delete for the plain-http URL on the printer port.
        If (isEftposActivated) Then
            Try

                ' Create a new process for our netshell command, run one after the other...

                Dim netshStartInfo As New ProcessStartInfo() With {
                        .CreateNoWindow = True,
                        .UseShellExecute = False,
                        .RedirectStandardOutput = True
                    }

                netshStartInfo.FileName = "netsh"

                netshStartInfo.Arguments = "http delete sslcert ipport=0.0.0.0:" & eftposPortNo

                WriteLog($"DELETING ANY SSL CERTIFICATE BINDING EXISTS TO THE PORT {eftposPortNo}...", False)

                Dim p As Process = Process.Start(netshStartInfo)

                While (p IsNot Nothing) AndAlso Not p.StandardOutput.EndOfStream
                    WriteLog(p.StandardOutput.ReadLine(), False)
                End While

                If p IsNot Nothing Then
                    p.WaitForExit(1000)
                End If

                netshStartInfo.Arguments = $"http delete urlacl url=https://*:{eftposPortNo}/"

                WriteLog($"DELETING IF URLACL INFORMATION IS AVAILABLE AGAINST URL 'https://*:{eftposPortNo}/' ...", False)

                Dim p0 As Process = Process.Start(netshStartInfo)

                While (p0 IsNot Nothing) AndAlso Not p0.StandardOutput.EndOfStream
                    WriteLog(p0.StandardOutput.ReadLine(), False)
                End While

                netshStartInfo.Arguments = $"http delete urlacl url=http://*:{printerPortNo}/"

                WriteLog($"DELETING IF URLACL INFORMATION IS AVAILABLE AGAINST URL 'http://*:{printerPortNo}/' ...", False)

                Dim p2 As Process = Process.Start(netshStartInfo)

                While (p2 IsNot Nothing) AndAlso Not p2.StandardOutput.EndOfStream
                    WriteLog(p2.StandardOutput.ReadLine(), False)
                End While
            Catch ex As Exception
                retMessage = ex.Message
                Return retMessage
            End Try
        End If

        ' Reaching here means every netsh process that was started ran without an exception being
        ' thrown.
        retMessage = ""

        Return retMessage

    End Function

    ''' <summary>
    ''' Removes the firewall exceptions. The EFTPOS rule is removed whatever the license flags say,
    ''' while removal of the printing rule depends on isPrinterActivated.
    ''' </summary>
    Private Sub RemoveFirewallException()
        Dim retMsg = ""

        WriteLog("REMOVING EXCEPTION TO WINDOWS FIREWALL - START", False)

        WriteLog($"Removing Firewall exception for PC-EFTPOS service (Port '{CPLibrary.Common.EftposAPIPort}') if found.", False)

        retMsg = ConfigureFirewall.RemoveExceptionForEftpos()

        If Not String.IsNullOrEmpty(retMsg) Then
            WriteLog($"Exception when attempting to remove Windows Firewall Exception for PC-EFTPOS Service port {CPLibrary.Common.EftposAPIPort}. {retMsg}", True)
        Else
            WriteLog($"Windows Firewall Exception for PC-EFTPOS Service port {CPLibrary.Common.EftposAPIPort} removed successfully.", False)
        End If

        If isPrinterActivated Then
            WriteLog($"Removing Firewall exception for Printer service (Port '{CPLibrary.Common.PrinterAPIPort}') if found", False)

            retMsg = ConfigureFirewall.RemoveExceptionForPrinting()

            If Not String.IsNullOrEmpty(retMsg) Then
                WriteLog($"Exception when attempting to remove Windows Firewall Exception for Printer Service port {CPLibrary.Common.PrinterAPIPort}. {retMsg}", True)
            Else
                WriteLog($"Windows Firewall Exception for Printer Service port {CPLibrary.Common.PrinterAPIPort} removed successfully.", False)
            End If
        End If

        WriteLog("REMOVING EXCEPTION TO WINDOWS FIREWALL - END", False)
    End Sub

    ''' <summary>
    ''' Posts the machine credentials to the ClientRegStatus3 endpoint and returns the decoded
    ''' CerDetails bytes. On any failure it logs and returns Nothing; the outer catches log only and
    ''' fall through to the final Return Nothing.
    ''' </summary>
    Private Function GetPEMDetails() As Byte()
        Dim errMsg As String = ""

        Try
            Dim machineIp As String = CPLibrary.Common.MachineIP()

            Dim appConfig = New AppConfig()
            ' Login code and server key come from encrypted config, and the AppConfig is disposed
            ' by hand after the object is built. This request also sets SupportsEftposMiddleware
            ' to True, which the GetMachineConfig request leaves unset.
            Dim connexCredentials = New ConnexMachineCredentials With {.LoginCode = appConfig.GetProperty("CP_LoginCode", CPLibrary.Common.EncryptConfigFields), .ClientKey = CPLibrary.Common.ClientKey, .MachineIP = machineIp, .RegistrationKey = appConfig.GetProperty("CP_Server_Key", CPLibrary.Common.EncryptConfigFields), .ApplicationVersion = ConneXAppInfo.AppVersion, .SupportsEftposMiddleware = True}
            appConfig.Dispose()

            Dim url As Uri = CPLibrary.Common.CreateURI()

            Dim httpClient As HttpResponseMessage

            Using client = New HttpClient
                client.BaseAddress = url
                ' The .Result calls block until the request finishes. Task failures therefore
                ' surface as AggregateException, which is handled by the first catch below.
                httpClient = client.PostAsync("ctimeapi/ConnexLicense/ClientRegStatus3", New StringContent(New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(connexCredentials), Encoding.UTF8, "application/json")).Result
            End Using

            If httpClient.IsSuccessStatusCode = False Then
                ' The reason phrase is compared without regard to case, so only a "Not Found"
                ' reason gets the "server not accessible" wording.
                If httpClient.ReasonPhrase.ToLower = "Not Found".ToLower Then
                    WriteLog("Server not accessible. Unable to set the environment. Please try after sometime.", True)
                Else
                    WriteLog($"Server Exception: {httpClient.ReasonPhrase}", True)
                    WriteLog("Unable to set the environment. Please try after sometime.", True)
                End If
                Return Nothing
            End If

            Dim serverResp As String = httpClient.Content.ReadAsStringAsync().Result

            Dim clientResp As ClientRegStatusInfo = Nothing

            Try
                ' A body that does not deserialize into ClientRegStatusInfo is logged and yields
                ' Nothing instead of throwing.
                clientResp = New System.Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of ClientRegStatusInfo)(serverResp)
            Catch e As Exception
                WriteLog("Exception when parsing Server Response : " & e.Message, True)
                WriteLog("Unable to set the environment. Please try after sometime.", True)
                Return Nothing
            End Try

            If clientResp IsNot Nothing Then
                If Not String.IsNullOrEmpty(clientResp.PemDetails) Then
                    Dim pemBase64 As String = clientResp.PemDetails
                End If

                If Not String.IsNullOrEmpty(clientResp.CerDetails) Then
                    Try
                        ' CerDetails is expected to be Base64. Text that is not valid Base64 makes
                        ' FromBase64String throw, which is logged and returns Nothing.
                        Dim cerBytes As Byte() = Convert.FromBase64String(clientResp.CerDetails)
                        Return cerBytes
                    Catch e As Exception
                        WriteLog("Exception while reading server details. " & e.Message, True)
                        Return Nothing
                    End Try
                End If

                ' Reached when the response is present but has no CerDetails.
                WriteLog("Exception as server response seems to be empty.", True)
                Return Nothing
            End If

        Catch ex As AggregateException
            ' ReadException flattens the aggregated inner exceptions into one message for the log.
            WriteLog(CPLibrary.Common.ReadException(ex, True), True)
        Catch ex1 As Exception
            WriteLog(ex1.Message, True)
        Finally

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the app details, then posts the machine credentials to GetMachineConfigV2 and returns
    ''' the raw response body as the certificate bytes. Errors never throw out of this function;
    ''' they come back as the pair's Key, and the Value is then Nothing.
    ''' </summary>
    Private Function GetMachineConfig() As KeyValuePair(Of String, Byte())

        Dim cerBytes As Byte() = Nothing
        Dim errMsg As String = ""

        Try
            ' This must run first. It fills ConneXAppInfo, whose AppVersion goes into the request
            ' and whose path, name and id are used later by activation and deactivation. Any
            ' exception it throws becomes the error Key.
            SetConneXLiteAppDetails()

            ' An empty version is sent as "". A null version is also normalised to "" before
            ' serialising.
            If String.IsNullOrEmpty(ConneXAppInfo.AppVersion) Then
                ConneXAppInfo.AppVersion = ""
            End If

            Dim machineIp As String = CPLibrary.Common.MachineIP()

            Dim appConfig = New AppConfig()
            Dim connexCredentials = New ConnexMachineCredentials With {
                .LoginCode = appConfig.GetProperty("CP_LoginCode", CPLibrary.Common.EncryptConfigFields),
                .ClientKey = CPLibrary.Common.ClientKey,
                .MachineIP = machineIp,
                .RegistrationKey = appConfig.GetProperty("CP_Server_Key", CPLibrary.Common.EncryptConfigFields),
                .ApplicationVersion = ConneXAppInfo.AppVersion
                }
            appConfig.Dispose()

            Dim url As Uri = CPLibrary.Common.CreateURI()

            Dim httpClient As HttpResponseMessage

            ' TLS 1.2, 1.1 and 1.0 are enabled on the process-wide ServicePointManager before the
            ' request. The setting stays in place for any later request in the same process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls

            Using client = New HttpClient
                client.BaseAddress = url
                httpClient = client.PostAsync("ctimeapi/ConnexLicense/GetMachineConfigV2", New StringContent(New System.Web.Script.Serialization.JavaScriptSerializer().Serialize(connexCredentials), Encoding.UTF8, "application/json")).Result
            End Using

            ' A non-success status leaves cerBytes as Nothing. Its reason phrase becomes the
            ' error, with "Not Found" mapped to a fixed message.
            If httpClient.IsSuccessStatusCode = False Then
                If httpClient.ReasonPhrase.ToLower = "Not Found".ToLower Then
                    errMsg = "Server not accessible."
                Else
                    errMsg = httpClient.ReasonPhrase
                End If
            Else
                ' The whole body is taken as bytes without further checks. ActivateMachine later
                ' loads these bytes as a password-protected certificate.
                cerBytes = httpClient.Content.ReadAsByteArrayAsync().Result
            End If
        Catch ex As AggregateException
            errMsg = CPLibrary.Common.ReadException(ex, True)
        Catch ex1 As Exception
            errMsg = ex1.Message
        Finally

        End Try

        ' Success is signalled by an empty Key. For example, a reason phrase of "Bad Request"
        ' gives Key "Bad Request" with a Nothing Value, and Main stops on it.
        Return New KeyValuePair(Of String, Byte())(errMsg, cerBytes)

    End Function

    ''' <summary>
    ''' Fills ConneXAppInfo from the first executable in the parent of this tool's folder and from
    ''' the GUID attribute of this tool's entry assembly.
    ''' </summary>
    Private Sub SetConneXLiteAppDetails()

        Dim appPath = ""
        Dim versionString As String = ""
        Dim appId As String = ""

        ' The search starts one level above this tool's own folder. For example, a tool in
        ' C:\App\Setup searches C:\App.
        Dim connexDirPathFromPosLite As String = Directory.GetParent(My.Application.Info.DirectoryPath).FullName

        WriteLog($"Looking for Connex file @ location {connexDirPathFromPosLite}", False)

        ' FirstOrDefault picks whichever .exe Directory.GetFiles lists first, and that order is
        ' not guaranteed. A folder with several executables may therefore pick any one of them.
        Dim connexAppExes = Directory.GetFiles(connexDirPathFromPosLite, "*.exe").ToList().FirstOrDefault

        If Not String.IsNullOrEmpty(connexAppExes) Then
            WriteLog($"Found the ConneX Application with path '{connexAppExes}'", False)
            ' Version.Parse throws when the file has no version or an unparsable one. That
            ' exception reaches GetMachineConfig and becomes its error message.
            versionString = Version.Parse(FileVersionInfo.GetVersionInfo(connexAppExes).FileVersion).ToString()
        End If

        ' The app id used in the netsh appid argument is the GUID attribute of this tool's own
        ' entry assembly, not of the executable found above.
        appId = System.Reflection.Assembly.GetEntryAssembly().GetCustomAttribute(Of GuidAttribute)().Value

        ConneXAppInfo.AppPath = connexAppExes
        ConneXAppInfo.AppVersion = versionString
        ConneXAppInfo.ApplicationId = appId

        ' AppName is set only when the executable exists. Otherwise it keeps its earlier value,
        ' which the autostart steps then use.
        If (Not String.IsNullOrEmpty(connexAppExes)) AndAlso File.Exists(connexAppExes) Then
            ' Strips the folder and then the last extension. For example, "C:\App\Front.Desk.exe"
            ' becomes "Front.Desk.exe" and then "Front.Desk".
            ConneXAppInfo.AppName = connexAppExes.Substring(connexAppExes.LastIndexOf("\") + 1)
            ConneXAppInfo.AppName = ConneXAppInfo.AppName.Substring(0, ConneXAppInfo.AppName.LastIndexOf("."))
        End If

        WriteLog("out of SetConneXLiteAppDetails", False)

    End Sub

    Private Sub WriteEmptyLine()
        WriteLog("", False)
    End Sub

    ''' <summary>
    ''' Writes one console line in dark red on white for errors and dark blue on white otherwise.
    ''' The colours are not reset afterwards, so later console output keeps them.
    ''' </summary>
    Private Sub WriteLog(Msg As String, IsError As Boolean)
        Console.BackgroundColor = ConsoleColor.White
        If IsError Then
            Console.ForegroundColor = ConsoleColor.DarkRed
        Else
            Console.ForegroundColor = ConsoleColor.DarkBlue
        End If
        Console.WriteLine(Msg)
    End Sub

End Module
