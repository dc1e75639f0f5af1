' The application class; Report passes its MachineName to ClsSecurity.Logon.
Public Class Global_asax
    Public Shared MachineName As String = Environment.MachineName
End Class
