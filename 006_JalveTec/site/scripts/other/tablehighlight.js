// Highlights the row under the mouse in lists drawn with class "highlight".
document.addEventListener && document.addEventListener('mouseover', function (e) {
    var row = e.target.closest ? e.target.closest('table.highlight tr') : null;
    if (row) { row.className += ' hover'; row.addEventListener('mouseout', function () { row.className = row.className.replace(' hover', ''); }, { once: true }); }
});
