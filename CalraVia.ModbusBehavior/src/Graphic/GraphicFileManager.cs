/*
 * Reads one XML file into tab ids and per-level visibility settings, held by a single cached
 * instance. The constructor reads the tab ids from the tabs element for every level. Only if an
 * element for the login level exists does it fill InitLibrary and the flags through Flag.
 * GetInstance builds the instance once, and ReleaseInstance drops it so that the next call rereads
 * the file.
 */
using System.Xml;

namespace CalraVia.ModbusBehavior.Graphic
{
    /// <summary>
    /// What the logged-in level sees of the Modbus screen, read from the graphic configuration file
    /// (&lt;graphic&gt;&lt;tabs …/&gt;&lt;login level="…" …/&gt;&lt;/graphic&gt;). A value that the file leaves out is null.
    /// </summary>
    public class GraphicFileManager
    {
        /// <summary>
        /// Null until the first GetInstance, and null again after ReleaseInstance.
        /// </summary>
        private static GraphicFileManager _instance;

        private GraphicFileManager(int login, string path)
        {
            XmlDocument document = new XmlDocument();
            document.Load(path);
            XmlElement tabs = (XmlElement)document.SelectSingleNode("/graphic/tabs");
            // The level is matched by the text of its level attribute, so login 2 selects <login
            // level="2" …/>; with no such element the result is null.
            XmlElement level = (XmlElement)document.SelectSingleNode("/graphic/login[@level='" + login + "']");
            // The tab ids are required: a missing tabs element or attribute, or a value that is
            // not an integer, makes the constructor throw.
            FirstPageTabId = int.Parse(tabs.GetAttribute("firstPage"));
            MainTabID = int.Parse(tabs.GetAttribute("main"));
            ConfigTabID = int.Parse(tabs.GetAttribute("config"));
            CurveITTabID = int.Parse(tabs.GetAttribute("curveIT"));
            CurveIGTabID = int.Parse(tabs.GetAttribute("curveIG"));
            CurveIDNTabID = int.Parse(tabs.GetAttribute("curveIDN"));
            FilterTabID = int.Parse(tabs.GetAttribute("filter"));
            // With no element for the level, the tab ids stay set while InitLibrary and every flag
            // keep null.
            if (level == null)
                return;
            if (level.HasAttribute("initLibrary"))
                InitLibrary = int.Parse(level.GetAttribute("initLibrary"));
            IsUpgradeFirmwareVisible = Flag(level, "upgradeFirmware");
            IsPrintToFileVisible = Flag(level, "printToFile");
            IsTestVisible = Flag(level, "test");
            IsLogVisible = Flag(level, "log");
            IsFilterVisible = Flag(level, "filter");
            IsFirstPageVisible = Flag(level, "firstPage");
            IsMainVisible = Flag(level, "main");
            IsConfigVisible = Flag(level, "config");
            IsCurveITVisible = Flag(level, "curveIT");
            IsCurveIGVisible = Flag(level, "curveIG");
            IsCurveIDNVisible = Flag(level, "curveIDN");
        }

        /// <summary>
        /// An absent attribute gives null, and a present one must read true or false in any letter
        /// case or bool.Parse throws; for example &lt;login level="2" test="false"/&gt; gives
        /// IsTestVisible false and IsLogVisible null.
        /// </summary>
        private static bool? Flag(XmlElement element, string name)
        {
            return element.HasAttribute(name) ? bool.Parse(element.GetAttribute(name)) : (bool?)null;
        }

        /// <summary>The configuration of the level; the one already read until it is released.</summary>
        public static GraphicFileManager GetInstance(int login, string path)
        {
            // The login and path arguments count only on the first call; later calls return the
            // cached instance even for another level or file.
            return _instance ?? (_instance = new GraphicFileManager(login, path));
        }

        public static void ReleaseInstance()
        {
            // The next GetInstance reads the file again with its own arguments.
            _instance = null;
        }

        /// <summary>The working-session type that the level opens on the device.</summary>
        public int? InitLibrary { get; private set; }
        public bool? IsUpgradeFirmwareVisible { get; private set; }
        public bool? IsPrintToFileVisible { get; private set; }
        public bool? IsTestVisible { get; private set; }
        public bool? IsLogVisible { get; private set; }
        public bool? IsFilterVisible { get; private set; }
        public bool? IsFirstPageVisible { get; private set; }
        public bool? IsMainVisible { get; private set; }
        public bool? IsConfigVisible { get; private set; }
        public bool? IsCurveITVisible { get; private set; }
        public bool? IsCurveIGVisible { get; private set; }
        public bool? IsCurveIDNVisible { get; private set; }
        public int FirstPageTabId { get; private set; }
        public int MainTabID { get; private set; }
        public int ConfigTabID { get; private set; }
        public int CurveITTabID { get; private set; }
        public int CurveIGTabID { get; private set; }
        public int CurveIDNTabID { get; private set; }
        public int FilterTabID { get; private set; }
    }
}
