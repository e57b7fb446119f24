-- Default top-level categories for module 52, shown on portal 0, stored as clsCategory stores them.
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('52001','0','Events','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','1','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('52001','52001','52')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('52001','52001','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('52002','0','Nature','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','2','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('52002','52002','52')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('52002','52002','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('52003','0','People','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','3','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('52003','52003','52')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('52003','52003','0')
