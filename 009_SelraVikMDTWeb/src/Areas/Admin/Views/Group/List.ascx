<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of System.Linq.IQueryable(Of SelraVik.MDT.Web.Areas.Admin.GroupListModel))" %>
<table>
    <tr><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.Description %></th><th></th></tr>
<% For Each g As SelraVik.MDT.Web.Areas.Admin.GroupListModel In Model %>
    <tr>
        <td><%: Html.ActionLink(g.Name, "Edit", "Group", New With {.id = g.ID}, Nothing) %></td>
        <td><%: g.Description %></td>
        <td><form method="post" action="<%: Url.Action("Delete", "Group", New With {.id = g.ID}) %>"><input type="submit" value="Delete" onclick="return confirm('Delete?');" /></form></td>
    </tr>
<% Next %>
</table>
