-- Default top-level categories for module 9, shown on portal 0, stored as clsCategory stores them.
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('9001','0','General','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','1','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('9001','9001','9')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('9001','9001','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('9002','0','Accounts','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','2','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('9002','9002','9')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('9002','9002','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('9003','0','Billing','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','3','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('9003','9003','9')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('9003','9003','0')
