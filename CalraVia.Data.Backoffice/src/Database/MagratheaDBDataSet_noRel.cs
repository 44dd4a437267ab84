/*
 * Holds the localisation tables in memory as typed DataTables with no relations between them, so
 * links between rows exist only as id columns and link tables. Each nested table class declares
 * its columns and key in its constructor and makes its own row class, whose properties read and
 * write those columns by name. The import steps in the other part of this class look for an
 * existing matching row and otherwise add one with a new id. TableAdapterManager writes rows back
 * by table and column name, so these names must match the database schema.
 */
using System.Data;

namespace CalraVia.Data.Backoffice.Database
{
    /// <summary>
    /// The localisation database in memory, table by table without relations: the wizard pages edit it,
    /// FillDb reads it from the database of DbSettings.MagratheaConnectionString and UpdateDb writes it back.
    /// </summary>
    public partial class MagratheaDBDataSet_noRel : DataSet
    {
        /// <summary>
        /// Creates one instance of each table and adds it to Tables. The order of the Add calls is
        /// the order in which TableAdapterManager.UpdateAll visits the tables within each row
        /// state. For additions, that puts Device before Catalog and Package before File. It also
        /// puts each link table (DeviceFirmware, FirmwarePackage, LanguagePackage,
        /// UnicodeSetUnicodeRange) after both tables whose ids it holds.
        /// </summary>
        public MagratheaDBDataSet_noRel()
        {
            DataSetName = "MagratheaDBDataSet_noRel";
            Tables.Add(Device = new DeviceDataTable());
            Tables.Add(Catalog = new CatalogDataTable());
            Tables.Add(Firmware = new FirmwareDataTable());
            Tables.Add(DeviceFirmware = new DeviceFirmwareDataTable());
            Tables.Add(Package = new PackageDataTable());
            Tables.Add(FirmwarePackage = new FirmwarePackageDataTable());
            Tables.Add(Language = new LanguageDataTable());
            Tables.Add(LanguagePackage = new LanguagePackageDataTable());
            Tables.Add(File = new FileDataTable());
            Tables.Add(UnicodeSet = new UnicodeSetDataTable());
            Tables.Add(UnicodeRange = new UnicodeRangeDataTable());
            Tables.Add(UnicodeSetUnicodeRange = new UnicodeSetUnicodeRangeDataTable());
        }

        /// <summary>
        /// Each property is set once in the constructor and refers to the same table instance that
        /// Tables holds, so rows added through it are the ones UpdateAll writes.
        /// </summary>
        public DeviceDataTable Device { get; private set; }
        public CatalogDataTable Catalog { get; private set; }
        public FirmwareDataTable Firmware { get; private set; }
        public DeviceFirmwareDataTable DeviceFirmware { get; private set; }
        public PackageDataTable Package { get; private set; }
        public FirmwarePackageDataTable FirmwarePackage { get; private set; }
        public LanguageDataTable Language { get; private set; }
        public LanguagePackageDataTable LanguagePackage { get; private set; }
        public FileDataTable File { get; private set; }
        public UnicodeSetDataTable UnicodeSet { get; private set; }
        public UnicodeRangeDataTable UnicodeRange { get; private set; }
        public UnicodeSetUnicodeRangeDataTable UnicodeSetUnicodeRange { get; private set; }

        public class DeviceDataTable : TypedTable<DeviceRow>
        {
            /// <summary>
            /// The lambda passed to the base constructor turns each DataRowBuilder into a
            /// DeviceRow. Every table passes the same kind of factory, which is what lets the
            /// import code cast NewRow() results to CatalogRow, PackageRow and so on.
            /// </summary>
            public DeviceDataTable() : base("Device", b => new DeviceRow(b))
            {
                Column("Id", typeof(int), true);
                Column("DeviceName", typeof(string), true);
                Column("ModelObject", typeof(int), false);
                Column("BrandCode", typeof(byte), true, (byte)0);
                Column("EsteticCode", typeof(byte), true, (byte)0);
                Key("Id");
            }
        }

        public class DeviceRow : TypedRow
        {
            internal DeviceRow(DataRowBuilder b) : base(b) { }
            public int Id { get { return Get<int>("Id"); } set { Set("Id", value); } }
            public string DeviceName { get { return Get<string>("DeviceName"); } set { Set("DeviceName", value); } }
            public byte BrandCode { get { return Get<byte>("BrandCode"); } set { Set("BrandCode", value); } }
            public byte EsteticCode { get { return Get<byte>("EsteticCode"); } set { Set("EsteticCode", value); } }
        }

        public class CatalogDataTable : TypedTable<CatalogRow>
        {
            public CatalogDataTable() : base("Catalog", b => new CatalogRow(b))
            {
                Column("Id", typeof(int), true);
                Column("Code", typeof(string), true);
                Column("Brand", typeof(string), false);
                Column("Name", typeof(string), false);
                // DeviceId ties a catalogue code to a device. UpdateCatalogs finds a catalogue by
                // Code and then sets this column even on a row that already existed, so an
                // existing code is moved to the importing device rather than duplicated.
                Column("DeviceId", typeof(int), true, -1);
                Key("Id");
            }

            /// <summary>
            /// Exposes the DataColumn object itself, for callers that need the column rather than a
            /// row's value.
            /// </summary>
            public DataColumn DeviceIdColumn { get { return Columns["DeviceId"]; } }
        }

        public class CatalogRow : TypedRow
        {
            internal CatalogRow(DataRowBuilder b) : base(b) { }
            public int Id { get { return Get<int>("Id"); } set { Set("Id", value); } }
            public string Code { get { return Get<string>("Code"); } set { Set("Code", value); } }
            public string Brand { get { return Get<string>("Brand"); } set { Set("Brand", value); } }
            public string Name { get { return Get<string>("Name"); } set { Set("Name", value); } }
            public int DeviceId { get { return Get<int>("DeviceId"); } set { Set("DeviceId", value); } }
        }

        public class FirmwareDataTable : TypedTable<FirmwareRow>
        {
            public FirmwareDataTable() : base("Firmware", b => new FirmwareRow(b))
            {
                Column("Id", typeof(int), true);
                Column("Version", typeof(int), true);
                Column("Release", typeof(int), true);
                Column("Build", typeof(int), true);
                // text, as the level's combo box gives it (Localization.Code)
                Column("LocalizationLevel", typeof(string), true, "1");
                Key("Id");
            }
        }

        public class FirmwareRow : TypedRow
        {
            internal FirmwareRow(DataRowBuilder b) : base(b) { }
            public int Id { get { return Get<int>("Id"); } set { Set("Id", value); } }
            public int Version { get { return Get<int>("Version"); } set { Set("Version", value); } }
            public int Release { get { return Get<int>("Release"); } set { Set("Release", value); } }
            public int Build { get { return Get<int>("Build"); } set { Set("Build", value); } }
        }

        public class DeviceFirmwareDataTable : TypedTable<DeviceFirmwareRow>
        {
            public DeviceFirmwareDataTable() : base("DeviceFirmware", b => new DeviceFirmwareRow(b))
            {
                Column("DeviceId", typeof(int), true);
                Column("FirmwareId", typeof(int), true);
                // Key names both ids. With this two-column primary key, Write builds the match as
                // WHERE [DeviceId] = @k0 AND [FirmwareId] = @k1.
                Key("DeviceId", "FirmwareId");
            }
        }

        public class DeviceFirmwareRow : TypedRow
        {
            internal DeviceFirmwareRow(DataRowBuilder b) : base(b) { }
            public int DeviceId { get { return Get<int>("DeviceId"); } set { Set("DeviceId", value); } }
            public int FirmwareId { get { return Get<int>("FirmwareId"); } set { Set("FirmwareId", value); } }
        }

        public class PackageDataTable : TypedTable<PackageRow>
        {
            public PackageDataTable() : base("Package", b => new PackageRow(b))
            {
                Column("Id", typeof(int), true);
                Column("Name", typeof(string), true);
                // text, as the GL combo box gives it (LangPackCmbItem.GL)
                Column("GL", typeof(string), true);
                Column("Version", typeof(int), true);
                Column("Release", typeof(int), true);
                Column("Build", typeof(int), true);
                // UpdatePackage fills this with the id returned by UpdateUnicodeSets. It leaves
                // the column unchanged when that id is -1, which happens when the LOC has no
                // UnicodeSet element.
                Column("UnicodeSetId", typeof(int), false);
                Key("Id");
            }
        }

        /// <summary>
        /// UpdatePackage finds a firmware's package by GL, Version, Release and Build together.
        /// Name is stored but not matched, so two LOCs that differ only in Name share one package
        /// row.
        /// </summary>
        public class PackageRow : TypedRow
        {
            internal PackageRow(DataRowBuilder b) : base(b) { }
            public int Id { get { return Get<int>("Id"); } set { Set("Id", value); } }
            public string Name { get { return Get<string>("Name"); } set { Set("Name", value); } }
            public string GL { get { return Get<string>("GL"); } set { Set("GL", value); } }
            public int Version { get { return Get<int>("Version"); } set { Set("Version", value); } }
            public int Release { get { return Get<int>("Release"); } set { Set("Release", value); } }
            public int Build { get { return Get<int>("Build"); } set { Set("Build", value); } }
            public int UnicodeSetId { get { return Get<int>("UnicodeSetId"); } set { Set("UnicodeSetId", value); } }
        }

        public class FirmwarePackageDataTable : TypedTable<FirmwarePackageRow>
        {
            public FirmwarePackageDataTable() : base("FirmwarePackage", b => new FirmwarePackageRow(b))
            {
                // With no FirmwareId column on Package, rows here are the only tie between a
                // firmware and its packages. UpdatePackage adds one through AddFirmPackAssociation
                // only when it creates the package.
                Column("FirmwareId", typeof(int), true);
                Column("PackageId", typeof(int), true);
                Key("FirmwareId", "PackageId");
            }
        }

        public class FirmwarePackageRow : TypedRow
        {
            internal FirmwarePackageRow(DataRowBuilder b) : base(b) { }
            public int FirmwareId { get { return Get<int>("FirmwareId"); } set { Set("FirmwareId", value); } }
            public int PackageId { get { return Get<int>("PackageId"); } set { Set("PackageId", value); } }
        }

        public class LanguageDataTable : TypedTable<LanguageRow>
        {
            public LanguageDataTable() : base("Language", b => new LanguageRow(b))
            {
                // Languages are identified by their code text rather than a numeric id.
                // UpdateLanguages checks Current for the code and adds a row with Rows.Add(code,
                // name), which fills columns by position, so Code and Name must stay the first two
                // columns.
                Column("Code", typeof(string), true);
                Column("Name", typeof(string), false);
                Column("DefPackage1", typeof(int), false);
                Column("DefPackage2", typeof(int), false);
                Key("Code");
            }

            public DataColumn CodeColumn { get { return Columns["Code"]; } }
        }

        public class LanguageRow : TypedRow
        {
            internal LanguageRow(DataRowBuilder b) : base(b) { }
            public string Code { get { return Get<string>("Code"); } set { Set("Code", value); } }
            public string Name { get { return Get<string>("Name"); } set { Set("Name", value); } }
        }

        public class LanguagePackageDataTable : TypedTable<LanguagePackageRow>
        {
            public LanguagePackageDataTable() : base("LanguagePackage", b => new LanguagePackageRow(b))
            {
                // Unlike the other link tables, this one has its own Id as key and holds the
                // language by its Code text rather than a numeric id.
                Column("Id", typeof(int), true);
                Column("LanguageCode", typeof(string), true);
                Column("PackageId", typeof(int), true);
                Key("Id");
            }

            public DataColumn PackageIdColumn { get { return Columns["PackageId"]; } }
        }

        public class LanguagePackageRow : TypedRow
        {
            internal LanguagePackageRow(DataRowBuilder b) : base(b) { }
            public int Id { get { return Get<int>("Id"); } set { Set("Id", value); } }
            public string LanguageCode { get { return Get<string>("LanguageCode"); } set { Set("LanguageCode", value); } }
            public int PackageId { get { return Get<int>("PackageId"); } set { Set("PackageId", value); } }
        }

        public class FileDataTable : TypedTable<FileRow>
        {
            public FileDataTable() : base("File", b => new FileRow(b))
            {
                // UpdateFiles adds rows with File.Rows.Add(id, packageId, fileName), which fills
                // columns by position, so the order Id, PackageId, Filename must be kept. It skips
                // a name the package already has, comparing case-insensitively, so "Menu.txt" and
                // "MENU.TXT" give one row.
                Column("Id", typeof(int), true);
                Column("PackageId", typeof(int), true);
                Column("Filename", typeof(string), true);
                Key("Id");
            }

            public DataColumn PackageIdColumn { get { return Columns["PackageId"]; } }
        }

        public class FileRow : TypedRow
        {
            internal FileRow(DataRowBuilder b) : base(b) { }
            public int Id { get { return Get<int>("Id"); } set { Set("Id", value); } }
            public int PackageId { get { return Get<int>("PackageId"); } set { Set("PackageId", value); } }
            public string Filename { get { return Get<string>("Filename"); } set { Set("Filename", value); } }
        }

        /// <summary>
        /// A set has no columns for its ranges; only UnicodeSetUnicodeRange rows say which ranges
        /// it holds. UpdateUnicodeSets compares sets by that list of ranges, not by Notes.
        /// </summary>
        public class UnicodeSetDataTable : TypedTable<UnicodeSetRow>
        {
            public UnicodeSetDataTable() : base("UnicodeSet", b => new UnicodeSetRow(b))
            {
                Column("Id", typeof(int), true);
                Column("Notes", typeof(string), false);
                Key("Id");
            }
        }

        public class UnicodeSetRow : TypedRow
        {
            internal UnicodeSetRow(DataRowBuilder b) : base(b) { }
            public int Id { get { return Get<int>("Id"); } set { Set("Id", value); } }
            public string Notes { get { return Get<string>("Notes"); } set { Set("Notes", value); } }
        }

        public class UnicodeRangeDataTable : TypedTable<UnicodeRangeRow>
        {
            public UnicodeRangeDataTable() : base("UnicodeRange", b => new UnicodeRangeRow(b))
            {
                Column("Id", typeof(int), true);
                // Min and Max are kept as text. UpdateUnicodeSets compares ranges through
                // RangeKey, which joins the two with a hyphen and upper-cases the result. So Min
                // "00a0" with Max "00ff" gives key "00A0-00FF" and matches a stored "00A0"/"00FF".
                Column("Min", typeof(string), true);
                Column("Max", typeof(string), true);
                Key("Id");
            }
        }

        public class UnicodeRangeRow : TypedRow
        {
            internal UnicodeRangeRow(DataRowBuilder b) : base(b) { }
            public int Id { get { return Get<int>("Id"); } set { Set("Id", value); } }
            public string Min { get { return Get<string>("Min"); } set { Set("Min", value); } }
            public string Max { get { return Get<string>("Max"); } set { Set("Max", value); } }
        }

        public class UnicodeSetUnicodeRangeDataTable : TypedTable<UnicodeSetUnicodeRangeRow>
        {
            public UnicodeSetUnicodeRangeDataTable() : base("UnicodeSetUnicodeRange", b => new UnicodeSetUnicodeRangeRow(b))
            {
                // Holds one row per range in a set. A range row can be shared by several sets,
                // since UpdateUnicodeSets reuses any existing range with the same key before
                // linking it.
                Column("UnicodeSetId", typeof(int), true);
                Column("UnicodeRangeId", typeof(int), true);
                Key("UnicodeSetId", "UnicodeRangeId");
            }
        }

        public class UnicodeSetUnicodeRangeRow : TypedRow
        {
            internal UnicodeSetUnicodeRangeRow(DataRowBuilder b) : base(b) { }
            public int UnicodeSetId { get { return Get<int>("UnicodeSetId"); } set { Set("UnicodeSetId", value); } }
            public int UnicodeRangeId { get { return Get<int>("UnicodeRangeId"); } set { Set("UnicodeRangeId", value); } }
        }
    }
}
