<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.SettingsModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<%@ Import Namespace="SelraVik.MDT.Model" %>
<%@ Import Namespace="System.Linq" %>
<%-- The settings of a group's categories, in order: Text and Password as such, a list's entries to choose from;
     without the Write right the values are shown only. --%>
<% Dim route As Object = New With {.IdentityType = Model.AccessLevelSet.IdentityType, .IdentityID = Model.AccessLevelSet.IdentityID}
   Dim write As Boolean = (Model.AccessLevelSet.Settings And AccessService.AccessLevel.Write) <> 0 %>
<form method="post" action="<%: Url.Action("Index", route) %>">
    <%: MyRes.MDTResources.Group %> <%: Html.DropDownList("GroupID", CType(ViewBag.Groups, SelectList)) %> <input type="submit" value="Show" />
</form>
<% If Model.Group IsNot Nothing Then %>
<form method="post" action="<%: Url.Action("Update", route) %>">
<input type="hidden" name="GroupID" value="<%: Model.Group.ID %>" />
<table>
<% For Each link As Categories_Groups In Model.Group.Categories_Groups.OrderBy(Function(c) c.Sequence) %>
    <tr><th colspan="2"><%: link.Category.Name %></th></tr>
<%   For Each setting As Settings_Category In link.Category.Settings_Categories.OrderBy(Function(s) s.Sequence)
         Dim value As String = If(Model.Settings(setting.Column_Name), "") %>
    <tr><td title="<%: setting.Description %>"><%: setting.Name %></td><td>
<%       If Not write Then %><%: Html.RenderSettingValue(setting, value) %>
<%       ElseIf setting.List IsNot Nothing Then %><input type="hidden" name="<%: setting.Column_Name %>" value="" />
        <select name="<%: setting.Column_Name %>"<% If setting.List.Multiple Then %> multiple="multiple"<% End If %>>
        <% If Not setting.List.Multiple Then %><option value=""></option><% End If %>
<%         For Each entry As ListEntry In setting.List.ListEntries.OrderBy(Function(e) e.Sequence) %>
            <option value="<%: entry.Value %>"<% If value.Split(";"c).Contains(entry.Value) Then %> selected="selected"<% End If %>><%: entry.Text %></option>
<%         Next %></select>
<%       ElseIf setting.Type = "Password" Then %><input type="password" name="<%: setting.Column_Name %>" value="<%: value %>" />
<%       Else %><input type="text" name="<%: setting.Column_Name %>" value="<%: value %>" />
<%       End If %></td></tr>
<%   Next
   Next %>
</table>
<% If write Then %><input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" /><% End If %>
</form>
<% End If %>
