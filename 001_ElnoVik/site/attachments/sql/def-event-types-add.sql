-- Default event types for the events module (46) on portal 0: everyone may see them, members may post.
[[GO]]
INSERT INTO EventTypes (TypeID,TypeName,PortalID,AccessKeys,WriteKeys) VALUES('46001','Birthday','0','|1|,|2|,|3|,|4|','|2|,|3|,|4|')
[[GO]]
INSERT INTO EventTypes (TypeID,TypeName,PortalID,AccessKeys,WriteKeys) VALUES('46002','Concert','0','|1|,|2|,|3|,|4|','|2|,|3|,|4|')
[[GO]]
INSERT INTO EventTypes (TypeID,TypeName,PortalID,AccessKeys,WriteKeys) VALUES('46003','Conference','0','|1|,|2|,|3|,|4|','|2|,|3|,|4|')
[[GO]]
INSERT INTO EventTypes (TypeID,TypeName,PortalID,AccessKeys,WriteKeys) VALUES('46004','Holiday','0','|1|,|2|,|3|,|4|','|2|,|3|,|4|')
[[GO]]
INSERT INTO EventTypes (TypeID,TypeName,PortalID,AccessKeys,WriteKeys) VALUES('46005','Meeting','0','|1|,|2|,|3|,|4|','|2|,|3|,|4|')
[[GO]]
INSERT INTO EventTypes (TypeID,TypeName,PortalID,AccessKeys,WriteKeys) VALUES('46006','Party','0','|1|,|2|,|3|,|4|','|2|,|3|,|4|')
[[GO]]
INSERT INTO EventTypes (TypeID,TypeName,PortalID,AccessKeys,WriteKeys) VALUES('46007','Sports','0','|1|,|2|,|3|,|4|','|2|,|3|,|4|')
[[GO]]
INSERT INTO EventTypes (TypeID,TypeName,PortalID,AccessKeys,WriteKeys) VALUES('46008','Other','0','|1|,|2|,|3|,|4|','|2|,|3|,|4|')
