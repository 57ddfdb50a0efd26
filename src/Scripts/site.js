// Posts the named form's fields to url and shows the JSON Message; on Success goes to ReturnFlag
// (or to next, when given). onResult, when given, also gets the answer (JSON, or the HTML of a partial view).
function postForm(formId, url, onResult, next) {
    var form = document.getElementById(formId), fields = [];
    for (var i = 0; i < form.elements.length; i++) {
        var e = form.elements[i];
        if (e.name) fields.push(encodeURIComponent(e.name) + "=" + encodeURIComponent(e.value));
    }
    send(url, fields.join("&"), function (text, isJson) {
        var message = document.getElementById("message");
        if (!isJson) { message.innerHTML = text; if (onResult) onResult(text); return; }
        var answer = JSON.parse(text);
        message.textContent = answer.Message || "";
        if (onResult) onResult(answer);
        if (answer.Success && (next || answer.ReturnFlag)) location.href = resolve(next || answer.ReturnFlag);
    });
}

// Fetches a JSON list with the search text posted as the filter's first value, and hands it to render.
function fetchList(url, searchText, render) {
    var body = searchText ? "logic=and&filters%5B0%5D.value=" + encodeURIComponent(searchText) : "";
    send(url, body, function (text) { render(JSON.parse(text)); });
}

function send(url, body, done) {
    var request = new XMLHttpRequest();
    request.open("POST", resolve(url));
    request.setRequestHeader("Content-Type", "application/x-www-form-urlencoded");
    request.setRequestHeader("X-Requested-With", "XMLHttpRequest");
    request.onload = function () {
        done(request.responseText, (request.getResponseHeader("Content-Type") || "").indexOf("json") >= 0);
    };
    request.send(body);
}

function resolve(path) { return path.charAt(0) === "/" || path.indexOf("://") > 0 ? path : "/" + path; }

function escapeHtml(text) {
    var div = document.createElement("div");
    div.textContent = text == null ? "" : String(text);
    return div.innerHTML;
}

// The second-factor page of two-step sign-in options 10 to 18, which the first step goes on to.
var secondStepPages = { 10: "LoginMobile", 11: "LoginEmailTemp", 12: "LoginAuthAnvilPost", 13: "LoginGoogleAuth", 14: "LoginDuoPushPost",
    15: "LoginSafeNetPost", 16: "LoginOtp", 17: "LoginRADIUS", 18: "LoginSecurIDPost" };
function secondStep(option) { return "/Account/" + secondStepPages[option]; }
