/*
 * Groups the configuration key names into nested static classes by area, so callers pass, for
 * example, VC3PropKeys.Db.OpenPath to a property lookup. Each value already carries its area's
 * prefix joined by an underscore, so the constant is the whole key in the loaded file.
 */
using CalraVia.VC3Util.Configuration;

namespace CalraVia.VC3Util.Configuration
{
    
    public static class VC3PropKeys
    {
        public static class Db
        {
            public const string OpenPath = "db_OpenPath";
            public const string OpenName = "db_OpenName";
            public const string OpenQueryFile = "db_OpenQueryFile";            
            public const string DOMPath = "db_DOMPath";
            public const string DOMPrjName = "db_DOMPrjName";
            public const string DOMCatalogName = "db_DOMCatalogName";
        }

        public static class Dll
        {
            public const string HLCommands = "dll_HLCommands";
            public const string LLCommands = "dll_LLCommands";
        }

        public static class Filter
        {
            /// <summary>
            /// The hyphen and digits are part of the key text, so the file must spell the key
            /// exactly this way.
            /// </summary>
            public const string Addresses00_90 = "filter_Addresses00-90";
        }

        public static class Retry
        {
            public const string LastSequence = "retry_LastSequence";
            public const string LastScenario = "retry_LastScenario";
            public const string LastCommand = "retry_LastCommand";
        }

        public static class Test
        {
            public const string IsActive = "test_IsActive";
        }

        public static class Timeout
        {
            public const string InternalFlowTimeoutSmall = "timeout_InternalFlowTimeoutSmall";
            public const string InternalFlowTimeoutLarge = "timeout_InternalFlowTimeoutLarge";
            /// <summary>
            /// This constant sits under Timeout but uses the window_ prefix.
            /// </summary>
            public const string WindowThreshold = "window_Threshold";
        }
    }
}
