''' <summary>
''' One test for each job of FA_OPMarking.aspx, against the site that start.sh serves on the seed
''' data: Blood Test (P1) has 14 lines, D01-D03 mapped; X-Ray Chest (P2) has only mapped lines; ECG
''' Routine (P3) has none; Urine Culture (P4) has 12 lines, D01-D10 mapped, and is the one saved to.
''' </summary>
Public Class PageTests

    ''' <summary>
    ''' Each call starts a new signed-in Browser, so its session is fresh. It chooses the procedure
    ''' through the hidden field and the OK postback, then optionally posts a filter button.
    ''' </summary>
    Private Shared Function Opened(ByVal procedure As String, Optional ByVal filter As String = Nothing) As Browser
        Dim b As New Browser()
        b.Open("/FA_OPMarking.aspx")
        b.PostBack("counterok", ("txtSelProc", procedure))
        If filter IsNot Nothing Then b.PostBack(filter)
        Return b
    End Function

    <Fact>
    Public Sub SignInThenProceduresListed()
        Dim guest As New Browser(False)
        guest.Open("/FA_OPMarking.aspx")
        ' Without a session the page redirects. Url is the final request URI after the redirect is
        ' followed.
        Assert.Equal("/stubs/Login.aspx", guest.Url.AbsolutePath)

        Dim b As New Browser()
        Assert.Equal("/FA_OPMarking.aspx", b.Url.AbsolutePath)
        ' The options are in alphabetical order, as GetProcedures sorts by description.
        Dim options = Regex.Matches(b.Html, "<option[^>]*>([^<]*)</option>").Select(Function(m) m.Groups(1).Value)
        Assert.Equal({"--Select Procedure--", "Blood Test", "ECG Routine", "Urine Culture", "X-Ray Chest"}, options)
    End Sub

    <Fact>
    Public Sub OkShowsCountsAndLines()
        Dim b As Browser = Opened("P1")
        ' Pending is 14 lines minus the 3 mapped ones, so it is 11.
        Assert.Equal({"11", "3", "14"}, {b.Value("btnMarkPending"), b.Value("btnMarked"), b.Value("btnTotal")})
        ' The grid shows ten rows a page, so P1 starts at D01-D10.
        Assert.Equal("D01,D02,D03,D04,D05,D06,D07,D08,D09,D10", b.Lines())
        b.PostBack("btnMarked")
        ' Pressing OK again after Marked brings back all lines, as page 2 below shows D11-D14.
        b.PostBack("counterok", ("txtSelProc", "P1"))
        b.PostBack("grdMarking|Page$2")
        Assert.Equal("D11,D12,D13,D14", b.Lines())
        ' Choosing another procedure returns the grid to its first page.
        b.PostBack("counterok", ("txtSelProc", "P4"))
        Assert.Equal("D01,D02,D03,D04,D05,D06,D07,D08,D09,D10", b.Lines())

        b.PostBack("counterok", ("txtSelProc", "P2"))
        ' With no pending lines, the page answers with a script that clicks Total.
        Assert.Contains("$('#btnTotal').trigger('click')", b.Html)
        b.PostBack("btnTotal")
        Assert.Contains("SetVisibility('T')", b.Html)

        b.PostBack("counterok", ("txtSelProc", "P3"))
        Assert.Contains("ShowError('Warning','No data Found')", b.Html)
        Assert.Equal("", b.Lines())
    End Sub

    <Fact>
    Public Sub FiltersShowTheirOwnLines()
        Dim b As Browser = Opened("P1", "btnMarkPending")
        ' These are 10 of P1's 11 pending lines; D14 falls on page 2.
        Assert.Equal("D04,D05,D06,D07,D08,D09,D10,D11,D12,D13", b.Lines())
        b.PostBack("btnMarked")
        Assert.Equal("D01,D02,D03", b.Lines())
        Assert.Equal("Lab Income", b.Value("txtAccount_0"))
        b.PostBack("btnTotal")
        Assert.Equal("D01,D02,D03,D04,D05,D06,D07,D08,D09,D10", b.Lines())
    End Sub

    <Fact>
    Public Sub SearchNarrowsTheFilterAndClearRestores()
        Dim b As Browser = Opened("P1", "btnMarkPending")
        ' The search is case-insensitive within the pending filter. Its six even-numbered matches
        ' fit on one page, D14 included.
        b.PostBack("btnView", ("txtSearch", "CARDIOLOGY"))
        Assert.Equal("D04,D06,D08,D10,D12,D14", b.Lines())
        b.PostBack("btnClear")
        Assert.Equal("D04,D05,D06,D07,D08,D09,D10,D11,D12,D13", b.Lines())

        b = Opened("P4", "btnTotal")
        b.PostBack("grdMarking|Page$2")
        ' Searching from page 2 returns to the first page.
        b.PostBack("btnView", ("txtSearch", "Microbiology"))
        Assert.Equal("D01,D02,D03,D04,D05,D06,D07,D08,D09,D10", b.Lines())
    End Sub

    <Fact>
    Public Sub PagingKeepsTheFilter()
        Dim b As Browser = Opened("P1")
        b.PostBack("grdMarking|Page$2")
        Assert.Equal("D11,D12,D13,D14", b.Lines())
        b.PostBack("btnMarkPending")
        b.PostBack("grdMarking|Page$2")
        Assert.Equal("D14", b.Lines())
    End Sub

    <Fact>
    Public Sub SaveMapsTheLineAndShowsTheMappedLines()
        Dim b As Browser = Opened("P4", "btnMarkPending")
        b.PostBack("btSave")
        ' Saving the pending lines with no account entered ends in the error message.
        Assert.Contains("ShowError('Error','There is an Error')", b.Html)

        b.PostBack("btnTotal")
        b.PostBack("grdMarking|Page$2")
        Assert.Equal("D11,D12", b.Lines())
        ' Only D11, the first row of page 2, gets accounts. The hidden fields carry the numeric
        ' codes that the save converts with CInt.
        b.PostBack("btSave", ("txtAccount_0", "Lab Income"), ("hdnAccCode_0", "101"),
                   ("txtDiscAccount_0", "Staff Discount"), ("hdndiscAccCode_0", "202"))
        Assert.Contains("ShowError('Info','Data Saved Successfully')", b.Html)
        ' After the save, D12 is the only pending line: 1 pending, 11 mapped, 12 in all. The grid
        ' then shows the mapped lines from page 1.
        Assert.Equal({"1", "11", "12"}, {b.Value("btnMarkPending"), b.Value("btnMarked"), b.Value("btnTotal")})
        Assert.Equal("D01,D02,D03,D04,D05,D06,D07,D08,D09,D10", b.Lines())
        b.PostBack("grdMarking|Page$2")
        Assert.Equal("D11", b.Lines())
        Assert.Equal("Staff Discount", b.Value("txtDiscAccount_0"))
    End Sub

    <Fact>
    Public Sub LoadAjaxListsMatchesInTheirOwnCase()
        Dim b As New Browser()
        ' The match is highlighted in the account's own case: the filter "INC" marks "Inc".
        Assert.Contains("Lab <span style='color:red'>Inc</span>ome</a>", b.LoadAjax("{""Type"":""Account"",""sFilter"":""INC"",""CtrlId"":""t""}"))
        Assert.Contains("SelectProcedure('Blood Test','P1', 'OU1', 't');""><span>Bl</span>ood Test", b.LoadAjax("{""Type"":""Proc"",""sFilter"":""bl"",""CtrlId"":""t""}"))
        Assert.Contains("No Data Found", b.LoadAjax("{""Type"":""Account"",""sFilter"":""zzz"",""CtrlId"":""t""}"))
        Assert.Equal("", b.LoadAjax("{""Type"":""Other"",""sFilter"":"""",""CtrlId"":""t""}"))
        ' A request without sFilter and CtrlId answers "Error Happens" and logs the failure. The
        ' log path climbs from the test output folder to src/App_Data.
        Assert.Equal("Error Happens", b.LoadAjax("{""Type"":""Proc""}"))
        Dim log As String = IO.Path.Combine(AppContext.BaseDirectory, "../../../../src/App_Data/fa.log")
        Assert.Contains("Failed to LoadAjax", IO.File.ReadAllText(log))
        ' Without sign-in, the page method answers with a session-expired message instead of
        ' results.
        Assert.Contains("Session Expired", New Browser(False).LoadAjax("{""Type"":""Proc"",""sFilter"":""bl"",""CtrlId"":""t""}"))
    End Sub
End Class
