<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Configuration</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Configuration</h2>
    <ul>
        <li><%: Html.ActionLink("MDT database", "Index", "MDTConf")%></li>
        <li><%: Html.ActionLink("Categories", "Index", "Category")%></li>
        <li><%: Html.ActionLink("Groups", "Index", "Group")%></li>
        <li><%: Html.ActionLink("Lists", "Index", "List")%></li>
        <li><%: Html.ActionLink("Custom settings", "Index", "CustomSettings")%></li>
        <li><%: Html.ActionLink("Applications", "Index", "Application")%></li>
        <li><%: Html.ActionLink("Administrators", "Index", "Administrator")%></li>
        <li><%: Html.ActionLink("AD sites", "Index", "ADSite")%></li>
        <li><%: Html.ActionLink("SCCM sites", "Index", "SCCMSite")%></li>
        <li><%: Html.ActionLink("Users", "Index", "User")%></li>
        <li><%: Html.ActionLink("Access roles", "Index", "AccessRole")%></li>
        <li><%: Html.ActionLink("Roles", "Index", "Role")%></li>
        <li><%: Html.ActionLink("Packages", "Index", "Package")%></li>
        <li><%: Html.ActionLink("Error log", "Index", "Elmah")%></li>
    </ul>
</asp:Content>
