/*
 * Loads a Unicode set by id together with its ranges, using one load for the set row and a second
 * for its range rows. LoadById returns null when the set row is missing. A set that is found but
 * has no range rows gets an empty range list.
 */
using System.Collections.Generic;
using System.Linq;
using CalraVia.Core.Exceptions;
using CalraVia.Data.DeviceIntManager;
using CyneVex;
using CalraVia.Data.ESMetadata;
using CalraVia.Data.ESMetadataHelpers;

namespace CalraVia.Data.MetadataAdapter
{
    public class UnicodeSet
    {
        public static CatalogueBTUnicodeSet LoadById(int idUnicodeSet)
        {
            En_Unicode_Set unicodeSet = new En_Unicode_Set();
            if (unicodeSet.LoadByPrimaryKey(idUnicodeSet))
            {
                CatalogueBTUnicodeSet catUnicodeSet = new CatalogueBTUnicodeSet();
                catUnicodeSet.Notes = unicodeSet.Notes;
                // The id comes from the argument rather than the loaded row.
                catUnicodeSet.IdUnicodeSet = idUnicodeSet;
                catUnicodeSet.UnicodeRanges = LoadUnicodeRangesByUnicodeSet(idUnicodeSet);
                return catUnicodeSet; 
            }
            return null;
        }

        private static List<CatalogueBTUnicodeRange> LoadUnicodeRangesByUnicodeSet(int idUnicodeSet)
        {
            En_Unicode_RangeCollection unicodeRangeCollection = new En_Unicode_RangeCollection();
            List<CatalogueBTUnicodeRange> catUnicodeRanges = new List<CatalogueBTUnicodeRange>();
            if (unicodeRangeCollection.LoadByIdUnicodeSet(idUnicodeSet))
            {
                foreach (En_Unicode_Range unicodeRange in unicodeRangeCollection)
                {
                    // A null range id becomes -1, and Min and Max are copied as read.
                    catUnicodeRanges.Add(new CatalogueBTUnicodeRange()
                    { IdUnicodeRange = unicodeRange.Id_Unicode_Range ?? -1, Max = unicodeRange.Max, Min = unicodeRange.Min });
                }
            }
            return catUnicodeRanges;
        }
    }
}
