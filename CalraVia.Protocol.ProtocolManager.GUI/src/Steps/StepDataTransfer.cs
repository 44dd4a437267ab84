/*
 * Runs the configured protocol operations for each device on a worker thread and logs every step
 * into a grouped operation list with a progress bar. Initialize rewires the provider event
 * handlers, clears the list, localizes the texts and calls StartCommunication. The worker loops
 * over ProtocolManagerContext.MultiDevInfo, sets CurrentDeviceInfo and CurrentOperation, and
 * dispatches each operation code to a provider interface. Each result ends up in
 * DefaultEndOperation, which records it on CurrentOperation and resets the progress bar. Provider
 * notifications arrive through protocolProvider_ReportProgress and
 * _protocolProvider_OperationListUpdateRequest. All list and bar updates are marshalled to the UI
 * thread through Invoke or ThreadSafetyHelper, and the retry button later re-runs only the devices
 * that did not fully succeed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;
using CalraVia.Protocol.ProtocolManager.GUI.Internationalization;
using CalraVia.Core.Resources;
using CalraVia.Converters.XmlToXml;
using CalraVia.Protocol.ProtocolManager.GUI.Service;
using CalraVia.Protocol.ProtocolManager.GUI.Utility;
using CalraVia.Core.Utils;
using CalraVia.Core.Exceptions;
using System.Resources;
using CalraVia.Protocol.ProtocolManager.GUI.Steps;
using CalraVia.GUI.CommonComponents.Protocol;
using CalraVia.Core.FileManagement;
using CalraVia.GUI.CommonComponents.ThreadSafety;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>
    /// StepDataTransfer form
    /// </summary>
    [global::System.Runtime.InteropServices.ComVisible(false)]
    public class StepDataTransfer : Step, LocalizedObj
    {
        /// <summary>
        /// Delegate types used to re-enter the list-update methods on the UI thread through
        /// Control.Invoke when they are called from the worker thread.
        /// </summary>
        private delegate void SafeResetListCallBack();
        private delegate void SafeUpdateListCallBack(CoreProviderProgressNotificationType type, string text, bool categorized);
        private delegate void SafeStartEndOpGroupCallBack(string text);
        private static readonly object padlock = new object();
        #region private fields
        /// <summary>
        /// Backs IsFirst and SetFirst; it is false until SetFirst is called.
        /// </summary>
        private bool _isFirst;
        private Janus.Windows.EditControls.UIGroupBox groupTransfer;
        private CalraVia.GUI.CommonComponents.Grids.PropertyGrids.PrpProtocolOperations prpProtocolOperations;
        private SaveFileDialog saveFileDialog1;
        private int prevOpCode = -1;
        private System.Windows.Forms.Timer timer;
        private IContainer components;
        /// <summary>
        /// Starts at -1 so that the first percentage a provider reports, even 0, differs from
        /// prevPercentage and updates the bar.
        /// </summary>
        private int curPercentage = -1;
        /// <summary>
        /// Last percentage pushed to the bar; compared with curPercentage so that repeated values
        /// are not redrawn.
        /// </summary>
        private int prevPercentage = -1;
        private string curArg = "";
        private string prevArg = "";
        private ProgressBar progressBar;
        private TableLayoutPanel tableLayoutPanel1;
        private Janus.Windows.EditControls.UIButton uiButtonExportGridRows;
        private TableLayoutPanel tableLayoutPanelView;
        private RadioButton radioButtonDetailed;
        private RadioButton radioButtonShort;
        /// <summary>
        /// Text of the last row appended to the list. SafeUpdateList drops a new row whose text
        /// equals it, so consecutive identical messages appear once.
        /// </summary>
        private string _oldText = string.Empty;
        private Janus.Windows.EditControls.UIButton uiButtonRetryFailedOperations;
        #endregion private fields

        #region .ctor

        /// <summary>
        /// Localize reads ProtocolManagerContext.CurrentOperation.OpCode, so CurrentOperation must
        /// be set before this step is constructed.
        /// </summary>
        public StepDataTransfer(StepManager sm)
        {
            InitializeComponent();
            InternationalizationHandler.AddObject(this);
            Localize();
            // Overrides the Categorized = false set in InitializeComponent, so rows are added
            // under operation groups.
            prpProtocolOperations.Categorized = true;
        }

        #endregion .ctor

        #region methods

        /// <summary>
        /// Subscribes to the context-wide status event and, when a provider is selected, to its
        /// status and progress events. The provider events are only hooked if
        /// CurrentProtocolProvider is non-null at this moment.
        /// </summary>
        private void AssignEventHandlers()
        {
            ProtocolManagerContext.OperationStatusChanged +=
            new OperationStatusChangeEventHandler(StepDataTransfer_OperationStatusChanged);
            if (ProtocolManagerContext.CurrentProtocolProvider != null)
            {                
                ProtocolManagerContext.CurrentProtocolProvider.OperationStatusChanged +=
                new CalraVia.Protocol.ProtocolManager.Common.Model.Providers.ReportStatusChangeHandler(protocolProvider_ReportProgress);                
                ProtocolManagerContext.CurrentProtocolProvider.OperationProgress +=
                new OperationProgressHandler(_protocolProvider_OperationListUpdateRequest);                
            }
        }

        /// <summary>
        /// Accetta richieste di aggiornamento della lista dal protocol provider
        /// </summary>
        void _protocolProvider_OperationListUpdateRequest(
            CoreProviderProgressNotificationType typeSent, string msgCode, string[] msgArgs)
        {
            // Forwards the provider message key and args, which are resolved to text and appended
            // to the list on the UI thread.
            SafeUpdateList(typeSent, msgCode, msgArgs);
        }
        /// <summary>
        /// Removing with a freshly created delegate works because delegate equality compares target
        /// and method. Calling it when nothing is subscribed is harmless, which lets Initialize
        /// call it before re-subscribing.
        /// </summary>
        private void UnassignEventHandlers()
        {
            ProtocolManagerContext.OperationStatusChanged -=
            new OperationStatusChangeEventHandler(StepDataTransfer_OperationStatusChanged);

            if (ProtocolManagerContext.CurrentProtocolProvider != null)
            {                
                ProtocolManagerContext.CurrentProtocolProvider.OperationStatusChanged -=
                new CalraVia.Protocol.ProtocolManager.Common.Model.Providers.ReportStatusChangeHandler(protocolProvider_ReportProgress);                
                ProtocolManagerContext.CurrentProtocolProvider.OperationProgress -=
                new OperationProgressHandler(_protocolProvider_OperationListUpdateRequest);
            }
        }


        /// <summary>
        /// Only OperationStatus.Stop re-enables the controls; every other status disables them.
        /// SafeUpdateUI marshals the UpdateUI call onto the control's thread.
        /// </summary>
        private void StepDataTransfer_OperationStatusChanged(OperationStatus status)
        {
            ThreadSafetyHelper.SafeUpdateUI(this, UpdateUI,
                status == OperationStatus.Stop ? UIMode.Enabled : UIMode.Disabled);
        }



        /// <summary>
        /// Alters the object visible status and enabling depending on the passed param
        /// </summary>
        /// <param name="mode">enabling status</param>
        public override void UpdateUI(UIMode mode)
        {
            base.UpdateUI(mode);
            // Disabled mode means an operation is running: the buttons and the view selector are
            // disabled and the progress bar is shown. Enabled mode reverses all of this.
            bool onOperation = mode == UIMode.Disabled;
            uiButtonRetryFailedOperations.Enabled = !onOperation;
            uiButtonExportGridRows.Enabled = !onOperation;
            tableLayoutPanelView.Enabled = !onOperation;
            uiButtonRetryFailedOperations.Enabled = !onOperation;

            progressBar.Visible = onOperation;
        }

        /// <summary>
        /// Always true, so StartCommunication never stops at its validation check.
        /// </summary>
        public override bool Validate()
        {
            return true;
        }

        public override bool IsFirst()
        {
            return _isFirst;
        }

        /// <summary>
        /// Assigns the flag and returns the new value.
        /// </summary>
        public override bool SetFirst(bool isFirst)
        {
            return _isFirst = isFirst;
        }

        /// <summary>
        /// Always reports this step as the last one.
        /// </summary>
        public override bool IsLast()
        {
            return true;
        }

        /// <summary>
        /// Detaches the event handlers so that the provider and context no longer call into this
        /// step after it is left.
        /// </summary>
        public override void UnInit()
        {
            UnassignEventHandlers();
        }

        #region localize

        /// <summary>
        /// Sets the captions from the resource manager; the "$" texts from InitializeComponent are
        /// replaced here. Initialize calls it again, so the texts follow any culture change made in
        /// the meantime.
        /// </summary>
        public void Localize()
        {
            groupTransfer.Text = ProtocolManagerContext.RM.GetString("steps.StepDataTransfer.caption");
            this.uiButtonExportGridRows.Text =
                ProtocolManagerContext.RM.GetString("steps.StepDataTransfer.export");

            switch (ProtocolManagerContext.CurrentOperation.OpCode)
            {
                case OperationType.GetInfo:
                    {
                        ProtocolManagerContext.RM.GetString("gen.getInfo");
                        break;
                    }
                case OperationType.FirmwareUpdateBM:
                case OperationType.FirmwareUpdateWM:
                    {
                        ProtocolManagerContext.RM.GetString("gen.updFw");
                        break;
                    }
                case OperationType.DownloadConfiguration:
                    {
                        ProtocolManagerContext.RM.GetString("gen.upload");
                        break;
                    }
                case OperationType.DownloadExtraConfiguration:
                    {
                        ProtocolManagerContext.RM.GetString("gen.downloadExtra");
                        break;
                    }
            }
            switch (ProtocolManagerContext.CurrentChannel)
            {
                case SupportedProtocol.RS232:
                    {
                        ProtocolManagerContext.RM.GetString("gen.serial");
                        break;
                    }
                case SupportedProtocol.USB:
                    {
                        ProtocolManagerContext.RM.GetString("gen.usb");
                        break;
                    }
                case SupportedProtocol.Ethernet:
                    {
                        ProtocolManagerContext.RM.GetString("gen.ethernet");
                        break;
                    }
            }

            this.radioButtonShort.Text = ProtocolManagerContext.RM.GetString("steps.StepDataTransfer.labelCompressedView");
            this.radioButtonDetailed.Text = ProtocolManagerContext.RM.GetString("steps.StepDataTransfer.labelDetailedView");
            this.uiButtonRetryFailedOperations.Text = ProtocolManagerContext.RM.GetString("steps.StepDataTransfer.uiButtonRetryFailedOperations");
        }

        #endregion localize
        #endregion methods

        #region event handlers

        /// <summary>
        /// The overloads without a flag pass true, so the result is also logged in the list; the
        /// overloads without a message pass an empty key and null args.
        /// </summary>
        private void DefaultEndOperation(
            OperationResult opResult)
        {
            DefaultEndOperation(
                true // viene aggiornata la lista delle operazioni
            , opResult, string.Empty, null);
        }

        private void DefaultEndOperation(
            OperationResult opResult, string msgCode, string[] msgArgs)
        {
            DefaultEndOperation(
                true // viene aggiornata la lista delle operazioni
                , opResult, msgCode, msgArgs);
        }

        private void DefaultEndOperation(bool updateOperationList,
            OperationResult opResult)
        {
            DefaultEndOperation(updateOperationList,
                opResult, string.Empty, null);
        }


        private void DefaultEndOperation(bool updateOperationList,
            OperationResult opResult, string msgCode, string[] msgArgs)
        {
            // Stays empty unless the result is OK without a message key, so OpResultMsg is only
            // set for the generic success message.
            string msgOk = string.Empty;
            switch (opResult)
            {
                // Skipped operations are logged with the "operationSkipped" key and the
                // description of CurrentOperation's code, which the caller has already set to the
                // skipped operation.
                case OperationResult.Skipped:
                    {
                        if (updateOperationList)
                            SafeUpdateList(CoreProviderProgressNotificationType.OperationSkipped, "operationSkipped",
                                new string[] { GetOperationDesc(ProtocolManagerContext.CurrentOperation.OpCode) });
                        break;
                    }
                case OperationResult.OK:
                    {
                        // Example: OK with an empty msgCode logs
                        // "operationSuccessful.genericMessage" and stores that key in OpResultMsg.
                        // OK with "x.y" logs "x.y" and leaves OpResultMsg empty.
                        if (string.IsNullOrEmpty(msgCode))
                        {
                            msgOk = "operationSuccessful.genericMessage";
                            msgCode = msgOk;
                        }
                        if (updateOperationList)
                            SafeUpdateList(CoreProviderProgressNotificationType.OperationSuccess, msgCode, msgArgs);
                        break;
                    }
                case OperationResult.KO:
                    {
                        if (updateOperationList)
                            SafeUpdateList(CoreProviderProgressNotificationType.OperationError, msgCode, msgArgs);
                        break;
                    }
                // NotExecuted adds no row, but the result is still recorded and the progress bar
                // is still reset below.
                case OperationResult.NotExecuted:
                    break;
                default:
                    // Any other enum value throws before CurrentOperation is updated.
                    throw new NotSupportedException("unknown operation result");
            }
            // Writes into the shared CurrentOperation, so this must run while CurrentOperation
            // still points at the operation that produced the result.
            ProtocolManagerContext.CurrentOperation.OpResult = opResult;
            ProtocolManagerContext.CurrentOperation.OpResultMsg = msgOk;

            // Resets the bar to 100 and clears the running flag for every handled result.
            EndOfOperation();
        }

        #region Export
        private void uiButtonExportGridRows_Click(Object sender, EventArgs e)
        {
            // Offers a save dialog with a ".log" default name and filter, then writes the list
            // contents to the chosen file. Cancelling writes nothing.
            saveFileDialog1.Title = this.uiButtonExportGridRows.Text;
            saveFileDialog1.FileName = "export.log";
            saveFileDialog1.Filter = ProtocolManagerContext.RM.GetString("logFiles", "(*.log)|*.log");
            saveFileDialog1.DefaultExt = "log";
            if (DialogResult.OK == saveFileDialog1.ShowDialog(this))
            {
                Utility.ProtocolManagerHelper.ExportPrpMessages(this.prpProtocolOperations, saveFileDialog1.FileName, new string[] { "" });
            }
        }
        #endregion Export
        #endregion event handlers

        #region Operation methods

        /// <summary>
        /// Order matters: handlers are removed and re-added so that repeated Initialize calls never
        /// double-subscribe. The list is cleared before the new run logs into it, and the texts are
        /// localized before the worker starts.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            UnassignEventHandlers();
            AssignEventHandlers();
            SafeResetList();
            Localize();
            StartCommunication();
        }

        private void StartCommunication()
        {
            StartCommunication(false);
        }

        /// <summary>
        /// With retryOnlyFailedOperations false, each device's temp folder is cleared and every
        /// device runs. With true, devices whose operations all succeeded are skipped, and every
        /// operation of the remaining devices is run again.
        /// </summary>
        private void StartCommunication(bool retryOnlyFailedOperations)
        {
            // The bar is reset before validation, so it is cleared even if the run does not start.
            ThreadSafetyHelper.SafeResetProgressBar(this, this.progressBar);
            if (!Validate())
                return;
            ThreadStart osThread = new ThreadStart(
                delegate
                {
                    try
                    {
                        // Group headers and footers are only written when more than one device is
                        // configured; a single device logs its rows without a group.
                        bool multiDevice = ProtocolManagerContext.MultiDevInfo.GetDeviceCount() > 1;
                        foreach (SingleDeviceInfo sDevInfo in ProtocolManagerContext.MultiDevInfo.DeviceInfos)
                        {
                            try
                            {
                                if (multiDevice)
                                    StartOperationGroup(ProtocolManagerContext.RM.GetString(
                                        "startOperationGroup"
                                        , ((EvolutedDevice)sDevInfo).GetIdentifier()));
                                
                                // CurrentDeviceInfo must be set before SetDeviceParams and before
                                // the operations run, because GetAllParams reads it back below.
                                ProtocolManagerContext.CurrentDeviceInfo = sDevInfo;
                                if (!retryOnlyFailedOperations)
                                    BTUtil.ClearFolder(((EvolutedDevice)sDevInfo).GetTempDir(ProtocolManagerContext.ProjectTmpFolder));
                                else if(sDevInfo.AllOperationsCompletedWithSuccess())
                                    continue;
                                
                                // Once an operation of this device fails, each later operation is
                                // marked Skipped except ResetResources, which still runs. Example:
                                // with operations [SetResources, GetInfo, ResetResources], a
                                // failed SetResources skips GetInfo and still runs ResetResources.
                                bool operationFailed = false;
                                ProtocolManagerContext.CurrentProtocolProvider.SetDeviceParams(sDevInfo);
                        
                                foreach (ProtocolOperationInfo opInfo in sDevInfo.Operations)
                                {
                                    // Set before any result is reported, because
                                    // DefaultEndOperation and GetOperationDesc read
                                    // CurrentOperation.
                                    ProtocolManagerContext.CurrentOperation = opInfo;
                                    if (operationFailed &&
                                        opInfo.OpCode != OperationType.ResetResources)
                                    {
                                        DefaultEndOperation(OperationResult.Skipped);
                                        continue;
                                    }

                                    // Pre-messages run outside the operation's try. A declined
                                    // CONFIRM throws a BTException that ends this device in the
                                    // per-device catch, without marking the operation KO.
                                    ManageUIMessages(opInfo, false);

                                    bool operationInitPrinted;
                                    // The "initOperation" row and the success row are suppressed
                                    // for SetResources and ResetResources; errors from them are
                                    // still logged because the KO path always updates the list.
                                    switch (opInfo.OpCode)
                                    {
                                        case OperationType.ResetResources:
                                        case OperationType.SetResources:                                        
                                            // nel caso dei FS, in questo punto il messaggio passa come "Inserimento file" che risulta fuorviante e 
                                            // non riflette l'operazione che sta avvenendo (Questo messaggio appare ora prima di tutto quando in realtà
                                            // si dovrebbe prima trasferire il file, invece che prima il resource manager e poi il protocol manager)
                                            operationInitPrinted = false;
                                            break;
                                        default:
                                            operationInitPrinted = true;
                                            break;
                                    }
                                    if (operationInitPrinted)
                                        SafeUpdateList(CoreProviderProgressNotificationType.OperationInit
                                                , "initOperation"
                                                , new string[] { GetOperationDesc(opInfo.OpCode) });
                                    try
                                    {
                                        // The running flag is set just before the provider call,
                                        // and the finally below clears it whether the call returns
                                        // or throws.
                                        ProtocolManagerContext.SetRunning(true);
                                        // Each case casts the provider to the interface for that
                                        // operation. A provider that lacks it throws
                                        // InvalidCastException, which is not a BTException, so it
                                        // reaches the per-device catch instead of marking the
                                        // operation KO.
                                        switch (opInfo.OpCode)
                                        {
                                            #region Operations
                                            case OperationType.DownloadExtraConfiguration :
                                                {                                    
                                                    ((IConfigurationManager)ProtocolManagerContext.CurrentProtocolProvider).DownloadCfg();                                    
                                                    break;
                                                }
                                            case OperationType.DownloadConfiguration :
                                                {                                    
                                                    ((IConfigurationManager)ProtocolManagerContext.CurrentProtocolProvider).UploadCfg();
                                                    break;
                                                }
                                            case OperationType.FirmwareUpdateWM :
                                                {
                                                    ((IFirmwareUpdaterWM)ProtocolManagerContext.CurrentProtocolProvider).FirmwareUpdateWorkingMode();
                                                    break;
                                                }
                                            case OperationType.FirmwareUpdateBM :
                                                {
                                                    ((IFirmwareUpdaterBM)ProtocolManagerContext.CurrentProtocolProvider).FirmwareUpdateBootloader();
                                                    break;
                                                }
                                            case OperationType.GetInfo:
                                                {
                                                    GetDeviceInfo();
                                                    break;
                                                }
                                            case OperationType.SetResources:
                                                {
                                                    ProtocolManagerContext.CurrentProtocolProvider.SetResources
                                                        (((FileBasedOperationInfo)opInfo).FileListTx);                                    
                                                    break;
                                                }
                                            case OperationType.ResetResources:
                                                {
                                                    ProtocolManagerContext.CurrentProtocolProvider.ResetResources();                                    
                                                    break;
                                                }
                                            case OperationType.GetAllParams:
                                                {
                                                    // The fetched parameters are wrapped in one
                                                    // EntityInfo and added to the first operation of the
                                                    // current device, which must be an
                                                    // EntitiesBasedOperationInfo.
                                                    object[] objs = ((ISupervisor)ProtocolManagerContext.CurrentProtocolProvider).GetAllDeviceParameters();
                                                    ((EntitiesBasedOperationInfo)ProtocolManagerContext.CurrentDeviceInfo.Operations[0]).Entities.Add(
                                                        new EntityInfo(new List<object>(objs)));                                    
                                                    break;
                                                }
                                            default :
                                                // An unknown operation code also escapes to the
                                                // per-device catch, so the remaining operations of
                                                // that device do not run.
                                                throw new NotImplementedException(string.Format("operation not supported: {0}", opInfo.OpCode));
                                            #endregion Operations
                                        }
                                        // Passing operationInitPrinted keeps the success row off
                                        // the list for the two resource operations, matching the
                                        // suppressed init row.
                                        DefaultEndOperation(operationInitPrinted, OperationResult.OK);
                                    }
                                    catch (BTException ex)
                                    {
                                        // The error key is "err." followed by the enum member name
                                        // that ErrorCode maps to in the exception's ErrorEnumType;
                                        // parsing ignores case. The args are converted to strings
                                        // for the message format.
                                        Type te = typeof(ProtocolManagerErrorCodes);
                                        te = ex.ErrorEnumType;
                                        // an error that names no enum of codes is shown with its message
                                        string errorCode = te == null ? ex.Message : "err." + (Enum)Enum.Parse(te, ex.ErrorCode.ToString(), true);
                                        DefaultEndOperation(OperationResult.KO, errorCode, Array.ConvertAll(ex.Args, Convert.ToString));
                                        // Makes the next operations of this device be skipped,
                                        // except ResetResources.
                                        operationFailed = true;
                                    }
                                    finally
                                    {
                                        ProtocolManagerContext.SetRunning(false);
                                    }
                                    // File-based operations may ask for a pause afterwards, in
                                    // milliseconds. The worker sleeps with the bar in marquee
                                    // style and the running flag set. A value of zero or less
                                    // means no pause.
                                    if (opInfo is FileBasedOperationInfo)
                                    {
                                        int ttw = ((FileBasedOperationInfo)opInfo).TimeToWaitAfterOperation;
                                        if (ttw > 0)
                                        {
                                            ProtocolManagerContext.SetRunning(true);
                                            ThreadSafetyHelper.SafeChangeProgressBarStyle(
                                                this
                                                , progressBar
                                                , ProgressBarStyle.Marquee);
                                            Thread.Sleep(ttw);
                                            ProtocolManagerContext.SetRunning(false);
                                        }
                                    }
                                    // Post-messages run after the result and any pause. A declined
                                    // CONFIRM here also leaves through the per-device catch.
                                    ManageUIMessages(opInfo, true);
                                } // foreach (ProtocolOperationInfo opInfo in sDevInfo.Operations)
                            } // try
                            catch (Exception x)
                            {
                                // Se si sta lavorando su più device è lecito che non fallisca l'intera operazione non appena c'è 
                                // un'anomalia su di uno. In questo caso si va col successivo.
                                if (InvokeRequired)
                                    Invoke((MethodInvoker)(
                                            () => ShowError(x)));
                                else ShowError(x);                            
                            }
                            finally
                            {
                                // The group footer is written even when the device ended with an
                                // exception, so every header written above has a matching footer.
                                if (multiDevice)
                                    EndOperationGroup(ProtocolManagerContext.RM.GetString("endOperationGroup"
                                        , ((EvolutedDevice)sDevInfo).GetIdentifier()));
                            }
                        } // foreach (SingleDeviceInfo sDevInfo in ProtocolManagerContext.MultiDevInfo.DeviceInfos)

                        // After all devices, the retry button is enabled only if the overall flow
                        // did not complete correctly. The call is marshalled because the button
                        // belongs to the UI thread.
                        if (InvokeRequired)
                            Invoke((MethodInvoker)SetRetryButtonStatus);
                        else
                            SetRetryButtonStatus();
                    }
                    catch (Exception x)
                    {
                        // Catches failures outside the per-device loop, such as errors while
                        // reading the device list, and shows them on the UI thread.
                        if (InvokeRequired)
                            Invoke((MethodInvoker)(() => ShowError(x)));
                        else ShowError(x);
                    }
                    return;
                });

            // Copying both cultures makes resource lookups on the worker thread use the same
            // language as the UI. The thread is a foreground thread, the default for new Thread,
            // so it keeps running until its loop finishes.
            Thread t = new Thread(osThread);
            t.CurrentCulture = Thread.CurrentThread.CurrentCulture;
            t.CurrentUICulture = Thread.CurrentThread.CurrentUICulture;
            t.Start();
        }

        /// <summary>
        /// Shows the pre-messages or post-messages of an operation in list order. INFO messages are
        /// only shown and their return value is ignored. A CONFIRM message that returns false
        /// throws a BTException with code -100 and the localized ErrorKey text, which stops the
        /// remaining messages. A null or empty list does nothing.
        /// </summary>
        private static void ManageUIMessages(ProtocolOperationInfo op, bool postMessages)
        {
            List<UserMessage> messages = postMessages ? op.PostMessages : op.PreMessages;
            if (messages == null || messages.Count == 0)
                return;
            foreach (UserMessage msg in messages)
            {
                switch (msg.MsgType)
                {
                    case MsgType.INFO:
                        ProtocolManagerContext.SendErrorLog(
                            msg.MsgKey,
                            "gen.msg.attention",
                            ProtocolManagerContext.ErrorType.ERR,
                            false);
                        break;
                    case MsgType.CONFIRM:
                        if (!ProtocolManagerContext.SendErrorLog(
                            msg.MsgKey,
                            "gen.msg.attention",
                            ProtocolManagerContext.ErrorType.WARN,
                            true))
                        {
                            throw new BTException(-100,
                                ProtocolManagerContext.RM.GetString(
                                msg.ErrorKey));
                        }
                        break;
                }
            }
        }


        private void SetRetryButtonStatus()
        {
            // Reads the completion state of all devices; the button stays enabled while any part
            // of the flow has not completed correctly.
            uiButtonRetryFailedOperations.Enabled = !ProtocolManagerContext.MultiDevInfo.OperationFlowCorrectlyCompleted();
        }


        private void ShowError(Exception ex)
        {
            // Turns the exception into a localized message, using the protocol error codes enum
            // for coded errors, logs it as an error row, and resets the progress bar.
            string msgOp = ErrorManager.GetErrorMessage(ex, ProtocolManagerContext.RM, typeof(ProtocolManagerErrorCodes));    
            SafeUpdateList(CoreProviderProgressNotificationType.OperationError, msgOp, null);
            this.EndOfOperation();
        }

        


        /// <summary>
        /// Converts the operation's files and then replaces FileToConvert with the list that
        /// ConvertConfiguration produced.
        /// </summary>
        private void StartConvertConfiguration(FileBasedOperationInfo op)
        {
            string convFileName = op.ConversionRulesFilePath;
            List<BTFileInfo> cfgFilesIn = op.FileToConvert;
            List<BTFileInfo> cfgFilesOut = new List<BTFileInfo>();
            ConvertConfiguration(convFileName, cfgFilesIn, out cfgFilesOut);
            op.FileToConvert = cfgFilesOut;
        }

        private void ConvertConfiguration(string convFileName, List<BTFileInfo> configurationFilesIn, out List<BTFileInfo> configurationFilesOut)
        {
            // The output starts as a new list holding the same file objects as the input. It is
            // returned as it is, whether or not a conversion runs or fails.
            configurationFilesOut = new List<BTFileInfo>();
            foreach (BTFileInfo file in configurationFilesIn)
            {
                configurationFilesOut.Add(file);
            }
            // Only the first XML file is converted. With no XML file the operation is ended as OK
            // without logging a conversion message.
            BTFileInfo iConfigXml = configurationFilesIn.FirstOrDefault(f => f.FileType == BTFileInfo.BTFileType.Xml);
            if (iConfigXml == null)
            {
                this.DefaultEndOperation(OperationResult.OK);
                return;
            }
            Converter c;
            try
            {
                c = new Converter();
                c.Init(iConfigXml.FullPath, ProtocolManagerContext.ProjectTmpFolder, convFileName, ProtocolManagerContext.RM);
                // il metodo Control restituisce True se c'è qualcosa da convertire. 
                if (c.Control())
                {
                    c.Convert();
                }
                else
                {
                    SafeUpdateList(CoreProviderProgressNotificationType.OperationMessage, "steps.StepDataTransfer.conversion.noNeedToConvert", null);
                }

            }
            catch (Exception ex)
            {
                // Any exception from Init, Control or Convert ends the operation as KO with the
                // exception message as the argument; the OK end below is not reached.
                DefaultEndOperation(OperationResult.KO,
                    "steps.StepDataTransfer.conversion.error",
                    new string[] { ex.Message });
                return;
            }
            DefaultEndOperation(OperationResult.OK);
        }

        /// <summary>
        /// Maps an operation code to its localized description. Both firmware update modes share
        /// one text, and codes not listed, such as GetAllParams, give an empty string.
        /// </summary>
        private string GetOperationDesc(OperationType operationType)
        {
            switch (operationType)
            {
                case OperationType.GetInfo:
                    return ProtocolManagerContext.RM.GetString("protocolOperation.desc.DeviceInfo");
                case OperationType.DownloadConfiguration:
                    return ProtocolManagerContext.RM.GetString("protocolOperation.desc.UploadConf");
                case OperationType.DownloadExtraConfiguration:
                    return ProtocolManagerContext.RM.GetString("protocolOperation.desc.DownloadConf");
                case OperationType.FirmwareUpdateBM:
                case OperationType.FirmwareUpdateWM:
                    return ProtocolManagerContext.RM.GetString("protocolOperation.desc.FirmwareUpdate");
                case OperationType.SetResources:
                    return ProtocolManagerContext.RM.GetString("protocolOperation.desc.SetResources");
                case OperationType.ResetResources:
                    return ProtocolManagerContext.RM.GetString("protocolOperation.desc.ResetResources");
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Delegates to the provider and always returns true; provider failures surface as
        /// exceptions.
        /// </summary>
        private bool GetDeviceInfo()
        {
            ProtocolManagerContext.CurrentProtocolProvider.GetDeviceInfo();
            return true;
        }
        

        /// <summary>
        /// Runs on whatever thread the provider raises it from; all UI changes go through
        /// ThreadSafetyHelper or SafeUpdateList. The message is localized first, so a bad key
        /// affects every notification type.
        /// </summary>
        private void protocolProvider_ReportProgress(
            CoreGUINotificationType operationType, int percentage,
            string msgCode, string[] msgArgs)
        {
            try
            {
                curPercentage = percentage;
                string arg = ProtocolManagerContext.RM.GetString(msgCode, msgArgs);

                curArg = arg;
                switch (operationType)
                {
                    case CoreGUINotificationType.CloseGUI:
                        {
                            SafeUpdateList(CoreProviderProgressNotificationType.OperationMessage,
                                msgCode, msgArgs);
                            break;
                        }
                    // Continue only moves the bar. Example: with prevPercentage 40, a report of 40
                    // is ignored, while 55 switches the bar to blocks, sets it to 55 and stores
                    // 55.
                    case CoreGUINotificationType.Continue:
                        {
                            // Invio notifica solo nel caso in cui ci sia una modifica
                            // nello stato dell'operazione in corso
                            if (curPercentage != prevPercentage)
                            {
                                ThreadSafetyHelper.SafeChangeProgressBarStyle(this, progressBar, ProgressBarStyle.Blocks);
                                ThreadSafetyHelper.SafeUpdateProgressBarValue(this, progressBar, percentage);
                                prevPercentage = curPercentage;
                            }
                            break;
                        }
                    // Like Continue, but a changed percentage also appends the provider message as
                    // a row. Messages with an unchanged percentage are not logged.
                    case CoreGUINotificationType.OperationProgressChanged:
                        {
                            // Invio notifica solo nel caso in cui ci sia una modifica
                            // nello stato dell'operazione in corso
                            if (curPercentage != prevPercentage)
                            {
                                ThreadSafetyHelper.SafeChangeProgressBarStyle(this, progressBar, ProgressBarStyle.Blocks);
                                ThreadSafetyHelper.SafeUpdateProgressBarValue(this, progressBar, percentage);
                                SafeUpdateList(CoreProviderProgressNotificationType.OperationMessage,
                                    msgCode, msgArgs);
                                prevPercentage = curPercentage;
                            }
                            break;
                        }
                    // Switches the bar to marquee for work whose progress cannot be measured; the
                    // percentage is recorded but not shown.
                    case CoreGUINotificationType.Processing:
                        {
                            ThreadSafetyHelper.SafeChangeProgressBarStyle(this, progressBar, ProgressBarStyle.Marquee);
                            break;
                        }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion

        /// <summary>
        /// Asks the provider to abort; the cast throws InvalidCastException if the provider does
        /// not implement ISupportOperationAbort.
        /// </summary>
        private void btnCancOperation_Click(object sender, EventArgs e)
        {
            ((ISupportOperationAbort)ProtocolManagerContext.CurrentProtocolProvider).CancelOperation();
        }

        /// <summary>
        /// Leaves the bar full in block style and clears the running flag; it is called after every
        /// result and after each shown error.
        /// </summary>
        private void EndOfOperation()
        {
            ThreadSafetyHelper.SafeResetProgressBar(this, this.progressBar);
            ThreadSafetyHelper.SafeChangeProgressBarStyle(this, progressBar, ProgressBarStyle.Blocks);
            ThreadSafetyHelper.SafeUpdateProgressBarValue(this, progressBar, 100);
            ProtocolManagerContext.SetRunning(false);
        }

        private void SafeResetList()
        {
            // When called from the worker thread, it re-invokes itself on the UI thread and
            // returns, so Clear always runs on the control's thread.
            if (this.prpProtocolOperations.InvokeRequired)
            {
                SafeResetListCallBack d = new SafeResetListCallBack(SafeResetList);
                this.Invoke(d);
                return;
            }
            this.prpProtocolOperations.Clear();
        }

        private void SafeUpdateList(CoreProviderProgressNotificationType type, string msgCode, string[] msgArgs)
        {
            // Resolves the key and args to text through the resource manager before the duplicate
            // check, so the check compares final texts.
            string text = ProtocolManagerContext.RM.GetString(msgCode, msgArgs);
            SafeUpdateList(type, text, true);
        }

        private void SafeUpdateList(CoreProviderProgressNotificationType type, string text, bool categorized)
        {
            // The check runs on the calling thread and again after marshalling. _oldText is only
            // written on the UI thread, after a row has actually been added.
            if (text == _oldText)
                return; //non bisogna ripetere le stesse istruzioni di log
            if (this.prpProtocolOperations.InvokeRequired)
            {
                SafeUpdateListCallBack d = new SafeUpdateListCallBack(SafeUpdateList);
                this.Invoke(d, new object[] { type, text, categorized });
                return;
            }
            // The notification type selects the row icon; categorized places the row under the
            // current operation group.
            prpProtocolOperations.AddOperation(
                GUIHelper.ConvertOperationEventCode2PrpIcon(type), text, categorized);
            _oldText = text;
        }              

        /// <summary>
        /// Opens a group in the list, on the UI thread, for the rows of one device;
        /// EndOperationGroup closes it. The worker calls them in pairs.
        /// </summary>
        private void StartOperationGroup(string text)
        {
            if (this.prpProtocolOperations.InvokeRequired)
            {
                SafeStartEndOpGroupCallBack d = new SafeStartEndOpGroupCallBack(StartOperationGroup);
                this.Invoke(d, new object[] { text });
                return;
            }
            prpProtocolOperations.StartOperationGroup(text);
        }

        private void EndOperationGroup(string text)
        {
            if (this.prpProtocolOperations.InvokeRequired)
            {
                SafeStartEndOpGroupCallBack d = new SafeStartEndOpGroupCallBack(EndOperationGroup);
                this.Invoke(d, new object[] { text });
                return;
            }
            prpProtocolOperations.EndOperationGroup(text);
        }

        #region IDisposable Membri di

        public override void Dispose()
        {
            // Unhooks the handlers before the grid is released so that later provider events do
            // not reach a disposed list.
            UnassignEventHandlers();
            if (this.prpProtocolOperations != null)
                this.prpProtocolOperations.Dispose();
        }

        #endregion

        private void radioButtonShort_CheckedChanged(object sender, EventArgs e)
        {
            // Redraws the list in compressed view. CheckedChanged also fires when a radio button
            // is unchecked.
            this.prpProtocolOperations.Redraw(PrpProtocolOperations.PrpView.Compressed);
        }

        private void radioButtonDetailed_CheckedChanged(object sender, EventArgs e)
        {
            this.prpProtocolOperations.Redraw(PrpProtocolOperations.PrpView.Detailed);
        }

        private void uiButtonRetryFailedOperations_Click(object sender, EventArgs e)
        {
            // Starts a new worker run that only processes devices with unsuccessful operations;
            // the list is not cleared first.
            StartCommunication(true);
        }

        #region InitializeComponent
        /// <summary>
        /// Builds the layout: the operation list sits above a three-row panel holding the progress
        /// bar, the view selector with the export button, and the retry button. Texts starting with
        /// "$" are replaced by Localize.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(StepDataTransfer));
            this.groupTransfer = new Janus.Windows.EditControls.UIGroupBox();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.uiButtonRetryFailedOperations = new Janus.Windows.EditControls.UIButton();
            this.tableLayoutPanelView = new System.Windows.Forms.TableLayoutPanel();
            this.radioButtonDetailed = new System.Windows.Forms.RadioButton();
            this.radioButtonShort = new System.Windows.Forms.RadioButton();
            this.uiButtonExportGridRows = new Janus.Windows.EditControls.UIButton();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.prpProtocolOperations = new CalraVia.GUI.CommonComponents.Grids.PropertyGrids.PrpProtocolOperations();
            this.saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.timer = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.groupTransfer)).BeginInit();
            this.groupTransfer.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.tableLayoutPanelView.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.prpProtocolOperations)).BeginInit();
            this.SuspendLayout();
            // 
            // groupTransfer
            // 
            this.groupTransfer.Controls.Add(this.tableLayoutPanel1);
            this.groupTransfer.Controls.Add(this.prpProtocolOperations);
            this.groupTransfer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.groupTransfer.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.groupTransfer.ForeColor = System.Drawing.SystemColors.Highlight;
            this.groupTransfer.Location = new System.Drawing.Point(0, 0);
            this.groupTransfer.Name = "groupTransfer";
            this.groupTransfer.Size = new System.Drawing.Size(594, 320);
            this.groupTransfer.TabIndex = 13;
            this.groupTransfer.Tag = "plugInForm/groupBox";
            this.groupTransfer.Text = "$Trasferimento dati";
            this.groupTransfer.VisualStyle = Janus.Windows.UI.Dock.PanelVisualStyle.Office2003;
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Bottom));
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65.60847F));
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 34.39153F));
            this.tableLayoutPanel1.Controls.Add(this.uiButtonRetryFailedOperations, 0, 2);
            this.tableLayoutPanel1.Controls.Add(this.tableLayoutPanelView, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.uiButtonExportGridRows, 1, 1);
            this.tableLayoutPanel1.Controls.Add(this.progressBar, 0, 0);
            this.tableLayoutPanel1.Location = new System.Drawing.Point(14, 205);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 3;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33334F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33334F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(567, 110);
            this.tableLayoutPanel1.TabIndex = 70;
            // 
            // uiButtonRetryFailedOperations
            // 
            this.tableLayoutPanel1.SetColumnSpan(this.uiButtonRetryFailedOperations, 2);
            this.uiButtonRetryFailedOperations.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uiButtonRetryFailedOperations.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.uiButtonRetryFailedOperations.Image = ((System.Drawing.Image)(resources.GetObject("uiButtonRetryFailedOperations.Image")));
            this.uiButtonRetryFailedOperations.Location = new System.Drawing.Point(5, 77);
            this.uiButtonRetryFailedOperations.Margin = new System.Windows.Forms.Padding(5);
            this.uiButtonRetryFailedOperations.Name = "uiButtonRetryFailedOperations";
            this.uiButtonRetryFailedOperations.Size = new System.Drawing.Size(557, 28);
            this.uiButtonRetryFailedOperations.TabIndex = 73;
            this.uiButtonRetryFailedOperations.Text = "$Retry failed operations";
            this.uiButtonRetryFailedOperations.Click += new System.EventHandler(this.uiButtonRetryFailedOperations_Click);
            // 
            // tableLayoutPanelView
            // 
            this.tableLayoutPanelView.ColumnCount = 2;
            this.tableLayoutPanelView.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40F));
            this.tableLayoutPanelView.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40F));
            this.tableLayoutPanelView.Controls.Add(this.radioButtonDetailed, 0, 0);
            this.tableLayoutPanelView.Controls.Add(this.radioButtonShort, 1, 0);
            this.tableLayoutPanelView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelView.Location = new System.Drawing.Point(3, 39);
            this.tableLayoutPanelView.Name = "tableLayoutPanelView";
            this.tableLayoutPanelView.RowCount = 1;
            this.tableLayoutPanelView.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelView.Size = new System.Drawing.Size(366, 30);
            this.tableLayoutPanelView.TabIndex = 72;
            // 
            // radioButtonDetailed
            // 
            this.radioButtonDetailed.AutoSize = true;
            this.radioButtonDetailed.Checked = true;
            this.radioButtonDetailed.Dock = System.Windows.Forms.DockStyle.Fill;
            this.radioButtonDetailed.Font = new System.Drawing.Font("Tahoma", 8.25F);
            this.radioButtonDetailed.Image = ((System.Drawing.Image)(resources.GetObject("radioButtonDetailed.Image")));
            this.radioButtonDetailed.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.radioButtonDetailed.Location = new System.Drawing.Point(3, 3);
            this.radioButtonDetailed.Name = "radioButtonDetailed";
            this.radioButtonDetailed.Size = new System.Drawing.Size(177, 24);
            this.radioButtonDetailed.TabIndex = 0;
            this.radioButtonDetailed.TabStop = true;
            this.radioButtonDetailed.Text = "$Full detail view";
            this.radioButtonDetailed.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.radioButtonDetailed.UseVisualStyleBackColor = true;
            this.radioButtonDetailed.CheckedChanged += new System.EventHandler(this.radioButtonDetailed_CheckedChanged);
            // 
            // radioButtonShort
            // 
            this.radioButtonShort.AutoSize = true;
            this.radioButtonShort.Dock = System.Windows.Forms.DockStyle.Fill;
            this.radioButtonShort.Font = new System.Drawing.Font("Tahoma", 8.25F);
            this.radioButtonShort.Image = ((System.Drawing.Image)(resources.GetObject("radioButtonShort.Image")));
            this.radioButtonShort.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.radioButtonShort.Location = new System.Drawing.Point(186, 3);
            this.radioButtonShort.Name = "radioButtonShort";
            this.radioButtonShort.Size = new System.Drawing.Size(177, 24);
            this.radioButtonShort.TabIndex = 1;
            this.radioButtonShort.Text = "$Compressed view";
            this.radioButtonShort.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.radioButtonShort.UseVisualStyleBackColor = true;
            this.radioButtonShort.CheckedChanged += new System.EventHandler(this.radioButtonShort_CheckedChanged);
            // 
            // uiButtonExportGridRows
            // 
            this.uiButtonExportGridRows.Dock = System.Windows.Forms.DockStyle.Fill;
            this.uiButtonExportGridRows.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.uiButtonExportGridRows.Image = ((System.Drawing.Image)(resources.GetObject("uiButtonExportGridRows.Image")));
            this.uiButtonExportGridRows.Location = new System.Drawing.Point(377, 41);
            this.uiButtonExportGridRows.Margin = new System.Windows.Forms.Padding(5);
            this.uiButtonExportGridRows.Name = "uiButtonExportGridRows";
            this.uiButtonExportGridRows.Size = new System.Drawing.Size(185, 26);
            this.uiButtonExportGridRows.TabIndex = 62;
            this.uiButtonExportGridRows.Text = "$Export to file...";
            this.uiButtonExportGridRows.Click += new System.EventHandler(this.uiButtonExportGridRows_Click);
            // 
            // progressBar
            // 
            this.tableLayoutPanel1.SetColumnSpan(this.progressBar, 2);
            this.progressBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.progressBar.Location = new System.Drawing.Point(5, 5);
            this.progressBar.Margin = new System.Windows.Forms.Padding(5);
            this.progressBar.MarqueeAnimationSpeed = 35;
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(557, 26);
            this.progressBar.Step = 40;
            this.progressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.progressBar.TabIndex = 67;
            this.progressBar.Value = 39;
            // 
            // prpProtocolOperations
            // 
            this.prpProtocolOperations.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
            this.prpProtocolOperations.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.prpProtocolOperations.Categorized = false;
            this.prpProtocolOperations.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.prpProtocolOperations.GridBackColor = System.Drawing.Color.WhiteSmoke;
            this.prpProtocolOperations.GridColor = System.Drawing.Color.CornflowerBlue;
            this.prpProtocolOperations.HighlightedTextColor = System.Drawing.Color.Black;
            this.prpProtocolOperations.LabelColumnWidthRatio = 0.3918918918918919D;
            this.prpProtocolOperations.LeftColumnWidth = 0;
            this.prpProtocolOperations.Location = new System.Drawing.Point(19, 18);
            this.prpProtocolOperations.Margin = new System.Windows.Forms.Padding(0, 0, 10, 6);
            this.prpProtocolOperations.Name = "prpProtocolOperations";
            this.prpProtocolOperations.PropertyLabelBackColor = System.Drawing.Color.WhiteSmoke;
            this.prpProtocolOperations.PropertyValueBackColor = System.Drawing.Color.WhiteSmoke;
            this.prpProtocolOperations.PropertyVerticalMargin = 3;
            this.prpProtocolOperations.ReadOnlyVisual = VisualHint.SmartPropertyGrid.PropertyGrid.ReadOnlyVisuals.JustTextGrayed;
            this.prpProtocolOperations.SelectedBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(195)))), ((int)(((byte)(218)))), ((int)(((byte)(249)))));
            this.prpProtocolOperations.SelectedNotFocusedBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(195)))), ((int)(((byte)(218)))), ((int)(((byte)(249)))));
            this.prpProtocolOperations.Size = new System.Drawing.Size(557, 181);
            this.prpProtocolOperations.TabIndex = 63;
            this.prpProtocolOperations.Text = "prpProtocolOperations1";
            this.prpProtocolOperations.ToolTipMode = VisualHint.SmartPropertyGrid.PropertyGrid.ToolTipModes.Both;
            // 
            // StepDataTransfer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.groupTransfer);
            this.Name = "StepDataTransfer";
            this.Size = new System.Drawing.Size(594, 320);
            ((System.ComponentModel.ISupportInitialize)(this.groupTransfer)).EndInit();
            this.groupTransfer.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanelView.ResumeLayout(false);
            this.tableLayoutPanelView.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.prpProtocolOperations)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion InitializeComponent        
    }
}
