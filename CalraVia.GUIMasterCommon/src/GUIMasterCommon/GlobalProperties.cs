using System.Windows;
using CalraVia.Core;
using CalraVia.Core.Utils;
namespace CalraVia.GUIMasterCommon
{
#if false // repeat of CheckModes of BasicTypes.cs, which the build takes (its members are the protocol's noCheckMode)
  public enum CheckModes
  {
    EXPERT,
    INSTALLER_MODE,
    USER_MODE
  };
#endif

  public class GlobalProperties
  {
    #region Private Static Member Variables ...
    private static int _checkMode = 0;
    private static int _expert = -1;
    private static int _login = 1;
    private static bool _debugMode = false;
    private static bool _updateCheckEnabled = true;
    #endregion


    #region Public Properties ...

    public static int BtESUlog { get; set; }
    public static Window MainForm { get; set; }
    public static int LogLevel { get; set; }

    #endregion

    #region Methods ...

    #region CheckMode Methods ...

    public static void SetCheckMode(CheckModes checkMode)
    {
      _checkMode = (int)checkMode;
    }

    public static int GetCheckMode()
    {
      return _checkMode;
    }

    #endregion

    #region Expert Methods ...

    public static void SetExpert(int expert)
    {
      _expert = expert;
    }

    public static int GetExpert()
    {
      return _expert;
    }

    #endregion

    #region Debug Methods ...

    public static void SetDebugMode()
    {
      _debugMode = true;
    }

    public static bool GetDebugMode()
    {
      return _debugMode;
    }

    #endregion

    #region Login ...

    public static void SetLogin(int login)
    {
      _login = login;
    }

    public static int GetLogin()
    {
      return _login;
    }

    #endregion

    public static bool UpdateCheckEnabled
    {
      get { return _updateCheckEnabled; }
      set { _updateCheckEnabled = value; }
    }

    #endregion
  }
}
