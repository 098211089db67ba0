<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.PackageEditModel)" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Packages %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.OldPackage %>: <%: Model.Package %></h2>
    <% Using Html.BeginForm("Update", "Package") %>
        <%: Html.HiddenFor(Function(m) m.Package) %>
        <p><%: Html.LabelFor(Function(m) m.NewPackage) %> <%: Html.TextBoxFor(Function(m) m.NewPackage) %></p>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
