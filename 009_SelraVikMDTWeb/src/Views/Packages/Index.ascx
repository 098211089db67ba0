<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_ElementListModel)" %>
<% Html.RenderPartial("~/Views/Identity/Elements.ascx") %>
