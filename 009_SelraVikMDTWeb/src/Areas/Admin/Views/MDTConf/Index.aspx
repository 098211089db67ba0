<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.MDTConfigurationModel)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">MDT database configuration</asp:Content>
<asp:Content ContentPlaceHolderID="HeadContent" runat="server">
    <script src="<%: Url.Script("mdtconf.js") %>" type="text/javascript"></script>
</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>MDT database configuration</h2>
    <% Using Html.BeginForm("Update", "MDTConf", FormMethod.Post, New With {.id = "mdtconf", .data_hubs = Url.Content("~/signalr")})%>
        <%: Html.ValidationSummary(True) %>
        <div class="editor-label"><%: Html.LabelFor(Function(m) m.MDTDBServer) %></div>
        <div class="editor-field"><%: Html.TextBoxFor(Function(m) m.MDTDBServer) %> <%: Html.ValidationMessageFor(Function(m) m.MDTDBServer) %></div>
        <div class="editor-label"><%: Html.LabelFor(Function(m) m.MDTDBName) %></div>
        <div class="editor-field"><%: Html.TextBoxFor(Function(m) m.MDTDBName, New With {.list = "MDTDatabases"}) %> <%: Html.ValidationMessageFor(Function(m) m.MDTDBName) %>
            <datalist id="MDTDatabases">
            <% If Model.MDTDatabases IsNot Nothing Then
                   For Each database As String In Model.MDTDatabases %>
                <option value="<%: database %>"><%: database %></option>
            <%     Next
               End If %>
            </datalist>
        </div>
        <div class="editor-label"><%: Html.LabelFor(Function(m) m.MDTDBUsername) %></div>
        <div class="editor-field"><%: Html.TextBoxFor(Function(m) m.MDTDBUsername) %></div>
        <div class="editor-label"><%: Html.LabelFor(Function(m) m.MDTDBPassword) %></div>
        <div class="editor-field"><%: Html.PasswordFor(Function(m) m.MDTDBPassword, New With {.value = Model.MDTDBPassword}) %></div>
        <div class="editor-field"><%: Html.CheckBoxFor(Function(m) m.MDTDBIntegratedSecurity) %> <%: Html.LabelFor(Function(m) m.MDTDBIntegratedSecurity) %></div>
        <div class="editor-field"><%: Html.CheckBoxFor(Function(m) m.EnhancedSecurity) %> <%: Html.LabelFor(Function(m) m.EnhancedSecurity) %></div>
        <p>
            <input type="button" id="evaluate" value="Evaluate database" />
            <input type="button" id="upgrade" value="Create or upgrade database" />
        </p>
        <p>
            <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Save %>" />
            <input type="submit" name="SaveChanges" value="<%: MyRes.MDTResources.Cancel %>" formnovalidate="formnovalidate" />
        </p>
    <% End Using %>
    <div id="version"></div>
    <div id="status"></div>
</asp:Content>
