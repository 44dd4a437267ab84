/*
 * Runs protocol operations for the GUI layer, either by showing a modal MainForm or by sending one
 * operation straight to the provider in ProtocolManagerContext.CurrentProtocolProvider without a
 * window. LaunchGUI fills the static ProtocolManagerContext and ProtocolManagerContextGUI from its
 * arguments and from ID_HWs and PresetComPort, so those two properties must be set before the
 * call. It then re-attaches the base event handlers, shows the dialog and reports whether the flow
 * completed. LaunchInBackground needs a provider already selected in the context. Both entry
 * points end in Close, which deletes the temporary project folders and disposes the static main
 * form.
 */
using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Collections;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using CalraVia.Core;
using CalraVia.Core.Utils;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.Core.Logging;

using CalraVia.GUI.Template.v2;

using CalraVia.Protocol.ProtocolManager.GUI.Common;
using CalraVia.Protocol.ProtocolManager.GUI.UI;
using CalraVia.Protocol.ProtocolManager.GUI.Utility;

using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;
using CalraVia.Core.Tests;



namespace CalraVia.Protocol.ProtocolManager.GUI
{
    /// <summary>
    /// This class interracts with the UI Layer.
    /// </summary>
    [ComVisible(false)]
    [GuidAttribute("310B7EBB-1C24-42fc-89CF-62397668CF53")]
    public class ProtocolManagerGUI : ProtocolManager, IProtocolManagerGUI
    {
        /// <summary>
        /// Static, so every instance shares it; Close disposes it and sets it back to null.
        /// </summary>
        static MainForm _mainForm;
        private Form _parentForm;

        /// <summary>
        /// Read only when LaunchGUI copies it into ProtocolManagerContext, so a change after that
        /// point does not reach the running dialog.
        /// </summary>
        private List<int> _ID_HWs;
        public List<int> ID_HWs
        {
            get
            {
                return _ID_HWs;
            }
            set
            {
                _ID_HWs = value;
            }
        }

        /// <summary>
        /// Stays 0 until it is set, and is copied into the context the same way as ID_HWs.
        /// </summary>
        private int _PresetComPort = 0;
        public int PresetComPort
        {
            get
            {
                return _PresetComPort;
            }
            set
            {
                _PresetComPort = value;
            }
        }
        #region private methods
        /// <summary>
        /// The theme is replaced only when one is given, so a null themeManager keeps whatever
        /// theme the context already holds; the run mode is always set to GUI.
        /// </summary>
        private void InitGUIParameters(string brand, UPNPSelectionMode upnpSelectionMode, CalraVia.GUI.Template.v2.BTThemeParser themeManager, bool cancelClosesApplication, string language)
        {
            ProtocolManagerContext.Lang = language;
            if (themeManager != null)
            {
                ProtocolManagerContextGUI.ThemeManager = themeManager;
            }
            ProtocolManagerContext.ID_HWs = _ID_HWs;
            ProtocolManagerContext.PresetComPort = _PresetComPort;
            ProtocolManagerContextGUI.CancelClosesApplication = cancelClosesApplication;
            ProtocolManagerContextGUI.Brand = brand;
           
            ProtocolManagerContext.RunMode = ProtocolManagerContext.RunningMode.GUI;
            ProtocolManagerContext.UPNPSelMode = upnpSelectionMode;
        }
        /// <summary>
        /// True only for UPNPSelectionMode.MULTIPLE; MainForm receives this flag to choose its
        /// layout.
        /// </summary>
        private bool IsMultiDevice()
        {
            return ProtocolManagerContext.UPNPSelMode == UPNPSelectionMode.MULTIPLE ? true : false;
        }

        /// <summary>
        /// The null check lets this run after background operations, where no main form was
        /// created.
        /// </summary>
        private void Close(bool disposeProvider)
        {
            ClearTmpFolders();
            if (_mainForm != null)
            {
                _mainForm.Dispose();
                _mainForm = null;
            }
            
        }
        /// <summary>
        /// A folder is deleted only when its path in the context is non-empty; unset paths are
        /// skipped.
        /// </summary>
        private void ClearTmpFolders()
        {
            if (!string.IsNullOrEmpty(ProtocolManagerContext.ProjectTmpFolder))
            {
                CalraVia.Core.Utils.BTUtil.SafeDeleteDirectory(ProtocolManagerContext.ProjectTmpFolder);
            }

            if (!string.IsNullOrEmpty(ProtocolManagerContext.ProjectTmpFrwFolder))
            {
                CalraVia.Core.Utils.BTUtil.SafeDeleteDirectory(ProtocolManagerContext.ProjectTmpFrwFolder);
            }
            if (!string.IsNullOrEmpty(ProtocolManagerContext.ProjectResourcesFolder))
            {
                CalraVia.Core.Utils.BTUtil.SafeDeleteDirectory(ProtocolManagerContext.ProjectResourcesFolder);
            }

        }
        #endregion



        #region IProtocolManagerGUI Member

        /// <summary>
        /// Starts an operation without showing GUI
        /// </summary>
        /// <param name="op"></param>
        public void LaunchInBackground(OperationType op)
        {
            // Passes a null arg, so this overload only suits operations that return nothing and
            // read no input.
            object arg = null;
            LaunchInBackground(op, ref arg);
        }
        public void LaunchInBackground(OperationType op, ref object arg)
        {
            // arg1 defaults to null, which operations that unbox or cast arg1 cannot accept.
            object arg1 = null;
            LaunchInBackground(op, ref arg,  arg1);
        }
        public void LaunchInBackground(OperationType op, ref object arg, object arg1)
        {
            // Precondition: a provider must already be selected; otherwise the call fails before
            // anything runs and before Close.
            if (ProtocolManagerContext.CurrentProtocolProvider == null)
                throw new BTException((int)ProtocolManagerErrorCodes.PROTOCOL_PROVIDER_NOT_SELECTED, typeof(ProtocolManagerErrorCodes));
            try
            {
                // Registers this instance as the helper's current manager before any provider
                // call.
                ProtocolManagerHelper.ProtocolManagerInstance = this;

                switch (op)
                {
                    case OperationType.MONITORSTART:
                        (ProtocolManagerContext.CurrentProtocolProvider as ISupervisor).StartDeviceParamsMonitor();
                        break;
                    case OperationType.MONITORSTOP:
                        (ProtocolManagerContext.CurrentProtocolProvider as ISupervisor).StopDeviceParamsMonitor();
                        break;
                    case OperationType.CLOSE_COMM_SESSION:
                        (ProtocolManagerContext.CurrentProtocolProvider as ICallerManageableCommSession).CloseSession();
                        break;
                    // Input is the DeviceTest in arg1; the test result is returned through arg.
                    case OperationType.SENDMESSAGE:
                        DeviceTest headMessage = arg1 as DeviceTest;
                        arg = (ProtocolManagerContext.CurrentProtocolProvider as ISupportDeviceTest).ExecuteTest(headMessage);
                        break;
                    case OperationType.LOADDEFAULTSETTINGS:
                        // arg1 must be a boxed bool, or the unboxing throws and the error is
                        // rewrapped below.
                        arg = (ProtocolManagerContext.CurrentProtocolProvider as ISupervisor).PrintParametersToFile((bool)arg1);
                        break;
                    case OperationType.FAVORITE:
                        arg = (ProtocolManagerContext.CurrentProtocolProvider as ISupervisor).SetFavorite(arg1);
                        break;
                    case OperationType.GETPARSEDATAFORGRAPHICCONTROL:
                        arg = (ProtocolManagerContext.CurrentProtocolProvider as ISupervisor).GetDataForGraphicControl(arg1);
                        break;
                    case OperationType.DEVICE_LOGGING:
                        // Unlike the other cases, this one reads its input from arg rather than
                        // arg1, so arg must hold a boxed bool.
                        bool enable = (bool)arg;
                        (ProtocolManagerContext.CurrentProtocolProvider as ISupportDeviceLogging).SetDeviceLogging(enable);
                        break;
                    case OperationType.SEND_WRITEABLE_PARAMS:
                        (ProtocolManagerContext.CurrentProtocolProvider as ISupervisor).WriteWriteableParams((Hashtable)arg1);
                        break;
                    case OperationType.GET_WRITEABLE_PARAMS:
                        (ProtocolManagerContext.CurrentProtocolProvider as ISupervisor).GetWriteableParams();
                        break;
                    // These operation types do no work here; only the Close in the finally block
                    // runs for them.
                    case OperationType.GET_KNOWNINFO:
                        // nothing to do

                        break;

                    case OperationType.GET_KNOWNINFO_INITIAL:
                        // nothing to do

                        break;

                    case OperationType.BOARD_LIST_DETECTION:
                        // nothing to do

                        break;

                    case OperationType.ANALYZE:
                        // nothing to do

                        break;
                    case OperationType.GET_PROSET_PARAMS:
                        
                        break;
                    default:
                        break;
                }
            }
            catch (Exception ec)
            {
                // Every exception is rethrown as a BTException. For a BTException the code and
                // enum type carry over; for any other exception the code becomes -1 and the enum
                // type null.
                int errorCode = (ec is BTException) ? (ec as BTException).ErrorCode : -1;
                Type errorEnumType = (ec is BTException) ? (ec as BTException).ErrorEnumType : null;

                // For a BTException the resolved message is then used as a resource key, so the
                // thrown text comes from ProtocolManagerContext.RM.
                string message = ec.GetErrorMessage(ProtocolManagerContext.RM);
                if (ec is BTException)
                    message = ProtocolManagerContext.RM.GetString(message);

                throw new BTException(errorCode, message, errorEnumType);
            }
            finally
            {
                // Runs on success and on failure, so the temporary folders are removed after every
                // background operation.
                Close(false);
            }
        }

        /// <summary>
        /// Running with the GUI
        /// </summary>
        public void LaunchGUI(Form parentForm, BTThemeParser themeManager, string caption, string language, string brand, string configurationFilesPath, MultiDeviceInfo mInfo, UPNPSelectionMode upnpSelectionMode, string logFolder, short logLevel, string timeZone, int noCheckMode, bool cancelClosesApplication, bool disposeProviderOnGUIClosing, out bool operationsFlowCompleted)
        {
            try
            {
                // Starts as false, so it reports true only when the dialog closes normally and
                // both checks below pass.
                operationsFlowCompleted = false;

                //Context initialization
                base.InitCoreParameters(mInfo, configurationFilesPath, language, timeZone, logLevel, logFolder, noCheckMode, brand);
                InitGUIParameters(brand, upnpSelectionMode, themeManager, cancelClosesApplication, language);

                // Existing handlers are detached before they are attached again, in this order.
                base.UnassignEventHandlers();
                base.AssignEventHandlers();
                _mainForm = new MainForm(caption, IsMultiDevice());
                // ShowDialog blocks until the form closes. The result is then true only if
                // MultiDevInfo reports the flow completed and the OK/Cancel mode is OK; closing
                // with Cancel gives false even after a completed flow.
                _mainForm.ShowDialog(parentForm);
                //set returning values
                operationsFlowCompleted = ProtocolManagerContext.MultiDevInfo.OperationFlowCorrectlyCompleted() && ProtocolManagerContextGUI.OkCancelButtonMode == OKCancelMode.OK ? true : false;

            }
            finally
            {
                // Cleanup also runs if context setup or the dialog throws.
                Close(disposeProviderOnGUIClosing);
            }
        }
        #endregion
    }
}
