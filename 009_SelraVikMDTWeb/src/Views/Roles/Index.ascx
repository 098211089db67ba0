<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_RoleListModel)" %>
<% Html.RenderPartial("~/Views/Identity/Elements.ascx") %>
