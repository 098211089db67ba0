<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_RoleFormModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<%-- The new role is chosen from the roles the identity does not have yet. --%>
<form method="post" action="<%: Url.Action("Update", New With {.IdentityType = ViewContext.Controller.ValueProvider.GetValue("IdentityType").AttemptedValue, .IdentityID = Model.ID}) %>">
    <%: Html.HiddenFor(Function(m) m.Sequence) %>
    <p><%: Html.LabelFor(Function(m) m.OldRole) %>: <%: Model.OldRole %></p>
    <p><%: Html.LabelFor(Function(m) m.Role) %>: <%: Html.DropDownList("Role", Model.AvailableRoles) %></p>
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
</form>
