<%@ Control Language="VB" Inherits="System.Web.Mvc.ViewUserControl" %>
<%@ Import Namespace="SelraVik.MDT.Web" %>
<%-- An identity's lists, each loaded from its controller into a div.part; forms and links inside
     a part are sent from the page and the part shows the answer. --%>
<% Dim route As Object = New With {.IdentityType = ViewData("IdentityType"), .IdentityID = ViewData("IdentityID")} %>
<h2><%: ViewData("IdentityName") %></h2>
<p><%: Html.ActionLink(MyRes.MDTResources.Details, "Show", CStr(ViewData("IdentityType")), New With {.id = ViewData("IdentityID")}, Nothing) %></p>
<h3><%: MyRes.MDTResources.Settings %></h3>
<div class="part" data-url="<%: Url.Action("Index", "Settings", route) %>"></div>
<h3><%: MyRes.MDTResources.Roles %></h3>
<div class="part" data-url="<%: Url.Action("Index", "Roles", route) %>"></div>
<h3><%: MyRes.MDTResources.Packages %></h3>
<div class="part" data-url="<%: Url.Action("Index", "Packages", route) %>"></div>
<h3><%: MyRes.MDTResources.Applications %></h3>
<div class="part" data-url="<%: Url.Action("Index", "Applications", route) %>"></div>
<h3><%: MyRes.MDTResources.Administrators %></h3>
<div class="part" data-url="<%: Url.Action("Index", "Administrators", route) %>"></div>
<% If ViewData("IdentityType") = "Location" Then %>
<h3><%: MyRes.MDTResources.Gateways %></h3>
<div class="part" data-url="<%: Url.Action("Index", "Gateways", route) %>"></div>
<h3>AD sites</h3>
<div class="part" data-url="<%: Url.Action("Index", "ADSites", route) %>"></div>
<% End If %>
<script type="text/javascript">
    function partLoad(div, url, body) {
        var x = new XMLHttpRequest();
        x.open(body ? "POST" : "GET", url);
        x.setRequestHeader("X-Requested-With", "XMLHttpRequest");
        x.onload = function () { div.innerHTML = x.responseText; };
        x.send(body || null);
    }
    document.querySelectorAll("div.part").forEach(function (div) { partLoad(div, div.getAttribute("data-url")); });
    document.addEventListener("submit", function (e) {
        var div = e.target.closest("div.part");
        if (!div) return;
        e.preventDefault();
        var data = new URLSearchParams(new FormData(e.target));
        if (e.submitter && e.submitter.name) data.append(e.submitter.name, e.submitter.value);
        partLoad(div, (e.submitter && e.submitter.getAttribute("formaction")) || e.target.action, data);
    });
    document.addEventListener("click", function (e) {
        var a = e.target.closest("div.part a");
        if (!a || a.target) return;
        e.preventDefault();
        partLoad(a.closest("div.part"), a.href);
    });
    function partPost(url, body, done) {
        var x = new XMLHttpRequest();
        x.open("POST", url);
        x.setRequestHeader("X-Requested-With", "XMLHttpRequest");
        x.onload = function () { done(JSON.parse(x.responseText)); };
        x.send(body);
    }
    function appSearch(button) {
        var box = button.closest("div.search"), body = box.querySelector("tbody");
        var id = box.getAttribute("data-id") || "ApplicationID", name = box.getAttribute("data-name") || "ApplicationName";
        var query = new URLSearchParams({ SiteCode: box.querySelector("select").value, searchstring: box.querySelector("input").value });
        partPost(box.getAttribute("data-url"), query, function (answer) {
            body.innerHTML = "";
            answer.data.forEach(function (app) {
                var cell = body.insertRow().insertCell();
                if (box.hasAttribute("data-add")) {
                    cell.innerHTML = '<label><input type="checkbox" /> </label>';
                    cell.querySelector("input").value = app[id];
                    cell.querySelector("label").appendChild(document.createTextNode(app[name] + (box.hasAttribute("data-id") ? " (" + app[id] + ")" : "")));
                } else {
                    var a = cell.appendChild(document.createElement("a"));
                    a.href = box.getAttribute("data-select") + "&" + new URLSearchParams({ ID: app.ApplicationID, ApplicationName: app.ApplicationName });
                    a.textContent = app.ApplicationName;
                }
            });
        });
    }
    function appAdd(button) {
        var box = button.closest("div.search"), query = new URLSearchParams();
        box.querySelectorAll("input:checked").forEach(function (c) { query.append(box.getAttribute("data-field") || "checkedApplications", c.value); });
        partPost(box.getAttribute("data-add"), query, function (answer) { partLoad(box.closest("div.part"), answer.redirect); });
    }
    function siteList(input, url) {
        partPost(url, null, function (sites) {
            var list = document.getElementById(input.getAttribute("list"));
            list.innerHTML = "";
            sites.forEach(function (site) { list.appendChild(document.createElement("option")).value = site.Value; });
        });
    }
    function moveRow(button, up) {
        var row = button.closest("tr"), other = up ? row.previousElementSibling : row.nextElementSibling;
        if (other) row.parentNode.insertBefore(row, up ? other : other.nextSibling);
    }
</script>
