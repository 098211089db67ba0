<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of String)" %>
<%-- The identity type an access role applies to; A: all types. --%>
<select name="<%: ViewData.TemplateInfo.HtmlFieldPrefix %>">
<% For Each t As String() In New String()() {New String() {"A", "All"}, New String() {"C", MyRes.MDTResources.Computer}, New String() {"L", MyRes.MDTResources.Location},
                                             New String() {"M", MyRes.MDTResources.MakeModel}, New String() {"R", MyRes.MDTResources.Role}} %>
    <option value="<%: t(0) %>"<%= If(t(0) = Model, " selected=""selected""", "") %>><%: t(1) %></option>
<% Next %>
</select>
