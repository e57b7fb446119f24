// The category tree of the admin's category page (cwadmin/admcategory.aspx, clsCategory).

// A folder click opens or closes its subcategories (the page's Offset request lists them);
// a name click opens the category's form beside the tree.
function cat_ExpandCat(catID, moduleID, offset, hasSubs, folderClick, portalID) {
    if (folderClick == 'true' || folderClick === true) {
        var div = document.getElementById('mopencat' + catID);
        if (div.style.display == 'none') {
            ajaxLoadPage('/cwadmin/admcategory.aspx?CatID=' + encodeURIComponent(catID) + '&ModuleID=' + moduleID + '&Offset=' + offset + '&PortalID=' + portalID, 'mopencat' + catID);
            div.style.display = '';
        } else {
            div.style.display = 'none';
        }
        return false;
    }
    return ajaxLoadPage('/cwadmin/admcategory.aspx?DoAction=CategoryModify&CatID=' + encodeURIComponent(catID) + '&ModuleID=' + moduleID + '&PortalID=' + portalID, 'catModify');
}

// The tree's "Choose an Action" list: a mass update opens its form beside the tree, a delete posts the ticked categories.
function submitManageForm(f) {
    var ids = [];
    var boxes = f.getElementsByTagName('input');
    for (var i = 0; i < boxes.length; i++) {
        if (boxes[i].name == 'CatID' && boxes[i].checked) ids.push(boxes[i].value);
    }
    if (f.DoAction.value == '' || ids.length == 0) return;
    if (f.DoAction.value == 'MassUpdate') {
        ajaxLoadPage('/cwadmin/admcategory.aspx?DoAction=MassUpdate&CatID=' + encodeURIComponent(ids.join(',')) + '&PortalID=' + f.PortalID.value, 'catModify');
    } else if (confirm('Are you sure you want to delete the selected categories?')) {
        f.submit();
    }
}

// The tabs of the category form.
function cat_ShowPart(id) {
    var parts = ['idCatMain', 'idPermissions', 'idCatSEO', 'idAdvanced'];
    for (var i = 0; i < parts.length; i++) {
        var el = document.getElementById(parts[i]);
        if (el) el.style.display = (parts[i] == id) ? '' : 'none';
    }
}
function showCatMain() { cat_ShowPart('idCatMain'); }
function showPermissions() { cat_ShowPart('idPermissions'); }
function showCatSEO() { cat_ShowPart('idCatSEO'); }
function showAdvanced() { cat_ShowPart('idAdvanced'); }
