// The article form's Related Articles (clsLayout's AJAX field: the hidden Related_Articles holds the article ids
// joined with ",", the list idRelated their headlines): Add Article opens the picker
// (admarticles.aspx?DoAction=SelectArticle) in a box on the form; a pick (applyArticle, run in the picker's frame)
// adds the article to the field and its headline to the list.
function addRelatedArticle() {
    var box = document.getElementById('filterDropdown');
    if (!box) { box = document.createElement('div'); box.id = 'filterDropdown'; box.style.position = 'absolute'; document.getElementById('idRelated').appendChild(box); }
    box.innerHTML = box.innerHTML == '' ? '<iframe id="filterframe" name="filterframe" width="400" height="320" src="/cwadmin/admarticles.aspx?DoAction=SelectArticle&TopMenu=False"></iframe>' : '';
}
function applyArticle(articleID, headline, author) {
    var d = parent.document, field = d.getElementsByName('Related_Articles')[0], list = d.getElementById('idRelated');
    if ((',' + field.value + ',').indexOf(',' + articleID + ',') < 0) {
        field.value += (field.value == '' ? '' : ',') + articleID;
        var line = d.createElement('span'), links = list.getElementsByTagName('a');
        line.appendChild(d.createTextNode(headline));
        line.appendChild(d.createElement('br'));
        list.insertBefore(line, links[links.length - 1]);
    }
    d.getElementById('filterDropdown').innerHTML = '';
}
