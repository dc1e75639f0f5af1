' Renders stored reports through a report server's SOAP web services and writes the rendered bytes
' to a file, returning a path the caller can use to reach it. ViewReport and FnCusEnqRpt both load
' network credentials from application settings and decrypt the password. Both then look up the
' report definition by code through DAL_Report, over a connection opened and closed around that
' lookup. They build the parameter list from "name=value" strings, render the report, and save the
' bytes, impersonating when required. ViewReport runs a load, set-parameters and render sequence
' on the execution service, while FnCusEnqRpt passes everything to a single Render call on the
' other service proxy.
Imports WELNONO.DAL_Reports
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports System.Configuration
Imports WELNONO.SAM
Imports System.IO
Imports System.Web.Services.Protocols

Public Class Report

    Private objReports As New DAL_Report
    Private objTheDll As New StrManip
    Private objTxn As New DAComCon
    Private objBConfg As New CBS_Config
    Private objCS As ConfigurationSettings
    Private ObjIMP As New ClsSecurity
    Private rsExec As WELNONO.RptWSExecCall.ReportExecutionService
    Private objDecrypt As New DAComCon

#Region "Declarations"
    Private strNCDomainName As String = ""
    Private strNCUserName As String = ""
    Private strNCPassword As String = ""
    Private strCDBName As String = ""
    Private strCUserName As String = ""
    Private strCPassword As String = ""
    Private strConn As String
    ''' <summary>
    ''' "Y" marks the span in which a report lookup runs on an open connection; both report methods
    ''' set it before the lookup and set it back to "N" after closing.
    ''' </summary>
    Private StrTxnFlg As String = "N"
#End Region
    Private strcon As String

#Region "Get and Set Property"

    Public WriteOnly Property NCDomain()
        Set(ByVal Value)
            strNCDomainName = Value
        End Set
    End Property

    Public WriteOnly Property NCUserName()
        Set(ByVal Value)
            strNCUserName = Value
        End Set
    End Property

    Public WriteOnly Property NCPassword()
        Set(ByVal Value)
            strNCPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' ViewReport and FnCusEnqRpt assign these properties from the CrDBName, CrUserName and
    ''' CrPassword settings on every call, which overwrites any values set from outside.
    ''' </summary>
    Public WriteOnly Property CrDBName()
        Set(ByVal Value)
            strCDBName = Value
        End Set
    End Property

    Public WriteOnly Property CrUserName()
        Set(ByVal Value)
            strCUserName = Value
        End Set
    End Property

    Public WriteOnly Property CrPassword()
        Set(ByVal Value)
            strCPassword = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Renders report strReportCode for UserID and returns the location built from the
    ''' ReportOutputPath1 setting plus the file name; the same bytes are written into the
    ''' ReportFilePath1 folder. The strRptFormat argument is replaced by the format stored for the
    ''' report, and strOption is passed to both report lookups. Failures in the lookup, rendering or
    ''' file write propagate to the caller.
    ''' </summary>
    Public Function ViewReport(ByVal StrUnqId As String, ByVal strReportCode As String, _
                               ByVal UserID As String, Optional ByVal strParameters() As String = Nothing, Optional ByVal strOption As String = Nothing, _
                               Optional ByVal strRptFormat As String = Nothing) As String


        Dim strExtension As String
        ' This local proxy hides the rsExec field, so each call works on a fresh service instance.
        Dim rsExec As New WELNONO.RptWSExecCall.ReportExecutionService
        CrDBName = ConfigurationSettings.AppSettings.Get("CrDBName")
        CrUserName = ConfigurationSettings.AppSettings.Get("CrUserName")
        CrPassword = ConfigurationSettings.AppSettings.Get("CrPassword")
        strNCUserName = ConfigurationSettings.AppSettings.Get("NCUserName")
        strNCPassword = ConfigurationSettings.AppSettings.Get("NCPassword")
        strNCDomainName = ConfigurationSettings.AppSettings.Get("NCDomain")
        Dim strConn As String
        ' This local strConn comes from FuncGetConnString and is the value later sent as
        ' p_ConString. Me.strConn, from CBS_Config, is used only to open the lookup connection.
        strConn = objTxn.FuncGetConnString()
        Dim strAuthType As String = ConfigurationSettings.AppSettings.Get("AuthType")
        'Added decrypt functionality on 2012-08-15.
        strNCPassword = objDecrypt.TripleDESDecode(strNCPassword, "YOUR_DECRYPTION_KEY")

        Dim credential As System.Net.NetworkCredential
        ' AuthType "NC" uses the user, password and domain. "LC" uses the same user and password
        ' without a domain. Any other value, including a missing setting, falls back to the
        ' process's default credentials.
        If strAuthType = "NC" Then
            credential = New System.Net.NetworkCredential(strNCUserName, strNCPassword, strNCDomainName)
            rsExec.Credentials = credential
        ElseIf strAuthType = "LC" Then
            credential = New System.Net.NetworkCredential(strNCUserName, strNCPassword)
            rsExec.Credentials = credential
        Else
            rsExec.Credentials = System.Net.CredentialCache.DefaultCredentials
        End If
        rsExec.Url = ConfigurationSettings.AppSettings.Get("OM_Reports.RptWSExecCall.ReportingService")

        Dim result() As Byte
        Dim reportPath As String
        Dim format As String
        Dim historyID As String
        Dim encoding As String
        Dim mimeType As String
        Dim warnings() As WELNONO.RptWSExecCall.Warning
        Dim streamIDs() As String
        Dim ReportPath1 As String
        Dim strReportName As String
        Dim filepath As String
        Dim intParams As Integer
        Dim i As Integer
        Dim rstCommon As DataSet
        Dim dsIsDSReq As New DataSet
        Dim executionInfo As WELNONO.RptWSExecCall.ExecutionInfo
        Dim executionHeader As WELNONO.RptWSExecCall.ExecutionHeader
        Dim devInfo As String
        Dim historyInfo As String
        Dim paramValue() As WELNONO.RptWSExecCall.ParameterValue
        Dim strRptServerPath As String
        Dim ReportParameters() As WELNONO.RptWSExecCall.ParameterValue
        Dim executionID As String
        result = Nothing
        Me.strConn = objBConfg.GetCnStr
        objTxn.FuncCreateConnection(StrUnqId, Me.strConn)
        ' A format of "PDF" keeps a "PDF" extension, "WORD" gives "doc", and every other format
        ' gives "xls". The format string itself is passed to Render unchanged.
        strRptFormat = objReports.FnGetRptFrmt(StrUnqId, strReportCode)
        If strRptFormat = "PDF" Then
            strExtension = "PDF"
        ElseIf strRptFormat = "WORD" Then
            strExtension = "doc"
        Else
            strExtension = "xls"
        End If
        format = strRptFormat
        historyID = Nothing
        devInfo = "<DeviceInfo><Toolbar>False</Toolbar></DeviceInfo>"
        ReportPath1 = ConfigurationSettings.AppSettings("ReportOutputPath1")
        ' ReportPath1 becomes the returned location and filepath the file that is written. Both
        ' get the same file name appended directly, so each setting needs its own trailing
        ' separator.
        filepath = ConfigurationSettings.AppSettings.Get("ReportFilePath1")

        If IsNothing(strParameters) = True Then
            intParams = -1
        Else
            intParams = strParameters.Length - 1
        End If
        Dim Result1() As String = New String(2) {}
        rstCommon = New DataSet
        Dim ResultIsDS() As String
        Dim ISDSExists As String = "N"
        ' Only a status of "-1" is read as a reply, and its XML holds an isDSreq value in the
        ' first row. Any other status, or a DBNull value, leaves ISDSExists at "N".
        ResultIsDS = objReports.Fn_Rpt_sGetIsDSRequired(StrUnqId, strReportCode, strOption)

        If ResultIsDS(0) = "-1" Then
            dsIsDSReq = objTheDll.FnXMLToDS(ResultIsDS(1))
            If Not IsDBNull(dsIsDSReq.Tables(0).Rows(0).Item("isDSreq")) Then
                ISDSExists = dsIsDSReq.Tables(0).Rows(0).Item("isDSreq")
            End If
        End If
        ' The array holds one entry per caller parameter. When isDSreq is "Y", it grows by one for
        ' the connection string.
        ReDim ReportParameters(intParams)
        ' For example, 3 parameters with "Y" give upper bound 3, which is four slots; no
        ' parameters with "Y" give one slot; no parameters without "Y" give ReDim to -1, an empty
        ' array; parameters without "Y" keep the same size.
        If ISDSExists = "Y" Then
            If IsNothing(strParameters) = True Then
                intParams = -1
                ReDim ReportParameters(0)
            Else
                intParams = strParameters.Length - 1
                ReDim Preserve ReportParameters(UBound(ReportParameters) + 1)
            End If
        Else
            If IsNothing(strParameters) = True Then
                intParams = -1
            Else
                intParams = strParameters.Length - 1
                ReDim Preserve ReportParameters(UBound(ReportParameters))
            End If
        End If
        ' The connection opened above serves only this lookup and the two before it. It is closed
        ' immediately afterwards, and again in the Finally below.
        StrTxnFlg = "Y"
        Result1 = objReports.FnGetdataForRpt(StrUnqId, strReportCode, strOption)
        objTxn.FuncCloseConnection(StrUnqId)
        StrTxnFlg = "N"
        rstCommon = objTheDll.FnXMLToDS(Result1(1))

        ' Both failures are raised as vbObjectError + 520 with source "ReportClass", which tells
        ' an empty parse apart from a report code that matched no rows.
        If IsNothing(rstCommon) = True Then
            Err.Raise(vbObjectError + 520, "ReportClass", "No records.")
            Exit Function
        ElseIf rstCommon.Tables(0).Rows.Count < 1 Then
            Err.Raise(vbObjectError + 520, "ReportClass", "ReportCode is not valid.")
            Exit Function
        Else
            ' The file name is the report title with the user id appended; for example, "Sales"
            ' and "u7" in PDF give "Salesu7.PDF". FnRptFileName rejects any name that contains a
            ' folder part.
            strReportName = CStr(rstCommon.Tables(0).Rows(0).Item("ReportTitle"))
            strReportName = strReportName & UserID
            If strReportName.Length > 0 Then
                Dim strFileName As String = FnRptFileName(strReportName.Trim + "." & strExtension)
                filepath = filepath + strFileName
                ReportPath1 = ReportPath1 + strFileName
            Else
                ' The fallback name supplies its own backslash, unlike the title-based name.
                filepath = filepath + "\Report." & strExtension
                ReportPath1 = ReportPath1 + "\Report." & strExtension
            End If
            ' A DBNull ReportFile leaves reportPath as Nothing, so the path becomes "/" plus
            ' RptServerPath alone. Otherwise the two are joined with no separator: "Reports/" and
            ' "Sales" give "/Reports/Sales".
            If Not IsDBNull(rstCommon.Tables(0).Rows(0).Item("ReportFile")) Then
                reportPath = CStr(rstCommon.Tables(0).Rows(0).Item("ReportFile"))
            End If
            'Appending path to report in Application root directory.
            strRptServerPath = ConfigurationSettings.AppSettings.Get("RptServerPath")
            reportPath = "/" & strRptServerPath & reportPath
        End If

        ' Each entry must be "name=value" with a one-character prefix on the name, which is
        ' stripped, so "@Branch=01" yields name "Branch" and value "01". Text after a second "="
        ' is dropped, and an entry without "=" throws on the value index.
        For i = 0 To intParams
            ReportParameters(i) = New WELNONO.RptWSExecCall.ParameterValue
            ReportParameters(i).Name = strParameters(i).Split("=")(0)
            ReportParameters(i).Name = Right(ReportParameters(i).Name, ReportParameters(i).Name.Length - 1)
            ReportParameters(i).Value = strParameters(i).Split("=")(1)
        Next

        ' After the loop, i equals intParams + 1, which is the extra slot reserved above: index 3
        ' for three caller parameters, or 0 when there are none.
        If ISDSExists = "Y" Then
            ReportParameters(i) = New WELNONO.RptWSExecCall.ParameterValue
            ReportParameters(i).Name = "p_ConString"
            ReportParameters(i).Value = strConn
        End If
        Dim credentials() As WELNONO.RptWSExecCall.DataSourceCredentials = Nothing
        Dim showHideToggle As String = Nothing

        encoding = ""
        mimeType = ""
        warnings = Nothing
        streamIDs = Nothing
        paramValue = Nothing
        executionInfo = New WELNONO.RptWSExecCall.ExecutionInfo
        executionHeader = New WELNONO.RptWSExecCall.ExecutionHeader
        historyInfo = ""

        ' The header is attached before LoadReport so that the execution created there is carried
        ' into SetExecutionParameters and Render.
        rsExec.ExecutionHeaderValue = executionHeader

        executionInfo = rsExec.LoadReport(reportPath, historyID)

        ' Parameter values are passed as strings and parsed under the "en-us" culture, so dates
        ' and numbers must be given in that form.
        rsExec.SetExecutionParameters(ReportParameters, "en-us")
        '''Set the timeout for report execution.
        rsExec.Timeout = 300000
        '''Retrieve the sessionID value    

        'Added on 2012-08-15.
        executionID = rsExec.ExecutionHeaderValue.ExecutionID
        ' The 300000 ms timeout above is five minutes and is set after loading, so it governs
        ' Render. The execution ID is echoed to the console for tracing.
        Console.WriteLine("SessionID: {0}", rsExec.ExecutionHeaderValue.ExecutionID)

        '''Render the report.
        '''Report is rendered as a Byte array to the WebApp.

        Try
            ' A SoapException is written to the console and thrown on to the caller.
            result = rsExec.Render(format, devInfo, historyInfo, encoding, mimeType, warnings, streamIDs)

            ' Execution info is read after Render only to log when the execution ran.
            executionInfo = rsExec.GetExecutionInfo()
            Console.WriteLine("Execution date and time: {0}", executionInfo.ExecutionDateTime)

        Catch e As SoapException

            ' Detail carries the server's fault XML, which is logged before the same exception is
            ' rethrown.
            Console.WriteLine(e.Detail.OuterXml)
            Throw
        End Try
        Try
            ''''Create a FileInfo object for the report file and read the file from the disk incase we want to serve it.
            If ObjIMP.IsImpersonation(System.Security.Principal.WindowsIdentity.GetCurrent().Name) = True Then
                ObjIMP.Logon(Global_asax.MachineName)
            End If
            ' File.Create overwrites an existing file of the same name, so repeat runs of one
            ' report by the same user replace the earlier output.
            Using fs As FileStream = File.Create(filepath, result.Length)
                fs.Write(result, 0, result.Length)
            End Using
            ' The caller receives the output location, not the disk path that was written.
            Return ReportPath1
        Catch eStream As System.Exception
            ' The user might not have permission to access this folder.
            Throw
        Finally
            If ObjIMP.IsImpersonation(System.Security.Principal.WindowsIdentity.GetCurrent().Name) = True Then
                ObjIMP.Logoff()
            End If
            ' The lookup connection is closed again here on every exit from the write block.
            rsExec = Nothing
            result = Nothing
            executionInfo = Nothing
            executionHeader = Nothing

            objTxn.FuncCloseConnection(StrUnqId)
        End Try

        Exit Function
    End Function


    ''' <summary>
    ''' Renders the report whose definition FnGetdataForRptCode returns for strReportCode and saves
    ''' it as RptTitle.PDF under strOutputFilePath. Parameter names are kept whole, unlike in
    ''' ViewReport, and the first parameter's value is read as the report name, so at least one
    ''' parameter is required. A "0" lookup status or a failed file write returns Nothing, while
    ''' parse and render errors propagate.
    ''' </summary>
    Public Function FnCusEnqRpt(ByVal RptCode As Integer, ByVal StrUnqId As String, ByVal RoutineRptCode As String, ByVal strReportCode As String, ByVal strOutputFilePath As String, ByVal RptTitle As String, Optional ByVal strParameters() As String = Nothing) As String
        CrDBName = ConfigurationSettings.AppSettings.Get("CrDBName")
        CrUserName = ConfigurationSettings.AppSettings.Get("CrUserName")
        CrPassword = ConfigurationSettings.AppSettings.Get("CrPassword")
        strNCUserName = ConfigurationSettings.AppSettings.Get("NCUserName")
        strNCPassword = ConfigurationSettings.AppSettings.Get("NCPassword")
        'Added decrypt functionality on 2012-08-15.
        strNCPassword = objDecrypt.TripleDESDecode(strNCPassword, "YOUR_DECRYPTION_KEY")
        strNCDomainName = ConfigurationSettings.AppSettings.Get("NCDomain")
        Dim objTaskStatus As New clsTaskStatusUpdation
        Dim i As Integer
        Dim intParams As Integer
        If IsNothing(strParameters) = True Then
            intParams = -1
        Else
            intParams = strParameters.Length - 1
        End If
        Dim ReportName As String
        Dim ReportPath1 As String
        Dim ReportParameters(intParams) As WELNONO.RptWSCall.ParameterValue
        For i = 0 To intParams
            ReportParameters(i) = New WELNONO.RptWSCall.ParameterValue
            ReportParameters(i).Name = strParameters(i).Split("=")(0)
            ReportParameters(i).Value = strParameters(i).Split("=")(1)
        Next
        ReportName = ReportParameters(0).Value
        Dim format As String = "HTML"
        Dim deviceInfo As String = "<DeviceInfo><Toolbar>False</Toolbar></DeviceInfo>"
        Dim historyID As String = Nothing
        Dim showHideToggle As String = Nothing
        Dim encoding As String
        Dim mimeType As String
        Dim parametersUsed() As WELNONO.RptWSCall.ParameterValue = Nothing
        Dim warnings() As WELNONO.RptWSCall.Warning = Nothing
        Dim streamIDs() As String = Nothing
        Dim result() As Byte = Nothing
        Dim rs As New WELNONO.RptWSCall.ReportingService
        Dim sessionHeader As New WELNONO.RptWSCall.SessionHeader
        Dim credentials() As WELNONO.RptWSCall.DataSourceCredentials = Nothing
        Dim result1(2) As String
        Dim rstCommon As New DataSet
        Const RTN_OK = "0"
        Dim fullpath As String
        Dim strRptServerPath As String

        rs.SessionHeaderValue = sessionHeader
        ' AuthType is not consulted here; the domain credential is always used.
        rs.Credentials = New System.Net.NetworkCredential(strNCUserName, strNCPassword, strNCDomainName)

        strConn = objBConfg.GetCnStr
        objTxn.FuncCreateConnection(StrUnqId, strConn)

        StrTxnFlg = "Y"
        ' A first element of "0" ends the call with Nothing before any rendering; any other status
        ' goes on to parse the second element.
        result1 = objReports.FnGetdataForRptCode(StrUnqId, strReportCode)
        objTxn.FuncCloseConnection(StrUnqId)
        StrTxnFlg = "N"
        If result1(0) = RTN_OK Then
            Exit Function
        End If

        Try
            rstCommon = objTheDll.FnXMLToDS(result1(1))
        Catch
            Throw
        End Try


        If IsNothing(rstCommon) = True Then
            Err.Raise(vbObjectError + 520, "ReportClass", "No records.")
            Exit Function
        ElseIf rstCommon.Tables(0).Rows.Count < 1 Then
            Err.Raise(vbObjectError + 520, "ReportClass", "ReportCode is not valid.")
            Exit Function
        Else

            ' An empty RptTitle falls back to "\Report.PDF". Otherwise the trimmed title is
            ' validated and appended directly to strOutputFilePath, which therefore needs a
            ' trailing separator.
            If RptTitle.Length > 0 Then
                Dim strFileName As String = FnRptFileName(RptTitle.Trim + "." & "PDF")
                strOutputFilePath = strOutputFilePath + strFileName
                ReportPath1 = ReportPath1 + strFileName
            Else
                strOutputFilePath = strOutputFilePath + "\Report." & "PDF"
                ReportPath1 = ReportPath1 + "\Report." & "PDF"
            End If
            If Not IsDBNull(rstCommon.Tables(0).Rows(0).Item("ReportFile")) Then
                fullpath = CStr(rstCommon.Tables(0).Rows(0).Item("ReportFile"))
            End If
            'Appending path to report in Application root directory.
            strRptServerPath = ConfigurationSettings.AppSettings.Get("RptServerPath")
            ' As in ViewReport, a DBNull ReportFile leaves only "/" plus RptServerPath.
            fullpath = "/" & strRptServerPath & fullpath

            Try
                ' Render takes the path, format and parameters in one call, and the session id
                ' from the response header is copied into the header object attached to rs.
                result = rs.Render(fullpath, format, historyID, deviceInfo, ReportParameters, credentials, showHideToggle, mimeType, encoding, parametersUsed, warnings, streamIDs)
                sessionHeader.SessionId = rs.SessionHeaderValue.SessionId
            Catch ex As SoapException
                ' The connection is closed here only while StrTxnFlg is "Y", and the exception is
                ' then rethrown unchanged.
                If StrTxnFlg = "Y" Then
                    objTxn.FuncCloseConnection(StrUnqId)
                End If
                Throw
            End Try
        End If
        Dim oFileStream As System.IO.FileStream
        Try
            If ObjIMP.IsImpersonation(System.Security.Principal.WindowsIdentity.GetCurrent().Name) = True Then
                ObjIMP.Logon(Global_asax.MachineName)
            End If

            oFileStream = System.IO.File.Create(strOutputFilePath, result.Length)
            oFileStream.Write(result, 0, result.Length)
            ' The caller gets a fixed relative path built from the title, not the folder written
            ' to. "Stock" gives "\welnono\RegularReports\Stock.PDF".
            strOutputFilePath = "\welnono\RegularReports\" + RptTitle.Trim + "." & "PDF"
            Return strOutputFilePath
        Catch Ex As Exception
            ' Write errors, such as a missing folder permission, are only logged to the
            ' "TTErrorLog" source, after which the function returns Nothing.
            EventLog.WriteEntry("TTErrorLog", Ex.Message)
        Finally
            ' The stream is closed here rather than by a Using block, so it is released whether or
            ' not the write failed.
            If Not oFileStream Is Nothing Then oFileStream.Close()
            If ObjIMP.IsImpersonation(System.Security.Principal.WindowsIdentity.GetCurrent().Name) = True Then
                ObjIMP.Logoff()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Accepts only a bare file name and returns a valid name unchanged. Nothing, an empty string,
    ''' or any name that Path.GetFileName would shorten, such as "..\x.PDF" or "a\b.PDF", raises
    ''' ArgumentException.
    ''' </summary>
    Private Function FnRptFileName(ByVal strName As String) As String
        If String.IsNullOrEmpty(strName) OrElse strName <> Path.GetFileName(strName) Then
            Throw New ArgumentException("Invalid report file name.")
        End If
        Return strName
    End Function
End Class
