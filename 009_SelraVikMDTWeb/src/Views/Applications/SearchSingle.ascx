<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl" %>
<%-- Picks the application that replaces one entry: rows from _Search, each links to _SelectApplication. --%>
<div class="search" data-url="<%: Url.Action("_Search") %>" data-select="<%: Url.Action("_SelectApplication", New With {.IdentityID = ViewBag.IdentityID, .IdentityType = ViewBag.IdentityType, .Sequence = ViewBag.Sequence, .OldApplication = ViewBag.OldApplication}) %>">
    <select name="SiteCode"><% For Each site As Object In ViewBag.SCCMSites %><option value="<%: site.SiteCode %>"><%: site.SiteName %></option><% Next %></select>
    <input type="text" name="searchstring" value="<%: ViewBag.Searchstring %>" />
    <button type="button" onclick="appSearch(this)">Search</button>
    <table><tbody></tbody></table>
    <%: Html.ActionLink("Cancel", "Edit", New With {.IdentityID = ViewBag.IdentityID, .IdentityType = ViewBag.IdentityType, .Sequence = ViewBag.Sequence}) %>
</div>
