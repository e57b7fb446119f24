// The admin tree (clsAdminDefault.ADM_Tree_Load) and the message editors' face and colour pickers.
var treeSelected = '0', treeImages = true;
function SetEnv(selected, images) { treeSelected = String(selected); treeImages = images; }
// Shows or hides a folder of the tree.
function NodeClick(id) {
    var d = document.getElementById('d' + id);
    if (!d) return false;
    d.style.display = d.style.display == 'none' ? '' : 'none';
    return false;
}
function LinkDblClick(id) { return NodeClick(id); }
// Marks the clicked item; a folder also opens or closes.
function LinkClick(id, isFolder, isLeaf) {
    var old = document.getElementById('l' + treeSelected), item = document.getElementById('l' + id);
    if (old) old.className = 'unselected';
    if (item) item.className = 'selected';
    treeSelected = String(id);
    if (isFolder) NodeClick(id);
    return false;
}
// Puts a face code or a colour tag into the message being written.
function insertAtMessage(text) {
    var f = document.getElementById('Message') || document.getElementsByName('Message')[0] || document.getElementById('txtSend');
    if (f) { f.value += text; f.focus(); }
}
function assignFace(code) { insertAtMessage(' ' + code + ' '); return false; }
function assignColor(color) { insertAtMessage('[color=#' + color + '][/color]'); return false; }
function clickImage(id) {
    var tags = { iBold: 'b', iItalic: 'i', iUnderline: 'u' }, t = tags[id] || 'b';
    insertAtMessage('[' + t + '][/' + t + ']');
    return false;
}
