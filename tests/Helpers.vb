Imports System.Configuration
Imports System.Xml
Imports MySqlConnector

' Rows the tests insert, and the messages they send, as the framework would.
Module Helpers
    Sub Exec(ByVal strSql As String, ByVal ParamArray Values() As Object)
        Scalar(strSql, Values)
    End Sub

    Function Scalar(ByVal strSql As String, ByVal ParamArray Values() As Object) As Object
        ' Each call opens a connection of its own, closed by Using, on the "WELNONO" connection
        ' string that the code under test reads through CBS_Config.
        Using objConn As New MySqlConnection(ConfigurationManager.ConnectionStrings("WELNONO").ConnectionString)
            objConn.Open()
            Dim objCmd As New MySqlCommand(strSql, objConn)
            For i As Integer = 0 To Values.Length - 1
                ' Unlike DAComCon.FuncSPRtnDS, a Nothing value is passed on as it is and is not
                ' changed to DBNull.
                objCmd.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Return objCmd.ExecuteScalar()
        End Using
    End Function

    Function NewId() As String
        ' The first eight hex digits of a new Guid, e.g. "3f2a9c01", give each test its own ids
        ' and purposes, so rows from earlier runs are not counted.
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' The header carries fixed values that the tests expect back: user U1, screen S2, branch B1
    ''' and business date 15-12-2026. strExtra is added at the end of HEADER, and strDetail goes
    ''' inside DETAIL.
    ''' </summary>
    Function Msg(ByVal strDetail As String, Optional ByVal strMnuId As String = "M1", Optional ByVal strExtra As String = "") As String
        Return "<MESSAGE><HEADER><evUsrId>U1</evUsrId><evScrId>S2</evScrId><evDateTime>T 3</evDateTime><evLogTime>10:00</evLogTime>" & _
            "<evUsrBrwLang>en-US</evUsrBrwLang><evBrId>B1</evBrId><evBusnsDt>15-12-2026</evBusnsDt><evMnuId>" & strMnuId & "</evMnuId>" & _
            strExtra & "</HEADER><DETAIL>" & strDetail & "</DETAIL></MESSAGE>"
    End Function

    ' The text of the first node that an XPath finds in an XML string.
    Function XPathText(ByVal strXml As String, ByVal strPath As String) As String
        Dim objDoc As New XmlDocument
        objDoc.LoadXml(strXml)
        ' When the path finds nothing, SelectSingleNode gives Nothing and this throws, so a
        ' missing node fails the test.
        Return objDoc.SelectSingleNode(strPath).InnerText
    End Function

    Function XPathCount(ByVal strXml As String, ByVal strPath As String) As Integer
        Dim objDoc As New XmlDocument
        objDoc.LoadXml(strXml)
        ' Gives 0 when nothing matches.
        Return objDoc.SelectNodes(strPath).Count
    End Function
End Module
