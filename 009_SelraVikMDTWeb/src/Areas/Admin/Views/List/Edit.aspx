<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Model.List)" %>
<%@ Import Namespace="System.Linq" %>
<%-- The entries post as Entries_n (in their order) with their IDs; a new entry as NewEntry.Text and NewEntry.Value. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">List</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>List <%: Model.Name %></h2>
    <% Using Html.BeginForm("Update", "List") %>
        <input type="hidden" name="ID" value="<%: Model.ID %>" />
        <p><label for="Name"><%: MyRes.MDTResources.Name %></label> <%: Html.TextBoxFor(Function(m) m.Name) %></p>
        <p><label for="Description"><%: MyRes.MDTResources.Description %></label> <%: Html.TextBoxFor(Function(m) m.Description) %></p>
        <p><%: Html.CheckBoxFor(Function(m) m.Multiple) %> <label for="Multiple"><%: MyRes.MDTResources.Multiple %></label></p>
        <table>
            <tr><th>Text</th><th>Value</th><th></th></tr>
        <% Dim n As Integer = 0
           For Each entry As SelraVik.MDT.Model.ListEntry In Model.ListEntries.OrderBy(Function(x) x.Sequence)
               n += 1 %>
            <tr>
                <td><input type="hidden" name="Entries_<%: n %>" value="<%: entry.ID %>" /><%: entry.Text %></td>
                <td><%: entry.Value %></td>
                <td><button type="submit" formaction="<%: Url.Action("DeleteEntry", New With {.ID = Model.ID, .ListEntryID = entry.ID}) %>">Delete</button></td>
            </tr>
        <% Next %>
            <tr><td><input type="text" name="NewEntry.Text" /></td><td><input type="text" name="NewEntry.Value" /></td><td></td></tr>
        </table>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using %>
</asp:Content>
