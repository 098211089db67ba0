<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.ComputerDetailsModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: Model.Name %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: Model.Type %> <%: Model.Name %></h2>
    <%: Html.DisplayForModel() %>
    <p><%: Html.ActionLink("Overview", "Overview", New With {.id = Model.ID}) %>
    <% If Model.AccessLevelSet.Details And AccessService.AccessLevel.Write Then %> | <%: Html.ActionLink("Edit", "Edit", New With {.id = Model.ID}) %><% End If %>
    <% If Model.AccessLevelSet.Details And AccessService.AccessLevel.Delete Then %> | <button type="submit" form="delete" onclick="return confirm('Delete?');">Delete</button><% End If %>
    | <%: Html.ActionLink("List", "Index") %></p>
    <form id="delete" method="post" action="<%: Url.Action("Delete", New With {.id = Model.ID}) %>"></form>
</asp:Content>
