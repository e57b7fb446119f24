// The admin tree (clsAdminDefault.ADM_Tree_Load) and the chat room window.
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
// The chat room window (clsTeleconference.USR_Chat_Load, teleconference_ajax.aspx?DoAction=EnterChat): the room's
// messages, users and user count reload from teleconference_ajax.aspx; the bottom bar's hidden fields (applyiBold,
// applyiItalic, applyiUnderline, applyBG) and font lists style what is sent.
function chatField(name) { return document.getElementById(name) || document.getElementsByName(name)[0]; }
function refreshScreens() {
    var url = 'teleconference_ajax.aspx?RoomID=' + encodeURIComponent(chatField('RoomID').value) + '&DoAction=';
    var m = document.getElementById('ajaxChatMessages');
    m.innerHTML = ajaxRequest('GET', url + 'Messages', null);
    m.scrollTop = m.scrollHeight;
    document.getElementById('ajaxChatUsers').innerHTML = ajaxRequest('GET', url + 'Users', null);
    document.getElementById('ajaxChatUsersNum').innerHTML = ajaxRequest('GET', url + 'UserCount', null);
}
// Sends the message box's text in the chosen style to toUserID ('ALL': everyone in the room).
function sendMessage(toUserID) {
    var box = document.getElementById('Message'), style = 'color:' + chatField('applyBG').value + ';';
    var face = document.getElementById('fontFace').value, size = document.getElementById('fontSize').value;
    if (box.value == '') return false;
    if (chatField('applyiBold').value) style += 'font-weight:bold;';
    if (chatField('applyiItalic').value) style += 'font-style:italic;';
    if (chatField('applyiUnderline').value) style += 'text-decoration:underline;';
    if (face) style += 'font-family:' + face + ';';
    if (size) style += 'font-size:' + size + 'pt;';
    ajaxRequest('POST', 'teleconference_ajax.aspx?DoAction=SaveMessage', 'RoomID=' + encodeURIComponent(chatField('RoomID').value) +
        '&ToUserID=' + encodeURIComponent(toUserID) + '&Message=' + encodeURIComponent('<span style="' + style + '">' + box.value + '</span>'));
    box.value = '';
    refreshScreens();
    return false;
}
// Enter in the message box sends it to the room.
function checkEnter(e) {
    if ((e.keyCode || e.which) != 13) return true;
    sendMessage('ALL');
    return false;
}
// The bold, italic and underline buttons: each click turns its style on or off.
function clickImage(id) {
    var f = chatField('apply' + id), on = f.value == '';
    f.value = on ? '1' : '';
    document.getElementById(id).className = on ? 'chatImgClick' : 'chatImgNotClick';
    return false;
}
// The colour and face buttons show or hide their pickers; a picked colour becomes the text colour, a picked face goes into the message.
function chatToggle(id) { var d = document.getElementById(id); d.style.display = d.style.display == 'none' ? '' : 'none'; return false; }
function changeColor() { return chatToggle('idColors'); }
function clickFace() { return chatToggle('idFaces'); }
function assignColor(color) {
    chatField('applyBG').value = color;
    document.getElementById('selColor').style.backgroundColor = '#' + color;
    document.getElementById('idColors').style.display = 'none';
    return false;
}
function assignFace(code) {
    var box = document.getElementById('Message');
    box.value += ' ' + code + ' ';
    box.focus();
    document.getElementById('idFaces').style.display = 'none';
    return false;
}
