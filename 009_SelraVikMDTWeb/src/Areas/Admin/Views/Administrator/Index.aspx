<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Linq.IQueryable(Of SelraVik.MDT.Web.Areas.Admin.ElementDetailsModel))" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Administrators %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Administrators %></h2>
    <table>
        <tr><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.Type %></th><th></th></tr>
    <% For Each a As SelraVik.MDT.Web.Areas.Admin.ElementDetailsModel In Model %>
        <tr>
            <td><%: a.Name %></td>
            <td><%: a.Type %></td>
            <td><%: Html.ActionLink("Edit", "Edit", New With {.Administrator = a.Name}) %> <%: Html.ActionLink("References", "List", New With {.Administrator = a.Name}) %>
                <form method="post" action="<%: Url.Action("Delete", New With {.Administrator = a.Name}) %>"><input type="submit" value="Delete" onclick="return confirm('Delete?');" /></form></td>
        </tr>
    <% Next %>
    </table>
</asp:Content>
