<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.RoleDetailsListModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Roles %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Roles %></h2>
    <p><%: Html.ActionLink("Hierarchy", "Hierarchy") %></p>
    <% Html.RenderPartial("~/Views/Identity/Grid.ascx", Model.AccessLevelSet, New ViewDataDictionary From {{"Columns", New String() {"ID", "Role"}}, {"RowType", GetType(RoleDetailsModel)}})%>
</asp:Content>
