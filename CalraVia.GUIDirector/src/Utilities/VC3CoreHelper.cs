/*
 * Keeps one lazily created helper that loads the VC3Core assembly by reflection, forwards GUI
 * operations to its Execute method, and turns its JSON callbacks into EventNotified, progress and
 * connection-state events. Execute picks a per-operation timeout, builds a commandKey and a JSON
 * parameter string with one of the Get…Commands builders, selects the database connector, then
 * invokes VC3Core while a DispatcherTimer watches for silence. Callbacks arrive through
 * _vc3Core_notifyEvent, which restarts that timer and hands the JSON to VC3CoreNotifyEventImpl.
 * Callbacks that land while the Execute call has not yet returned are queued in _eventList and
 * replayed after it returns. The fields _currentOperation, _currentSubOperation and _currentDevice
 * are shared by all these paths, so events are labelled with whatever Execute last stored there. A
 * timer tick clears the current operation; late callbacks after that are still reported but no
 * longer update the connection state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Threading;
using CyneVex;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIMasterCommon;
using CalraVia.PlantDatabaseManager;
using CalraVia.VC3Util.Command.Operation;
using CalraVia.VC3Util.Command.Util;
using Newtonsoft.Json;

namespace CalraVia.GUIDirector.Utilities
{
    /// <summary>
    /// questa classe mantiene un'istanza della comp. VC3Core e ne gestisce l'interazione
    /// </summary>
    class VC3CoreHelper
    {
        //timeout (in secondi) delle singole operazioni
        private const int _connectTimeout = 20;
        private const int _disconnectTimeout = 20;
        /// <summary>
        /// Execute loads each interval into _tmr, and every callback restarts the timer, so the
        /// interval bounds the silence between callbacks rather than the whole operation; a
        /// diagnosis that keeps reporting can run longer than 620 seconds.
        /// </summary>
        private const int _diagnosisTimeout = 620;
        private const int _sendConfigTimeout = 620;
        private const int _diagnosisByButtonTimeout = 620;
        private const int _sendConfigByButtonTimeout = 620;
        private const int _scanTimeout = 40;
        private const int _abortTimeout = 20;
        private const int _testActuatorTimeout = 20;
        private const int _testChannelTimeout = 20;

        /// <summary>
        /// eventi che VC3CoreHelper notifica (alla GUIDirector)
        /// </summary>
        #region Event handling
        public event VC3ExecuteStartedEventHandler ExecuteStarted;
        /// <summary>
        /// Every raise goes through NotifyEvent, which adds the current operation and device to the
        /// flags that describe the event.
        /// </summary>
        public event VC3EventHandler EventNotified;
        public event VC3ConnectionStateChangedEventHandler ConnectionStateChanged;
        /// <summary>
        /// Raised from VC3CoreNotifyEventImpl when a callback carries a CONTEXT_CODE of IDT, ZT, DN
        /// or ZN, with the callback's CONTEXT_VALUE as the value.
        /// </summary>
        public event VC3ProgressEventHandler ProgressEventNotified;
        /// <summary>
        /// Raised at the start of every Execute except an abort; it receives false for connect,
        /// disconnect and testChannel, and true for every other operation.
        /// </summary>
        public event VC3ForceSaveRequestedEventHandler ForceSaveRequested;
        #endregion

        /// <summary>
        /// eventi di VC3Core a cui VC3CoreHelper è registrata
        /// </summary>
        #region Private events to VC3Core
        private void AssignEventHandlers()
        {
            // Relies on _eventInfo and _eventHandler, which the constructor builds by reflection
            // just before calling this.
            _eventInfo.AddEventHandler(_vc3Core, _eventHandler);
        }

        private void UnassignEventHandlers()
        {
            _eventInfo.RemoveEventHandler(_vc3Core, _eventHandler);
        }
        #endregion

        /// <summary>
        /// Static, while the reflection members below belong to the instance; ReleaseInstance nulls
        /// it together with _instance, so the next GetInstance creates and initialises a fresh
        /// VC3Core object.
        /// </summary>
        private static object _vc3Core = null;
        /// <summary>
        /// A delegate of notifyEvent's handler type that points at _vc3Core_notifyEvent on this
        /// helper; the same object is used to attach and to detach the handler.
        /// </summary>
        private readonly Delegate _eventHandler = null;
        private readonly EventInfo _eventInfo = null;
        /// <summary>
        /// Every VC3Core call goes through this Type, with member names given as strings: Init,
        /// Execute, the DataSource property and the notifyEvent event.
        /// </summary>
        private readonly Type _vc3CoreType = null;

        /// <summary>
        /// singleton 
        /// </summary>
        #region Instance - Constructor - Disposer
        private static readonly object _lockObj = new object();
        private static VC3CoreHelper _instance;
        /// <summary>
        /// Holds raw JSON callbacks that arrive while _isExecuteRunning is true; Execute clears it
        /// at the start, then replays and clears it after VC3Core.Execute returns.
        /// </summary>
        private List<string> _eventList = new List<string>();
        /// <summary>
        /// The no-callback watchdog. Execute sets its Interval per operation and starts it, every
        /// callback restarts it, and an endExecute or error reply stops it; if it ever ticks,
        /// _tmr_Tick reports the silence. As a DispatcherTimer it ticks on the dispatcher of the
        /// thread that created the helper.
        /// </summary>
        private DispatcherTimer _tmr = new DispatcherTimer();
        /// <summary>
        /// Read once when the helper is built; when true, Execute never calls VC3Core, and the
        /// timer tick then reports the operation as finished.
        /// </summary>
        private readonly bool _isSimulation = AppAttributes.IsSimulation;

        /// <summary>
        /// Reachable only through GetInstance. The order matters: the log file and tick handler are
        /// set up first, then the assembly is loaded and the VC3Core object created, then the
        /// notifyEvent handler is attached, and only then is Init called. Any callback raised
        /// during Init therefore already reaches this helper.
        /// </summary>
        private VC3CoreHelper()
        {
            LogHelper.CreateVC3CoreLogFile();
            _tmr.Tick += new EventHandler(_tmr_Tick);

            // The executable's folder with a trailing backslash; it is both the place the VC3Core
            // DLL is loaded from and the first argument passed to Init.
            string assemblyPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + @"\";
            string commandFilesDirectory = AppFolderManager.GetFolder(FolderTypes.Commands);

            // The loaded assembly is used only through reflection, by type and member names given
            // as strings, so a missing DLL or a renamed type makes this constructor, and therefore
            // GetInstance, throw.
            System.Reflection.Assembly a = System.Reflection.Assembly.LoadFile(System.IO.Path.Combine(assemblyPath, "CalraVia.VC3Core.dll"));
            _vc3CoreType = a.GetType("CalraVia.VC3Core.VC3Core");
            // Passing true lets Activator use a non-public parameterless constructor.
            _vc3Core = Activator.CreateInstance(_vc3CoreType, true);

            //effettua il binding con l'evento di VC3Core
            var vc3CoreEventHandlerLambda = typeof(VC3CoreHelper).GetMethod("_vc3Core_notifyEvent", BindingFlags.NonPublic | BindingFlags.Instance);
            // The handler method is looked up by its name as a string. Renaming
            // _vc3Core_notifyEvent, or changing its signature so it no longer matches
            // notifyEvent's delegate type, breaks the binding at runtime, when CreateDelegate
            // throws.
            _eventInfo = _vc3CoreType.GetEvent("notifyEvent");
            _eventHandler = Delegate.CreateDelegate(_eventInfo.EventHandlerType, this, vc3CoreEventHandlerLambda);
            AssignEventHandlers();

            //passo al metodo init di VC3Core la cartella dove prelevare i file .str
            _vc3CoreType.InvokeMember("Init", BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.Instance, null, _vc3Core, new object[] { assemblyPath, commandFilesDirectory });

            LogManager.VC3CoreLogger.Log("[VC3CoreHelper]: VC3CoreHelper succesfully initialized !");
        }

        /// <summary>
        /// retrieves the singleton instance
        /// </summary>
        /// <returns></returns>
        public static VC3CoreHelper GetInstance()
        {
            // The lock makes concurrent first calls create only one helper; later calls return the
            // cached instance.
            lock (_lockObj)
                return _instance ?? (_instance = new VC3CoreHelper());
        }

        //metodo di disinizializzazione di VC3Core, da utilizzare quando si chiude la GUIDirector
        public void ReleaseInstance()
        {
            // Detaches the callback before dropping the references, so the old VC3Core object no
            // longer calls into this helper; the next GetInstance builds a new helper and runs
            // Init again.
            UnassignEventHandlers();
            _vc3Core = null;
            _instance = null;
        }
        #endregion

        /// <summary>
        /// Fires only when no callback restarted the watchdog within the interval. In simulation
        /// this is the normal end of an operation, reported as a VC3Core callback with isEndExecute
        /// set. Otherwise it is reported as an error with isNoCallback set, and the message carries
        /// the interval in seconds, for example 40 for a scan.
        /// </summary>
        private void _tmr_Tick(object sender, EventArgs e)
        {
            StopTimer();

            if (_isSimulation)
                NotifyEvent(Severity.Info, true, true, false, false, false, "[VC3CoreHelper][_tmr_Tick]", "SIMUL callback received");
            else
                NotifyEvent(Severity.Error, false, false, false, true, false, "[VC3CoreHelper][_tmr_Tick]", string.Format("VC3Core has not answered after {0} seconds!", _tmr.Interval.TotalSeconds));

            // Clearing the operation makes VC3CoreNotifyEventImpl treat later callbacks as late:
            // they are still forwarded, but a warning follows and connection state is not touched.
            _currentOperation = string.Empty;
            _currentSubOperation = string.Empty;
        }

        private void StopTimer()
        {
            _tmr.Stop();
            LogManager.VC3CoreLogger.Log(string.Format("[VC3CoreHelper][Execute] 'no callback timer' stopped"));
        }

        /// <summary>
        /// Stop followed by Start restarts the countdown from zero with the current Interval, so
        /// the timeout measures the gap since the last callback.
        /// </summary>
        private void RepeatTimer()
        {
            _tmr.Stop();
            _tmr.Start();
            LogManager.VC3CoreLogger.Log(string.Format("[VC3CoreHelper][Execute] 'no callback timer' repeated"));
        }

        private void StartTimer()
        {
            _tmr.Start();
            LogManager.VC3CoreLogger.Log(string.Format("[VC3CoreHelper][Execute] 'no callback timer' started, time set: {0} seconds", _tmr.Interval.TotalSeconds));
        }

        /// <summary>
        /// Set by Execute for every operation except abort, so during an abort it still names the
        /// operation being aborted; a timer tick clears it to empty. It labels every EventNotified
        /// and decides what ManagePlantConnectionStates does.
        /// </summary>
        private string _currentOperation;
        /// <summary>
        /// Reset to empty by each non-abort Execute and set to "abort" by an abort request; this is
        /// how VC3CoreNotifyEventImpl recognises the endExecute of an abort.
        /// </summary>
        private string _currentSubOperation;

        /// <summary>
        /// <para> metodo che effettuerà, invocando VC3Core, l'operazione specificata dal parametro operation:</para>
        /// <para> - Connect: connessione al plant configurato, </para> 
        /// <para> - Disconnect: disconnessione dal plant corrente (se connesso) </para> 
        /// <para> - Diagnosis/SendConfig/DiagnosisByButton/SendConfigByButton: effettua l'operazione di diagnosi e configurazione </para>
        /// <para> - scan: scansiona il plant corrente (se connesso) </para>
        /// <para> - testActuator: test degli attuatori di un device </para>
        /// <para> - testChannel: mette in grado il plant di testare uno dei canali </para>
        /// </summary>
        /// <param name="operation">stringa che specifica l'operazione da lanciare tra quelle precedentemente elencate</param>
        /// <param name="device">device che si applica ad alcune operazioni come Diagnosis, SendConfig, ecc..</param>
        public void Execute(string operation, List<string> operationVar, BTDevice device)
        {
            // Per-run state is reset first, so the progress flag and queued callbacks from an
            // earlier operation do not carry over into this one.
            _ztReceived = false;
            _eventList.Clear();

            string opVar = string.Empty;
            if (operationVar != null)
                foreach (var ov in operationVar)
                {
                    opVar += ov + " | ";
                }

            LogManager.VC3CoreLogger.Log(string.Format("\n[VC3CoreHelper][Execute]\noperation: {0}\noperationVar: {1}\ndevice: {2}",
                                                        operation, opVar, device == null ? "N/A" : device.Code));

            // The previous run's watchdog is stopped before a new interval is chosen; for an abort
            // this also stops the timer of the operation being aborted until the abort's own timer
            // starts.
            StopTimer();

            // An abort keeps _currentOperation and _currentDevice from the running operation and
            // raises no ForceSaveRequested; every other operation replaces both.
            if (operation != "abort")
            {
                _currentOperation = operation;
                _currentSubOperation = string.Empty;
                _currentDevice = device;
                if (ForceSaveRequested != null)
                    ForceSaveRequested(!(operation == "connect" || operation == "disconnect" || operation == "testChannel"));
            }
            else
                _currentSubOperation = "abort";

            //attengo i parametri per la singola operazione
            Dictionary<string, object> commandParameters = null;

            // Worked case: Execute("scan", vars, null) takes the switch, sets a 40 s interval,
            // builds the scan command from vars and, below, selects the secondary database
            // connector. Execute("abort", null, null) instead takes this branch with a 20 s
            // interval.
            if (_currentSubOperation == "abort")
            {
                _tmr.Interval = new TimeSpan(0, 0, _abortTimeout);
                LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetAbortCommands()...");
                commandParameters = GetAbortCommands();
            }
            else
                switch (operation)
                {
                    case "connect":
                        _tmr.Interval = new TimeSpan(0, 0, _connectTimeout);
                        LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetConnectCommands()...");
                        // With a device, IP and port come from the device's BTConfs; without one,
                        // operationVar must hold IP, port and password at indexes 2, 3 and 4.
                        commandParameters = device == null ? GetConnectCommands(operationVar) : GetConnectCommands(device);
                        break;
                    case "disconnect":
                        _tmr.Interval = new TimeSpan(0, 0, _disconnectTimeout);
                        LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetDisconnectCommands()...");
                        commandParameters = GetDisconnectCommands();
                        break;
                    case "diagnosis":
                        _tmr.Interval = new TimeSpan(0, 0, _diagnosisTimeout);
                        LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetDiagnosisCommands()...");
                        commandParameters = GetDiagnosisCommands(device);
                        // A null from the builder means the device's configuration mode or AID
                        // failed the checks in GetDiagnosisCommands. An error event with
                        // isEndExecute set is raised and VC3Core is never called, so no timer is
                        // started and ExecuteStarted is not raised.
                        if (commandParameters == null)
                        {
                            NotifyEvent(Severity.Error, false, true, false, false, false, "[VC3CoreHelper][Execute]", "Device not configured correctly, aborting Diagnosis!");
                            return;
                        }
                        break;
                    case "sendConfig":
                        _tmr.Interval = new TimeSpan(0, 0, _sendConfigTimeout);
                        LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetSendConfigCommands()...");
                        commandParameters = GetSendConfigCommands(device);
                        if (commandParameters == null)
                        {
                            NotifyEvent(Severity.Error, false, true, false, false, false, "[VC3CoreHelper][Execute]", "Device not configured correctly, aborting SendConfig!");
                            return;
                        }
                        break;
                    case "diagnosisByButton":
                        _tmr.Interval = new TimeSpan(0, 0, _diagnosisByButtonTimeout);
                        LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetDiagnosisByButtonCommands()...");
                        commandParameters = GetDiagnosisByButtonCommands(device);
                        break;
                    case "sendConfigByButton":
                        // A device in mode NONE is only logged, and Execute returns with no event
                        // and no timer; ForceSaveRequested has already been raised at this point.
                        if (device.ConfigMode == ConfigModeEnum.NONE)
                        {
                            LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] device is in physical configuration, aborting SendConfig!");
                            return;
                        }
                        else
                        {
                            _tmr.Interval = new TimeSpan(0, 0, _sendConfigByButtonTimeout);
                            LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetSendConfigByButtonCommands()...");
                            commandParameters = GetSendConfigByButtonCommands(device);
                        }
                        break;
                    case "scan":
                        _tmr.Interval = new TimeSpan(0, 0, _scanTimeout);
                        LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetScanCommands()...");
                        commandParameters = GetScanCommands(operationVar);
                        break;
                    case "testActuator":
                        _tmr.Interval = new TimeSpan(0, 0, _testActuatorTimeout);
                        LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetTestActuatorCommands()...");
                        commandParameters = GetTestActuatorCommands(device);
                        break;
                    case "testChannel":
                        _tmr.Interval = new TimeSpan(0, 0, _testChannelTimeout);
                        LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] calling GetTestChannelCommands()...");
                        commandParameters = GetTestChannelCommands();
                        break;
                    default:
                        LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] NotImplementedException !");
                        // Any other operation name throws, and the fields set above keep that
                        // name.
                        throw new NotImplementedException();
                }

            // Scan uses the secondary connector; every other operation, abort included, uses the
            // main one. It is set before the Execute call so DataSource holds the connector for
            // this operation.
            SetDatabaseManager(operation == "scan");

            //dati per l'invocazione del metodo
            object[] arguments = new[] { commandParameters["commandKey"], commandParameters["parameters"], string.Empty, string.Empty };

            // VC3Core receives commandKey, the JSON parameter string and two empty strings. After
            // the call, the reply is read from the fourth slot, which reflection writes back into
            // the array when that parameter is passed by reference. ExecuteStarted receives
            // _currentOperation, which for an abort is the aborted operation's name.
            if (ExecuteStarted != null)
            {
                ExecuteStarted(_currentOperation);

                LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] ExecuteStarted event called");
            }

            // In simulation VC3Core is never invoked: an Info event is raised, and the watchdog
            // starts with a short interval that replaces the timeout chosen above.
            if (_isSimulation)
            {
                NotifyEvent(Severity.Info, false, false, false, false, false, "[VC3CoreHelper][Execute]", "SIMUL Extecute() starting...");
                // TimeSpan(days, hours, minutes, seconds, milliseconds): a simulated operation
                // ends after 5 s and a simulated abort after 200 ms, when _tmr_Tick reports it as
                // finished.
                _tmr.Interval = new TimeSpan(0, 0, 0, operation == "abort" ? 0 : 5, operation == "abort" ? 200 : 0);
                StartTimer();
            }
            else
            {
                NotifyEvent(Severity.Info, false, false, false, false, false, "[VC3CoreHelper][Execute]", string.Format("Calling VC3Core EXECUTE method (commandKey:{0} - parameters:{1})...", arguments[0], arguments[1]));
                StartTimer();
                // Set just before the call and cleared after it returns; in between, callbacks are
                // queued in _eventList instead of being forwarded.
                _isExecuteRunning = true;
                try
                {
                    // Bound by name and argument count at runtime, so a change to VC3Core's
                    // Execute signature fails here rather than at compile time.
                    _vc3CoreType.InvokeMember("Execute", BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.Instance, null, _vc3Core, arguments);
                }
                catch (Exception ex)
                {
                    // The failure is logged, reported to listeners as a finished operation with an
                    // error, and rethrown to the caller.
                    LogManager.VC3CoreLogger.Log("[VC3CoreHelper][Execute] VC3Core.Execute() FAILED! exception: " + ex.Message);
                    NotifyEvent(Severity.Error, false, true, false, false, false, "[VC3CoreHelper][Execute]", "VC3Core EXECUTE method failed!");
                    throw;
                }
            }

            _isExecuteRunning = false;
            NotifyEvent(Severity.Info, false, false, false, false, false, "[VC3CoreHelper][Execute]", string.Format("VC3Core EXECUTE method returned: {0}", _isSimulation ? "SIMUL" : arguments[3]));

            // The reply is parsed as a flat string-to-string JSON object; the as-cast leaves
            // receivedDict null if no dictionary results, and then no status check is made.
            var receivedDict = JsonConvert.DeserializeObject((string)arguments[3], typeof(Dictionary<string, string>)) as Dictionary<string, string>;
            // A reply such as {"STATUS":"error","DESC":"..."} ends the operation at once: DESC is
            // reported as an error callback with isEndExecute set, and the watchdog is stopped so
            // it does not later report silence.
            if (receivedDict != null && receivedDict.ContainsKey("STATUS") && receivedDict["STATUS"] == "error")
            {
                NotifyEvent(Severity.Error, true, true, false, false, false, "[VC3CoreHelper][Execute]", receivedDict["DESC"]);
                StopTimer();
            }

            // Callbacks queued during the call are replayed in arrival order with
            // isManagingDelayed true, so they are forwarded instead of queued again; the list is
            // copied first and cleared afterwards.
            if (_eventList.Count > 0)
                lock (this)
                {
                    NotifyEvent(Severity.Info, false, false, false, false, false, "[VC3CoreHelper][Execute]", "Managing delayed callbacks...");
                    List<string> evList = new List<string>();
                    evList.AddRange(_eventList);
                    foreach (string eventV in evList)
                    {
                        VC3CoreNotifyEventImpl(eventV, true);
                    }
                    _eventList.Clear();
                    NotifyEvent(Severity.Info, false, false, false, false, false, "[VC3CoreHelper][Execute]", "Delayed callbacks managed");
                }
        }

        /// <summary>
        /// The device passed to the last non-abort Execute; NotifyEvent attaches it to every
        /// EventNotified, and it is null when the caller passed none.
        /// </summary>
        BTDevice _currentDevice = null;
        bool _isExecuteRunning = false;

        /// <summary>
        /// Set once a ZT progress callback arrives during the current Execute; after that, DN
        /// progress events are raised with false as their last argument.
        /// </summary>
        bool _ztReceived = false;

        /// <summary>
        /// implementa la _eventHandler: quando un evento provviene da VC3Core (come appunto in questo caso: metodo._vc3Core_notifyEvent) questo
        /// metodo è quello che viene chiamato. questo metodo fa ripartire il timer e delega la gestione dell'evento al metodo
        /// VC3CoreNotifyEventImpl(..) che riceve come secondo parametro false: questo attributo serve poi al metodo VC3CoreNotifyEventImpl
        /// che lo utilizza per verificare se l'evento ricevuto è un evento diretto da VC3Core o un evento già ricevuto in precedenza
        /// che è stato preso dalla lista di avvisi pendenti (_eventList). un evento viene messo tra i pendenti se arriva mentre
        /// la variabile _isExecuteRunning è true, cioè mentre VC3Core sta ancora eseguendo il metodo Execute
        /// </summary>
        /// <param name="jsonEvent">l'evento che all'arrivo è popolato con un json </param>
        private void _vc3Core_notifyEvent(string jsonEvent)
        {
            // Every callback, even one that will only be queued, restarts the watchdog before any
            // parsing, so an operation that keeps reporting never times out.
            RepeatTimer();
            VC3CoreNotifyEventImpl(jsonEvent, false);
        }

        /// <summary>
        /// gestisce un evento ricevuto da VC3Core: ferma il timer a fine esecuzione, notifica l'avanzamento della scansione,
        /// accoda l'evento se VC3Core.Execute() non è ancora terminato, altrimenti lo notifica e aggiorna lo stato di connessione del plant
        /// </summary>
        /// <param name="jsonEvent">testo in json dell'evento</param>
        /// <param name="isManagingDelayed">se true allora l'evento arriva dalla lista degli eventi pendenti _eventList</param>
        private void VC3CoreNotifyEventImpl(string jsonEvent, bool isManagingDelayed)
        {
            LogManager.VC3CoreLogger.Log(string.Format("[VC3CoreHelper][VC3CoreNotifyEventImpl] VC3CoreNotifyEventImpl() entered - jsonEvent: {0}, _currentOperation: {1}, _currentSubOperation: {2}",
                jsonEvent, _currentOperation, _currentSubOperation));

            // The callback is read as a flat JSON object with string values; the flags below come
            // from its ACTION, DESC, ID_RT_Device and STATUS keys, each checked with ContainsKey
            // first.
            var received = JsonConvert.DeserializeObject(jsonEvent, typeof(Dictionary<string, string>)) as Dictionary<string, string>;
            bool isEndExecute = false;
            bool isActionRequired = false;
            bool isAbortOrError = false;

            // An endExecute action marks the operation's final callback; the watchdog is stopped
            // here even if the callback is then only queued.
            if (received.ContainsKey("ACTION") && received["ACTION"] == "endExecute")
            {
                isEndExecute = true;
                StopTimer();
            }
            // A DESC of "Expired Timeout" is treated the same way as endExecute.
            if (received.ContainsKey("DESC") && received["DESC"] == "Expired Timeout") //mantenuto per retrocompatibilità
            {
                isEndExecute = true;
                StopTimer();
            }
            if (received.ContainsKey("ACTION") && received["ACTION"] == "waitForButtonPress")
            {
                isActionRequired = true;
            }

            // Worked case: {"ID_RT_Device":"-1","STATUS":"error"} sets isAbortOrError, while an
            // error status tied to any other device id does not.
            if (received.ContainsKey("ID_RT_Device") && received.ContainsKey("STATUS") && received["ID_RT_Device"] == "-1" && received["STATUS"] == "error")
            {
                isAbortOrError = true;
            }

            // IDT and ZT announce a maximum, and DN and ZN report progress; each passes
            // CONTEXT_VALUE unparsed. IDT and DN use the text.ScanningDevice label, ZT and ZN use
            // text.ScanningRoom. CONTEXT_VALUE must be present whenever CONTEXT_CODE is one of
            // these codes.
            if (received.ContainsKey("CONTEXT_CODE"))
            {
                if (received["CONTEXT_CODE"] == "IDT" || received["CONTEXT_CODE"] == "ZT")
                    if (ProgressEventNotified != null)
                    {
                        // _ztReceived is set only when a progress listener is attached, because
                        // this check sits inside the null test.
                        if (received["CONTEXT_CODE"] == "ZT")
                            _ztReceived = true;
                        ProgressEventNotified(ProgressEventType.MaxValue, received["CONTEXT_VALUE"], received["CONTEXT_CODE"] == "IDT" ? Localize.GetString("text.ScanningDevice") : Localize.GetString("text.ScanningRoom"), true);
                    }

                // The last argument is true for ZN, and true for DN only until a ZT has been
                // received in this Execute.
                if (received["CONTEXT_CODE"] == "DN" || received["CONTEXT_CODE"] == "ZN")
                    if (ProgressEventNotified != null)
                        ProgressEventNotified(ProgressEventType.Progress, received["CONTEXT_VALUE"], received["CONTEXT_CODE"] == "DN" ? Localize.GetString("text.ScanningDevice") : Localize.GetString("text.ScanningRoom"), received["CONTEXT_CODE"] == "DN" ? !_ztReceived : true);
            }

            // During an abort, the final callback is reported with isAbortOrError set as well as
            // isEndExecute.
            if (_currentOperation == "abort" || _currentSubOperation == "abort")
            {
                if (isEndExecute)
                    isAbortOrError = true;
            }

            //nel caso in cui il messaggio venga da _eventList lo notifico direttamente, altrimenti se Execute è ancora in corso
            //lo accodo in _eventList
            if (isManagingDelayed)
            {
                NotifyEvent(Severity.Info, true, isEndExecute, isActionRequired, false, isAbortOrError, "[VC3CoreHelper][VC3CoreNotifyEventImpl]", jsonEvent);
            }
            else
            {
                // A callback that arrives while the reflected Execute call has not returned is
                // only queued; its forwarding and connection-state handling happen when Execute
                // replays it.
                if (_isExecuteRunning)
                {
                    LogManager.VC3CoreLogger.Log("[VC3CoreHelper][VC3CoreNotifyEventImpl] WARNING: Callback received before VC3Core.Execute() returned, delaying management...");
                    _eventList.Add(jsonEvent);
                    return;
                }
                else
                {
                    NotifyEvent(Severity.Info, true, isEndExecute, isActionRequired, false, isAbortOrError, "[VC3CoreHelper][VC3CoreNotifyEventImpl]", jsonEvent);
                }
            }

            // A timer tick has cleared the operation, so this callback is late: it was already
            // forwarded above, and now only a warning is added and connection state is left alone.
            if (_currentOperation == string.Empty)
            {
                NotifyEvent(Severity.Warning, false, false, false, false, false, "[VC3CoreHelper][VC3CoreNotifyEventImpl]", "Callback received after timeout period, ignoring");
                return;
            }

            // Connection state is updated from non-final callbacks only; the endExecute callback
            // itself never changes it.
            if (!isEndExecute)
                ManagePlantConnectionStates(received);
        }

        /// <summary>
        /// retrieves SendConfig command
        /// </summary>
        /// <param name="device"></param>
        /// <returns></returns>
        private Dictionary<string, object> GetSendConfigCommands(BTDevice device)
        {
            // The parameters are the same one-key object for every mode, for example
            // {"ID_RT_Device":"42"} for device id 42; only the commandKey depends on the mode.
            var commandParameters = new Dictionary<string, object>();
            string jsonParameters = "{";
            jsonParameters += string.Format("\"{0}\":\"{1}\"", "ID_RT_Device", device.ID_RT_Device);
            jsonParameters += "}";

            // AID mode needs an AID that CmdUtility.isValidAID accepts; PHYSICAL and NONE use the
            // _MAGICO variant. Any other mode, like an invalid AID, returns null, which Execute
            // reports as a misconfigured device.
            if (device.ConfigMode == ConfigModeEnum.AID)
            {
                if (CmdUtility.isValidAID(device.AID))
                    commandParameters.Add("commandKey", ScenarioEnum.SEND_CONFIG.ToString());
                else
                    return null;
            }
            else if (device.ConfigMode == ConfigModeEnum.PHYSICAL || device.ConfigMode == ConfigModeEnum.NONE)
            {
                commandParameters.Add("commandKey", ScenarioEnum.SEND_CONFIG_MAGICO.ToString());
            }
            else
            {
                return null;
            }

            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves SendConfigByButton command
        /// </summary>
        /// <param name="device"></param>
        /// <returns></returns>
        private static Dictionary<string, object> GetSendConfigByButtonCommands(BTDevice device)
        {
            // Builds the same parameter object as GetSendConfigCommands, but the command key does
            // not depend on the AID.
            var commandParameters = new Dictionary<string, object>();
            string jsonParameters = "{";
            jsonParameters += string.Format("\"{0}\":\"{1}\"", "ID_RT_Device", device.ID_RT_Device);
            jsonParameters += "}";

            // Returns null for mode NONE; Execute checks the same condition before calling, so
            // this branch is not reached from there.
            if (device.ConfigMode == ConfigModeEnum.NONE)
            {
                return null;
            }

            commandParameters.Add("commandKey", ScenarioEnum.SEND_CONFIG_BY_BUTTON.ToString());
            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves Diagnosis command
        /// </summary>
        /// <param name="device"></param>
        /// <returns></returns>
        private Dictionary<string, object> GetDiagnosisCommands(BTDevice device)
        {
            // Same rules as GetSendConfigCommands: AID mode with a valid AID gives DIAGNOSIS,
            // PHYSICAL or NONE gives DIAGNOSIS_MAGICO, and anything else gives null.
            var commandParameters = new Dictionary<string, object>();
            string jsonParameters = "{";
            jsonParameters += string.Format("\"{0}\":\"{1}\"", "ID_RT_Device", device.ID_RT_Device);
            jsonParameters += "}";

            if (device.ConfigMode == ConfigModeEnum.AID)
            {
                if (CmdUtility.isValidAID(device.AID))
                    commandParameters.Add("commandKey", ScenarioEnum.DIAGNOSIS.ToString());
                else
                    return null;
            }
            else if (device.ConfigMode == ConfigModeEnum.PHYSICAL || device.ConfigMode == ConfigModeEnum.NONE)
            {
                commandParameters.Add("commandKey", ScenarioEnum.DIAGNOSIS_MAGICO.ToString());
            }
            else
            {
                return null;
            }

            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves DiagnosisByButton command
        /// </summary>
        /// <param name="device"></param>
        /// <returns></returns>
        private static Dictionary<string, object> GetDiagnosisByButtonCommands(BTDevice device)
        {
            // Unlike GetDiagnosisCommands, no mode or AID check is made, so this never returns
            // null.
            var commandParameters = new Dictionary<string, object>();
            string jsonParameters = "{";
            jsonParameters += string.Format("\"{0}\":\"{1}\"", "ID_RT_Device", device.ID_RT_Device);
            jsonParameters += "}";

            commandParameters.Add("commandKey", ScenarioEnum.DIAGNOSIS_BY_BUTTON.ToString());
            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves Connect command
        /// </summary>
        /// <param name="device"></param>
        /// <returns></returns>
        private Dictionary<string, object> GetConnectCommands(BTDevice device)
        {
            var commandParameters = new Dictionary<string, object>();
            string jsonParameters = "{";
            // When the device has no LAN_IP_ADDRESS or CMD_PORT entry, string.Format writes the
            // null as an empty value; an empty device password is replaced by a fixed default.
            jsonParameters += string.Format("\"{0}\":\"{1}\",\"{2}\":\"{3}\",\"{4}\":\"{5}\"", "IP", _isTestConnection ? _testIP : GetIP(device), "PORT", _isTestConnection ? _testPort : GetPORT(device), "PWD", string.IsNullOrEmpty(device.Password) ? "12345" : device.Password);
            jsonParameters += "}";

            commandParameters.Add("commandKey", GeneralEnum.CONNECT.ToString());
            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves Connect command
        /// </summary>
        /// <param name="operationVar"></param>
        /// <returns></returns>
        private Dictionary<string, object> GetConnectCommands(List<string> operationVar)
        {
            var commandParameters = new Dictionary<string, object>();
            string jsonParameters = "{";
            // operationVar layout for a direct connect: index 2 holds the IP, 3 the port and 4 the
            // password; indexes 0 and 1 are not read here, and a shorter list throws
            // ArgumentOutOfRangeException.
            jsonParameters += string.Format("\"{0}\":\"{1}\",\"{2}\":\"{3}\",\"{4}\":\"{5}\"", "IP", _isTestConnection ? _testIP : operationVar[2], "PORT", _isTestConnection ? _testPort : operationVar[3], "PWD", _isTestConnection ? "12345" : operationVar[4]);
            jsonParameters += "}";

            commandParameters.Add("commandKey", GeneralEnum.CONNECT.ToString());
            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves Scan command
        /// </summary>
        /// <param name="operationVar"></param>
        /// <returns></returns>
        private static Dictionary<string, object> GetScanCommands(List<string> operationVar)
        {
            // operationVar[0] selects the system and operationVar[1] the scan kind, and the other
            // indexes depend on both. In the thermoregulation layout several values are two
            // entries joined together, and the later indexes move up by one.
            var commandParameters = new Dictionary<string, object>();
            string jsonParameters = "{";
            var commandKey = string.Empty;

            switch (operationVar[0])
            {
                case "scanSystemAutomation":
                    jsonParameters += string.Format("\"{0}\":\"{1}\"", "ID_SYSTEM", (int)SystemEnum.AUTOMATION);
                    switch (operationVar[1])
                    {
                        case "scanUnknow":
                            commandKey = ScenarioEnum.SCAN_UNKNOW.ToString();
                            break;
                        case "scanEnvAndInt":
                            commandKey = ScenarioEnum.SCAN_ENV_AND_INT.ToString();
                            // An entry of "-1" is sent as an empty INTERFACE value.
                            var bus = operationVar[7] == "-1" ? string.Empty : operationVar[7];
                            jsonParameters += string.Format(",\"{0}\":\"{1}\",\"{2}\":\"{3}\",\"{4}\":\"{5}\"", "FROM", operationVar[5], "TO", operationVar[6], "INTERFACE", bus);
                            break;
                        case "scanPointToPoint":
                            // Automation point-to-point: DEVICE_TYPE is always empty, ADDRESS1 and
                            // ADDRESS2 come from entries 9 and 10, and ADDRESS3 comes from entry
                            // 11 unless that entry is "-1", in which case it is empty.
                            var vde = operationVar[11] == "-1" ? string.Empty : operationVar[11];
                            commandKey = ScenarioEnum.SCAN_POINT_TO_POINT.ToString();
                            jsonParameters += string.Format(",\"{0}\":\"{1}\",\"{2}\":\"{3}\",\"{4}\":\"{5}\",\"{6}\":\"{7}\"", "DEVICE_TYPE", string.Empty, "ADDRESS1", operationVar[9], "ADDRESS2", operationVar[10], "ADDRESS3", vde);
                            break;
                        case "scanWholePlant":
                            // Worked case: automation with scanWholePlant and entry 13 set to "X"
                            // yields ID_SYSTEM as the integer of SystemEnum.AUTOMATION plus
                            // "SCAN_TYPE":"X".
                            commandKey = ScenarioEnum.SCAN_WHOLE_PLANT.ToString();
                            jsonParameters += string.Format(",\"{0}\":\"{1}\"", "SCAN_TYPE", operationVar[13]);
                            break;
                        case "scanSingleAID":
                            commandKey = ScenarioEnum.SCAN_SINGLE_AID.ToString();
                            jsonParameters += string.Format(",\"{0}\":\"{1}\"", "AID", operationVar[14]);
                            break;
                    }
                    break;
                case "scanSystemThermoregulation":
                    jsonParameters += string.Format("\"{0}\":\"{1}\"", "ID_SYSTEM", (int)SystemEnum.THERMOREGULATION);
                    switch (operationVar[1])
                    {
                        case "scanUnknow":
                            commandKey = ScenarioEnum.SCAN_UNKNOW.ToString();
                            break;
                        case "scanEnvAndInt":
                            commandKey = ScenarioEnum.SCAN_ENV_AND_INT.ToString();
                            // Worked case: entries 5 to 8 holding "A", "01", "B", "02" give FROM
                            // "A01" and TO "B02", with an empty INTERFACE.
                            jsonParameters += string.Format(",\"{0}\":\"{1}{2}\",\"{3}\":\"{4}{5}\",\"{6}\":\"{7}\"", "FROM", operationVar[5], operationVar[6], "TO", operationVar[7], operationVar[8], "INTERFACE", string.Empty);
                            break;
                        case "scanPointToPoint":
                            commandKey = ScenarioEnum.SCAN_POINT_TO_POINT.ToString();
                            // operationVar[9] is sent as DEVICE_TYPE and picks the address layout:
                            // 11 and 7 build ADDRESS1 from entries 10 and 11 joined, -7 adds
                            // ADDRESS2 from entry 12, 27 uses entry 10 alone, and 0 takes ADDRESS2
                            // from entry 13.
                            switch (operationVar[9])
                            {
                                case "11":
                                    jsonParameters += string.Format(",\"{0}\":\"{1}\",\"{2}\":\"{3}{4}\",\"{5}\":\"\",\"{6}\":\"\""
                                        , "DEVICE_TYPE", operationVar[9], "ADDRESS1", operationVar[10], operationVar[11], "ADDRESS2", "ADDRESS3");
                                    break;
                                case "7":
                                    jsonParameters += string.Format(",\"{0}\":\"{1}\",\"{2}\":\"{3}{4}\",\"{5}\":\"\",\"{6}\":\"\""
                                        , "DEVICE_TYPE", operationVar[9], "ADDRESS1", operationVar[10], operationVar[11], "ADDRESS2", "ADDRESS3");
                                    break;
                                case "-7":
                                    jsonParameters += string.Format(",\"{0}\":\"{1}\",\"{2}\":\"{3}{4}\",\"{5}\":\"{6}\",\"{7}\":\"\""
                                        , "DEVICE_TYPE", operationVar[9], "ADDRESS1", operationVar[10], operationVar[11], "ADDRESS2", operationVar[12], "ADDRESS3");
                                    break;
                                case "27":
                                    jsonParameters += string.Format(",\"{0}\":\"{1}\",\"{2}\":\"{3}\",\"{4}\":\"\",\"{5}\":\"\""
                                        , "DEVICE_TYPE", operationVar[9], "ADDRESS1", operationVar[10], "ADDRESS2", "ADDRESS3");
                                    break;
                                case "0":
                                    jsonParameters += string.Format(",\"{0}\":\"{1}\",\"{2}\":\"{3}{4}\",\"{5}\":\"{6}\",\"{7}\":\"\""
                                        , "DEVICE_TYPE", operationVar[9], "ADDRESS1", operationVar[10], operationVar[11], "ADDRESS2", operationVar[13], "ADDRESS3");
                                    break;
                            }
                            break;
                        case "scanWholePlant":
                            commandKey = ScenarioEnum.SCAN_WHOLE_PLANT.ToString();
                            // Scan type and AID come one index later than in the automation
                            // layout, at 14 and 15.
                            jsonParameters += string.Format(",\"{0}\":\"{1}\"", "SCAN_TYPE", operationVar[14]);
                            break;
                        case "scanSingleAID":
                            commandKey = ScenarioEnum.SCAN_SINGLE_AID.ToString();
                            jsonParameters += string.Format(",\"{0}\":\"{1}\"", "AID", operationVar[15]);
                            break;

                    }
                    break;
            }
            jsonParameters += "}";

            commandParameters.Add("commandKey", commandKey);
            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves Disconnect command
        /// </summary>
        /// <returns></returns>
        private static Dictionary<string, object> GetDisconnectCommands()
        {
            // Disconnect, abort and test-channel send an empty string as parameters rather than an
            // empty JSON object.
            var commandParameters = new Dictionary<string, object>();
            var jsonParameters = string.Empty;

            commandParameters.Add("commandKey", GeneralEnum.DISCONNECT.ToString());
            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves Abort command
        /// </summary>
        /// <returns></returns>
        private static Dictionary<string, object> GetAbortCommands()
        {
            // Execute uses this whenever the operation is "abort", whatever operation is running.
            var commandParameters = new Dictionary<string, object>();
            var jsonParameters = string.Empty;

            commandParameters.Add("commandKey", GeneralEnum.ABORT.ToString());
            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves TestChannel command
        /// </summary>
        /// <returns></returns>
        private static Dictionary<string, object> GetTestChannelCommands()
        {
            // No device is passed to VC3Core for this command, although Execute still records the
            // caller's device in _currentDevice.
            var commandParameters = new Dictionary<string, object>();
            var jsonParameters = string.Empty;

            commandParameters.Add("commandKey", GeneralEnum.TEST_CHANNEL.ToString());
            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves TestActuator command
        /// </summary>
        /// <param name="device"></param>
        /// <returns></returns>
        private static Dictionary<string, object> GetTestActuatorCommands(BTDevice device)
        {
            // Targets a single device by ID_RT_Device; while this operation runs, NotifyEvent
            // blanks the message of every non-final event.
            var commandParameters = new Dictionary<string, object>();
            string jsonParameters = "{";
            jsonParameters += string.Format("\"{0}\":\"{1}\"", "ID_RT_Device", device.ID_RT_Device);
            jsonParameters += "}";

            commandParameters.Add("commandKey", ScenarioEnum.TEST_ACTUATOR.ToString());
            commandParameters.Add("parameters", jsonParameters);

            return commandParameters;
        }

        /// <summary>
        /// retrieves the LAN IP address configured on the device
        /// </summary>
        /// <param name="device"></param>
        /// <returns></returns>
        private static string GetIP(BTDevice device)
        {
            // Returns null when the device has no LAN_IP_ADDRESS entry.
            return GetBTConfFromName(device, "LAN_IP_ADDRESS");
        }

        /// <summary>
        /// retrieves the command port configured on the device
        /// </summary>
        /// <param name="device"></param>
        /// <returns></returns>
        private static string GetPORT(BTDevice device)
        {
            return GetBTConfFromName(device, "CMD_PORT");
        }

        /// <summary>
        /// retrieves the value of the device configuration with the given name, null if not found
        /// </summary>
        /// <param name="device"></param>
        /// <param name="name"></param>
        /// <returns></returns>
        private static string GetBTConfFromName(BTDevice device, string name)
        {
            // BTConfs is copied into a List so that Find can be used; the first entry whose Name
            // matches exactly, case-sensitive, is returned.
            var confs = new List<BTConf>(device.BTConfs);
            BTConf conf = confs.Find(bt => bt.Name == name);
            if (conf == null)
                return null;
            return conf.ConfValue;
        }

        /// <summary>
        /// Changed only by ManagePlantConnectionStates, through the logging properties below, so
        /// every change is written to the VC3Core log.
        /// </summary>
        private bool _isPlantConnected = false;
        private string _connectedDeviceId = string.Empty;

        private bool IsPlantConnected
        {
            get { return _isPlantConnected; }
            set
            {
                _isPlantConnected = value;
                LogManager.VC3CoreLogger.Log("IsPlantConnected set to " + value);
            }
        }

        private string ConnectedDeviceId
        {
            get { return _connectedDeviceId; }
            set
            {
                _connectedDeviceId = value;
                LogManager.VC3CoreLogger.Log("ConnectedDeviceId set to " + value);
            }
        }

        /// <summary>
        /// gestisce le variabili IsPlantConnected e ConnectedDeviceId, scatenando l'evento ConnectionStateChanged nel caso in cui abbia effettivamente
        /// aggiornato le suddette variabili
        /// </summary>
        /// <param name="jsonTags"></param>
        private void ManagePlantConnectionStates(Dictionary<string, string> jsonTags)
        {
            // A connect callback whose STATUS does not contain "error" marks the plant as
            // connected with the callback's ID_RT_Device; both keys must be present. The fields
            // are updated even without a ConnectionStateChanged listener, but the Info event is
            // raised only when a listener is attached.
            if (_currentOperation == "connect" || _currentSubOperation == "connect")
            {
                if (!jsonTags["STATUS"].Contains("error"))
                {
                    IsPlantConnected = true;
                    ConnectedDeviceId = jsonTags["ID_RT_Device"];
                    if (ConnectionStateChanged != null)
                    {
                        ConnectionStateChanged(IsPlantConnected, ConnectedDeviceId);
                        NotifyEvent(Severity.Info, false, false, false, false, false, "[VC3CoreHelper][ManagePlantConnectionStates]", string.Format("Plant connected, device Id: {0}", ConnectedDeviceId));
                    }
                }
            }

            // A disconnect callback without an error status clears the connected flag and device
            // id; an error status leaves the previous state unchanged.
            if (_currentOperation == "disconnect" || _currentSubOperation == "disconnect")
            {
                if (!jsonTags["STATUS"].Contains("error"))
                {
                    IsPlantConnected = false;
                    ConnectedDeviceId = string.Empty;
                    if (ConnectionStateChanged != null)
                    {
                        ConnectionStateChanged(IsPlantConnected, ConnectedDeviceId);
                        NotifyEvent(Severity.Info, false, false, false, false, false, "[VC3CoreHelper][ManagePlantConnectionStates]", "Plant disconnected");
                    }
                }
            }
        }

        private bool _isTestConnection = false; //utilizzato per decidere se presondere l'IP o il PORT dal dispositivo selezionato o invece prenderlo dalle costanti _testIP e _testPORT
        /// <summary>
        /// Read from the application parameters once for each helper instance, and used only while
        /// _isTestConnection is true.
        /// </summary>
        private readonly string _testIP = AppParamsHelper.GetProperty("appParams/vc3Core/testIP");
        private const string _testPort = @"20004";

        /// <summary>
        /// settaggio del DatabaseManager utilizzato da VC3Core, se isSecondary è true allora si utilizza il secondo connettore
        /// (usato per la scansione) altrimenti quello principale
        /// </summary>
        /// <param name="isSecondary">true se si deve usare il secondo connettore</param>
        private void SetDatabaseManager(bool isSecondary)
        {
            // DataSource is set by reflection on the VC3Core object; both connectors come from the
            // DatabaseManager singleton, and isSecondary chooses between them.
            PropertyInfo p = _vc3CoreType.GetProperty("DataSource");
           
            var connectorInterface = DatabaseManager.GetInstance().ConnectorInterface;
            var connectorInterface2 = CalraVia.PlantDatabaseManager.DatabaseManager.GetInstance().ConnectorInterface2;

            p.SetValue(_vc3Core, isSecondary ? connectorInterface2 : connectorInterface, null);
        }

        /// <summary>
        /// per semplicità, questo è il metodo che si occuperà di scatenare tutti gli eventi EventNotified.
        /// </summary>
        /// <param name="severity">Severity.Error significa errore, Severity.Info significa info, ecc...</param>
        /// <param name="isVC3CoreCallback">true se e solo se l'istruzione arriva da VC3Core</param>
        /// <param name="isEndExecute">indica se il metodo Execute è stato chiuso, falso se invece ha ancora lavoro da fare</param>
        /// <param name="isActionRequired">true se VC3Core attende un'azione dell'utente (pressione di un pulsante)</param>
        /// <param name="position">descrizione della posizione del codice da cui arriva questo metodo, usata nel log</param>
        /// <param name="message">messaggio informativo sull'evento</param>
        private void NotifyEvent(Severity severity, bool isVC3CoreCallback, bool isEndExecute, bool isActionRequired, bool isNoCallback, bool isAbortOrError, string position, string message)
        {
            // Everything is logged, with callbacks marked as such, before any listener runs; the
            // log keeps the full message even when it is blanked below.
            LogManager.VC3CoreLogger.Log(string.Format("{0} {1}", position, isVC3CoreCallback ? "VC3Core callback received: " + message : message));

            // During testActuator only the final event keeps its text; intermediate events reach
            // listeners with an empty message.
            if (_currentOperation == "testActuator" && !isEndExecute)
                message = string.Empty;

            // isNoCallback is true only when the watchdog tick calls this, and isAbortOrError
            // comes only from VC3CoreNotifyEventImpl; every other call passes false for both.
            if (EventNotified != null)
            {
                EventNotified(_currentOperation, severity, isVC3CoreCallback, isEndExecute, isActionRequired, isNoCallback, isAbortOrError, _currentDevice, message);
            }
        }
    }
}
