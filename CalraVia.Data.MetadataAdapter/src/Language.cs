/*
 * Builds CatalogueBTLanguage objects from language package rows, selected either by item and
 * firmware pair or by package id, and from single language rows looked up by code. Both list
 * loaders send each package row through GetLanguageFromAsLanguagePackage. That helper copies the
 * package fields and then makes a separate En_Language lookup for the name and default packages,
 * so each row in a list costs one extra load. None of these methods catch exceptions.
 */
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.Data.DeviceIntManager;
using CyneVex;
using CalraVia.Data.ESMetadata;
using CalraVia.Data.ESMetadataHelpers;

namespace CalraVia.Data.MetadataAdapter
{
    public class Language
    {
        /// <summary>
        /// Returns an empty list, not null, when no package rows load for the item and firmware
        /// pair.
        /// </summary>
        public static List<CatalogueBTLanguage> LoadByIdItemAndFirmware(int itemId, int fwV, int fwR)
        {
            List<CatalogueBTLanguage> languages = new List<CatalogueBTLanguage>();

            As_Language_PackageCollection languagePackages = new As_Language_PackageCollection();
            if (languagePackages.LoadByIdItemAndFirmware(itemId, fwV, fwR))
            {
                foreach (As_Language_Package languagePackage in languagePackages)
                {
                    languages.Add(GetLanguageFromAsLanguagePackage(languagePackage));
                }
            }
            return languages;
        }

        public static List<CatalogueBTLanguage> LoadByIdPackage(int idPackage)
        {
            List<CatalogueBTLanguage> languages = new List<CatalogueBTLanguage>();

            As_Language_PackageCollection languagePackages = new As_Language_PackageCollection();
            if (languagePackages.LoadByIdPackage(idPackage))
            {
                foreach (As_Language_Package languagePackage in languagePackages)
                {
                    languages.Add(GetLanguageFromAsLanguagePackage(languagePackage));
                }
            }
            return languages;
        }

        /// <summary>
        /// Returns null when the code has no language row. The result carries only language-level
        /// fields; Order, Direction and IdPackage are left unset because no package row is
        /// involved.
        /// </summary>
        public static CatalogueBTLanguage LoadByCode(string langCode)
        {
            En_Language language = new En_Language();
            if (language.LoadByPrimaryKey(langCode))
            {
                CatalogueBTLanguage catLang = new CatalogueBTLanguage();
                catLang.Code = langCode;
                catLang.Name = language.Name;
                catLang.DefPackageL1 = language.DefPackageL1 ?? -1;
                catLang.DefPackageL2 = language.DefPackageL2 ?? -1;
                return catLang;
            }
            return null;
        }

        /// <summary>
        /// A null Order becomes 0, and a null Direction or Id_Package becomes -1. If no language
        /// row matches the code, Name and the default package fields stay unset.
        /// </summary>
        private static CatalogueBTLanguage GetLanguageFromAsLanguagePackage(As_Language_Package asLanguagePackage)
        {
            CatalogueBTLanguage catLang = new CatalogueBTLanguage();
            catLang.Code = asLanguagePackage.Code;
            catLang.Order = asLanguagePackage.Order.HasValue ? asLanguagePackage.Order.Value : 0; 
            catLang.Direction = asLanguagePackage.Direction.HasValue ? asLanguagePackage.Direction.Value : -1;
            catLang.IdPackage = asLanguagePackage.Id_Package.HasValue ? asLanguagePackage.Id_Package.Value : -1;

            En_Language language = new En_Language();
            if (language.LoadByPrimaryKey(catLang.Code))
            {
                catLang.Name = language.Name;
                // Null default packages become -1, the same as in LoadByCode.
                catLang.DefPackageL1 = language.DefPackageL1.HasValue ? language.DefPackageL1.Value : -1;
                catLang.DefPackageL2 = language.DefPackageL2.HasValue ? language.DefPackageL2.Value : -1;
            }
            return catLang;
        }
    }
}
