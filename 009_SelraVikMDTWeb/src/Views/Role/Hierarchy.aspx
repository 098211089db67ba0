<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.RoleHierarchyOverviewModel)" %>
<%-- Each role with the roles it holds, nested (RoleTree.ascx). --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Roles %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Roles %></h2>
    <% Html.RenderPartial("RoleTree", Model.Roles) %>
    <p><%: Html.ActionLink("List", "Index") %></p>
</asp:Content>
