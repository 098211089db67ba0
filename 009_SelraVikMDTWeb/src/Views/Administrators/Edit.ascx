<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_AdministratorFormModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<form method="post" action="<%: Url.Action("Update", New With {.IdentityType = ViewContext.Controller.ValueProvider.GetValue("IdentityType").AttemptedValue, .IdentityID = Model.ID}) %>">
    <%: Html.HiddenFor(Function(m) m.Sequence) %>
    <p><%: Html.LabelFor(Function(m) m.OldAdministrator) %>: <%: Model.OldAdministrator %></p>
    <p><%: Html.LabelFor(Function(m) m.Administrator) %>: <%: Html.TextBoxFor(Function(m) m.Administrator) %></p>
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
</form>
