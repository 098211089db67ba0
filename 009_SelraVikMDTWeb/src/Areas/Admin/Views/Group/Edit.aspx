<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.GroupFormModel)" %>
<%@ Import Namespace="System.Linq" %>
<%-- The group's categories post as Category_n (in their order) with their IDs; one more is added by NewCategoryID. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Group %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Group %> <%: Model.Group.Name %></h2>
    <% Using Html.BeginForm("Update", "Group") %>
        <input type="hidden" name="ID" value="<%: Model.Group.ID %>" />
        <p><label for="Name"><%: MyRes.MDTResources.Name %></label> <input type="text" id="Name" name="Name" value="<%: Model.Group.Name %>" /></p>
        <p><label for="Description"><%: MyRes.MDTResources.Description %></label> <input type="text" id="Description" name="Description" value="<%: Model.Group.Description %>" /></p>
        <h3>Categories</h3>
        <table>
        <% Dim n As Integer = 0
           For Each cg As SelraVik.MDT.Model.Categories_Groups In Model.Group.Categories_Groups.OrderBy(Function(x) x.Sequence)
               n += 1 %>
            <tr>
                <td><input type="hidden" name="Category_<%: n %>" value="<%: cg.CategoryID %>" /><%: cg.Category.Name %></td>
                <td><%: cg.Category.Description %></td>
                <td><button type="submit" formaction="<%: Url.Action("RemoveCategory", New With {.ID = Model.Group.ID, .CategoryID = cg.CategoryID}) %>">Remove</button></td>
            </tr>
        <% Next %>
        </table>
        <p><select name="NewCategoryID"><option value=""></option>
            <% For Each c As SelraVik.MDT.Model.Category In Model.Categories %><option value="<%: c.ID %>"><%: c.Name %></option><% Next %></select></p>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
