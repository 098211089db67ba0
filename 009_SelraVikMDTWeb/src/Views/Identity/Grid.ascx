<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl(Of SelraVik.MDT.Web.AccessLevelSet)" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<%-- The list of a controller's identities: rows come from its _Index grid action as JSON. --%>
<% Dim cols As String() = ViewData("Columns")
   Dim rowType As Type = ViewData("RowType") %>
<% If Model.Details And AccessService.AccessLevel.Create Then %>
<p><%: Html.ActionLink("New", "New") %></p>
<% End If %>
<form id="gridSearch" action="#" onsubmit="gridLoad(); return false;">
    <input type="text" id="SearchString" name="SearchString" /> <input type="submit" value="Search" />
</form>
<table id="grid">
    <thead><tr><% For Each c As String In cols %><th><%: ModelMetadataProviders.Current.GetMetadataForProperty(Nothing, rowType, c).GetDisplayName() %></th><% Next %><th></th></tr></thead>
    <tbody></tbody>
</table>
<script type="text/javascript">
    var gridCols = ["<%= String.Join(""", """, cols) %>"];
    var gridLinks = { "Overview": "<%= Url.Action("Overview") %>"<% If Model.Details And AccessService.AccessLevel.Write Then %>, "Edit": "<%= Url.Action("Edit") %>"<% End If %><% If Model.Details And AccessService.AccessLevel.Delete Then %>, "Delete": "<%= Url.Action("Delete") %>"<% End If %> };
    function gridLoad() {
        var x = new XMLHttpRequest();
        x.open("POST", "<%= Url.Action("_Index") %>");
        x.setRequestHeader("Content-Type", "application/x-www-form-urlencoded");
        x.setRequestHeader("X-Requested-With", "XMLHttpRequest");
        x.onload = function () {
            var body = document.querySelector("#grid tbody");
            body.innerHTML = "";
            JSON.parse(x.responseText).data.forEach(function (row) {
                var tr = body.insertRow();
                gridCols.forEach(function (c) { tr.insertCell().textContent = row[c] == null ? "" : row[c]; });
                var td = tr.insertCell();
                for (var name in gridLinks) {
                    var a = document.createElement("a");
                    a.href = gridLinks[name] + "?id=" + row.ID;
                    a.textContent = name;
                    if (name == "Delete") a.onclick = function () { if (confirm("Delete?")) { var f = document.createElement("form"); f.method = "post"; f.action = this.href; document.body.appendChild(f); f.submit(); } return false; };
                    td.appendChild(a); td.appendChild(document.createTextNode(" "));
                }
            });
        };
        x.send("SearchString=" + encodeURIComponent(document.getElementById("SearchString").value));
    }
    gridLoad();
</script>
