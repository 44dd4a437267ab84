/*
 * Maps the catalogue's device, brand, line, item, parameter, system, family, bus and picture
 * tables to EntitySpaces entities and collections. Every device load starts from one of
 * En_Device's two SELECT prefixes and adds a WHERE clause. Values travel as @pN parameters in
 * argument order, never inside the SQL text. The UpTo properties run a fresh query on each read to
 * fetch a related row. The list filters have SqlParameters.InList fill the argument list and give
 * the text that goes inside IN (...).
 */
using System.Collections.Generic;
using System.Linq;
using EntitySpaces.Core;
using CalraVia.Data.ESMetadataHelpers;

namespace CalraVia.Data.ESMetadata
{
    /// <summary>A device of the catalogue (en_device), with its brand name and the xml key of its system.</summary>
    public class En_Device : esEntity
    {
        // One row: the device with its default system.
        internal const string SelectOne = "SELECT d.*, b.brand_name, s.xml_key_system FROM en_device d"
            + " LEFT JOIN en_brand b ON b.id_brand = d.id_brand LEFT JOIN en_system s ON s.id_system = d.id_system";
        // One row for each system of a device, rows of a device one after another.
        internal const string SelectBySystem = "SELECT ds.id_system, d.*, b.brand_name, s.xml_key_system FROM en_device d"
            + " LEFT JOIN en_brand b ON b.id_brand = d.id_brand LEFT JOIN as_device_system ds ON ds.id_device = d.id_device"
            + " LEFT JOIN en_system s ON s.id_system = ds.id_system";

        /// <summary>
        /// Rows of both prefixes carry the joined brand_name and xml_key_system columns in addition
        /// to the device columns read here.
        /// </summary>
        public int? Id_Device => GetInt("id_device");
        public string Code => GetString("code");
        public string Name => GetString("name");
        public string Descr => GetString("descr");
        public int? Visible => GetInt("visible");
        public int? Dependent => GetInt("dependent");
        public string Visibility_Type => GetString("visibility_type");
        public int? Progressive => GetInt("progressive");
        public int? Id_System => GetInt("id_system");
        public int? Id_Family => GetInt("id_family");
        public int? Id_Brand => GetInt("id_brand");
        public int? Id_Line => GetInt("id_line");
        public int? Id_Item => GetInt("id_item");

        /// <summary>
        /// The LEFT JOINs in SelectOne let a device with no brand or system still load; only the
        /// joined columns are then empty.
        /// </summary>
        public bool LoadByPrimaryKey(int idDevice) { return Load(SelectOne + " WHERE d.id_device = @p0", idDevice); }
        public bool LoadCatalogueDetailByCode(string code) { return Load(SelectOne + " WHERE d.code = @p0", code); }
        /// <summary>
        /// Several devices can share an item, so the rows are ordered by device id to keep the row
        /// order fixed, lowest id first.
        /// </summary>
        public bool LoadDeviceByIdItem(int idItem) { return Load(SelectOne + " WHERE d.id_item = @p0 ORDER BY d.id_device", idItem); }

        /// <summary>The master of a dependent device.</summary>
        public bool LoadMasterDeviceInfoByCode(int dependentId)
        {
            // The subquery turns a dependent's id into its id_master. A device with no master
            // yields NULL there, which equals nothing, so no row loads.
            return Load(SelectOne + " WHERE d.id_device = (SELECT id_master FROM en_device WHERE id_device = @p0)", dependentId);
        }

        public List<string> RetrieveDeviceCataloguePic(int idDevice)
        {
            // Pictures are loaded through the association table in one query, and only their file
            // names are returned, in the collection's order.
            var pictures = new En_PictureCollection();
            pictures.LoadByIdDevice(idDevice);
            return pictures.Select(p => p.Picture_File).ToList();
        }

        /// <summary>
        /// Each of these properties runs a query every time it is read, so a value used twice
        /// should be kept in a local variable. Null comes back when the key column is null or the
        /// load returns false.
        /// </summary>
        public En_Brand UpToEn_BrandByIdBrand { get { var e = new En_Brand(); return Id_Brand.HasValue && e.LoadByPrimaryKey(Id_Brand.Value) ? e : null; } }
        public En_Line UpToEn_LineById_Line { get { var e = new En_Line(); return Id_Line.HasValue && e.LoadByPrimaryKey(Id_Line.Value) ? e : null; } }
        public En_Item UpToEn_ItemById_item { get { var e = new En_Item(); return Id_Item.HasValue && e.LoadByPrimaryKey(Id_Item.Value) ? e : null; } }
        public En_System UpToEn_SystemById_System { get { var e = new En_System(); return Id_System.HasValue && e.LoadByPrimaryKey(Id_System.Value) ? e : null; } }
        public En_Object_Device_Family UpToEn_Object_Device_FamilyById_family { get { var e = new En_Object_Device_Family(); return Id_Family.HasValue && e.LoadByPrimaryKey(Id_Family.Value) ? e : null; } }

        /// <summary>The systems of the device (as_device_system).</summary>
        public En_SystemCollection UpToEn_SystemCollection { get { var c = new En_SystemCollection(); c.LoadByIdDevice(Id_Device ?? -1); return c; } }
    }

    public class En_DeviceCollection : esEntityCollection<En_Device>
    {
        public En_DeviceCollection() : base("en_device") { }

        /// <summary>
        /// SelectBySystem yields one row per system of a device. A device with two systems appears
        /// twice, and one with no system appears once with a null id_system.
        /// </summary>
        public bool LoadAllDependetFalse() { return Load(En_Device.SelectBySystem + " WHERE d.dependent = 0 ORDER BY d.id_device"); }
        public bool LoadDependenciesByCode(int masterId) { return Load(En_Device.SelectBySystem + " WHERE d.id_master = @p0 ORDER BY d.id_device", masterId); }
        /// <summary>
        /// Unlike the other list loads, this one uses SelectOne, giving one row per device whatever
        /// its systems.
        /// </summary>
        public bool LoadDevicesByIdItem(int idItem) { return Load(En_Device.SelectOne + " WHERE d.id_item = @p0 ORDER BY d.id_device", idItem); }
        /// <summary>
        /// Filtering on s.name drops the rows where the LEFT JOIN found no system, so devices with
        /// no system never match.
        /// </summary>
        public bool LoadAllDeviceBySystem(string systemName) { return Load(En_Device.SelectBySystem + " WHERE s.name = @p0 ORDER BY d.id_device", systemName); }

        public bool LoadAllVisibilityType(List<string> visibilityTypes)
        {
            // InList is handed this list to fill with the values. The text it returns goes between
            // the parentheses, and the same list is then passed to Load.
            var args = new List<object>();
            string sql = En_Device.SelectBySystem + " WHERE d.visibility_type IN (" + SqlParameters.InList(args, visibilityTypes) + ") ORDER BY d.id_device";
            return Load(sql, args.ToArray());
        }

        public bool LoadVisibleDeviceBySystem(string systemName, List<string> visibilityTypes)
        {
            // The system name is added before InList runs, so it holds the first slot, matching
            // @p0 in the text, and the visibility values follow it.
            var args = new List<object> { systemName };
            string sql = En_Device.SelectBySystem + " WHERE s.name = @p0 AND d.visible = 1 AND d.visibility_type IN ("
                + SqlParameters.InList(args, visibilityTypes) + ") ORDER BY d.id_device";
            return Load(sql, args.ToArray());
        }

        /// <summary>Visible devices; a null filter takes every value.</summary>
        public bool ListVisibleDevicesCatalogue(int? idBus, int? idSystem, int? idFamily, int? idBrand, int? idLine, int? configMode)
        {
            // Each filter is written as "@pN IS NULL OR condition", so a null argument switches
            // that condition off. For example, with idBrand 4 and every other filter null, the
            // result is all visible devices of brand 4. @p0 appears twice but stands for one
            // value. The bus filter reaches devices through their systems in as_bus_system.
            return Load(En_Device.SelectOne + " WHERE d.visible = 1"
                + " AND (@p0 IS NULL OR d.id_device IN (SELECT ds.id_device FROM as_device_system ds JOIN as_bus_system bs ON bs.id_system = ds.id_system WHERE bs.id_bus = @p0))"
                + " AND (@p1 IS NULL OR d.id_device IN (SELECT id_device FROM as_device_system WHERE id_system = @p1))"
                + " AND (@p2 IS NULL OR d.id_family = @p2) AND (@p3 IS NULL OR d.id_brand = @p3) AND (@p4 IS NULL OR d.id_line = @p4)"
                + " AND (@p5 IS NULL OR d.id_item IN (SELECT id_item FROM as_item_config_mode WHERE config_mode = @p5)) ORDER BY d.id_device",
                idBus, idSystem, idFamily, idBrand, idLine, configMode);
        }
    }

    public class En_Brand : esEntity
    {
        public int? Id_Brand => GetInt("id_brand");
        public string Brand_Name => GetString("brand_name");
        public int? Brand_Modobj => GetInt("brand_modobj");
        /// <summary>
        /// The bool comes straight from Load, and UpToEn_BrandByIdBrand returns null when it is
        /// false.
        /// </summary>
        public bool LoadByPrimaryKey(int id) { return Load("SELECT * FROM en_brand WHERE id_brand = @p0", id); }
    }

    public class En_BrandCollection : esEntityCollection<En_Brand> { public En_BrandCollection() : base("en_brand") { } }

    public class En_Line : esEntity
    {
        public int? Id_Line => GetInt("id_line");
        public int? Id_Brand => GetInt("id_brand");
        public string Line_Name => GetString("line_name");
        public string Descr => GetString("descr");
        public int? Line_Modobj => GetInt("line_modobj");
        public bool LoadByPrimaryKey(int id) { return Load("SELECT * FROM en_line WHERE id_line = @p0", id); }
    }

    public class En_LineCollection : esEntityCollection<En_Line> { public En_LineCollection() : base("en_line") { } }

    /// <summary>An item; rows of LoadItemParameters also carry fw_version, fw_release, id_parameters, path and type.</summary>
    public class En_Item : esEntity
    {
        public int? Id_Item => GetInt("id_item");
        public string Descr => GetString("descr");
        public int? Slots => GetInt("slots");
        public int? Multi_Item => GetInt("multi_item");
        public string Brand_Name => GetString("brand_name");
        public string Line_Name => GetString("line_name");
        public int? Modobj => GetInt("modobj");
        public bool LoadByPrimaryKey(int id) { return Load("SELECT * FROM en_item WHERE id_item = @p0", id); }
    }

    public class En_ItemCollection : esEntityCollection<En_Item>
    {
        public En_ItemCollection() : base("en_item") { }

        /// <summary>One row for each parameter of the item, sorted by firmware version and release.</summary>
        public bool LoadItemParameters(int idItem)
        {
            // The inner JOIN means an item with no parameters loads no rows at all. The order is
            // fixed by version, then release, then parameter id, so version 2 release 1 comes
            // before version 2 release 3.
            return Load("SELECT i.*, p.fw_version, p.fw_release, p.id_parameters, p.path, p.type FROM en_item i"
                + " JOIN en_parameters p ON p.id_item = i.id_item WHERE i.id_item = @p0 ORDER BY p.fw_version, p.fw_release, p.id_parameters", idItem);
        }
    }

    public class En_Parameters : esEntity
    {
        public int? Id_Parameters => GetInt("id_parameters");
        public string Path => GetString("path");
        public int? Type => GetInt("type");
    }

    public class En_ParametersCollection : esEntityCollection<En_Parameters>
    {
        public En_ParametersCollection() : base("en_parameters") { }

        public bool LoadParametersByDevice(int idItem, int fwV, int fwR, int brand, int line)
        {
            // All five values must match exactly. There is no fallback to another firmware
            // release, brand or line.
            return Load("SELECT * FROM en_parameters WHERE id_item = @p0 AND fw_version = @p1 AND fw_release = @p2 AND id_brand = @p3 AND id_line = @p4"
                + " ORDER BY id_parameters", idItem, fwV, fwR, brand, line);
        }
    }

    public class En_System : esEntity
    {
        public int? Id_System => GetInt("id_system");
        public string Name => GetString("name");
        public string Descr => GetString("descr");
        public string Xml_Key_System => GetString("xml_key_system");
        public int? Sys_Modobj => GetInt("sys_modobj");
        public bool LoadByPrimaryKey(int id) { return Load("SELECT * FROM en_system WHERE id_system = @p0", id); }
    }

    public class En_SystemCollection : esEntityCollection<En_System>
    {
        public En_SystemCollection() : base("en_system") { }

        internal bool LoadByIdDevice(int idDevice)
        {
            // The systems are reached through as_device_system. UpToEn_SystemCollection passes -1
            // when the device id is null.
            return Load("SELECT s.* FROM en_system s JOIN as_device_system ds ON ds.id_system = s.id_system WHERE ds.id_device = @p0", idDevice);
        }
    }

    public class En_Object_Device_Family : esEntity
    {
        public int? Id_Family => GetInt("id_family");
        public string Family_Name => GetString("family_name");
        public string Descr => GetString("descr");
        public int? Progressive => GetInt("progressive");
        public bool LoadByPrimaryKey(int id) { return Load("SELECT * FROM en_object_device_family WHERE id_family = @p0", id); }
    }

    public class En_Object_Device_FamilyCollection : esEntityCollection<En_Object_Device_Family>
    {
        public En_Object_Device_FamilyCollection() : base("en_object_device_family") { }
    }

    public class En_Bus : esEntity
    {
        public int? Id_Bus => GetInt("id_bus");
        public int? Id_Bus_Type => GetInt("id_bus_type");
        public string Descr => GetString("descr");
        public int? Level => GetInt("level");
    }

    public class En_BusCollection : esEntityCollection<En_Bus> { public En_BusCollection() : base("en_bus") { } }

    public class En_Picture : esEntity
    {
        public int? Id_Picture => GetInt("id_picture");
        public string Picture_File => GetString("picture_file");
    }

    public class En_PictureCollection : esEntityCollection<En_Picture>
    {
        public En_PictureCollection() : base("en_picture") { }

        internal bool LoadByIdDevice(int idDevice)
        {
            // Only pictures linked to the device in as_device_picture are loaded, through a
            // subquery on the device id.
            return Load("SELECT * FROM en_picture WHERE id_picture IN (SELECT id_picture FROM as_device_picture WHERE id_device = @p0)", idDevice);
        }
    }
}
