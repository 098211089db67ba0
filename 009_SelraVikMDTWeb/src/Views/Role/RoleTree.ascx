<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of System.Collections.Generic.List(Of SelraVik.MDT.Model.RoleHierarchyModel))" %>
<% If Model IsNot Nothing AndAlso Model.Count > 0 Then %>
<ul><% For Each role As SelraVik.MDT.Model.RoleHierarchyModel In Model %>
    <li><%: Html.ActionLink(role.RoleName, "Overview", New With {.id = role.RoleID}) %><% Html.RenderPartial("RoleTree", role.Roles) %></li><% Next %>
</ul>
<% End If %>
