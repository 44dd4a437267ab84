/*
 * Runs a scripted message exchange with the device through a Core object that every Session
 * instance shares: callers fill a queue of SessionItems, each an outgoing or expected incoming
 * Message, then call Execute. Execute subscribes to the Core's data and error events and sends the
 * first outgoing item; every later step runs in core_OnDataReceived. That handler answers ACKs by
 * sending the next item, answers NACKs by stopping or skipping ahead according to stopSession, and
 * otherwise checks a reply against the expected input, validates it and acknowledges it. Each item
 * sent or accepted is copied into responseSession, which OnInternalSessionResult receives together
 * with its ExecuteOk flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Nit.Pelsario.Comm.Command;

namespace Nit.Pelsario.Comm.SessionManager
{
    /// <summary>
    /// A COM-exposed session; AutoDual generates a dual class interface, members marked
    /// ComVisible(false) stay hidden from COM clients, and the DispId attributes fix the dispatch
    /// numbers COM callers bind to.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.GuidAttribute("362F22D9-985F-4e03-A5EA-D4C60A3D9CAB")]
    public class Session
    {
        #region Costructor

        /// <summary>
        /// Leaves messageQueue null and does not set core, so Init must run before AddCommand,
        /// AddCommandFromType, Execute or DumpSession.
        /// </summary>
        public Session()
        {
        }

        /// <summary>
        /// Same as calling the default constructor and then Init(name).
        /// </summary>
        public Session(string name)
        {
            this.Init(name);
        }
        #endregion
                
        #region Public Methods
        /// <summary>
        /// Esegue la sessione asincronamente
        /// </summary>
        /// <returns></returns>
        [System.Runtime.InteropServices.ComVisible(false)]
        public bool Execute()
        {
            try
            {
                // When the Core is not connected, Execute returns false before attaching handlers
                // or touching the queue.
                if (core.IsConnected)
                {
                    // Zero or less leaves the Core's SendRetryCount as it is; because core is
                    // static, a value set by an earlier session carries over.
                    if (this.numOfRetry > 0)
                        core.SendRetryCount = this.numOfRetry;

                    // The handlers are attached before anything is sent, so that a reply raised
                    // while or soon after SendMessage runs still reaches this session.
                    core.OnDataReceived += new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                    core.OnError += new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);

                    // A fresh transcript for each run; its constructor calls Init, which also
                    // assigns the static core again from CoreFactory.
                    responseSession = new Session(this.Name);

                    if (messageQueue.Count > 0)
                    {
                        // Only an Output head is sent here; when the queue starts with an Input
                        // item nothing is sent and the session waits, handlers attached, for the
                        // device to speak first.
                        if (this.messageQueue.Peek().Direction == SessionItem.DirectionType.Output)
                        {
                            // The item's stopSession flag is copied into the transcript entry,
                            // where the NACK branch of core_OnDataReceived later reads it through
                            // Last().
                            bool stopSession = this.messageQueue.Peek().stopSession;
                            Message msg = (Message)this.messageQueue.Dequeue().Message;
                            responseSession.AddCommand(msg, SessionItem.DirectionType.Output, stopSession);

                            bool result = false;

                            // Blocked sending needs a positive MaxMsgLenght and more or less than
                            // one block; with MaxMsgLenght 0 the && stops before
                            // NumOfBlockedMessages is called and SendMessage is used, and a
                            // message that fits one block (count 1) also goes through SendMessage.
                            if (this.MaxMsgLenght > 0 && core.NumOfBlockedMessages(msg, MaxMsgLenght) != 1)
                            {
                                result = core.SendBlockedMessage(msg, this.MaxMsgLenght);
                            }
                            else
                            {
                                result = core.SendMessage(msg);
                            }

                            // A failed send detaches both handlers and raises neither event, and
                            // Execute still returns true below.
                            if (!result)
                            {
                                core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                                core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                            }
                        }
                    }
                    else
                    {
                        // An empty queue finishes at once: the transcript is marked successful and
                        // the result event fires synchronously inside Execute.
                        this.responseSession.ExecuteOk = true;

                        if (this.OnInternalSessionResult != null)
                            this.OnInternalSessionResult(this.responseSession);

                        core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                        core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                    }
                }
                else
                    return false;
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // True means the exchange was started or finished at once; its outcome arrives only
            // through OnInternalSessionResult or OnInternalSessionError.
            return true;
        }

        /// <summary>
        /// Prefix match: true when array1 is no longer than array2 and equals its first
        /// array1.Length bytes. For example {0x01,0x02} against {0x01,0x02,0x03} gives true, while
        /// {0x01,0x02} against {0x01} gives false because the first array is longer.
        /// </summary>
        [System.Runtime.InteropServices.ComVisible(false)]
        private bool ByteArrayCompare(byte[] array1, byte[] array2)
        {
            if (array1.Length <= array2.Length)
            {
                for (int i = 0; i < array1.Length; i++)
                {
                    if (array1[i] != array2[i])
                    {
                        return false; // if the values at any index don't match, the arrays aren't equal. return false.
                    }
                }
                return true; // if all iterations were completed, then the arrays are equal. return true.
            }
            return false;
        }

        /// <summary>
        /// Closes the session
        /// </summary>
        [System.Runtime.InteropServices.ComVisible(false)]
        public void Close()
        {
            // Only detaches the Core handlers, ending further processing; the queue and transcript
            // are kept. Removing a handler that is not attached has no effect on a C# event.
            try
            {
                core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Converte un array di byte in una stringa di caratteri Hex
        /// </summary>
        /// <param name="bytes"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.ComVisible(false)]
        private string GetBytesToHexString(byte[] bytes)
        {
            // Two uppercase hex digits per byte with no separator, so {0x0A, 0xFF} becomes "0AFF";
            // an empty array gives an empty string.
            StringBuilder hexString = new StringBuilder(bytes.Length);

            for (int i = 0; i < bytes.Length; i++)
            {
                hexString.Append(bytes[i].ToString("X2"));
            }

            return hexString.ToString();
        }

        /// <summary>
        /// Arrivo dati dal Core
        /// </summary>
        /// <param name="messageReceived"></param>
        [System.Runtime.InteropServices.ComVisible(false)]
        private void core_OnDataReceived(object messageReceived)
        {
            // Messages are sorted by the text of ToString: one containing "ExecuteNack" is a
            // server NACK, one containing "ExecuteAck" is an ACK, and anything else is treated as
            // a data reply to compare against the queue head.
            try
            {
                Message messageResponse = null;

                //Controllo se è un messaggio di NACK del server
                if (messageReceived.ToString().IndexOf("ExecuteNack") >= 0)
                {
                    //Controllo se ho ricevuto un messaggio di stop o meno
                    if (this.responseSession.CommandsQueue.Last<SessionItem>().stopSession)
                    {
                        // The last transcript entry is the most recent message, which right after
                        // a send is the message just sent; with its stopSession true, the default
                        // from the two-argument AddCommand, a NACK ends the session as failed.
                        this.responseSession.ExecuteOk = false;

                        if (this.OnInternalSessionResult != null)
                            this.OnInternalSessionResult(this.responseSession);

                        core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                        core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                    }
                    else
                    {
                        //Controllo se ho un messaggio in input da dover ricevere e lo elimino                            
                        if (this.messageQueue.Count > 0)
                            if (this.messageQueue.Peek().Direction == SessionItem.DirectionType.Input)
                                messageResponse = (Message)this.messageQueue.Dequeue().Message;

                        //Controllo se ci sono messaggi da inviare
                        if (this.messageQueue.Count > 0)
                        {
                            // With stopSession false the NACK is tolerated: a pending Input item
                            // is dropped unreceived above, and the next Output item, if any, is
                            // sent as usual.
                            if (this.messageQueue.Peek().Direction == SessionItem.DirectionType.Output)
                            {
                                bool stopSession = this.messageQueue.Peek().stopSession;
                                Message Msg = (Message)this.messageQueue.Dequeue().Message;
                                responseSession.AddCommand(Msg, SessionItem.DirectionType.Output, stopSession);

                                // Same send choice as in Execute, folded into one conditional:
                                // blocked send when MaxMsgLenght is positive and the message needs
                                // other than one block, plain send otherwise; a false result
                                // detaches the handlers.
                                if (!(this.MaxMsgLenght > 0 && core.NumOfBlockedMessages(Msg, MaxMsgLenght) != 1 ? core.SendBlockedMessage(Msg, this.MaxMsgLenght) : core.SendMessage(Msg)))
                                {
                                    core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                                    core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                                }
                            }
                        }
                        else
                        {
                            // A tolerated NACK on the last queued item still ends the session as
                            // successful.
                            this.responseSession.ExecuteOk = true;

                            if (this.OnInternalSessionResult != null)
                                this.OnInternalSessionResult(this.responseSession);

                            core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                            core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                        }
                    }
                }
                else if (messageReceived.ToString().IndexOf("ExecuteAck") >= 0) // Controllo se è un messaggio di ACK del server
                {
                    // "ExecuteAckCont" also contains "ExecuteAck", so this test makes such a
                    // message do nothing: no send, queue untouched, handlers kept.
                    if (messageReceived.ToString().IndexOf("ExecuteAckCont") < 0)
                    {
                        //Controllo se ci sono messaggi da inviare
                        if (this.messageQueue.Count > 0)
                        {
                            // When the head is an Input item, an ACK sends nothing and the session
                            // waits for that reply.
                            if (this.messageQueue.Peek().Direction == SessionItem.DirectionType.Output)
                            {
                                bool stopSession = this.messageQueue.Peek().stopSession;
                                Message Msg = (Message)this.messageQueue.Dequeue().Message;
                                responseSession.AddCommand(Msg, SessionItem.DirectionType.Output, stopSession);

                                bool result = false;

                                if (this.MaxMsgLenght > 0 && core.NumOfBlockedMessages(Msg, MaxMsgLenght) != 1)
                                {
                                    result = core.SendBlockedMessage(Msg, this.MaxMsgLenght);
                                }
                                else
                                {
                                    result = core.SendMessage(Msg);
                                }

                                if (!result)
                                {
                                    core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                                    core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                                }
                            }
                        }
                        else
                        {
                            this.responseSession.ExecuteOk = true;

                            if (this.OnInternalSessionResult != null)
                                this.OnInternalSessionResult(this.responseSession);

                            core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                            core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                        }
                    }
                }
                else
                {
                    // Starts true only for an empty queue, where any data reply is unexpected;
                    // otherwise the checks below can only set it.
                    bool unexpecter_message = this.messageQueue.Count == 0;
                    if (this.messageQueue.Count > 0)
                    {
                        if (this.messageQueue.Peek().Direction == SessionItem.DirectionType.Input)
                        {
                            // When the expected message's name is a registered command, its FT, FC
                            // and PD fields must match; for any other name only FT and FC are
                            // compared.
                            if (Nit.Pelsario.Comm.CommandManager.CommandController.CommandsList.ContainsKey(this.messageQueue.Peek().Message.ToString()))
                            {
                                // start: uguaglianza fondamentale
                                if (this.messageQueue.Peek().Message.FieldFT != ((Message)(messageReceived)).FieldFT)
                                    unexpecter_message = true;

                                // The expected FC must be a prefix of the received one; for
                                // example, expected {0x01,0x02} accepts a received
                                // {0x01,0x02,0x03}.
                                if (!this.ByteArrayCompare(this.messageQueue.Peek().Message.FieldFC, ((Nit.Pelsario.Comm.Command.Message)(messageReceived)).FieldFC))
                                    unexpecter_message = true;

                                // An expected message without PD accepts any PD in the reply.
                                if (this.messageQueue.Peek().Message.FieldPD != null)
                                    if (!this.ByteArrayCompare(this.messageQueue.Peek().Message.FieldPD, ((Nit.Pelsario.Comm.Command.Message)(messageReceived)).FieldPD))
                                        unexpecter_message = true;
                                // end
                            }
                            else
                            {
                                // FT must be equal and FC a prefix, as in the registered-command
                                // case, but PD is ignored.
                                if (this.messageQueue.Peek().Message.FieldFT != ((Message)(messageReceived)).FieldFT)
                                    unexpecter_message = true;

                                if (!this.ByteArrayCompare(this.messageQueue.Peek().Message.FieldFC, ((Nit.Pelsario.Comm.Command.Message)(messageReceived)).FieldFC))
                                    unexpecter_message = true;
                            }
                        }
                        else
                            unexpecter_message = true;

                    }

                    // On mismatch the queue is not advanced and the handlers stay attached, so a
                    // later matching reply can still continue the session; only the error event
                    // fires, not the result event.
                    if (unexpecter_message)
                    {
                        this.responseSession.ExecuteOk = false;
                        
                        // Writes the received message's text to the shared log before the error
                        // event is raised.
                        Nit.CalraVia.Common.Logger.Log.WriteMessage("Nit.PelsaRio.Comm.SessionManager", "core_OnDataReceived", "Unespected message: " + messageReceived.ToString());
                        
                        if (this.OnInternalSessionError != null)
                            this.OnInternalSessionError(Nit.Pelsario.Comm.Core.Core.Error.UnexpectedMessage);
                    }
                    else
                    {
                        // The reply matched, so the expected item is consumed; its Validate
                        // callback is used below.
                        SessionItem SessItem = this.messageQueue.Dequeue();
                        Message msg = (Message)messageReceived;

                        // Added to the transcript before validation, so the validator sees the
                        // received message as the transcript's last entry; the two-argument
                        // overload gives it stopSession true.
                        this.responseSession.AddCommand((Message)messageReceived, SessionItem.DirectionType.Input);

                        bool isOkToAck = true;

                        // An item without a Validate callback is always acknowledged.
                        if (SessItem.Validate != null)
                        {
                            if (!SessItem.Validate(this.responseSession))
                                isOkToAck = false;
                        }

                        if (!isOkToAck)
                        {
                            // Rejected input: the result event fires with ExecuteOk false before
                            // the ACK is sent and the handlers are removed.
                            this.responseSession.ExecuteOk = false;

                            if (this.OnInternalSessionResult != null)
                                this.OnInternalSessionResult(this.responseSession);

                            // The device still gets an ACK even when validation fails; the ACK is
                            // a clone of the registered "ExecuteAck" template.
                            core.SendMessage((Message)(Nit.Pelsario.Comm.CommandManager.CommandController.CommandsList["ExecuteAck"].Clone()));

                            core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                            core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                        }
                        else if (!core.SendMessage((Message)(Nit.Pelsario.Comm.CommandManager.CommandController.CommandsList["ExecuteAck"].Clone())))
                        {
                            // The ACK could not be sent, so the session stops silently, with no
                            // result or error event.
                            core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                            core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                        }
                        else
                        {
                            // After a successful ACK, the next Output item, if present, is sent
                            // with the same blocked or plain rule; an Input head makes the session
                            // wait again.
                            if (this.messageQueue.Count > 0)
                            {
                                if (this.messageQueue.Peek().Direction == SessionItem.DirectionType.Output)
                                {
                                    bool stopSession = this.messageQueue.Peek().stopSession;
                                    Message Msg = (Message)this.messageQueue.Dequeue().Message;
                                    responseSession.AddCommand(Msg, SessionItem.DirectionType.Output, stopSession);

                                    bool result = false;

                                    if (this.MaxMsgLenght > 0 && core.NumOfBlockedMessages(Msg, MaxMsgLenght) != 1)
                                    {
                                        result = core.SendBlockedMessage(Msg, this.MaxMsgLenght);
                                    }
                                    else
                                    {
                                        result = core.SendMessage(Msg);
                                    }

                                    if (!result)
                                    {
                                        core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                                        core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                                    }
                                }
                            }
                            else
                            {
                                // Nothing left to exchange: success is reported with the full
                                // transcript and the handlers are detached.
                                this.responseSession.ExecuteOk = true;

                                if (this.OnInternalSessionResult != null)
                                    this.OnInternalSessionResult(this.responseSession);

                                core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
                                core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Arrivo Errori dal Core
        /// </summary>
        /// <param name="error"></param>
        [System.Runtime.InteropServices.ComVisible(false)]
        private void core_OnError(Nit.Pelsario.Comm.Core.Core.Error error)
        {
            // Core errors are forwarded unchanged and end the session; ExecuteOk is not touched,
            // and no result event is raised.
            if (this.OnInternalSessionError != null)
                this.OnInternalSessionError(error);

            core.OnDataReceived -= new Pelsario.Comm.Core.Core.OnDataReceivedEventHandler(core_OnDataReceived);
            core.OnError -= new Pelsario.Comm.Core.Core.OnErrorEventHandler(core_OnError);

        }

        /// <summary>
        /// Inizializza la sessione
        /// </summary>
        [System.Runtime.InteropServices.DispId(2)]
        public void Init(string name)
        {
            // Replaces any earlier queue, so calling Init again discards queued items; it also
            // assigns the static core, shared by every Session.
            this.Name = name;
            this.messageQueue = new Queue<SessionItem>();
            core = Nit.Pelsario.Comm.Core.CoreFactory.GetCore();
        }

        /// <summary>
        /// Aggiunge un comando alla lista
        /// </summary>
        [System.Runtime.InteropServices.DispId(3)]
        public SessionItem AddCommand(IMessage message, SessionItem.DirectionType direction)
        {
            // The returned item lets the caller set Validate; this overload leaves stopSession
            // true, so a NACK to this item stops the session.
            SessionItem sItem = new SessionItem(message, direction);

            this.messageQueue.Enqueue(sItem);
            return sItem;
        }

        /// <summary>
        /// Aggiunge un comando alla lista
        /// </summary>
        [System.Runtime.InteropServices.DispId(7)]
        public SessionItem AddCommand(IMessage message, SessionItem.DirectionType direction, bool stopSession)
        {
            // Like the overload above, but with an explicit stopSession; false lets a NACK be
            // skipped past.
            SessionItem sItem = new SessionItem(message, direction, stopSession);

            this.messageQueue.Enqueue(sItem);
            return sItem;
        }

        /// <summary>
        /// Aggiunge un comando alla lista
        /// </summary>
        /// <param name="messageType"></param>
        /// <param name="direction"></param>
        [System.Runtime.InteropServices.DispId(8)]
        public SessionItem AddCommandFromType(string messageType, SessionItem.DirectionType direction, bool stopSession)
        {
            SessionItem sItem = null;

            try
            {
                // Enqueues a clone of the registered template rather than the template itself, so
                // callers that change fields on the returned item's Message do not alter the
                // template.
                IMessage msg = Nit.Pelsario.Comm.CommandManager.CommandController.CommandsList[messageType].Clone();
                sItem = new SessionItem(msg, direction, stopSession);

                this.messageQueue.Enqueue(sItem);
            }
            catch
            {
                // Any failure, including a name missing from CommandsList, becomes this generic
                // exception, and nothing is enqueued.
                throw new Exception("Unknown command type");
            }

            return sItem;
        }

        /// <summary>
        /// Aggiunge un comando alla lista
        /// </summary>
        /// <param name="messageType"></param>
        /// <param name="direction"></param>
        [System.Runtime.InteropServices.DispId(4)]
        public SessionItem AddCommandFromType(string messageType, SessionItem.DirectionType direction)
        {
            SessionItem sItem = null;

            try
            {
                IMessage msg = Nit.Pelsario.Comm.CommandManager.CommandController.CommandsList[messageType].Clone();
                sItem = new SessionItem(msg, direction);

                this.messageQueue.Enqueue(sItem);
            }
            catch
            {
                throw new Exception("Unknown command type");
            }

            return sItem;
        }

        /// <summary>
        /// Dump sulla sessione 
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        [System.Runtime.InteropServices.DispId(9)]
        public Boolean DumpSession(string fileName)
        {
            try
            {
                // Writes a semicolon-separated table: one header row, then one row per queued item
                // with its name, FT, FC, PD, INFO, direction and full encoded bytes.
                string dumpSeparator = ";";

                // The second argument false overwrites an existing file instead of appending.
                System.IO.StreamWriter sw = new System.IO.StreamWriter(fileName, false);
                sw.WriteLine("MessageName" + dumpSeparator + "FT" + dumpSeparator + "FC" + dumpSeparator + "PD" + dumpSeparator + "INFO" + dumpSeparator + "DIRECTION"+ dumpSeparator + "Byte");

                string dumpString;
                // Reads the live queue: after Execute, items already sent or received are gone,
                // while a transcript from OnInternalSessionResult still holds the whole exchange.
                foreach (SessionItem item in messageQueue)
                {
                    dumpString = item.Message.ToString() + dumpSeparator;
                    // FT is one byte, so it always shows as two hex digits; a null FC, PD or INFO
                    // below leaves an empty column.
                    dumpString = dumpString + GetBytesToHexString(new byte[1] { item.Message.FieldFT }) + dumpSeparator;
                    dumpString = dumpString + (item.Message.FieldFC != null ? GetBytesToHexString(item.Message.FieldFC) : "") + dumpSeparator;
                    dumpString = dumpString + (item.Message.FieldPD != null ? GetBytesToHexString(item.Message.FieldPD) : "") + dumpSeparator;
                    dumpString = dumpString + (item.Message.FieldINFO != null ? GetBytesToHexString(item.Message.FieldINFO) : "") + dumpSeparator;
                    // Written with Enum.ToString; several DirectionType names share each value, so
                    // which name appears is not fixed by this code.
                    dumpString = dumpString + item.Direction + dumpSeparator;
                    dumpString = dumpString + GetBytesToHexString(item.Message.ToByteArray());

                    sw.WriteLine(dumpString);                   
                }
                sw.Close();
            }
            catch (Exception)
            {
                // Any I/O or formatting failure is reported as false instead of an exception.
                return false;
            }

            return true;
        }
        #endregion

        #region Delegates

        /// <summary>
        /// Delegato sull'evento sulla risposta della sessione
        /// </summary>
        [System.Runtime.InteropServices.GuidAttribute("2A958C2C-15EB-4680-8540-14B1D3AFF8DC")]
        public delegate void OnInternalSessionResultEventHandler(Session sessionResult);

        /// <summary>
        /// Delegato sull'evento sull'errore della sessione
        /// </summary>
        [System.Runtime.InteropServices.GuidAttribute("B2766F85-8E51-41b9-BFB1-DDF08ED6D8A4")]
        public delegate void OnInternalSessionErrorEventHandler(Pelsario.Comm.Core.Core.Error error);
        #endregion

        #region Public Properties

        /// <summary>
        /// Returns the same queue object, not a copy, so changes made through it affect what
        /// Execute and the data handler process.
        /// </summary>
        [System.Runtime.InteropServices.ComVisible(false)]
        public Queue<SessionItem> CommandsQueue
        {
            get { return this.messageQueue; }
        }

        [System.Runtime.InteropServices.DispId(1)]
        public string Name { get; set; }

        /// <summary>
        /// Set by the session flow on the transcript passed to OnInternalSessionResult, true for a
        /// completed exchange and false after a stopping NACK, a rejected validation or an
        /// unexpected reply.
        /// </summary>
        [System.Runtime.InteropServices.ComVisible(false)]
        public bool ExecuteOk 
        { 
            get { return this.executeOk; } 
            set { this.executeOk = value; } 
        }

        /// <summary>
        /// Zero or less disables blocked sending; a positive value is the block size passed to
        /// NumOfBlockedMessages and SendBlockedMessage.
        /// </summary>
        [System.Runtime.InteropServices.ComVisible(false)]
        public int MaxMsgLenght
        {
            get { return this.maxMsgLenght; }
            set { this.maxMsgLenght = value; }
        }

        /// <summary>
        /// Only a positive value is applied to the Core, when Execute runs.
        /// </summary>
        [System.Runtime.InteropServices.ComVisible(false)]
        public int NumOfRetry
        {
            get { return this.numOfRetry; }
            set { this.numOfRetry = value; }
        }

        /// <summary>
        /// Evento sulla risposta dalla sessione
        /// </summary>
        [System.Runtime.InteropServices.DispId(5)]
        public event OnInternalSessionResultEventHandler OnInternalSessionResult;

        /// <summary>
        /// Evento sull'errore dalla sessione
        /// </summary>
        [System.Runtime.InteropServices.DispId(6)]
        public event OnInternalSessionErrorEventHandler OnInternalSessionError;
        #endregion

        #region Private Variables

        /// <summary>
        /// Static, so every Session reads and writes the same Core; each Init assigns it again from
        /// CoreFactory.
        /// </summary>
        [System.Runtime.InteropServices.ComVisible(false)]
        private static Nit.Pelsario.Comm.Core.Core core;

        /// <summary>
        /// Lista contenete le informazioni sui comandi
        /// </summary>
        [System.Runtime.InteropServices.ComVisible(false)]
        private Queue<SessionItem> messageQueue;

        /// <summary>
        /// The transcript built by Execute and the data handler; it is what the result event passes
        /// out, and its last entry decides how a NACK is handled.
        /// </summary>
        [System.Runtime.InteropServices.ComVisible(false)]
        private Session responseSession;

        [System.Runtime.InteropServices.ComVisible(false)]
        private bool executeOk;

        [System.Runtime.InteropServices.ComVisible(false)]
        private int maxMsgLenght;

        [System.Runtime.InteropServices.ComVisible(false)]
        private int numOfRetry;

        #endregion
    }
}
