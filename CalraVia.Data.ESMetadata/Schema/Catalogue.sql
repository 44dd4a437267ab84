-- Schema of the device catalogue and localisation database that DataMangerCtrl reads through the ESMetadata entities.
-- Flags (visible, dependent) hold 0 or 1; visibility_type holds a VisibilityTypeEnum name.
CREATE TABLE en_brand (id_brand INT PRIMARY KEY, brand_name TEXT, brand_modobj INT);
CREATE TABLE en_line (id_line INT PRIMARY KEY, id_brand INT, line_name TEXT, descr TEXT, line_modobj INT);
CREATE TABLE en_item (id_item INT PRIMARY KEY, descr TEXT, slots INT, multi_item INT, brand_name TEXT, line_name TEXT, modobj INT);
CREATE TABLE en_parameters (id_parameters INT PRIMARY KEY, id_item INT, fw_version INT, fw_release INT, id_brand INT, id_line INT, path TEXT, type INT);
CREATE TABLE en_system (id_system INT PRIMARY KEY, name TEXT, descr TEXT, xml_key_system TEXT, sys_modobj INT);
CREATE TABLE en_object_device_family (id_family INT PRIMARY KEY, family_name TEXT, descr TEXT, progressive INT);
CREATE TABLE en_device (id_device INT PRIMARY KEY, code TEXT, name TEXT, descr TEXT, visible INT NOT NULL, dependent INT NOT NULL,
  visibility_type TEXT, progressive INT, id_system INT, id_family INT, id_brand INT, id_line INT, id_item INT, id_master INT);
CREATE TABLE as_device_system (id_device INT, id_system INT, device_modobj INT);
CREATE TABLE en_bus (id_bus INT PRIMARY KEY, id_bus_type INT, descr TEXT, level INT);
CREATE TABLE as_bus_system (id_bus INT, id_system INT);
CREATE TABLE en_key_object (key_object INT PRIMARY KEY, descr TEXT, slots INT);
CREATE TABLE as_object_item (id_item INT, key_object INT, first_slot INT);
CREATE TABLE as_item_config_mode (id_item INT, config_mode INT);
CREATE TABLE as_item_conf (id_conf INT, id_item INT, item_conf TEXT, conf_type INT, data_type TEXT, min_value INT, max_value INT,
  default_value TEXT, padding INT, progressive INT);
CREATE TABLE en_conf_range (id_conf INT, value TEXT, descr TEXT, hidden_link INT);
CREATE TABLE as_hidden_kconf (hidden_link INT, id_conf INT);
CREATE TABLE en_picture (id_picture INT PRIMARY KEY, picture_file TEXT);
CREATE TABLE as_device_picture (id_device INT, id_picture INT);
CREATE TABLE en_firmware (id_firmware INT PRIMARY KEY, id_item INT, firmware_v INT, firmware_r INT, firmware_b INT, localization_level INT);
CREATE TABLE en_package (id_package INT PRIMARY KEY, name TEXT, version INT, "release" INT, build INT, gl INT, id_unicode_set INT);
CREATE TABLE as_firmware_package (id_firmware INT, id_package INT);
CREATE TABLE en_language (code TEXT PRIMARY KEY, name TEXT, defpackagel1 INT, defpackagel2 INT);
CREATE TABLE as_language_package (code TEXT, id_package INT, "order" INT, direction INT);
CREATE TABLE en_unicode_set (id_unicode_set INT PRIMARY KEY, notes TEXT);
CREATE TABLE en_unicode_range (id_unicode_range INT PRIMARY KEY, min TEXT, max TEXT);
CREATE TABLE as_unicode_set_range (id_unicode_set INT, id_unicode_range INT);
CREATE TABLE en_file (id_file INT PRIMARY KEY, id_package INT, filename TEXT, version INT, "release" INT, build INT, id_extra INT);
CREATE TABLE en_sw_init (param TEXT NOT NULL UNIQUE, value TEXT);
CREATE TABLE db_info (param TEXT UNIQUE, value INT);
