using System;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Enumerate the types of folder represented.
    /// </summary>
    [Flags]
    public enum FolderTypes
    {
        TemporaryFolder = (1 << 0),
        ServicePackFolder = (1 << 1),
        LogFolder = (1 << 2),
        IniFolder = (1 << 3),
        LpzContent = (1 << 4),         //LpzUncompressFolder
        ProtocolTmp = (1 << 5),         //tempFolderProtocol
        CfgRestore = (1 << 7), //ArchivedConfigurations

        //Gui Template
        GuiTemplateWorkingFolder = (1 << 8),         //GuiTemplateWorkingFolder
        GuiTemplateWorkingFolderLocalizer = (1 << 9), //GuiTemplateWorkingFolder

        StaticResources = (1 << 10), //StaticResources
        SkinsRepository = (1 << 11), //SkinsRepository

        SkinContentFolder = (1 << 12), //SkinContentFolder
        ModbasXmlFilePath = (1 << 14), //ModbasXmlFilePath

        HelpFolder = (1 << 15), //HelpFolder
        PlantDataFolder = (1 << 16),   //PlantDataFolder

        Localization = (1 << 17),

        CorruptedDbFolder = (1 << 22),

        /// <summary>
        /// Rappresenta una cartella contenente le risorse di plugin.
        /// </summary>
        PluginsDataRepository = (1 << 23),

        AppDataFolder = (1 << 18),
        Commands = (1 << 19),
        Update = (1 << 20),

        // names used by callers for the folders above
        Temp = TemporaryFolder,
        TmpFolder = TemporaryFolder,
        Log = LogFolder,
        DataFolder = IniFolder,
        Resource = StaticResources,
        SkinRepoFolder = SkinsRepository
    }

    /// <summary>
    /// Enumerate the FolderAttributes
    /// </summary>
    public enum FolderAttributes
    {
        Temporary,  //temp folder is in C:\temp
        Permanent,  //service pack folder is in program data
        Session     //log folder is in temp session (the one where the apps starts)
    }

    /// <summary>
    /// Identifica lo stato di un progetto
    /// </summary>
    [Flags]
    public enum ProjectStatus
    {
        Undefined = 0,

        /// <summary>
        /// Non salvato: nessun backup effettuato
        /// </summary>
        NotSaved = 1,

        /// <summary>
        /// Salvato: ho una versione con backup
        /// </summary>
        Saved = 2,

        /// <summary>
        /// Modificato rispetto alla versione salvata (backuppata)
        /// </summary>
        Modified = 4,

        // names used by callers
        Unknown = Undefined,
        Dirty = Modified,
        NewPlant = NotSaved,
        SavedPlant = Saved,
        ModifiedPlant = Modified
    }

    /// <summary>
    /// Enumerate the main application modes visualizable
    /// </summary>
    public enum GuiMasterVisualMode
    {
        Undefined = -1,
        /// <summary>
        /// The nothing image to visualize
        /// </summary>
        Nothing = 0,

        /// <summary>
        /// Identifica la modalità SDTtool customizzata per produrre configurazioni utilizzabilo dallo SDC cioè quello tradizionale.
        /// </summary>
        Sdc,
        ProjectAndPlantManager,
        BackOffice,

        /// <summary>
        /// Identifica la modalità Gestione Impianto senza Gestione dei dispositivi
        /// </summary>
        ProjectAndPlantManagerNoDeviceDef,

        /// <summary>
        /// Identifica la modalità di sistema che attiva un applicazione CONFIGURATORE monoprogetto!!!!
        /// </summary>
        UniqueConfigurator,

        /// <summary>
        /// Identifica la modalità di sistema che attiva un applicazione modulo in una shell
        /// </summary>
        PmGui,

        Validator,

        // names used by callers
        UNDEFINED = Undefined,
        NOTHING = Nothing,
        NothingVisual = Nothing,
        NothingPanel = Nothing,
        SDC = Sdc,
        ConfigurationMode = Sdc,
        PP = ProjectAndPlantManager,
        PlantManagement = ProjectAndPlantManager,
        PPNDD = ProjectAndPlantManagerNoDeviceDef
    }

    public enum CheckModes
    {
        All,
        NoCheck,
        NoCheckPlus,
    }

    public delegate void ErrorCollectedEventHandler(object sender, Exception exception);

    public interface IGUIMasterModule
    {
        event ErrorCollectedEventHandler ErrorCollected;
        void ChangeLanguage(string languageCode, CalraVia.Core.Resources.TxtResourceManager newMasterRes);
    }

    public delegate void LanguageChangedOrInitedEventHandler(string code, bool isGUIDirectorCommonResourceManagerSet);

    public delegate void GMCDragGridEventHandler(object draggingObj);

    /// <summary>
    /// This enum is thought to be user to build GUIMasters with different kind
    /// of menu item. So develepor can use it to add or not a custom menu item.
    /// Enum is setted with flags atributes becouse it is thaught as a lsit of
    /// boolean
    /// </summary>
    [Flags]
    public enum MenuItems
    {
        ProjectOperations = (1 << 0),
        DeviceOperations = (1 << 1),
        PrintToFileOperation = (1 << 2),
        BabelFishImportOperation = (1 << 3),
        ModBusOperations = (1 << 4),
        Languages = (1 << 5),
        Info = (1 << 6),
        CsvExport = (1 << 7),
        MatricialDigitalOperations = (1 << 8),
        PlantManagerAndSearcher = (1 << 9),
        BackOffice = (1 << 10)
    }

    public enum DeviceSelectionModes
    {
        Unknown,
        NoDevicesInPlant,
        NoDeviceSelected,
        OneDeviceSelected,
        MoreThanOneDeviceSelected,
        Any,

        // names used by callers
        None = NoDevicesInPlant,
        FirstDevSel = NoDeviceSelected,
        NothingSelected = NoDeviceSelected,
        MonoDevSel = OneDeviceSelected,
        PartialDevSel = MoreThanOneDeviceSelected
    }
}
