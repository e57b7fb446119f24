// Opens url in a new window: OpenWindow(url, name, toolbar, menubar, width, height, scrollbars, resizable, status, location).
function OpenWindow(url, name, toolbar, menubar, width, height, scrollbars, resizable, status, location) {
    var w = window.open(url, name, 'toolbar=' + toolbar + ',menubar=' + menubar + ',width=' + width + ',height=' + height +
        ',scrollbars=' + scrollbars + ',resizable=' + resizable + ',status=' + status + ',location=' + location);
    if (w) w.focus();
    return false;
}
// The message box the module pages' scripts open over the page: Modalbox.show(html, {title, width, height})
// and Modalbox.hide() (the OK button of the messages, a picker's frame calls parent.Modalbox.hide()).
var Modalbox = {
    show: function (content, options) {
        options = options || {};
        var w = document.getElementById('MB_window');
        if (!w) {
            var o = document.createElement('div');
            o.id = 'MB_overlay';
            o.style.cssText = 'position:fixed;left:0;top:0;width:100%;height:100%;background:#000;opacity:0.3;z-index:9998';
            w = document.createElement('div');
            w.id = 'MB_window';
            w.style.cssText = 'position:fixed;top:60px;left:50%;background:#fff;border:1px solid #888;z-index:9999';
            w.innerHTML = '<div id="MB_caption" style="padding:4px 8px;font-weight:bold;border-bottom:1px solid #ccc">' +
                '<a href="#" style="float:right;text-decoration:none" onclick="Modalbox.hide();return false;">&times;</a><span id="MB_title"></span></div>' +
                '<div id="MB_content" style="padding:10px;overflow:auto"></div>';
            document.body.appendChild(o);
            document.body.appendChild(w);
        }
        var width = options.width || 500;
        w.style.width = width + 'px';
        w.style.marginLeft = -Math.round(width / 2) + 'px';
        document.getElementById('MB_content').style.height = options.height ? options.height + 'px' : '';
        document.getElementById('MB_title').innerHTML = options.title || '';
        document.getElementById('MB_content').innerHTML = content;
        w.style.display = '';
        document.getElementById('MB_overlay').style.display = '';
        return false;
    },
    hide: function () {
        var w = document.getElementById('MB_window');
        if (w) {
            w.style.display = 'none';
            document.getElementById('MB_overlay').style.display = 'none';
            document.getElementById('MB_content').innerHTML = '';
        }
        return false;
    }
};
