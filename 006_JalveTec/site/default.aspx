<%-- Served by JalveTec.clsPageHandler from pages.tsv; this file only lets the web server find the folder's index page. --%>
