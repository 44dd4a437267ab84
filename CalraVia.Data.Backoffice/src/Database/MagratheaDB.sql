-- Localisation database of the back office (CalberixGroupDevices.db3): devices, their catalogue codes
-- and firmware, the language packages of each firmware with their languages, files and unicode sets.
-- Ids are given by the program (MagratheaDBDataSet_noRel.GetNextTableId).
CREATE TABLE Device (
    Id INTEGER PRIMARY KEY,
    DeviceName TEXT NOT NULL,
    ModelObject INTEGER,
    BrandCode INTEGER NOT NULL DEFAULT 0,
    EsteticCode INTEGER NOT NULL DEFAULT 0
);
-- DeviceId -1: the code is tied to no device
CREATE TABLE Catalog (
    Id INTEGER PRIMARY KEY,
    Code TEXT NOT NULL,
    Brand TEXT,
    Name TEXT,
    DeviceId INTEGER NOT NULL DEFAULT -1
);
-- LocalizationLevel: 1 (L1) or 2 (L2)
CREATE TABLE Firmware (
    Id INTEGER PRIMARY KEY,
    Version INTEGER NOT NULL,
    Release INTEGER NOT NULL,
    Build INTEGER NOT NULL,
    LocalizationLevel INTEGER NOT NULL DEFAULT 1
);
CREATE TABLE DeviceFirmware (
    DeviceId INTEGER NOT NULL,
    FirmwareId INTEGER NOT NULL,
    PRIMARY KEY (DeviceId, FirmwareId)
);
-- Name: GL1 ... GL62, GL its number
CREATE TABLE Package (
    Id INTEGER PRIMARY KEY,
    Name TEXT NOT NULL,
    GL INTEGER NOT NULL,
    Version INTEGER NOT NULL,
    Release INTEGER NOT NULL,
    Build INTEGER NOT NULL,
    UnicodeSetId INTEGER
);
CREATE TABLE FirmwarePackage (
    FirmwareId INTEGER NOT NULL,
    PackageId INTEGER NOT NULL,
    PRIMARY KEY (FirmwareId, PackageId)
);
CREATE TABLE Language (
    Code TEXT PRIMARY KEY,
    Name TEXT,
    DefPackage1 INTEGER,
    DefPackage2 INTEGER
);
CREATE TABLE LanguagePackage (
    Id INTEGER PRIMARY KEY,
    LanguageCode TEXT NOT NULL,
    PackageId INTEGER NOT NULL
);
CREATE TABLE File (
    Id INTEGER PRIMARY KEY,
    PackageId INTEGER NOT NULL,
    Filename TEXT NOT NULL
);
CREATE TABLE UnicodeSet (
    Id INTEGER PRIMARY KEY,
    Notes TEXT
);
-- Min, Max: hexadecimal code points, without \u
CREATE TABLE UnicodeRange (
    Id INTEGER PRIMARY KEY,
    Min TEXT NOT NULL,
    Max TEXT NOT NULL
);
CREATE TABLE UnicodeSetUnicodeRange (
    UnicodeSetId INTEGER NOT NULL,
    UnicodeRangeId INTEGER NOT NULL,
    PRIMARY KEY (UnicodeSetId, UnicodeRangeId)
);
