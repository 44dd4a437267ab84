using System.Collections.Generic;
using System.Linq;
using CalraVia.Core.Logging;
using CalraVia.Data.DMController;
using CalraVia.Data.MetadataAdapter;
using CyneVex;

namespace CalraVia.Localizer.Manager
{
    /// <summary>The devices' language packs: languages, packages, firmwares, unicode sets and files of the localisation data.</summary>
    public partial class LocalizerManager
    {
        /// <summary>The language packs are read on the catalogue database that the data manager has connected.</summary>
        public LocalizerManager(Logger logger, string packagesFolder, string appDataFolder)
        {
        }

        public List<LocalizerDatabaseManager.LanguageProperties> GetLanguages(int idItem, int fwV, int fwR)
        {
            return ToProperties(DataMangerCtrl.LoadLanguagePropertiesByIdItemAndFirmware(idItem, fwV, fwR));
        }

        public List<LocalizerDatabaseManager.LanguageProperties> GetLanguages(int idPackage)
        {
            return ToProperties(DataMangerCtrl.LoadLanguageByIdPackage(idPackage));
        }

        public CatalogueBTPackage LoadPackage(int idPackage)
        {
            return DataMangerCtrl.LoadPackage(idPackage);
        }

        public List<CatalogueBTPackage> LoadPackage(int idItem, int fwV, int fwR)
        {
            return DataMangerCtrl.LoadPackage(idItem, fwV, fwR);
        }

        public List<CatalogueBTPackage> GetPackagesByLanguage(int idItem, int fwV, int fwR, string languageCode)
        {
            return DataMangerCtrl.GetPackagesByLanguage(idItem, fwV, fwR, languageCode);
        }

        /// <summary>The default package of the language for a device that shows one language at a time.</summary>
        public CatalogueBTPackage GetMonoLanguageDefaultPackage(string languageCode, int idItem, int fwV, int fwR)
        {
            CatalogueBTLanguage language = DataMangerCtrl.LoadLanguagePropertiesByIdItemAndFirmware(idItem, fwV, fwR)
                .FirstOrDefault(l => l.Code == languageCode);
            return language == null ? null : DataMangerCtrl.LoadPackage(language.DefPackageL1);
        }

        /// <summary>The firmware of the device's item at its version and release with the latest build.</summary>
        public CatalogueBTFirmware GetLatestFirmware(int idItem, int fwV, int fwR)
        {
            return Firmware.GetFirmwareByIdItem(idItem).Where(f => f.Version == fwV && f.Release == fwR)
                .OrderByDescending(f => f.Build).FirstOrDefault();
        }

        /// <summary>A firmware of localisation level 1 or less holds one language at a time.</summary>
        public bool IsMonoLanguage(int idItem, int fwV, int fwR)
        {
            CatalogueBTFirmware firmware = GetLatestFirmware(idItem, fwV, fwR);
            return firmware == null || firmware.LocalizationLevel <= 1;
        }

        public CatalogueBTUnicodeSet GetUnicodeSetByPackageId(int idPackage)
        {
            return DataMangerCtrl.GetUnicodeSetByPackageId(idPackage);
        }

        public List<CatalogueBTFile> GetFilesByIdPackage(int idPackage)
        {
            return DataMangerCtrl.GetFilesByIdPackage(idPackage);
        }

        private static List<LocalizerDatabaseManager.LanguageProperties> ToProperties(List<CatalogueBTLanguage> languages)
        {
            return languages.Select(l => new LocalizerDatabaseManager.LanguageProperties { Code = l.Code }).ToList();
        }
    }
}
