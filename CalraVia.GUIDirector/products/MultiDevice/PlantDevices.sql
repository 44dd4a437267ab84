-- The rows of the localisation database Localization/Db/PlantDevices.db3 (appParams localizerDb), which the set-up loads after
-- Schema/Catalogue.sql with the key localizerDb/dbPwd: the panel (item 2001, firmware 2.1, localisation level 1) and its languages,
-- English and Italian, in one package (30, linguistic group 1, Latin) with its file, shipped in Shared/Localization/2001_2.1/30/.
INSERT INTO en_firmware VALUES (20,2001,2,1,0,1);
INSERT INTO en_package VALUES (30,'GL1',1,0,0,1,40);
INSERT INTO as_firmware_package VALUES (20,30);
INSERT INTO en_language VALUES ('en','English',30,NULL),('it','Italiano',30,NULL);
INSERT INTO as_language_package VALUES ('en',30,1,0),('it',30,2,0);
INSERT INTO en_unicode_set VALUES (40,'Latin');
INSERT INTO en_unicode_range VALUES (50,'0020','007E'),(51,'00A0','00FF');
INSERT INTO as_unicode_set_range VALUES (40,50),(40,51);
INSERT INTO en_file VALUES (60,30,'GL1.loc',1,0,0,NULL);
