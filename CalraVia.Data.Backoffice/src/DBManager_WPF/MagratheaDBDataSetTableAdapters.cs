/*
 * Loads the tables of MagratheaDBDataSet. Each adapter runs one fixed SELECT through
 * TableAdapterManager.Fill, and the base class passes its ClearBeforeFill flag along. No adapter
 * takes a filter, so every method loads all rows of its table in the stated order.
 */
using System.Data;
using CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRelTableAdapters;

namespace CalraVia.Data.Backoffice.DBManager_WPF.MagratheaDBDataSetTableAdapters
{
    /// <summary>Fills a table of MagratheaDBDataSet from the localisation database.</summary>
    public abstract class TableAdapter
    {
        protected TableAdapter()
        {
            // The flag is handed to TableAdapterManager.Fill on every Run. It stays true unless a
            // caller changes it before filling.
            ClearBeforeFill = true;
        }

        public bool ClearBeforeFill { get; set; }

        protected void Run(DataTable table, string selectCommand)
        {
            TableAdapterManager.Fill(table, selectCommand, ClearBeforeFill);
        }
    }

    public class DeviceTableAdapter : TableAdapter
    {
        public void Fill(DataTable table) { Run(table, "SELECT * FROM Device ORDER BY Id"); }
    }

    public class CatalogTableAdapter : TableAdapter
    {
        public void Fill(DataTable table) { Run(table, "SELECT * FROM Catalog ORDER BY Id"); }
    }

    /// <summary>Each device's firmware, with the firmware's version and localisation level.</summary>
    public class DeviceFirmwareTableAdapter : TableAdapter
    {
        /// <summary>
        /// Loads association rows joined to their firmware, so each row carries the firmware's
        /// version, release, build and localisation level. The inner join leaves out any
        /// association whose firmware row is missing.
        /// </summary>
        public void FillByDevice(DataTable table)
        {
            Run(table, "SELECT df.DeviceId, df.FirmwareId, f.Version, f.Release, f.Build, f.LocalizationLevel "
                + "FROM DeviceFirmware df INNER JOIN Firmware f ON f.Id = df.FirmwareId ORDER BY df.DeviceId, df.FirmwareId");
        }
    }

    public class FirmwarePackageTableAdapter : TableAdapter
    {
        /// <summary>
        /// Loads every association, ordered by firmware and then by package, so the rows of one
        /// firmware come together.
        /// </summary>
        public void FillByFirmwareId(DataTable table) { Run(table, "SELECT * FROM FirmwarePackage ORDER BY FirmwareId, PackageId"); }
    }

    public class PackageTableAdapter : TableAdapter
    {
        public void Fill(DataTable table) { Run(table, "SELECT * FROM Package ORDER BY Id"); }
    }

    public class LanguagePackageTableAdapter : TableAdapter
    {
        public void FillByPackageId(DataTable table) { Run(table, "SELECT * FROM LanguagePackage ORDER BY PackageId, Id"); }
    }

    public class FileTableAdapter : TableAdapter
    {
        public void Fill(DataTable table) { Run(table, "SELECT * FROM File ORDER BY Id"); }
    }

    public class UnicodeSetTableAdapter : TableAdapter
    {
        public void FillByUnicodeSet(DataTable table) { Run(table, "SELECT * FROM UnicodeSet ORDER BY Id"); }
    }
}
