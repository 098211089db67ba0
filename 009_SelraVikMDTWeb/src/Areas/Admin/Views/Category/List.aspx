<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Collections.Generic.List(Of SelraVik.MDT.Web.Settings_ElementReferenceModel))" %>
<%-- The identities holding a value in one of the category's settings; DeleteReference clears that value. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Category</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Category <%: Request("Category") %></h2>
    <table>
        <tr><th><%: MyRes.MDTResources.Type %></th><th><%: MyRes.MDTResources.Name %></th><th>Setting</th><th>Value</th><th></th></tr>
    <% For Each r As SelraVik.MDT.Web.Settings_ElementReferenceModel In Model %>
        <tr>
            <td><%: r.IdentityTypeName %></td>
            <td><%: r.IdentityName %></td>
            <td><%: r.ElementType %></td>
            <td><%: r.ElementValue %></td>
            <td><form method="post" action="<%: Url.Action("DeleteReference", New With {.Category = Request("Category"), .IdentityType = r.IdentityType, .Sequence = r.ElementSequence, .IdentityID = r.IdentityID}) %>"><input type="submit" value="Delete" /></form></td>
        </tr>
    <% Next %>
    </table>
</asp:Content>
