<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<%-- The AD sites: rows from _Index, changed through _Create, _Update and _Delete; MDTHub.getSites reads them from a domain. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">AD sites</asp:Content>
<asp:Content ContentPlaceHolderID="HeadContent" runat="server"><script src="<%: Url.Script("admin.js") %>" type="text/javascript"></script></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>AD sites</h2>
    <table id="sites">
        <thead><tr><th>Site</th><th><%: MyRes.MDTResources.Location %></th><th><%: MyRes.MDTResources.Description %></th><th>Hide</th><th></th></tr></thead>
        <tbody></tbody>
    </table>
    <form id="site">
        <input type="text" name="SiteName" placeholder="Site" /> <input type="text" name="Location" placeholder="<%: MyRes.MDTResources.Location %>" />
        <input type="text" name="Description" placeholder="<%: MyRes.MDTResources.Description %>" /> <label><input type="checkbox" name="Hide" value="true" /> Hide</label>
        <button type="button" onclick="change('_Create')">Add</button> <button type="button" onclick="change('_Update')">Update</button>
    </form>
    <h3>Discover sites from Active Directory</h3>
    <form id="discover">
        <input type="text" name="Domain" placeholder="Domain" /> <input type="text" name="Username" placeholder="<%: MyRes.MDTResources.Username %>" />
        <input type="password" name="Password" placeholder="Password" /> <input type="submit" value="Discover" />
    </form>
    <pre id="status"></pre>
    <script type="text/javascript">
        var url = "<%= Url.Action("Index") %>".replace(/\/Index$/, "") + "/";
        function show(grid) {
            adminGrid(document.getElementById("sites"), grid, ["SiteName", "Location", "Description", "Hide"], function (row) {
                return [adminButton("Edit", function () { var f = document.getElementById("site"); f.SiteName.value = row.SiteName; f.Location.value = row.Location || ""; f.Description.value = row.Description || ""; f.Hide.checked = row.Hide; }),
                        adminButton("Delete", function () { adminPost(url + "_Delete", { ID: row.SiteName }, show); })];
            });
        }
        function change(action) {
            var f = document.getElementById("site");
            adminPost(url + action, { SiteName: f.SiteName.value, Location: f.Location.value, Description: f.Description.value, Hide: f.Hide.checked }, show);
        }
        function refresh() { adminPost(url + "_Index", {}, show); }
        refresh();
        var connection = signalR.connection("<%= Url.Content("~/signalr") %>"), hub = connection.hub("MDTHub");
        hub.setStatus = function (message) { document.getElementById("status").textContent += message + "\n"; };
        hub.refreshGrid = refresh;
        connection.start();
        document.getElementById("discover").onsubmit = function () {
            document.getElementById("status").textContent = "";
            hub.invoke("getSites", [this.Domain.value, this.Username.value, this.Password.value], function (result, error) { if (error) hub.setStatus(error); });
            return false;
        };
    </script>
</asp:Content>
