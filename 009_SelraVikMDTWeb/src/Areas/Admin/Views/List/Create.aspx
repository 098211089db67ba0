<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Model.List)" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">New list</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>New list</h2>
    <% Using Html.BeginForm("Create", "List") %>
        <%: Html.ValidationSummary() %>
        <p><label for="Name"><%: MyRes.MDTResources.Name %></label> <%: Html.TextBoxFor(Function(m) m.Name) %></p>
        <p><label for="Description"><%: MyRes.MDTResources.Description %></label> <%: Html.TextBoxFor(Function(m) m.Description) %></p>
        <p><%: Html.CheckBoxFor(Function(m) m.Multiple) %> <label for="Multiple"><%: MyRes.MDTResources.Multiple %></label></p>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
