<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of System.Collections.Generic.List(Of SelraVik.AD.OU))" %>
<ul><% For Each orgUnit As SelraVik.AD.OU In Model %><li><%: orgUnit.Name %> (<%: orgUnit.Path %>)</li><% Next %></ul>
