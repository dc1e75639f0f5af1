Imports System.IO
Imports WELNONO.OM_Reports
Imports Xunit

Public Class ReportTests
    ''' <summary>
    ''' Folder the tests open generated files from; the returned paths use a backslash prefix
    ''' instead, so tests compare those strings but read files here.
    ''' </summary>
    Private Const FilePath As String = "/tmp/"

    ' A report under a new code and title; gives the code.
    Private Function AddReport(ByVal strTitle As String, ByVal strFormat As String, ByVal strIsDS As String) As String
        ' Each row points at Sales.rdl, which is why every expected first line names it.
        Dim strCode As String = "R" & NewId()
        Exec("INSERT INTO dbo.SAM_tReportMaster (ReportCode, ReportTitle, ReportFile, RptFormat, isDSreq) VALUES (@p0, @p1, 'Sales.rdl', @p2, @p3)",
            strCode, strTitle, strFormat, strIsDS)
        Return strCode
    End Function

    <Fact>
    Public Sub ViewReport_WritesThePdfWithTheParametersAndConnection()
        Dim strTitle As String = "Sales" & NewId()
        Dim strCode As String = AddReport(strTitle, "PDF", "Y")
        ' The expected name is title, then user, then extension: "Sales…" and "U7" give
        ' "Sales…U7.PDF".
        Assert.Equal("\welnono\Reports\" & strTitle & "U7.PDF", New Report().ViewReport("K" & NewId(), strCode, "U7", {"@Region=North", "@Year=2026"}))
        Dim strLines() As String = File.ReadAllLines(FilePath & strTitle & "U7.PDF")
        ' Parameters follow the report and format lines in order, with the leading "@" removed.
        Assert.Equal({"Report: /WELNONOReports/Sales.rdl", "Format: PDF", "Region=North", "Year=2026"}, strLines.Take(4).ToArray())
        ' With isDSreq "Y", a connection line follows the parameters, here as the fifth line.
        Assert.StartsWith("p_ConString=Server=localhost;", strLines(4))
    End Sub

    <Fact>
    Public Sub ViewReport_NamesTheFileByTheStoredFormat()
        Dim strTitle As String = "Stock" & NewId()
        ' "WORD" gives a ".doc" name, and with isDSreq Nothing the file has no connection line.
        Assert.EndsWith(strTitle & "U7.doc", New Report().ViewReport("K" & NewId(), AddReport(strTitle, "WORD", Nothing), "U7", {"@Region=North"}))
        Assert.Equal({"Report: /WELNONOReports/Sales.rdl", "Format: WORD", "Region=North"}, File.ReadAllLines(FilePath & strTitle & "U7.doc"))
        ' "EXCEL" gives ".xls"; no parameter array is passed.
        Assert.EndsWith(strTitle & "U7.xls", New Report().ViewReport("K" & NewId(), AddReport(strTitle, "EXCEL", "N"), "U7"))
        Call New Report().ViewReport("K" & NewId(), AddReport(strTitle, "PDF", "Y"), "U7")
        ' With no parameters, the connection line sits at index 2.
        Assert.StartsWith("p_ConString=", File.ReadAllLines(FilePath & strTitle & "U7.PDF")(2))
    End Sub

    <Fact>
    Public Sub ViewReport_UnknownCodeOrUnwritableFileRaises()
        ' A code with no master row raises with exactly this message.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New Report().ViewReport("K" & NewId(), "R" & NewId(), "U7"))
        Assert.Equal("ReportCode is not valid.", ex.Message)
        Dim strTitle As String = "Dir" & NewId()
        ' A directory at the target path makes the write fail, which must surface as an exception.
        Directory.CreateDirectory(FilePath & strTitle & "U7.PDF")
        Assert.ThrowsAny(Of Exception)(Function() New Report().ViewReport("K" & NewId(), AddReport(strTitle, "PDF", "N"), "U7"))
    End Sub

    <Fact>
    Public Sub FnCusEnqRpt_WritesTheReportToTheOutputFolder()
        Dim strTitle As String = "Enq" & NewId()
        Dim strCode As String = AddReport("Any", "PDF", "N")
        ' The name is title plus ".PDF", yet the file records "HTML" and keeps the "@" on
        ' parameters, unlike ViewReport.
        Assert.Equal("\welnono\RegularReports\" & strTitle & ".PDF", New Report().FnCusEnqRpt(1, "K" & NewId(), "RR", strCode, FilePath, strTitle, {"@Region=North"}))
        Assert.Equal({"Report: /WELNONOReports/Sales.rdl", "Format: HTML", "@Region=North"}, File.ReadAllLines(FilePath & strTitle & ".PDF"))
        ' An unknown code returns Nothing here instead of raising.
        Assert.Null(New Report().FnCusEnqRpt(1, "K" & NewId(), "RR", "R" & NewId(), FilePath, strTitle, {"@Region=North"}))
    End Sub
End Class
