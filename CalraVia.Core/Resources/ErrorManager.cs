using System;
using CalraVia.Core.Exceptions;

namespace CalraVia.Core.Resources
{
    /// <summary>
    /// Turns an exception into the text to show: for a BTException whose code an enum names,
    /// the resource "err.&lt;member name&gt;"; else the exception's message.
    /// </summary>
    public static partial class ErrorManager
    {
        public static string GetErrorMessage(Exception ex)
        {
            return GetErrorMessage(ex, null, null);
        }

        public static string GetErrorMessage(Exception ex, BTResourceManager rm)
        {
            return GetErrorMessage(ex, rm, null);
        }

        public static string GetErrorMessage(Exception ex, BTResourceManager rm, Type errorEnumType)
        {
            BTException bte = ex as BTException;
            if (bte != null && rm != null)
            {
                Type enumType = bte.ErrorEnumType ?? errorEnumType;
                string name = enumType != null && enumType.IsEnum ? Enum.GetName(enumType, bte.ErrorCode) : null;
                string text = name == null ? null : rm.GetString("err." + name);
                if (text != null)
                    return text;
            }
            return ex.Message;
        }
    }
}
