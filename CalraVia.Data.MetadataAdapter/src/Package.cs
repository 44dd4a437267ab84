/*
 * Loads localization packages as CatalogueBTPackage objects, either one by primary key or as lists
 * filtered by item, version and release, plus a language code or a Gl value in two of the loaders.
 * Every loader converts rows through GetCataloguePackage, so all results map null columns to -1 in
 * the same way. The single loader returns null when the key is missing, and the list loaders
 * return an empty list. No exceptions are caught.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.Data.DeviceIntManager;
using CyneVex;
using CalraVia.Data.ESMetadata;
using CalraVia.Data.ESMetadataHelpers;

namespace CalraVia.Data.MetadataAdapter
{
    public class Package
    {
        /// <summary>
        /// Returns null when no package has this id.
        /// </summary>
        public static CatalogueBTPackage LoadByIdPackage(int idPackage)
        {
            En_Package catPackage = new En_Package();
            if (catPackage.LoadByPrimaryKey(idPackage))
            {
                return GetCataloguePackage(catPackage); 
            }
            return null;
        }

        /// <summary>
        /// The three list loaders differ only in which collection query they call.
        /// </summary>
        public static List<CatalogueBTPackage> LoadByIdItemAndVersion(int idItem, int v, int r)
        {
            En_PackageCollection catPackageColl = new En_PackageCollection();
            List<CatalogueBTPackage> lCatPack = new List<CatalogueBTPackage>();
            if (catPackageColl.LoadByIdItemAndVersion(idItem, v, r))
            {
                foreach (En_Package catPackage in catPackageColl)
                {
                    lCatPack.Add(GetCataloguePackage(catPackage));
                }
            }
            return lCatPack;
        }

        public static List<CatalogueBTPackage> LoadByIdItemVersionAndLangCode(int idItem, int v, int r, string languageCode)
        {
            En_PackageCollection catPackageColl = new En_PackageCollection();
            List<CatalogueBTPackage> lCatPack = new List<CatalogueBTPackage>();
            if (catPackageColl.LoadByIdItemVersionAndLangCode(idItem, v, r, languageCode))
            {
                foreach (En_Package catPackage in catPackageColl)
                {
                    lCatPack.Add(GetCataloguePackage(catPackage));
                }
            }
            return lCatPack;
        }

        /// <summary>
        /// Each nullable numeric column becomes -1 when null, and Name is copied as read.
        /// </summary>
        private static CatalogueBTPackage GetCataloguePackage(En_Package package)
        {
            CatalogueBTPackage catPackage = new CatalogueBTPackage();
            catPackage.IdPackage = package.Id_Package ?? -1;
            catPackage.Name = package.Name;
            catPackage.Version = package.Version ?? -1;
            catPackage.Release = package.Release ?? -1;
            catPackage.Build = package.Build ?? -1;
            catPackage.Gl = package.Gl ?? -1;
            catPackage.IdUnicodeSet = package.Id_Unicode_Set ?? -1;

            return catPackage;
        }

        /// <summary>
        /// Follows the same pattern as LoadByIdItemAndVersion, with an extra Gl argument passed to
        /// the query.
        /// </summary>
        public static List<CatalogueBTPackage> LoadByIdItemVersionAndGl(int idItem, int v, int r, int gl)
        {
            En_PackageCollection catPackageColl = new En_PackageCollection();
            List<CatalogueBTPackage> lCatPack = new List<CatalogueBTPackage>();
            if (catPackageColl.LoadByIdItemVersionAndGl(idItem, v, r, gl))
            {
                foreach (En_Package catPackage in catPackageColl)
                {
                    lCatPack.Add(GetCataloguePackage(catPackage));
                }
            }
            return lCatPack;
        }
    }
}
