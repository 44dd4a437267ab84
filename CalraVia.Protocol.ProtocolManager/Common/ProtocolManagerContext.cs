/*
 * Keeps the run's shared state in static members, so the whole process sees one provider, device,
 * operation, language and resource manager at a time. SetRunning updates IsRunning and then raises
 * OperationStatusChanged. SendErrorLog localizes a message through RM and logs it. Only in GUI
 * mode does it show a message box; in background mode it returns an answer without asking anyone.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;

namespace CalraVia.Protocol.ProtocolManager.Common
{
    /// <summary>
    /// The state shared by the protocol manager, its provider and its GUI during a run.
    /// </summary>
    public class ProtocolManagerContext
    {
        public enum RunningMode
        {
            Background,
            GUI
        }

        public enum ErrorType
        {
            eInformation,
            eAlert,
            eFatalException,
            eWarning,
            eQuestion,
            /// <summary>
            /// Aliases share values: ERR equals eAlert and WARN equals eWarning, so code that
            /// compares them treats each pair as one.
            /// </summary>
            ERR = eAlert,
            WARN = eWarning
        }

        public static event OperationStatusChangeEventHandler OperationStatusChanged;

        /// <summary>
        /// Backs both Lang and Language, so setting either one changes the other; it defaults to
        /// "en".
        /// </summary>
        private static string _lang = "en";

        public static string Lang
        {
            get { return _lang; }
            set { _lang = value; }
        }

        public static string Language
        {
            get { return _lang; }
            set { _lang = value; }
        }

        public static List<int> ID_HWs { get; set; }
        public static int PresetComPort { get; set; }
        public static RunningMode RunMode { get; set; }
        public static UPNPSelectionMode UPNPSelMode { get; set; }
        public static string ProjectTmpFolder { get; set; }
        public static string ProjectTmpFrwFolder { get; set; }
        public static string ProjectResourcesFolder { get; set; }
        public static ProtocolProvider CurrentProtocolProvider { get; set; }
        public static SingleDeviceInfo CurrentDeviceInfo { get; set; }
        public static ProtocolOperationInfo CurrentOperation { get; set; }
        public static SupportedProtocol CurrentChannel { get; set; }
        public static MultiDeviceInfo MultiDevInfo { get; set; }
        public static BTResourceManager RM { get; set; }
        public static Logger MyLogger { get; set; }
        public static Logger.LogLevelEnum LogLevel { get; set; }
        public static string LogFolder { get; set; }
        public static string ConfigurationFilePath { get; set; }
        public static string Brand { get; set; }
        public static string TimeZone { get; set; }
        public static int NoCheckMode { get; set; }
        /// <summary>
        /// The setter is private and only SetRunning sets it, so each change is followed by the
        /// event.
        /// </summary>
        public static bool IsRunning { get; private set; }

        /// <summary>Marks an operation as running or stopped and tells the listeners.</summary>
        public static void SetRunning(bool running)
        {
            IsRunning = running;
            // The local copy keeps the null check and the call on the same delegate, even if a
            // listener unsubscribes in between.
            OperationStatusChangeEventHandler handler = OperationStatusChanged;
            if (handler != null)
                handler(running ? OperationStatus.Running : OperationStatus.Stop);
        }

        /// <summary>
        /// Logs a message and, when the wizard is shown, shows it to the user.
        /// With <paramref name="confirm"/> the user answers yes or no; without a user there is no consent.
        /// </summary>
        /// <returns>true if the user confirmed (or nothing was asked)</returns>
        public static bool SendErrorLog(string msgKey, string titleKey, ErrorType errorType, bool confirm)
        {
            // Without RM, the keys themselves are shown as text and title.
            string text = RM != null ? RM.GetString(msgKey, (string[])null) : msgKey;
            string title = RM != null ? RM.GetString(titleKey, (string[])null) : titleKey;
            if (MyLogger != null)
                MyLogger.Log(string.Format("[ProtocolManager][{0}] {1}", errorType, text));
            // Background mode shows nothing: a confirm request returns false (no consent), and a
            // plain message returns true.
            if (RunMode != RunningMode.GUI)
                return !confirm;
            // Warnings and questions get the exclamation icon; information, alerts and fatal
            // exceptions get the hand icon.
            MessageBoxIcon icon = errorType == ErrorType.eWarning || errorType == ErrorType.eQuestion
                ? MessageBoxIcon.Exclamation : MessageBoxIcon.Hand;
            if (!confirm)
            {
                MessageBox.Show(text, title, MessageBoxButtons.OK, icon);
                return true;
            }
            // Only Yes counts as confirmation; No returns false.
            return MessageBox.Show(text, title, MessageBoxButtons.YesNo, icon) == DialogResult.Yes;
        }
    }
}
