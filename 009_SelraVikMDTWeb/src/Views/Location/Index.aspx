<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.LocationDetailsListModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Location %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Location %></h2>
    <% Html.RenderPartial("~/Views/Identity/Grid.ascx", Model.AccessLevelSet, New ViewDataDictionary From {{"Columns", New String() {"ID", "Location"}}, {"RowType", GetType(LocationDetailsModel)}})%>
</asp:Content>
