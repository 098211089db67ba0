<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl" %>
<input type="text" name="NewADSite-input" list="adsites" value="<%: ViewData("ADSite") %>" onfocus="siteList(this, '<%= Url.Action("_GetSites") %>')" /><datalist id="adsites"></datalist>
