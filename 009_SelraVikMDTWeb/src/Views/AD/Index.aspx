<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<%-- The OU picker: each node's children come from _GetOUs when it is opened; a click picks its path. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">OU</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <p>OU: <input type="text" id="OU" size="80" /></p>
    <ul id="OUs"></ul>
    <script type="text/javascript">
        function ouLoad(list, path) {
            var x = new XMLHttpRequest();
            x.open("POST", "<%= Url.Action("_GetOUs") %>");
            x.setRequestHeader("Content-Type", "application/x-www-form-urlencoded");
            x.onload = function () {
                JSON.parse(x.responseText).forEach(function (node) {
                    var item = list.appendChild(document.createElement("li"));
                    var open = item.appendChild(document.createElement("button"));
                    open.textContent = "+";
                    open.onclick = function () { if (!item.querySelector("ul")) ouLoad(item.appendChild(document.createElement("ul")), node.Value); };
                    var a = item.appendChild(document.createElement("a"));
                    a.href = "#"; a.textContent = " " + node.Text;
                    a.onclick = function () { document.getElementById("OU").value = node.Value; return false; };
                });
            };
            x.send("path=" + encodeURIComponent(path));
        }
        ouLoad(document.getElementById("OUs"), "");
    </script>
</asp:Content>
