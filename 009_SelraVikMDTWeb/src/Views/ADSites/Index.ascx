<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.Settings_ADSiteListModel)" %>
<%-- The site field keeps the picker's name (NewADSite-input); its suggestions come from _GetSites. --%>
<form method="post" action="<%: Url.Action("UpdateSequence", New With {.IdentityType = Model.IdentityType, .IdentityID = Model.IdentityID}) %>">
<table>
<% For Each site As SelraVik.MDT.Web.Settings_ADSiteModel In Model.ADSites
       Dim entry As Object = New With {.IdentityType = Model.IdentityType, .IdentityID = Model.IdentityID, .ADSite = site.ADSite} %>
    <tr>
        <td><%: Html.ActionLink(site.ADSite, "Show", entry) %></td>
        <td><% If Model.Modify Then %><%: Html.ActionLink("Edit", "Edit", entry) %><% End If %>
            <% If Model.Delete Then %><button type="submit" formaction="<%: Url.Action("Delete", entry) %>">Delete</button><% End If %></td>
    </tr>
<% Next %>
</table>
<% If Model.Add Then %><p><% Html.RenderPartial("SiteInput") %> <input type="submit" value="Add" /></p><% End If %>
</form>
