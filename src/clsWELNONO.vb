Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config

Namespace Global.WELNONO.DAL_WELNONO
    Public Class clsWELNONO
        Private strConnString As String
        Private objDB As New DAComCon

        Public Sub FuncInitComp()
            strConnString = New CBS_Config().GetCnStr
        End Sub

        ''' <summary>
        ''' The list items (value and text) kept for a purpose; a filter left Nothing is not applied.
        ''' Reads on a connection opened under strUniqueID and closed after.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strUniqueID As String, ByVal strPurpose As String, ByVal strFilter1 As String, ByVal strFilter2 As String) As DataSet
            Try
                objDB.FuncCreateConnection(strUniqueID, strConnString)
                Return objDB.FuncSPRtnDS(strUniqueID, "dbo.SAM_SRtnListItem", strPurpose, strFilter1, strFilter2)
            Finally
                objDB.FuncCloseConnection(strUniqueID)
            End Try
        End Function
    End Class
End Namespace
