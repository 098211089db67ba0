<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.RoleEditModel)" %>
<%-- Renames the role for every identity that uses it; the existing roles are offered as names. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Roles %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.OldRole %>: <%: Model.Role %></h2>
    <% Using Html.BeginForm("Update", "Role") %>
        <%: Html.HiddenFor(Function(m) m.Role) %>
        <p><%: Html.LabelFor(Function(m) m.NewRole) %> <%: Html.TextBoxFor(Function(m) m.NewRole, New With {.list = "roles"}) %></p>
        <datalist id="roles"><% For Each r As SelectListItem In Model.Roles %><option value="<%: r.Text %>"></option><% Next %></datalist>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
