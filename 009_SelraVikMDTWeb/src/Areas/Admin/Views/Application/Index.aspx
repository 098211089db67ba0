<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<%-- The applications: rows from _Search (searchstring). --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server"><%: MyRes.MDTResources.Applications %></asp:Content>
<asp:Content ContentPlaceHolderID="HeadContent" runat="server"><script src="<%: Url.Script("admin.js") %>" type="text/javascript"></script></asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2><%: MyRes.MDTResources.Applications %></h2>
    <p><%: TempData("Message") %></p>
    <p><%: Html.ActionLink("Upload Applications.xml", "Upload") %></p>
    <form id="search"><input type="text" name="searchstring" /> <input type="submit" value="Search" /></form>
    <table id="applications">
        <thead><tr><th><%: MyRes.MDTResources.Name %></th><th><%: MyRes.MDTResources.ID %></th><th></th></tr></thead>
        <tbody></tbody>
    </table>
    <form id="delete" method="post" action="<%: Url.Action("Delete") %>"><input type="hidden" name="Application" /></form>
    <script type="text/javascript">
        function search() {
            adminPost("<%= Url.Action("_Search") %>", { searchstring: document.getElementById("search").searchstring.value }, function (grid) {
                adminGrid(document.getElementById("applications"), grid, ["ApplicationName", "ApplicationID"], function (row) {
                    var id = encodeURIComponent(row.ApplicationID);
                    return [adminLink("Edit", "<%= Url.Action("Edit") %>?ID=" + id), adminLink("References", "<%= Url.Action("List") %>?ID=" + id),
                            adminButton("Delete", function () { if (confirm("Delete?")) { var f = document.getElementById("delete"); f.Application.value = row.ApplicationID; f.submit(); } })];
                });
            });
            return false;
        }
        document.getElementById("search").onsubmit = search;
        search();
    </script>
</asp:Content>
