<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_PackageModel)" %>
<p><%: Model.Sequence %>: <%: Model.Value %></p>
<p><%: Html.ActionLink("Back", "Index", New With {.IdentityType = ViewContext.Controller.ValueProvider.GetValue("IdentityType").AttemptedValue, .IdentityID = Model.ID}) %></p>
