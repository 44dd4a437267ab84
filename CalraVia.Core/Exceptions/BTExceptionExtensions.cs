using System;
using CalraVia.Core.Resources;

namespace CalraVia.Core.Exceptions
{
    public static partial class BTExceptionExtensions
    {
        /// <summary>
        /// For a BTException whose code an enum names, the resource key "err.&lt;member name&gt;"
        /// when the resources hold it; else the exception's message.
        /// </summary>
        public static string GetErrorMessage(this Exception ex, BTResourceManager rm)
        {
            BTException bte = ex as BTException;
            string name = bte != null ? bte.ErrorName : null;
            if (name != null && (rm == null || rm.GetString("err." + name) != null))
                return "err." + name;
            return ex.Message;
        }
    }
}
