<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_ApplicationFormModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<% Dim identityType As String = ViewContext.Controller.ValueProvider.GetValue("IdentityType").AttemptedValue %>
<form method="post" action="<%: Url.Action("Update", New With {.IdentityType = identityType, .IdentityID = Model.ID}) %>">
    <%: Html.HiddenFor(Function(m) m.Sequence) %>
    <%: Html.HiddenFor(Function(m) m.ApplicationID) %>
    <p><%: Html.LabelFor(Function(m) m.OldApplication) %>: <%: Model.OldApplication %></p>
    <p><%: Html.LabelFor(Function(m) m.Application) %>: <%: Html.TextBoxFor(Function(m) m.Application, New With {.readonly = "readonly"}) %>
    <%: Html.ActionLink("Search", "Search", New With {.IdentityType = identityType, .IdentityID = Model.ID, .Sequence = Model.Sequence, .OldApplication = Model.OldApplication}) %></p>
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
</form>
