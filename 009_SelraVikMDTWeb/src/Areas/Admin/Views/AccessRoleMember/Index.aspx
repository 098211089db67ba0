<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.AccessRoleDetailsModel)" %>
<%-- The members of an access role: rows from _Index, removed through _Delete. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Access role members</asp:Content>
<asp:Content ContentPlaceHolderID="HeadContent" runat="server"><script src="<%: Url.Script("admin.js") %>" type="text/javascript"></script></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Access role <%: Model.Name %></h2>
    <p><%: Model.Description %> (<%: MyRes.MDTResources.Type %> <%: Model.Type %>, <%: MyRes.MDTResources.Group %> <%: Model.GroupName %>)</p>
    <p><%: Html.ActionLink("Assign users", "AssignUsers", New With {.ID = Model.ID}) %></p>
    <table id="members">
        <thead><tr><th><%: MyRes.MDTResources.Username %></th><th><%: MyRes.MDTResources.Firstname %></th><th><%: MyRes.MDTResources.Lastname %></th><th>Instance</th><th></th></tr></thead>
        <tbody></tbody>
    </table>
    <script type="text/javascript">
        function show(grid) {
            adminGrid(document.getElementById("members"), grid, ["UserName", "Firstname", "Lastname", "Instance"], function (row) {
                return [adminLink("Roles of user", "<%= Url.Action("IndexUser") %>/" + row.UserID),
                        adminButton("Delete", function () { adminPost("<%= Url.Action("_Delete") %>", { ID: row.ID, AccessRoleID: <%= Model.ID %> }, show); })];
            });
        }
        adminPost("<%= Url.Action("_Index", New With {.ID = Model.ID}) %>", {}, show);
    </script>
</asp:Content>
