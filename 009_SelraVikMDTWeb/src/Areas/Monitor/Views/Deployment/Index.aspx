<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Collections.Generic.List(Of SelraVik.MDT.Monitoring.Model.MonitoringEvent))" %>
<%-- The deployments: the monitoring events of the MDT database, and the Chat hub, whose messages (from
     pages and deploying computers) reach every connected page. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Deployments</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Deployments</h2>
    <table id="events">
        <tr><th>Event</th></tr>
    <% For Each monitoringEvent As SelraVik.MDT.Monitoring.Model.MonitoringEvent In Model %>
        <tr><td><%: monitoringEvent.ID %></td></tr>
    <% Next %>
    </table>
    <h3>Chat</h3>
    <p>Connection: <span id="connection"></span></p>
    <form id="chat"><input type="text" name="message" /> <input type="submit" value="Send" /></form>
    <ul id="messages"></ul>
    <script type="text/javascript">
        var connection = signalR.connection("<%= Url.Content("~/signalr") %>"), chat = connection.hub("Chat");
        chat.addMessage = function (message) {
            var li = document.createElement("li");
            li.textContent = message;
            document.getElementById("messages").appendChild(li);
        };
        connection.start(function () {
            chat.invoke("connected", [], function (id) { document.getElementById("connection").textContent = id; });
        });
        document.getElementById("chat").onsubmit = function () {
            chat.invoke("Send", [this.message.value]);
            this.message.value = "";
            return false;
        };
    </script>
</asp:Content>
