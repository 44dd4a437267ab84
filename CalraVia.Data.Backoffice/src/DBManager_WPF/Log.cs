using System;
using CalraVia.Core.Logging;
using CalraVia.GUIMasterCommon;

namespace CalraVia.Data.Backoffice.DBManager_WPF
{
    /// <summary>The back office's log: it writes nothing until InitLogger opens it in the program's log folder.</summary>
    public static class Log
    {
        public static Logger log = new Logger();

        public static void InitLogger()
        {
            log = new Logger(AppFolderManager.GetFolder(FolderTypes.LogFolder), "CalraVia.BackOffice", GlobalProperties.LogLevel);
        }

        /// <summary>The message of the exception and of each inner exception, one a line.</summary>
        public static string CreateExceptionMessage(Exception ex)
        {
            string message = ex.Message;
            for (Exception inner = ex.InnerException; inner != null; inner = inner.InnerException)
                message += Environment.NewLine + inner.Message;
            return message;
        }
    }
}
