namespace CalraVia.Logger
{
	/// <summary>
	/// Labels used by callers to seach for metadata at logging
	/// </summary>
	public class VC3LogLabels
	{
		public const string TxCmd = "***TX_CMD***";
		public const string RxCmd = "***RX_CMD***";
		public const string RxMon = "***RX_MON***";
    }

    /// <summary>
    /// Logging level constants
    /// </summary>
	public class LogLevel
    {
        public const string Trace = "Trace";
        public const string Info = "Info";
        public const string Debug = "Debug";
        public const string Warn = "Warn";
        public const string Error = "Error";
        public const string Fatal = "Fatal";
	}

}
