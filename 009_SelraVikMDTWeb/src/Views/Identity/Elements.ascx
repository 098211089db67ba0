<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<%-- The ordered entries of an identity (applications, administrators, roles or packages; a Settings_ElementListModel or
     Settings_RoleListModel): edit, delete, move and save the order, add (a role from the available ones). --%>
<form method="post" action="<%: Url.Action("UpdateSequence", New With {.IdentityType = Model.IdentityType, .IdentityID = Model.IdentityID}) %>">
<table>
<% Dim i As Integer = 0
   For Each element As Object In Model.Elements
       Dim entry As Object = New With {.IdentityType = Model.IdentityType, .IdentityID = Model.IdentityID, .Sequence = element.Sequence} %>
    <tr>
        <td><input type="hidden" name="Elements[<%= i %>]" value="<%: element.Value %>" /><%: Html.ActionLink(CStr(element.Value), "Show", entry) %></td>
        <td><% If Model.Modify Then %>
            <button type="button" onclick="moveRow(this, true)">Up</button> <button type="button" onclick="moveRow(this, false)">Down</button>
            <%: Html.ActionLink("Edit", "Edit", entry) %>
            <% End If %>
            <% If Model.Delete Then %><button type="submit" formaction="<%: Url.Action("Delete", entry) %>">Delete</button><% End If %></td>
    </tr>
<%   i += 1
   Next %>
</table>
<% If Model.Modify Then %><input type="submit" name="EditSequence" value="<%: MyRes.MDTResources.Save %>" /><% End If %>
<% If Model.Add Then %>
    <p><% If Model.ElementType = "Roles" Then %><%: Html.DropDownList("NewRole", CType(Model.AvailableRoles, SelectList), "") %><% Else %><input type="text" name="New<%= Model.ElementType.TrimEnd("s"c) %>" /><% End If %> <input type="submit" value="Add" />
    <% If Model.ElementType = "Applications" OrElse Model.ElementType = "Packages" Then %><%: Html.ActionLink("Search", "Search", New With {.IdentityType = Model.IdentityType, .IdentityID = Model.IdentityID}) %><% End If %></p>
<% End If %>
</form>
