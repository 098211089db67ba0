<%@ Application Codebehind="Global.asax.vb" Inherits="SelraVik.MDT.Web.MvcApplication" Language="VB" %>
