Imports WELNONO.OM_Reports
Imports Xunit

Public Class ReportScreenTests
    ' A cheque screen's message for branch strBrId, product P01, account A1 and bank strBankId.
    Private Function ChqMsg(ByVal strBrId As String, ByVal strBankId As String, Optional ByVal strPKId As String = "0") As String
        ' TBLCONTROL carries the branch and SAM_tPdcChequeDetls the cheque filter. TBLCONTROLDEF
        ' has an empty DataGrid1 and DynTlBrChange for the screen to fill, and Invisiblebtn holds
        ' "CVM" plus the bank id, which BtnFetchAssign finds saved as CVMId.
        Return Msg("<TBLCONTROL><BrID>" & strBrId & "</BrID></TBLCONTROL><SAM_tPdcChequeDetls><PrdID>P01</PrdID><AcctID>A1</AcctID>" & _
            "<BankID>" & strBankId & "</BankID><PK_ID>" & strPKId & "</PK_ID></SAM_tPdcChequeDetls>" & _
            "<TBLCONTROLDEF><DataGrid1/><DynTlBrChange/><Invisiblebtn>CVM" & strBankId & "</Invisiblebtn></TBLCONTROLDEF>")
    End Function

    Private Function AddCheque(ByVal strBrId As String, ByVal strBankId As String, ByVal strChqNo As String) As Integer
        Exec("INSERT INTO dbo.SAM_tPdcChequeDetls (BrID, PrdID, AcctID, BankID, ChqNo) VALUES (@p0, 'P01', 'A1', @p1, @p2)", strBrId, strBankId, strChqNo)
        ' The highest PK_ID of the branch is taken as the row just inserted; this holds because
        ' every test uses a fresh branch id.
        Return CInt(Scalar("SELECT MAX(PK_ID) FROM dbo.SAM_tPdcChequeDetls WHERE BrID = @p0", strBrId))
    End Function

    <Fact>
    Public Sub FnInitPage_FillsBranchDatesAndTheMenuProduct()
        Dim strMnuId As String = "M" & NewId()
        ' The values are given by column position: menu id, then P07 and D07, which come back as
        ' PrdID and DPrdID.
        Exec("INSERT INTO dbo.SAM_tMenuProduct VALUES (@p0, 'P07', 'D07')", strMnuId)
        Dim strResult() As String = New OM_Report().FnInitPage(Msg("<TBLCONTROL><BrID/><OprBrID/><AsOnDate/><FromDate/><PrdID/><DPrdID/></TBLCONTROL>", strMnuId))
        Assert.Equal("-1", strResult(0))
        Dim strValues() As String = {"BrID", "OprBrID", "AsOnDate", "FromDate", "PrdID", "DPrdID"}.Select(
            Function(c) XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROL/" & c)).ToArray()
        ' BrID and OprBrID take the header's branch B1, AsOnDate and FromDate take its business
        ' date, and the products come from the menu row.
        Assert.Equal({"B1", "B1", "15-12-2026", "15-12-2026", "P07", "D07"}, strValues)
    End Sub

    <Fact>
    Public Sub FnInitPage_WidensTheRangeForINSCusDDC1()
        ' With REPLACE, a row from an earlier run under the same key is replaced instead of
        ' raising a duplicate-key error, since this menu id is fixed.
        Exec("REPLACE INTO dbo.SAM_tMenuProduct VALUES ('INSCusDDC1', NULL, NULL)")
        Dim strResult() As String = New OM_Report().FnInitPage(Msg("<TBLCONTROL><FromDate/><ToDate/><PrdID>P00</PrdID></TBLCONTROL>", "INSCusDDC1"))
        ' For this menu the range widens: FromDate becomes 01-01-1900 and ToDate the business
        ' date. The PrdID P00 that was sent is kept, although the menu row has no product.
        Assert.Equal("01-01-1900", XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROL/FromDate"))
        Assert.Equal("15-12-2026", XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROL/ToDate"))
        Assert.Equal("P00", XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROL/PrdID"))
    End Sub

    <Fact>
    Public Sub BtnFetch_FillsTheGridWithUnprintedCheques()
        Dim strBrId As String = NewId()
        ' Two BK1 cheques and one BK2 cheque go in under a fresh branch; only the two BK1 cheques
        ' should reach the grid.
        AddCheque(strBrId, "BK1", "000123")
        AddCheque(strBrId, "BK1", "000124")
        AddCheque(strBrId, "BK2", "000999")
        Dim strResult() As String = New OM_Report().FnCallFrmUIEvent(ChqMsg(strBrId, "BK1"), "btnFetch", "Click")
        Assert.Equal("-1", strResult(0))
        Dim strGrid As String = XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROLDEF/DataGrid1")
        ' The grid rows carry their columns as attributes, hence @PK_ID, @BankID and @ChqNo.
        Assert.Equal(2, XPathCount(strGrid, "/NewDataSet/Table[@PK_ID and @BankID='BK1' and (@ChqNo='000123' or @ChqNo='000124')]"))
        Assert.Equal("C|Y", XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROLDEF/DynTlBrChange"))
    End Sub

    <Fact>
    Public Sub BtnFetch_WithNoChequesGivesV017AndOtherControlsTheScreen()
        ' A fresh branch has no cheques, so the status is "0" and message V017 comes back with its
        ' text.
        Dim strResult() As String = New OM_Report().FnCallFrmUIEvent(ChqMsg(NewId(), "BK1"), "btnFetch", "Click")
        Assert.Equal("0", strResult(0))
        Assert.Equal("No records found.", XPathText(strResult(1), "/MESSAGE/ERRMSG/MSG[CODE='V017']/TEXT"))
        ' btnClear gives status "-1" and returns the sent BrID B9.
        strResult = New OM_Report().FnCallFrmUIEvent(ChqMsg("B9", "BK1"), "btnClear", "Click")
        Assert.Equal({"-1", "B9"}, {strResult(0), XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROL/BrID")})
    End Sub

    <Fact>
    Public Sub BtnPrint_MarksTheChequePrintedUntilNoneIsLeft()
        Dim strBrId As String = NewId()
        Dim intFirst As Integer = AddCheque(strBrId, "BK1", "000123")
        Dim intSecond As Integer = AddCheque(strBrId, "BK1", "000124")
        Dim objScreen As New OM_Report
        ' Printing the first cheque sets its Printed column to "Y", and the refreshed grid lists
        ' only the second.
        Dim strResult() As String = objScreen.FnCallUpdateUIEvent(ChqMsg(strBrId, "BK1", intFirst), "btnPrint", "Click")
        Assert.Equal("-1", strResult(0))
        Assert.Equal("Y", Scalar("SELECT Printed FROM dbo.SAM_tPdcChequeDetls WHERE PK_ID = @p0", intFirst))
        Dim strGrid As String = XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROLDEF/DataGrid1")
        Assert.Equal(1, XPathCount(strGrid, "/NewDataSet/Table[@PK_ID=" & intSecond & "]"))
        ' Once the last cheque is printed, none is left, so the result is status "0" and V017.
        strResult = objScreen.FnCallUpdateUIEvent(ChqMsg(strBrId, "BK1", intSecond), "btnPrint", "Click")
        Assert.Equal("0", strResult(0))
        Assert.Equal("V017", XPathText(strResult(1), "/MESSAGE/ERRMSG/MSG/CODE"))
        ' An empty PK_ID makes the call throw instead of giving a status.
        Assert.ThrowsAny(Of Exception)(Function() objScreen.FnCallUpdateUIEvent(ChqMsg(strBrId, "BK1", ""), "btnPrint", "Click"))
    End Sub

    <Fact>
    Public Sub BtnFetchAssign_SavesTheHiddenButtonsId()
        Dim strBankId As String = NewId()
        ' Through FnCallAssignUIEvent, btnFetch saves the Invisiblebtn id with mode A and type
        ' DDP; the fresh bank id keeps the CVMId unique.
        Assert.Equal("-1", New OM_Report().FnCallAssignUIEvent(ChqMsg("B1", strBankId), "btnFetch", "Click")(0))
        Assert.Equal("A|DDP", Scalar("SELECT CONCAT(FrmMode, '|', SetType) FROM dbo.SAM_tRptDBSet WHERE CVMId = @p0", "CVM" & strBankId))
        ' A message with an empty detail makes the call throw.
        Assert.ThrowsAny(Of Exception)(Function() New OM_Report().FnCallAssignUIEvent(Msg(""), "btnFetch", "Click"))
    End Sub

    <Fact>
    Public Sub FnFetchFrmDB_GivesTheMessageBack()
        ' Three elements come back: "-1", the message unchanged, and Nothing.
        Assert.Equal({"-1", "<MESSAGE/>", Nothing}, New OM_Report().FnFetchFrmDB("<MESSAGE/>"))
    End Sub

    <Fact>
    Public Sub FnGetFldValues_ReadsTheFirstRowOfTheTable()
        Dim Ds As New DataSet
        Ds.Tables.Add("T1").Columns.AddRange({New DataColumn("A"), New DataColumn("B")})
        ' Column B holds two spaces; the expected "" shows the value is trimmed, and a missing
        ' table T2 gives Nothing.
        Ds.Tables(0).Rows.Add("x", "  ")
        Dim objScreen As New OM_Report
        Assert.Equal("x", objScreen.FnGetFldValues(Ds, "T1", "A"))
        Assert.Equal("", objScreen.FnGetFldValues(Ds, "T1", "B"))
        Assert.Null(objScreen.FnGetFldValues(Ds, "T2", "A"))
    End Sub

    <Fact>
    Public Sub FnRtnListItem_GivesTheItemsThenStrUniIDTheKey()
        Dim objScreen As New OM_Report
        Dim strPurpose As String = "P" & NewId()
        Exec("INSERT INTO dbo.SAM_tListItem (Purpose, ItemValue, ItemText) VALUES (@p0, '1', 'One'), (@p0, '2', 'Two')", strPurpose)
        Assert.Equal(2, XPathCount(objScreen.FnRtnListItem(strPurpose, Msg("")), "/NewDataSet/Table[ItemValue and ItemText]"))
        ' After FnRtnListItem, strUniID matches U1, S2 and the evDateTime "T 3" from Msg's header,
        ' with the space dropped.
        Assert.Equal("U1S2T3", objScreen.strUniID())
    End Sub
End Class
