<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_PackageFormModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<form method="post" action="<%: Url.Action("Update", New With {.IdentityType = Model.IdentityType, .IdentityID = Model.ID}) %>">
    <%: Html.HiddenFor(Function(m) m.Sequence) %>
    <p><%: Html.LabelFor(Function(m) m.OldPackage) %>: <%: Model.OldPackage %></p>
    <p><%: Html.LabelFor(Function(m) m.Package) %>: <%: Html.TextBoxFor(Function(m) m.Package) %> (PackageID:ProgramName)</p>
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
    <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
</form>
