/*
 * Exports CSV data, given a default path.
 */
namespace CalraVia.SdcComponent.Interfaces
{
    public interface IExportCsv
    {
        void ExportCSV(string defaultPath);
    }
}
