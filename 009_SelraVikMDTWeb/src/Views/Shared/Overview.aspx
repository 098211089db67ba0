<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.OverviewModel)" %>
<%-- The overview of a computer, location, make/model or role (their controllers' Overview action). --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: Model.Identity.Name %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <% Html.RenderPartial("~/Views/Identity/Parts.ascx", Nothing, New ViewDataDictionary From {{"IdentityType", Model.Controller}, {"IdentityID", Model.Identity.ID}, {"IdentityName", Model.Identity.Type & " " & Model.Identity.Name}}) %>
</asp:Content>
