/*
 * Holds one connection string as shared static state; the class itself carries no instance data.
 */
#region using

using System.Windows;
using System.Windows.Threading;
using Telerik.Windows.Data;

using System.Data.SqlClient;
using Telerik.Windows.Controls;

#endregion using


namespace CalraVia.Data.Backoffice.Database
{
    public class DbSettings
    {
        public DbSettings() { }

        /// <summary>
        /// Starts empty until a caller assigns it, and readers see whatever value was last written.
        /// </summary>
        public static string MagratheaConnectionString = string.Empty;
    }
}
