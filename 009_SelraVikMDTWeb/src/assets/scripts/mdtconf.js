// The MDT configuration page (Admin/MDTConf): evaluates, creates or upgrades the MDT database through
// MDTHub with the settings typed into the form, and shows the hub's status messages.
window.addEventListener("load", function () {
    var form = document.getElementById("mdtconf"), status = document.getElementById("status");
    var connection = signalR.connection(form.getAttribute("data-hubs")), hub = connection.hub("MDTHub");

    hub.clearStatus = function () { status.innerHTML = ""; };
    hub.setStatus = function (message) { status.innerHTML += message + "\n"; };
    hub.setEnhancedSecurity = function (enabled) { document.getElementById("EnhancedSecurity").checked = enabled; };
    hub.saveChanges = function () { form.querySelector("input[type=submit][name=SaveChanges]").click(); };

    function settings() {
        return [form.MDTDBServer.value, form.MDTDBName.value, document.getElementById("MDTDBIntegratedSecurity").checked,
                form.MDTDBUsername.value, form.MDTDBPassword.value];
    }
    function call(method, args) {
        hub.invoke(method, args, function (result, error) { if (error) hub.setStatus(error); });
    }

    connection.start(function () {
        hub.invoke("getVersion", [form.MDTDBName.value], function (version) {
            if (version) document.getElementById("version").textContent = version;
        });
    });
    document.getElementById("evaluate").onclick = function () { call("evaluateMDTDatabase", settings()); };
    document.getElementById("upgrade").onclick = function () { call("upgradeMDTDatabase", settings()); };
});
