' Stand-in for the framework's sequence numbers (TTSeqCreator), which are not here.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Namespace TTSeqCreator
    Public Class DAComCon_SeqCreator
        ' The next value of the counter kept for strPurpose (table SeqCounter), as XML with a column Value.
        Public Function GetNextValue(ByVal strKey As String, ByVal strPurpose As String) As String
            Return New StrManip().FnDSToXML(New DAComCon().FuncSPRtnDS(strKey, "dbo.SeqNextValue", strPurpose))
        End Function
    End Class
End Namespace
