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
// Site looks file manager (admlooks.aspx): a folder clicked becomes the one the create-directory and
// upload forms use (their CurrentDir/parent/sublevel fields); its files load into the file list and
// its sub-folders under it in the tree.
function fm_uploadUpdate(dir, sublevel, link) {
    var v = { DirCurDir: encodeURIComponent(dir), UplCurDir: encodeURIComponent(dir), DirCurPar: link, UplCurPar: link, DirCurLev: sublevel, UplCurLev: sublevel };
    for (var id in v) { var el = document.getElementById(id); if (el) el.value = v[id]; }
    if (document.frmUpload) document.frmUpload.UploadDirectory.value = dir;
}
function fm_openFiles(dir, link) {
    ajaxLoadPage('/cwadmin/admlooks.aspx?DoAction=OpenFiles&Directory=' + dir + '&parent=' + (link || ''), 'filelist');
}
function fm_expandTree(dir, index, sublevel, link) {
    var el = document.getElementById('opensubs' + link);
    var portal = arguments[arguments.length - 1];
    if (el && el.style.display == 'none') {
        el.style.display = '';
        ajaxLoadPage('/cwadmin/admlooks.aspx?DoAction=OpenFolder&Directory=' + dir + '&parent=' + link + '&sublevel=' + sublevel + '&PortalID=' + portal, 'opensubs' + link);
    } else if (el) el.style.display = 'none';
    fm_openFiles(dir, link);
}
