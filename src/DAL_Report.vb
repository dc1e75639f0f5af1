Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper

Namespace Global.WELNONO.DAL_Reports
    ''' <summary>
    ''' The report data layer: each function runs one stored procedure. A String() result is
    ''' {"-1", xml} when rows came back and {"0", xml} when none.
    ''' </summary>
    Public Class DAL_Report
        Private objDB As New DAComCon
        Private objTDll As New StrManip

        Private Function FnRtnStatus(ByVal Ds As DataSet) As String()
            Return New String() {If(Ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(Ds)}
        End Function

        ' Runs the procedure on a connection of its own, opened from the configured connection string.
        Private Function FnRtnOwnConn(ByVal strSPName As String, ByVal ParamArray Values() As Object) As String()
            Dim strKey As String = Guid.NewGuid().ToString()
            Try
                objDB.FuncCreateConnection(strKey, New CBS_Config().GetCnStr)
                Return FnRtnStatus(objDB.FuncSPRtnDS(strKey, strSPName, Values))
            Finally
                objDB.FuncCloseConnection(strKey)
            End Try
        End Function

        Public Function FnGetPrdID(ByVal UniqueId As String, ByVal MnuID As String) As String()
            Return FnRtnStatus(objDB.FuncSPRtnDS(UniqueId, "dbo.SAM_SGetMnuPrdID", MnuID))
        End Function

        Public Function FnGetSelectGridValues(ByVal BrId As String, ByVal PrdID As String, ByVal AcctID As String, ByVal BankID As String) As String()
            Return FnRtnOwnConn("dbo.SAM_SGetNonPrintedChq", BrId, PrdID, AcctID, BankID)
        End Function

        Public Function FnUpdateNonPrintedValues(ByVal PK_ID As Integer) As String()
            Return FnRtnOwnConn("dbo.SAM_SUpdChqPrinted", PK_ID)
        End Function

        ' The stored format of the report (PDF, WORD or another); Nothing for an unknown report.
        Public Function FnGetRptFrmt(ByVal UniqueId As String, ByVal ReportCode As String) As String
            Dim Ds As DataSet = objDB.FuncSPRtnDS(UniqueId, "dbo.SAM_SGetRptFrmt", ReportCode)
            If Ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return Ds.Tables(0).Rows(0)("RptFormat")
        End Function

        Public Function Fn_Rpt_sGetIsDSRequired(ByVal UniqueId As String, ByVal ReportCode As String, ByVal strOption As String) As String()
            Return FnRtnStatus(objDB.FuncSPRtnDS(UniqueId, "dbo.SAM_SGetRptIsDSReq", ReportCode, strOption))
        End Function

        Public Function FnGetdataForRpt(ByVal UniqueId As String, ByVal ReportCode As String, ByVal strOption As String) As String()
            Return FnRtnStatus(objDB.FuncSPRtnDS(UniqueId, "dbo.SAM_SGetRptData", ReportCode, strOption))
        End Function

        Public Function FnGetdataForRptCode(ByVal UniqueId As String, ByVal ReportCode As String) As String()
            Return FnRtnStatus(objDB.FuncSPRtnDS(UniqueId, "dbo.SAM_SGetRptDataByCode", ReportCode))
        End Function

        ' Saves an id under a mode and a type (OM_Report.FnDBSet); gives the new row's PK_ID.
        Public Function FnSaveDBSet(ByVal UniqueId As String, ByVal strId As String, ByVal strMode As String, ByVal strType As String) As String()
            Return FnRtnStatus(objDB.FuncSPRtnDS(UniqueId, "dbo.SAM_SInsRptDBSet", strId, strMode, strType))
        End Function
    End Class
End Namespace
