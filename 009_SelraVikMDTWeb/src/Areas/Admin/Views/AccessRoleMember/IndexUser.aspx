<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<%-- The access roles of a user: rows from _IndexUser, removed through _Delete. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Access roles of a user</asp:Content>
<asp:Content ContentPlaceHolderID="HeadContent" runat="server"><script src="<%: Url.Script("admin.js") %>" type="text/javascript"></script></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Access roles of the user</h2>
    <table id="roles">
        <thead><tr><th><%: MyRes.MDTResources.Username %></th><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.Description %></th><th><%: MyRes.MDTResources.Type %></th><th>Instance</th><th></th></tr></thead>
        <tbody></tbody>
    </table>
    <script type="text/javascript">
        function show(grid) {
            adminGrid(document.getElementById("roles"), grid, ["UserName", "AccessRoleName", "AccessRoleDescription", "Type", "Instance"], function (row) {
                return [adminLink("Members", "<%= Url.Action("Index") %>/" + row.AccessRoleID),
                        adminButton("Delete", function () { adminPost("<%= Url.Action("_Delete") %>", { ID: row.ID, UserID: <%= ViewData("UserID") %> }, show); })];
            });
        }
        adminPost("<%= Url.Action("_IndexUser", New With {.ID = ViewData("UserID")}) %>", {}, show);
    </script>
</asp:Content>
