using System;
using System.Linq;
using System.Xml.Linq;
using CalraVia.Data.Backoffice.LocLpz;

namespace CalraVia.Data.Backoffice.Database
{
    /// <summary>Importing the content of an LPZ file's LOC file into the tables, step by step of the import wizard.</summary>
    public partial class MagratheaDBDataSet_noRel
    {
        /// <summary>Ties the LOC's catalogue codes to the device, adding the codes that are missing (once).</summary>
        public void UpdateCatalogs(int deviceId, Loc oldLoc)
        {
            if (oldLoc.CatalogsInsertedToDb)
                return;
            foreach (XElement element in oldLoc.Root.Elements("Catalog"))
            {
                CatalogRow row = Catalog.Current.FirstOrDefault(c => c.Code == (string)element.Attribute("Code"));
                if (row == null)
                {
                    row = (CatalogRow)Catalog.NewRow();
                    row.Id = GetNextTableId(Catalog.TableName);
                    row.Code = (string)element.Attribute("Code");
                    row.Brand = (string)element.Attribute("Brand");
                    row.Name = (string)element.Attribute("Name");
                    Catalog.Rows.Add(row);
                }
                row.DeviceId = deviceId;
            }
            oldLoc.CatalogsInsertedToDb = true;
        }

        /// <summary>The id of the unicode set that has the LOC's ranges, added with its missing ranges if none has; -1 if the LOC has no set.</summary>
        public int UpdateUnicodeSets(int deviceId, Loc oldLoc)
        {
            XElement set = oldLoc.Root.Element("UnicodeSet");
            if (set == null)
                return -1;
            string[] ranges = set.Elements("UnicodeRange")
                .Select(r => RangeKey((string)r.Attribute("Min"), (string)r.Attribute("Max"))).OrderBy(k => k).ToArray();

            UnicodeSetRow existing = UnicodeSet.Current.FirstOrDefault(s => GetUnicodeRangesTiedToUnicodeSet(s.Id)
                .Select(r => RangeKey(r.Min, r.Max)).OrderBy(k => k).SequenceEqual(ranges));
            if (existing != null)
                return existing.Id;

            UnicodeSetRow row = (UnicodeSetRow)UnicodeSet.NewRow();
            row.Id = GetNextTableId(UnicodeSet.TableName);
            row.Notes = (string)set.Attribute("Notes");
            UnicodeSet.Rows.Add(row);
            foreach (XElement element in set.Elements("UnicodeRange"))
            {
                string key = RangeKey((string)element.Attribute("Min"), (string)element.Attribute("Max"));
                UnicodeRangeRow range = UnicodeRange.Current.FirstOrDefault(r => RangeKey(r.Min, r.Max) == key);
                if (range == null)
                {
                    range = (UnicodeRangeRow)UnicodeRange.NewRow();
                    range.Id = GetNextTableId(UnicodeRange.TableName);
                    range.Min = (string)element.Attribute("Min");
                    range.Max = (string)element.Attribute("Max");
                    UnicodeRange.Rows.Add(range);
                }
                AddUniSetUniRangeAssociation(row.Id, range.Id);
            }
            return row.Id;
        }

        private static string RangeKey(string min, string max)
        {
            return (min + "-" + max).ToUpperInvariant();
        }

        /// <summary>The id of the firmware's package of the LOC's GL and version, added and tied to the firmware if missing; its unicode set becomes uniSetId.</summary>
        public int UpdatePackage(int firmwareId, int uniSetId, Loc oldLoc)
        {
            XElement element = oldLoc.Root.Element("Package");
            string gl = (string)element.Attribute("GL");
            int version = (int)element.Attribute("Version"),
                release = (int)element.Attribute("Release"), build = (int)element.Attribute("Build");
            PackageRow row = GetPackagesTiedToFirmware(firmwareId)
                .FirstOrDefault(p => p.GL == gl && p.Version == version && p.Release == release && p.Build == build);
            if (row == null)
            {
                row = (PackageRow)Package.NewRow();
                row.Id = GetNextTableId(Package.TableName);
                row.Name = (string)element.Attribute("Name");
                row.GL = gl;
                row.Version = version;
                row.Release = release;
                row.Build = build;
                Package.Rows.Add(row);
                AddFirmPackAssociation(firmwareId, row.Id);
            }
            if (uniSetId > -1)
                row.UnicodeSetId = uniSetId;
            return row.Id;
        }

        /// <summary>Adds the LOC's languages that are missing and ties each to the package.</summary>
        public void UpdateLanguages(int packageId, Loc oldLoc)
        {
            foreach (XElement element in oldLoc.Root.Elements("Language"))
            {
                string code = (string)element.Attribute("Code");
                if (!Language.Current.Any(l => l.Code == code))
                    Language.Rows.Add(code, (string)element.Attribute("Name"));
                AddLangPackAssociation(code, packageId);
            }
        }

        /// <summary>Adds the LOC's files that the package lacks.</summary>
        public void UpdateFiles(int packageId, Loc oldLoc)
        {
            foreach (XElement element in oldLoc.Root.Elements("File"))
            {
                string fileName = (string)element.Attribute("Filename");
                if (!GetFilesTiedToPackage(packageId).Any(f => string.Equals(f.Filename, fileName, StringComparison.OrdinalIgnoreCase)))
                    File.Rows.Add(GetNextTableId(File.TableName), packageId, fileName);
            }
        }
    }
}
