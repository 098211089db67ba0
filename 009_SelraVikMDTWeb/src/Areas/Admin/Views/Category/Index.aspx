<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Linq.IQueryable(Of SelraVik.MDT.Web.Areas.Admin.CategoryListModel))" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Categories</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Categories</h2>
    <p><%: Html.ActionLink("New", "New") %></p>
    <table>
        <tr><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.Description %></th><th></th></tr>
    <% For Each c As SelraVik.MDT.Web.Areas.Admin.CategoryListModel In Model %>
        <tr>
            <td><%: Html.ActionLink(c.Name, "Edit", New With {.id = c.ID}) %></td>
            <td><%: c.Description %></td>
            <td><%: Html.ActionLink("References", "List", New With {.Category = c.Name}) %>
                <form method="post" action="<%: Url.Action("Delete", New With {.id = c.ID}) %>"><input type="submit" value="Delete" onclick="return confirm('Delete?');" /></form></td>
        </tr>
    <% Next %>
    </table>
</asp:Content>
