<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl" %>
<%-- Picks packages to add to an identity from an SCCM 2007 site's database: rows from _Search, the ticked
     ones ("PackageID:ProgramName") go to _SelectPackages. --%>
<div class="search" data-url="<%: Url.Action("_Search") %>" data-add="<%: Url.Action("_SelectPackages", New With {.IdentityID = ViewBag.IdentityID, .IdentityType = ViewBag.IdentityType}) %>"
     data-id="PackageProgramName" data-name="PackageName" data-field="checkedPackages">
    <select name="SiteCode"><% For Each site As Object In ViewBag.SCCMSites %><option value="<%: site.SiteCode %>"><%: site.SiteName %></option><% Next %></select>
    <input type="text" name="searchstring" value="<%: ViewBag.Searchstring %>" />
    <button type="button" onclick="appSearch(this)">Search</button>
    <table><tbody></tbody></table>
    <button type="button" onclick="appAdd(this)">Add</button>
    <%: Html.ActionLink("Cancel", "Index", New With {.IdentityID = ViewBag.IdentityID, .IdentityType = ViewBag.IdentityType}) %>
</div>
