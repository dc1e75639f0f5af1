' Stand-in for the front-end framework's XML message class (WELNONOFRW), which is not here.
' The message: <MESSAGE><HEADER>values</HEADER><DETAIL>tables</DETAIL><ERRMSG>messages</ERRMSG></MESSAGE>.
' Each header value is one Collection with the items "Name" and "Value".
Imports System.Security
Imports System.Xml

Namespace WELNONOFRW.FRW.TTXMLMessage
    Public Class clsXMLMessage

        Public Sub FuncGetXMLString(ByVal strXml As String, ByRef Coln() As Collection, ByRef Ds As DataSet, _
                Optional ByRef strErrMsg As String = "", Optional ByVal strSchema As String = "")
            Dim objDoc As New XmlDocument
            objDoc.LoadXml(strXml)
            Dim objList As New List(Of Collection)
            For Each objNode As XmlNode In objDoc.SelectNodes("/MESSAGE/HEADER/*")
                Dim objCol As New Collection
                objCol.Add(objNode.Name, "Name")
                objCol.Add(objNode.InnerText, "Value")
                objList.Add(objCol)
            Next
            Coln = objList.ToArray()
            If Ds Is Nothing Then Ds = New DataSet
            Ds.Reset()
            If strSchema <> "" Then Ds.ReadXmlSchema(New IO.StringReader(strSchema))
            Dim objDetail As XmlNode = objDoc.SelectSingleNode("/MESSAGE/DETAIL")
            If objDetail IsNot Nothing AndAlso objDetail.HasChildNodes Then Ds.ReadXml(New XmlNodeReader(objDetail))
            Dim objErr As XmlNode = objDoc.SelectSingleNode("/MESSAGE/ERRMSG")
            strErrMsg = If(objErr Is Nothing, "", objErr.OuterXml)
        End Sub

        ' The header as a DataSet: one table, one row, a column a header value.
        Public Sub FuncGetXMLString(ByVal strXml As String, ByRef dsHeader As DataSet, ByRef Ds As DataSet, ByRef strErrMsg As String)
            Dim Coln() As Collection = Nothing
            FuncGetXMLString(strXml, Coln, Ds, strErrMsg)
            Dim objTable As New DataTable("HEADER")
            For Each objCol As Collection In Coln
                objTable.Columns.Add(CStr(objCol("Name")))
            Next
            objTable.Rows.Add(Coln.Select(Function(c) c("Value")).ToArray())
            dsHeader = New DataSet
            dsHeader.Tables.Add(objTable)
        End Sub

        Public Function FuncSetXMLString(ByVal Coln() As Collection, ByVal Ds As DataSet, Optional ByVal strErrMsg As String = "") As String
            Dim strHeader As String = ""
            For Each objCol As Collection In Coln
                strHeader &= "<" & objCol("Name") & ">" & SecurityElement.Escape(objCol("Value")) & "</" & objCol("Name") & ">"
            Next
            Dim objDetail As New XmlDocument
            objDetail.LoadXml(Ds.GetXml())
            Return "<MESSAGE><HEADER>" & strHeader & "</HEADER><DETAIL>" & objDetail.DocumentElement.InnerXml & "</DETAIL>" & strErrMsg & "</MESSAGE>"
        End Function

        ' The error block with one message added; it always ends in </ERRMSG>.
        Public Function FuncAppendMessage(ByVal strErrMsg As String, ByVal strCode As String, ByVal strType As String, _
                ByVal strText As String, ByVal strExtra As String) As String
            Dim strMsg As String = "<MSG><CODE>" & SecurityElement.Escape(strCode) & "</CODE><TYPE>" & SecurityElement.Escape(strType) & _
                "</TYPE><TEXT>" & SecurityElement.Escape(strText) & "</TEXT><EXTRA>" & SecurityElement.Escape(strExtra) & "</EXTRA></MSG>"
            If String.IsNullOrEmpty(strErrMsg) OrElse strErrMsg.EndsWith("<ERRMSG />") Then Return "<ERRMSG>" & strMsg & "</ERRMSG>"
            Return strErrMsg.Substring(0, strErrMsg.LastIndexOf("</ERRMSG>")) & strMsg & "</ERRMSG>"
        End Function
    End Class
End Namespace
