/*
 * Entity classes here expose table columns as typed properties read by column name, and each
 * collection class fills itself from hand-written SQL through Load with the arguments bound in
 * order to @p0, @p1 and so on. The loaders follow one chain: firmware rows of an item, the
 * packages linked to a firmware version through as_firmware_package, the language links and
 * languages of those packages, a package's unicode set with its ranges, and the package's files.
 * Start-up settings and database numbers are plain entity and collection pairs with no custom
 * query.
 */
using EntitySpaces.Core;

namespace CalraVia.Data.ESMetadata
{
    public class En_Firmware : esEntity
    {
        public int? Id_Firmware => GetInt("id_firmware");
        public int? Firmware_V => GetInt("firmware_v");
        public int? Firmware_R => GetInt("firmware_r");
        public int? Firmware_B => GetInt("firmware_b");
        public int? Localization_Level => GetInt("localization_level");
    }

    public class En_FirmwareCollection : esEntityCollection<En_Firmware>
    {
        public En_FirmwareCollection() : base("en_firmware") { }

        /// <summary>
        /// Ordering on v, r and b as numeric columns sorts, for example, firmware 1.2.9 before
        /// 1.2.10, which a text sort would put the other way round.
        /// </summary>
        public bool LoadByIdItem(int idItem)
        {
            return Load("SELECT * FROM en_firmware WHERE id_item = @p0 ORDER BY firmware_v, firmware_r, firmware_b", idItem);
        }
    }

    public class En_Package : esEntity
    {
        public int? Id_Package => GetInt("id_package");
        public string Name => GetString("name");
        public int? Version => GetInt("version");
        public int? Release => GetInt("release");
        public int? Build => GetInt("build");
        public int? Gl => GetInt("gl");
        public int? Id_Unicode_Set => GetInt("id_unicode_set");
        public bool LoadByPrimaryKey(int id) { return Load("SELECT * FROM en_package WHERE id_package = @p0", id); }
    }

    /// <summary>Packages of the firmware of an item (as_firmware_package).</summary>
    public class En_PackageCollection : esEntityCollection<En_Package>
    {
        private const string ByFirmware = "SELECT p.* FROM en_package p JOIN as_firmware_package fp ON fp.id_package = p.id_package"
            + " JOIN en_firmware f ON f.id_firmware = fp.id_firmware WHERE f.id_item = @p0 AND f.firmware_v = @p1 AND f.firmware_r = @p2";

        public En_PackageCollection() : base("en_package") { }

        public bool LoadByIdItemAndVersion(int idItem, int v, int r) { return Load(ByFirmware + " ORDER BY p.id_package", idItem, v, r); }

        public bool LoadByIdItemVersionAndLangCode(int idItem, int v, int r, string languageCode)
        {
            // languageCode becomes @p3, after the three ByFirmware arguments, and the subquery
            // keeps only packages linked to that code in as_language_package.
            return Load(ByFirmware + " AND p.id_package IN (SELECT id_package FROM as_language_package WHERE code = @p3) ORDER BY p.id_package", idItem, v, r, languageCode);
        }

        public bool LoadByIdItemVersionAndGl(int idItem, int v, int r, int gl)
        {
            // gl becomes @p3, so a call with item 5, version 2, release 1 and gl 3 binds 5, 2, 1
            // and 3.
            return Load(ByFirmware + " AND p.gl = @p3 ORDER BY p.id_package", idItem, v, r, gl);
        }
    }

    public class As_Language_Package : esEntity
    {
        public string Code => GetString("code");
        public int? Id_Package => GetInt("id_package");
        /// <summary>
        /// The column is named order, which is an SQL keyword, so the queries below must quote it.
        /// </summary>
        public int? Order => GetInt("order");
        public int? Direction => GetInt("direction");
    }

    public class As_Language_PackageCollection : esEntityCollection<As_Language_Package>
    {
        public As_Language_PackageCollection() : base("as_language_package") { }

        public bool LoadByIdItemAndFirmware(int idItem, int fwV, int fwR)
        {
            // This repeats the ByFirmware joins but selects the link rows and sorts them by the
            // quoted "order" column.
            return Load("SELECT lp.* FROM as_language_package lp JOIN as_firmware_package fp ON fp.id_package = lp.id_package"
                + " JOIN en_firmware f ON f.id_firmware = fp.id_firmware WHERE f.id_item = @p0 AND f.firmware_v = @p1 AND f.firmware_r = @p2"
                + " ORDER BY lp.\"order\"", idItem, fwV, fwR);
        }

        public bool LoadByIdPackage(int idPackage) { return Load("SELECT * FROM as_language_package WHERE id_package = @p0 ORDER BY \"order\"", idPackage); }
    }

    public class En_Language : esEntity
    {
        public string Name => GetString("name");
        public int? DefPackageL1 => GetInt("defpackagel1");
        public int? DefPackageL2 => GetInt("defpackagel2");
        public bool LoadByPrimaryKey(string code) { return Load("SELECT * FROM en_language WHERE code = @p0", code); }
    }

    public class En_Unicode_Set : esEntity
    {
        public string Notes => GetString("notes");
        public bool LoadByPrimaryKey(int id) { return Load("SELECT * FROM en_unicode_set WHERE id_unicode_set = @p0", id); }
    }

    public class En_Unicode_Range : esEntity
    {
        public int? Id_Unicode_Range => GetInt("id_unicode_range");
        /// <summary>
        /// Min and Max are read as strings, not as numbers.
        /// </summary>
        public string Min => GetString("min");
        public string Max => GetString("max");
    }

    public class En_Unicode_RangeCollection : esEntityCollection<En_Unicode_Range>
    {
        public En_Unicode_RangeCollection() : base("en_unicode_range") { }

        public bool LoadByIdUnicodeSet(int idUnicodeSet)
        {
            // Ranges are reached through the as_unicode_set_range link table, so one range can
            // belong to several sets.
            return Load("SELECT r.* FROM en_unicode_range r JOIN as_unicode_set_range sr ON sr.id_unicode_range = r.id_unicode_range"
                + " WHERE sr.id_unicode_set = @p0 ORDER BY r.id_unicode_range", idUnicodeSet);
        }
    }

    public class En_File : esEntity
    {
        public string Filename => GetString("filename");
        public int? Version => GetInt("version");
        public int? Release => GetInt("release");
        public int? Build => GetInt("build");
        public int? Id_Extra => GetInt("id_extra");
    }

    public class En_FileCollection : esEntityCollection<En_File>
    {
        public En_FileCollection() : base("en_file") { }

        /// <summary>
        /// Sorting by id_file keeps the files of a package in insertion order of their ids on every
        /// load.
        /// </summary>
        public bool LoadByIdPackage(int idPackage) { return Load("SELECT * FROM en_file WHERE id_package = @p0 ORDER BY id_file", idPackage); }
    }

    /// <summary>A start-up setting of the software.</summary>
    public class En_Sw_Init : esEntity
    {
        public string Param => GetString("param");
        public string Value => GetString("value");
    }

    /// <summary>
    /// Has no custom loader of its own, and only the table name is set.
    /// </summary>
    public class En_Sw_InitCollection : esEntityCollection<En_Sw_Init> { public En_Sw_InitCollection() : base("en_sw_init") { } }

    /// <summary>A number that describes the database.</summary>
    public class Db_Info : esEntity
    {
        public string Param => GetString("param");
        public int? Value => GetInt("value");
    }

    /// <summary>
    /// Like En_Sw_InitCollection, only the table name is given here.
    /// </summary>
    public class Db_InfoCollection : esEntityCollection<Db_Info> { public Db_InfoCollection() : base("db_info") { } }
}
