<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of System.Linq.IQueryable(Of SelraVik.MDT.Web.ApplicationListModel))" %>
<table>
    <tr><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.ID %></th></tr>
<% For Each a As SelraVik.MDT.Web.ApplicationListModel In Model %>
    <tr><td><%: Html.ActionLink(a.ApplicationName, "Edit", "Application", New With {.ID = a.ApplicationID}, Nothing) %></td><td><%: a.ApplicationID %></td></tr>
<% Next %>
</table>
