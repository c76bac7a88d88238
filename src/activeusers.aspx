<%@ Page Language="VB" AutoEventWireup="false" CodeFile="activeusers.aspx.vb" Inherits="admin_activeusers" ViewStateEncryptionMode="Always" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
    <link rel="stylesheet" type="text/css" href="~/App_Themes/stylesheet-8000.css" />
    <link rel="stylesheet" type="text/css" href="~/App_Themes/Menu.Metro.css" />
    <script type="text/javascript" src="/App_JScript/jquery-1.9.1.min.js"></script>
    <script type="text/javascript" src="/App_JScript/cs_library-8397.min.js"></script>
    <title></title>
    <asp:Literal ID="litHead" runat="server" />
    <telerik:RadCodeBlock runat="server">
        <%= Telerik.Web.SkinRegistrar.GetWebResourceUrl(Page, GetType(RadGrid), "Telerik.Web.UI.Skins.Metro.Common.radActionsSprite.png") %>
    </telerik:RadCodeBlock>   
    <script type="text/javascript">

        function pageLoad() {
            document.getElementById("timerLabel1").innerHTML = '10';
            document.getElementById("timerLabel2").innerHTML = '10';
        }

    function countdown() 
    {
        seconds = document.getElementById("timerLabel1").innerHTML;
        if (seconds > 0) 
        {
            if (seconds > 1) {
                document.getElementById("timerLabel1").innerHTML = pad(seconds - 1, 2, 0);
                document.getElementById("timerLabel2").innerHTML = pad(seconds - 1, 2, 0);
            }
               
            setTimeout("countdown()", 1000);
        }
    }

    function pad(n, width, z) {
        z = z || '0';
        n = n + '';
        return n.length >= width ? n : new Array(width - n.length + 1).join(z) + n;
    }

    setTimeout("countdown()", 1000);
    </script>
</head>
<body>
    <form id="form1" runat="server">
   <asp:Timer ID="Timer1" runat="server" Interval="11000" Enabled="true" />
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" AsyncPostBackTimeout="3600"> 
        </telerik:RadScriptManager>
        <telerik:RadFilter runat="server" ID="RadFilter1" FilterContainerID="RadGrid1" Visible="false" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" AsyncPostBackTimeout="3600">
            <AjaxSettings>
                <telerik:AjaxSetting AjaxControlID="Timer1">
                    <UpdatedControls>
                        <telerik:AjaxUpdatedControl ControlID="RadGrid1" />
                        <telerik:AjaxUpdatedControl ControlID="RadGrid2" />
                    </UpdatedControls>
                </telerik:AjaxSetting>
            </AjaxSettings>
        </telerik:RadAjaxManager>
    <div id="outerPageContainer" runat="server" class="outerPageContainer" style="width: 100%; height: 100%;">
        <telerik:RadAjaxPanel ID="MainPanel" runat="server" CssClass="mainPanel" Width="100%" Height="100%">
        <div id="innerPageContainer" class="innerPageContainer" style="overflow: hidden auto;">
            <div id="paddingContainer" class="paddingContainer">
            <div id="ActiveUsers_Div" runat="server" style="float: left; width: 49%;">
                
                <table border="0" cellpadding="0" cellspacing="0" style="width: 100%;">
                <tr>
                    <td>
                        <div class="homePageTitle" style="float: left;"><asp:Image ID="Image6" ImageUrl="~/images/black-preferences-16.png" ImageAlign="Baseline" runat="server" />
                            &nbsp;&nbsp;Active Users&nbsp;
                            </div>
                    </td>
                    <td style="width: 120px; text-align: right; padding-right: 10px;">
                        <asp:Image ID="Image1" ImageUrl="~/images/black-clock-16.png" ImageAlign="Baseline" runat="server" Width="13px" Height="13px" />&nbsp;Refreshing in <asp:Label ID="timerLabel1" runat="server">10</asp:Label>
                    </td>
                </tr>
                </table>

                <telerik:RadGrid ID="RadGrid1" runat="server" AllowPaging="True" AllowSorting="True" Skin="Metro" AutoGenerateColumns="False" AllowColumnResize="True" EnableLinqExpressions="False" PageSize="10" ShowStatusBar="True" Width="99%">
                <PagerStyle Mode="NextPrev" />
                <MasterTableView DataKeyNames="UserID" ClientDataKeyNames="UserID">
                    <NoRecordsTemplate>
                        <div>No Active Users Found.</div>
                    </NoRecordsTemplate>
                    <Columns>
                        <telerik:GridTemplateColumn UniqueName="UserID" DataField="UserID" SortExpression="UserID" HeaderText="UserID" HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left" AutoPostBackOnFilter="true" CurrentFilterFunction="Contains">
                            <ItemTemplate>
                             <%# HttpUtility.HtmlEncode(Eval("UserID").ToString()) %>
                            </ItemTemplate>
                        </telerik:GridTemplateColumn>
                        <telerik:GridTemplateColumn UniqueName="UsersName" DataField="UsersName" SortExpression="UsersName" HeaderText="User Name" HeaderStyle-HorizontalAlign="Left" ItemStyle-HorizontalAlign="Left" AutoPostBackOnFilter="true" CurrentFilterFunction="Contains">
                            <ItemTemplate>
                                 <asp:Image BorderWidth="0" ID="UserImage" runat="server" ImageUrl="~/images/useraccount.png" Style="vertical-align: middle; width: 12px; height: 12px;" />
                                 <%# IIf(HttpUtility.HtmlEncode(DataBinder.Eval(Container.DataItem, "UsersName").ToString()) = "", "&nbsp;", HttpUtility.HtmlEncode(Eval("UsersName").ToString())) %>
                            </ItemTemplate>
                        </telerik:GridTemplateColumn>
                        <telerik:GridTemplateColumn UniqueName="EmailAddress" DataField="EmailAddress" SortExpression="EmailAddress" HeaderText="Email Addess" DataType="System.String" AutoPostBackOnFilter="true" CurrentFilterFunction="Contains">
                            <ItemTemplate>
                             <a href="mailto:<%# HttpUtility.HtmlEncode(Eval("EmailAddress").ToString()) %>;" onmouseover="status=''; return true;" class="GridHyperlink" ><%# HttpUtility.HtmlEncode(Eval("EmailAddress").ToString()) %></a>
                            </ItemTemplate>
                        </telerik:GridTemplateColumn>
                        <telerik:GridDateTimeColumn DataField="LastActive" HeaderText="Last Active" SortExpression="LastActive" UniqueName="LastActive" DataType="System.DateTime" FilterControlWidth="100px" AllowFiltering="true"></telerik:GridDateTimeColumn>
                    </Columns>
                </MasterTableView>
                    <GroupingSettings CaseSensitive="False" />
                    <ClientSettings AllowColumnsReorder="false" EnableRowHoverStyle="true">
                        <Selecting AllowRowSelect="False" />
                        <Resizing AllowResizeToFit="True" AllowColumnResize="True" AllowRowResize="False" ResizeGridOnColumnResize="False" ClipCellContentOnResize="False" EnableRealTimeResize="False" />
                    </ClientSettings>
                    <FilterMenu Skin="Metro" EnableTheming="True">
                        <CollapseAnimation Type="OutQuint" Duration="300"></CollapseAnimation>
                    </FilterMenu>
                </telerik:RadGrid>
                <div style="margin-top: 8px;">
                    <asp:LinkButton ID="ReturnButton" runat="server" CssClass="stLink" CausesValidation="False">Return Previous Screen</asp:LinkButton>
                </div>
            </div>

            <div id="RecentAuditEvents_Div" runat="server" style="width: 50%; float: right;">
            
                <table border="0" cellpadding="0" cellspacing="0" style="width: 100%;">
                <tr>
                    <td>
                         <div class="homePageTitle" style="float: left;"><asp:Image ID="Image7" ImageUrl="~/images/black-auditing-16.png" ImageAlign="Baseline" runat="server" />
                &nbsp;&nbsp;Recent Audit Events
                </div>
                    </td>
                    <td style="width: 120px; text-align: right; padding-right: 5px;">
                         <asp:Image ID="Image2" ImageUrl="~/images/black-clock-16.png" ImageAlign="Baseline" runat="server" Width="13px" Height="13px" />&nbsp;Refreshing in <asp:Label ID="timerLabel2" runat="server">10</asp:Label>
                    </td>
                </tr>
                </table>

                <!-- Beginning of Recent Activity Grid -->
                <telerik:RadGrid ID="RadGrid2" runat="server" AllowPaging="True" AllowSorting="True" ShowStatusBar="True" Skin="Metro" AutoGenerateColumns="False" AllowColumnResize="True" PageSize="10" EnableLinqExpressions="False" AllowFilteringByColumn="False">
                    <MasterTableView DataKeyNames="AuditDate" ClientDataKeyNames="AuditDate">
                        <NoRecordsTemplate>
                                <div>You do not have the required permissions to view Auditing data.</div>
                            </NoRecordsTemplate>
                        <PagerStyle Mode="NextPrev" />
                        <Columns>
                            <telerik:GridDateTimeColumn DataField="AuditDate" HeaderText="Date" SortExpression="AuditDate" UniqueName="AuditDate" DataType="System.DateTime" ItemStyle-Width="175px" HeaderStyle-Width="175px" FilterControlWidth="140px" AutoPostBackOnFilter="true" CurrentFilterFunction="Contains"></telerik:GridDateTimeColumn>
                            <telerik:GridTemplateColumn DataField="FirstName" UniqueName="FirstName" SortExpression="FirstName" HeaderText="First Name" DataType="System.String" AutoPostBackOnFilter="true" CurrentFilterFunction="Contains">
                                <ItemTemplate><%# HttpUtility.HtmlEncode(Eval("FirstName").ToString()) %></ItemTemplate>
                                <ItemStyle />
                            </telerik:GridTemplateColumn>
                            <telerik:GridTemplateColumn DataField="Surname" UniqueName="Surname" SortExpression="Surname" HeaderText="Surname" DataType="System.String" AutoPostBackOnFilter="true" CurrentFilterFunction="Contains">
                                <ItemTemplate><%# HttpUtility.HtmlEncode(Eval("Surname").ToString()) %></ItemTemplate>
                                <ItemStyle />
                            </telerik:GridTemplateColumn>
                            <telerik:GridTemplateColumn DataField="IPAddress" UniqueName="IPAddress" SortExpression="IPAddress" HeaderText="IP Address" DataType="System.String" AutoPostBackOnFilter="true" CurrentFilterFunction="Contains">
                                <ItemTemplate><%# HttpUtility.HtmlEncode(Eval("IPAddress").ToString()) %></ItemTemplate>
                                <ItemStyle />
                            </telerik:GridTemplateColumn>
                            <telerik:GridTemplateColumn DataField="Activity" UniqueName="Activity" SortExpression="Activity" HeaderText="Activity" DataType="System.String" AutoPostBackOnFilter="true" CurrentFilterFunction="Contains">
                                <ItemTemplate><%# HttpUtility.HtmlEncode(Eval("Activity").ToString()) %></ItemTemplate>
                                <ItemStyle />
                            </telerik:GridTemplateColumn>
                        </Columns>
                    </MasterTableView>
                    <GroupingSettings CaseSensitive="False" />
                    <ClientSettings AllowColumnsReorder="True" ReorderColumnsOnClient="False" ColumnsReorderMethod="Reorder" EnableRowHoverStyle="true">
                        <Selecting AllowRowSelect="False" />
                        <Resizing AllowResizeToFit="True" AllowColumnResize="True" AllowRowResize="False" ResizeGridOnColumnResize="False" ClipCellContentOnResize="False" EnableRealTimeResize="False" />
                    </ClientSettings>
                    <FilterMenu Skin="Metro" EnableTheming="True">
                        <CollapseAnimation Type="OutQuint" Duration="200"></CollapseAnimation>
                    </FilterMenu>
                </telerik:RadGrid>
                        <!-- End of Recent Activity Grid -->
            </div>
            </div>
            </div>
        </telerik:RadAjaxPanel>
     </div>
    </form>
</body>
</html>
