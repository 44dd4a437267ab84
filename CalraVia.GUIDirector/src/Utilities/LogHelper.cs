/*
 * Acts as a static facade over LogManager for the main log, the timing log and log file creation,
 * plus helpers that write file lists and two standalone text files. ActivateLogs sets the level in
 * both GlobalProperties and LogManager, then points the log file at the log folder under the
 * software's friendly name. ActivateTimingLog does the same for timing. LogInitInFile appends
 * lines to a file in the user's Personal folder and swallows any error. LogNotHandledErrorInFile
 * replaces a report file in the log folder with details of one exception.
 */
#region using

using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using CalraVia.Core.FileManagement;
using CalraVia.GUIMasterCommon;
using CalraVia.Core.Logging;
using CalraVia.Core.Utils;

#endregion using

namespace CalraVia.GUIDirector.Utilities
{
    class LogHelper
    {
        /// <summary>
        /// Returns the logger instance that LogManager holds.
        /// </summary>
        internal static CalraVia.Core.Logging.Logger GetLogger
        {
            get
            {
                return LogManager.MyLogger;
            }
        }

        /// <summary>
        /// The level goes to both GlobalProperties.BtESUlog and LogManager so the two stay in step.
        /// IniHelper.ReadIniFile calls this with the level read from app.ini.
        /// </summary>
        internal static void ActivateLogs(Int32 level)
        {
            GlobalProperties.BtESUlog = level;
            LogManager.SetLogLevel(level);
            LogManager.SetLogFileParams(AppAttributes.SoftwareFriendlyName, AppFolderManager.GetFolder(FolderTypes.LogFolder));
        }

        /// <summary>
        /// Unlike ActivateLogs, this passes no friendly name and leaves GlobalProperties untouched.
        /// </summary>
        internal static void ActivateTimingLog(Int32 level)
        {
            LogManager.SetTimingLogLevel(level);
            LogManager.SetTimingLogFileParams(AppFolderManager.GetFolder(FolderTypes.LogFolder));
        }
        internal static Int32 GetLogLevel()
        {
            return LogManager.GetLogLevel();
        }

        internal static void LogTiming(String message)
        {
            LogManager.LogTiming(message);
        }

        internal static void Log(String message)
        {
            LogManager.Log(message);
        }

        internal static void Log(String message, object arg1)
        {
            LogManager.Log(message, arg1);
        }

        internal static void Log(String message, object arg1, object arg2)
        {
            LogManager.Log(message, arg1, arg2);
        }

        internal static void CreateLogFile()
        {
            LogManager.CreateLogFile();
        }

        internal static void CreateTimingLogFile()
        {
            LogManager.CreateTimingLogFile();
        }

        internal static void CreateVC3CoreLogFile()
        {
            LogManager.CreateVC3CoreLogFile();
        }

        internal static void LogException(Exception ex, string location)
        {
            LogManager.LogException(ex, location);
        }
        internal static string GetFolder()
        {
            return LogManager.MyLogger.GetFolder();
        }

        #region utilities

        /// <summary>
        /// Writes an optional header line, then one "File: ..." line per item in list order. A null
        /// list throws when the foreach starts.
        /// </summary>
        internal static void LogBTFileInfoList(List<BTFileInfo> files, string headerDescription)
        {
            if (!string.IsNullOrEmpty(headerDescription)) Log(">>>>>>>>> {0} >>>>>>>>>", headerDescription);
            foreach (var item in files)
            {
                LogBTFileInfo(item);
            }
        }
        /// <summary>
        /// This overload passes no header, so list entries print only the single header written by
        /// LogBTFileInfoList.
        /// </summary>
        private static void LogBTFileInfo(BTFileInfo finfoLog)
        {
            LogBTFileInfo(finfoLog, null);
        }
        private static void LogBTFileInfo(BTFileInfo finfoLog, string headerDescription)
        {
            if (!string.IsNullOrEmpty(headerDescription)) Log(">>>>>>>>> {0} >>>>>>>>>", headerDescription);
            // A null item or a null FullPath is logged as the text "Null" instead of throwing.
            var fullPath = (finfoLog == null) ? "Null" : ((finfoLog.FullPath == null) ? "Null" : finfoLog.FullPath);
            Log("File: {0}", fullPath);
        }

        internal static void LogInitInFile(string text)
        {
            LogInitInFile(text, false);
        }

        /// <summary>
        /// With init true, an existing file is deleted first so a new run starts an empty file;
        /// otherwise each call appends. Every exception is caught and discarded, so a failure here
        /// never reaches the caller.
        /// </summary>
        internal static void LogInitInFile(string text, bool init)
        {
            try
            {
                // SpecialFolder.Personal is the user's documents folder, so this file sits outside
                // the application's own log folder.
                var folderPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                var path = System.IO.Path.Combine(folderPath, "Director_Init.txt");
                if (System.IO.File.Exists(path))
                {
                    if (init) BTUtil.SafeDeleteFile(path);
                }
                // The writer appends in UTF-8, and the using block closes the file after each line
                // so it is not held open between calls.
                using (System.IO.StreamWriter w = new StreamWriter(path, true, Encoding.UTF8))
                {
                    w.WriteLine(text);
                    w.Flush();
                }
            }
            catch { }
        }

        /// <summary>
        /// Any earlier report is deleted, so the file holds only this exception. Unlike
        /// LogInitInFile, nothing here is caught, and an I/O error reaches the caller.
        /// </summary>
        internal static void LogNotHandledErrorInFile(Exception ex)
        {
            string folderPath = AppFolderManager.GetFolder(FolderTypes.LogFolder);
            var path = System.IO.Path.Combine(folderPath, "NotHandledError.txt");

            if (System.IO.File.Exists(path))
                BTUtil.SafeDeleteFile(path);
            using (StreamWriter sw = System.IO.File.CreateText(path))
            {
                sw.WriteLine("------------Error during initialization!------------");
                // DateTime.Now is written in local time with the default ToString format.
                sw.WriteLine(DateTime.Now);
                sw.WriteLine("----------------------------------------------------");
                sw.WriteLine(string.Empty);
                sw.WriteLine("> ex.Message:");
                sw.WriteLine(ex.Message);
                sw.WriteLine("----------------------------------------------------");
                sw.WriteLine(string.Empty);
                sw.WriteLine("> ex.GetType():");
                sw.WriteLine(ex.GetType());
                sw.WriteLine("----------------------------------------------------");
                sw.WriteLine(string.Empty);

                // Only the first inner exception is recorded; deeper levels of nesting are not
                // written.
                if (ex.InnerException != null)
                {
                    sw.WriteLine("> ex.InnerException.Message:");
                    sw.WriteLine(ex.InnerException.Message);
                    sw.WriteLine("----------------------------------------------------");
                    sw.WriteLine(string.Empty);
                    sw.WriteLine("> ex.InnerException.GetType():");
                    sw.WriteLine(ex.InnerException.GetType());
                    sw.WriteLine("----------------------------------------------------");
                    sw.WriteLine(string.Empty);
                }

                // The Source and StackTrace sections are written only when present; an exception
                // object that was never thrown has no stack trace.
                if (ex.Source != null)
                {
                    sw.WriteLine("> ex.Source:");
                    sw.WriteLine(ex.Source);
                    sw.WriteLine("----------------------------------------------------");
                    sw.WriteLine(string.Empty);
                }

                if (ex.StackTrace != null)
                {
                    sw.WriteLine("> ex.StackTrace:");
                    sw.WriteLine(ex.StackTrace);
                    sw.WriteLine("----------------------------------------------------");
                    sw.WriteLine(string.Empty);
                }
            }
        }

        #endregion utilities
    }
}
