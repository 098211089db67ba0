<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Linq.IQueryable(Of SelraVik.MDT.Web.Areas.Admin.AccessRoleDetailsModel))" %>
<%-- The access roles (table AccessRoles): what their members may do, per area, on identities of their type. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Access roles</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Access roles</h2>
    <p><%: Html.ActionLink("New", "New") %></p>
    <form method="get" action="<%: Url.Action("Index") %>"><input type="text" name="SearchString" value="<%: ViewBag.SearchString %>" /> <input type="submit" value="Search" /></form>
    <table>
        <tr><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.Description %></th><th><%: MyRes.MDTResources.Type %></th><th><%: MyRes.MDTResources.Default %></th><th><%: MyRes.MDTResources.Group %></th><th></th></tr>
    <% For Each a As SelraVik.MDT.Web.Areas.Admin.AccessRoleDetailsModel In Model %>
        <tr>
            <td><%: Html.ActionLink(a.Name, "Edit", New With {.ID = a.ID}) %></td>
            <td><%: a.Description %></td>
            <td><%: a.Type %></td>
            <td><%: If(a.Default, "Yes", "") %></td>
            <td><%: a.GroupName %></td>
            <td><%: Html.ActionLink("Members", "Index", "AccessRoleMember", New With {.ID = a.ID}, Nothing) %>
                <form method="post" action="<%: Url.Action("Delete", New With {.ID = a.ID}) %>"><input type="submit" value="Delete" onclick="return confirm('Delete?');" /></form></td>
        </tr>
    <% Next %>
    </table>
</asp:Content>
