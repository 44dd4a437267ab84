using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml.Linq;
using CalraVia.Data.Backoffice.Database;

namespace CalraVia.Data.Backoffice.LocLpz
{
    /// <summary>
    /// The LOC file of a language package: an XML file &lt;Loc&gt; that holds the package, its unicode set with
    /// its ranges, its languages, its files and the catalogue codes of the devices whose firmware has the
    /// package; one element a row, named for its table, one attribute a column. CreateLoc writes it from the
    /// database; Load reads one back (the LPZ file carries it), for importing it.
    /// </summary>
    public class Loc
    {
        private readonly MagratheaDBDataSet_noRel _db;
        private readonly int _packageId;
        private readonly string _fileName;

        public Loc(MagratheaDBDataSet_noRel db, int packageId, string fileName)
        {
            _db = db;
            _packageId = packageId;
            _fileName = fileName;
        }

        private Loc(XElement root)
        {
            Root = root;
        }

        /// <summary>The content read by Load.</summary>
        internal XElement Root { get; private set; }

        /// <summary>Set once the catalogue codes of the file are tied to the device in the database.</summary>
        public bool CatalogsInsertedToDb { get; set; }

        public static Loc Load(string fileName)
        {
            return new Loc(XDocument.Load(fileName).Root);
        }

        public List<string> GetCatalogCodes()
        {
            return Root.Elements("Catalog").Select(c => (string)c.Attribute("Code")).ToList();
        }

        public void CreateLoc()
        {
            CreateDocument().Save(_fileName);
        }

        internal XDocument CreateDocument()
        {
            MagratheaDBDataSet_noRel.PackageRow package = _db.GetPackageById(_packageId);
            XElement root = new XElement("Loc", Element(package, "Id", "UnicodeSetId"));

            MagratheaDBDataSet_noRel.UnicodeSetRow unicodeSet = _db.UnicodeSet.Current.FirstOrDefault(s => s.Id == package.UnicodeSetId);
            if (unicodeSet != null)
            {
                XElement set = Element(unicodeSet, "Id");
                set.Add(_db.GetUnicodeRangesTiedToUnicodeSet(unicodeSet.Id).Select(r => Element(r, "Id")));
                root.Add(set);
            }

            foreach (MagratheaDBDataSet_noRel.LanguagePackageRow association in _db.LanguagePackage.Current.Where(a => a.PackageId == _packageId))
                root.Add(Element(_db.Language.Current.First(l => l.Code == association.LanguageCode), "DefPackage1", "DefPackage2"));
            root.Add(_db.GetFilesTiedToPackage(_packageId).Select(f => Element(f, "Id", "PackageId")));

            HashSet<int> firmwareIds = new HashSet<int>(_db.FirmwarePackage.Current.Where(a => a.PackageId == _packageId).Select(a => a.FirmwareId));
            HashSet<int> deviceIds = new HashSet<int>(_db.DeviceFirmware.Current.Where(a => firmwareIds.Contains(a.FirmwareId)).Select(a => a.DeviceId));
            root.Add(_db.Catalog.Current.Where(c => deviceIds.Contains(c.DeviceId)).Select(c => Element(c, "Id", "DeviceId")));
            return new XDocument(root);
        }

        /// <summary>An element named for the row's table, with an attribute for each column but those left out.</summary>
        private static XElement Element(DataRow row, params string[] leftOut)
        {
            return new XElement(row.Table.TableName, row.Table.Columns.Cast<DataColumn>()
                .Where(c => !leftOut.Contains(c.ColumnName) && row[c] != System.DBNull.Value)
                .Select(c => new XAttribute(c.ColumnName, row[c])));
        }
    }
}
