-- Default top-level categories for module 31, shown on portal 0, stored as clsCategory stores them.
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('31001','0','Collectibles','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','1','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('31001','31001','31')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('31001','31001','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('31002','0','Electronics','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','2','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('31002','31002','31')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('31002','31002','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('31003','0','Home and Garden','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','3','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('31003','31003','31')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('31003','31003','0')
[[GO]]
INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('31004','0','Other','','','','','','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','4','1','0','0')
[[GO]]
INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('31004','31004','31')
[[GO]]
INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('31004','31004','0')
