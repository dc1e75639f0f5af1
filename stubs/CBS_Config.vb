' Stand-in for the front-end framework's configuration class (WELNONOFRW), which is not here.
Imports System.Configuration

Namespace WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config
        ' The configured connection string (App.config, connectionStrings "WELNONO").
        Public Function GetCnStr() As String
            Return ConfigurationManager.ConnectionStrings("WELNONO").ConnectionString
        End Function
    End Class
End Namespace
