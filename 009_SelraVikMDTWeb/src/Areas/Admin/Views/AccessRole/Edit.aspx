<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.AccessRoleDetailsModel)" %>
<%-- The levels per area (ARAccess), the identity type (ARType) and the settings group (ARGroup) come from the editor templates in Shared/EditorTemplates. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Access role</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Access role <%: Model.Name %></h2>
    <% Using Html.BeginForm("Update", "AccessRole") %>
        <%: Html.ValidationSummary() %>
        <%: Html.HiddenFor(Function(m) m.ID) %>
        <%: Html.EditorForModel() %>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
