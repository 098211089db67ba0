<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Custom settings</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Custom settings</h2>
    <% If ViewData("SettingCreated") IsNot Nothing Then %><p class="saved">Custom setting <%: ViewData("SettingCreated") %> created.</p><% End If %>
    <% Using Html.BeginForm("Create", "CustomSettings") %>
        <%: Html.ValidationSummary() %>
        <p><label for="CustomSetting"><%: MyRes.MDTResources.Name %></label> <input type="text" id="CustomSetting" name="CustomSetting" /></p>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
