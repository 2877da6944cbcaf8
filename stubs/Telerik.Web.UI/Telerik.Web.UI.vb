' Stand-in for the commercial Telerik.Web.UI suite, which no registry serves: System.Web's own controls, with
' full postbacks in place of AJAX.
Namespace Telerik.Web.UI

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadCodeBlock
        Inherits PlaceHolder
    End Class

    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    Public Class RadAjaxLoadingPanel
        Inherits Panel
    End Class

    Public Class RadAjaxManager
        Inherits Control

        ' Shows the text in an alert once the page has loaded.
        Public Sub Alert(text As String)
            Page.ClientScript.RegisterStartupScript(GetType(RadAjaxManager), "alert", "alert(" & HttpUtility.JavaScriptStringEncode(text, True) & ");", True)
        End Sub
    End Class

    Public Class RadComboBox
        Inherits DropDownList

        Public Shadows Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)
        Public Property Sort As RadComboBoxSort

        Public Sub SortItems()
            If Sort <> RadComboBoxSort.Ascending Then Return
            Dim sorted = Items.Cast(Of ListItem).OrderBy(Function(i) i.Text).ToArray
            Items.Clear()
            Items.AddRange(sorted)
        End Sub

        ' Mono's DropDownList renders no disabled attribute.
        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            If Not Enabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
            MyBase.AddAttributesToRender(writer)
        End Sub

        Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs)
        End Sub

        ' ListItems keep no attributes across postbacks, so the tool tips are kept here.
        Protected Overrides Function SaveViewState() As Object
            ViewState("ToolTips") = Items.Cast(Of ListItem).Select(Function(i) i.Attributes("title")).ToArray
            Return MyBase.SaveViewState()
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            MyBase.LoadViewState(savedState)
            Dim toolTips As String() = ViewState("ToolTips")
            For i = 0 To toolTips.Length - 1
                Items(i).Attributes("title") = toolTips(i)
            Next
        End Sub
    End Class

    ' An item made by code; RadComboBox.Items takes it as a ListItem.
    Public Class RadComboBoxItem
        Public Property Text As String
        Public Property Value As String
        Public Property ToolTip As String
        Public Property ImageUrl As String
        Public Property Selected As Boolean

        Public Shared Widening Operator CType(item As RadComboBoxItem) As ListItem
            ' ImageUrl is dropped in this stub, so the item shows no image, unlike Telerik's
            ' RadComboBoxItem, which renders it.
            Dim listItem As New ListItem(item.Text, item.Value) With {.Selected = item.Selected}
            listItem.Attributes("title") = item.ToolTip
            Return listItem
        End Operator
    End Class

    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs
    End Class

    Public Enum RadComboBoxSort
        None
        Ascending
    End Enum

    ' Holds the date in its culture's short date pattern.
    Public Class RadDatePicker
        Inherits TextBox

        Public Property Culture As CultureInfo
            Get
                Return New CultureInfo(If(CStr(ViewState("Culture")), CultureInfo.CurrentCulture.Name))
            End Get
            Set(value As CultureInfo)
                ViewState("Culture") = value.Name
            End Set
        End Property

        Public Property SelectedDate As Date?
            Get
                Dim value As Date
                If Date.TryParse(Text, Culture, DateTimeStyles.None, value) Then Return value
                Return Nothing
            End Get
            Set(value As Date?)
                Text = If(value.HasValue, value.Value.ToString("d", Culture), "")
            End Set
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Not SelectedDate.HasValue
            End Get
        End Property
    End Class

    Public Class RadGrid
        Inherits GridView

        Public Const FilterCommandName As String = "Filter"
        ' Each filter function's condition on a column, after "([DataField] ".
        Private Shared ReadOnly FilterPatterns As New Dictionary(Of String, String) From {
            {"Contains", "LIKE '%{0}%'"}, {"DoesNotContain", "NOT LIKE '%{0}%'"}, {"StartsWith", "LIKE '{0}%'"}, {"EndsWith", "LIKE '%{0}'"},
            {"EqualTo", "= '{0}'"}, {"NotEqualTo", "<> '{0}'"}, {"GreaterThan", "> '{0}'"}, {"LessThan", "< '{0}'"},
            {"GreaterThanOrEqualTo", ">= '{0}'"}, {"LessThanOrEqualTo", "<= '{0}'"}}

        Public Event NeedDataSource(source As Object, e As GridNeedDataSourceEventArgs)
        Public Event ItemCommand(source As Object, e As GridCommandEventArgs)

        Public ReadOnly Property FilterMenu As New GridFilterMenu
        Public ReadOnly Property ExportSettings As New GridExportSettings
        Public ReadOnly Property MasterTableView As New GridTableView With {.Grid = Me}
        Public Property AllowFilteringByColumn As Boolean
        Public Property EnableLinqExpressions As Boolean

        Public Sub New()
            ShowHeaderWhenEmpty = True
        End Sub

        Public Property CurrentPageIndex As Integer
            Get
                Return PageIndex
            End Get
            Set(value As Integer)
                PageIndex = value
            End Set
        End Property

        Protected Overrides Function SaveViewState() As Object
            ViewState("FilterExpression") = MasterTableView.FilterExpression
            Return MyBase.SaveViewState()
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            MyBase.LoadViewState(savedState)
            MasterTableView.FilterExpression = ViewState("FilterExpression")
        End Sub

        Public Sub Rebind()
            RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs)
            DataBind()
        End Sub

        ' The first visit binds the grid, after the page's Load; postbacks rebuild its rows from view state
        ' unless it is rebound.
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If Not Page.IsPostBack Then Rebind()
        End Sub

        Private Function FilteredRows(view As DataView) As List(Of DataRowView)
            If view Is Nothing Then Return New List(Of DataRowView)
            Return New DataView(view.Table) With {.RowFilter = MasterTableView.FilterExpression}.Cast(Of DataRowView).ToList
        End Function

        Protected Overrides Sub PerformDataBinding(data As IEnumerable)
            MyBase.PerformDataBinding(FilteredRows(CType(data, DataView)))
        End Sub

        ' Puts a row of filter boxes, menus and buttons under the header.
        Protected Overrides Function CreateChildControls(dataSource As IEnumerable, dataBinding As Boolean) As Integer
            Dim count = MyBase.CreateChildControls(dataSource, dataBinding)
            If Not AllowFilteringByColumn Then Return count
            Dim filterItem As New GridFilteringItem
            HeaderRow.Parent.Controls.AddAt(1, filterItem)
            For Each column As GridColumn In Columns
                Dim cell As New TableCell
                filterItem.Cells.Add(cell)
                If column.DataField = "" Then Continue For
                Dim menu As New DropDownList
                For Each item As ListItem In FilterMenu.Items
                    menu.Items.Add(item.Text)
                Next
                cell.Controls.Add(New TextBox)
                cell.Controls.Add(menu)
                cell.Controls.Add(New Button With {.Text = "Filter", .CommandName = FilterCommandName})
            Next
            Return count
        End Function

        ' A condition for each filter box with a value; Nothing when a value holds an illegal string.
        Private Function FilterFromRow() As String
            Dim filterItem = CType(MasterTableView.GetItems(GridItemType.FilteringItem)(0), GridFilteringItem)
            Dim conditions As New List(Of String)
            For Each column As GridColumn In Columns
                Dim cell = filterItem(column.UniqueName)
                If cell.Controls.Count = 0 Then Continue For
                Dim value = CType(cell.Controls(0), TextBox).Text
                Dim chosen = CType(cell.Controls(1), DropDownList).SelectedValue
                If GridFilterFunction.IllegalStrings.Any(Function(s) value.IndexOf(s, StringComparison.OrdinalIgnoreCase) >= 0) Then Return Nothing
                If value <> "" AndAlso FilterPatterns.ContainsKey(chosen) Then conditions.Add("([" & column.DataField & "] " & String.Format(FilterPatterns(chosen), value.Replace("'", "''")) & ")")
            Next
            Return String.Join(" AND ", conditions)
        End Function

        Protected Overrides Sub OnRowCommand(e As GridViewCommandEventArgs)
            If e.CommandName = FilterCommandName Then
                Dim expression = FilterFromRow()
                If expression Is Nothing Then Return
                MasterTableView.FilterExpression = expression
                PageIndex = 0
            End If
            RaiseEvent ItemCommand(Me, New GridCommandEventArgs(e))
            If e.CommandName = FilterCommandName Then Rebind()
        End Sub

        Protected Overrides Sub OnPageIndexChanging(e As GridViewPageEventArgs)
            PageIndex = e.NewPageIndex
            Rebind()
        End Sub

        ' Sends the rows as an ExcelML workbook: a row of header texts, then the values.
        Friend Sub ExportToExcel()
            RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs)
            Dim rows = FilteredRows(CType(DataSource, DataTable).DefaultView)
            If AllowPaging AndAlso Not ExportSettings.IgnorePaging Then rows = rows.Skip(PageIndex * PageSize).Take(PageSize).ToList
            Dim exported = Columns.OfType(Of GridColumn).Where(Function(c) c.DataField <> "").ToList
            Dim text = Function(column As GridColumn, value As Object) If(TypeOf column Is GridBoundColumn AndAlso Not ExportSettings.SuppressColumnDataFormatStrings,
                CType(column, GridBoundColumn).Format(value), Convert.ToString(value))
            Dim workbook =
                <?xml version="1.0"?>
                <Workbook>
                    <Worksheet ss:Name=<%= ExportSettings.FileName %>>
                        <Table>
                            <Row><%= From c In exported Select <Cell><Data ss:Type="String"><%= CType(c, DataControlField).HeaderText %></Data></Cell> %></Row>
                            <%= From row In rows Select
                                <Row><%= From c In exported Select <Cell><Data ss:Type="String"><%= text(c, row(c.DataField)) %></Data></Cell> %></Row> %>
                        </Table>
                    </Worksheet>
                </Workbook>
            With Page.Response
                .Clear()
                .ContentType = "application/vnd.ms-excel"
                .AddHeader("Content-Disposition", If(ExportSettings.OpenInNewWindow, "attachment", "inline") & "; filename=" & ExportSettings.FileName & ".xls")
                workbook.Save(.Output)
                .End()
            End With
        End Sub
    End Class

    Public Class GridTableView
        Friend Grid As RadGrid
        Public Property RequiresBinding As Boolean

        ' In DataTable filter syntax; the grid keeps it in its view state.
        Public Property FilterExpression As String = ""

        Public Function GetItems(itemType As GridItemType) As TableRow()
            ' itemType is ignored in this stub, which always returns the filter rows under the
            ' header. Telerik returns the items of the type asked for.
            Return Grid.HeaderRow.Parent.Controls.OfType(Of GridFilteringItem).ToArray
        End Function

        Public Sub ExportToExcel()
            Grid.ExportToExcel()
        End Sub
    End Class

    Public Interface GridColumn
        Property DataField As String
        Property UniqueName As String
    End Interface

    Public Class GridBoundColumn
        Inherits BoundField
        Implements GridColumn

        Public Property UniqueName As String Implements GridColumn.UniqueName

        ' The value as the cells show it.
        Friend Function Format(value As Object) As String
            Return FormatDataValue(value, False)
        End Function

        Public Overrides Property DataField As String Implements GridColumn.DataField
            Get
                Return MyBase.DataField
            End Get
            Set(value As String)
                MyBase.DataField = value
            End Set
        End Property
    End Class

    Public Class GridTemplateColumn
        Inherits TemplateField
        Implements GridColumn

        Public Property DataField As String = "" Implements GridColumn.DataField
        Public Property UniqueName As String Implements GridColumn.UniqueName
    End Class

    Public Module GridColumns
        <Extension>
        Public Function FindByUniqueName(columns As DataControlFieldCollection, uniqueName As String) As GridColumn
            Return columns.OfType(Of GridColumn).FirstOrDefault(Function(c) c.UniqueName = uniqueName)
        End Function
    End Module

    Public Class GridFilteringItem
        Inherits GridViewRow

        Friend Sub New()
            MyBase.New(-1, -1, DataControlRowType.Header, DataControlRowState.Normal)
        End Sub

        Default Public ReadOnly Property Item(uniqueName As String) As TableCell
            Get
                Dim columns = CType(NamingContainer, RadGrid).Columns
                Return Cells(columns.IndexOf(columns.FindByUniqueName(uniqueName)))
            End Get
        End Property
    End Class

    Public Enum GridItemType
        FilteringItem
    End Enum

    Public Class GridFilterMenu
        Public ReadOnly Property Items As New ListItemCollection

        Public Sub New()
            For Each name In "NoFilter Contains DoesNotContain StartsWith EndsWith EqualTo NotEqualTo GreaterThan LessThan GreaterThanOrEqualTo LessThanOrEqualTo Between NotBetween IsEmpty NotIsEmpty IsNull NotIsNull".Split(" "c)
                Items.Add(name)
            Next
        End Sub
    End Class

    Public Class GridFilterFunction
        ''' <summary>
        ''' The list starts empty in this stub, so no filter value is refused until the page fills
        ''' it. Telerik's GridFilterFunction.IllegalStrings starts with a default list of its own.
        ''' </summary>
        Public Shared IllegalStrings As String() = {}
    End Class

    Public Class GridExportSettings
        Public Property FileName As String
        Public ReadOnly Property Excel As New GridExcelSettings
        Public Property IgnorePaging As Boolean
        ''' <summary>
        ''' ExportOnlyData is stored but never read by this stub's export. In Telerik it leaves
        ''' controls and formatting out of the exported file.
        ''' </summary>
        Public Property ExportOnlyData As Boolean
        Public Property OpenInNewWindow As Boolean
        Public Property SuppressColumnDataFormatStrings As Boolean
    End Class

    Public Class GridExcelSettings
        Public Property Format As GridExcelExportFormat
    End Class

    Public Enum GridExcelExportFormat
        ExcelML
    End Enum

    Public Class GridNeedDataSourceEventArgs
        Inherits EventArgs
    End Class

    Public Class GridCommandEventArgs
        Inherits CommandEventArgs

        Public Sub New(e As CommandEventArgs)
            MyBase.New(e)
        End Sub
    End Class

End Namespace
