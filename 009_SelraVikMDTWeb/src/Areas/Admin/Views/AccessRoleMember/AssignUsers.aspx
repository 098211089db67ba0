<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of SelraVik.MDT.Web.Areas.Admin.AccessRoleDetailsModel)" %>
<%-- Posts the ticked users (checkedUsers) and the instance IDs typed in (checkedEntities; none: every instance),
     then follows the redirect the answer names. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Assign users</asp:Content>
<asp:Content ContentPlaceHolderID="HeadContent" runat="server"><script src="<%: Url.Script("admin.js") %>" type="text/javascript"></script></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Assign users to access role <%: Model.Name %></h2>
    <form id="assign" action="<%: Url.Action("AssignUsers", New With {.ID = Model.ID}) %>">
        <table>
            <tr><th></th><th><%: MyRes.MDTResources.Username %></th><th><%: MyRes.MDTResources.Firstname %></th><th><%: MyRes.MDTResources.Lastname %></th></tr>
        <% For Each u As SelraVik.MDT.Web.Areas.Admin.UserListModel In New SelraVik.MDT.Web.Areas.Admin.UserService().GetUsers() %>
            <tr><td><input type="checkbox" name="checkedUsers" value="<%: u.ID %>" /></td><td><%: u.Username %></td><td><%: u.Firstname %></td><td><%: u.Lastname %></td></tr>
        <% Next %>
        </table>
        <p><label for="entities">Instances (<%: MyRes.MDTResources.ID %>s of the <%: MyRes.MDTResources.Type %> <%: Model.Type %>, comma separated; empty: all)</label>
           <input type="text" id="entities" /></p>
        <input type="submit" value="<%: MyRes.MDTResources.Save %>" />
        <%: Html.ActionLink(MyRes.MDTResources.Cancel, "Index", New With {.ID = Model.ID}) %>
    </form>
    <script type="text/javascript">
        document.getElementById("assign").onsubmit = function () {
            var users = [].map.call(this.querySelectorAll("input[name=checkedUsers]:checked"), function (c) { return c.value; });
            var entities = document.getElementById("entities").value.split(",").map(function (s) { return s.trim(); }).filter(function (s) { return s; });
            adminPost(this.action, { checkedUsers: users, checkedEntities: entities }, function (answer) { location.href = answer.redirect; });
            return false;
        };
    </script>
</asp:Content>
