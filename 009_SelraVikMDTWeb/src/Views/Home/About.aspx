<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">About</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>About</h2>
    <p>A web front end for the MDT deployment database, version <%: GetType(SelraVik.MDT.Web.HomeController).Assembly.GetName().Version.ToString() %>.</p>
    <p><%: Html.ActionLink("Release history", "ReleaseHistory")%></p>
</asp:Content>
