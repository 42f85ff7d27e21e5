// Shared by the pages behind the login.
function api(url, options) {
  return fetch(url, options).then(function (r) {
    if (r.status == 401) { location.href = "/"; throw new Error("not logged in"); }
    return r;
  });
}

// The settings JSON is an array of single-key objects; some values are JSON text again.
function setting(list, key) {
  for (var i = 0; i < list.length; i++) if (key in list[i]) return list[i][key];
}
function parsed(value) {
  try { return typeof value == "string" ? JSON.parse(value) : value; } catch (e) { return {}; }
}
function units(list) {
  return list.filter(function (x) { return "DelayUnit" in x; }).map(function (x) { return x.DelayUnit[0]; });
}

function showLicence() {
  api("/api/licence").then(function (r) { return r.json(); }).then(function (j) {
    var banner = document.getElementById("licence");
    banner.textContent = j.name;
    banner.hidden = !j.name;
  });
}

// Posts a form (multipart when it holds a file) and shows the answer beside it.
function postForm(form, done) {
  var body = form.enctype == "multipart/form-data" ? new FormData(form) : new URLSearchParams(new FormData(form));
  var answer = form.querySelector(".answer");
  api(form.getAttribute("action"), { method: "POST", body: body }).then(function (r) {
    return r.text().then(function (t) { answer.textContent = t; if (r.ok && done) done(); });
  });
  return false;
}

document.addEventListener("DOMContentLoaded", function () {
  var nav = document.createElement("nav");
  nav.innerHTML = '<a href="/status.html">Status</a><a href="/settings.html">Settings</a><a href="/logs.html">Logs</a><a href="/logout">Log out</a>';
  document.body.insertBefore(nav, document.body.firstChild);
  showLicence();
});
