/*
 * Converts raw column values to int or string, mapping null and DBNull to -1 and to the empty
 * string.
 */
using System;

namespace CalraVia.Data.MetadataAdapter
{
    internal class MDUtils
    {
        public static int GetIntValue(object valore)
        {
            if (valore == null || valore == System.DBNull.Value)
                return -1;
            // Convert.ToInt32 throws on a value that is not numeric or does not fit in an int.
            return Convert.ToInt32(valore);
        }

        public static string GetStringValue(object valore)
        {
            if (valore == null || valore == System.DBNull.Value)
                return string.Empty;
            return Convert.ToString(valore);
        }    
    }
}
