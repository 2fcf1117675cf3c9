Imports System.Net

''' <summary>
''' Stand-in for the licence server, for runs and tests on this machine: it listens on a loopback port
''' and refuses every request with 403 Forbidden, so it never hands out a machine's certificate.
''' Usage: LicenceServer.exe [port] (8765 when none is given); CP_HostName then holds http://127.0.0.1:port/
''' </summary>
Module LicenceServer
    Sub Main(args As String())
        Dim prefix As String = $"http://127.0.0.1:{If(args.Length > 0, args(0), "8765")}/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine($"Licence server stand-in refusing every request at {prefix}")

        While True
            Dim context As HttpListenerContext = listener.GetContext()
            context.Response.StatusCode = HttpStatusCode.Forbidden
            context.Response.Close()
        End While
    End Sub
End Module
