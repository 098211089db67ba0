<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.ComputerDetailsListModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Computer %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Computer %></h2>
    <% Html.RenderPartial("~/Views/Identity/Grid.ascx", Model.AccessLevelSet, New ViewDataDictionary From {{"Columns", New String() {"ID", "Description", "AssetTag", "UUID", "SerialNumber", "MacAddress"}}, {"RowType", GetType(ComputerDetailsModel)}})%>
</asp:Content>
