<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<%@ Import Namespace="SelraVik.MDT.Model" %>
<%@ Import Namespace="System.Linq" %>
<%-- An identity's settings, roles and packages as the MDT database holds them (read only). --%>
<% Dim identityType As String = ViewData("IdentityType"), identityID As Integer = ViewData("IdentityID")
   Dim con As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
   Dim access As New AccessService %>
<% If access.HasAccess(Page.User, identityType, identityID, AccessService.ConfigurationType.Settings, AccessService.AccessLevel.Read) Then %>
<h3><%: MyRes.MDTResources.Settings %></h3>
<table><% For Each setting As SimpleSetting In If(New Settings_Repository(con).Get(identityType, identityID), New SimpleSetting() {}).Where(Function(s) s.Value <> "" AndAlso s.Name <> "Type" AndAlso s.Name <> "ID") %>
    <tr><td><%: setting.Name %></td><td><%: setting.Value %></td></tr><% Next %></table>
<% End If %>
<% If access.HasAccess(Page.User, identityType, identityID, AccessService.ConfigurationType.Roles, AccessService.AccessLevel.Read) Then %>
<h3><%: MyRes.MDTResources.Roles %></h3>
<ol><% For Each role As Settings_Role In New Settings_RoleRepository(con).Get(identityType, identityID).OrderBy(Function(r) r.Sequence) %><li><%: role.Role %></li><% Next %></ol>
<% End If %>
<% If access.HasAccess(Page.User, identityType, identityID, AccessService.ConfigurationType.Packages, AccessService.AccessLevel.Read) Then %>
<h3><%: MyRes.MDTResources.Packages %></h3>
<ol><% For Each package As Settings_Package In New Settings_PackageRepository(con).Get(identityType, identityID).OrderBy(Function(p) p.Sequence) %><li><%: package.Packages %></li><% Next %></ol>
<% End If %>
