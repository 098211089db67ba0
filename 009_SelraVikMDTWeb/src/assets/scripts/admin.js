// Admin pages: ajax posts to the controllers (as grid requests) and tables filled from the grids' JSON {"data": [...], "total": n}.
function adminPost(url, data, done) {
    var request = new XMLHttpRequest();
    request.open("POST", url);
    request.setRequestHeader("Content-Type", "application/x-www-form-urlencoded");
    request.setRequestHeader("X-Requested-With", "XMLHttpRequest");
    request.onload = function () { done(JSON.parse(request.responseText)); };
    request.send(Object.keys(data || {}).map(function (k) {
        return [].concat(data[k]).map(function (v) { return encodeURIComponent(k) + "=" + encodeURIComponent(v); }).join("&");
    }).join("&"));
}
// Fills the table's body with one row per grid row: the named columns, then the elements links(row) gives.
function adminGrid(table, grid, columns, links) {
    var body = table.tBodies[0];
    body.innerHTML = "";
    grid.data.forEach(function (row) {
        var tr = body.insertRow();
        columns.forEach(function (c) { tr.insertCell().textContent = row[c] == null ? "" : row[c]; });
        var td = tr.insertCell();
        (links ? links(row) : []).forEach(function (e) { td.appendChild(e); td.appendChild(document.createTextNode(" ")); });
    });
}
function adminButton(text, onclick) {
    var b = document.createElement("button");
    b.type = "button"; b.textContent = text; b.onclick = onclick;
    return b;
}
function adminLink(text, href) {
    var a = document.createElement("a");
    a.href = href; a.textContent = text;
    return a;
}
