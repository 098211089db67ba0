<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Collections.Generic.List(Of SelraVik.MDT.Web.Settings_ElementReferenceModel))" %>
<%-- The identities a package is assigned to; each reference is removed through DeleteReference. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Packages %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: Model(0).ElementValue %></h2>
    <table>
        <tr><th><%: MyRes.MDTResources.Type %></th><th><%: MyRes.MDTResources.Name %></th><th></th></tr>
    <% For Each r As SelraVik.MDT.Web.Settings_ElementReferenceModel In Model %>
        <tr>
            <td><%: r.IdentityTypeName %></td>
            <td><%: r.IdentityName %></td>
            <td><form method="post" action="<%: Url.Action("DeleteReference", New With {.Package = r.ElementValue, .IdentityType = r.IdentityType, .Sequence = r.ElementSequence, .IdentityID = r.IdentityID}) %>"><input type="submit" value="Delete" /></form></td>
        </tr>
    <% Next %>
    </table>
</asp:Content>
