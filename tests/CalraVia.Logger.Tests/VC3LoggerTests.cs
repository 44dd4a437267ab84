/*
 * Checks that the logger built for the test assembly appends tab-separated level, method and
 * message entries to a daily file in the folder it is given, and that with its third constructor
 * argument false it does not even create that folder. Each test gets its own temporary folder, so
 * the runs share no files.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;
using CalraVia.Logger;
using Xunit;

namespace CalraVia.Logger.Tests
{
    public class VC3LoggerTests
    {
        /// <summary>
        /// Rebuilds the path the logger is expected to use: the assembly's simple name, an
        /// underscore, the local date as yyyyMMdd, then ".log", inside the given folder.
        /// </summary>
        private static string LogFile(string folder)
        {
            AssemblyName name = typeof(VC3LoggerTests).Assembly.GetName();
            return Path.Combine(folder, name.Name + "_" + DateTime.Now.ToString("yyyyMMdd") + ".log");
        }

        [Fact]
        public void ActiveLoggerWritesLevelMethodAndMessage()
        {
            string folder = Path.Combine(Path.GetTempPath(), "vc3log-" + Guid.NewGuid().ToString("N"));
            VC3Logger logger = new VC3Logger(typeof(VC3LoggerTests).Assembly, folder, true, false);

            logger.Warn("Scan", "bus not answering");
            logger.Error("Scan", "gave up", true);

            // The file is read as UTF-16 (Encoding.Unicode), so the Contains checks match only if
            // the logger writes in that encoding.
            string text = File.ReadAllText(LogFile(folder), Encoding.Unicode);
            Assert.Contains("[" + LogLevel.Warn + "]\tScan: bus not answering", text);
            // Passing true as the third argument of Error is what adds the ", File: " part; only
            // that prefix is checked.
            Assert.Contains("[" + LogLevel.Error + "]\tScan: gave up, File: ", text);
        }

        [Fact]
        public void InactiveLoggerWritesNothing()
        {
            string folder = Path.Combine(Path.GetTempPath(), "vc3log-" + Guid.NewGuid().ToString("N"));
            VC3Logger logger = new VC3Logger(typeof(VC3LoggerTests).Assembly, folder, false, false);

            logger.Fatal("Scan", "lost");

            Assert.False(Directory.Exists(folder));
        }
    }
}
