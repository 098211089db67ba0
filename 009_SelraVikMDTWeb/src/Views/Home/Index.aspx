<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Home</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>MDT Front End</h2>
    <p>Manage the computers, locations, make and models and roles of the MDT database.</p>
    <ul>
        <li><%: Html.ActionLink("Computers", "Index", "Computer")%></li>
        <li><%: Html.ActionLink("Locations", "Index", "Location")%></li>
        <li><%: Html.ActionLink("Make and models", "Index", "MakeModel")%></li>
        <li><%: Html.ActionLink("Roles", "Index", "Role")%></li>
        <li><%: Html.ActionLink("MDT database configuration", "Index", "MDTConf", New With {.area = "Admin"}, Nothing)%></li>
    </ul>
</asp:Content>
