<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Release history</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Release history</h2>
    <table>
        <tr><th>Version</th><th>Database</th></tr>
        <tr><td><%: GetType(SelraVik.MDT.Web.HomeController).Assembly.GetName().Version.ToString() %></td><td>MDT FrontEnd Version 2 (Beta): create or upgrade it from the <%: Html.ActionLink("MDT configuration", "Index", "MDTConf", New With {.area = "Admin"}, Nothing)%> page.</td></tr>
    </table>
</asp:Content>
