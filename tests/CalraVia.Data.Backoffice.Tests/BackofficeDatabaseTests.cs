/*
 * Exercises the back office's dataset (MagratheaDBDataSet_noRel, aliased Db) against database
 * files inside a temporary folder made for each test. The constructor points the static connection
 * string and localization folder into that folder. Each test fills a Db and adds rows through Add
 * and AddDeviceWithPackage. It saves with UpdateDb, then reloads into a new Db to check what was
 * stored. Covered are device editing and deletion, password protection, wizard associations,
 * unicode set cloning and HTML export, LOC and LPZ export and import, and the wizard's field
 * validation.
 */
using System;
using System.IO;
using System.Linq;
using CalraVia.Data.Backoffice.Database;
using CalraVia.Data.Backoffice.DBManager_WPF.MagratheaDBDataSetTableAdapters;
using CalraVia.Data.Backoffice.LocLpz;
using CalraVia.Data.Backoffice.Wizard;
using CalraVia.GUIMasterCommon;
using Xunit;
using Db = CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRel;

namespace CalraVia.Data.Backoffice.Tests
{
    /// <summary>The back office's jobs on databases made from the shipped schema (each test its own files).</summary>
    public class BackofficeDatabaseTests : IDisposable
    {
        /// <summary>
        /// A fresh Guid keeps the database files of each test apart.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "backoffice-" + Guid.NewGuid());

        public BackofficeDatabaseTests()
        {
            Directory.CreateDirectory(_folder);
            // Static setting: extra package files live under this folder, in one subfolder per
            // firmware id and package id.
            AppFolderManager.LocalizationFolder = Path.Combine(_folder, "Localization");
            // Static setting, so every test resets it here; it affects each Db created after it.
            UseDatabase("CalberixGroupDevices.db3");
        }

        public void Dispose()
        {
            Directory.Delete(_folder, true);
        }

        /// <summary>Points the program at a database file of the test folder, in the form that the program gives, with a password.</summary>
        private void UseDatabase(string name, string password = "test-password")
        {
            // Builds a connection string such as "data source=<folder>\import.db3;password=…";
            // every Db filled afterwards opens that file with that password.
            DbSettings.MagratheaConnectionString = "data source=" + Path.Combine(_folder, name) + ";password=" + password;
        }

        private static T Add<T>(Db db, TypedTable<T> table, params object[] values) where T : System.Data.DataRow
        {
            // Prepends the next id from GetNextTableId and adds the row by column order, so values
            // must follow the table's columns after Id. Add(db, db.Catalog, "X1", "Calravia",
            // "Keypad X1", -1) adds {nextId, "X1", "Calravia", "Keypad X1", -1}.
            return (T)table.Rows.Add(new object[] { db.GetNextTableId(table.TableName) }.Concat(values).ToArray());
        }

        /// <summary>What the wizard's data steps make: a device with a catalogue code, firmware, a package with a language, a file and a unicode set of one range.</summary>
        private static Db.PackageRow AddDeviceWithPackage(Db db)
        {
            Db.DeviceRow device = Add(db, db.Device, "Keypad", 12, (byte)1, (byte)2);
            // DeviceId -1 leaves the catalog untied until SetCatDevAssociation ties it to the
            // device.
            Db.CatalogRow catalog = Add(db, db.Catalog, "X1", "Calravia", "Keypad X1", -1);
            db.SetCatDevAssociation(catalog.Id, device.Id);
            Db.FirmwareRow firmware = Add(db, db.Firmware, 1, 2, 3, 1);
            db.AddDevFirmAssociation(device.Id, firmware.Id);
            Db.UnicodeSetRow set = Add(db, db.UnicodeSet, "Latin");
            Db.UnicodeRangeRow range = Add(db, db.UnicodeRange, "0041", "0043");
            db.AddUniSetUniRangeAssociation(set.Id, range.Id);
            // The last value is the unicode set id, which later code reads back as UnicodeSetId.
            Db.PackageRow package = Add(db, db.Package, "GL1", 1, 4, 5, 6, set.Id);
            db.AddFirmPackAssociation(firmware.Id, package.Id);
            // Language rows are keyed by their code and get no generated id, so they are added
            // directly.
            db.Language.Rows.Add("it", "Italiano");
            db.AddLangPackAssociation("it", package.Id);
            Add(db, db.File, package.Id, "font.bin");
            return package;
        }

        [Fact]
        public void DevicesAreListedEditedSavedAndDeleted()
        {
            Db db = new Db();
            db.FillDb();
            AddDeviceWithPackage(db);
            int deviceId = db.Device.Single().Id;
            Assert.True(db.UpdateDb(false));

            Db manage = new Db();
            manage.FillAllDevice();
            manage.Device.Single().DeviceName = "Keypad 2";
            // Reuses the existing catalog's Id, so this pending row clashes with the stored one.
            System.Data.DataRow taken = manage.Catalog.Rows.Add(db.Catalog.Single().Id, "X9", "", "", -1);
            // The save fails, and none of its changes reach the file: the listing still shows
            // "Keypad".
            Assert.False(manage.UpdateDb(false));
            MagratheaDBDataSet list = new MagratheaDBDataSet();
            new DeviceTableAdapter().Fill(list.Device);
            Assert.Equal("Keypad", list.Device.Rows[0]["DeviceName"]);

            taken.Delete();
            // Once the clashing row is deleted, the rename is still pending and now saves.
            Assert.True(manage.HasChanges() && manage.UpdateDb(false));
            new DeviceTableAdapter().Fill(list.Device);
            new DeviceFirmwareTableAdapter().FillByDevice(list.DeviceFirmware);
            Assert.Equal("Keypad 2", list.Device.Rows[0]["DeviceName"]);
            Assert.Equal(1, list.DeviceFirmware.Rows[0]["LocalizationLevel"]);

            // Deleting the device drops its firmware links and sets the catalog's DeviceId back to
            // -1 instead of deleting the catalog; deleting the same id a second time returns
            // false.
            Assert.True(manage.DeleteDevice(deviceId));
            Db reloaded = new Db();
            reloaded.FillDb();
            Assert.Empty(reloaded.Device.Rows);
            Assert.Empty(reloaded.GetFirmwareTiedToDevice(deviceId));
            Assert.Equal(-1, reloaded.Catalog.Single().DeviceId);
            Assert.False(reloaded.DeleteDevice(deviceId));
        }

        [Fact]
        public void DatabaseIsMadeAndReopenedWithItsPasswordAndRefusedWithAnother()
        {
            Db db = new Db();
            db.FillDb();
            AddDeviceWithPackage(db);
            Assert.True(db.UpdateDb(false));
            // Compares the first 15 bytes with SQLite's plain-text header; the difference shows
            // the file is not stored as a plain SQLite file.
            byte[] header = System.IO.File.ReadAllBytes(Path.Combine(_folder, "CalberixGroupDevices.db3")).Take(15).ToArray();
            Assert.NotEqual("SQLite format 3", System.Text.Encoding.ASCII.GetString(header));

            Db reopened = new Db();
            reopened.FillDb();
            Assert.Equal("Keypad", reopened.Device.Single().DeviceName);

            // The same file opened with another password fails at FillDb with a DbException.
            UseDatabase("CalberixGroupDevices.db3", "wrong-password");
            Assert.ThrowsAny<System.Data.Common.DbException>(() => new Db().FillDb());
        }

        [Fact]
        public void WizardStepsSaveADeviceWithItsAssociationsAndModifyIt()
        {
            Db wizard = new Db();
            wizard.FillDb();
            Db.PackageRow package = AddDeviceWithPackage(wizard);
            Assert.True(wizard.UpdateDb(false));

            Db modify = new Db();
            modify.FillDb();
            int deviceId = modify.Device.Single().Id;
            // The package is found again through the device's associations after reloading.
            Db.PackageRow saved = modify.GetPackagesTiedToDevice(deviceId).Single();
            Assert.Equal(package.Id, saved.Id);
            Assert.Equal("X1", modify.GetCatalogTiedToDevice(deviceId).Single().Code);
            Assert.Equal("font.bin", modify.GetFilesTiedToPackage(saved.Id).Single().Filename);
            Assert.Equal("it", modify.LanguagePackage.Single(a => a.PackageId == saved.Id).LanguageCode);
            Assert.Equal("0041", modify.GetUnicodeRangesTiedToUnicodeSet(modify.GetUnicodeSetsTiedToDevice(deviceId).Single().Id).Single().Min);

            // Links a new firmware, unlinks the old one and drops the package's language links.
            Db.FirmwareRow firmware = Add(modify, modify.Firmware, 2, 0, 0, 2);
            modify.AddDevFirmAssociation(deviceId, firmware.Id);
            modify.RemoveDevFirmAssociation(deviceId, modify.GetFirmwareTiedToDevice(deviceId).First().Id);
            modify.DeleteLangPackByPack(saved.Id);
            Assert.True(modify.UpdateDb(false));

            Db reloaded = new Db();
            reloaded.FillDb();
            Assert.Equal(firmware.Id, reloaded.GetFirmwareTiedToDevice(deviceId).Single().Id);
            // The package was tied to the old firmware, so once that firmware is unlinked the
            // device has no packages.
            Assert.Empty(reloaded.GetPackagesTiedToDevice(deviceId));
            Assert.Empty(reloaded.LanguagePackage.Rows);
        }

        [Fact]
        public void UnicodeSetIsClonedAndExportedAsHtml()
        {
            Db db = new Db();
            db.FillDb();
            int setId = AddDeviceWithPackage(db).UnicodeSetId;
            Db.UnicodeSetRow set = db.UnicodeSet.Single(s => s.Id == setId);
            Db.UnicodeSetRow clone = Add(db, db.UnicodeSet, "Copy of " + set.Notes);
            // The clone links to the same range rows instead of copying them.
            foreach (Db.UnicodeRangeRow range in db.GetUnicodeRangesTiedToUnicodeSet(set.Id))
                db.UnicodeSetUnicodeRange.Rows.Add(clone.Id, range.Id);
            Assert.True(db.UpdateDb(false));
            // The single range now belongs to two sets.
            Assert.Equal(2, db.GetUnicodeSetTiedToUnicodeRange(db.UnicodeRange.Single().Id).Length);

            string html = Path.Combine(_folder, "set.htm");
            Assert.True(new UniSetHtmlFile(db, clone.Id, html).CreateHtmlFile());
            string text = System.IO.File.ReadAllText(html);
            Assert.Contains("Copy of Latin", text);
            // The range 0041–0043 falls in the row headed 0040. Cells for 0040 and 0044 stay
            // empty, while 0041 to 0043 appear as character references.
            Assert.Contains("<tr><th>0040</th><td></td><td>&#x41;</td><td>&#x42;</td><td>&#x43;</td><td></td>", text);
            // Set id 99 does not exist, so no file is made and false is returned.
            Assert.False(new UniSetHtmlFile(db, 99, html).CreateHtmlFile());
        }

        [Fact]
        public void PackageMakesLpzAndLocFilesThatAreReadBackAndImported()
        {
            Db source = new Db();
            source.FillDb();
            Db.PackageRow package = AddDeviceWithPackage(source);
            Assert.True(source.UpdateDb(false));
            int firmwareId = source.Firmware.Single().Id;
            // Extra files go under LocalizationFolder/firmwareId/packageId. The LPZ carries them,
            // and MoveExtraFiles restores them.
            string extra = Path.Combine(AppFolderManager.LocalizationFolder, firmwareId.ToString(), package.Id.ToString());
            Directory.CreateDirectory(extra);
            System.IO.File.WriteAllText(Path.Combine(extra, "font.bin"), "glyphs");

            string loc = Path.Combine(_folder, "package.xml"), lpz = Path.Combine(_folder, "package.lpz");
            new Loc(source, package.Id, loc).CreateLoc();
            // The LOC file lists the catalog codes of the package's device.
            Assert.Equal(new[] { "X1" }, Loc.Load(loc).GetCatalogCodes());
            Assert.True(new Lpz(source, package.Id, lpz).CreateLpz());

            // A second, empty database file receives the import.
            UseDatabase("import.db3");
            Db target = new Db();
            target.FillDb();
            OldLpz oldLpz = new OldLpz(target) { LpzFileFullPath = lpz };
            Assert.True(oldLpz.LoadOldLpzFile());
            // No device in the target has code X1, so the lookup returns null and a new device is
            // made.
            Assert.Null(target.GetDeviceTiedToCatCodes(oldLpz.oldLoc.GetCatalogCodes()));
            Db.DeviceRow device = Add(target, target.Device, "Imported", null, (byte)0, (byte)0);
            Db.FirmwareRow firmware = Add(target, target.Firmware, 1, 2, 3, 1);
            target.AddDevFirmAssociation(device.Id, firmware.Id);
            // Import order: catalogs, then the unicode set (whose id is returned), then the
            // package under the firmware with that set, then the languages and files of the
            // package.
            target.UpdateCatalogs(device.Id, oldLpz.oldLoc);
            int setId = target.UpdateUnicodeSets(device.Id, oldLpz.oldLoc);
            int packageId = target.UpdatePackage(firmware.Id, setId, oldLpz.oldLoc);
            target.UpdateLanguages(packageId, oldLpz.oldLoc);
            target.UpdateFiles(packageId, oldLpz.oldLoc);
            // A second call returns the same set id instead of adding a duplicate set.
            Assert.Equal(setId, target.UpdateUnicodeSets(device.Id, oldLpz.oldLoc));
            // Returns the folder the extra files now sit in.
            string moved = oldLpz.MoveExtraFiles(firmware.Id, packageId);
            Assert.True(target.UpdateDb(true));

            Db reloaded = new Db();
            reloaded.FillDb();
            Assert.Equal(device.Id, reloaded.GetDeviceTiedToCatCodes(new[] { "X1" }).Id);
            Assert.Equal("GL1", reloaded.GetPackagesTiedToDevice(device.Id).Single().Name);
            Assert.Equal("0043", reloaded.GetUnicodeRangesTiedToUnicodeSet(setId).Single().Max);
            Assert.Equal("Italiano", reloaded.Language.Single().Name);
            Assert.Equal("font.bin", reloaded.GetFilesTiedToPackage(packageId).Single().Filename);
            Assert.Equal("glyphs", System.IO.File.ReadAllText(Path.Combine(moved, "font.bin")));

            Add(reloaded, reloaded.Catalog, "X2", "", "", Add(reloaded, reloaded.Device, "Other", null, (byte)0, (byte)0).Id);
            // Codes tied to two different devices make the lookup throw.
            Assert.Throws<InvalidOperationException>(() => reloaded.GetDeviceTiedToCatCodes(new[] { "X1", "X2" }));
            // A LOC XML file is not an LPZ, so loading it returns false.
            Assert.False(new OldLpz(reloaded) { LpzFileFullPath = loc }.LoadOldLpzFile());
        }

        [Fact]
        public void WizardStepsRefuseRowsThatBreakTheirRules()
        {
            // No FillDb: validation works on in-memory rows only.
            Db db = new Db();
            Db.PackageRow package = AddDeviceWithPackage(db);
            // An empty string means the row passes.
            Assert.Equal(string.Empty, db.ValidatePackage(package));
            Assert.Equal(string.Empty, db.ValidateUnicodeRange(db.UnicodeRange.Single()));

            Db.DeviceRow device = (Db.DeviceRow)db.Device.NewRow();
            device.Id = db.GetNextTableId(db.Device.TableName);
            // A name made only of whitespace counts as missing.
            device.DeviceName = " ";
            Assert.Equal("Field DeviceName is required.", db.ValidateDevice(device));

            Db.CatalogRow catalog = (Db.CatalogRow)db.Catalog.NewRow();
            catalog.Id = db.GetNextTableId(db.Catalog.TableName);
            // The defaults leave Code empty, so the check asks for it.
            db.SetCatalogRowDefault(catalog);
            Assert.Equal("Field Code is required.", db.ValidateCatalog(catalog));
            catalog.Code = "X1";
            // The check still fails with X1, the code the existing catalog already holds.
            Assert.NotEmpty(db.ValidateCatalog(catalog));

            package.GL = "2";
            Assert.NotEmpty(db.ValidatePackage(package));
            Db.UnicodeRangeRow range = db.UnicodeRange.Single();
            // A Min of 0050 above a Max of 0043 is refused, and so is a non-hex Max.
            range.Min = "0050";
            Assert.NotEmpty(db.ValidateUnicodeRange(range));
            range.Max = "zz";
            Assert.NotEmpty(db.ValidateUnicodeRange(range));
            // LocalizationLevel 3 is refused.
            db.Firmware.Single()["LocalizationLevel"] = 3;
            Assert.NotEmpty(db.ValidateFirmware(db.Firmware.Single()));
        }
    }
}
