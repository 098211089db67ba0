<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.CategoryFormModel)" %>
<%@ Import Namespace="System.Linq" %>
<%-- The settings post as Setting_n (in their order) with their column names; a new setting as NewSetting.*,
     its Type the ID of a list (-2 Text, -1 Password). --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Category</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Category <%: Model.Category.Name %></h2>
    <% Using Html.BeginForm("Update", "Category") %>
        <input type="hidden" name="ID" value="<%: Model.Category.ID %>" />
        <p><label for="Name"><%: MyRes.MDTResources.Name %></label> <input type="text" id="Name" name="Name" value="<%: Model.Category.Name %>" /></p>
        <p><label for="Description"><%: MyRes.MDTResources.Description %></label> <input type="text" id="Description" name="Description" value="<%: Model.Category.Description %>" /></p>
        <h3><%: MyRes.MDTResources.Settings %></h3>
        <table>
            <tr><th>Setting</th><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.Description %></th><th><%: MyRes.MDTResources.Type %></th><th></th></tr>
        <% Dim n As Integer = 0
           For Each s As SelraVik.MDT.Model.Settings_Category In Model.Category.Settings_Categories.OrderBy(Function(x) x.Sequence)
               n += 1 %>
            <tr>
                <td><input type="hidden" name="Setting_<%: n %>" value="<%: s.Column_Name %>" /><%: s.Column_Name %></td>
                <td><%: s.Name %></td>
                <td><%: s.Description %></td>
                <td><%: s.Type %><% If s.List IsNot Nothing Then %> (<%: s.List.Name %>)<% End If %></td>
                <td><button type="submit" form="delete_<%: s.Column_Name %>">Delete</button></td>
            </tr>
        <% Next %>
            <tr>
                <td><select name="NewSetting.Column_Name"><option value=""></option>
                    <% For Each setting As String In Model.NewSetting.Settings %><option value="<%: setting %>"><%: setting %></option><% Next %></select></td>
                <td><input type="text" name="NewSetting.Name" /></td>
                <td><input type="text" name="NewSetting.Description" /></td>
                <td><select name="NewSetting.Type">
                    <% For Each l As SelraVik.MDT.Model.List In Model.NewSetting.Lists %><option value="<%: l.ID %>"><%: l.Name %></option><% Next %></select></td>
                <td></td>
            </tr>
        </table>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
    <% For Each s As SelraVik.MDT.Model.Settings_Category In Model.Category.Settings_Categories %><form id="delete_<%: s.Column_Name %>" method="post" action="<%: Url.Action("DeleteSetting", New With {.ID = Model.Category.ID, .Name = s.Column_Name}) %>"></form><% Next %>
</asp:Content>
