<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<%-- The SCCM sites: MDTHub.discoverEnvironment reads them from a site server (WMI); rows from _Index, the site
     database's server and credentials changed through _Update, a site removed through _Delete. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">SCCM sites</asp:Content>
<asp:Content ContentPlaceHolderID="HeadContent" runat="server"><script src="<%: Url.Script("admin.js") %>" type="text/javascript"></script></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>SCCM sites</h2>
    <table id="sites">
        <thead><tr><th>Site code</th><th><%: MyRes.MDTResources.Name %></th><th>Server</th><th>Database server</th><th>Database</th><th>Provider version</th><th><%: MyRes.MDTResources.Default %></th><th></th></tr></thead>
        <tbody></tbody>
    </table>
    <form id="site">
        <input type="text" name="SiteCode" readonly="readonly" placeholder="Site code" />
        <input type="text" name="DBServer" placeholder="Database server" /> <input type="text" name="DBName" placeholder="Database" />
        <input type="text" name="DBUsername" placeholder="<%: MyRes.MDTResources.Username %>" /> <input type="password" name="DBPassword" placeholder="Password" />
        <label><input type="checkbox" name="DBIntegratedSecurity" /> <%: MyRes.MDTResources.IntegratedSecurityLong %></label>
        <input type="text" name="ApplicationCollectionID" placeholder="Application collection" />
        <button type="button" onclick="update()">Update</button>
    </form>
    <h3>Discover sites from a site server</h3>
    <form id="discover">
        <input type="text" name="Servername" placeholder="Server" /> <input type="text" name="Username" placeholder="<%: MyRes.MDTResources.Username %>" />
        <input type="password" name="Password" placeholder="Password" /> <input type="submit" value="Discover" />
    </form>
    <pre id="status"></pre>
    <script type="text/javascript">
        var url = "<%= Url.Action("Index") %>".replace(/\/Index$/, "") + "/", rows = {};
        var fields = ["SiteCode", "DBServer", "DBName", "DBUsername", "DBPassword", "ApplicationCollectionID"];
        function show(grid) {
            adminGrid(document.getElementById("sites"), grid, ["SiteCode", "SiteName", "ServerName", "DBServer", "DBName", "ProviderVersion", "Default"], function (row) {
                rows[row.SiteCode] = row;
                return [adminButton("Edit", function () {
                            var f = document.getElementById("site");
                            fields.forEach(function (n) { f[n].value = row[n] || ""; });
                            f.DBIntegratedSecurity.checked = row.DBIntegratedSecurity;
                        }),
                        adminButton("Delete", function () { adminPost(url + "_Delete", { ID: row.SiteCode }, show); })];
            });
        }
        function update() {
            var f = document.getElementById("site"), data = {}, row = rows[f.SiteCode.value];
            for (var n in row) data[n] = row[n] == null ? "" : row[n];
            fields.forEach(function (n) { data[n] = f[n].value; });
            data.DBIntegratedSecurity = f.DBIntegratedSecurity.checked;
            adminPost(url + "_Update", data, show);
        }
        function refresh() { adminPost(url + "_Index", {}, show); }
        refresh();
        var connection = signalR.connection("<%= Url.Content("~/signalr") %>"), hub = connection.hub("MDTHub");
        hub.setStatus = function (message) { document.getElementById("status").textContent += message + "\n"; };
        hub.refreshGrid = refresh;
        connection.start();
        document.getElementById("discover").onsubmit = function () {
            document.getElementById("status").textContent = "";
            hub.invoke("discoverEnvironment", [this.Servername.value, this.Username.value, this.Password.value], function (result, error) { if (error) hub.setStatus(error); });
            return false;
        };
    </script>
</asp:Content>
