<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_ADSiteFormModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<form method="post" action="<%: Url.Action("Update", New With {.IdentityType = ViewContext.Controller.ValueProvider.GetValue("IdentityType").AttemptedValue, .IdentityID = Model.ID}) %>">
    <%: Html.HiddenFor(Function(m) m.OldADSite) %>
    <p><%: Model.OldADSite %>: <% Html.RenderPartial("SiteInput", Nothing, New ViewDataDictionary From {{"ADSite", Model.ADSite}}) %></p>
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
</form>
