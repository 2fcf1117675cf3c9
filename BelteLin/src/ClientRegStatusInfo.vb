''' <summary>
''' The licence server's answer with the machine's certificate details, each Base64.
''' </summary>
Public Class ClientRegStatusInfo
    Public Property PemDetails As String
    Public Property CerDetails As String
End Class
