<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Linq.IQueryable(Of SelraVik.MDT.Web.Areas.Admin.UserListModel))" %>
<%-- The users of the front end (table Users); with enhanced security only those marked admin open the Admin pages. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Users</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Users</h2>
    <p><%: Html.ActionLink("New", "New") %></p>
    <form method="get" action="<%: Url.Action("Index") %>"><input type="text" name="SearchString" value="<%: ViewBag.SearchString %>" /> <input type="submit" value="Search" /></form>
    <table>
        <tr><th><%: MyRes.MDTResources.Username %></th><th><%: MyRes.MDTResources.Firstname %></th><th><%: MyRes.MDTResources.Lastname %></th><th>Admin</th><th></th></tr>
    <% For Each u As SelraVik.MDT.Web.Areas.Admin.UserListModel In Model %>
        <tr>
            <td><%: Html.ActionLink(u.Username, "Edit", New With {.ID = u.ID}) %></td>
            <td><%: u.Firstname %></td>
            <td><%: u.Lastname %></td>
            <td><%: If(u.IsAdmin, "Yes", "") %></td>
            <td><%: Html.ActionLink("Access roles", "IndexUser", "AccessRoleMember", New With {.ID = u.ID}, Nothing) %>
                <form method="post" action="<%: Url.Action("Delete", New With {.ID = u.ID}) %>"><input type="submit" value="Delete" onclick="return confirm('Delete?');" /></form></td>
        </tr>
    <% Next %>
    </table>
</asp:Content>
