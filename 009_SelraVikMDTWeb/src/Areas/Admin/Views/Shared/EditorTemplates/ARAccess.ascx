<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of Byte)" %>
<%-- An access level (AccessService.AccessLevel: Read 1, Write 2, Create 4, Delete 8, Deny 16) of one area, as the sum of its flags. --%>
<% Dim levels As String()() = {New String() {"0", "None"}, New String() {"1", "Read"}, New String() {"3", "Read, write"}, New String() {"7", "Read, write, create"},
                               New String() {"15", "Read, write, create, delete"}, New String() {"16", "Deny"}}
   Dim known As Boolean = False %>
<select name="<%: ViewData.TemplateInfo.HtmlFieldPrefix %>">
<% For Each level As String() In levels
       known = known OrElse level(0) = CStr(Model) %>
    <option value="<%: level(0) %>"<%= If(level(0) = CStr(Model), " selected=""selected""", "") %>><%: level(1) %></option>
<% Next
   If Not known Then %>
    <option value="<%: Model %>" selected="selected"><%: Model %></option>
<% End If %>
</select>
