<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.MakeModelDetailsListModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.MakeModel %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.MakeModel %></h2>
    <% Html.RenderPartial("~/Views/Identity/Grid.ascx", Model.AccessLevelSet, New ViewDataDictionary From {{"Columns", New String() {"ID", "Make", "Model"}}, {"RowType", GetType(MakeModelDetailsModel)}})%>
</asp:Content>
