Imports Microsoft.Win32

''' <summary>
''' Puts an application into the Windows start-up (Run) key of the registry, or takes it out.
''' Each call returns "" on success, else the message.
''' </summary>
Public Class AutoStartHandler
    Public Const RunKeyPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
    Private ReadOnly _appName As String
    Private ReadOnly _appPath As String

    Public Sub New(appName As String, appPath As String)
        _appName = appName
        _appPath = appPath
    End Sub

    Public Function EnableAutoStart() As String
        Try
            Using runKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RunKeyPath)
                runKey.SetValue(_appName, """" & _appPath & """")
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function DisableAutoStart() As String
        Try
            Using runKey As RegistryKey = Registry.LocalMachine.CreateSubKey(RunKeyPath)
                runKey.DeleteValue(_appName, False)
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class
