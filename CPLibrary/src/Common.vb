Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Values and helpers shared by the settings library and the programs that use it.
''' </summary>
Public Class Common
    ''' <summary>
    ''' The settings that the programs read are stored encrypted.
    ''' </summary>
    Public Const EncryptConfigFields As Boolean = True
    Public Const PrinterAPIPort As Integer = 8441
    Public Const EftposAPIPort As Integer = 8442
    ''' <summary>
    ''' Identifies this client to the licence server.
    ''' </summary>
    Public Const ClientKey As String = "CLIENT_KEY_PLACEHOLDER"

    ''' <summary>
    ''' Encrypts plain text and decrypts encrypted text: applying it twice gives the text back.
    ''' </summary>
    Public Shared Function SimpleCrypt(text As String) As String
        Dim chars As Char() = text.ToCharArray()
        For i As Integer = 0 To chars.Length - 1
            chars(i) = ChrW(AscW(chars(i)) Xor &H80)
        Next
        Return New String(chars)
    End Function

    ''' <summary>
    ''' This machine's first IPv4 address, or "" when it has none.
    ''' </summary>
    Public Shared Function MachineIP() As String
        Dim address = Dns.GetHostAddresses(Dns.GetHostName()).FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
        Return If(address Is Nothing, "", address.ToString())
    End Function

    ''' <summary>
    ''' The licence server's base address, from the CP_HostName setting.
    ''' </summary>
    Public Shared Function CreateURI() As Uri
        Return New Uri(SettingsConfig.GetProperty("CP_HostName", EncryptConfigFields))
    End Function

    ''' <summary>
    ''' The exception's message, followed with includeInner by the messages of its inner exceptions.
    ''' </summary>
    Public Shared Function ReadException(ex As Exception, includeInner As Boolean) As String
        Dim message As String = ex.Message
        Dim inner As Exception = ex.InnerException
        While includeInner AndAlso inner IsNot Nothing
            message &= " " & inner.Message
            inner = inner.InnerException
        End While
        Return message
    End Function
End Class
