<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.AdministratorEditModel)" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Administrators %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.OldAdministrator %>: <%: Model.Administrator %></h2>
    <% Using Html.BeginForm("Update", "Administrator") %>
        <%: Html.HiddenFor(Function(m) m.Administrator) %>
        <p><%: Html.LabelFor(Function(m) m.NewAdministrator) %> <%: Html.TextBoxFor(Function(m) m.NewAdministrator) %></p>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
