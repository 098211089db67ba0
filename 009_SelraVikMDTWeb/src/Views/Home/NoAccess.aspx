<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">No access</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <% Html.RenderPartial("pvNoAccess")%>
</asp:Content>
