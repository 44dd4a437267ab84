/*
 * Wraps a BtLogger named and versioned after the given assembly, creating and starting it in the
 * constructor only when logging is active. Every level method forwards to Log with its level
 * constant, and Log is the single path to output. When active, Log can append the calling code's
 * source file and line, can echo to the console, and then writes to the BtLogger. The active and
 * console flags are set once at construction and cannot change afterwards.
 */
using System;
using System.Reflection;
using System.Diagnostics;
using CalraVia.Common;

namespace CalraVia.Logger
{
    /// <summary>
    /// VirtualConnector3 component' logger
    /// </summary>
	public class VC3Logger
	{
        #region Private Members

        /// <summary>
        /// Stays null when the logger is constructed inactive, so it must only be used after
        /// checking _isActive.
        /// </summary>
        private BtLogger _logger;
        private string _path;
        private bool _isActive;
        private bool _isConsoleModeToo;

		#endregion Private Members

        #region Public Properties

        public bool IsActive
        {
            get { return _isActive; }
        }

        public bool IsConsoleModeToo
        {
            get { return _isConsoleModeToo; }
        }

        /// <summary>
        /// Log's output file path
        /// </summary>
        public string LogPath
        {
            get { return _path; }
        }

        #endregion Public Properties

        #region CTors

		public VC3Logger(Assembly executingAssembly, string path, bool isActive, bool isConsoleModeToo)
        {
            _path = path;
            _isActive = isActive;
            _isConsoleModeToo = isConsoleModeToo;
            
            if (isActive)
            {
                // The assembly's name plus its major, minor and build version numbers identify the
                // log; the revision number is not passed.
                _logger = new BtLogger(executingAssembly.GetName().Name, executingAssembly.GetName().Version.Major, executingAssembly.GetName().Version.Minor, executingAssembly.GetName().Version.Build, path);
                _logger.StartLog();
            }
        }

        #endregion CTors

        #region Public interface Methods

        public void Trace(string method, string msg)
        {
            Log(LogLevel.Trace, method, msg, false);
        }

        /// <summary>
        /// When advancedMsgFormatting is true, the message gets the caller's source file and line
        /// appended, as in "msg, File: X.cs, Line: 42".
        /// </summary>
        public void Trace(string method, string msg, bool advancedMsgFormatting)
        {
            Log(LogLevel.Trace, method, msg, advancedMsgFormatting);
        }

        public void Debug(string method, string msg)
        {
            Log(LogLevel.Debug, method, msg, false);
        }

        public void Debug(string method, string msg, bool advancedMsgFormatting)
        {
            Log(LogLevel.Debug, method, msg, advancedMsgFormatting);
        }

        public void Info(string method, string msg)
        {
            Log(LogLevel.Info, method, msg, false);
        }

        public void Info(string method, string msg, bool advancedMsgFormatting)
        {
            Log(LogLevel.Info, method, msg, advancedMsgFormatting);
        }

        public void Warn(string method, string msg)
        {
            Log(LogLevel.Warn, method, msg, false);
        }

        public void Warn(string method, string msg, bool advancedMsgFormatting)
        {
            Log(LogLevel.Warn, method, msg, advancedMsgFormatting);
        }

        public void Error(string method, string msg)
        {
            Log(LogLevel.Error, method, msg, false);
        }

        public void Error(string method, string msg, bool advancedMsgFormatting)
        {
            Log(LogLevel.Error, method, msg, advancedMsgFormatting);
        }


        public void Fatal(string method, string msg)
        {
            Log(LogLevel.Fatal, method, msg, false);
        }

        public void Fatal(string method, string msg, bool advancedMsgFormatting)
        {
            Log(LogLevel.Fatal, method, msg, advancedMsgFormatting);
        }

        #endregion Public interface Methods

        #region Privat Methods

        private void Log(string level, string method, string msg, bool advancedMsgFormatting)
        {
            // This guard is what keeps an inactive logger from touching the null _logger.
            if (!_isActive)
                return;

            if (advancedMsgFormatting)
                msg = FormatMsg(msg);

            // The console line carries the level as text, while the file entry gets the level as a
            // separate argument.
            if (_isConsoleModeToo)
                Console.WriteLine(level + ", " + method + ": " + msg);

            _logger.AppendSLL(level, method + ": " + msg); // Standard Log
        }

        private string FormatMsg(string msg)
        {
            // Frame 3 skips FormatMsg, Log and the public level method to reach whoever called
            // that method. Without debug symbols the file name comes out empty and the line as 0.
            StackFrame sf = new StackFrame(3, true);

            string formatted = msg 
                                + ", File: " + sf.GetFileName()
                                + ", Line: " + sf.GetFileLineNumber();

            return formatted;
        }
        
        #endregion Privat Methods
	}
}
