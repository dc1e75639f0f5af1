' Stand-in for the framework's data access (TTDataAccess), which is not here; it hands on to MySqlConnector.
Imports MySqlConnector

Namespace TTDataAccess.FRW.TTDataAccess
    Public Class DAComCon
        ' Open connections by key, shared by every instance.
        Private Shared Connections As New Dictionary(Of String, MySqlConnection)

        Public Sub FuncCreateConnection(ByVal strKey As String, ByVal strConnString As String)
            FuncCloseConnection(strKey)
            Dim objConn As New MySqlConnection(strConnString)
            objConn.Open()
            SyncLock Connections
                Connections(strKey) = objConn
            End SyncLock
        End Sub

        ' Runs a stored procedure on the connection under strKey, its values as parameters in order.
        Public Function FuncSPRtnDS(ByVal strKey As String, ByVal strSPName As String, ByVal ParamArray Values() As Object) As DataSet
            Dim objCmd As New MySqlCommand("CALL " & strSPName & "(" & String.Join(",", Values.Select(Function(v, i) "@p" & i)) & ")", Connections(strKey))
            For i As Integer = 0 To Values.Length - 1
                objCmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
            Next
            Dim Ds As New DataSet
            Call New MySqlDataAdapter(objCmd).Fill(Ds)
            Return Ds
        End Function

        ' Does nothing when no connection is under strKey.
        Public Sub FuncCloseConnection(ByVal strKey As String)
            Dim objConn As MySqlConnection = Nothing
            SyncLock Connections
                If Connections.TryGetValue(strKey, objConn) Then Connections.Remove(strKey)
            End SyncLock
            If objConn IsNot Nothing Then objConn.Close()
        End Sub

        Public Sub FuncRollbackTransaction(ByVal strKey As String)
            If Connections.ContainsKey(strKey) Then Call New MySqlCommand("ROLLBACK", Connections(strKey)).ExecuteNonQuery()
        End Sub

        Public Function FuncGetConnString() As String
            Return New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
        End Function

        ' Not a decoder: the input comes back as it is (App.config keeps no secret).
        Public Function TripleDESDecode(ByVal strText As String, ByVal strKey As String) As String
            Return strText
        End Function
    End Class
End Namespace
