/*
 * Builds an in-memory DataSet of the localisation tables and the relations between them. A device
 * row leads through its child rows to its catalogue codes and firmware associations, and from
 * there to the packages with their languages, files and unicode set. The adapters of
 * MagratheaDBDataSetTableAdapters fill the tables. Every relation is made without constraints, so
 * rows load even when their parent is absent. The Firmware table is not part of any relation.
 */
using System;
using System.Collections;
using System.Data;

namespace CalraVia.Data.Backoffice.Database
{
    /// <summary>
    /// The localisation database with its relations, read only, for the device list: device, its catalogue
    /// codes and firmware, the firmware's packages with their languages, files and unicode set. Brand and
    /// esthetic codes are text here, so that the list can show their names.
    /// </summary>
    public partial class MagratheaDBDataSet : DataSet
    {
        public MagratheaDBDataSet()
        {
            DataSetName = "MagratheaDBDataSet";
            Tables.Add(Device = new DeviceDataTable());
            // Columns go in name, type pairs. Their order is the order in which values are given
            // when a row is added by position.
            Tables.Add(Catalog = new Table("Catalog", "Id", typeof(int), "Code", typeof(string), "Brand", typeof(string), "Name", typeof(string), "DeviceId", typeof(int)));
            // Besides the association, each row holds the firmware fields that the DeviceFirmware
            // adapter reads through its join.
            Tables.Add(DeviceFirmware = new Table("DeviceFirmware", "DeviceId", typeof(int), "FirmwareId", typeof(int), "Version", typeof(int), "Release", typeof(int),
                "Build", typeof(int), "LocalizationLevel", typeof(int), "LocalizationLevelDecode", typeof(string)));
            Tables.Add(Firmware = new FirmwareDataTable());
            Tables.Add(FirmwarePackage = new Table("FirmwarePackage", "FirmwareId", typeof(int), "PackageId", typeof(int)));
            Tables.Add(Package = new Table("Package", "Id", typeof(int), "Name", typeof(string), "GL", typeof(int), "Version", typeof(int), "Release", typeof(int),
                "Build", typeof(int), "UnicodeSetId", typeof(int)));
            Tables.Add(LanguagePackage = new Table("LanguagePackage", "Id", typeof(int), "LanguageCode", typeof(string), "PackageId", typeof(int)));
            Tables.Add(File = new Table("File", "Id", typeof(int), "PackageId", typeof(int), "Filename", typeof(string)));
            Tables.Add(UnicodeSet = new Table("UnicodeSet", "Id", typeof(int), "Notes", typeof(string)));

            // The last argument, false, creates no unique or foreign-key constraints, so duplicate
            // parent values and child rows without a parent are accepted.
            Relations.Add("Device_Catalog", Device.Columns["Id"], Catalog.Columns["DeviceId"], false);
            Relations.Add("Device_DeviceFirmware", Device.Columns["Id"], DeviceFirmware.Columns["DeviceId"], false);
            // This relation and the next run from the association rows to the package. A
            // DeviceFirmware row's child rows are its FirmwarePackage rows, and their child rows
            // are the Package rows.
            Relations.Add("DeviceFirmware_FirmwarePackage", DeviceFirmware.Columns["FirmwareId"], FirmwarePackage.Columns["FirmwareId"], false);
            Relations.Add("FirmwarePackage_Package", FirmwarePackage.Columns["PackageId"], Package.Columns["Id"], false);
            Relations.Add("Package_LanguagePackage", Package.Columns["Id"], LanguagePackage.Columns["PackageId"], false);
            Relations.Add("Package_File", Package.Columns["Id"], File.Columns["PackageId"], false);
            // Here the package is the parent, keyed by its UnicodeSetId, so a package row's child
            // rows give its unicode set.
            Relations.Add("Package_UnicodeSet", Package.Columns["UnicodeSetId"], UnicodeSet.Columns["Id"], false);
        }

        public DeviceDataTable Device { get; private set; }
        public Table Catalog { get; private set; }
        public Table DeviceFirmware { get; private set; }
        public FirmwareDataTable Firmware { get; private set; }
        public Table FirmwarePackage { get; private set; }
        public Table Package { get; private set; }
        public Table LanguagePackage { get; private set; }
        public Table File { get; private set; }
        public Table UnicodeSet { get; private set; }

        /// <summary>A table whose rows can be enumerated; columns given as name, type pairs.</summary>
        public class Table : DataTable, IEnumerable
        {
            /// <summary>
            /// The params array must alternate a column name and its type. The loop steps by two,
            /// so an odd count ends with an index out of range.
            /// </summary>
            public Table(string tableName, params object[] columns)
                : base(tableName)
            {
                for (int i = 0; i < columns.Length; i += 2)
                    Columns.Add((string)columns[i], (Type)columns[i + 1]);
            }

            /// <summary>
            /// Enumerates the Rows collection, so a foreach over the table yields its DataRow
            /// objects, deleted ones included.
            /// </summary>
            public IEnumerator GetEnumerator()
            {
                return Rows.GetEnumerator();
            }
        }

        public class DeviceDataTable : Table
        {
            public DeviceDataTable()
                : base("Device", "Id", typeof(int), "DeviceName", typeof(string), "ModelObject", typeof(int), "BrandCode", typeof(string), "EsteticCode", typeof(string))
            {
            }

            public DataColumn BrandCodeColumn { get { return Columns["BrandCode"]; } }
            public DataColumn EsteticCodeColumn { get { return Columns["EsteticCode"]; } }
        }

        public class FirmwareDataTable : Table
        {
            public FirmwareDataTable()
                : base("Firmware", "Id", typeof(int), "Version", typeof(int), "Release", typeof(int), "Build", typeof(int), "LocalizationLevel", typeof(int))
            {
            }

            public DataColumn LocalizationLevelColumn { get { return Columns["LocalizationLevel"]; } }
        }
    }
}
