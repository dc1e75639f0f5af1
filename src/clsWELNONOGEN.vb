Namespace Global.WELNONO.WELNONOGEN
    ''' <summary>
    ''' Reads and changes header values in the Collection array that clsXMLMessage fills: one
    ''' Collection a value, with the items "Name" and "Value".
    ''' </summary>
    Public Class clsWELNONOGEN
        ' "" when the message has no such value.
        Public Function FnRtnEntColValue(ByVal Coln() As Collection, ByVal strName As String) As String
            For Each objCol As Collection In Coln
                If objCol("Name") = strName Then Return objCol("Value")
            Next
            Return ""
        End Function

        ' A value the message does not have yet is added.
        Public Sub FnChngEntColValues(ByRef Coln() As Collection, ByVal strName As String, ByVal strValue As String)
            For Each objCol As Collection In Coln
                If objCol("Name") = strName Then
                    objCol.Remove("Value")
                    objCol.Add(strValue, "Value")
                    Return
                End If
            Next
            ReDim Preserve Coln(Coln.Length)
            Coln(Coln.Length - 1) = New Collection From {{strName, "Name"}, {strValue, "Value"}}
        End Sub
    End Class
End Namespace
