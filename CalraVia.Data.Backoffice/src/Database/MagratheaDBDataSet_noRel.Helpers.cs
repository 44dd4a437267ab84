/*
 * Works on the loaded tables of the localisation database. It loads them through
 * TableAdapterManager, saves every change with UpdateDb, checks rows before they are kept, and
 * reads or edits the links between rows through association rows. The Get methods return arrays
 * sorted by Id. The Add methods skip a link that already exists, and the Remove and Delete methods
 * call Delete on rows in memory, so nothing reaches the database until UpdateDb runs. DeleteDevice
 * is the one method that loads, edits and saves in a single call.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRelTableAdapters;
using CalraVia.Data.Backoffice.DBManager_WPF;

namespace CalraVia.Data.Backoffice.Database
{
    /// <summary>
    /// Reading, saving, validating and associating the rows of the localisation database.
    /// Catalogue codes are tied to a device by their DeviceId (-1: none); firmware to devices, packages to
    /// firmware, languages to packages and unicode ranges to sets by association rows.
    /// </summary>
    public partial class MagratheaDBDataSet_noRel
    {
        #region Database

        public void FillDb()
        {
            // Each table is loaded with all its rows, selected by the table's own name with the
            // clear flag set to true. The brackets quote the name, so a table called File can be
            // used as it is.
            foreach (DataTable table in Tables)
                TableAdapterManager.Fill(table, "SELECT * FROM [" + table.TableName + "]", true);
        }

        public void FillAllDevice()
        {
            TableAdapterManager.Fill(Device, "SELECT * FROM [Device]", true);
        }

        /// <summary>Writes all changes to the database; false (and logged) when that fails.</summary>
        public bool UpdateDb(bool isImportLpz)
        {
            try
            {
                // A single call writes the inserts, edits and deletes of all tables. Any exception
                // is logged and turned into false. The isImportLpz flag only goes into the log
                // message.
                TableAdapterManager.UpdateAll(this);
                return true;
            }
            catch (Exception ex)
            {
                Log.log.LogException("[MagratheaDBDataSet_noRel][UpdateDb] import lpz: " + isImportLpz, ex);
                return false;
            }
        }

        /// <summary>Deletes the device and its firmware associations, unties its catalogue codes, and saves.</summary>
        public bool DeleteDevice(int id)
        {
            try
            {
                // All tables are loaded first, so the lookup and the deletions work on freshly
                // read rows. An unknown id returns false without saving.
                FillDb();
                DeviceRow device = TryGetDeviceById(id);
                if (device == null)
                    return false;
                // Associations are deleted before the device. Catalogue codes are set to -1 rather
                // than deleted, so they stay in the catalogue, free for another device. The
                // matches are copied into a list first because deleting an added row removes it
                // from the table while it would still be enumerated.
                foreach (DeviceFirmwareRow association in DeviceFirmware.Current.Where(r => r.DeviceId == id).ToList())
                    association.Delete();
                foreach (CatalogRow catalog in GetCatalogTiedToDevice(id))
                    catalog.DeviceId = -1;
                device.Delete();
                return UpdateDb(false);
            }
            catch (Exception ex)
            {
                Log.log.LogException("[MagratheaDBDataSet_noRel][DeleteDevice]", ex);
                return false;
            }
        }

        /// <summary>One more than the greatest Id of the table, deleted rows included.</summary>
        public int GetNextTableId(string tableName)
        {
            int max = 0;
            foreach (DataRow row in Tables[tableName].Rows)
            {
                // The Id of a deleted row can only be read from its Original version; reading the
                // current one throws. Example: Ids 3 and 5 with 7 deleted give 8, so a deleted Id
                // is not handed out again before the save. An empty table gives 1.
                object id = row.RowState == DataRowState.Deleted ? row["Id", DataRowVersion.Original] : row["Id"];
                if (id != DBNull.Value)
                    max = Math.Max(max, Convert.ToInt32(id));
            }
            return max + 1;
        }

        #endregion

        #region Validation ("" when the row is valid, else the reason)

        private static string ValidateRequired(DataRow row)
        {
            foreach (DataColumn column in row.Table.Columns)
            {
                object value = row[column];
                // A column counts as required when it does not allow DBNull. Null and strings that
                // are empty or only white space both fail, and the message names the first such
                // column in column order.
                if (!column.AllowDBNull && (value == DBNull.Value || (value is string && ((string)value).Trim().Length == 0)))
                    return "Field " + column.ColumnName + " is required.";
            }
            return string.Empty;
        }

        public string ValidateDevice(DeviceRow row)
        {
            return ValidateRequired(row);
        }

        public string ValidateCatalog(CatalogRow row)
        {
            string result = ValidateRequired(row);
            // The code must be unique among the other rows, and a row with the same Id counts as
            // the row itself. Example: a new row with code 1234 fails if another row already has
            // 1234.
            if (result.Length == 0 && Catalog.Current.Any(c => c != row && c.Id != row.Id && c.Code == row.Code))
                result = "Catalog code " + row.Code + " already exists.";
            return result;
        }

        public string ValidateFirmware(FirmwareRow row)
        {
            string result = ValidateRequired(row);
            // The level passes only when the stored value equals the string "1" or the string "2".
            if (result.Length == 0 && !(row["LocalizationLevel"].Equals("1") || row["LocalizationLevel"].Equals("2")))
                result = "Localization level must be 1 or 2.";
            return result;
        }

        public string ValidatePackage(PackageRow row)
        {
            string result = ValidateRequired(row);
            // The name must be GL followed by the GL value, in any case. For example, GL 12
            // accepts GL12 or gl12.
            if (result.Length == 0 && !string.Equals(row.Name, "GL" + row.GL, StringComparison.OrdinalIgnoreCase))
                result = "Package name " + row.Name + " does not match GL " + row.GL + ".";
            return result;
        }

        public string ValidateLanguage(LanguageRow row)
        {
            return ValidateRequired(row);
        }

        public string ValidateFile(FileRow row)
        {
            return ValidateRequired(row);
        }

        public string ValidateUnicodeSet(UnicodeSetRow row)
        {
            return ValidateRequired(row);
        }

        public string ValidateUnicodeRange(UnicodeRangeRow row)
        {
            string result = ValidateRequired(row);
            if (result.Length > 0)
                return result;
            int min, max;
            // Min and Max are read as hexadecimal without a prefix. For example, 0041 and 005A
            // give 65 and 90, which is valid, while 0x41 fails to parse.
            if (!int.TryParse(row.Min, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out min)
                || !int.TryParse(row.Max, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out max))
                return "Min and Max must be hexadecimal code points.";
            return min <= max ? string.Empty : "Min must not exceed Max.";
        }

        #endregion

        #region Device and catalogue

        public DeviceRow TryGetDeviceById(int id)
        {
            return Device.Current.FirstOrDefault(d => d.Id == id);
        }

        public CatalogRow GetCatalogById(int id)
        {
            return Catalog.Current.FirstOrDefault(c => c.Id == id);
        }

        public CatalogRow[] GetCatalogTiedToDevice(int deviceId)
        {
            return Catalog.Current.Where(c => c.DeviceId == deviceId).OrderBy(c => c.Id).ToArray();
        }

        public CatalogRow[] GetCatalogNotTiedToDevice(int deviceId)
        {
            // Returns every code not tied to this device, both untied ones and those tied to other
            // devices.
            return Catalog.Current.Where(c => c.DeviceId != deviceId).OrderBy(c => c.Id).ToArray();
        }

        public void SetCatDevAssociation(int catalogId, int deviceId)
        {
            // An unknown catalogue id gives null here and the assignment throws. Passing -1 as
            // deviceId unties the code.
            GetCatalogById(catalogId).DeviceId = deviceId;
        }

        public void SetCatalogRowDefault(CatalogRow row)
        {
            row.Code = string.Empty;
            row.Brand = string.Empty;
            row.Name = string.Empty;
        }

        /// <summary>The device that the catalogue codes are tied to, null if none; an error if they are tied to several.</summary>
        public DeviceRow GetDeviceTiedToCatCodes(IEnumerable<string> codes)
        {
            // Codes with no device (-1) are ignored. Example: codes A and B tied to device 4 and C
            // untied give device 4. If B were tied to device 5, the method would throw, naming 2
            // devices.
            int[] deviceIds = Catalog.Current.Where(c => codes.Contains(c.Code) && c.DeviceId != -1)
                .Select(c => c.DeviceId).Distinct().ToArray();
            if (deviceIds.Length > 1)
                throw new InvalidOperationException("The catalog codes are tied to " + deviceIds.Length + " different devices.");
            return deviceIds.Length == 0 ? null : TryGetDeviceById(deviceIds[0]);
        }

        #endregion

        #region Firmware

        public FirmwareRow[] GetFirmwareTiedToDevice(int deviceId)
        {
            // The ids from the association rows go into a set, so each firmware is tested in
            // constant time. GetFirmwareFreeFromDevice uses the same set to return the complement.
            HashSet<int> ids = new HashSet<int>(DeviceFirmware.Current.Where(a => a.DeviceId == deviceId).Select(a => a.FirmwareId));
            return Firmware.Current.Where(f => ids.Contains(f.Id)).OrderBy(f => f.Id).ToArray();
        }

        public FirmwareRow[] GetFirmwareFreeFromDevice(int deviceId)
        {
            HashSet<int> ids = new HashSet<int>(DeviceFirmware.Current.Where(a => a.DeviceId == deviceId).Select(a => a.FirmwareId));
            return Firmware.Current.Where(f => !ids.Contains(f.Id)).OrderBy(f => f.Id).ToArray();
        }

        public DeviceFirmwareRow GetDevFirmwareAssociation(int deviceId, int firmwareId)
        {
            return DeviceFirmware.Current.FirstOrDefault(a => a.DeviceId == deviceId && a.FirmwareId == firmwareId);
        }

        public void AddDevFirmAssociation(int deviceId, int firmwareId)
        {
            // The duplicate check makes a second add of the same pair do nothing. Values are given
            // by position, device then firmware.
            if (GetDevFirmwareAssociation(deviceId, firmwareId) == null)
                DeviceFirmware.Rows.Add(deviceId, firmwareId);
        }

        public void RemoveDevFirmAssociation(int deviceId, int firmwareId)
        {
            DeviceFirmwareRow association = GetDevFirmwareAssociation(deviceId, firmwareId);
            // Only the first matching association is deleted, unlike RemoveFirmPackAssociation,
            // which deletes every match.
            if (association != null)
                association.Delete();
        }

        public void DeleteDevFirmByFirm(int firmwareId)
        {
            foreach (DeviceFirmwareRow association in DeviceFirmware.Current.Where(a => a.FirmwareId == firmwareId).ToList())
                association.Delete();
        }

        public void DeleteFirmPackByFirm(int firmwareId)
        {
            foreach (FirmwarePackageRow association in FirmwarePackage.Current.Where(a => a.FirmwareId == firmwareId).ToList())
                association.Delete();
        }

        #endregion

        #region Package

        public PackageRow GetPackageById(int id)
        {
            return Package.Current.FirstOrDefault(p => p.Id == id);
        }

        public PackageRow[] GetPackagesTiedToFirmware(int firmwareId)
        {
            HashSet<int> ids = new HashSet<int>(FirmwarePackage.Current.Where(a => a.FirmwareId == firmwareId).Select(a => a.PackageId));
            return Package.Current.Where(p => ids.Contains(p.Id)).OrderBy(p => p.Id).ToArray();
        }

        public PackageRow[] GetPackagesFreeFromFirmware(int firmwareId)
        {
            HashSet<int> ids = new HashSet<int>(FirmwarePackage.Current.Where(a => a.FirmwareId == firmwareId).Select(a => a.PackageId));
            return Package.Current.Where(p => !ids.Contains(p.Id)).OrderBy(p => p.Id).ToArray();
        }

        /// <summary>The packages of every firmware of the device.</summary>
        public PackageRow[] GetPackagesTiedToDevice(int deviceId)
        {
            // Distinct drops a package shared by two firmware. For example, firmware 1 and 2 both
            // linked to package 9 give package 9 once.
            return GetFirmwareTiedToDevice(deviceId).SelectMany(f => GetPackagesTiedToFirmware(f.Id))
                .Distinct().OrderBy(p => p.Id).ToArray();
        }

        public PackageRow[] GetPackagesTiedToUniSet(int unicodeSetId)
        {
            // Packages point to their set through UnicodeSetId directly, with no association row
            // between them.
            return Package.Current.Where(p => p.UnicodeSetId == unicodeSetId).OrderBy(p => p.Id).ToArray();
        }

        public void AddFirmPackAssociation(int firmwareId, int packageId)
        {
            if (!FirmwarePackage.Current.Any(a => a.FirmwareId == firmwareId && a.PackageId == packageId))
                FirmwarePackage.Rows.Add(firmwareId, packageId);
        }

        public void RemoveFirmPackAssociation(int firmwareId, int packageId)
        {
            foreach (FirmwarePackageRow association in FirmwarePackage.Current.Where(a => a.FirmwareId == firmwareId && a.PackageId == packageId).ToList())
                association.Delete();
        }

        public void DeleteFirmPackByPack(int packageId)
        {
            foreach (FirmwarePackageRow association in FirmwarePackage.Current.Where(a => a.PackageId == packageId).ToList())
                association.Delete();
        }

        #endregion

        #region Language and file

        public void AddLangPackAssociation(string languageCode, int packageId)
        {
            // Unlike the other association tables, language rows carry their own Id. It comes from
            // GetNextTableId, so it is greater than every Id already used, deleted rows included.
            if (!LanguagePackage.Current.Any(a => a.LanguageCode == languageCode && a.PackageId == packageId))
                LanguagePackage.Rows.Add(GetNextTableId(LanguagePackage.TableName), languageCode, packageId);
        }

        public void RemoveLangPackAssociation(int languagePackageId)
        {
            // Removes by the association's own Id, not by language and package.
            foreach (LanguagePackageRow association in LanguagePackage.Current.Where(a => a.Id == languagePackageId).ToList())
                association.Delete();
        }

        public void DeleteLangPackByPack(int packageId)
        {
            foreach (LanguagePackageRow association in LanguagePackage.Current.Where(a => a.PackageId == packageId).ToList())
                association.Delete();
        }

        public void DeleteLangPackByLang(string languageCode)
        {
            foreach (LanguagePackageRow association in LanguagePackage.Current.Where(a => a.LanguageCode == languageCode).ToList())
                association.Delete();
        }

        public FileRow[] GetFilesTiedToPackage(int packageId)
        {
            return File.Current.Where(f => f.PackageId == packageId).OrderBy(f => f.Id).ToArray();
        }

        #endregion

        #region Unicode sets and ranges

        /// <summary>Every unicode set (Id, Notes), for choosing a package's set.</summary>
        public IEnumerable GetAllUnicodeSet()
        {
            return UnicodeSet.Current.OrderBy(s => s.Id).ToArray();
        }

        /// <summary>The unicode sets of the device's packages.</summary>
        public UnicodeSetRow[] GetUnicodeSetsTiedToDevice(int deviceId)
        {
            // Goes from the device to its firmware, then to their packages, then to the sets the
            // packages point to. A set used by several packages appears once.
            HashSet<int> ids = new HashSet<int>(GetPackagesTiedToDevice(deviceId).Select(p => p.UnicodeSetId));
            return UnicodeSet.Current.Where(s => ids.Contains(s.Id)).OrderBy(s => s.Id).ToArray();
        }

        public UnicodeSetRow[] GetUnicodeSetTiedToUnicodeRange(int unicodeRangeId)
        {
            // Ranges and sets are linked through UnicodeSetUnicodeRange rows, so a range may
            // belong to several sets.
            HashSet<int> ids = new HashSet<int>(UnicodeSetUnicodeRange.Current.Where(a => a.UnicodeRangeId == unicodeRangeId).Select(a => a.UnicodeSetId));
            return UnicodeSet.Current.Where(s => ids.Contains(s.Id)).OrderBy(s => s.Id).ToArray();
        }

        public UnicodeRangeRow[] GetUnicodeRangesTiedToUnicodeSet(int unicodeSetId)
        {
            HashSet<int> ids = new HashSet<int>(UnicodeSetUnicodeRange.Current.Where(a => a.UnicodeSetId == unicodeSetId).Select(a => a.UnicodeRangeId));
            return UnicodeRange.Current.Where(r => ids.Contains(r.Id)).OrderBy(r => r.Id).ToArray();
        }

        public UnicodeRangeRow[] GetUnicodeRangesFreeFromUnicodeSet(int unicodeSetId)
        {
            HashSet<int> ids = new HashSet<int>(UnicodeSetUnicodeRange.Current.Where(a => a.UnicodeSetId == unicodeSetId).Select(a => a.UnicodeRangeId));
            // Returns the complement of GetUnicodeRangesTiedToUnicodeSet: every range not linked
            // to the set, including ranges in other sets.
            return UnicodeRange.Current.Where(r => !ids.Contains(r.Id)).OrderBy(r => r.Id).ToArray();
        }

        public void AddUniSetUniRangeAssociation(int unicodeSetId, int unicodeRangeId)
        {
            // Values are given by position, set then range. An existing pair is left as it is.
            if (!UnicodeSetUnicodeRange.Current.Any(a => a.UnicodeSetId == unicodeSetId && a.UnicodeRangeId == unicodeRangeId))
                UnicodeSetUnicodeRange.Rows.Add(unicodeSetId, unicodeRangeId);
        }

        public void RemoveUnicodeSetRangeAssociation(int unicodeSetId, int unicodeRangeId)
        {
            foreach (UnicodeSetUnicodeRangeRow association in UnicodeSetUnicodeRange.Current.Where(a => a.UnicodeSetId == unicodeSetId && a.UnicodeRangeId == unicodeRangeId).ToList())
                association.Delete();
        }

        public void DeleteUniSetUniRangeByUniSet(int unicodeSetId)
        {
            foreach (UnicodeSetUnicodeRangeRow association in UnicodeSetUnicodeRange.Current.Where(a => a.UnicodeSetId == unicodeSetId).ToList())
                association.Delete();
        }

        public void DeleteUniSetUniRangeByUniRange(int unicodeRangeId)
        {
            // Deletes the links only; the range row itself stays.
            foreach (UnicodeSetUnicodeRangeRow association in UnicodeSetUnicodeRange.Current.Where(a => a.UnicodeRangeId == unicodeRangeId).ToList())
                association.Delete();
        }

        #endregion
    }
}
