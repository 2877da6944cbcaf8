' Serves an auditing report page that lists audit records for password lists in a Telerik RadGrid,
' filtered by password list, activity type, site, date range, platform, instance, archive choice
' and a record cap. The first page load fills the lookup combo boxes, date cultures and saved grid
' settings. After that, SearchButton_Click and RadGrid1_NeedDataSource run the same query through
' Passwordstate.Audit.QueryAuditing. Grid column filters are kept across rebinds through the
' session key "GridFilter_SharedPasswords": ItemCommand writes it, LoadGridFilterState applies it
' before binding, and DataBound copies its values back into the filter textboxes and then clears
' it.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports System.Web
Imports System.Runtime.Serialization
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Public Class passwords_auditing_default
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Platform As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents Instance As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents ArchivedData As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents MaximumRecords As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Img1 As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents PasswordListComboBox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents ActivityTypeComboBox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents Sites As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents BeginDatePicker As Global.Telerik.Web.UI.RadDatePicker
    Protected WithEvents EndDatePicker As Global.Telerik.Web.UI.RadDatePicker
    Protected WithEvents SearchButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents RadGrid1 As Global.Telerik.Web.UI.RadGrid
    Protected WithEvents ExportButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents GridActionsComboBox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents GridActions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents RadAjaxLoadingPanel1 As Global.Telerik.Web.UI.RadAjaxLoadingPanel
    Protected WithEvents MainPanel As Global.Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm


#Region "Page Load Functions"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Everything below runs once, on the first request. Later postbacks depend on view state
        ' to keep the combo items, cultures and default end date.
        If Page.IsPostBack = False Then
            Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = System.Environment.NewLine + Passwordstate.Common.ReturnCSSStyling()

            Passwordstate.GridSetting.LoadGridSettings("Auditing", Session("ScreenResolution"), RadGrid1)

            ' The user's own culture wins; the session-wide "CultureInfo" is the fallback. Both
            ' date pickers always get the same culture.
            If Session("UserCultureInfo").ToString <> "" Then
                Dim requestedCultureInfo As New System.Globalization.CultureInfo(Session("UserCultureInfo").ToString)
                BeginDatePicker.Culture = requestedCultureInfo
                EndDatePicker.Culture = requestedCultureInfo
            Else
                Dim requestedCultureInfo As New System.Globalization.CultureInfo(Session("CultureInfo").ToString)
                BeginDatePicker.Culture = requestedCultureInfo
                EndDatePicker.Culture = requestedCultureInfo
            End If

            QuerySites()

            Dim passwordLists As System.Data.DataTable = Passwordstate.PasswordList.GetBasicPasswordListInformation()

            Dim counter As Integer = 0
            For Each row As DataRow In passwordLists.Rows
                ' Only rows whose Folder column reads "False" become selectable items, so folders
                ' never appear in the list.
                If row("Folder").ToString = "False" Then
                    Dim i As New RadComboBoxItem
                    ' A root tree path of "\" is not given a second separator. For example, list
                    ' "Web" at root shows as "\Web", while the same list under "\Infra" shows as
                    ' "\Infra\Web".
                    If row("TreePath").ToString = "\" Then
                        i.Text = row("TreePath").ToString & row("PasswordList")
                    Else
                        i.Text = row("TreePath").ToString + "\" & row("PasswordList")
                    End If

                    i.Value = row("PasswordListID")
                    ' Chr(13) puts the tree path on its own line in the tooltip.
                    i.ToolTip = row("Description") & Chr(13) & "(Tree Path = " & row("TreePath").ToString & ")"
                    If row("ImageFileName").ToString = "" Then
                        i.ImageUrl = "~/images/bullet_key.png"
                    Else
                        i.ImageUrl = "/images/LookupImages/" + row("ImageFileName").ToString
                    End If
                    ' Each item is inserted at the running counter, which is the same as
                    ' appending, so items keep the row order until the sort below.
                    PasswordListComboBox.Items.Insert(counter, i)

                    counter += 1
                End If
            Next

            If counter > 0 Then
                PasswordListComboBox.DataBind()

                ' Sorting happens before the "All Password Lists" entry is added, so that entry
                ' stays at index 0 and is not moved by the sort.
                PasswordListComboBox.Sort = RadComboBoxSort.Ascending
                PasswordListComboBox.SortItems()
            End If

            Dim pwdOption As New RadComboBoxItem
            pwdOption.Text = "All Password Lists"
            pwdOption.Value = ""
            pwdOption.Selected = True
            PasswordListComboBox.Items.Insert(0, pwdOption)

            ' Only the end date gets a default value, the current time from the shared helper. The
            ' begin date stays empty, so by default no lower date bound is sent.
            EndDatePicker.SelectedDate = Passwordstate.Common.GetCurrentDateTime

            ' OnInit already assigns the same list on every request. This repeats it on the first
            ' load only.
            GridFilterFunction.IllegalStrings = {" LIKE ", " AND ", " OR ", " NULL ", " IS "}
            RadGrid1.EnableLinqExpressions = False

            ' On a passive node the grid layout actions are turned off, so page-size settings
            ' cannot be changed or saved from there.
            If Session("PassiveNode") = True Then
                GridActionsComboBox.Enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the site filter. Query rows are appended in order, then "-- All Site Locations --"
    ''' goes in at index 0 and "Internal" (value "0") at index 1. The final order is All, Internal,
    ''' then the queried sites, with All preselected.
    ''' </summary>
    Public Sub QuerySites()
        Dim sites As DataTable = Passwordstate.SiteLocation.QuerySiteLocations({""})
        Dim siteCounter As Integer = 0

        For Each row As DataRow In sites.Rows
            Dim i As New RadComboBoxItem
            i.Text = row("SiteLocation").ToString
            i.Value = row("SiteID")
            Me.Sites.Items.Insert(siteCounter, i)

            siteCounter += 1
        Next

        Dim siteOption As New RadComboBoxItem
        siteOption.Text = "-- All Site Locations --"
        siteOption.Value = ""
        siteOption.Selected = True
        Me.Sites.Items.Insert(0, siteOption)

        Dim internalOption As New RadComboBoxItem
        internalOption.Text = "Internal"
        internalOption.Value = "0"
        Me.Sites.Items.Insert(1, internalOption)

        Me.Sites.DataBind()
        sites.Dispose()
    End Sub

    ''' <summary>
    ''' Runs on every request before Load, including postbacks that Page_Load skips, so the grid
    ''' filter check always has its list of rejected substrings.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        GridFilterFunction.IllegalStrings = {" LIKE ", " AND ", " OR ", " NULL ", " IS "}
    End Sub

#End Region

#Region "Grid Events"

    ''' <summary>
    ''' The selected value chooses the action. "0" turns paging off. "Save" keeps the current page
    ''' size and stores that. Any other value is taken as a page size and converted implicitly, so a
    ''' non-numeric value would throw here.
    ''' </summary>
    Protected Sub GridActionsComboBox_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles GridActionsComboBox.SelectedIndexChanged
        Dim pageSize As String = GridActionsComboBox.SelectedValue

        Select Case pageSize
            Case "0"
                RadGrid1.AllowPaging = False
            Case "Save"
                pageSize = RadGrid1.PageSize
            Case Else
                RadGrid1.AllowPaging = True
                RadGrid1.PageSize = pageSize
        End Select

        ' The value saved is the combo value itself, or the current page size for "Save". For "0"
        ' the saved value is "0", which is the marker for paging being off.
        Passwordstate.GridSetting.SaveGridSettings("Auditing", Session("ScreenResolution"), RadGrid1, pageSize)

        RadGrid1.CurrentPageIndex = 0
        RadGrid1.Rebind()

        ' Resets the combo to its placeholder text so the same action can be picked again and
        ' still raise SelectedIndexChanged.
        GridActionsComboBox.SelectedValue = "Grid Layout Actions..."

        Dim script As String = "displayPopupMessage('Grid Settings Successfully Saved.');"
        ScriptManager.RegisterStartupScript(Me, Me.GetType, "runJavaScript", script, True)
    End Sub

    ''' <summary>
    ''' Exports every filtered row, not just the current page, as ExcelML data without grid chrome,
    ''' and keeps the columns' format strings such as the culture-based AuditDate pattern.
    ''' </summary>
    Protected Sub ExportButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportButton.Click
        RadGrid1.AllowFilteringByColumn = True
        RadGrid1.ExportSettings.FileName = "AuditingReport"
        RadGrid1.ExportSettings.Excel.Format = GridExcelExportFormat.ExcelML
        RadGrid1.ExportSettings.IgnorePaging = True
        RadGrid1.ExportSettings.ExportOnlyData = True
        RadGrid1.ExportSettings.OpenInNewWindow = True
        RadGrid1.ExportSettings.SuppressColumnDataFormatStrings = False
        RadGrid1.MasterTableView.RequiresBinding = False
        RadGrid1.MasterTableView.ExportToExcel()
    End Sub

    Protected Sub RadGrid1_ItemCommand(ByVal source As Object, ByVal e As Telerik.Web.UI.GridCommandEventArgs) Handles RadGrid1.ItemCommand
        ' Stores the master table's current filter expression so that LoadGridFilterState can
        ' apply it again on the next bind.
        If e.CommandName = RadGrid.FilterCommandName Then SaveGridFilterState()

        If e.CommandName = "ViewPasswordFromAuditing" Then
            ' The command argument holds two IDs joined by "¿". For example, "15¿3" gives
            ' PasswordID "15" and PasswordListID "3". An argument without the separator would fail
            ' on ids(1).
            Dim ids() As String = e.CommandArgument.ToString.Split("¿"c)
            Session("PasswordID") = ids(0)
            Session("PasswordListID") = ids(1)

            ' The IDs go through session, not the URL. The script opens the window through the top
            ' frame, and the same "OpenWindow" key is used for both commands.
            Dim script As String = "top.openPasswordWindow('/passwords/shared/editpassword.aspx?FromAuditing=true', 730, 590);"
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "OpenWindow", script, True)
        End If

        If e.CommandName = "ViewHistoryFromAuditing" Then
            Dim ids() As String = e.CommandArgument.ToString.Split("¿"c)
            Session("PasswordID") = ids(0)
            Session("PasswordListID") = ids(1)

            Dim script As String = "top.openPasswordWindow('/passwords/shared/viewhistory.aspx?NavFrom=PasswordsPage', 730, 590);"
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "OpenWindow", script, True)
        End If
    End Sub

    ''' <summary>
    ''' Both this handler and NeedDataSource build the same query from the same controls. A change
    ''' to the filter arguments has to be made in both places.
    ''' </summary>
    Protected Sub SearchButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SearchButton.Click
        Try
            ' The parse is only a check. The raw text is what reaches the query, and a
            ' parse failure lands in the Catch below.
            Int32.Parse(MaximumRecords.Text)

            Dim passwordListID As String = ""
            Dim activityType As String = ""
            Dim beginDate As Object = Nothing
            Dim endDate As Object = Nothing

            passwordListID = PasswordListComboBox.SelectedValue
            activityType = ActivityTypeComboBox.SelectedValue

            If BeginDatePicker.IsEmpty = False Then
                ' Dates are sent as eight digits in year, month, day order, independent of the
                ' picker culture. An empty picker leaves the bound as Nothing.
                beginDate = BeginDatePicker.SelectedDate.Value.ToString("yyyyMMdd")
            End If
            If EndDatePicker.IsEmpty = False Then
                endDate = EndDatePicker.SelectedDate.Value.ToString("yyyyMMdd")
            End If

            RadGrid1.CurrentPageIndex = 0
            ' The literal "Password Lists" and the empty second argument are passed the same way
            ' in NeedDataSource. The record cap is passed as the raw textbox text.
            RadGrid1.DataSource = Passwordstate.Audit.QueryAuditing(passwordListID, "", activityType, beginDate, endDate, "Password Lists", Platform.SelectedValue, Instance.SelectedValue, MaximumRecords.Text, Sites.SelectedValue, ArchivedData.SelectedValue)

            Dim AuditDate As GridBoundColumn = CType(RadGrid1.Columns.FindByUniqueName("AuditDate"), GridBoundColumn)
            If Session("UserCultureInfo").ToString <> "" Then
                Dim dItemFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("UserCultureInfo").ToString, False).DateTimeFormat
                ' The display format is the culture's short date followed by its long time. For
                ' example, en-US gives "{0:M/d/yyyy h:mm:ss tt}". The False argument makes
                ' CultureInfo ignore user overrides of that culture.
                AuditDate.DataFormatString = String.Concat("{0:", dItemFormatInfo.ShortDatePattern, " ", dItemFormatInfo.LongTimePattern, "}")
            Else
                Dim dItemFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString, False).DateTimeFormat
                AuditDate.DataFormatString = String.Concat("{0:", dItemFormatInfo.ShortDatePattern, " ", dItemFormatInfo.LongTimePattern, "}")
            End If

            ' Rebind raises NeedDataSource, which runs the query and sets the date format again
            ' before the rows are bound.
            RadGrid1.Rebind()

            LoadGridFilterState()

        Catch ex As Exception When Not Integer.TryParse(MaximumRecords.Text, 0)
            RadAjaxManager1.Alert("Please enter an Integer for the Maximum Number of records to return")
        End Try
    End Sub

    ''' <summary>
    ''' Runs whenever the grid needs data, such as on paging, sorting, filtering or Rebind. It
    ''' applies the session filter expression each time before the grid binds.
    ''' </summary>
    Protected Sub RadGrid1_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        Try
            Int32.Parse(MaximumRecords.Text)

            Dim passwordListID As String = ""
            Dim activityType As String = ""
            Dim beginDate As Object = Nothing
            Dim endDate As Object = Nothing

            passwordListID = PasswordListComboBox.SelectedValue
            activityType = ActivityTypeComboBox.SelectedValue

            If BeginDatePicker.IsEmpty = False Then
                beginDate = BeginDatePicker.SelectedDate.Value.ToString("yyyyMMdd")
            End If
            If EndDatePicker.IsEmpty = False Then
                endDate = EndDatePicker.SelectedDate.Value.ToString("yyyyMMdd")
            End If

            Dim SqlDataTable As DataTable
            SqlDataTable = Passwordstate.Audit.QueryAuditing(passwordListID, "", activityType, beginDate, endDate, "Password Lists", Platform.SelectedValue, Instance.SelectedValue, MaximumRecords.Text, Sites.SelectedValue, ArchivedData.SelectedValue)

            RadGrid1.DataSource = SqlDataTable
            SqlDataTable.Dispose()
            SqlDataTable = Nothing

            Dim AuditDate As GridBoundColumn = CType(RadGrid1.Columns.FindByUniqueName("AuditDate"), GridBoundColumn)
            If Session("UserCultureInfo").ToString <> "" Then
                Dim dItemFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("UserCultureInfo").ToString, False).DateTimeFormat
                AuditDate.DataFormatString = String.Concat("{0:", dItemFormatInfo.ShortDatePattern, " ", dItemFormatInfo.LongTimePattern, "}")
            Else
                Dim dItemFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString, False).DateTimeFormat
                AuditDate.DataFormatString = String.Concat("{0:", dItemFormatInfo.ShortDatePattern, " ", dItemFormatInfo.LongTimePattern, "}")
            End If

            LoadGridFilterState()

        Catch ex As Exception When Not Integer.TryParse(MaximumRecords.Text, 0)
            RadAjaxManager1.Alert("Please enter an Integer for the Maximum Number of records to return")
        End Try
    End Sub

    ''' <summary>
    ''' Trims the column filter menu to the eleven options named in the condition. The index moves
    ''' forward only when an item is kept, because RemoveAt shifts the next item into the current
    ''' slot. For example, with [NoFilter, Between, Contains], Between is removed and Contains, now
    ''' at index 1, is checked next.
    ''' </summary>
    Private Sub RadGrid1_Init(ByVal sender As Object, ByVal e As EventArgs) Handles RadGrid1.Init

        Dim rm As GridFilterMenu = RadGrid1.FilterMenu
        Dim i As Integer = 0
        While i < rm.Items.Count

            If rm.Items(i).Text = "NoFilter" Or rm.Items(i).Text = "Contains" Or rm.Items(i).Text = "DoesNotContain" Or rm.Items(i).Text = "StartsWith" Or rm.Items(i).Text = "EndsWith" Or rm.Items(i).Text = "EqualTo" Or rm.Items(i).Text = "NotEqualTo" Or rm.Items(i).Text = "GreaterThan" Or _
                rm.Items(i).Text = "LessThan" Or rm.Items(i).Text = "GreaterThanOrEqualTo" Or rm.Items(i).Text = "LessThanOrEqualTo" Then
                i = i + 1
            Else
                rm.Items.RemoveAt(i)
            End If

        End While

    End Sub

    Protected Sub RadGrid1_DataBound(sender As Object, e As EventArgs) Handles RadGrid1.DataBound
        ' Only repopulates when a filter is still pending in session. PopulateFilterBoxes clears
        ' the key, so later binds skip this until ItemCommand saves a new filter.
        If Session("GridFilter_SharedPasswords") <> "" Then
            PopulateFilterBoxes()
        End If

    End Sub

    Private Sub SaveGridFilterState()
        Session("GridFilter_SharedPasswords") = RadGrid1.MasterTableView.FilterExpression
    End Sub

    Private Sub LoadGridFilterState()
        ' An empty session value leaves whatever filter expression the grid already has.
        If Session("GridFilter_SharedPasswords") <> "" Then
            RadGrid1.MasterTableView.FilterExpression = Session("GridFilter_SharedPasswords")
        End If
    End Sub

    ''' <summary>
    ''' Reverses a filter expression into the textbox values shown in the filter row, so the user
    ''' sees the terms the grid is filtering by.
    ''' </summary>
    Private Sub PopulateFilterBoxes()

        Const FilterDelimiter As String = " AND "
        Dim MasterTable As GridTableView = RadGrid1.MasterTableView

        ' Get filtering items in the current page
        Dim FilterItem As GridFilteringItem = TryCast(MasterTable.GetItems(GridItemType.FilteringItem)(0), GridFilteringItem)

        ' Get filter expression
        Dim completeFilterString As String = Session("GridFilter_SharedPasswords")

        ' Split filter expression by " AND " delimiter
        ' Note: This will only work when each individual filter condition is enclosed in square brackets.
        Dim fieldFilters As String() = completeFilterString.Split({FilterDelimiter}, StringSplitOptions.RemoveEmptyEntries)

        For Each fieldFilter As String In fieldFilters
            ' For each filter condition, extract the columname and the filtered value
            ' Note: This will only work when both values are enclosed in single quotes &
            ' the column name is enclosed in square brackets

            Const FilterFieldPattern As String = "\[(.+)\] .* \'\%(.+)\%'"
            ' For a condition such as "([Title] LIKE '%abc%')", group 1 is "Title" and group 2 is
            ' "abc". A condition without the '%...%' form does not match, and both groups come
            ' back empty.
            Dim match As Match = Regex.Match(fieldFilter, FilterFieldPattern)
            Dim filteredFieldName As String = match.Groups(1).Value
            Dim filteredValue As String = match.Groups(2).Value

            ' Find the column that is being filtered
            Dim column As GridTemplateColumn = Nothing
            For Each radColumn As GridColumn In RadGrid1.Columns

                ' Only template columns are matched, so filter values for other column types are
                ' not written back into their textboxes.
                If Not TypeOf radColumn Is GridTemplateColumn Then
                    Continue For
                End If

                Dim templateColumn As GridTemplateColumn = CType(radColumn, GridTemplateColumn)

                If filteredFieldName.Equals(templateColumn.DataField) Then
                    column = templateColumn
                    Exit For
                End If

            Next

            If column Is Nothing Then
                Continue For
            End If

            ' Get the filter textbox
            Dim filterCell As TableCell = FilterItem(column.UniqueName)
            ' Expects the filter cell's first control to be the column's filter TextBox.
            Dim filterTextBox As TextBox = CType(filterCell.Controls(0), TextBox)

            ' Set the filtered value inside the textbox
            filterTextBox.Text = filteredValue
        Next

        ' Clearing the key makes the repopulation run once per saved filter. The grid's own
        ' FilterExpression is not changed here.
        Session("GridFilter_SharedPasswords") = ""

    End Sub

#End Region

End Class
