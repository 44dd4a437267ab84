/*
 * Defines the key names used in JSON parameter dictionaries and exposes them as a list gathered by
 * reflection. ConstList builds the list on first access from the public static literal fields of
 * the class and caches it. Later reads return the same list instance. The nested Command enum is
 * not a field, so it never appears in the list.
 */
using System.Collections.Generic;
using System.Reflection; 
using System;
namespace CalraVia.VC3Util.JSon
{
    public static class JSonConstants
    {
        // operations
        public enum Command
        {
            Scan,
            SendConfig,
            Diagnosis,
            Connect,
            Disconnect,
            Abort
        }

        // JSon dictionary constants
        public const string Ip = "IP";
        public const string Port = "PORT";
        public const string Pwd = "PWD";
        // VC3 configuration constants
        public const string ID_RT_Device = "ID_RT_Device";
        public const string IdSystem = "ID_SYSTEM";
        public const string ScanType = "SCAN_TYPE";
        public const string From = "FROM";
        public const string To = "TO";        
        public const string Interface = "INTERFACE";
        public const string Address1 = "ADDRESS1";
        public const string Address2 = "ADDRESS2";
        public const string Address3 = "ADDRESS3";
        public const string DeviceType = "DEVICE_TYPE";        
        public const string ContextCode = "CONTEXT_CODE";
        public const string ContextValue = "CONTEXT_VALUE";
        public const string ZoneArea = "ZONE_AREA";
        public const string Aid = "AID";
        public const string PhaseMin = "PHASE_MIN";
        public const string PhaseMax = "PHASE_MAX";
        public const string Status = "STATUS";
        public const string Action = "ACTION";
        public const string Desc = "DESC";
        public const string Operation = "OPERATION";
        public const string Bitmask = "BITMASK";

        /// <summary>
        /// Stays null until the first ConstList read. It is private, so the public-only field
        /// search leaves it out.
        /// </summary>
        private static List<string> _constList;

        //contains all source constant fields of type  String.
        public static List<string> ConstList
        {
            get
            {
                return GetConstants();
            }
        }

        private static List<string> GetConstants()
        {
            if (_constList != null)
                return _constList;

            Type type = typeof(JSonConstants);
            _constList = new List<string>();

            FieldInfo[] fields = type.GetFields(BindingFlags.Static | BindingFlags.Public | BindingFlags.FlattenHierarchy);
            foreach (FieldInfo fi in fields)
            {
                //we are onlt interested in Const/Literal fields
                if (fi.IsLiteral && !fi.IsInitOnly)
                {
                    // GetValue(null) returns a const's compile-time value. The as cast keeps
                    // strings, and a const of another type would add null.
                    _constList.Add(fi.GetValue(null) as String);
                }
            }

            return _constList;
        }

    }
}
