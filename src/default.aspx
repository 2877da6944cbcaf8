<%@ Page Inherits="passwords_auditing_default" AutoEventWireup="false" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<title>Auditing</title>
<asp:Literal ID="litHead" runat="server" />
<telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
<script type="text/javascript">
    function displayPopupMessage(text) { alert(text); }
    function openPasswordWindow(url, width, height) { window.open(url, '_blank', 'width=' + width + ',height=' + height); }
</script>
</telerik:RadCodeBlock>
</head>
<body>
<form id="form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
<telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server" />
<telerik:RadAjaxPanel ID="MainPanel" runat="server">
<h3><asp:Image ID="Image2" runat="server" ImageUrl="~/images/bullet_key.png" /> Auditing</h3>
<div>Password List <telerik:RadComboBox ID="PasswordListComboBox" runat="server" /></div>
<div>Activity Type <telerik:RadComboBox ID="ActivityTypeComboBox" runat="server"><Items>
    <asp:ListItem Text="All Activity Types" Value="" />
    <asp:ListItem>Password Viewed</asp:ListItem>
    <asp:ListItem>Password Updated</asp:ListItem>
    <asp:ListItem>Password Copied</asp:ListItem>
</Items></telerik:RadComboBox></div>
<div>Site Location <telerik:RadComboBox ID="Sites" runat="server" /></div>
<div>Begin Date <telerik:RadDatePicker ID="BeginDatePicker" runat="server" /></div>
<div>End Date <telerik:RadDatePicker ID="EndDatePicker" runat="server" /></div>
<div>Platform <asp:RadioButtonList ID="Platform" runat="server" RepeatDirection="Horizontal">
    <asp:ListItem Text="All" Value="" Selected="True" /><asp:ListItem>Web</asp:ListItem><asp:ListItem>Mobile</asp:ListItem>
</asp:RadioButtonList></div>
<div>Instance <asp:RadioButtonList ID="Instance" runat="server" RepeatDirection="Horizontal">
    <asp:ListItem Text="All" Value="" Selected="True" /><asp:ListItem>Primary</asp:ListItem><asp:ListItem>HA</asp:ListItem>
</asp:RadioButtonList></div>
<div>Data <asp:RadioButtonList ID="ArchivedData" runat="server" RepeatDirection="Horizontal">
    <asp:ListItem Text="Current" Value="False" Selected="True" /><asp:ListItem Text="Archived" Value="True" />
</asp:RadioButtonList></div>
<div>Maximum Records <asp:TextBox ID="MaximumRecords" runat="server" Text="1000" />
    <asp:ImageButton ID="Img1" runat="server" ImageUrl="~/images/bullet_key.png" AlternateText="Maximum Records" /></div>
<asp:LinkButton ID="SearchButton" runat="server" Text="Search" />
<div id="GridActions" runat="server">
    <telerik:RadComboBox ID="GridActionsComboBox" runat="server" AutoPostBack="true"><Items>
        <asp:ListItem Selected="True">Grid Layout Actions...</asp:ListItem>
        <asp:ListItem Text="10 rows a page" Value="10" />
        <asp:ListItem Text="20 rows a page" Value="20" />
        <asp:ListItem Text="50 rows a page" Value="50" />
        <asp:ListItem Text="Show All" Value="0" />
        <asp:ListItem Text="Save Grid Layout" Value="Save" />
    </Items></telerik:RadComboBox>
    <asp:LinkButton ID="ExportButton" runat="server" Text="Export" />
</div>
<telerik:RadGrid ID="RadGrid1" runat="server" AllowPaging="true" PageSize="20" AllowFilteringByColumn="true" AutoGenerateColumns="false"><Columns>
    <telerik:GridBoundColumn DataField="AuditDate" HeaderText="Date" UniqueName="AuditDate" />
    <telerik:GridTemplateColumn DataField="UserID" HeaderText="User" UniqueName="UserID"><ItemTemplate><%# Eval("UserID") %></ItemTemplate></telerik:GridTemplateColumn>
    <telerik:GridTemplateColumn DataField="PasswordList" HeaderText="Password List" UniqueName="PasswordList"><ItemTemplate><%# Eval("PasswordList") %></ItemTemplate></telerik:GridTemplateColumn>
    <telerik:GridTemplateColumn DataField="ActivityType" HeaderText="Activity" UniqueName="ActivityType"><ItemTemplate><%# Eval("ActivityType") %></ItemTemplate></telerik:GridTemplateColumn>
    <telerik:GridTemplateColumn DataField="Description" HeaderText="Description" UniqueName="Description"><ItemTemplate><%# Eval("Description") %></ItemTemplate></telerik:GridTemplateColumn>
    <telerik:GridTemplateColumn DataField="Platform" HeaderText="Platform" UniqueName="Platform"><ItemTemplate><%# Eval("Platform") %></ItemTemplate></telerik:GridTemplateColumn>
    <telerik:GridTemplateColumn DataField="Instance" HeaderText="Instance" UniqueName="Instance"><ItemTemplate><%# Eval("Instance") %></ItemTemplate></telerik:GridTemplateColumn>
    <telerik:GridTemplateColumn DataField="SiteLocation" HeaderText="Site Location" UniqueName="SiteLocation"><ItemTemplate><%# Eval("SiteLocation") %></ItemTemplate></telerik:GridTemplateColumn>
    <telerik:GridTemplateColumn UniqueName="Actions"><ItemTemplate>
        <asp:LinkButton runat="server" Text="View Password" CommandName="ViewPasswordFromAuditing" CommandArgument='<%# String.Format("{0}¿{1}", Eval("PasswordID"), Eval("PasswordListID")) %>' />
        <asp:LinkButton runat="server" Text="View History" CommandName="ViewHistoryFromAuditing" CommandArgument='<%# String.Format("{0}¿{1}", Eval("PasswordID"), Eval("PasswordListID")) %>' />
    </ItemTemplate></telerik:GridTemplateColumn>
</Columns></telerik:RadGrid>
</telerik:RadAjaxPanel>
</form>
</body>
</html>
