''' <summary>
''' The ConneX application that this program sets up: its id, name, path and version.
''' </summary>
Public Class ConneXAppDetails
    Public Property ApplicationId As String
    Public Property AppName As String
    Public Property AppPath As String
    Public Property AppVersion As String
End Class
