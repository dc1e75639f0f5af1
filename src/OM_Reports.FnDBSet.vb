Partial Public Class OM_Report
    ''' <summary>
    ''' Saves strCVMId under strMode and strType on the connection under strUnqID, which
    ''' FnCallAssignUIEvent's Finally block closes.
    ''' </summary>
    Private Function FnDBSet(ByVal strCVMId As String, ByVal strMode As String, ByVal strType As String) As String()
        objDB.FuncCreateConnection(strUnqID, strConn)
        Return objReports.FnSaveDBSet(strUnqID, strCVMId, strMode, strType)
    End Function
End Class
