/*
 * Drives a device configuration upload as a chain of asynchronous sessions: callers queue ask and
 * response pairs, each with an upload politic, then call Execute, which starts only the first
 * entry. Every result handler unsubscribes itself, closes its session, copies what came back into
 * response_session and dequeues the next entry, so the parallel queues, plus the plug queue for
 * plugged entries, must stay aligned. The first session opens with the go2cfg commands, and once
 * the queue empties Close runs an end-of-config session. Every outcome, success or failure,
 * reaches the caller only through OnUploadResult.
 */
using Nit.CalraVia.Common.Logger;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.UploadLib
{
    /// <summary>
    /// Exposes the class to COM through a dual interface; OnUploadResult is raised to COM clients
    /// through IUploadHelperEvents.
    /// </summary>
    [GuidAttribute("67136F97-586F-454c-B6B0-A6156938E4B9")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComSourceInterfaces(typeof(IUploadHelperEvents))]
    public class Uploader
    {
        /// <summary>
        /// Chooses how an entry is sent. The same politic switch is repeated in Execute and in
        /// every result handler, so a new value needs a case in each of them.
        /// </summary>
        [GuidAttribute("8D8E0189-90B2-4dbe-AAC6-34AF6A8CB30C")]
        public enum UploadPolitic
        {
            /// <summary>
            /// Sent once; a failed session result aborts the whole upload with Upload_Error.
            /// </summary>
            UploadPunctual,
            /// <summary>
            /// Repeated until a session fails; the failure ends the repetition and moves on to the
            /// next entry without reporting an error.
            /// </summary>
            UploadNext,
            /// <summary>
            /// Repeated with the INFO value raised by one each time, until a session fails; the
            /// failure moves on to the next entry.
            /// </summary>
            UploadCounter,
            /// <summary>
            /// Sent straight through the core and ended by a plug message, so it must be queued
            /// through an overload that takes a plug.
            /// </summary>
            UploadPlugged
        }

        /// <summary>
        /// First argument of OnUploadResult; None comes with the accumulated response session,
        /// every error value comes with null.
        /// </summary>
        [GuidAttribute("230F550D-614D-4894-B87D-7F6F93742167")]
        public enum UploadError
        {
            None,
            Go2Config_Error,
            EndOfConfig_Error,
            Upload_Error,
            Session_Error
        }
        
        /// <summary>
        /// Only the plugged politic uses it, sending asks and receiving replies directly. Set only
        /// by the constructor that takes it; with the parameterless constructor a plugged entry
        /// fails with Upload_Error.
        /// </summary>
        [ComVisible(false)]
        private Core core;
        /// <summary>
        /// Replaced by a new controller and session before every follow-up session; each handler
        /// unsubscribes from the current instance before anything else.
        /// </summary>
        [ComVisible(false)]
        private SessionController sc;
        /// <summary>
        /// Only used to read the items out of a finished session.
        /// </summary>
        [ComVisible(false)]
        private SessionHelper sh;
        /// <summary>
        /// Starts as the go2cfg session built in Init, so the first punctual, counter or next entry
        /// sends its ask and reply in the same session after the go2cfg commands; later sessions
        /// are created empty.
        /// </summary>
        [ComVisible(false)]
        private Session session;
        /// <summary>
        /// Section id passed to the go2cfg and end-of-config commands; null when built with the
        /// parameterless constructor.
        /// </summary>
        [ComVisible(false)]
        private byte[] id_section;
        /// <summary>
        /// Reply that the current counter, next or plugged entry waits for; punctual entries pass
        /// theirs straight through and do not set it.
        /// </summary>
        [ComVisible(false)]
        private IMessage expected_response;
        /// <summary>
        /// INFO bytes the current entry started with. The counter politic keeps adding to this
        /// original value, because the incremented array is written to current_ask and never back
        /// here.
        /// </summary>
        [ComVisible(false)]
        private byte[] start_info_value;
        /// <summary>
        /// Set when the queue empties right after a plugged entry; the close handler then reports
        /// success even when the end-of-config session fails.
        /// </summary>
        [ComVisible(false)]
        private bool lastMsgIsPluggedPolicy = false;
        /// <summary>
        /// Message whose arrival ends the current plugged entry.
        /// </summary>
        [ComVisible(false)]
        private IMessage expected_plug;
        /// <summary>
        /// Collects every ask and reply exchanged, in order, and is handed to OnUploadResult
        /// together with UploadError.None.
        /// </summary>
        [ComVisible(false)]
        private Session response_session;

        public Session Response_Session
        {
            get { return response_session; }
            set { response_session = value; }
        }
        /// <summary>
        /// Ask, response and politic queues are filled and dequeued together, so the n-th item of
        /// each belongs to the same command.
        /// </summary>
        [ComVisible(false)]
        private Queue<IMessage> askMessageQueue; // con questa queue mi memorizzo tutti i messaggi da inviare
        [ComVisible(false)]
        private Queue<IMessage> responseMessageQueue; // con questa queue mi memorizzo tutte le risposte aspettate
        /// <summary>
        /// Holds plugs only for plugged entries and is dequeued only when an UploadPlugged politic
        /// is taken, so its order must follow the order of plugged entries in the other queues.
        /// </summary>
        [ComVisible(false)]
        private Queue<IMessage> responsePlugQueue;
        [ComVisible(false)]
        private Queue<UploadPolitic> uploadPoliticQueue;
        /// <summary>
        /// Ask sent by the counter, next and plugged politics; counter and next replace it between
        /// repeats.
        /// </summary>
        [ComVisible(false)]
        private IMessage current_ask;
        /// <summary>
        /// Set just before Close when an error has already been reported; Close then attaches no
        /// result handler, so no second outcome follows, and clears the flag.
        /// </summary>
        [ComVisible(false)]
        private bool safety_close = false;
        /// <summary>
        /// Once Close has started, a session error is still reported but does not start another
        /// Close.
        /// </summary>
        [ComVisible(false)]
        private bool closing_session = false;

        /// <summary>
        /// additional carries a status or error text; responseSession is non-null only with
        /// UploadError.None.
        /// </summary>
        [GuidAttribute("4FB1E907-24DC-48cf-B2CB-8802778EF673")]
        public delegate void OnUploadResultEventHandler(UploadError error, string additional, Session responseSession);
        /// <summary>
        /// DispId 2 is the dispatch id COM clients bind this event to; no method returns a status,
        /// so this event is the only way results come back.
        /// </summary>
        [DispId(2)]
        public event OnUploadResultEventHandler OnUploadResult;
        /// <summary>
        /// Number of successful counter sessions for the current entry, added to the original start
        /// value to build each new INFO.
        /// </summary>
        private int internalCounter;

        /// <summary>
        /// Leaves id_section and core null, so the go2cfg and end-of-config commands get a null
        /// section and plugged entries cannot be sent.
        /// </summary>
        public Uploader() { Init(); }

        /// <summary>
        /// Costruttore di UploadManager che prepara una sessione di go2cfg con lo sectionId
        /// e che inizializza la coda con tutti i comandi di upload da effettuare
        /// </summary>
        /// <param name="sectionId">il sectionId del dispositivo</param>
        public Uploader(byte[] sectionId, ref Core coreObj)
        {
            this.id_section = sectionId;
            this.core = coreObj;
            // Hex string with two spaces between bytes, e.g. {0x01,0x2A} gives "01  2a".
            string section = string.Format("{0}", BytesToString(sectionId, 1));
            Log.WriteMessage("CalraVia.PelsaRio.UploadLib.dll", "Init", "Input Parameters");
            Log.WriteMessage("CalraVia.PelsaRio.UploadLib.dll", "Init", "ID of section: " + section);
            // Init runs after id_section is set because it builds the go2cfg session from it.
            Init();
        }

        /// <summary>
        /// Clones command templates by key and queues them. The ask key must be in CommandsList;
        /// the response key is tried in CommandsList, then in CommandsListSoft under a key made of
        /// "127" followed by the decimal value of each FC byte of the ask, e.g. FC {0x10,0x02}
        /// gives "127162".
        /// </summary>
        public void AddUploadCommand(string ask, byte[] startValue, string response, UploadPolitic uploadPolitic)
        {
            IMessage askMsg = null;
            if (CommandController.CommandsList.ContainsKey(ask))
                askMsg = CommandController.CommandsList[ask].Clone();

            if (askMsg != null)
            {
                // Only the clone is changed, so the shared template stays as it was; INFO is
                // replaced only when the template already has an INFO field.
                if (askMsg.FieldINFO != null) askMsg.FieldINFO = startValue;
            }
            else
                throw new Exception("Invalid ask command key.");

            IMessage responseMsg = null;
            if (CommandController.CommandsList.ContainsKey(response))
                responseMsg = CommandController.CommandsList[response].Clone();
            else
            {
                string fcKey = ((byte)127).ToString();
                for (int i = 0; i < askMsg.FieldFC.Length; i++)
                    fcKey += askMsg.FieldFC[i].ToString();

                if (CommandController.CommandsListSoft.ContainsKey(fcKey))
                    responseMsg = CommandController.CommandsListSoft[fcKey].Clone();
            }

            // Both lookups happen before anything is queued, so a failed lookup leaves the queues
            // unchanged.
            if (responseMsg == null)
                throw new Exception("Invalid response command key.");

            AddUploadCommand(askMsg, responseMsg, uploadPolitic);
        }

        /// <summary>
        /// Aggiunge alla queue di Upload un comando con la relativa risposta
        /// </summary>
        /// <param name="askCommand">il comando ask</param>
        /// <param name="responseCommand">la risposta aspetttata</param>
        /// <param name="uploadPolitic">la politica di upload del comando</param>
        public void AddUploadCommand(IMessage askCommand, IMessage responseCommand, UploadPolitic uploadPolitic)
        {
            // A null part throws before any queue is touched, keeping the three queues in step.
            if ((askCommand != null) && (responseCommand != null))
            {
                askMessageQueue.Enqueue(askCommand);
                responseMessageQueue.Enqueue(responseCommand);
                uploadPoliticQueue.Enqueue(uploadPolitic);
            }
            else
                throw new Exception("Invalid structure of upload command.");
        }

        /// <summary>
        /// Aggiunge alla queue di Upload una sequenza di comandi ask con le relative risposte aspetttate
        /// </summary>
        /// <param name="askCommands">i comandi ask</param>
        /// <param name="responseCommands">le risposte aspetttate</param>
        /// <param name="uploadPolitics">la politica di upload dei comandi</param>
        public void AddUploadCommands(IMessage[] askCommands, IMessage[] responseCommands, UploadPolitic[] uploadPolitics)
        {

            // Loops over the length of uploadPolitics, so both message arrays must be at least as
            // long. Entries are queued one at a time, so a null pair at index i throws after
            // entries 0 to i-1 are already queued.
            for (int i = 0; i < uploadPolitics.Length; i++)
                AddUploadCommand(askCommands[i], responseCommands[i], uploadPolitics[i]);
        }

        /// <summary>
        /// Same lookups as the four-argument string overload, plus a plug key resolved the same
        /// way; when both the response and plug keys are missing, both fall back to the same
        /// CommandsListSoft template, cloned twice.
        /// </summary>
        public void AddUploadCommand(string ask, byte[] startValue, string response, UploadPolitic uploadPolitic, string plug)
        {
            IMessage askMsg = null;
            if (CommandController.CommandsList.ContainsKey(ask))
                askMsg = CommandController.CommandsList[ask].Clone();

            if (askMsg != null)
            {
                if (askMsg.FieldINFO != null) askMsg.FieldINFO = startValue;
            }
            else
                throw new Exception("Invalid ask command key.");

            IMessage responseMsg = null;
            if (CommandController.CommandsList.ContainsKey(response))
                responseMsg = CommandController.CommandsList[response].Clone();
            else
            {
                string fcKey = ((byte)127).ToString();
                for (int i = 0; i < askMsg.FieldFC.Length; i++)
                    fcKey += askMsg.FieldFC[i].ToString();

                if (CommandController.CommandsListSoft.ContainsKey(fcKey))
                    responseMsg = CommandController.CommandsListSoft[fcKey].Clone();
            }

            if (responseMsg == null)
                throw new Exception("Invalid response command key.");

            // operazioni per il plug
            IMessage responsePlug = null;
            if (CommandController.CommandsList.ContainsKey(plug))
                responsePlug = CommandController.CommandsList[plug].Clone();
            else
            {
                string fcKey = ((byte)127).ToString();
                for (int i = 0; i < askMsg.FieldFC.Length; i++)
                    fcKey += askMsg.FieldFC[i].ToString();

                if (CommandController.CommandsListSoft.ContainsKey(fcKey))
                    responsePlug = CommandController.CommandsListSoft[fcKey].Clone();
            }

            // A plugged entry needs all three messages; nothing is queued if any lookup fails.
            if (responsePlug == null)
                throw new Exception("Invalid PLUG command key.");

            AddUploadCommand(askMsg, responseMsg, uploadPolitic, responsePlug);
        }

        /// <summary>
        /// UploadPlugged entries must be queued through this overload: the plugged cases dequeue a
        /// plug, and Queue.Dequeue on an empty queue throws InvalidOperationException.
        /// </summary>
        public void AddUploadCommand(IMessage askCommand, IMessage responseCommand, UploadPolitic uploadPolitic, IMessage responsePlug)
        {
            if ((askCommand != null) && (responseCommand != null) && (responsePlug != null))
            {
                askMessageQueue.Enqueue(askCommand);
                responseMessageQueue.Enqueue(responseCommand);
                uploadPoliticQueue.Enqueue(uploadPolitic);
                responsePlugQueue.Enqueue(responsePlug);
            }
            else
                throw new Exception("Invalid structure of upload command.");
        }

        /// <summary>
        /// Esegue l'upload in base alla politica settata
        /// </summary>
        public void Execute()
        {
            // Starts only the first entry; the result handlers start the rest, so the upload runs
            // on through events after this returns. Throws when nothing was queued.
            if ((askMessageQueue != null) && (responseMessageQueue != null) && (uploadPoliticQueue != null) && (askMessageQueue.Count > 0))
            {
                UploadPolitic uploadPolitic = uploadPoliticQueue.Dequeue();
                IMessage askMessage = askMessageQueue.Dequeue();
                IMessage responseMessage = responseMessageQueue.Dequeue();
                switch (uploadPolitic)
                {
                    // Punctual needs no stored ask: its result handler goes straight to the next
                    // entry.
                    case UploadPolitic.UploadPunctual:
                        UploadPunctualInternal(askMessage, responseMessage);
                        break;
                    case UploadPolitic.UploadCounter:
                        this.current_ask = askMessage;
                        this.expected_response = responseMessage;
                        this.start_info_value = askMessage.FieldINFO;
                        // The counter restarts from the entry's own start value.
                        internalCounter = 0;
                        UploadCounterInternal(askMessage, responseMessage);
                        break;
                    case UploadPolitic.UploadNext:
                        this.current_ask = askMessage;
                        this.expected_response = responseMessage;
                        this.start_info_value = askMessage.FieldINFO;
                        UploadNextInternal(askMessage, responseMessage);
                        break;
                    case UploadPolitic.UploadPlugged:
                        this.current_ask = askMessage;
                        this.expected_response = responseMessage;
                        // Dequeued only here and in the other plugged cases, keeping the plug
                        // queue aligned with the plugged entries.
                        this.expected_plug = responsePlugQueue.Dequeue();
                        this.start_info_value = askMessage.FieldINFO;
                        // the plugged ask goes straight to the core: the session with the go2cfg commands runs first
                        sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                        // Attached before Execute so a result raised while Execute runs still
                        // reaches the handlers.
                        sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnGo2CfgSessionResult);
                        sc.Execute(session);
                        break;
                    default:
                        break;
                }
            }
            else
                throw new Exception("Add at least one command to upload.");
        }

        /// <summary>
        /// Result of the go2cfg session started for a plugged first entry. On success it sends the
        /// stored plugged ask through the core; on failure it reports Go2Config_Error and closes
        /// with safety_close set, so no second outcome follows.
        /// </summary>
        [ComVisible(false)]
        private void sc_OnGo2CfgSessionResult(Session sessionResult)
        {
            // Removing a new delegate instance works because delegates compare equal by target and
            // method; removing first keeps this handler from running for a later session on the
            // same controller.
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnGo2CfgSessionResult);

            sc.Close(session);

            if (sessionResult.ExecuteOk)
                UploadPluggedInternal(current_ask, expected_response);
            else
            {
                if (OnUploadResult != null)
                    OnUploadResult.Invoke(UploadError.Go2Config_Error, "Go to config failed.", null);
                this.safety_close = true;
                this.Close();
            }
        }

        /// <summary>
        /// Creates the empty queues and response session and builds the go2cfg session,
        /// ExecuteGo2Cfg then ExecuteGo2CfgEx with the section id, that the first entry runs in. An
        /// exception is reported as Go2Config_Error to whoever is subscribed at that moment.
        /// </summary>
        [ComVisible(false)]
        private void Init()
        {
            try
            {
                askMessageQueue = new Queue<IMessage>();
                responseMessageQueue = new Queue<IMessage>();
                responsePlugQueue = new Queue<IMessage>();
                uploadPoliticQueue = new Queue<UploadPolitic>();
                this.safety_close = false;
                response_session = new Session(string.Empty);
                sc = new SessionController();
                session = sc.CreateSession(string.Empty);
                session.AddCommand(new ExecuteGo2Cfg(), SessionItem.DirectionType.IN);
                session.AddCommand(new ExecuteGo2CfgEx(this.id_section), SessionItem.DirectionType.IN);
            }
            catch (Exception ex)
            {
                if (OnUploadResult != null)
                    OnUploadResult.Invoke(UploadError.Go2Config_Error, ex.Message, null);
            }
        }

        /// <summary>
        /// Ends configuration mode in a new session with ExecuteEndOfCfgEx then ExecuteEndOfCfg.
        /// Called when the queue is empty and after reported failures; with safety_close set no
        /// result handler is attached, so only a session error can still be reported.
        /// </summary>
        [ComVisible(false)]
        private void Close()
        {
            try
            {
                sc = new SessionController();
                session = sc.CreateSession(string.Empty);
                sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                // Set before Execute so an error in this session does not call Close again.
                closing_session = true;
                if (!safety_close)
                    sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnCloseSessionResult);
                else
                    safety_close = false;
                session.AddCommand(new ExecuteEndOfCfgEx(id_section), SessionItem.DirectionType.IN);
                session.AddCommand(new ExecuteEndOfCfg(), SessionItem.DirectionType.IN);
                sc.Execute(session);
            }
            catch (Exception ex)
            {
                if (OnUploadResult != null)
                    OnUploadResult.Invoke(UploadError.EndOfConfig_Error, ex.Message, null);
            }
        }

        /// <summary>
        /// Last step of a normal run: reports None with response_session when end-of-config
        /// succeeded or the last entry was plugged, otherwise EndOfConfig_Error.
        /// </summary>
        private void sc_OnCloseSessionResult(Session sessionResult)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnCloseSessionResult);

            sc.Close(session);

            if ((sessionResult.ExecuteOk) || lastMsgIsPluggedPolicy)
            {
                if (sc != null)
                {
                    sc.Close(session);
                    // Controller and session are dropped, so after a successful run the Uploader
                    // holds neither.
                    session = null;
                    sc = null;
                }

                if (OnUploadResult != null)
                    OnUploadResult.Invoke(UploadError.None, "Upload end ok.", response_session);
            }
            else
            {
                if (OnUploadResult != null)
                    OnUploadResult.Invoke(UploadError.EndOfConfig_Error, "End of config failed.", null);
            }
        }

        /// <summary>
        /// Shared error handler for all sessions: it detaches itself, closes the session and
        /// reports Session_Error with the error text; outside Close it then closes with
        /// safety_close set.
        /// </summary>
        [ComVisible(false)]
        private void sc_OnSessionError(Core.Error error)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnCloseSessionResult);

            sc.Close(session);

            if (OnUploadResult != null)
            {
                OnUploadResult.Invoke(UploadError.Session_Error, error.ToString(), null);
                if (!closing_session)
                {
                    this.safety_close = true;
                    this.Close();
                }
            }
        }

        #region UPLOAD_MECHANISM

        // mechanism of the upload
        private void UploadInternal(IMessage ask, IMessage response)
        {
            try
            {
                // Appends the ask as IN and the expected reply as OUT to the current session,
                // which for the first entry already holds the go2cfg commands.
                session.AddCommand(ask, SessionItem.DirectionType.IN, true);
                session.AddCommand(response, SessionItem.DirectionType.OUT, true);
                // The outcome arrives later through the handlers the caller attached; only an
                // exception thrown here is handled, with Upload_Error and a close without a second
                // report.
                sc.Execute(session);
            }
            catch (Exception ex)
            {
                if (OnUploadResult != null)
                    OnUploadResult.Invoke(UploadError.Upload_Error, ex.Message, null);
                this.safety_close = true;
                this.Close();
            }
        }

        // politica per il SETUP
        // upload
        private void UploadPunctualInternal(IMessage ask, IMessage response)
        {
            session.Name = "UploadPunctualSession";
            // Attached for this one session and removed first thing in the result handler.
            sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnUploadPunctualSessionResult);
            this.UploadInternal(ask, response);
        }

        // sessionresult
        private void sc_OnUploadPunctualSessionResult(Session sessionResult)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnUploadPunctualSessionResult);

            sc.Close(session);
            
            // A failed punctual session aborts the upload, unlike counter and next, where a
            // failure just moves on to the next entry.
            if (sessionResult.ExecuteOk)
            {
                sh = new SessionHelper();

                // Every item of the finished session, ask and reply, is appended to
                // response_session with its direction; a null item list adds nothing.
                SessionItem[] sessionResults = sh.GetSessionItem(sessionResult);
                if (sessionResults != null)
                {
                    foreach (SessionItem sessionItemResult in sessionResults)
                        response_session.AddCommand(sessionItemResult.Message, sessionItemResult.Direction);
                }

                IMessage askMessage;
                IMessage responseMessage;
                UploadPolitic uploadPolitic;
                // With entries left, the same politic dispatch as in Execute runs on a new
                // controller and session; with none left, Close ends the run.
                if (askMessageQueue.Count > 0)
                {
                    askMessage = askMessageQueue.Dequeue();
                    responseMessage = responseMessageQueue.Dequeue();
                    uploadPolitic = uploadPoliticQueue.Dequeue();
                    switch (uploadPolitic)
                    {
                        case UploadPolitic.UploadPunctual:
                            // A new controller and session for each entry, since the previous ones
                            // were closed above.
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadPunctualInternal(askMessage, responseMessage);
                            break;
                        case UploadPolitic.UploadCounter:
                            this.current_ask = askMessage;
                            this.expected_response = responseMessage;
                            this.start_info_value = askMessage.FieldINFO;
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadCounterInternal(askMessage, responseMessage);
                            break;
                        case UploadPolitic.UploadNext:
                            this.current_ask = askMessage;
                            this.expected_response = responseMessage;
                            this.start_info_value = askMessage.FieldINFO;
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadNextInternal(askMessage, responseMessage);
                            break;
                        // Plugged entries after the first skip the go2cfg session and send their
                        // ask through the core at once.
                        case UploadPolitic.UploadPlugged:
                            this.current_ask = askMessage;
                            this.expected_response = responseMessage;
                            this.expected_plug = responsePlugQueue.Dequeue();
                            this.start_info_value = askMessage.FieldINFO;
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadPluggedInternal(askMessage, responseMessage);
                            break;
                        default:
                            break;
                    }
                }
                else
                    this.Close();
            }
            else
            {
                if (OnUploadResult != null)
                    OnUploadResult.Invoke(UploadError.Upload_Error, "Error uploading with puncual politics.", null);
                this.safety_close = true;
                this.Close();
            }
        }

        // politica per NV_UPLOAD
        // upload
        private void UploadCounterInternal(IMessage ask, IMessage response)
        {
            session.Name = "UploadCounterSession";
            sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnUploadCounterSessionResult);
            this.UploadInternal(ask, response);
        }

        // sessionresult
        private void sc_OnUploadCounterSessionResult(Session sessionResult)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnUploadCounterSessionResult);

            sc.Close(session);

            // Success means the device took this INFO value, so the counter advances and the same
            // ask is sent again; the loop stops only when a session fails.
            if (sessionResult.ExecuteOk)
            {
                sh = new SessionHelper();

                SessionItem[] sessionResults = sh.GetSessionItem(sessionResult);
                if (sessionResults != null)
                {
                    foreach (SessionItem sessionItemResult in sessionResults)
                        response_session.AddCommand(sessionItemResult.Message, sessionItemResult.Direction);
                }

                // incremento del valore di start contenuto nel campo info
                // del comando ask
                byte[] startInfoTemp = new byte[4];
                // The start value is zero-padded to four bytes, so it must be at most four bytes
                // long; Array.Copy throws for a longer one.
                System.Array.Copy(start_info_value, startInfoTemp, start_info_value.Length);
                Log.WriteMessage("UPLOADLIB", "OnUploadCounterSessionResult", "start byte array: " + BitConverter.ToString(start_info_value));
                Log.WriteMessage("UPLOADLIB", "OnUploadCounterSessionResult", "converted 4 byte array: " + BitConverter.ToString(startInfoTemp));
                // BitConverter uses the machine byte order, little-endian on common platforms, so
                // the first INFO byte is the least significant.
                int start = BitConverter.ToInt32(startInfoTemp, 0);
                Log.WriteMessage("UPLOADLIB", "OnUploadCounterSessionResult", "start int value: " + start);
                internalCounter++;
                // Example: start {0x05,0x00}; after the first success internalCounter is 1 and
                // newStart 6, after the second 2 and 7, GetBytes giving {07,00,00,00}.
                int newStart = start + internalCounter;
                byte[] array = BitConverter.GetBytes(newStart);
                Log.WriteMessage("UPLOADLIB", "OnUploadCounterSessionResult", "incremented 4 byte array: " + BitConverter.ToString(array));
                Log.WriteMessage("UPLOADLIB", "OnUploadCounterSessionResult", "incremented int value: " + BitConverter.ToInt32(array, 0));
                // sostituisco il valore del campo info con quello appena incrementato, lungo quanto il valore di start (PD)
                System.Array.Resize(ref array, start_info_value.Length);
                // The array is cut to the start value's length, so a value past that width loses
                // its high bytes, e.g. 0x100 held in one byte becomes 0x00.
                current_ask.FieldINFO = array;

                // Each repeat runs in a new session holding only the ask and reply.
                sc = new SessionController();
                session = sc.CreateSession(string.Empty);

                // chiamo la UploadCounterInternal
                UploadCounterInternal(current_ask, expected_response);

            }
            else
            {
                // A failed session ends the counter run without reporting an error; the counter is
                // cleared and the next entry starts.
                internalCounter = 0;
                IMessage askMessage;
                IMessage responseMessage;
                UploadPolitic uploadPolitic;
                if (askMessageQueue.Count > 0)
                {
                    askMessage = askMessageQueue.Dequeue();
                    responseMessage = responseMessageQueue.Dequeue();
                    uploadPolitic = uploadPoliticQueue.Dequeue();
                    switch (uploadPolitic)
                    {
                        case UploadPolitic.UploadPunctual:
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadPunctualInternal(askMessage, responseMessage);
                            break;
                        case UploadPolitic.UploadCounter:
                            this.current_ask = askMessage;
                            this.expected_response = responseMessage;
                            this.start_info_value = askMessage.FieldINFO;
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            internalCounter = 0;
                            UploadCounterInternal(askMessage, responseMessage);
                            break;
                        case UploadPolitic.UploadNext:
                            this.current_ask = askMessage;
                            this.expected_response = responseMessage;
                            this.start_info_value = askMessage.FieldINFO;
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadNextInternal(askMessage, responseMessage);
                            break;
                        case UploadPolitic.UploadPlugged:
                            this.current_ask = askMessage;
                            this.expected_response = responseMessage;
                            this.expected_plug = responsePlugQueue.Dequeue();
                            this.start_info_value = askMessage.FieldINFO;
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadPluggedInternal(askMessage, responseMessage);
                            break;
                        default:
                            break;
                    }
                }
                else
                    this.Close();
            }
        }

        // politica per NX_UPLOAD
        // upload
        private void UploadNextInternal(IMessage ask, IMessage response)
        {
            session.Name = "UploadNextSession";
            sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnUploadNextSessionResult);
            this.UploadInternal(ask, response);
        }

        // sessionresult
        private void sc_OnUploadNextSessionResult(Session sessionResult)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnUploadNextSessionResult);

            sc.Close(session);
            
            // As with counter, success sends the ask again and failure moves on to the next entry.
            if (sessionResult.ExecuteOk)
            {
                sh = new SessionHelper();

                SessionItem[] sessionResults = sh.GetSessionItem(sessionResult);
                if (sessionResults != null)
                {
                    foreach (SessionItem sessionItemResult in sessionResults)
                        response_session.AddCommand(sessionItemResult.Message, sessionItemResult.Direction);
                }

                // modifica del comando semplicemente eliminando i
                // campi fi, opd e obd
                byte[] empty = new byte[1];
                // Each repeat after the first sends the same FT and FC with a one-byte zero INFO,
                // built through TryParse.
                empty[0] = 0x00;

                // expected_response stays the same for every repeat.
                this.current_ask = CommandController.TryParse(current_ask.FieldFT, current_ask.FieldFC, empty);
                
                sc = new SessionController();
                session = sc.CreateSession(string.Empty);

                UploadNextInternal(current_ask, expected_response);
            }
            else
            {
                IMessage askMessage;
                IMessage responseMessage;
                UploadPolitic uploadPolitic;
                if (askMessageQueue.Count > 0)
                {
                    askMessage = askMessageQueue.Dequeue();
                    responseMessage = responseMessageQueue.Dequeue();
                    uploadPolitic = uploadPoliticQueue.Dequeue();
                    switch (uploadPolitic)
                    {
                        case UploadPolitic.UploadPunctual:
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadPunctualInternal(askMessage, responseMessage);
                            break;
                        case UploadPolitic.UploadCounter:
                            this.current_ask = askMessage;
                            this.expected_response = responseMessage;
                            this.start_info_value = askMessage.FieldINFO;
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadCounterInternal(askMessage, responseMessage);
                            break;
                        case UploadPolitic.UploadNext:
                            this.current_ask = askMessage;
                            this.expected_response = responseMessage;
                            this.start_info_value = askMessage.FieldINFO;
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadNextInternal(askMessage, responseMessage);
                            break;
                        case UploadPolitic.UploadPlugged:
                            this.current_ask = askMessage;
                            this.expected_response = responseMessage;
                            this.expected_plug = responsePlugQueue.Dequeue();
                            this.start_info_value = askMessage.FieldINFO;
                            sc = new SessionController();
                            session = sc.CreateSession(string.Empty);
                            UploadPluggedInternal(askMessage, responseMessage);
                            break;
                        default:
                            break;
                    }
                }
                else
                    this.Close();
            }
        }

        // politica per OPEN400|6
        // upload
        private void UploadPluggedInternal(IMessage ask, IMessage response)
        {
            try
            {
                // The plugged ask goes straight to the core, outside any session; replies are
                // handled in core_OnDataReceived.
                if (core == null)
                    throw new Exception("Core not Initialized.");

                // Attached before sending so a quick reply is not missed; the ask is recorded in
                // response_session as IN before it goes out.
                core.OnDataReceived += new Core.OnDataReceivedEventHandler(core_OnDataReceived);
                response_session.AddCommand(ask, SessionItem.DirectionType.IN);
                // A false return from SendMessage is turned into an exception and handled by the
                // catch below.
                bool sended = core.SendMessage(ask);
                if (!sended)
                    throw new Exception("ASK message not sent.");
            }
            catch (Exception ex)
            {
                if (OnUploadResult != null)
                    OnUploadResult.Invoke(UploadError.Upload_Error, "Error uploading with plugged politic: " + ex.ToString(), null);
                // Detached on failure so a later message is not taken as a reply.
                if (core != null)
                    core.OnDataReceived -= new Core.OnDataReceivedEventHandler(core_OnDataReceived);
                this.safety_close = true;
                this.Close();
            }
        }    

        // ondatareceived
        private void core_OnDataReceived(object messageReceived)
        {
            // Handles each message the core delivers during a plugged entry: the plug ends the
            // entry, an ExecuteAck is only logged, and anything else must match expected_response
            // or the upload fails.
            IMessage receivedIMess = (IMessage)messageReceived;
            Log.WriteMessage("UPLOADLIB", "OnDataReceived", "receivedIMess message: " + receivedIMess.ToString());

            try
            {
                // CheckIfUnexpectedMessage returns true on mismatch, so false here means the plug
                // arrived. The plug check runs first, so a message matching both plug and reply
                // ends the entry.
                bool isAbsoluteUnexpMess = CheckIfUnexpectedMessage(expected_plug, receivedIMess);

                if (!isAbsoluteUnexpMess)
                {
                    // The plug is acknowledged before the handler is detached and the next entry
                    // starts.
                    core.SendMessage(new ExecuteAck());

                    core.OnDataReceived -= new Core.OnDataReceivedEventHandler(core_OnDataReceived);

                    IMessage askMessage;
                    IMessage responseMessage;
                    UploadPolitic uploadPolitic;
                    if (askMessageQueue.Count > 0)
                    {
                        askMessage = askMessageQueue.Dequeue();
                        responseMessage = responseMessageQueue.Dequeue();
                        uploadPolitic = uploadPoliticQueue.Dequeue();
                        switch (uploadPolitic)
                        {
                            case UploadPolitic.UploadPunctual:
                                sc = new SessionController();
                                session = sc.CreateSession(string.Empty);
                                UploadPunctualInternal(askMessage, responseMessage);
                                break;
                            case UploadPolitic.UploadCounter:
                                this.current_ask = askMessage;
                                this.expected_response = responseMessage;
                                this.start_info_value = askMessage.FieldINFO;
                                sc = new SessionController();
                                session = sc.CreateSession(string.Empty);
                                UploadCounterInternal(askMessage, responseMessage);
                                break;
                            case UploadPolitic.UploadNext:
                                this.current_ask = askMessage;
                                this.expected_response = responseMessage;
                                this.start_info_value = askMessage.FieldINFO;
                                sc = new SessionController();
                                session = sc.CreateSession(string.Empty);
                                UploadNextInternal(askMessage, responseMessage);
                                break;
                            case UploadPolitic.UploadPlugged:
                                this.current_ask = askMessage;
                                this.expected_response = responseMessage;
                                this.expected_plug = responsePlugQueue.Dequeue();
                                this.start_info_value = askMessage.FieldINFO;
                                sc = new SessionController();
                                session = sc.CreateSession(string.Empty);
                                UploadPluggedInternal(askMessage, responseMessage);
                                break;
                            default:
                                break;
                        }
                    }
                    else
                    {
                        lastMsgIsPluggedPolicy = true;
                        this.Close();
                    }
                }
                else
                {
                    // Acks from the device are recognised by their type name and otherwise
                    // ignored.
                    if ((receivedIMess.ToString().Equals("ExecuteAck")))
                    {
                        Log.WriteMessage("UPLOADLIB", "OnDataReceived", "ACK received");
                    }
                    else
                    {
                        Log.WriteMessage("UPLOADLIB", "OnDataReceived", "received msg--> " + receivedIMess.ToString() + " currentResponse--> " + expected_response.ToString());
                        // A matching reply is recorded as OUT and acknowledged; the entry stays
                        // open until the plug arrives, so several replies can be taken.
                        bool isPartialUnexpMess = CheckIfUnexpectedMessage(expected_response, receivedIMess);

                        if (!isPartialUnexpMess)
                        {
                            response_session.AddCommand(receivedIMess, SessionItem.DirectionType.OUT);
                            core.SendMessage(new ExecuteAck());
                        }
                        else
                            throw new Exception("Wrong message received: " + receivedIMess.ToString());
                    }
                }

            }
            catch (Exception ex)
            {
                // Any failure, a wrong message included, reports Upload_Error, detaches the
                // handler and closes without a second outcome.
                if (OnUploadResult != null)
                    OnUploadResult.Invoke(UploadError.Upload_Error, "Error uploading with plugged politic: " + ex.ToString(), null);
                core.OnDataReceived -= new Core.OnDataReceivedEventHandler(core_OnDataReceived);
                this.safety_close = true;
                this.Close();
            }
        }

        /// <summary>
        /// True when array1 equals array2 or is a prefix of it; a longer array1 gives false and an
        /// empty one true. Example: {0x10} against {0x10,0x02} is true, {0x10,0x02} against {0x10}
        /// false. Either array being null throws NullReferenceException.
        /// </summary>
        [ComVisible(false)]
        private bool ByteArrayCompare(byte[] array1, byte[] array2)
        {
            if (array1.Length <= array2.Length)
            {
                for (int i = 0; i < array1.Length; i++)
                {
                    if (array1[i] != array2[i])
                        return false;
                }
                return true;
            }
            else
                return false;

        }

        /// <summary>
        /// Returns true when received does not match expected. Commands found in CommandsList under
        /// their ToString are checked on FT, FC and, when expected has one, PD; others only on FT
        /// and FC. FC and PD are compared with expected first, so received fields may carry extra
        /// trailing bytes.
        /// </summary>
        [ComVisible(false)]
        private bool CheckIfUnexpectedMessage(IMessage expected, IMessage received)
        {
            bool unexpmessage = false;
            //controlliamo che il comando sia presente nella lista in modo da
            //controllare la validità dei valori di ogni campo con i valori attesi
            if (CommandController.CommandsList.ContainsKey(expected.ToString()))
            {
                if (expected.FieldFT != received.FieldFT)
                    unexpmessage = true;
                if (!ByteArrayCompare(expected.FieldFC, received.FieldFC))
                    unexpmessage = true;
                if (expected.FieldPD != null)
                {
                    if (!ByteArrayCompare(expected.FieldPD, received.FieldPD))
                        unexpmessage = true;
                }
            }
            //o se non è presente si controlla solo il fieldft e il fieldfc
            else
            {
                if (expected.FieldFT != received.FieldFT)
                    unexpmessage = true;
                if (!ByteArrayCompare(expected.FieldFC, received.FieldFC))
                    unexpmessage = true;
            }

            return unexpmessage;
        }

        #endregion UPLOAD_MECHANISM

        /// <summary>
        /// Hex of the whole array; gap is the number of bytes in each group.
        /// </summary>
        internal static string BytesToString(byte[] bytes, int gap)
        {
            return BytesToString(bytes, 0, bytes.Length, gap);
        }

        /// <summary>
        /// Writes each byte as two lowercase hex digits and puts two spaces before every gap-th
        /// byte; a gap of zero or less adds none. Example: {0x01,0xAB,0x10} with gap 2 gives "01ab
        /// 10". A length of -1 means up to the end.
        /// </summary>
        internal static string BytesToString(byte[] byteArray, int offset, int length, int gap)
        {
            if (byteArray == null)
                throw new ArgumentNullException("byteArray");
            System.Text.StringBuilder theStringBuilder = new System.Text.StringBuilder(byteArray.Length * 2);
            // An empty array returns before the range check, so offset and length are then
            // ignored.
            if (byteArray.Length == 0)
                return string.Empty;

            if (length == -1)
                length = byteArray.Length - offset;

            // A negative length other than -1 passes this check and yields an empty string.
            if (offset < 0 || offset + length > byteArray.Length)
                throw new ArgumentOutOfRangeException("offset", offset, "offset is negative or beyond the byte array length");
            for (int i = 0; i < length; ++i)
            {
                string hexValue = string.Format("{0:x2}", byteArray[offset + i]);
                if (i > 0 && gap > 0 && (i % gap) == 0)
                    theStringBuilder.Append("  ");
                theStringBuilder.Append(hexValue);
            }

            return theStringBuilder.ToString();
        }
    }
}
