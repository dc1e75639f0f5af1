' Stand-in for the front-end framework's developer helpers (WELNONOFRW), which are not here.
Imports System.Configuration
Imports System.IO
Imports System.Xml

Namespace WELNONOFRW.FRW.TTDeveloper
    Public Class StrManip

        ' Reads what FnDSToXML writes; Nothing for an empty string.
        Public Function FnXMLToDS(ByVal strXml As String, Optional ByVal strSchema As String = "") As DataSet
            If String.IsNullOrEmpty(strXml) Then Return Nothing
            Dim Ds As New DataSet
            If strSchema <> "" Then Ds.ReadXmlSchema(New StringReader(strSchema))
            Ds.ReadXml(New StringReader(strXml))
            Return Ds
        End Function

        ' The rows with their schema, so that empty tables and all columns are read back.
        Public Function FnDSToXML(ByVal Ds As DataSet) As String
            Dim objWriter As New StringWriter
            Ds.WriteXml(objWriter, XmlWriteMode.WriteSchema)
            Return objWriter.ToString()
        End Function

        ' The rows with their columns as attributes: the grid's format.
        Public Function FnXMLInAttrFrmt(ByVal Ds As DataSet) As String
            Dim DsAttr As DataSet = Ds.Copy()
            For Each objTable As DataTable In DsAttr.Tables
                For Each objColumn As DataColumn In objTable.Columns
                    objColumn.ColumnMapping = MappingType.Attribute
                Next
            Next
            Return DsAttr.GetXml()
        End Function

        ' The text of a message in a language, from the messages file that appSettings MessagesFile names.
        Public Function FNReadResource(ByVal strCode As String, ByVal strLang As String, ByVal strType As String) As String
            Dim objDoc As New XmlDocument
            objDoc.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("MessagesFile")))
            Dim objNode As XmlNode = objDoc.SelectSingleNode(String.Format("/MESSAGES/{0}[@code='{1}' and @lang='{2}']", strType, strCode, strLang))
            Return If(objNode Is Nothing, "", objNode.InnerText)
        End Function
    End Class
End Namespace
