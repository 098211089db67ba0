<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl" %>
<div class="noaccess">
    <h2>No access</h2>
    <p>You have no permission for the requested action. Ask an administrator of the MDT Front End for access.</p>
</div>
