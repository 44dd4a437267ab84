using System;
using System.IO;
using System.Text.RegularExpressions;

namespace CalraVia.Core.Logging
{
    /// <summary>
    /// Writes log lines to the file &lt;folder&gt;/&lt;name&gt;.log while its level is above 0.
    /// </summary>
    public partial class Logger
    {
        public enum LogLevelEnum
        {
            NO_LOG = 0,
            STANDARD_LEVEL = 1,
            DEBUG_LEVEL = 2
        }

        static readonly Regex _passwordRegex = new Regex(@"(password|pwd|psw)(\s*[=:]\s*)[^;,\s]*", RegexOptions.IgnoreCase);
        readonly object _lock = new object();
        string _folder;
        string _name;
        int _level;
        bool _passwordsHidden = true;

        /// <summary>A logger that writes nothing until SetLogFileParams and SetLevel are called.</summary>
        public Logger() { }

        public Logger(string folder, string name, int level)
        {
            SetLogFileParams(name, folder);
            _level = level;
        }

        /// <summary>Full path of the log file (null until a folder and name are set).</summary>
        public string FilePath
        {
            get { return _folder == null || _name == null ? null : Path.Combine(_folder, _name + ".log"); }
        }

        public void SetLogFileParams(string name, string folder)
        {
            _name = name;
            _folder = folder;
        }

        public string GetFolder() { return _folder; }

        public int GetLevel() { return _level; }

        public void SetLevel(int level) { _level = level; }

        /// <summary>When true (the default), values of password entries are masked in the log.</summary>
        public void SetPasswordsHidden(bool hidden) { _passwordsHidden = hidden; }

        public void Log(string data)
        {
            string path = FilePath;
            if (_level <= 0 || path == null)
                return;
            if (_passwordsHidden)
                data = _passwordRegex.Replace(data, "$1$2****");
            lock (_lock)
            {
                Directory.CreateDirectory(_folder);
                File.AppendAllText(path, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") + data + Environment.NewLine);
            }
        }

        public void Log(string data, object arg) { Log(string.Format(data, arg)); }

        public void Log(string data, object arg1, object arg2) { Log(string.Format(data, arg1, arg2)); }

        public void Log(string data, object[] args) { Log(string.Format(data, args)); }

        public void LogException(string location, Exception ex)
        {
            Log(location + " " + ex);
        }
    }
}
