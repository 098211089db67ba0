<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.ComputerDetailsModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Computer %></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Computer %></h2>
    <% Using Html.BeginForm("Create", "Computer")%>
        <%: Html.ValidationSummary(True) %>
        <%: Html.EditorForModel() %>
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
        <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" />
    <% End Using%>
</asp:Content>
