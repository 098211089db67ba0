<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Linq.IQueryable(Of SelraVik.MDT.Web.Areas.Admin.ListListModel))" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Lists</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Lists</h2>
    <p><%: Html.ActionLink("New", "New") %></p>
    <table>
        <tr><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.Description %></th><th><%: MyRes.MDTResources.Multiple %></th><th></th></tr>
    <% For Each l As SelraVik.MDT.Web.Areas.Admin.ListListModel In Model %>
        <tr>
            <td><%: Html.ActionLink(l.Name, "Edit", New With {.id = l.ID}) %></td>
            <td><%: l.Description %></td>
            <td><%: l.Multiple %></td>
            <td><form method="post" action="<%: Url.Action("Delete", New With {.id = l.ID}) %>"><input type="submit" value="Delete" onclick="return confirm('Delete?');" /></form></td>
        </tr>
    <% Next %>
    </table>
</asp:Content>
