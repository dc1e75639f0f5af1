' Stand-in for the report server's older web service (SQL Server Reporting Services), which is not
' rebuilt: it runs in process, and Render gives a plain document made from what it was given.
Imports System.Net

Namespace WELNONO.RptWSCall
    Public Class ReportingService
        Public Property Credentials As ICredentials
        Public Property SessionHeaderValue As SessionHeader

        Public Function Render(ByVal strReport As String, ByVal strFormat As String, ByVal strHistoryID As String, ByVal strDeviceInfo As String, _
                ByVal objParameters() As ParameterValue, ByVal objCredentials() As DataSourceCredentials, ByVal strShowHideToggle As String, _
                ByRef strEncoding As String, ByRef strMimeType As String, ByRef objParametersUsed() As ParameterValue, _
                ByRef objWarnings() As Warning, ByRef strStreamIDs() As String) As Byte()
            SessionHeaderValue.SessionId = Guid.NewGuid().ToString()
            Return RptWSExecCall.RenderedDocument.Make(strReport, strFormat, objParameters)
        End Function
    End Class

    Public Class SessionHeader
        Public Property SessionId As String
    End Class

    Public Class ParameterValue
        Inherits RptWSExecCall.ParameterValue
    End Class

    Public Class Warning
    End Class

    Public Class DataSourceCredentials
    End Class
End Namespace
