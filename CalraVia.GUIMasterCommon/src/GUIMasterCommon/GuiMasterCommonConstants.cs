/*
 * Shared string constants: folder names, a file name and key strings. The help base constants come
 * in two flavours, one generic and one for devices.
 */
namespace CalraVia.GUIMasterCommon
{

  /// <summary>
  /// Classe contenente costanti.
  /// </summary>
  public class GuiMasterCommonConstants
  {
    #region Costanti ...

    //Percorso della cartella degli ini da copiare
    public const string CfgRestoreFolder = @"cfgRestore";
    /// <summary>
    /// File name with extension.
    /// </summary>
    public const string MHZFILENAME = "mhz.mhz";
    public const string DefaultProjectFolder = @"defaultProject";

    public const string AskUserOnClosing = "askUserWhenClosing";
    public const string ConnectionManagerDataFileConstr = "ConnectionManagerDataFile";

    /// <summary>
    /// Generic help base key, paired with the device-specific key below.
    /// </summary>
    public const string HelpBaseFolderGeneric = "HelpBaseFolderUCS";
    public const string HelpBaseFolderDevices = "HelpBaseFolderForDevice";

    #endregion
  }
}
