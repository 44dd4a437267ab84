#region "Using Directives"
using System;
using System.IO;
using System.Collections.Generic;
using System.Windows;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Utils;
using System.Security;
using System.Security.Principal;
#endregion

namespace CalraVia.GUIMasterCommon
{
    #region Public Enumerators ...

#if false // repeat of FolderTypes and FolderAttributes of BasicTypes.cs, which the build takes
    #region FolderTypes Enumerator ...

    /// <summary>
    /// Costanti con diversi percorsi di cartelle utilizzate in applicazione (Mydocument, Temporaneo, log, settings)
    /// </summary>
    public enum FolderTypes
    {
        //Temp folder
        TemporaryFolder = 1,
        GuiTemplateWorkingFolder = 2,
        ProtocolTmp = 4,

        //Log folder
        LogFolder = 256,

        //Ini folder
        IniFolder = 512,

        //Skin folders
        SkinContentFolder = 1024,
        SkinsRepository = 2048,
        
        //Corrupted Db folder
		CorruptedDbFolder = 4096,

        //Help folder
        HelpFolder = 16384
    };

    #endregion

    #region FolderAttributes Enumerator ...

    /// <summary>
    /// Indica se la cartella è temporanea (viene cancellata ad ogni start) permanente 
    /// (resta da una sessione all'altra)
    /// </summary>
    public enum FolderAttributes
    {
        Temporary = 0,
        Permanent
    }

    #endregion
#endif

    #endregion

    public class AppFolderManager
    {
        public const string HelpGenericFolderName = @"Help for UCS";
        public const string HelpDevicesFolderName = "Help";
        #region Constructor ...

        #endregion
        #region Public Member Variables ...

        public static string MyDocumentsFolder = string.Empty;
        public static string AppDataFolder = string.Empty;
        public static string AppDataFolderTemporary = string.Empty;
        public static string UserTemporaryFolder = string.Empty;
        public static string LocalizationFolder = string.Empty;
        public static string LocalizationDbFolder = string.Empty;
        public static string LocalizationRestoreDbFolder = string.Empty;
        public static string LocalizationPackagesFolder = string.Empty;

        #endregion
        #region Private Member Variables ...

        private static readonly Dictionary<FolderTypes, Folder> _foldersDB = new Dictionary<FolderTypes, Folder>();
        private static readonly Object _plock = new Object();
        private static string _brand = "CalberixGroup";
        private static bool _inited = false;
        private static string _swFriendlyNameWithVersion = string.Empty;

        #endregion
        #region Public Static Properties ...


        public static string CalberixGroupFolder
        {
            get
            {
                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CalberixGroup");
            }
        }

        public static string CalberixGroupSharedFolder
        {
            get
            {
                return Path.Combine(CalberixGroupFolder, "Shared");
            }
        }

        public static string CalberixGroupFolderTemporary
        {
            get
            {
                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CalberixGroup_temp");
            }
        }

        public static string CalberixGroupSharedFolderTemporary
        {
            get
            {
                return Path.Combine(CalberixGroupFolderTemporary, "Shared");
            }
        }

        public static string SharedDevicesResourcesFolder
        {
            get
            {
                return Path.Combine(CalberixGroupSharedFolder, "devices");
            }
        }

		public static string HelpFolderName
		{
			get
			{
				return Path.Combine("help", "html");
			}
		}

		public static string SwFriendlyNameWithVersion
		{
			get { return _swFriendlyNameWithVersion; }
			set { _swFriendlyNameWithVersion = value; }
		}

        public static string Brand
        {
            get { return _brand; }
            set { _brand = value; }
        } 

        #endregion
        #region Public Static Functions ...
        #region Helper Functions ...
        
        /// <summary>
        /// Inizializza le cartelle di lavoro
        /// </summary>
        static void Init()
        {
            lock (_plock)
            {
                if (_inited)
                {
                    return;
                }

                MyDocumentsFolder = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), _brand), SwFriendlyNameWithVersion);
                AppDataFolder = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _brand), SwFriendlyNameWithVersion);
                AppDataFolderTemporary = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _brand), SwFriendlyNameWithVersion + "_temp");
                UserTemporaryFolder = Path.Combine(Path.Combine(Path.Combine(Path.GetTempPath(), _brand), SwFriendlyNameWithVersion), Guid.NewGuid().ToString());
                LocalizationFolder = Path.Combine(AppDataFolder, "Localization");
                LocalizationDbFolder = Path.Combine(LocalizationFolder, "Db");
                LocalizationRestoreDbFolder = Path.Combine(LocalizationFolder, "RestoreDb");
                LocalizationPackagesFolder = Path.Combine(LocalizationFolder, "Packages");

                Folder folder;

                folder = new Folder(FolderTypes.IniFolder, Path.Combine(AppDataFolder, "ini"), FolderAttributes.Permanent);
                _foldersDB.Add(folder.FolderType, folder);

                folder = new Folder(FolderTypes.SkinContentFolder, Path.Combine(AppDataFolder, "skincontent"), FolderAttributes.Permanent);
                _foldersDB.Add(folder.FolderType, folder);

                folder = new Folder(FolderTypes.SkinsRepository, Path.Combine(AppDataFolder, "skinrepo"), FolderAttributes.Permanent);
                _foldersDB.Add(folder.FolderType, folder);

                folder = new Folder(FolderTypes.TemporaryFolder, Path.Combine(UserTemporaryFolder, "Temp"), FolderAttributes.Temporary);
                _foldersDB.Add(folder.FolderType, folder);

                folder = new Folder(FolderTypes.GuiTemplateWorkingFolder, Path.Combine(UserTemporaryFolder, "GuiTemplate"), FolderAttributes.Temporary);
                _foldersDB.Add(folder.FolderType, folder);

                folder = new Folder(FolderTypes.ProtocolTmp, Path.Combine(UserTemporaryFolder, "ProtocolTmp"), FolderAttributes.Temporary);
                _foldersDB.Add(folder.FolderType, folder);

                folder = new Folder(FolderTypes.LogFolder, Path.Combine(MyDocumentsFolder, "log"), FolderAttributes.Permanent);
                _foldersDB.Add(folder.FolderType, folder);

				folder = new Folder(FolderTypes.CorruptedDbFolder, Path.Combine(MyDocumentsFolder, "db_corrupted"), FolderAttributes.Permanent);
				_foldersDB.Add(folder.FolderType, folder);

                folder = new Folder(FolderTypes.HelpFolder, Path.Combine(MyDocumentsFolder, HelpFolderName), FolderAttributes.Permanent);
                _foldersDB.Add(folder.FolderType, folder);

                foreach (Folder appDataFolder in new[] {
                    new Folder(FolderTypes.AppDataFolder, AppDataFolder, FolderAttributes.Permanent),
                    new Folder(FolderTypes.StaticResources, Path.Combine(AppDataFolder, "resources"), FolderAttributes.Permanent),
                    new Folder(FolderTypes.Commands, Path.Combine(AppDataFolder, "commands"), FolderAttributes.Permanent),
                    new Folder(FolderTypes.Update, Path.Combine(UserTemporaryFolder, "Update"), FolderAttributes.Temporary) })
                    _foldersDB.Add(appDataFolder.FolderType, appDataFolder);

                _inited = true;
            }
        }
        
        /// <summary>
        /// Restituisce il path relativo alla cartella richiesta
        /// </summary>
        /// <param name="folderType">tipo folder richiesta</param>
        /// <returns>stringa path</returns>
        public static string GetFolder(FolderTypes folderType)
        {
            if (!_inited)
            {
                Init();
            }

            return _foldersDB[folderType].Path;
        }

        /// <summary>
        /// Crea una nuova cartella bloccando eventuali folder in lettura
        /// </summary>
        public static void CreateFolder(FolderTypes folder)
        {
            //Pulisce la cartella
            ClearFolder(folder, BTUtil.DeleteOptions.DeleteReadActiveFiles);

            BTUtil.CreateFolder(_foldersDB[folder].Path);
        }

        /// <summary>
        /// Restituisce una nuova instanza di un nuovo MyTempFolder
        /// </summary>
        /// <returns>Stringa path MyTempFolder</returns>
        public static string CreateMyTempFolderName()
        {
            lock (_padLock)
            {
                string destinationPath = Path.Combine(GetFolder(FolderTypes.TemporaryFolder), _randomNumberGenerator.Next().ToString());

                return destinationPath;
            }
        }

        /// <summary>
        /// Pulisce la folder selezionata
        /// </summary>
        /// <param name="folder">tipo di folder</param>
        /// <param name="options">opzioni di cancellazione dei file</param>
        public static void ClearFolder(FolderTypes folder, BTUtil.DeleteOptions options)
        {
            try
            {
                BTUtil.ClearFolder(_foldersDB[folder].Path, options);
            }
            catch (ArgumentException argex)
            {
                LogManager.LogException(argex, "[AppFolderManager][ClearFolder]");
                throw new BTException(BTExceptionCodes.FileOpeningFailed);
            }
            catch (PathTooLongException pathex)
            {
                LogManager.LogException(pathex, "[AppFolderManager][ClearFolder]");
                throw new BTException(BTExceptionCodes.FileOpeningFailed);
            }
            catch (Exception ex)
            {
                LogManager.LogException(ex, "[AppFolderManager][ClearFolder]");
                throw new BTException(BTExceptionCodes.FileOpeningFailed);
            }
        }

        /// <summary>
        /// Inizializza le cartelle di lavoro
        /// </summary>
        public static void InitAppFolders()
        {
            InitAppFolders(4227072);
        }

        /// <summary>
        /// Inizializza le cartelle di lavoro
        /// </summary>
		public static void InitAppFolders(int foldersToExclude)
		{
			if (!_inited)
			{
				Init();
			}

            foreach (Folder folder in _foldersDB.Values)
			{
				if ((foldersToExclude & (int)folder.FolderType) != (int)folder.FolderType)
				{
					if (folder.FolderAttribute == FolderAttributes.Temporary)
					{
						//Pulisce la cartella
						BTUtil.ClearFolder(folder.Path, BTUtil.DeleteOptions.DeleteReadActiveFiles);
					}

					BTUtil.CreateFolder(folder.Path);
				}
			}
		}

        /// <summary>
        /// DeInizializza le cartelle di lavoro
        /// </summary>
        public static void UninitAppFolders()
        {
            BTUtil.ClearFolder(UserTemporaryFolder, BTUtil.DeleteOptions.DeleteReadActiveFiles);
        }

        /// <summary>
        /// Copia il contenuto di una folder sulla folder di destinazione
        /// </summary>
        /// <param name="sourceFolder">id folder sorgente</param>
        /// <param name="destFolder">id folder di destinazione</param>
        public static void CopyFolder(FolderTypes sourceFolder, FolderTypes destFolder)
        {
            try
            {
                BTUtil.CopyFolder(GetFolder(sourceFolder), GetFolder(destFolder));
            }
            catch (Exception)
            {
                //Genera un eccezione di tipo BTExceptionCodes.CopyFolder se non riesce a copiare una folder
                throw new BTException(BTExceptionCodes.CopyFolderFailed);
            }
        }
        
        #endregion
        #region Default Folders' Paths ...

        #endregion
        #region Access Inilialized Folders ...

        #endregion
        #region BootFile Stuff ...
        
        #endregion


        #endregion
        #region Private Member Variables ...

        private static object _padLock = new object();
        private static readonly Random _randomNumberGenerator = new Random();

        #endregion
    }

    /// <summary>
    /// Classe che modella una cartella di lavoro
    /// </summary>
    public class Folder
    {
        #region Public Properties ...

        public string Path
        {
            get { return _path; }
            set { _path = value; }
        }

        public FolderAttributes FolderAttribute { get; set; }

        public FolderTypes FolderType { get; set; }

        #endregion
        #region Private Member Variables...
        private string _path;
        #endregion
        #region Constructor ...

        /// <summary>
        /// Costruttore della classe
        /// </summary>
        /// <param name="folderType">Tipologia della cartella</param>
        /// <param name="path">Path della cartella</param>
        /// <param name="folderAttribute">Tipo di attributo</param>
        public Folder(FolderTypes folderType, string path, FolderAttributes folderAttribute)
        {
            _path = path;
            FolderAttribute = folderAttribute;
            FolderType = folderType;
        }

        #endregion

        /// <summary>
        /// Overide of ToString method
        /// </summary>
        /// <returns>Path cartella</returns>
        public override string ToString()
        {
            return _path;
        }
    }

}
