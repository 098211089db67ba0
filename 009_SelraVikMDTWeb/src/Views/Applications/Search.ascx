<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl" %>
<%-- Picks applications to add to an identity: rows from _Search, the ticked ones go to _SelectApplications. --%>
<div class="search" data-url="<%: Url.Action("_Search") %>" data-add="<%: Url.Action("_SelectApplications", New With {.IdentityID = ViewBag.IdentityID, .IdentityType = ViewBag.IdentityType}) %>">
    <select name="SiteCode"><% For Each site As Object In ViewBag.SCCMSites %><option value="<%: site.SiteCode %>"><%: site.SiteName %></option><% Next %></select>
    <input type="text" name="searchstring" value="<%: ViewBag.Searchstring %>" />
    <button type="button" onclick="appSearch(this)">Search</button>
    <table><tbody></tbody></table>
    <button type="button" onclick="appAdd(this)">Add</button>
    <%: Html.ActionLink("Cancel", "Index", New With {.IdentityID = ViewBag.IdentityID, .IdentityType = ViewBag.IdentityType}) %>
</div>
