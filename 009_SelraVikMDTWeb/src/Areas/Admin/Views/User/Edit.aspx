<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.UserDetailsModel)" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">User</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>User <%: Model.Fullname %></h2>
    <% Using Html.BeginForm("Update", "User") %>
        <%: Html.ValidationSummary() %>
        <%: Html.HiddenFor(Function(m) m.ID) %>
        <p><%: Html.LabelFor(Function(m) m.Username) %> <%: Html.TextBoxFor(Function(m) m.Username) %> (DOMAIN\name, as the user signs in)</p>
        <p><%: Html.LabelFor(Function(m) m.Firstname) %> <%: Html.TextBoxFor(Function(m) m.Firstname) %></p>
        <p><%: Html.LabelFor(Function(m) m.Lastname) %> <%: Html.TextBoxFor(Function(m) m.Lastname) %></p>
        <p><label><%: Html.CheckBoxFor(Function(m) m.IsAdmin) %> Admin (opens the Admin pages)</label></p>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
