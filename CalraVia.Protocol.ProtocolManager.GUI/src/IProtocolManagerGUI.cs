/*
 * The contract the host calls to run protocol operations. The LaunchInBackground overloads start
 * an operation without the wizard, and their ref argument lets a value come back to the caller.
 * LaunchGUI opens the wizard over a parent form with theme, language, paths and logging settings,
 * and reports through its out flag whether the operations flow completed.
 */
using System.Windows.Forms;
using CalraVia.GUI.Template.v2;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.Protocol.ProtocolManager.GUI
{
    /// <summary>The protocol manager as the host calls it: an operation with the wizard, or without it.</summary>
    public interface IProtocolManagerGUI
    {
        void LaunchInBackground(OperationType op);
        void LaunchInBackground(OperationType op, ref object arg);
        void LaunchInBackground(OperationType op, ref object arg, object arg1);
        void LaunchGUI(Form parentForm, BTThemeParser themeManager, string caption, string language, string brand,
            string configurationFilesPath, MultiDeviceInfo mInfo, UPNPSelectionMode upnpSelectionMode, string logFolder,
            short logLevel, string timeZone, int noCheckMode, bool cancelClosesApplication, bool disposeProviderOnGUIClosing,
            out bool operationsFlowCompleted);
    }
}
