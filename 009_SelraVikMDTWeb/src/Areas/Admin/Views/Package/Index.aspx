<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Linq.IQueryable(Of SelraVik.MDT.Web.Areas.Admin.ElementDetailsModel))" %>
<%-- The packages the identities use (table Settings_Packages). --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Packages %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Packages %></h2>
    <table>
        <tr><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.Type %></th><th></th></tr>
    <% For Each p As SelraVik.MDT.Web.Areas.Admin.ElementDetailsModel In Model %>
        <tr>
            <td><%: p.Name %></td>
            <td><%: p.Type %></td>
            <td><%: Html.ActionLink("Edit", "Edit", New With {.Package = p.Name}) %> <%: Html.ActionLink("References", "List", New With {.Package = p.Name}) %>
                <form method="post" action="<%: Url.Action("Delete", New With {.Package = p.Name}) %>"><input type="submit" value="Delete" onclick="return confirm('Delete?');" /></form></td>
        </tr>
    <% Next %>
    </table>
</asp:Content>
