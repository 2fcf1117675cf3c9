Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports CPLibrary
Imports Microsoft.Win32
Imports Xunit

' These begin behind the licence check: each test sets MainWorker's service flags and application details
' itself and calls ActivateMachine and DeActivateMachine, with the netsh of stubs/ first on PATH.
Public Class MachineSetupTests
    ''' <summary>
    ''' Subject and issuer of the self-signed test certificate; the constructor clears store entries
    ''' by this subject, not by thumbprint, because every run makes a new key and so a new
    ''' thumbprint.
    ''' </summary>
    Private Const CertSubject As String = "CN=*.terminalapi.example"
    ''' <summary>
    ''' MainWorker is reached through reflection from the assembly that holds ConneXAppDetails,
    ''' because the fields and methods these tests drive are non-public and Shared.
    ''' </summary>
    Private ReadOnly mainWorker As Type = GetType(ConneXAppDetails).Assembly.GetType("BelteLin.MainWorker")
    ''' <summary>
    ''' ApplicationId must appear in braces in the sslcert binding, and AppName is the Run-key value
    ''' name that StartupEntry reads.
    ''' </summary>
    Private ReadOnly appDetails As New ConneXAppDetails With {
        .ApplicationId = "0f3c6a1e-7b2d-4e59-8a10-3c4d5e6f7a8b", .AppName = "ConneX", .AppPath = "/opt/connex/ConneX.exe"}
    ''' <summary>
    ''' Thumbprint of the generated certificate: looked up as is in the store, and lower-cased in
    ''' netsh's binding output.
    ''' </summary>
    Private ReadOnly thumbprint As String
    ''' <summary>
    ''' PKCS#12 bytes that Run passes to each MainWorker step as the machine's certificate.
    ''' </summary>
    Private ReadOnly certBytes As Byte()

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this setup runs before every test.
    ''' </summary>
    Public Sub New()
        ' Netsh is started by name in ConfigureFirewall and here, and the first match on PATH
        ' wins, so prepending the stubs folder sends every call there.
        Dim stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs"))
        Environment.SetEnvironmentVariable("PATH", stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))

        ' Each test starts with empty netsh tables and no test certificate in the store.
        Dim netshTables As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".netsh")
        ' Directory.Delete throws on a missing folder, hence the check; the recursive delete takes
        ' any tables left inside.
        If Directory.Exists(netshTables) Then Directory.Delete(netshTables, True)
        Using store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            store.RemoveRange(store.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, CertSubject, False))
        End Using

        ' The machine's certificate as PKCS#12 with the password that the CP_CertPassword setting holds; Mono
        ' reads it only with SHA1/3DES encryption, which is what Mono.Security's PKCS12 writes.
        SettingsConfig.SetProperty("CP_CertPassword", "till-cert-pass", Common.EncryptConfigFields)
        ' One 2048-bit key is both the subject public key and the signing key, which makes the
        ' certificate self-signed.
        Using key As New RSACryptoServiceProvider(2048)
            Dim builder As New Mono.Security.X509.X509CertificateBuilder(3) With {
                .SerialNumber = Guid.NewGuid().ToByteArray(),
                .IssuerName = CertSubject,
                .SubjectName = CertSubject,
                .NotBefore = DateTime.UtcNow.AddDays(-1),
                .NotAfter = DateTime.UtcNow.AddYears(1),
                .SubjectPublicKey = key,
                .Hash = "SHA256"
            }
            ' Sign returns the certificate's DER bytes, which are wrapped here so they can go into
            ' the PKCS#12 container.
            Dim certificate As New Mono.Security.X509.X509Certificate(builder.Sign(key))
            Dim pkcs12 As New Mono.Security.X509.PKCS12() With {.Password = "till-cert-pass"}
            pkcs12.AddCertificate(certificate)
            ' The private key goes in as a shrouded bag encrypted with the container's password,
            ' so whoever imports the bytes gets the key with the certificate.
            pkcs12.AddPkcs8ShroudedKeyBag(key)
            certBytes = pkcs12.GetBytes()
            thumbprint = New X509Certificate2(certificate.RawData).Thumbprint
        End Using

        ' ConneXAppInfo is a Shared field, so it outlives each test instance; setting it here
        ' gives every step the same application details.
        mainWorker.GetField("ConneXAppInfo", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, appDetails)
    End Sub

    <Fact>
    Public Sub ActivateSetsUpTheMachineAndDeactivateUndoesIt()
        Dim printed As String = Run("ActivateMachine", print:=True, eftpos:=True)

        ' Step failures are looked for in the printed text: "exception" followed by msg, when or
        ' while, in any case, fails the test.
        Assert.DoesNotMatch("(?i)exception (msg|when|while)", printed)
        Assert.True(CertificateInStore())
        AssertPortSetUp(Common.PrinterAPIPort, ConfigureFirewall.PrinterRuleName, True)
        AssertPortSetUp(Common.EftposAPIPort, ConfigureFirewall.EftposRuleName, True)
        ' EnableAutoStart wraps the path in double quotes, so the stored value is
        ' "/opt/connex/ConneX.exe" with the quotes.
        Assert.Equal($"""{appDetails.AppPath}""", StartupEntry())

        printed = Run("DeActivateMachine", print:=True, eftpos:=True)

        Assert.DoesNotMatch("(?i)exception (msg|when|while)", printed)
        Assert.False(CertificateInStore())
        AssertPortSetUp(Common.PrinterAPIPort, ConfigureFirewall.PrinterRuleName, False)
        AssertPortSetUp(Common.EftposAPIPort, ConfigureFirewall.EftposRuleName, False)
        Assert.Null(StartupEntry())
    End Sub

    <Fact>
    Public Sub OnlyTheLicensedPortIsBoundAndOpened()
        ' With only printing licensed, the EFTPOS port must end with no binding, no URL
        ' reservation and no firewall rule.
        Run("ActivateMachine", print:=True, eftpos:=False)

        AssertPortSetUp(Common.PrinterAPIPort, ConfigureFirewall.PrinterRuleName, True)
        AssertPortSetUp(Common.EftposAPIPort, ConfigureFirewall.EftposRuleName, False)

        ' The constructor resets netsh tables and the store but not the Run key, so deactivation
        ' here keeps the startup entry from reaching later tests.
        Run("DeActivateMachine", print:=True, eftpos:=False)
    End Sub

    <Fact>
    Public Sub EachStepCanRunAgain()
        Run("ActivateMachine", print:=True, eftpos:=False)
        ' CheckAndAddException skips the add when a rule of that name exists, so after two
        ' activations exactly one "Rule Name:" shows.
        Dim printed As String = Run("ActivateMachine", print:=True, eftpos:=False)

        Assert.DoesNotMatch("(?i)exception (msg|when|while)", printed)
        Assert.Single(Regex.Matches(Netsh($"advfirewall firewall show rule name=""{ConfigureFirewall.PrinterRuleName}"""), "Rule Name:"))

        Run("DeActivateMachine", print:=True, eftpos:=False)
        ' On the second deactivation RemoveException finds no rule and returns "", so no failure
        ' is printed.
        printed = Run("DeActivateMachine", print:=True, eftpos:=False)

        Assert.DoesNotMatch("(?i)exception (msg|when|while)", printed)
    End Sub

    ''' <summary>
    ''' Sets the licensed services, calls the MainWorker step with the certificate, and gives what it printed.
    ''' </summary>
    Private Function Run(stepName As String, print As Boolean, eftpos As Boolean) As String
        mainWorker.GetField("isPrinterActivated", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, print)
        mainWorker.GetField("isEftposActivated", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, eftpos)

        ' Console output goes to a buffer for the step; Finally puts the real writer back even
        ' when Invoke throws.
        Dim console As TextWriter = System.Console.Out
        Dim printed As New StringWriter()
        System.Console.SetOut(printed)
        Try
            ' The host is the loopback address and default port of the licence server in
            ' stubs/LicenceServer.
            mainWorker.GetMethod(stepName, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {"http://127.0.0.1:8765/", certBytes})
        Finally
            System.Console.SetOut(console)
        End Try
        Return printed.ToString()
    End Function

    Private Sub AssertPortSetUp(port As Integer, ruleName As String, setUp As Boolean)
        Dim binding As String = Netsh($"http show sslcert ipport=0.0.0.0:{port}")
        Dim urlAcl As String = Netsh($"http show urlacl url=https://*:{port}/")
        Dim rule As String = Netsh($"advfirewall firewall show rule name=""{ruleName}""")
        If setUp Then
            Assert.Contains(thumbprint.ToLower(), binding)
            ' Doubled braces in the interpolated string give literal braces, e.g.
            ' {0f3c6a1e-7b2d-4e59-8a10-3c4d5e6f7a8b}.
            Assert.Contains($"{{{appDetails.ApplicationId}}}", binding)
            Assert.Contains($"https://*:{port}/", urlAcl)
            Assert.Matches($"LocalPort:\s+{port}", rule)
        Else
            ' The torn-down state is checked by the absence of the labels netsh prints only for an
            ' existing binding or reservation.
            Assert.DoesNotContain("IP:port", binding)
            Assert.DoesNotContain("Reserved URL", urlAcl)
            Assert.Contains("No rules match", rule)
        End If
    End Sub

    Private Function Netsh(arguments As String) As String
        ' Unlike RunNetsh, the exit code is ignored: the assertions need the text even from
        ' queries that match nothing.
        Using p As Process = Process.Start(New ProcessStartInfo("netsh", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    Private Function CertificateInStore() As Boolean
        Using store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadOnly)
            ' validOnly False lets the untrusted self-signed certificate still be found.
            Return store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, False).Count > 0
        End Using
    End Function

    Private Function StartupEntry() As Object
        Using runKey As RegistryKey = Registry.LocalMachine.OpenSubKey(AutoStartHandler.RunKeyPath)
            ' OpenSubKey gives Nothing when the key is missing, and ?. then returns Nothing, as
            ' GetValue does for a missing value.
            Return runKey?.GetValue(appDetails.AppName)
        End Using
    End Function
End Class
