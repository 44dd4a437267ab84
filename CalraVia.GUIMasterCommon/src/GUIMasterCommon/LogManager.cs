/*
 * Wraps three Logger instances: the main log, a timing log and a VC3Core log. Each Create method
 * replaces its logger. The logging and setter methods do nothing while the matching logger is
 * null, so calls made before creation are dropped. GetLogLevel is the exception and needs
 * MyLogger. CreateVC3CoreLogFile and CreateLogFile(int, string) ask AppFolderManager for the log
 * folder, which runs that class's lazy folder setup on first use.
 */
using System;
using CalraVia.Core.Logging;
using CalraVia.GUIMasterCommon;
using CalraVia.Core;

namespace CalraVia.GUIMasterCommon
{

  #region Classe di Log

  public class LogManager
  {
    /// <summary>
    /// Passed as the product name when SetTimingLogFileParams sets the timing file's path.
    /// </summary>
    private const string _timingLogFileName = "TimingLog";

    /// <summary>Log levels that callers pass to SetLogLevel.</summary>
    public static class logLevel
    {
      public const int LogDisattivo = 0;
      public const int LogStandard = 1;
    }

    #region Pubbliche Proprietà per la classe
    public static Logger MyLogger { get; set; }
    public static Logger TimingLogger { get; set; }
    public static Logger VC3CoreLogger { get; set; }
    
    #endregion

    #region Pulbliche Funzioni per la classe

    #region Funzioni Base ...

    /// <summary>
    /// Crea un nuovo MyLogger 
    /// </summary>
    public static void CreateLogFile()
    {
      // Built without a path, so its file location comes later from SetLogFileParams.
      MyLogger = new Logger();
    }

    public static void CreateTimingLogFile()
    {
      TimingLogger = new Logger();
      TimingLogger.SetPasswordsHidden(false);
    }

    public static void CreateVC3CoreLogFile()
    {
      // Reads GlobalProperties.LogLevel, so that value must be set before this call. The file name
      // is fixed.
      VC3CoreLogger = new Logger(AppFolderManager.GetFolder(FolderTypes.LogFolder), "CalraVia.GUI.Director.VC3Core", GlobalProperties.LogLevel);
      VC3CoreLogger.SetPasswordsHidden(false);
    }

    /// <summary>
    /// Crea un MyLogger
    /// </summary>
    /// <param name="level">Livello di log</param>
    /// <param name="swName">Nome del file di log</param>
    public static void CreateLogFile(int level, string swName)
    {
      // Puts the log file in the log folder under swName, at the given level.
      MyLogger = new Logger(AppFolderManager.GetFolder(FolderTypes.LogFolder), swName, level);
    }

    /// <summary>
    /// Imposta i parametri per il MyLogger
    /// </summary>
    /// <param name="productName">Nome prodotto</param>
    /// <param name="path">Path del Log</param>
    public static void SetLogFileParams(string productName, string path)
    {
      if (MyLogger == null)
      {
        return;
      }

      MyLogger.SetLogFileParams(productName, path);
    }

    public static void SetTimingLogFileParams(string path)
    {
      if (TimingLogger == null)
      {
        return;
      }

      TimingLogger.SetLogFileParams(_timingLogFileName, path);
    }

    /// <summary>
    /// Scrive nel MyLogger
    /// </summary>
    /// <param name="ex">Trace di errore dell'eccezione</param>
    /// <param name="location">Tag Function del MyLogger</param>
    public static void LogException(Exception ex, string location)
    {
      if (MyLogger == null)
      {
        return;
      }

      // Logger takes the location first and the exception second.
      MyLogger.LogException(location, ex);
    }

    #endregion

    #region Scrittura dati nel MyLogger ...

    public static void Log(String data)
    {
      if (MyLogger == null)
      {
        return;
      }

      MyLogger.Log(data);
    }

    public static void Log(String data, Object arg)
    {
      if (MyLogger == null)
      {
        return;
      }

      MyLogger.Log(data, arg);
    }

    public static void Log(String data, Object arg1, Object arg2)
    {
      if (MyLogger == null)
      {
        return;
      }

      MyLogger.Log(data, arg1, arg2);
    }

    public static void Log(String data, Object[] args)
    {
      if (MyLogger == null)
      {
        return;
      }

      MyLogger.Log(data, args);
    }

    public static void LogTiming(String data)
    {
      if (TimingLogger == null)
      {
        return;
      }

      // Prefixes each timing line with the time of day down to milliseconds, all separated by
      // colons. For example, "14:03:07:250 CatalogueResourceManager initialized successfully."
      string hh_mm_ss_fff = DateTime.Now.ToString("HH:mm:ss:fff");
      string datastr = string.Format("{0} {1}", hh_mm_ss_fff, data);
      TimingLogger.Log(datastr);
    }

    #endregion

    #region Funzioni varie di Utilità ...

    public static int GetLogLevel()
    {
      // Needs MyLogger to exist, because unlike the other members there is no null check here.
      return MyLogger.GetLevel();
    }

    public static void SetLogLevel(int level)
    {
      if (MyLogger == null)
      {
        return;
      }

      MyLogger.SetLevel(level);
    }

    public static void SetTimingLogLevel(int level)
    {
      if (TimingLogger == null)
      {
        return;
      }

      TimingLogger.SetLevel(level);
    }

    #endregion

    #endregion
  }

  #endregion
}
