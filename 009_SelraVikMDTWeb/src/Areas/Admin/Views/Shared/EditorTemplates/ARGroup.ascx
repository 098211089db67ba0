<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of Integer)" %>
<%-- The settings group (Admin/Group) whose categories the role's Settings level applies to. --%>
<select name="<%: ViewData.TemplateInfo.HtmlFieldPrefix %>">
<% For Each g As SelraVik.MDT.Web.Areas.Admin.GroupListModel In New SelraVik.MDT.Web.Areas.Admin.GroupService().GetGroups() %>
    <option value="<%: g.ID %>"<%= If(g.ID = Model, " selected=""selected""", "") %>><%: g.Name %></option>
<% Next %>
</select>
