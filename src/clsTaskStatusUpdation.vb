Namespace Global.WELNONO.SAM
    ' Task status updates: Report.FnCusEnqRpt only creates it.
    Public Class clsTaskStatusUpdation
    End Class
End Namespace
