' One test a job, through the running site. SiteFixture's current rows: 32 in the area searched, 31 on list 1.
Public Class PageTests
    Implements IClassFixture(Of SiteFixture)

    <Fact>
    Public Sub OpenShowsListsSitesAndToday()
        Dim page As New Browser
        ' List 2 is marked as a folder in the fixture and does not appear. The other lists show as
        ' tree path plus name.
        Assert.Equal({"All Password Lists", "\Infra\Linux", "\Web"}, page.Options("PasswordListComboBox"))
        ' The tool tip holds the description, then a carriage return and the tree path.
        Assert.Contains("title=""Linux hosts" & vbCr & "(Tree Path = \Infra)""", page.Html)
        Assert.Equal({"-- All Site Locations --", "Internal", "Sydney"}, page.Options("Sites"))
        ' The end date picker starts at today in the en-US short date pattern.
        Assert.Contains("value=""" & Date.Today.ToString("d", New Globalization.CultureInfo("en-US")) & """ name=""EndDatePicker""", page.Html)
    End Sub

    <Fact>
    Public Sub SearchShowsMatchingRowsNewestFirstUpToTheMaximum()
        Dim page As New Browser
        ' Only two rows meet every bound, so the maximum of 3 is not reached. row-end (10 Nov
        ' 23:59:59) stays because the end day is taken whole. row-24 is 1 Nov plus 24 hours, the
        ' first second of the begin day. row-late on the 11th and the rows differing in list,
        ' activity, area, platform, instance or site fall out.
        page.Post("SearchButton", "PasswordListComboBox", "1", "ActivityTypeComboBox", "Password Viewed", "Sites", "1", "Platform", "Web",
                  "Instance", "Primary", "BeginDatePicker", "11/2/2026", "EndDatePicker", "11/10/2026", "MaximumRecords", "3")
        Assert.Equal({"row-end", "row-24"}, page.Rows)
        Assert.Contains("<td>11/10/2026 11:59:59 PM</td>", page.Html)
        ' The archive holds only row-archived, on 3 Nov.
        page.Post("SearchButton", "ArchivedData", "True", "PasswordListComboBox", "", "Sites", "", "BeginDatePicker", "")
        Assert.Equal({"row-archived"}, page.Rows)
        ' Site "0" is the internal site, and only row-site carries SiteID 0.
        page.Post("SearchButton", "ArchivedData", "False", "Sites", "0", "Platform", "", "Instance", "")
        Assert.Equal({"row-site"}, page.Rows)
        page.Post("SearchButton", "MaximumRecords", "abc")
        Assert.Contains("alert(""Please enter an Integer for the Maximum Number of records to return"");", page.Html)
    End Sub

    <Fact>
    Public Sub PagerMovesToTheNextPageOfTheSameLimitedSearch()
        Dim page As New Browser
        page.Post("SearchButton", "PasswordListComboBox", "1", "MaximumRecords", "25")
        ' Of the 25 rows the search allows, the first page shows 20, so the second shows 5.
        page.Post("RadGrid1", "__EVENTARGUMENT", "Page$2")
        Assert.Equal(25 - 20, page.Rows.Length)
    End Sub

    <Fact>
    Public Sub GridLayoutActionsSaveThePageSizeForTheNextVisit()
        Dim page As New Browser
        ' The action, then the rows it shows now and on a new visit.
        For Each action In {("10", 10, 10), ("0", 32, 32), ("Save", 32, 10), ("20", 20, 20)}
            page.Post("GridActionsComboBox", "GridActionsComboBox", action.Item1)
            Assert.Contains("displayPopupMessage('Grid Settings Successfully Saved.');", page.Html)
            Assert.Equal(action.Item2, page.Rows.Length)
            Assert.Equal(action.Item3, New Browser().Rows.Length)
        Next
    End Sub

    <Fact>
    Public Sub ExportSendsEveryMatchingRowAsAnExcelWorkbook()
        Dim page As New Browser
        page.Post("SearchButton", "PasswordListComboBox", "1")
        page.Post("ExportButton")
        Assert.Equal("attachment; filename=AuditingReport.xls", page.Response.Content.Headers.ContentDisposition.ToString)
        ' One header row, then all 31 rows of list 1 with no paging.
        Assert.Equal(1 + 31, Regex.Matches(page.Html, "<Row>").Count)
        Assert.Contains("<Data ss:Type=""String"">11/10/2026 11:59:59 PM</Data>", page.Html)
    End Sub

    <Fact>
    Public Sub RowCommandsOpenThePasswordAndItsHistory()
        Dim page As New Browser
        page.Click("View Password")
        Assert.Contains("top.openPasswordWindow('/passwords/shared/editpassword.aspx?FromAuditing=true', 730, 590);", page.Html)
        page.Click("View History")
        Assert.Contains("top.openPasswordWindow('/passwords/shared/viewhistory.aspx?NavFrom=PasswordsPage', 730, 590);", page.Html)
    End Sub

    <Fact>
    Public Sub FilterNarrowsTheRowsKeepsItsValueAndRefusesIllegalStrings()
        Dim page As New Browser
        ' The filter box, menu and button of the third column, PasswordList.
        Dim filter = Function() Regex.Matches(page.Html, "name=""(RadGrid1\$[^""]+)""").Select(Function(m) m.Groups(1).Value).Skip(6).ToArray
        ' The menu is built from FilterMenu.Items, so this counts the functions the page leaves in
        ' it.
        Assert.Equal(11, page.Options(filter()(1)).Length)
        ' "a OR b" is refused, so no filter is set and the first page still shows 20 rows.
        page.Post("", filter()(0), "a OR b", filter()(1), "Contains", filter()(2), "Filter")
        Assert.Equal(20, page.Rows.Length)
        ' "inu" is contained in "Linux", the name of list 3, which only row-list uses.
        page.Post("", filter()(0), "inu", filter()(1), "Contains", filter()(2), "Filter")
        Assert.Equal({"row-list"}, page.Rows)
        Assert.Contains("value=""inu"" name=""" & filter()(0) & """", page.Html)
    End Sub
End Class
