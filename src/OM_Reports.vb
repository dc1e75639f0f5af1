' Serves a report screen that receives its state as an XML message, edits the parsed DataSet, and
' returns it re-serialized with a status string. FnInitPage fills default branch and business-date
' fields and, when the screen has a PrdID column, looks up product IDs through the report data
' layer. Each UI event handler parses the message twice: first through FnAssgnEvToStr, which sets
' the user, screen, language, unique key and connection string fields, then into the shared ds
' field that it edits. The fetch and print paths read grid rows for the branch, product, account
' and bank on the screen and write them into TBLCONTROLDEF.DataGrid1. Results are string arrays
' whose first element is "-1" on success and whose second holds the response XML.
Imports System
Imports System.Data
Imports System.Xml
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_Reports
Imports WELNONO.BRValidation
Imports WELNONOFRW.FRW.TTXMLMessage


Partial Public Class OM_Report


#Region "     Source Xml and Database Connection String"

    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Passed as the schema to FuncGetXMLString when the incoming message is parsed, and used as
    ''' the first part of UniqueId in FnInitPage, so it must be set before FnInitPage or any UI
    ''' event handler runs.
    ''' </summary>
    Private _ScrXmlSchema As String


    Public Property ScrXmlCaption() As String

        Get
            Return (_ScrXmlCaption)
        End Get

        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set

    End Property
    ''' <summary>
    ''' Property to Read Source Xml
    ''' </summary>
    ''' <value>Retrieves the Source xml schema</value>
    ''' <returns>Return the Source xml Schema</returns>
    Public Property ScrXmlSchema() As String

        Get
            Return (_ScrXmlSchema)
        End Get

        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set

    End Property

#End Region

#Region "    Variable Declaration"
    Private XmlSchema As String
    Private strerrmsg As String

    ''' <summary>
    ''' Filled by each FuncGetXMLString call and read back through FnRtnEntColValue for the ev*
    ''' values (branch, business date, user, menu, timestamp). It is also passed to FuncSetXMLString
    ''' so the response carries it.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private StrlXmlMsg(2) As String
    ''' <summary>
    ''' Shared parse target for the three UI event handlers; each one edits it and serializes it as
    ''' its response.
    ''' </summary>
    Private ds As DataSet
    Private retval As Integer

    ''' <summary>
    ''' strConn and strUnqID are set only in FnAssgnEvToStr, so every handler that opens a
    ''' connection calls that method first.
    ''' </summary>
    Private strConn As String

    Private strTblName As String
    Private strScrID As String
    Private strUsrID As String
    Private strMnuID As String

    Private strLogTime As String
    Private strKeyID As String
    Private strKyFlds As String
    Private strUnqID As String

    Dim StrRecStatus As String
    Dim StrTaskName As String
    Dim StrJobRole As String
    Dim StrLogDt As String
    Private strOPRTN As String
    Private strBusnDt As String
    Private strLang As String = "en-US"
    Private StrTxnFlg As String = "N"
    Private StrRptCode As String
    Private StrOption As String
    Dim StrCtdBy As String
    Dim StrCtdDt As String
    Private Operation As String
    Private UniqueId As String
    Private ConStr As String
    ''' <summary>
    ''' Used only by FnInitPage, which renames it to DETAIL on each call before parsing into it.
    ''' </summary>
    Private dsnew As New DataSet

    Private objXMLMsg As New clsXMLMessage
    Private objDB As New DAComCon
    Private objReports As New DAL_Report
    Private objWELNONOGEN As New clsWELNONOGEN
    Private ObjWELNONO As New clsWELNONO
    Private objTDll As New StrManip
    Private HeaderCol() As Collection
    Private DetailDs As New DataSet
    Private objBbkConfig As New CBS_Config
    Private ObjBR As New ClsBRValidation
    Private strscreenxml As String
    Private strDtTime As String
    ''' <summary>
    ''' When True, each handler's Finally block rolls back the transaction keyed by strUnqID before
    ''' closing that connection.
    ''' </summary>
    Private TxnFlag As Boolean
    Private dsobj As New DataSet

    Private objDATxn As New DAComCon
    Private objTheDll As New StrManip
#End Region
    ''' <summary>
    ''' Parses the message into dsnew and defaults the fields present in row 0 of TBLCONTROL: branch
    ''' fields from evBrId and date fields from evBusnsDt. TBLCONTROL must exist with at least one
    ''' row. It always returns "-1" with the re-serialized XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXmlMsg As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim Values(2) As String
            dsnew.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsnew, strerrmsg, _ScrXmlSchema)
            ' Each column is checked with Contains, so a screen that lacks a field is skipped.
            ' Every date field gets the same business date, so a From/To range starts as a single
            ' day.
            If dsnew.Tables("TBLCONTROL").Columns.Contains("BrID") Then
                dsnew.Tables("TBLCONTROL").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            End If
            If dsnew.Tables("TBLCONTROL").Columns.Contains("OprBrID") Then
                dsnew.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            End If
            If dsnew.Tables("TBLCONTROL").Columns.Contains("AsOnDate") Then
                dsnew.Tables("TBLCONTROL").Rows(0)("AsOnDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            End If
            If dsnew.Tables("TBLCONTROL").Columns.Contains("ToDate") Then
                dsnew.Tables("TBLCONTROL").Rows(0)("ToDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            End If
            If dsnew.Tables("TBLCONTROL").Columns.Contains("FromDate") Then
                dsnew.Tables("TBLCONTROL").Rows(0)("FromDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            End If
            If dsnew.Tables("TBLCONTROL").Columns.Contains("FromDt") Then
                dsnew.Tables("TBLCONTROL").Rows(0)("FromDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            End If
            If dsnew.Tables("TBLCONTROL").Columns.Contains("ToDt") Then
                dsnew.Tables("TBLCONTROL").Rows(0)("ToDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            End If
            If dsnew.Tables("TBLCONTROL").Columns.Contains("LodgementDate") Then
                dsnew.Tables("TBLCONTROL").Rows(0)("LodgementDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            End If
            ' The product lookup runs only for screens that have a PrdID column, and it opens its
            ' own connection on objDB.
            If dsnew.Tables("TBLCONTROL").Columns.Contains("PrdID") Then
                Dim strvalues(3) As String
                Dim dsprd As New DataSet
                strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

                ' The connection key joins schema, user and timestamp; for example, "S", "U1" and
                ' "T9" give "SU1T9". FnGetPrdID and the close at the end of this block use the
                ' same key.
                UniqueId = _ScrXmlSchema & StrCtdBy & StrCtdDt
                ConStr = objBbkConfig.GetCnStr
                objDB.FuncCreateConnection(UniqueId, ConStr)
                strvalues = objReports.FnGetPrdID(UniqueId, strMnuID)
                ' The second element of the lookup result is XML. Converting it gives a DataSet
                ' whose "Table" table is read below.
                dsprd = objTDll.FnXMLToDS(strvalues(1), "")


                ' For this menu the range is widened to a fixed start date through the business
                ' date. Both columns are written without a Contains check, so they must exist on
                ' that screen.
                If strMnuID = "INSCusDDC1" Then
                    dsnew.Tables("TBLCONTROL").Rows(0)("FromDate") = "01-01-1900"
                    dsnew.Tables("TBLCONTROL").Rows(0)("ToDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                End If
                ' A null or empty product ID leaves the value from the screen unchanged. Row 0 must
                ' exist in the lookup result.
                If IsDBNull(dsprd.Tables("Table").Rows(0)("PrdID")) OrElse dsprd.Tables("Table").Rows(0)("PrdID") = "" Then
                Else
                    dsnew.Tables("TBLCONTROL").Rows(0)("PrdID") = dsprd.Tables("Table").Rows(0)("PrdID")
                End If
                ' DPrdID is copied only when both the screen and the lookup result have that
                ' column, and only when the value is not null or empty.
                If dsnew.Tables("TBLCONTROL").Columns.Contains("DPrdID") And dsprd.Tables("Table").Columns.Contains("DPrdID") Then
                    If IsDBNull(dsprd.Tables("Table").Rows(0)("DPrdID")) OrElse dsprd.Tables("Table").Rows(0)("DPrdID") = "" Then
                    Else
                        dsnew.Tables("TBLCONTROL").Rows(0)("DPrdID") = dsprd.Tables("Table").Rows(0)("DPrdID")
                    End If
                End If
                ' This line is reached only on the normal path; the Catch block just rethrows.
                objDB.FuncCloseConnection(UniqueId)
            End If
            Return New String() {"-1", objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)}
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a key from user, screen and timestamp, in that order, and then removes the spaces.
    ''' For example, "U1", "S2" and "01 02" give "U1S20102". strUnqID in FnAssgnEvToStr uses the
    ''' same order but keeps the spaces, so the two keys differ when the timestamp contains a space.
    ''' </summary>
    Public Function strUniID() As String
        Try
            Dim sScrID As String
            Dim sUsrID As String
            Dim sBusDt As String
            Dim sDtTime As String
            Dim sUniquekey As String
            sScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            sUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            sBusDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            sDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            sUniquekey = sUsrID & sScrID & sDtTime
            sUniquekey = Replace(sUniquekey, " ", "")
            Return sUniquekey
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Makes no database call. It returns the input XML unchanged with status -1, which becomes the
    ''' string "-1" when stored in the String array.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String) As String()
        Try
            Dim Values(2) As String
            Values(0) = -1
            Values(1) = strXml
            Return Values
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Scans the tables for an exact name match and reads the field from row 0. A whitespace-only
    ''' value comes back as "". When no table matches, the loop ends and the function returns
    ''' Nothing. A matching table with no rows throws.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        'Arguments:	DataSet that holds the field,Tablename and Field Name
        'Purpose:	Function return a value.

        Dim i As Integer
        Dim Value As Object
        Try
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    Value = Ds.Tables(i).Rows(0)(FieldName)
                    If Len(Trim(Value)) = 0 Then
                        Value = ""
                    End If
                    Return CType(Value, String)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The message is parsed first so that ColnEntVar holds the user, screen and timestamp that
    ''' strUniID reads. Calling strUniID before the parse would build the key from stale values. The
    ''' list items for strPurpose come back as a DataSet and are returned as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dsListItem As New DataSet
        Dim ds As New DataSet
        Dim Assign As Boolean
        Dim CollName As New Collection
        Try
            ObjWELNONO.FuncInitComp()
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, "")
            dsListItem = ObjWELNONO.FnRtnListItem(strUniID, strPurpose, Nothing, Nothing)
            FnRtnListItem = objTDll.FnDSToXML(dsListItem)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses the message twice: once with the screen schema into DS, and once into dsAssignXML,
    ''' whose first table's row 0 supplies the ev* values. It also sets strTblName from the name of
    ''' DS's first table and loads the connection string. It returns no value.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim dsAssignXML As New DataSet
            Dim intIndex As Integer
            Dim ValueArray() As String
            DS = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dsAssignXML, DS, strerrmsg)
            strScrID = CStr(dsAssignXML.Tables(0).Rows(0).Item("evScrId"))
            strUsrID = CStr(dsAssignXML.Tables(0).Rows(0).Item("evUsrId"))
            strLogTime = CStr(dsAssignXML.Tables(0).Rows(0).Item("evLogTime"))
            strDtTime = CStr(dsAssignXML.Tables(0).Rows(0).Item("evDateTime"))
            strLang = CStr(dsAssignXML.Tables(0).Rows(0).Item("evUsrBrwLang"))
            strTblName = DS.Tables(0).TableName
            ' Joined as user, screen and timestamp with no space removal. This key names both the
            ' connection opened on objDB and the one closed on objDATxn.
            strUnqID = strUsrID & strScrID & strDtTime

            strConn = objBbkConfig.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Only "btnFetch" does any work. For any other control, the method returns "-1" with the
    ''' parsed data re-serialized.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal CtlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ValueArray() As String = {"-1", ""}
            Dim SQL As String
            Dim ds1 As New DataSet
            Dim strValue, strFMID, strSQL As String
            Dim dsvalidate As New DataSet
            strValue = ""
            SQL = ""

            FnAssgnEvToStr(strXmlMsg, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            If CtlID = "btnFetch" Then

                Dim ctrlValue As String
                Dim ReportName As String
                Dim strFrmmode As String
                strFrmmode = "A"

                Dim ActCode, ptype, BankCode, BrId, Chq_No, Description, Status, PrdID, AcctID, BankID, Date1, Date2, Date3, strNoteRadio As String
                ' The branch comes from TBLCONTROL and the product, account and bank come from
                ' SAM_tPdcChequeDetls. Both tables need a row 0, or the lookup throws.
                BrId = ds.Tables("TBLCONTROL").Rows(0)("BrID")
                PrdID = ds.Tables("SAM_tPdcChequeDetls").Rows(0)("PrdID")
                AcctID = ds.Tables("SAM_tPdcChequeDetls").Rows(0)("AcctID")
                BankID = ds.Tables("SAM_tPdcChequeDetls").Rows(0)("BankID")
                strscreenxml = objTDll.FnDSToXML(ds)

                Dim dsgrid As New DataSet
                objDB.FuncCreateConnection(strUnqID, strConn)
                ValueArray = objReports.FnGetSelectGridValues(BrId, PrdID, AcctID, BankID)

                ' Only "-1" counts as success here. Any other status adds the V017 validation
                ' message and returns "0", leaving DataGrid1 unchanged.
                If ValueArray(0) = "-1" Then
                    dsgrid = objTDll.FnXMLToDS(ValueArray(1), "")
                    dsobj.Tables(0).TableName = "ITEMDET"
                    dsobj.DataSetName = "NewDataSet"
                    ' The grid rows are stored as XML text in a single field of the
                    ' control-definition row. DynTlBrChange is set to "C|Y" alongside it.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("DataGrid1") = objTDll.FnXMLInAttrFrmt(dsgrid)
                    ds.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "C|Y"

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                    ValueArray(0) = "0"
                End If
            End If
            ' Any messages appended to strerrmsg above are written into the response along with
            ' ds.
            ValueArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return New String() {ValueArray(0), ValueArray(1)}
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' On "btnFetch", reads the Invisiblebtn value from TBLCONTROLDEF row 0 and passes it to
    ''' FnDBSet with "A" and "DDP". The status returned is always "-1".
    ''' </summary>
    Public Function FnCallAssignUIEvent(ByVal strXmlMsg As String, ByVal CtlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strCVMId As String
            FnAssgnEvToStr(strXmlMsg, ColnEntVar, dsobj)

            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            If CtlID = "btnFetch" Then

                Dim dsAssignCommlist As New DataSet
                Dim lvalues(6) As String
                Dim ActCode, EntityCode, TrnCode, strPrdID, Status, Action, CurrentState, NextState As String
                Dim PrdIDDesc As String

                strCVMId = ds.Tables("TBLCONTROLDEF").Rows(0)("Invisiblebtn")

                FnDBSet(strCVMId, "A", "DDP")

            End If
            Return New String() {"-1", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)}
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' On "btnPrint", updates the record whose PK_ID is on the screen and then reloads the grid for
    ''' the same branch, product, account and bank. Any other control returns the default status
    ''' "-1".
    ''' </summary>
    Public Function FnCallUpdateUIEvent(ByVal strXmlMsg As String, ByVal CtlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim BrId As String
        Dim PrdID As String
        Dim AcctID As String
        Dim BankID As String
        Dim PK_Id As String
        Dim strvalues(2) As String
        Dim strvalues1() As String = {"-1", "", ""}
        Dim values(1) As String
        Try
            FnAssgnEvToStr(strXmlMsg, ColnEntVar, dsobj)

            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            If CtlID = "btnPrint" Then

                Dim ActCode, ptype, BankCode, Chq_No, Description, Status, Date1, Date2, Date3, strNoteRadio As String

                BrId = ds.Tables("TBLCONTROL").Rows(0)("BrId")
                PrdID = ds.Tables("SAM_tPdcChequeDetls").Rows(0)("PrdID")
                AcctID = ds.Tables("SAM_tPdcChequeDetls").Rows(0)("AcctID")
                BankID = ds.Tables("SAM_tPdcChequeDetls").Rows(0)("BankID")
                ' PK_ID is later passed through CInt, so a missing or non-numeric value throws
                ' before any update happens.
                PK_Id = ds.Tables("SAM_tPdcChequeDetls").Rows(0)("PK_ID")
                strscreenxml = objTDll.FnDSToXML(ds)

                Dim dsUpdt As New DataSet
                objDB.FuncCreateConnection(strUnqID, strConn)

                strvalues = objReports.FnUpdateNonPrintedValues(CInt(PK_Id))
                strvalues1 = objReports.FnGetSelectGridValues(BrId, PrdID, AcctID, BankID)

                ' A status of "0" from the grid read adds the V017 validation message; otherwise the
                ' reloaded grid goes to DataGrid1.
                If strvalues1(0) = "0" Then

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                Else
                    ds.Tables("TBLCONTROLDEF").Rows(0)("DataGrid1") = objTDll.FnXMLInAttrFrmt(objTDll.FnXMLToDS(strvalues1(1), ""))
                End If
            End If
            Return New String() {strvalues1(0), objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)}

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

End Class
