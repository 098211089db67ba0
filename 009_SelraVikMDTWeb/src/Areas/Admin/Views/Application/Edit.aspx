<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.ApplicationEditModel)" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Applications %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.OldApplication %>: <%: Model.Application %></h2>
    <% Using Html.BeginForm("Update", "Application") %>
        <%: Html.HiddenFor(Function(m) m.Application) %>
        <p><%: Html.LabelFor(Function(m) m.NewApplication) %> <%: Html.TextBoxFor(Function(m) m.NewApplication) %></p>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
