<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_GatwayListModel)" %>
<form method="post" action="<%: Url.Action("UpdateSequence", New With {.IdentityType = Model.IdentityType, .IdentityID = Model.IdentityID}) %>">
<table>
<% For Each gateway As SelraVik.MDT.Web.Settings_GatewayModel In Model.Gateways
       Dim entry As Object = New With {.IdentityType = Model.IdentityType, .IdentityID = Model.IdentityID, .DefaultGateway = gateway.DefaultGateway} %>
    <tr>
        <td><%: Html.ActionLink(gateway.DefaultGateway, "Show", entry) %></td>
        <td><% If Model.Modify Then %><%: Html.ActionLink("Edit", "Edit", entry) %><% End If %>
            <% If Model.Delete Then %><button type="submit" formaction="<%: Url.Action("Delete", entry) %>">Delete</button><% End If %></td>
    </tr>
<% Next %>
</table>
<% If Model.Add Then %><p><input type="text" name="NewGateway" /> <input type="submit" value="Add" /></p><% End If %>
</form>
