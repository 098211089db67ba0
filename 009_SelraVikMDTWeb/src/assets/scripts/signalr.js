// Stands in for SignalR 0.5's JavaScript client: a tiny client of the hub stand-in under ~/signalr.
//   var connection = signalR.connection("/signalr"), hub = connection.hub("MDTHub");
//   hub.setStatus = function (msg) { ... };            // methods the server calls on Caller/Clients
//   connection.start(function () { hub.invoke("getVersion", ["x"], function (result, error) { ... }); });
// hub.state is sent with every call (read on the server as Caller.Name) and comes back changed.
var signalR = (function () {
    function post(url, body, done) {
        var request = new XMLHttpRequest();
        request.open("POST", url);
        request.setRequestHeader("Content-Type", "application/json");
        request.onload = function () { done(request.status == 200 ? JSON.parse(request.responseText) : null, request.status); };
        request.onerror = function () { done(null, 0); };
        request.send(JSON.stringify(body));
    }

    function Connection(url) { this.url = url; this.hubs = {}; }
    Connection.prototype.hub = function (name) {
        return this.hubs[name] || (this.hubs[name] = { connection: this, name: name, state: {}, invoke: invoke });
    };
    Connection.prototype.start = function (done) {
        var connection = this;
        post(this.url + "/connect", { Hubs: Object.keys(this.hubs) }, function (answer) {
            connection.id = answer.ConnectionId;
            connection.poll();
            if (done) done();
        });
    };
    Connection.prototype.poll = function () {
        var connection = this;
        post(this.url + "/poll", { ConnectionId: this.id }, function (messages, status) {
            (messages || []).forEach(function (message) {
                var hub = connection.hubs[message.Hub];
                if (hub && typeof hub[message.Method] == "function") hub[message.Method].apply(hub, message.Args || []);
            });
            // 404: the application started afresh (its settings changed) and knows this connection no more.
            if (status == 404) connection.start(); else setTimeout(function () { connection.poll(); }, status == 200 ? 0 : 2000);
        });
    };

    function invoke(method, args, done) {
        var hub = this;
        post(hub.connection.url + "/send", { ConnectionId: hub.connection.id, Hub: hub.name, Method: method, Args: args || [], State: hub.state }, function (answer) {
            if (answer && answer.State) hub.state = answer.State;
            if (done) done(answer ? answer.Result : null, answer ? answer.Error : "No answer from the server");
        });
    }

    return { connection: function (url) { return new Connection(url || "/signalr"); } };
})();
