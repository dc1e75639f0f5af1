Imports WELNONO.OM_Reports
Imports Xunit

Public Class ReportMenuTests
    ''' <summary>
    ''' The detail names the menu procedure in StoredProcName and leaves TreeValue_TreeData empty
    ''' for FnInitPage to fill.
    ''' </summary>
    Private Const Control As String = "<TBLCONTROL><StoredProcName>dbo.SAM_SSelectReportMenu</StoredProcName><TreeValue_TreeData/></TBLCONTROL>"

    <Fact>
    Public Sub FnInitPage_LoadsTheMenuTree()
        Dim strMnuId As String = "M" & NewId()
        ' The menu row goes in under a fresh id, so the count of 1 checked at the end can only
        ' match this row.
        Exec("INSERT INTO dbo.SAM_tReportMenu (MnuID, MnuName, ReportCode) VALUES (@p0, 'Cheques', 'R1')", strMnuId)
        Dim strResult() As String = New OM_ReportMenu().FnInitPage(Msg(Control, strMnuId))
        Assert.Equal("-1", strResult(0))
        ' TreeValue_TreeData holds the menu rows as XML text; its inner text is parsed again by
        ' XPathCount.
        Dim strTree As String = XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROL/TreeValue_TreeData")
        Assert.Equal(1, XPathCount(strTree, "/NewDataSet/Table[MnuID='" & strMnuId & "' and MnuName='Cheques']"))
    End Sub

    <Fact>
    Public Sub FnInitPage_BlankMenuIdLoadsNothing()
        ' A menu id of two spaces: the tree comes back empty, yet the status is still "-1".
        Dim strResult() As String = New OM_ReportMenu().FnInitPage(Msg(Control, "  "))
        Assert.Equal("-1", strResult(0))
        Assert.Equal("", XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROL/TreeValue_TreeData"))
    End Sub

    <Fact>
    Public Sub FnFetchFrmDB_ApprovesTheRecord()
        ' The extra header value evRecStatus is sent as New and is expected back as Approved.
        Dim strResult() As String = New OM_ReportMenu().FnFetchFrmDB(Msg(Control, "M1", "<evRecStatus>New</evRecStatus>"))
        Assert.Equal("-1", strResult(0))
        Assert.Equal("Approved", XPathText(strResult(1), "/MESSAGE/HEADER/evRecStatus"))
    End Sub

    <Fact>
    Public Sub FnSetToDB_StatusFollowsOverride()
        Dim objMenu As New OM_ReportMenu
        ' Both calls go through one instance: True gives status "-1" and False gives "1", with the
        ' detail returned and StoredProcName unchanged.
        Assert.Equal("-1", objMenu.FnSetToDB(Msg(Control), True)(0))
        Dim strResult() As String = objMenu.FnSetToDB(Msg(Control), False)
        Assert.Equal("1", strResult(0))
        Assert.Equal("dbo.SAM_SSelectReportMenu", XPathText(strResult(1), "/MESSAGE/DETAIL/TBLCONTROL/StoredProcName"))
    End Sub

    <Fact>
    Public Sub FnDeleteFrmDB_RebuildsTheMessage()
        ' The escaped "&amp;" must survive the rebuild, because the result has to equal the sent
        ' message character for character.
        Dim strResult() As String = New OM_ReportMenu().FnDeleteFrmDB(Msg("<TBLCONTROL><Note>a &amp; b</Note></TBLCONTROL>"))
        Assert.Equal("-1", strResult(0))
        Assert.Equal(Msg("<TBLCONTROL><Note>a &amp; b</Note></TBLCONTROL>"), strResult(1))
    End Sub

    <Fact>
    Public Sub FnGenWinID_GivesSuccessiveValuesOfThePurpose()
        Dim objMenu As New OM_ReportMenu
        Dim strPurpose As String = "WIN" & NewId()
        ' The keys differ but the purpose is the same, so 1 then 2 shows the counter is kept per
        ' purpose and starts at 1 for a purpose not used before.
        Assert.Equal("1", objMenu.FnGenWinID("K" & NewId(), strPurpose))
        Assert.Equal("2", objMenu.FnGenWinID("K" & NewId(), strPurpose))
    End Sub

    <Fact>
    Public Sub FnTaskGroup_FillsANewRow()
        Dim dsTask As New DataSet
        ' The seven columns are in the order the final assertion reads ItemArray.
        dsTask.Tables.Add("TBLOMTASK").Columns.AddRange({New DataColumn("CTLID"), New DataColumn("ENABLE"), New DataColumn("VISIBLE"),
            New DataColumn("READONLY"), New DataColumn("ROWHIDE"), New DataColumn("CLEARCTL"), New DataColumn("FOCUSTOCTRL")})
        ' A row already exists before the call, so IsNewDataRow:=True has to add a second one, and
        ' the test reads Rows(1).
        dsTask.Tables(0).Rows.Add()
        Call New OM_ReportMenu().FnTaskGroup(dsTask, "btnPrint", "Y"c, "N"c, FocusToCtlID:="txtAcct", IsNewDataRow:=True)
        Dim objRow As DataRow = dsTask.Tables(0).Rows(1)
        ' READONLY, ROWHIDE and CLEARCTL, which the call does not give, are expected as empty
        ' strings; a DBNull there would make CStr throw.
        Assert.Equal({"btnPrint", "Y", "N", "", "", "", "txtAcct"}, objRow.ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub FnAppenMsgSet_AddsTheMessageBoxBlock()
        Dim strXml As String = "<ERRMSG><MSG><CODE>V017</CODE></MSG></ERRMSG>"
        ' strXml is read back after the call: the MSGBOXSET block is expected inside the error
        ' block, just before </ERRMSG>.
        Call New OM_ReportMenu().FnAppenMsgSet(strXml, "YN", "btnYes", "Click")
        Assert.Equal("<ERRMSG><MSG><CODE>V017</CODE></MSG><MSGBOXSET><BTNTYPE>YN</BTNTYPE><DEFFOCUS>btnYes</DEFFOCUS>" & _
            "<DEFEVENT>Click</DEFEVENT></MSGBOXSET></ERRMSG>", strXml)
        strXml = "<ERRMSG></ERRMSG>"
        ' With all three values empty, nothing is added.
        Call New OM_ReportMenu().FnAppenMsgSet(strXml, "", "", "")
        Assert.Equal("<ERRMSG></ERRMSG>", strXml)
    End Sub

    <Fact>
    Public Sub FnRtnListItem_GivesTheItemsOfThePurpose()
        Dim strPurpose As String = "P" & NewId()
        ' Two items go in under a fresh purpose; the second assertion uses another fresh purpose
        ' that has no rows.
        Exec("INSERT INTO dbo.SAM_tListItem (Purpose, ItemValue, ItemText) VALUES (@p0, 'USD', 'US Dollar'), (@p0, 'EUR', 'Euro')", strPurpose)
        Dim objMenu As New OM_ReportMenu
        ' The items are counted as Table elements that have both ItemValue and ItemText as child
        ' elements.
        Assert.Equal(2, XPathCount(objMenu.FnRtnListItem(strPurpose, ""), "/NewDataSet/Table[ItemValue and ItemText]"))
        Assert.Equal(0, XPathCount(objMenu.FnRtnListItem("P" & NewId(), ""), "/NewDataSet/Table"))
    End Sub
End Class
