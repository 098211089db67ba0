<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Linq.IQueryable(Of SelraVik.MDT.Web.Areas.Admin.RoleDetailsModel))" %>
<%-- The role names the identities use (table Settings_Roles). --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Roles %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Roles %></h2>
    <table>
        <tr><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.Type %></th><th></th></tr>
    <% For Each r As SelraVik.MDT.Web.Areas.Admin.RoleDetailsModel In Model %>
        <tr>
            <td><%: r.Name %></td>
            <td><%: r.Type %></td>
            <td><%: Html.ActionLink("Edit", "Edit", New With {.Role = r.Name}) %> <%: Html.ActionLink("References", "List", New With {.Role = r.Name}) %>
                <form method="post" action="<%: Url.Action("Delete", New With {.Role = r.Name}) %>"><input type="submit" value="Delete" onclick="return confirm('Delete?');" /></form></td>
        </tr>
    <% Next %>
    </table>
</asp:Content>
