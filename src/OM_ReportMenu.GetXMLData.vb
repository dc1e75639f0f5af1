Partial Public Class OM_ReportMenu
    ''' <summary>
    ''' The rows of the report menu as XML, for TreeValue_TreeData. FnGetXMLString runs the menu's
    ''' procedure, dbo.SAM_SSelectReportMenu, which TBLCONTROL's StoredProcName names.
    ''' </summary>
    Private Function GetXMLData(ByVal strXml As String, ByVal strStoredProName As String) As String
        Try
            Return objTDll.FnDSToXML(FnGetXMLString())
        Finally
            objEXN.FuncCloseConnection("SQLXMLCORRES")
        End Try
    End Function
End Class
