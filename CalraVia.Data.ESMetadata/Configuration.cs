/*
 * Maps several catalogue tables to EntitySpaces types. For each table there can be an entity whose
 * read-only nullable properties each return one column, a collection bound to the table name, and
 * a query type exposing columns for building dynamic conditions. Every member names its column
 * with a lower-case string, so that string, not the property name, decides what is read. No
 * setters are declared, so these members only read data. Only En_Key_Object has its own load
 * method.
 */
using EntitySpaces.Core;
using EntitySpaces.DynamicQuery;

namespace CalraVia.Data.ESMetadata
{
    public class As_Item_Config_Mode : esEntity
    {
        /// <summary>
        /// The column is chosen by the string passed to GetInt. Renaming the property leaves the
        /// read unchanged, but a wrong string changes what is read.
        /// </summary>
        public int? Id_Item => GetInt("id_item");
        public int? Config_Mode => GetInt("config_mode");
    }

    /// <summary>
    /// The collection is bound to its table by the name passed to the base constructor, which must
    /// match the database table.
    /// </summary>
    public class As_Item_Config_ModeCollection : esEntityCollection<As_Item_Config_Mode> { public As_Item_Config_ModeCollection() : base("as_item_config_mode") { } }

    public class As_Item_Config_ModeQuery : esDynamicQuery
    {
        /// <summary>
        /// The optional alias lets the same table appear more than once in one query under
        /// different names.
        /// </summary>
        public As_Item_Config_ModeQuery(string alias = null) : base("as_item_config_mode", alias) { }
        /// <summary>
        /// Only the columns exposed here can be used to build conditions through this query type,
        /// so filtering on another column means adding a member like this one.
        /// </summary>
        public esQueryItem Id_Item => Column("id_item");
    }

    public class As_Device_System : esEntity
    {
        public int? Id_Device => GetInt("id_device");
        public int? Id_System => GetInt("id_system");
        public int? Device_Modobj => GetInt("device_modobj");
    }

    public class As_Device_SystemCollection : esEntityCollection<As_Device_System> { public As_Device_SystemCollection() : base("as_device_system") { } }

    public class As_Device_SystemQuery : esDynamicQuery
    {
        public As_Device_SystemQuery(string alias = null) : base("as_device_system", alias) { }
        public esQueryItem Id_Device => Column("id_device");
    }

    public class En_Key_Object : esEntity
    {
        public int? Key_Object => GetInt("key_object");
        public string Descr => GetString("descr");
        public int? Slots => GetInt("slots");
        public bool LoadByPrimaryKey(int id) { return Load("SELECT * FROM en_key_object WHERE key_object = @p0", id); }
    }

    public class As_Object_Item : esEntity
    {
        public int? Id_Item => GetInt("id_item");
        public int? Key_Object => GetInt("key_object");
        public int? First_Slot => GetInt("first_slot");
    }

    public class As_Object_ItemCollection : esEntityCollection<As_Object_Item> { public As_Object_ItemCollection() : base("as_object_item") { } }

    public class As_Object_ItemQuery : esDynamicQuery
    {
        public As_Object_ItemQuery(string alias = null) : base("as_object_item", alias) { }
        public esQueryItem Id_Item => Column("id_item");
        public esQueryItem Key_Object => Column("key_object");
        /// <summary>
        /// This query type exposes three columns, so conditions can be built on the object key and
        /// the first slot as well as on the item.
        /// </summary>
        public esQueryItem First_Slot => Column("first_slot");
    }

    public class As_Item_Conf : esEntity
    {
        public int? Id_Conf => GetInt("id_conf");
        public int? Id_Item => GetInt("id_item");
        public string Item_Conf => GetString("item_conf");
        public int? Conf_Type => GetInt("conf_type");
        public string Data_Type => GetString("data_type");
        /// <summary>
        /// The bounds are read as integers, while the default value and the data type are strings.
        /// </summary>
        public int? Min_Value => GetInt("min_value");
        public int? Max_Value => GetInt("max_value");
        public string Default_Value => GetString("default_value");
        public int? Padding => GetInt("padding");
        public int? Progressive => GetInt("progressive");
    }

    public class As_Item_ConfCollection : esEntityCollection<As_Item_Conf> { public As_Item_ConfCollection() : base("as_item_conf") { } }

    public class As_Item_ConfQuery : esDynamicQuery
    {
        public As_Item_ConfQuery(string alias = null) : base("as_item_conf", alias) { }
        public esQueryItem Id_Item => Column("id_item");
    }

    public class En_Conf_Range : esEntity
    {
        public int? Id_Conf => GetInt("id_conf");
        public string Value => GetString("value");
        public string Descr => GetString("descr");
        public int? Hidden_Link => GetInt("hidden_link");
    }

    public class En_Conf_RangeCollection : esEntityCollection<En_Conf_Range> { public En_Conf_RangeCollection() : base("en_conf_range") { } }

    public class En_Conf_RangeQuery : esDynamicQuery
    {
        public En_Conf_RangeQuery(string alias = null) : base("en_conf_range", alias) { }
        public esQueryItem Id_Conf => Column("id_conf");
    }

    public class As_Hidden_Kconf : esEntity
    {
        public int? Hidden_Link => GetInt("hidden_link");
        public int? Id_Conf => GetInt("id_conf");
    }

    public class As_Hidden_KconfCollection : esEntityCollection<As_Hidden_Kconf> { public As_Hidden_KconfCollection() : base("as_hidden_kconf") { } }

    public class As_Hidden_KconfQuery : esDynamicQuery
    {
        public As_Hidden_KconfQuery(string alias = null) : base("as_hidden_kconf", alias) { }
        public esQueryItem Hidden_Link => Column("hidden_link");
    }

    /// <summary>
    /// These query types have no entity or collection here. Device.cs reads the same two tables
    /// with plain SQL instead.
    /// </summary>
    public class As_Device_PictureQuery : esDynamicQuery
    {
        public As_Device_PictureQuery(string alias = null) : base("as_device_picture", alias) { }
        public esQueryItem Id_Device => Column("id_device");
        public esQueryItem Id_Picture => Column("id_picture");
    }

    public class En_PictureQuery : esDynamicQuery
    {
        public En_PictureQuery(string alias = null) : base("en_picture", alias) { }
        public esQueryItem Id_Picture => Column("id_picture");
    }
}
