/*
 * Builds command sessions from XML and runs them one at a time for COM clients, and provides a
 * helper that splits and inspects sessions. CreateSessionFromXml walks the children of the session
 * element, finds each referenced frame by id under frames or, failing that, answers, and decodes
 * its hex ft, fc, pd and info fields into bytes. It then resolves a message object through
 * searchMessage and appends it as an input or output command. Execute marks the controller busy,
 * subscribes to the session's internal result and error events and starts it. Either internal
 * handler forwards the outcome to COM clients, clears the busy flag and unsubscribes.
 */
using Nit.Pelsario.Comm.CommandManager;
using System;
using System.Collections.Generic;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.Command;
using System.Xml;
using System.Xml.XPath;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.SessionManager
{
    /// <summary>
    /// COM event source interface for SessionController; clients bind to the dispatch ids 1 and 2,
    /// so these ids must stay stable for existing clients.
    /// </summary>
    [GuidAttribute("3769316F-0C8A-44f1-B44B-8673FF3EF097")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    /// <summary>
    /// This interface contains the methods to register as component events interface
    /// </summary>
    public interface ISessionControllerEvents
    {
        [DispId(1)]
        void OnSessionResult(Session sessionResult);
        [DispId(2)]
        void OnSessionError(Core.Core.Error error);

    };

    /// <summary>
    /// Classe del controller delle sessioni
    /// Il controller si occupa di gestire tutto il flusso delle sessioni di comandi.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComSourceInterfaces(typeof(ISessionControllerEvents))]
    [GuidAttribute("795CB266-DDC6-4218-B57B-9D5C7E9AC2D1")]
    public class SessionController
    {
        /// <summary>
        /// The delegate signatures must match the methods of ISessionControllerEvents with the same
        /// names, because COM interop maps each event to the source-interface method of that name.
        /// </summary>
        [GuidAttribute("7235A2D5-0F66-4750-98B8-0B54FBEBE6B1")]
        public delegate void OnSessionErrorEventHandler(Nit.Pelsario.Comm.Core.Core.Error error);

        [GuidAttribute("F80CE1A4-95DC-4c8b-AD9E-38D42E0BC8BD")]
        public delegate void OnSessionResultEventHandler(Session sessionResult);

        /// <summary>
        /// Busy flag set by Execute and cleared only by the internal result and error handlers;
        /// while it is true, Execute throws instead of starting another session.
        /// </summary>
        [ComVisible(false)]
        private bool sessionInExecution = false;

        /// <summary>
        /// Keeps the session whose internal events were subscribed, so the handlers can unsubscribe
        /// from that same object when it finishes.
        /// </summary>
        [ComVisible(false)]
        private Session sessionObjInExecution =null;
        
        /// <summary>
        /// Clients can poll this before calling Execute to avoid the exception thrown while a
        /// session is running.
        /// </summary>
        [DispId(3)]
        public bool SessionInExecution
        {
            get { return this.sessionInExecution; }
        }
        #region Events
        /// <summary>
        /// Raised from the internal handlers; each event is null when nobody has subscribed, so it
        /// is checked before being invoked.
        /// </summary>
        [DispId(7)]
        public event OnSessionResultEventHandler OnSessionResult;
        [DispId(8)]
		public event OnSessionErrorEventHandler OnSessionError;
        #endregion
        
        /// <summary>
        /// Metodo per la creazione di una nuova sessione, ha come parametro in input il nome della sessione. 
        /// Restituisce un oggetto Session vuoto pronto per essere popolato
        /// </summary>
        [DispId(4)]
        public Session CreateSession(string name)
        {
            // The session starts with no commands; callers fill it later with AddCommand.
            return new Session(name);
        }
        /// <summary>
        /// Metodo per la creazione di una nuova sessione, ha come parametro in input una stringa XML contenente la sessione
        /// </summary>
        [DispId(5)]
        public Session CreateSessionFromXml(string xml)
        {
            string messageName;
            XmlNode messageSearch;
            XmlNodeList sessionChildList;

            Byte ft = 0;
            Byte[] fc = null;
            Byte[] pd = null;
            Byte[] info = null;
            Int32 j, i;

            #region Load Xml sessione
            // The session starts unnamed and gets its name from the XML; a null or empty xml
            // string returns this empty session unchanged.
            Session returnSession = new Session(string.Empty);
            XmlDocument massXmlDoc = new XmlDocument();
            // With no resolver, LoadXml does not fetch external DTDs or entities referenced by the
            // document.
            massXmlDoc.XmlResolver = null;
            try
            {
                if (!string.IsNullOrEmpty(xml))
                {
                    massXmlDoc.LoadXml(xml);
                    if (massXmlDoc != null)
                    {
                        XmlElement massXmlFather = (XmlElement)massXmlDoc.DocumentElement; //esamina il documento

                        returnSession.Name = massXmlFather.SelectSingleNode(string.Format("//session")).Attributes["name"].Value;                           //questa parte continua ad iterare per tutti i frame contenuti dalla sessione 
                        // Each direct child of the session element is a reference: its element
                        // name selects the element kind and its trimmed text is the id. For
                        // example, a child frame element with text " 7 " becomes the query
                        // //frames/frame[normalize-space(id)='7'].
                        sessionChildList = massXmlFather.SelectNodes(string.Format("//session/*"));
                        foreach (XmlNode childNode in sessionChildList)
                        {
                            // Frames are searched first; only when no frame matches is the same
                            // reference looked up under answers, and the two branches decode the
                            // fields separately.
                            messageSearch = massXmlDoc.SelectSingleNode(string.Format("//frames/{0}[normalize-space(id)='{1}']", childNode.Name, childNode.InnerText.Trim()));
                            if (messageSearch == null)
                            {
                                // The optional name attribute of the matched answer becomes the
                                // key that searchMessage tries first; without it, lookup relies on
                                // the decoded fields.
                                messageSearch = massXmlDoc.SelectSingleNode(string.Format("//answers/{0}[normalize-space(id)='{1}']", childNode.Name, childNode.InnerText.Trim()));
                                messageName = null;
                                if (messageSearch.Attributes["name"] != null)
                                {
                                    messageName = messageSearch.Attributes["name"].Value; ;
                                }

                                messageSearch = massXmlDoc.SelectSingleNode(string.Format("//answers/{0}[normalize-space(id)='{1}']/ft", childNode.Name, childNode.InnerText.Trim()));
                                string ft_string = messageSearch.InnerText;
                                if (!String.IsNullOrEmpty(ft_string))
                                {
                                    // ft is a single byte written in hex, for example "1A" gives
                                    // 26; a value above FF makes Convert.ToByte throw an
                                    // OverflowException.
                                    ft = Convert.ToByte(ft_string, 16);
                                }
                                messageSearch = massXmlDoc.SelectSingleNode(string.Format("//answers/{0}[normalize-space(id)='{1}']/fc", childNode.Name, childNode.InnerText.Trim()));
                                string fc_string = messageSearch.InnerText;

                                if (!String.IsNullOrEmpty(fc_string))
                                {
                                    // Each pair of hex digits becomes one byte, so "0102AB" gives
                                    // the three bytes 0x01, 0x02, 0xAB. The string must have even
                                    // length: with an odd length the last Substring call runs past
                                    // the end and throws.
                                    fc = new Byte[fc_string.Length / 2];
                                    j = 0;
                                    for (i = 0; i < fc_string.Length; i += 2)
                                    {
                                        fc[j++] = Convert.ToByte(fc_string.Substring(i, 2), 16);
                                    }
                                }
                                else
                                {
                                    fc = null;
                                }


                                // The pd element is optional: its val attribute carries the pd
                                // bytes and its inner text carries the info bytes, and when the
                                // element is absent both are cleared.
                                messageSearch = massXmlDoc.SelectSingleNode(string.Format("//answers/{0}[normalize-space(id)='{1}']/pd", childNode.Name, childNode.InnerText.Trim()));
                                if (messageSearch != null)
                                {

                                    if (messageSearch.Attributes["val"] != null)
                                    {
                                        string pd_string = messageSearch.Attributes["val"].Value;
                                        if (!String.IsNullOrEmpty(pd_string))
                                        {
                                            pd = new Byte[pd_string.Length / 2];
                                            j = 0;
                                            for (i = 0; i < pd_string.Length; i += 2)
                                            {
                                                pd[j++] = Convert.ToByte(pd_string.Substring(i, 2), 16);
                                            }
                                        }
                                        else
                                        {
                                            pd = null;
                                        }
                                    }
                                    else
                                    {
                                        pd = null;
                                    }

                                    // In this branch the info text is taken without trimming,
                                    // whereas the frames branch trims it before decoding.
                                    string info_string = messageSearch.InnerText;
                                    if (!String.IsNullOrEmpty(info_string))
                                    {
                                        info = new Byte[info_string.Length / 2];
                                        j = 0;
                                        for (i = 0; i < info_string.Length; i += 2)
                                        {
                                            info[j++] = Convert.ToByte(info_string.Substring(i, 2), 16);
                                        }
                                    }
                                    else
                                    {
                                        info = null;
                                    }
                                }
                                else
                                {
                                    pd = null;
                                    info = null;
                                }


                                #region Ricerca del tipo di mess
                                Nit.Pelsario.Comm.Command.Message tmp = null;

                                // searchMessage returns a prototype copy or a parsed message; the
                                // decoded fields are then written over it, but fc, pd and info
                                // only when non-null, so a missing field keeps whatever the
                                // resolved message already had.
                                tmp = (Nit.Pelsario.Comm.Command.Message)searchMessage(messageName, ft, fc, pd);
                                tmp.FieldFT = ft;
                                if ((fc != null)) tmp.FieldFC = fc;
                                if ((pd != null)) tmp.FieldPD = pd;
                                if ((info != null)) tmp.FieldINFO = info;
                                #endregion

                                #region Inserimento comando in sessione
                                // Only the exact, case-sensitive value "IN" makes an input
                                // command; any other value becomes output. For inputs pd and info
                                // are assigned even when null, clearing what the resolved message
                                // carried.
                                if (childNode.Attributes["direction"].Value == "IN")
                                {
                                    tmp.FieldPD = pd;
                                    tmp.FieldINFO = info;
                                    returnSession.AddCommand(tmp, SessionItem.DirectionType.Input);
                                }
                                else
                                    returnSession.AddCommand(tmp, SessionItem.DirectionType.Output);
                                #endregion //Inserimento comando in sessione
                            }
                            else
                            {
                                // The frames branch resets all four fields first, so nothing
                                // decoded for an earlier child carries into this one.
                                messageName = null;
                                if (messageSearch.Attributes["name"] != null)
                                {
                                    messageName = messageSearch.Attributes["name"].Value; ;
                                }
                                ft = 0;
                                fc = null;
                                pd = null;
                                info = null;
                                // Iterates the child nodes of the matched frame and dispatches on
                                // element name; children other than ft, fc and pd are ignored, and
                                // values here are trimmed before decoding.
                                foreach (XmlNode item in messageSearch)
                                {
                                    if (item.Name == "ft")
                                    {
                                        string ft_string = item.InnerText.Trim();
                                        if (!String.IsNullOrEmpty(ft_string))
                                        {
                                            ft = Convert.ToByte(ft_string, 16);
                                        }
                                    }
                                    else if (item.Name == "fc")
                                    {
                                        string fc_string = item.InnerText.Trim();

                                        if (!String.IsNullOrEmpty(fc_string))
                                        {
                                            fc = new Byte[fc_string.Length / 2];
                                            j = 0;
                                            for (i = 0; i < fc_string.Length; i += 2)
                                            {
                                                fc[j++] = Convert.ToByte(fc_string.Substring(i, 2), 16);
                                            }
                                        }
                                        else
                                        {
                                            fc = null;
                                        }
                                    }
                                    else if (item.Name == "pd")
                                    {
                                        // Same layout as under answers: the val attribute holds pd
                                        // and the inner text of the same pd element holds info.
                                        if (item.Attributes["val"] != null)
                                        {
                                            string pd_string = item.Attributes["val"].Value.Trim();

                                            if (!String.IsNullOrEmpty(pd_string))
                                            {
                                                pd = new Byte[pd_string.Length / 2];
                                                j = 0;
                                                for (i = 0; i < pd_string.Length; i += 2)
                                                {
                                                    pd[j++] = Convert.ToByte(pd_string.Substring(i, 2), 16);
                                                }
                                            }
                                            else
                                            {
                                                pd = null;
                                            }
                                        }
                                        else
                                        {
                                            pd = null;
                                        }

                                        string info_string = item.InnerText.Trim();

                                        if (!String.IsNullOrEmpty(info_string))
                                        {
                                            info = new Byte[info_string.Length / 2];
                                            j = 0;
                                            for (i = 0; i < info_string.Length; i += 2)
                                            {
                                                info[j++] = Convert.ToByte(info_string.Substring(i, 2), 16);
                                            }
                                        }
                                        else
                                        {
                                            info = null;
                                        }
                                    }
                                }
                                // Resolution and the direction rule are the same as in the answers
                                // branch above.
                                Nit.Pelsario.Comm.Command.Message tmp = null;
                                tmp = (Nit.Pelsario.Comm.Command.Message) searchMessage(messageName, ft, fc, pd);
                                tmp.FieldFT = ft;
                                if ((fc != null)) tmp.FieldFC = fc;
                                if ((pd != null)) tmp.FieldPD = pd;
                                if ((info != null)) tmp.FieldINFO = info;
                                if (childNode.Attributes["direction"].Value == "IN")
                                {
                                    tmp.FieldPD = pd;
                                    tmp.FieldINFO = info;
                                    returnSession.AddCommand(tmp, SessionItem.DirectionType.Input);
                                }
                                else
                                    returnSession.AddCommand(tmp, SessionItem.DirectionType.Output);
                            }
                        }
                    }
                }
                // The returned session holds one command per child of the session element, in
                // document order.
                return returnSession;

                #endregion
            }
            catch (Exception ex)
            {
                // Any load, XPath or conversion failure propagates to the caller; no partial
                // session is returned.
                throw ex;
            }
        }
        /// <summary>
        /// Metodo per l'esecuzione di una sessione precedentemente creata.
        /// 
        /// l'esecuzione è sempre asincrona e va catturata con un handler.
        /// Il risultato della sessione è la sessione (contenente frame in entrata (ack, nack, any) ed i campi di info ritornati dallo strumento) e viene restituita via
        /// evento <code>OnSessionResult</code>.
        /// In caso di errore il messaggio viene restituito via evento <code>OnSessionError</code>.
        /// </summary>
        [DispId(6)]
        public Boolean Execute(Session session)
        {
            #region Execute Session

            // Only one session runs per controller. The handlers are attached before
            // session.Execute is called, so events raised while it runs reach this controller. The
            // return value is whatever the session reports; the busy flag stays set until an
            // internal event arrives.
            if (!this.sessionInExecution)
            {
                this.sessionInExecution = true;
                session.OnInternalSessionResult += new Session.OnInternalSessionResultEventHandler(session_OnInternalSessionResult);
                session.OnInternalSessionError += new Session.OnInternalSessionErrorEventHandler(session_OnInternalSessionError);
                this.sessionObjInExecution = session;
                return session.Execute();
            }
            else
                throw new Exception("Another session is already running");

            #endregion Execute Session
        }

        /// <summary>
        /// Null is ignored. Close does not touch the busy flag or the subscriptions; those are
        /// cleared only by the result and error handlers.
        /// </summary>
        [DispId(9)]
        public void Close(Session session)
        {
            if (session != null)
                session.Close();
        }
        /// <summary>
        /// The client event is raised before the busy flag is cleared, so a client that calls
        /// Execute from inside its OnSessionResult handler still sees the controller as busy and
        /// gets the exception. Removing a new delegate instance works because delegates compare
        /// equal by target and method.
        /// </summary>
        [ComVisible(false)]
        void session_OnInternalSessionResult(Session sessionResult)
        {
            try
            {
                if (OnSessionResult != null)
                    this.OnSessionResult(sessionResult);
                this.sessionInExecution = false;
                if (sessionObjInExecution != null)
                {
                    this.sessionObjInExecution.OnInternalSessionResult -= new Session.OnInternalSessionResultEventHandler(session_OnInternalSessionResult);
                    this.sessionObjInExecution.OnInternalSessionError -= new Session.OnInternalSessionErrorEventHandler(session_OnInternalSessionError);
                    this.sessionObjInExecution = null;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Mirrors the result handler: it forwards the error, clears the busy flag, then detaches
        /// both handlers from the stored session.
        /// </summary>
        [ComVisible(false)]
        void session_OnInternalSessionError(Core.Core.Error error)
        {
            try
            {
                if (OnSessionError != null)
                    this.OnSessionError(error);
                this.sessionInExecution = false;
                if (sessionObjInExecution != null)
                {
                    this.sessionObjInExecution.OnInternalSessionResult -= new Session.OnInternalSessionResultEventHandler(session_OnInternalSessionResult);
                    this.sessionObjInExecution.OnInternalSessionError -= new Session.OnInternalSessionErrorEventHandler(session_OnInternalSessionError);
                    this.sessionObjInExecution = null;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Resolves a message in order: an exact name match in CommandsList, then a matching entry
        /// of CommandsListSoft, then CommandController.TryParse on the raw fields, and finally a
        /// plain Message carrying ft, fc and pd. A null name skips both name lookups.
        /// </summary>
        [ComVisible(false)]
        private IMessage searchMessage(string messageName, Byte ft, Byte[] fc, Byte[] pd)
        {
            IMessage tmp = null;
            if (messageName != null)
            {
                // A clone is returned rather than the stored entry, so the field writes done
                // afterwards in CreateSessionFromXml go to the returned object.
                if (CommandController.CommandsList.ContainsKey(messageName)) tmp = (Nit.Pelsario.Comm.Command.Message)CommandController.CommandsList[messageName].Clone();
                if (tmp == null)
                {
                    foreach (KeyValuePair<String, IMessageSoft> commandSoft in CommandController.CommandsListSoft)
                    {
                        // An entry qualifies when its ToString text equals the name and it accepts
                        // pd; the loop does not stop at a match, so the last qualifying entry
                        // wins.
                        if (commandSoft.Value.ToString().CompareTo(messageName) == 0 && commandSoft.Value.IsValid(pd))
                        {
                            tmp = commandSoft.Value.Clone(pd);
                        }
                    }
                }
            }
            if (tmp == null)
                tmp = CommandController.TryParse(ft, fc, pd);

            if (tmp == null)
            {
                // Last resort when nothing recognises the frame: a generic message holding only
                // the raw fields, so every referenced frame still yields a command.
                tmp = new Nit.Pelsario.Comm.Command.Message();
                ((IParse)tmp).FieldFC = fc;
                ((IParse)tmp).FieldFT = ft;
                ((IParse)tmp).FieldPD = pd;
            }

            return tmp;
        }
    }

    #region Helper
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [GuidAttribute("5F699BFE-39C4-4952-9EF8-6C048E4B3ABC")]
    public class SessionHelper
    {
        /// <summary>
        /// Static, so all SessionHelper instances share one core; each constructor or Init call
        /// replaces it with the object returned by CoreFactory.GetCore.
        /// </summary>
        [ComVisible(false)]
        static Core.Core core;

        public SessionHelper()
        {
            this.Init();
        }
        [DispId(1)]
        public void Init()
        {
            SessionHelper.core = CoreFactory.GetCore();
        }
        /// <summary>
        /// Metodo che rispetto ad una sessione restituisce una sessione frazionata fra i comandi della sessione data
        /// </summary>
        /// <param name="session">La sessione a cui fare riferimento</param>
        /// <param name="bufferSize">Il massimo numero di byte da poter mantenere nel Raw</param>
        /// <returns>La sessione frazionata</returns>
        [DispId(2)]
        public Session ConvertSession(Session session, int bufferSize)
        {
            // Builds a new session with the same name. Each command is passed to
            // core.SplitMessage; a single fragment means the original message is added as it is,
            // otherwise the fragments are added in order. Every fragment keeps the direction and
            // stopSession flag of its source item.
            Session conversion = new Session();
            Nit.Pelsario.Comm.Command.IMessage[] fracturedMessages;

            conversion.Init(session.Name);

            foreach (SessionItem sessionItem in session.CommandsQueue)
            {
                fracturedMessages = core.SplitMessage(sessionItem.Message, bufferSize);
                if (fracturedMessages.Length == 1)
                {
                    conversion.AddCommand(sessionItem.Message, sessionItem.Direction, sessionItem.stopSession);
                }
                else
                {
                    // Se il comando è stato effettivamente fratturato accodare i frammenti al comando 'conversione di sessione' in corso.
                    foreach (Nit.Pelsario.Comm.Command.IMessage fracturedMessage in fracturedMessages)
                    {
                        conversion.AddCommand(fracturedMessage, sessionItem.Direction, sessionItem.stopSession);
                    }
                }
            }

            return conversion;
        }
        /// <summary>
        /// Metodo che rispetto ad un insieme di sessioni restituisce un insieme di sessioni frazionate ciascuna secondo il proprio insieme di comandi.
        /// </summary>
        /// <param name="sessionArray">Le sessioni a cui fare riferimento</param>
        /// <param name="bufferSize">Il massimo numero di byte da poter mantenere nel Raw</param>
        /// <returns>L'insieme di sessioni frazionate</returns>
        [DispId(3)]
        public Session[] ConvertSession(Session[] sessionArray, int bufferSize)
        {
            // The result has the same length and order as the input, with each session converted
            // independently.
            Session[] converted = new Session[sessionArray.Length];
            for (int j = 0; j < sessionArray.Length; j++)
            {
                converted[j]= this.ConvertSession(sessionArray[j], bufferSize);
            }
            
            return converted;

        }
        /// <summary>
        /// Metodo che permette di scorrere con foreach una sessione di SessionItem
        /// </summary>
        /// <param name="session">La sessione da convertire</param>
        /// <returns>Un array di SessionItem il cui elemento in posizione 0 è il primo item della sessione passata come parametro</returns>
        [DispId(4)]
        public SessionItem[] GetSessionItem(Session session)
        {
            // Returns null, not an empty array, when the session has no commands, so callers must
            // check for null before iterating.
            SessionItem[] retSessItemArray = null;

            if (session.CommandsQueue.Count > 0)
            {
                int cnt = session.CommandsQueue.Count;
                retSessItemArray = new SessionItem[cnt];

                int mySci = 0;
                // Array order follows the enumeration order of CommandsQueue, so index 0 is the
                // first queued item.
                foreach (SessionItem mySi in session.CommandsQueue)
                {
                    retSessItemArray[mySci++] = mySi;
                }
            }
            return retSessItemArray;

        }
        [DispId(5)]
        public bool SessionIsVoid(Session session)
        {
            // A session is void when its command queue is empty.
            if (session.CommandsQueue.Count > 0)
                return false;
            return true;
        }
        [DispId(6)]
        public bool SessionArrayIsValid(Session[] sessions, out int void_session_index)
        {
            // Reports the first empty session and stops there. For queues with 2, 0 and 0 commands
            // it returns false with index 1; when every session has commands, or the array is
            // empty, it returns true with index -1.
            void_session_index = -1;
            bool valid = true;
            for (int i = 0; i < sessions.Length; i++ )
            {
                if (SessionIsVoid(sessions[i]))
                {
                    void_session_index = i;
                    valid = false;
                    break;
                }
            }
            return valid; 
        }
        [DispId(7)]
        public void SetMaxBufferSize(Session[] sessions, int bufferSize)
        {
            // A negative size is ignored and leaves every session unchanged; zero is accepted and
            // applied.
            if (bufferSize >= 0)
            {
                for (int i = 0; i < sessions.Length; i++)
                    sessions[i].MaxMsgLenght = bufferSize;
            }
        } 
    }
    #endregion //Helper
}
