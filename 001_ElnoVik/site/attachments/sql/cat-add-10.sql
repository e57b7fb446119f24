-- Default top-level categories for module 10, shown on portal 0, stored as clsCategory stores them.
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('10001','0','Documents','Document','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','1','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('10001','10001','10')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('10001','10001','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('10002','0','Images','Image','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','2','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('10002','10002','10')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('10002','10002','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('10003','0','Software','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','3','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('10003','10003','10')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('10003','10003','0')
