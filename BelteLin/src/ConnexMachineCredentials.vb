''' <summary>
''' What this machine sends to the licence server; its public properties are the request body.
''' </summary>
Public Class ConnexMachineCredentials
    Public Property LoginCode As String
    Public Property ClientKey As String
    Public Property MachineIP As String
    Public Property RegistrationKey As String
    Public Property ApplicationVersion As String
    Public Property SupportsEftposMiddleware As Boolean
End Class
