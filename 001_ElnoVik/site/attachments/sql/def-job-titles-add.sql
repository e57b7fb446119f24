-- Default job titles for the jobs module (48) on portal 0.
[[GO]]
INSERT INTO JobListTitles (TitleID,TitleName,PortalID) VALUES('48001','Accounting','0')
[[GO]]
INSERT INTO JobListTitles (TitleID,TitleName,PortalID) VALUES('48002','Administrative','0')
[[GO]]
INSERT INTO JobListTitles (TitleID,TitleName,PortalID) VALUES('48003','Customer Service','0')
[[GO]]
INSERT INTO JobListTitles (TitleID,TitleName,PortalID) VALUES('48004','Engineering','0')
[[GO]]
INSERT INTO JobListTitles (TitleID,TitleName,PortalID) VALUES('48005','Information Technology','0')
[[GO]]
INSERT INTO JobListTitles (TitleID,TitleName,PortalID) VALUES('48006','Management','0')
[[GO]]
INSERT INTO JobListTitles (TitleID,TitleName,PortalID) VALUES('48007','Marketing','0')
[[GO]]
INSERT INTO JobListTitles (TitleID,TitleName,PortalID) VALUES('48008','Sales','0')
[[GO]]
INSERT INTO JobListTitles (TitleID,TitleName,PortalID) VALUES('48009','Other','0')
