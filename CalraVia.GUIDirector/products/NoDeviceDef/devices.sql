-- The rows of the device catalogue (devices.db, the db/connectionStr connection), which the set-up loads after Schema/Catalogue.sql:
-- the devices of catalogue.sql, actuator F411 and gateway F412 of item 10.
INSERT INTO en_brand VALUES (1,'Brand A',1);
INSERT INTO en_line VALUES (1,1,'Line A','Line A',1);
INSERT INTO en_item VALUES (10,'Actuator and gateway',4,0,'Brand A','Line A',1);
INSERT INTO en_system VALUES (1,'Automation','Lights and shutters','AUTOM',1);
INSERT INTO en_object_device_family VALUES (1,'Actuators','Relay actuators',1);
INSERT INTO en_device VALUES (100,'F411','Actuator','Two relay actuator',1,0,'ALL',1,1,1,1,1,10,NULL),(101,'F412','Gateway','Bus gateway',1,0,'ALL',2,1,1,1,1,10,NULL);
INSERT INTO as_device_system VALUES (100,1,1),(101,1,1);
INSERT INTO en_bus VALUES (2,1,'Local bus',3);
INSERT INTO as_bus_system VALUES (2,1);
INSERT INTO en_key_object VALUES (5,'Light',1);
INSERT INTO as_object_item VALUES (10,5,4);
INSERT INTO as_item_config_mode VALUES (10,1);
