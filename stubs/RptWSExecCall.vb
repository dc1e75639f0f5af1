' Stand-in for the report server's execution web service (SQL Server Reporting Services), which is not
' rebuilt: it runs in process, and Render gives a plain document made from what it was given.
Imports System.Net
Imports System.Text

Namespace WELNONO.RptWSExecCall
    Public Class ReportExecutionService
        Public Property Url As String
        Public Property Timeout As Integer
        Public Property Credentials As ICredentials
        Public Property ExecutionHeaderValue As ExecutionHeader
        Private objInfo As ExecutionInfo
        Private Parameters() As ParameterValue = {}

        Public Function LoadReport(ByVal strReport As String, ByVal strHistoryID As String) As ExecutionInfo
            ExecutionHeaderValue.ExecutionID = Guid.NewGuid().ToString()
            objInfo = New ExecutionInfo With {.ReportPath = strReport}
            Return objInfo
        End Function

        Public Function SetExecutionParameters(ByVal objParameters() As ParameterValue, ByVal strLanguage As String) As ExecutionInfo
            Parameters = objParameters
            Return objInfo
        End Function

        ''' <summary>
        ''' The ByRef outputs strExtension, strEncoding, strMimeType, objWarnings and strStreamIDs
        ''' come back as they were passed, unlike the Reporting Services proxy, which fills them on
        ''' each render; Url, Timeout, Credentials and strDeviceInfo are not used here.
        ''' </summary>
        Public Function Render(ByVal strFormat As String, ByVal strDeviceInfo As String, ByRef strExtension As String, _
                ByRef strEncoding As String, ByRef strMimeType As String, ByRef objWarnings() As Warning, ByRef strStreamIDs() As String) As Byte()
            objInfo.ExecutionDateTime = Now
            Return RenderedDocument.Make(objInfo.ReportPath, strFormat, Parameters)
        End Function

        Public Function GetExecutionInfo() As ExecutionInfo
            Return objInfo
        End Function
    End Class

    Public Class ExecutionHeader
        Public Property ExecutionID As String
    End Class

    Public Class ExecutionInfo
        Public Property ReportPath As String
        Public Property ExecutionDateTime As Date
    End Class

    Public Class ParameterValue
        Public Property Name As String
        Public Property Value As String
    End Class

    Public Class Warning
    End Class

    Public Class DataSourceCredentials
    End Class

    ' The document both stand-ins render: the report path, the format and a line a parameter.
    Friend Module RenderedDocument
        Function Make(ByVal strReport As String, ByVal strFormat As String, ByVal objParameters As IEnumerable(Of ParameterValue)) As Byte()
            Return Encoding.UTF8.GetBytes("Report: " & strReport & vbLf & "Format: " & strFormat & vbLf & String.Join(vbLf, objParameters.Select(Function(p) p.Name & "=" & p.Value)) & vbLf)
        End Function
    End Module
End Namespace
