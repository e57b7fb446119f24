-- Default top-level categories for module 5, shown on portal 0, stored as clsCategory stores them.
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('5001','0','Food and Dining','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','1','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('5001','5001','5')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('5001','5001','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('5002','0','Shopping','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','2','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('5002','5002','5')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('5002','5002','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('5003','0','Services','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','3','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('5003','5003','5')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('5003','5003','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('5004','0','Entertainment','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','4','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('5004','5004','5')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('5004','5004','0')
