<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Identities</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <ul>
        <li><%: Html.ActionLink(MyRes.MDTResources.Computer, "Index", "Computer") %></li>
        <li><%: Html.ActionLink(MyRes.MDTResources.Location, "Index", "Location") %></li>
        <li><%: Html.ActionLink(MyRes.MDTResources.MakeModel, "Index", "MakeModel") %></li>
        <li><%: Html.ActionLink(MyRes.MDTResources.Role, "Index", "Role") %></li>
    </ul>
</asp:Content>
