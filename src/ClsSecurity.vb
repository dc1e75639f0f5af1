Imports System.Configuration
Imports System.Security.Principal

Namespace Global.WELNONO.SAM
    ''' <summary>
    ''' Writes the report file as another account when appSettings ImpersonationUser names one
    ''' that the process is not already running as.
    ''' </summary>
    Public Class ClsSecurity
        Private objContext As WindowsImpersonationContext

        Private ReadOnly Property ImpersonationUser As String
            Get
                Return ConfigurationManager.AppSettings("ImpersonationUser")
            End Get
        End Property

        Public Function IsImpersonation(ByVal strIdentityName As String) As Boolean
            Return Not String.IsNullOrEmpty(ImpersonationUser) AndAlso ImpersonationUser <> strIdentityName
        End Function

        Public Sub Logon(ByVal strMachineName As String)
            objContext = New WindowsIdentity(ImpersonationUser & "@" & strMachineName).Impersonate()
        End Sub

        Public Sub Logoff()
            objContext.Undo()
        End Sub
    End Class
End Namespace
