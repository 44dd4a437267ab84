/*
 * Exercises the shared GUI master library: application folders, the user INI file, the log files,
 * and component configuration parsed from XML and then loaded by reflection. The constructor
 * points the static folder manager at a per-process temporary base folder, so every path the tests
 * create or check lies under it. Because that manager is static, the tests rely on running one at
 * a time and on sharing that one base folder. The component tests parse an inline configuration
 * through a small manager subclass and load SamplePane from this assembly with constructor
 * arguments. The error tests check both error codes and message texts, some built from a resource
 * file written on the fly.
 */
using System;
using System.IO;
using System.Xml;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIMasterCommon.Reflection;
using Xunit;

namespace CalraVia.GUIMasterCommon.Tests
{
    /// <summary>A component that the tests load by reflection.</summary>
    public class SamplePane
    {
        /// <summary>
        /// The (string, int) signature is what reflection has to match: the test passes { "it", 3 }
        /// and gets an instance, but one argument finds no constructor.
        /// </summary>
        public SamplePane(string language, int size)
        {
            Language = language;
            Size = size;
        }

        public string Language { get; private set; }
        public int Size { get; private set; }
    }

    class SampleComponentManager : ComponentManager
    {
        /// <summary>
        /// The two XPaths point the base manager at the component and group nodes; the Config
        /// string below is laid out to match them.
        /// </summary>
        public SampleComponentManager(XmlDocument doc) : base(doc, "guiMaster/components/component", "guiMaster/groups/group") { }
        /// <summary>
        /// Dispose has nothing to release here, and the tests never call it.
        /// </summary>
        public override void Dispose() { }
    }

    // The folder manager is static: every test runs under one base folder, one at a time.
    public class GUIMasterCommonTests
    {
        /// <summary>
        /// The process id in the name keeps separate test processes from sharing or deleting each
        /// other's folders.
        /// </summary>
        static readonly string Base = Path.Combine(Path.GetTempPath(), "gmcommon-tests-" + System.Diagnostics.Process.GetCurrentProcess().Id);

        /// <summary>
        /// xUnit builds a new instance for each test, so this setup runs again before every test.
        /// </summary>
        public GUIMasterCommonTests()
        {
            // an absolute brand puts every application folder under Base
            AppFolderManager.Brand = Base;
            AppFolderManager.SwFriendlyNameWithVersion = "TestApp 1.0";
        }

        [Fact]
        public void InitAppFolders_CreatesFolders_ClearsTemporaryOnes_AndUninitRemovesSessionFolder()
        {
            // The default folder mask is applied here, which is why the help and corrupted-db
            // folders are expected to be absent.
            AppFolderManager.InitAppFolders();
            string log = AppFolderManager.GetFolder(FolderTypes.LogFolder);
            string temp = AppFolderManager.GetFolder(FolderTypes.TemporaryFolder);
            Assert.StartsWith(Base, log);
            Assert.True(Directory.Exists(log) && Directory.Exists(temp) && Directory.Exists(AppFolderManager.GetFolder(FolderTypes.DataFolder)));
            // the default mask leaves out the help and corrupted-db folders
            Assert.False(Directory.Exists(AppFolderManager.GetFolder(FolderTypes.HelpFolder)));
            Assert.False(Directory.Exists(AppFolderManager.GetFolder(FolderTypes.CorruptedDbFolder)));
            // A per-call temporary name must lie inside the temporary folder, so that clearing
            // that folder also clears these.
            Assert.StartsWith(temp, AppFolderManager.CreateMyTempFolderName());

            // One file goes in the temporary folder and one in the log folder; the second
            // InitAppFolders must delete only the first.
            File.WriteAllText(Path.Combine(temp, "t.txt"), "x");
            File.WriteAllText(Path.Combine(log, "keep.txt"), "x");
            // The copy runs before the re-init, so keep.txt must reach the skin content folder,
            // and the re-init must not remove it there either.
            AppFolderManager.CopyFolder(FolderTypes.LogFolder, FolderTypes.SkinContentFolder);
            AppFolderManager.InitAppFolders();
            Assert.False(File.Exists(Path.Combine(temp, "t.txt")));
            Assert.True(File.Exists(Path.Combine(log, "keep.txt")));
            Assert.True(File.Exists(Path.Combine(AppFolderManager.GetFolder(FolderTypes.SkinContentFolder), "keep.txt")));

            // Uninit must remove only the session's user temporary folder; the log folder stays.
            AppFolderManager.UninitAppFolders();
            Assert.False(Directory.Exists(AppFolderManager.UserTemporaryFolder));
            Assert.True(Directory.Exists(log));
        }

        [Fact]
        public void IniFileManager_WritesAndReadsBackTheUserIni()
        {
            Directory.CreateDirectory(Base);
            string path = Path.Combine(Base, "app.ini");
            // The file is deleted first, so CreateIni starts with nothing and no language can
            // exist yet.
            File.Delete(path);
            IniFileManager.CreateIni(path);
            Assert.False(IniFileManager.DoesLanguageExist());
            IniFileManager.SetLanguage("it");
            IniFileManager.SetLogLevel("2");
            IniFileManager.SetWorkingSessionMode("1");
            IniFileManager.SetValue("updateChecker", "showUpdatesOnStartupKey", false);
            // The language is set a second time, so the value read back must be the later one,
            // "en".
            IniFileManager.SetLanguage("en");

            // Calling CreateIni again reloads from disk, so every value checked below is one that
            // was actually written to the file.
            IniFileManager.CreateIni(path);
            Assert.True(IniFileManager.DoesLanguageExist() && IniFileManager.DoesLogLevelExist() && IniFileManager.DoesWorkingSessionModeExists());
            Assert.Equal("en", IniFileManager.GetLanguage());
            Assert.Equal("2", IniFileManager.GetLogLevel());
            Assert.Equal("1", IniFileManager.GetWorkingSessioneMode());
            // The stored false must win over the default true; for the missing key at the next
            // line, the default is what comes back.
            Assert.False(IniFileManager.GetValue("updateChecker", "showUpdatesOnStartupKey", true));
            Assert.True(IniFileManager.GetValue("updateChecker", "missing", true));
            // The file is compared line by line: sections appear in the order they were first
            // written, and the boolean is written as "False".
            Assert.Equal(new[] { "[Localization]", "Language=en", "[Log]", "level=2", "[Modbus]", "WorkingSessionMode=1", "[updateChecker]", "showUpdatesOnStartupKey=False" },
                File.ReadAllLines(path));
        }

        [Fact]
        public void LogManager_WritesToItsLogFiles_OnlyWhileLevelIsOn()
        {
            // Level 1 with the name TestLog means writing to TestLog.log in the log folder, which
            // the test expects to exist already.
            LogManager.CreateLogFile(1, "TestLog");
            // The value after "pwd=" is expected to be masked as "****" in this log.
            LogManager.Log("value {0} pwd={1}", 42, "secret");
            LogManager.LogException(new InvalidOperationException("boom"), "[Test][Log]");
            // At level 0 the next message must be dropped entirely.
            LogManager.SetLogLevel(0);
            LogManager.Log("hidden");
            // The timing log is separate and has its own level and folder, and the test expects
            // its "pwd=" text to be written unmasked.
            LogManager.CreateTimingLogFile();
            LogManager.SetTimingLogLevel(1);
            LogManager.SetTimingLogFileParams(AppFolderManager.GetFolder(FolderTypes.LogFolder));
            LogManager.LogTiming("timing pwd=open");

            string text = File.ReadAllText(Path.Combine(AppFolderManager.GetFolder(FolderTypes.LogFolder), "TestLog.log"));
            Assert.Contains("value 42 pwd=****", text);
            Assert.Contains("[Test][Log] System.InvalidOperationException: boom", text);
            Assert.DoesNotContain("hidden", text);
            Assert.Contains("timing pwd=open", File.ReadAllText(Path.Combine(AppFolderManager.GetFolder(FolderTypes.LogFolder), "TimingLog.log")));
        }

        /// <summary>
        /// Describes two components and one group. "pane" points at this test assembly and carries
        /// onlyLog, context and graphics settings. "gone" points at a dll that does not exist, and
        /// group "main" refers to pane by name.
        /// </summary>
        const string Config = @"<guiMaster><components>
  <component name='pane' onlyLog='1'><path>CalraVia.GUIMasterCommon.Tests.dll</path><namespace>CalraVia.GUIMasterCommon.Tests.SamplePane</namespace>
    <context>OnlineCLL</context><grafics><anchorage>left</anchorage><size>120</size><title>pane.title</title><canFloat>false</canFloat></grafics></component>
  <component name='gone'><path>gone.dll</path><namespace>Gone.Pane</namespace></component>
</components><groups><group name='main'><title>group.main</title><component>pane</component></group></groups></guiMaster>";

        /// <summary>
        /// Parsing happens in the manager's constructor, so an invalid configuration throws here.
        /// </summary>
        static SampleComponentManager Parse(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            return new SampleComponentManager(doc);
        }

        /// <summary>
        /// Writes a resource file with a ";" comment line and one format string, then loads it as
        /// the current language from Base/res.
        /// </summary>
        static TxtResourceManager Resources()
        {
            string dir = Path.Combine(Base, "res", "GUIMaster.Resources");
            Directory.CreateDirectory(dir);
            File.WriteAllLines(Path.Combine(dir, "GUIMaster.strings.en.resources"), new[] {
                "; GUIMaster texts", "err.ComponentNotDefined=Component {0} is not defined" });
            return LanguageManager.InitLanguage("GUIMaster.Resources", "GUIMaster.strings.en", "en", Path.Combine(Base, "res"));
        }

        [Fact]
        public void ComponentConfiguration_IsParsed_AndItsObjectIsCreatedByReflectionWithConstructorParameters()
        {
            SampleComponentManager manager = Parse(Config);
            Component pane;
            Assert.True(manager.GetComponentByName("pane", out pane));
            Assert.True(pane.IsOnlyLog);
            Assert.Equal(ApplicationContext.OnlineCLL, pane.Context);
            Assert.Equal(Anchorages.Left, pane.GraficsConfig.Anchorage);
            // The size text "120" is expected to come back as the double 120.
            Assert.Equal(120d, pane.GraficsConfig.Size);
            Assert.False(pane.GraficsConfig.CanFloat);
            Assert.Equal("pane.title", pane.GraficsConfig.Title);
            // The group must hold the same Component instance the name lookup returned, not a
            // copy.
            Assert.Same(pane, Assert.Single(manager.Groups).Components[0]);

            Assert.True(manager.LoadAssembly("pane", Resources()));
            object created;
            Exception error;
            // The arguments are matched to SamplePane's constructor in order: "it" becomes
            // Language and 3 becomes Size.
            Assert.True(GMReflectionHelper.LoadComponent("pane", pane.NameSpace, new object[] { "it", 3 }, out created, out error, pane.XmlIsolated));
            SamplePane sample = Assert.IsType<SamplePane>(created);
            Assert.Equal("it", sample.Language);
            Assert.Equal(3, sample.Size);

            // With one argument no constructor matches: LoadComponent is expected to return false
            // and hand back a MissingMethodException, not throw.
            Assert.False(GMReflectionHelper.LoadComponent("pane", pane.NameSpace, new object[] { "it" }, out created, out error, false));
            Assert.IsType<MissingMethodException>(error);
        }

        [Fact]
        public void LoadAssembly_ReportsMissingFilesAndUndefinedComponentsWithTheResourceTexts()
        {
            SampleComponentManager manager = Parse(Config);
            // The missing dll's path is resolved against the folder of the assembly that holds
            // Component.
            BTException missing = Assert.Throws<BTException>(() => manager.LoadAssembly("gone", Resources()));
            // the code carries no enum type, so the text is the code with its arguments
            Assert.Equal("Error " + (int)ErrorCodes.FileNotFound + ": gone, " + Path.Combine(Path.GetDirectoryName(typeof(Component).Assembly.Location), "gone.dll"), missing.Message);
            // The undefined-component message comes from the resource text, with the name filled
            // into {0}.
            Assert.Equal("Component other is not defined", Assert.Throws<BTException>(() => manager.LoadAssembly("other", Resources())).Message);

            // A group that names an unknown component must fail while parsing, with
            // GroupNodeNotValid.
            BTException badGroup = Assert.Throws<BTException>(() => Parse(Config.Replace("<component>pane</component>", "<component>nope</component>")));
            Assert.Equal((int)ErrorCodes.GroupNodeNotValid, badGroup.ErrorCode);
            // Removing gone's path element must make the components node invalid.
            Assert.Equal((int)ErrorCodes.ComponentsNodeNotValid, Assert.Throws<BTException>(() => Parse(Config.Replace("<path>gone.dll</path>", ""))).ErrorCode);
        }
    }
}
