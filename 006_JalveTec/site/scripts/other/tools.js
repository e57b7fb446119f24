// Form helpers the module pages call.
// Ticks or clears every check box of a form (the "check all" box of the lists).
function boxcheck(form, checked) {
    for (var i = 0; i < form.elements.length; i++)
        if (form.elements[i].type == 'checkbox') form.elements[i].checked = checked;
}
function checkAll(form) {
    var all = form.elements['checkall'];
    boxcheck(form, all ? all.checked : true);
}
// The values of a list box's selected options joined with "," (option values are keys such as "|2|", so the
// result is a key list such as "|2|,|4|").
function GatherIDs(list) {
    var ids = [];
    if (!list) return '';
    for (var i = 0; i < list.options.length; i++)
        if (list.options[i].selected) ids.push(list.options[i].value);
    return ids.join(',');
}
function AddSelectList(list, text, value) {
    if (list) list.options[list.options.length] = new Option(text, value);
}
function removeSelectList(list) {
    if (list) list.options.length = 0;
}
// Sizes an element to the window's height less offset pixels.
function adminnav_Height(id, offset) {
    var el = document.getElementById(id);
    if (el) el.style.height = Math.max(0, (window.innerHeight || document.documentElement.clientHeight) - offset) + 'px';
}
function adminnav_Width(id, offset) {
    var el = document.getElementById(id);
    if (el) el.style.width = Math.max(0, (window.innerWidth || document.documentElement.clientWidth) - offset) + 'px';
}
