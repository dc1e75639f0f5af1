' Serves a report-menu screen driven by XML messages. Each handler parses the incoming message
' into a header collection and a detail DataSet, may change a value or fill in data, and rebuilds
' the message for the caller. The handlers return a string array: the first slot holds a status
' code and the second holds the rebuilt message. FnFetchFrmDB, FnDeleteFrmDB and FnSetToDB share
' the class-level HeaderCol and DetailDs, which are refilled on each call, while FnInitPage uses
' its own locals. The remaining helpers open a connection from the configured connection string
' before a sequence or stored-procedure call, and FnTaskGroup fills a per-control settings table
' one row at a time.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Type
Imports System.Xml.XPath
Imports System.Collections.ObjectModel

Imports WELNONO.DAL_Reports
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports WELNONO


Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config

Imports WELNONOFRW.FRW.TTCtlDataExtn
Partial Public Class OM_ReportMenu


    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objBconfg As New CBS_Config
    ''' <summary>
    ''' Refreshed from CBS_Config before each connection is opened, so a changed setting takes
    ''' effect on the next call.
    ''' </summary>
    Private strConnString As String
    Private objEXN As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim ObjWELNONO As New clsWELNONO
    Private objTDll As New StrManip
    Private objXMLMsg As New clsXMLMessage
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Opens a connection registered under strUniqueID, then asks the sequence creator for the next
    ''' value for strPurpose under that same key. It returns the "Value" column of the first row of
    ''' the XML reply. A reply with no table or no row throws, and every error is rethrown
    ''' unchanged.
    ''' </summary>
    Public Function FnGenWinID(ByVal strUniqueID As String, ByVal strPurpose As String) As String
        Try
            Dim DsWinID As New DataSet
            Dim objSeqCrea As New TTSeqCreator.DAComCon_SeqCreator
            Dim strSeqValue As String
            strConnString = objBconfg.GetCnStr
            objEXN.FuncCreateConnection(strUniqueID, strConnString)
            strSeqValue = objSeqCrea.GetNextValue(strUniqueID, strPurpose)
            DsWinID = objTDll.FnXMLToDS(strSeqValue)
            Return DsWinID.Tables(0).Rows(0).Item("Value")
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

      
    Private objxml As New clsXMLMessage
    ''' <summary>
    ''' HeaderCol and DetailDs are shared by FnFetchFrmDB, FnDeleteFrmDB and FnSetToDB, and each of
    ''' those calls fills them from its own message before rebuilding it.
    ''' </summary>
    Private DetailDs As New DataSet
    Dim HeaderCol() As Collection
    ''' <summary>
    ''' Returns the incoming message with its header field evRecStatus set to "Approved". Slot 0
    ''' holds -1, stored as the string "-1", slot 1 holds the rebuilt XML, and slot 2 stays Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXmlMsg As String) As String()
        Dim strReturn(2) As String

        objxml.FuncGetXMLString(strXmlMsg, HeaderCol, DetailDs)
        objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecStatus", "Approved")
        strReturn(0) = -1
        strReturn(1) = objxml.FuncSetXMLString(HeaderCol, DetailDs)
        Return strReturn
    End Function
    ''' <summary>
    ''' Writes one row of TBLOMTASK in dsTask for control CtlID. Without IsNewDataRow the last
    ''' existing row is overwritten, so the table must already hold at least one row. With
    ''' IsNewDataRow the index becomes Rows.Count and a new row is added there. For example, with 3
    ''' rows the target is index 2, or index 3 after the added row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
            Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
            Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, _
            Optional ByVal yRnClearCtl As Char = Nothing, _
        Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try
            Dim TaskDtlCount As Integer
            TaskDtlCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1


            If IsNewDataRow = True Then
                TaskDtlCount = TaskDtlCount + 1

                If dsTask.Tables("TBLOMTASK").Rows.Count <= TaskDtlCount Then
                    Dim drNew As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("CTLID") = CtlID
            ' A flag left at its Char default is stored as an empty string rather than a null
            ' character, and a supplied flag is stored as that single character.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("CLEARCTL") = ""
            End If
            ' Both Nothing and an empty FocusToCtlID compare equal to Nothing in this test, so
            ' either one stores an empty string.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskDtlCount).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses and rebuilds the message without changing any value, with -1 in the status slot.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String) As String()
        Dim strReturn(2) As String
        objxml.FuncGetXMLString(strXmlMsg, HeaderCol, DetailDs)
        strReturn(0) = -1
        strReturn(1) = objxml.FuncSetXMLString(HeaderCol, DetailDs)
        Return strReturn
    End Function
    'Returns set of string message to the calling frame work
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim strReturn(2) As String

        objxml.FuncGetXMLString(strXmlMsg, HeaderCol, DetailDs)
        ' The status is -1 when blnAllowOverride is True and 1 otherwise; the message itself is
        ' rebuilt without changes.
        If blnAllowOverride = True Then
            strReturn(0) = -1
        Else
            strReturn(0) = 1

        End If
        strReturn(1) = objxml.FuncSetXMLString(HeaderCol, DetailDs)
        Return strReturn
    End Function

    ''' <summary>
    ''' Opens a connection under the key "SQLXMLCORRES" with the configured connection string, runs
    ''' the stored procedure dbo.SAM_SSelectReportMenu by name through it, and returns the resulting
    ''' DataSet.
    ''' </summary>
    Private Function FnGetXMLString() As DataSet
        Dim strSPName As String
        Dim RptCollection As New Collection
        Dim ParamCollection As New Collection
        Dim objDs As New DataSet
        Dim strNodeName As String
        strSPName = "dbo.SAM_SSelectReportMenu"
        strNodeName = "Reports"
        RptCollection.Add(strNodeName, strNodeName)
        ParamCollection.Add("@Root", Nothing)
        strConnString = objBconfg.GetCnStr
        objEXN.FuncCreateConnection("SQLXMLCORRES", strConnString)
        objDs = objEXN.FuncSPRtnDS("SQLXMLCORRES", strSPName)
        Return objDs

    End Function

    ''' <summary>
    ''' Parses the message into local HeaderCol and DetailDs, which shadow the class fields, so this
    ''' handler leaves the fields used by the other handlers untouched.
    ''' </summary>
    Function FnInitPage(ByVal strXmlMsg As String) As String()
        'Function to initialise order book etc pages
        Dim HeaderCol() As Collection
        Dim strStoredProName As String
        Dim DetailDs As New DataSet
        Dim strTreeParent As String
        Dim strReturn(2) As String
        Dim strMenuId As String
        DetailDs.DataSetName = "DETAIL"
        objxml.FuncGetXMLString(strXmlMsg, HeaderCol, DetailDs)

        'During initialization of the page if user selected an item in the tree list
        strMenuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
        ' When the header field evMnuId is not blank, the first TBLCONTROL row names a stored
        ' procedure. GetXMLData's output for that procedure is written to TreeValue_TreeData in
        ' the first row of the DataSet's first table. A blank or whitespace-only id returns the
        ' message as parsed.
        If Trim(strMenuId) <> "" Then
            strStoredProName = DetailDs.Tables("TBLCONTROL").Rows(0)("StoredProcName")
            DetailDs.Tables(0).Rows(0).Item("TreeValue_TreeData") = GetXMLData(strXmlMsg, strStoredProName)

        End If

        strReturn(0) = -1
        strReturn(1) = objxml.FuncSetXMLString(HeaderCol, DetailDs)
        Return strReturn
    End Function


    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        ' With a StrBtnType, every "</ERRMSG>" is removed and put back after a MSGBOXSET block;
        ' an empty StrBtnType leaves the message as it is. The result comes back through StrXML.
        If StrBtnType <> "" Then
            ' For example, "<ERRMSG>Saved</ERRMSG>" with button type "OK" becomes
            ' "<ERRMSG>Saved<MSGBOXSET><BTNTYPE>OK</BTNTYPE>…</MSGBOXSET></ERRMSG>". When the
            ' message has no closing tag, one is still appended at the end.
            StrXML = Replace(StrXML, "</ERRMSG>", "")
            StrXML = StrXML & "<MSGBOXSET>" & _
                "<BTNTYPE>" & StrBtnType & "</BTNTYPE>" & _
                "<DEFFOCUS>" & StrDefFocus & "</DEFFOCUS>" & _
                "<DEFEVENT>" & StrDefEvent & "</DEFEVENT>" & _
            "</MSGBOXSET></ERRMSG>"
        End If
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        Dim dsListItem As New DataSet
        ' ObjWELNONO is initialised before each lookup. The purpose serves as the connection key
        ' as well, and the two filters are Nothing.
        ObjWELNONO.FuncInitComp()
        dsListItem = ObjWELNONO.FnRtnListItem(strPurpose, strPurpose, Nothing, Nothing)
        ' The DataSet from the lookup is converted to XML text, which is what the caller receives.
        FnRtnListItem = objTDll.FnDSToXML(dsListItem)
    End Function

    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal CtlID As String, _
            ByVal EventName As String, _
            Optional ByVal strServerPath As String = "mydata.xml") As String()

    End Function
End Class
