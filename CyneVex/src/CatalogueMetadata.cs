/*
 * Holds catalogue records as plain serializable data: devices with their systems and icon paths,
 * items with parameter groups, brands, lines, firmware, languages, localisation packages, Unicode
 * sets and files. Only the collection holders and the package comparer contain logic.
 * CatalogueDeviceMC, ItemMC and Parameters keep their children in private lists; each Add method
 * appends to its list and each Get method returns that same list instance, so a caller that edits
 * the returned list edits the record. Items nest as ItemMC, then one Parameters per firmware
 * version and release, then its Parameter entries.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.Device;

namespace CyneVex
{
    /// <summary>A device of the catalogue as the catalogue lists show it: visibility, names, brand, line and systems.</summary>
    [Serializable]
    public class CatalogueDeviceMC
    {
        /// <summary>
        /// Readonly fixes the list instance for the object's life, while AddSystems appends without
        /// checking for duplicates, so adding one system twice lists it twice.
        /// </summary>
        private readonly List<SystemMC> _systems = new List<SystemMC>();
        private readonly List<string> _iconPaths = new List<string>();

        public string IDDevice { get; set; }
        public bool Visible { get; set; }
        public VisibilityTypeEnum VisibilityType { get; set; }
        public bool Dependent { get; set; }
        public int Order { get; set; }
        public string Code { get; set; }
        public string Name { get; set; }
        public string Desc { get; set; }
        public string Description { get; set; }
        public string Brand { get; set; }
        public string Line { get; set; }
        public string Function { get; set; }
        public string SubFunction { get; set; }
        public string Aesthetics { get; set; }
        public int IdLine { get; set; }
        public int IdBrand { get; set; }
        public int IdItem { get; set; }

        public void AddSystems(SystemMC system) { _systems.Add(system); }
        /// <summary>
        /// Returns the stored list itself, not a copy; before any AddSystems call it is empty,
        /// never null.
        /// </summary>
        public List<SystemMC> GetSystems() { return _systems; }
        public void AddIconPath(string path) { _iconPaths.Add(path); }
        public List<string> GetIconPaths() { return _iconPaths; }
    }

    /// <summary>An item of the catalogue with its parameters, one group for each firmware version and release.</summary>
    [Serializable]
    public class ItemMC
    {
        /// <summary>
        /// Empty until AddParameter runs; GetParameters hands back this list, so its order is the
        /// order of the AddParameter calls.
        /// </summary>
        private readonly List<Parameters> _parameters = new List<Parameters>();

        public int id_item { get; set; }
        public string desc { get; set; }
        public int slots { get; set; }
        public int multi_item { get; set; }
        public string brand_name { get; set; }
        public string line_name { get; set; }
        public int modobj { get; set; }

        public void AddParameter(Parameters parameters) { _parameters.Add(parameters); }
        public List<Parameters> GetParameters() { return _parameters; }
    }

    /// <summary>The parameters of an item at one firmware version and release.</summary>
    [Serializable]
    public class Parameters
    {
        private readonly List<Parameter> _parameters = new List<Parameter>();

        /// <summary>
        /// ItemCode, FwVersion and FwRelease identify the group; the Parameter entries in it belong
        /// to that firmware version and release.
        /// </summary>
        public int ItemCode { get; set; }
        public int FwVersion { get; set; }
        public int FwRelease { get; set; }

        public void AddParameter(Parameter parameter) { _parameters.Add(parameter); }
        public List<Parameter> GetParameters() { return _parameters; }
    }

    [Serializable]
    public class Parameter
    {
        public int IdParameter { get; set; }
        public string Path { get; set; }
        public int Type { get; set; }
    }

    [Serializable]
    public class CatalogueBTBrand
    {
        public int ID_Brand { get; set; }
        public string Name { get; set; }
        public int ModObj { get; set; }
    }

    [Serializable]
    public class CatalogueBTLine
    {
        public int ID_Line { get; set; }
        public int ID_Brand { get; set; }
        public string Name { get; set; }
        public string Descr { get; set; }
        public int Line_ModObj { get; set; }
    }

    /// <summary>A firmware of an item and the localisation level it supports.</summary>
    [Serializable]
    public class CatalogueBTFirmware
    {
        /// <summary>
        /// Sets every property once; they have only getters, so a firmware record cannot change
        /// after construction and another version needs a new object.
        /// </summary>
        public CatalogueBTFirmware(int idFirmware, int idItem, int version, int release, int build, int localizationLevel)
        {
            IdFirmware = idFirmware;
            IdItem = idItem;
            Version = version;
            Release = release;
            Build = build;
            LocalizationLevel = localizationLevel;
        }

        public int IdFirmware { get; }
        public int IdItem { get; }
        public int Version { get; }
        public int Release { get; }
        public int Build { get; }
        public int LocalizationLevel { get; }
    }

    [Serializable]
    public class CatalogueBTLanguage
    {
        public string Code { get; set; }
        public string Name { get; set; }
        public int DefPackageL1 { get; set; }
        public int DefPackageL2 { get; set; }
        public int Order { get; set; }
        public int Direction { get; set; }
        public int IdPackage { get; set; }
    }

    /// <summary>A localisation package.</summary>
    [Serializable]
    public class CatalogueBTPackage
    {
        public int IdPackage { get; set; }
        public string Name { get; set; }
        public int Version { get; set; }
        public int Release { get; set; }
        public int Build { get; set; }
        public int Gl { get; set; }
        public int IdUnicodeSet { get; set; }
    }

    /// <summary>Sorts packages from the latest version, release and build to the oldest.</summary>
    public class CatalogueBTPackageVersionComparer : IComparer<CatalogueBTPackage>
    {
        /// <summary>
        /// Compares y against x so larger numbers sort first: version decides, release breaks a
        /// version tie, build breaks a release tie. For 2.1.7 and 2.3.0 the versions tie, release 3
        /// beats 1, and 2.3.0 sorts first; equal triples return 0. A null package throws when its
        /// Version is read.
        /// </summary>
        public int Compare(CatalogueBTPackage x, CatalogueBTPackage y)
        {
            int result = y.Version.CompareTo(x.Version);
            if (result == 0)
                result = y.Release.CompareTo(x.Release);
            return result != 0 ? result : y.Build.CompareTo(x.Build);
        }
    }

    [Serializable]
    public class CatalogueBTUnicodeSet
    {
        public int IdUnicodeSet { get; set; }
        public string Notes { get; set; }
        /// <summary>
        /// Has no initializer, so it is null until assigned, unlike the lists in the classes above.
        /// </summary>
        public List<CatalogueBTUnicodeRange> UnicodeRanges { get; set; }
    }

    [Serializable]
    public class CatalogueBTUnicodeRange
    {
        public int IdUnicodeRange { get; set; }
        /// <summary>
        /// Bounds are kept as strings; nothing here parses them or checks that Min is below Max.
        /// </summary>
        public string Min { get; set; }
        public string Max { get; set; }
    }

    /// <summary>A localisation file of a package.</summary>
    [Serializable]
    public class CatalogueBTFile
    {
        public int IdPackage { get; set; }
        public string FileName { get; set; }
        public int Version { get; set; }
        public int Release { get; set; }
        public int Build { get; set; }
        /// <summary>
        /// Nullable, so a file can have no extra id; read HasValue before Value.
        /// </summary>
        public int? IdExtra { get; set; }
    }
}
