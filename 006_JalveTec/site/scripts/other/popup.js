// Opens url in a new window: OpenWindow(url, name, toolbar, menubar, width, height, scrollbars, resizable, status, location).
function OpenWindow(url, name, toolbar, menubar, width, height, scrollbars, resizable, status, location) {
    var w = window.open(url, name, 'toolbar=' + toolbar + ',menubar=' + menubar + ',width=' + width + ',height=' + height +
        ',scrollbars=' + scrollbars + ',resizable=' + resizable + ',status=' + status + ',location=' + location);
    if (w) w.focus();
    return false;
}
