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
// The admin invoice form (clsInvoices.PUB_Invoices_Modify): Add User / Add Product open the member and
// shop product pickers in a box on the form; a pick (invApplyUser / invApplyProduct, run in the
// picker's frame) fills the form's UserID or AddedProducts, and the totals follow the quantities.
function invPicker(url) {
    var box = document.getElementById('filterDropdown');
    if (!box) { box = document.createElement('div'); box.id = 'filterDropdown'; box.style.position = 'absolute'; document.body.appendChild(box); }
    box.innerHTML = box.innerHTML == '' ? '<iframe id="filterframe" name="filterframe" width="400" height="320" src="' + url + '"></iframe>' : '';
}
function invAddUser(portalID) { invPicker('/cwadmin/admmembers.aspx?DoAction=SelectUser&PortalID=' + portalID); }
function invAddProduct(portalID) { invPicker('/cwadmin/admshopmall.aspx?DoAction=SelectProduct&Populate=Invoice&TopMenu=False&PortalID=' + portalID); }
function invApplyUser(userID, username) {
    var d = parent.document;
    d.getElementsByName('UserID')[0].value = userID;
    d.getElementById('invuser').innerHTML = username;
    d.getElementById('filterDropdown').innerHTML = '';
}
// price already holds the handling fee (the product picker adds it).
function invApplyProduct(productID, name, price, handling) {
    var d = parent.document;
    d.getElementsByName('AddedProducts')[0].value += ',' + productID;
    d.getElementById('NewProductList').innerHTML += '<div>' + name + ' - $' + parseFloat(price).toFixed(2) + '</div>';
    parent.invAdded = (parent.invAdded || 0) + parseFloat(price);
    parent.invCalculateTotal('');
    d.getElementById('filterDropdown').innerHTML = '';
}
var invAdded = 0;
// A row's total is its unit price (hidden subprice<id>) times its quantity (Qty<id>); the grand total
// adds the rows of the form's InvoiceProductID list, their handling and tax (InvoiceExtras) and the products added since.
function invCalculateTotal(id) {
    var f = function (n) { var e = document.getElementsByName(n)[0]; return e ? (parseFloat(e.value) || 0) : 0; };
    if (id != '' && document.getElementById('itemprice' + id)) document.getElementById('itemprice' + id).innerHTML = '$' + (f('subprice' + id) * f('Qty' + id)).toFixed(2);
    var ids = document.getElementsByName('InvoiceProductID')[0].value.split(','), total = invAdded + f('InvoiceExtras');
    for (var i = 0; i < ids.length; i++) if (ids[i] != '') total += f('subprice' + ids[i]) * f('Qty' + ids[i]);
    document.getElementById('idGrandTotal').innerHTML = '$' + total.toFixed(2);
}
// Runs handler on the element's event, as the pages' scripts ask: Event.observe(window, 'load', function () { ... }).
Event.observe = function (element, name, handler) {
    element.addEventListener(name, handler, false);
};
// Date fields: Calendar.setup({dateField, triggerElement, dateFormat}) shows a month when the trigger (the field
// or its calendar image) is clicked; the day picked is written into the field in dateFormat (%d, %m, %Y).
var Calendar = {
    setup: function (options) {
        var trigger = document.getElementById(options.triggerElement);
        if (trigger) trigger.onclick = function () { Calendar.show(document.getElementById(options.dateField), options.dateFormat, new Date()); };
    },
    show: function (field, format, month) {
        var box = document.getElementById('calendarBox'), html = [], first = new Date(month.getFullYear(), month.getMonth(), 1);
        if (!box) {
            box = document.createElement('div');
            box.id = 'calendarBox';
            box.style.cssText = 'position:absolute;background:#fff;border:1px solid #888;padding:4px;z-index:9999';
            document.body.appendChild(box);
        }
        var r = field.getBoundingClientRect();
        box.style.left = (r.left + window.pageXOffset) + 'px';
        box.style.top = (r.bottom + window.pageYOffset) + 'px';
        box.style.display = '';
        box.innerHTML = '<a href="#" data-m="-1">&lt;</a> ' + (first.getMonth() + 1) + '/' + first.getFullYear() + ' <a href="#" data-m="1">&gt;</a><br/>';
        for (var i = 0; i < first.getDay(); i++) html.push('<span style="display:inline-block;width:22px"></span>');
        for (var d = 1; d <= new Date(first.getFullYear(), first.getMonth() + 1, 0).getDate(); d++)
            html.push('<a href="#" data-d="' + d + '" style="display:inline-block;width:22px;text-align:right">' + d + '</a>' + ((first.getDay() + d) % 7 == 0 ? '<br/>' : ''));
        box.innerHTML += html.join('');
        box.onclick = function (e) {
            var t = e.target, pad = function (n) { return (n < 10 ? '0' : '') + n; };
            if (t.getAttribute('data-m')) Calendar.show(field, format, new Date(first.getFullYear(), first.getMonth() + Number(t.getAttribute('data-m')), 1));
            if (t.getAttribute('data-d')) {
                field.value = format.replace('%d', pad(Number(t.getAttribute('data-d')))).replace('%m', pad(first.getMonth() + 1)).replace('%Y', first.getFullYear());
                box.style.display = 'none';
            }
            return false;
        };
    }
};
// How far below the top of the window a picker box (the layout's access keys) drops, in pixels.
function dropoffset() { return 100; }
// The calendar image of a date custom field.
function displayDatePicker(name, field) {
    Calendar.show(field, '%m/%d/%Y', new Date());
}
// What a required field posts (the form checks ask it): its value; for fields sharing one name, such as an event's
// hour, minute and AM/PM lists, their values joined with "," as the server reads them.
function fieldValue(field) {
    if (field && !field.tagName && field.length && field[0].type != 'radio') {
        var values = [];
        for (var i = 0; i < field.length; i++) values.push(field[i].value);
        return values.join(',');
    }
    return field.value;
}
// The map of a listing's address (business, real estate and voucher pages): the outside map service cannot be had
// here, so this stand-in shows the address as a link to a map search.
function GoogleMap(divID, address) {
    var div = document.getElementById(divID), a = document.createElement('a');
    if (!div) return;
    a.href = 'https://maps.google.com/maps?q=' + encodeURIComponent(address);
    a.target = '_blank';
    a.appendChild(document.createTextNode(address));
    div.appendChild(a);
}
// The admin product form (clsShopMall.ADM_Product_Modify): each tab shows its box; Shipping Option shows the weight or
// the download fields; Related Items keeps the products picked (applyProduct, run in the picker's frame) in AssocID.
function clickTab(id) {
    var tabs = ['smMain', 'smShipping', 'smAffiliate', 'smCustom', 'smRelated', 'smAdvanced'];
    for (var i = 0; i < tabs.length; i++) {
        var box = document.getElementById(tabs[i]);
        if (box) box.style.display = tabs[i] == id ? '' : 'none';
    }
}
function changeShipping() {
    var v = document.getElementsByName('ShipOption')[0].value;
    document.getElementById('showShipping').style.display = v == 'shipping' ? '' : 'none';
    document.getElementById('showUpload').style.display = v == 'electronic' ? '' : 'none';
}
function addProduct() { invPicker('/cwadmin/admshopmall.aspx?DoAction=SelectProduct&TopMenu=False'); }
function applyProduct(productID, name, price) {
    var d = parent.document, ids = d.getElementsByName('AssocID')[0];
    if ((',' + ids.value + ',').indexOf(',' + productID + ',') < 0) {
        ids.value += (ids.value == '' ? '' : ',') + productID;
        d.getElementById('AssProductList').innerHTML += '<div id="Product' + productID + '">' + name + ' - $' + parseFloat(price).toFixed(2) +
            ' : <a href="#" onclick="deleteProduct(\'Product' + productID + '\');return false;">Delete</a></div>';
    }
    d.getElementById('filterDropdown').innerHTML = '';
}
function deleteProduct(id) {
    var row = document.getElementById(id), ids = document.getElementsByName('AssocID')[0];
    if (row) row.parentNode.removeChild(row);
    ids.value = (',' + ids.value + ',').replace(',' + id.substr(7) + ',', ',').replace(/^,|,$/g, '');
}
// The product's Custom Fields: the form's CustomFieldOptions lists each field as ADM_Product_Custom_Save reads it
// (FieldID|%|FieldName|%|AnswerType|%|Required|%|Weight|%|, then OPTIONID:id|%|name|!|weight|!|price|!|recurring|!||%|
// for each option, |$$| after the field); CustomFieldDelete and CustomFieldOptionDelete collect ",id" of those deleted.
// Add Field and Edit open the field's box (admshopmall.aspx?DoAction=CustomField); its Save Field (applyField, run in
// the box's frame) writes the field back to the form.
function addCustomField(productID) { invPicker('/cwadmin/admshopmall.aspx?DoAction=CustomField&TopMenu=False&ProductID=' + encodeURIComponent(productID)); }
function editField(fieldID) { invPicker('/cwadmin/admshopmall.aspx?DoAction=CustomField&TopMenu=False&FieldID=' + encodeURIComponent(fieldID)); }
function cfFields(list) {
    var all = list.value.split('|$$|'), fields = [];
    for (var i = 0; i < all.length; i++) if (all[i] != '') fields.push(all[i]);
    return fields;
}
function deleteField(id) {
    var row = document.getElementById(id), list = document.frmProduct.CustomFieldOptions, fields = cfFields(list), kept = [];
    if (row) row.parentNode.removeChild(row);
    for (var i = 0; i < fields.length; i++) if (fields[i].split('|%|')[0] != id.substr(5)) kept.push(fields[i] + '|$$|');
    list.value = kept.join('');
    document.frmProduct.CustomFieldDelete.value += ',' + id.substr(5);
}
// In the box: the field's options, read at first from the form's list, and the options deleted.
var cfOptions = null, cfDeleted = '';
function cfLoad() {
    if (cfOptions) return;
    var f = document.frmCustom, fields = cfFields(parent.document.frmProduct.CustomFieldOptions);
    cfOptions = [];
    for (var i = 0; i < fields.length; i++) {
        var p = fields[i].split('|%|');
        if (p[0] != f.FieldID.value) continue;
        f.FieldName.value = p[1]; f.AnswerType.value = p[2]; f.Required.value = p[3]; f.FieldWeight.value = p[4];
        for (var j = 5; j + 1 < p.length; j += 2) {
            var o = p[j + 1].split('|!|');
            cfOptions.push({ id: p[j].replace('OPTIONID:', ''), name: o[0], weight: o[1], price: o[2], recurring: o[3] });
        }
    }
}
function cfShowOptions() {
    var html = '';
    for (var i = 0; i < cfOptions.length; i++)
        html += '<div id="Option' + cfOptions[i].id + '">' + cfOptions[i].name + ' <a href="#" onclick="deleteOption(\'' + cfOptions[i].id + '\');return false;">Delete</a></div>';
    document.getElementById('optionList').innerHTML = html;
}
function changeAnsType() {
    cfLoad();
    document.getElementById('showOptions').style.display = /^(DropdownM|DropdownS|Radio|Checkbox)$/.test(document.frmCustom.AnswerType.value) ? '' : 'none';
    if (cfOptions.length) cfShowOptions();
}
function optionAdd() {
    var f = document.frmCustom;
    cfLoad();
    if (f.OptionName.value == '') return;
    cfOptions.push({ id: f.OptionID.value, name: f.OptionName.value, weight: f.Weight.value, price: f.Price.value, recurring: f.RecurringPrice.value });
    f.OptionID.value = String(Number(f.OptionID.value) + 1);
    f.OptionName.value = '';
    cfShowOptions();
}
function deleteOption(id) {
    cfLoad();
    for (var i = cfOptions.length - 1; i >= 0; i--) if (cfOptions[i].id == id) cfOptions.splice(i, 1);
    cfDeleted += ',' + id;
    cfShowOptions();
}
function applyField(fieldID) {
    var f = document.frmCustom, d = parent.document, list = d.frmProduct.CustomFieldOptions, fields = cfFields(list), kept = [];
    cfLoad();
    if (f.FieldName.value == '') { document.getElementById('idError').style.display = ''; return; }
    var field = [fieldID, f.FieldName.value, f.AnswerType.value, f.Required.value, f.FieldWeight.value, ''].join('|%|');
    if (document.getElementById('showOptions').style.display == '')
        for (var i = 0; i < cfOptions.length; i++)
            field += 'OPTIONID:' + cfOptions[i].id + '|%|' + [cfOptions[i].name, cfOptions[i].weight, cfOptions[i].price, cfOptions[i].recurring, ''].join('|!|') + '|%|';
    for (var i = 0; i < fields.length; i++) if (fields[i].split('|%|')[0] != fieldID) kept.push(fields[i] + '|$$|');
    list.value = kept.join('') + field + '|$$|';
    d.frmProduct.CustomFieldOptionDelete.value += cfDeleted;
    var row = d.getElementById('Field' + fieldID);
    if (!row) { row = d.createElement('div'); row.id = 'Field' + fieldID; d.getElementById('CustomFieldList').appendChild(row); }
    row.innerHTML = f.FieldName.value + ' : ' + f.AnswerType.value + ' : <a href="#" onclick="editField(\'' + fieldID + '\');return false;">Edit</a> | ' +
        '<a href="#" onclick="deleteField(\'Field' + fieldID + '\');return false;">Delete</a>';
    d.getElementById('filterDropdown').innerHTML = '';
}
