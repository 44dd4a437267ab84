/*
 * Sends every log call to a single BtLogger under one lock, so calls from different threads do not
 * interleave. Open creates the logger on its first call and reuses it on later ones. Writes made
 * before any Open are dropped.
 */
using BtLogger = global::CalraVia.Common.BtLogger;

namespace Nit.CalraVia.Common.Logger
{
    /// <summary>
    /// Process-wide log of the communication libraries, written through part 017's BtLogger:
    /// nothing is written between Close and the next Open.
    /// </summary>
    public static class Log
    {
        private static readonly object logLock = new object();
        private static BtLogger logger;

        public static void Open(string application, int major, int minor, int build)
        {
            lock (logLock)
            {
                // A second Open reuses the same logger, only updating its name and version before
                // starting it again.
                if (logger == null)
                    logger = new BtLogger();
                logger.SwName = application;
                logger.SwVer = major;
                logger.SwRel = minor;
                logger.SwBuild = build;
                // The name and version fields are set before StartLog so that it sees the values
                // passed in.
                logger.StartLog();
            }
        }

        public static void Close()
        {
            lock (logLock)
            {
                if (logger != null)
                    logger.StopLog();
            }
        }

        public static void WriteMessage(string module, string method, string message)
        {
            lock (logLock)
            {
                if (logger != null)
                    logger.AppendSLL(module, method, message);
            }
        }

        public static void WriteMessage(string module, string method, string description, string message)
        {
            lock (logLock)
            {
                // This overload also passes a description, using AppendMLL instead of AppendSLL.
                if (logger != null)
                    logger.AppendMLL(module, method, description, message);
            }
        }
    }
}
