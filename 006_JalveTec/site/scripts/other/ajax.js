// AJAX helpers the module pages call.
function ajaxRequest(method, url, body) {
    var x = new XMLHttpRequest();
    x.open(method, url, false);
    if (body != null) x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    x.send(body);
    return x.responseText;
}
// Loads a page fragment (an *_ajax.aspx page) into the element with id divID, from a save's hidden frame into the page around it.
function ajaxLoadPage(url, divID) {
    var x = new XMLHttpRequest();
    x.onreadystatechange = function () {
        if (x.readyState == 4) {
            var el = document.getElementById(divID) || (window != parent ? parent.document.getElementById(divID) : null);
            if (el) {
                el.innerHTML = x.responseText;
                var s = el.getElementsByTagName('script');
                for (var i = 0; i < s.length; i++) eval(s[i].text);
            }
        }
    };
    x.open('GET', url, true);
    x.send(null);
    return false;
}
// Posts the named fields of a form to url and returns the answer's text.
function doPostBack(url, form, fields) {
    var names = fields.split(','), parts = [];
    for (var i = 0; i < names.length; i++) {
        var f = form.elements[names[i]];
        if (f) parts.push(encodeURIComponent(names[i]) + '=' + encodeURIComponent(f.value));
    }
    return ajaxRequest('POST', url, parts.join('&'));
}
// Sends a request whose answer is only script (the friend list's Click to Approve) and runs it in the page.
function getPublicFrame(url) {
    var d = document.createElement('div');
    d.innerHTML = ajaxRequest('GET', url, null);
    var s = d.getElementsByTagName('script');
    for (var i = 0; i < s.length; i++) (0, eval)(s[i].text);
}
