/*
 * Exposes a COM-visible link object that turns Message objects into frames for SerialIO and
 * reports what comes back through events. A plain send copies the message into the shared
 * messageData buffer and decides from its FT and FC bytes whether an answer is awaited. It keeps
 * those flags so that a NACK or a receive or send timeout can resend the same buffer, up to
 * SendRetryCount attempts. A blocked send cuts a long INFO field into numbered blocks and sends
 * one block per ExecuteAck, raising progress events on the way; OnBlockedMessagesEndSending fires
 * when the last block is acknowledged or a NACK stops the series. The send paths and the receive
 * handler run under coreLock, so SerialIO's reader thread and callers never interleave on the
 * shared send state, and SetupConfiguration must come before Open for its XML to reach the port.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

using Nit.Pelsario.Comm.Serial;
using Nit.CalraVia.Common.Logger;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;

namespace Nit.Pelsario.Comm.Core
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComSourceInterfaces(typeof(ICoreEvents))]
    [Guid("C8E77978-9FFA-4dcf-A135-9627ED28C435")]
    public class Core
    {
		/// <summary>
		/// Frame-type bytes with the same values SerialIO uses; a send whose FT is ASK waits for an
		/// answer.
		/// </summary>
		[ComVisible(false)]
        private const byte EXECUTE = 125;
		[ComVisible(false)]
        private const byte ASK = 126;
		[ComVisible(false)]
        private const byte RESPONSE = 127;
		[ComVisible(false)]
        private string configXML = null;
		[ComVisible(false)]
        private bool isConnected = false;
		[ComVisible(false)]
        private SerialIO serialDevice = null;
		/// <summary>
		/// Frame last handed to SerialIO.Write; retries resend it unchanged, so every send path
		/// fills it before writing.
		/// </summary>
		[ComVisible(false)]
        private SerialIO.MessageDataStruct messageData = new SerialIO.MessageDataStruct();
		[ComVisible(false)]
        private object coreLock = new object();
		/// <summary>
		/// Blocks still unsent; the next one to send is blockedMessages[Length -
		/// blockedMessageCount]. Zero means no series is running, though blockedMessages stays set
		/// until the final ack or a NACK so that the end can be reported.
		/// </summary>
		[ComVisible(false)]
        private int blockedMessageCount = 0;
		[ComVisible(false)]
        private IMessage[] blockedMessages = null;
		/// <summary>
		/// Clone of the frame most recently sent, handed again to OnDataSended on each retry and
		/// logged per block.
		/// </summary>
		[ComVisible(false)]
        private IMessage lastSendedMessage = new Message();
		/// <summary>
		/// Retry limit and attempt counter. A send that arms a timeout sets the counter to 1, so
		/// with a limit of 3 a frame goes out at most three times: 1→2 and 2→3 resend, then 3 is
		/// not below 3 and the failure is reported. A limit of 0 turns retries off.
		/// </summary>
		[ComVisible(false)]
        private uint sendRetryCount = 0;
		[ComVisible(false)]
        private uint sendRetryCountInternal = 0;
		/// <summary>
		/// Wait flags of the last send, kept so that a retry writes with the same timeout
		/// behaviour.
		/// </summary>
		[ComVisible(false)]
        private bool _waitAnswer;
		[ComVisible(false)]
        private bool _armTimeout;
		[ComVisible(false)]
        private bool logging = false;
		/// <summary>
		/// Progress pacing set in SendBlockedMessageInternal: progressStep is how many blocks pass
		/// between progress events (0 means every block), and BlockMsgUnit is the number of
		/// progress units per block.
		/// </summary>
		[ComVisible(false)]
        private int progressStep;
		[ComVisible(false)]
        private float BlockMsgUnit;
		[ComVisible(false)]
        private bool isOneBlockedMessage = false;
		/// <summary>
		/// Number of progress units a whole blocked send spans, passed to OnProgressStepsSending as
		/// totalSteps.
		/// </summary>
		[ComVisible(false)]
        private int progressStepParameter=50;
        /// <summary>
        /// The error handler is hooked without coreLock; the retry it may start takes the lock
        /// itself.
        /// </summary>
        internal Core()
        {
            serialDevice =new SerialIO();
            // a frame is handled only after the send that it answers has finished its own bookkeeping
            serialDevice.OnInternalDataReceived += delegate(SerialIO.MessageDataStruct message) { lock (coreLock) serialDevice_OnInternalDataReceived(message); };
            serialDevice.OnInternalError += new SerialIO.OnInternalErrorEventHandler(serialDevice_OnInternalError);
        }
        [DispId(5)]
        public bool IsConnected
        {
            get
            {
                return isConnected;
            }
        }
        
        [DispId(6)]
        public int SendRetryCount
        {
            // The value is the total number of attempts per frame, first send included.
            set
            { 
                sendRetryCount = (uint)value; 
            }
        }
        [ComVisible(false)]
        public int ProgressStepsParameter
        {
            get { return this.progressStepParameter; }
            set 
            {
                // Zero would make the progressStep division in SendBlockedMessageInternal divide
                // by zero, so it falls back to the default 50.
                if (value != 0)
                    this.progressStepParameter = value;
                else
                    this.progressStepParameter = 50; 
            }
        }

        [DispId(7)]
        public void SetupConfiguration(string configXML)
        {
            // Kept until Open, which passes it to SerialIO.OpenConnection; a null or empty value
            // keeps the default 115200 8N1 settings.
            this.configXML = configXML;
        }

        [DispId(8)]
        public bool Open(string deviceName, bool logging)
        {
            // The flag also decides whether Close and ExitHandler close the log.
            this.logging = logging;
            if (logging)
                CalraVia.Common.Logger.Log.Open(
                    "PelsaRio",
                    System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major,
                    System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor,
                    System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build);
            // Sends check this flag: while it is false SendMessage and SendBlockedMessage write
            // nothing and return false.
            isConnected = serialDevice.OpenConnection(deviceName, configXML);
            return isConnected;
        }
        [DispId(9)]
        public bool Close()
        {
            // Marked disconnected whatever CloseConnection reports; it returns false when no port
            // was open.
            isConnected =false;
            bool retVal=serialDevice.CloseConnection();
            if (logging)
                CalraVia.Common.Logger.Log.Close();
            return retVal;
        }

        [DispId(10)]
        public bool SendMessage(Object message)
        {
            return SendMessageInternal(message,true);
        }

        [DispId(11)]
        public bool SendBlockedMessage(Object message, int maxByteToSend)
        {
            return SendBlockedMessageInternal(message, maxByteToSend, true);
        }
        [DispId(12)]
        public event OnDataReceivedEventHandler OnDataReceived;
        [DispId(13)]
        public event OnDataSendedEventHandler OnDataSended;
        [DispId(14)]
        public event OnErrorEventHandler OnError;
        [DispId(15)]
        public event OnBlockedMessagesEndSendingEventHandler OnBlockedMessagesEndSending;
        [DispId(17)]
        public event OnProgressStepsSendingEventHandler OnProgressStepsSending;

        //EXIT HANDLER 
        [DispId(18)]
        public void ExitHandler()
        {
            // Unlike Close, this drops the SerialIO object, so the Core can't be opened again
            // afterwards.
            if (serialDevice != null)
            {
                serialDevice.CloseConnection();
                serialDevice = null;
            }
            if (logging)
                CalraVia.Common.Logger.Log.Close();
        }
        [DispId(19)]
        public IMessage[] SplitMessage(IMessage completeMessage, int maxByteToSend)
        {
            // Same split as SendBlockedMessage uses, without sending anything.
            return GetBlockMessages(completeMessage, maxByteToSend);
        }


        //private method
        [ComVisible(false)]
        private void serialDevice_OnInternalDataReceived(SerialIO.MessageDataStruct messageReceived)
        {
            IMessage messageReceivedParsed = null;

            // TryParse gives the typed command when it knows the frame; otherwise a plain Message
            // carries the bytes. The raw fields are copied on top in both cases, so the object
            // holds exactly what was received.
            messageReceivedParsed = CommandController.TryParse(messageReceived.fieldFT, messageReceived.fieldFC, messageReceived.fieldPD);
            if (messageReceivedParsed == null)
                messageReceivedParsed = new Message();


            messageReceivedParsed.FieldFT = messageReceived.fieldFT;
            messageReceivedParsed.FieldFC = messageReceived.fieldFC;
            messageReceivedParsed.FieldPD = messageReceived.fieldPD;
            if (messageReceived.fieldINFO != null)
                messageReceivedParsed.FieldINFO = messageReceived.fieldINFO;
            messageReceivedParsed.FieldFCS = messageReceived.fieldFCS;

            // A NACK is retried first while attempts remain. This check comes before the blocked
            // branch, so a NACK in a blocked series resends the current block from messageData,
            // and NackReceived ends the series only when attempts are spent.
            if (messageReceivedParsed.ToString() == "ExecuteNack")// Retry send
            {
                if (sendRetryCount > 0)
                {
                    if (sendRetryCountInternal < sendRetryCount)
                    {
                        sendRetryCountInternal += 1;
                        RetrySendMessageInternal(_waitAnswer, _armTimeout);
                        return;
                    }
                }
                this.NackReceived(messageReceivedParsed);
                return;
            }
            // While blocks remain, each ExecuteAck sends the next one. Example with 3 blocks: the
            // first send leaves the count at 2; the first ack sends index 3-2 = 1 and leaves 1;
            // the second sends index 2 and leaves 0; the third ack falls through to the plain
            // branch below, which reports the end.
            if (blockedMessageCount > 0)//blocked message sending
            {
                if (messageReceivedParsed.ToString() == "ExecuteAck")
                {
                    messageData.fieldFT = blockedMessages[(blockedMessages.Length - blockedMessageCount)].FieldFT;
                    messageData.fieldFC = blockedMessages[(blockedMessages.Length - blockedMessageCount)].FieldFC;
                    messageData.fieldPD = blockedMessages[(blockedMessages.Length - blockedMessageCount)].FieldPD;
                    messageData.fieldINFO = blockedMessages[(blockedMessages.Length - blockedMessageCount)].FieldINFO;
                    messageData.fieldFCS = blockedMessages[(blockedMessages.Length - blockedMessageCount)].FieldFCS;
                    // messageData and lastSendedMessage now both hold the block being sent, so a
                    // retry resends that block.
                    this.lastSendedMessage = blockedMessages[(blockedMessages.Length - blockedMessageCount)].Clone();

                    // Decremented before UpdateProgressStep so the block being sent already counts
                    // as done.
                    blockedMessageCount -= 1;
                    this.UpdateProgressStep();
                    // Blocks after the first are written with waitAnswer false and armTimeout true
                    // whatever the first block used, and the flags are saved for retries.
                    _waitAnswer = false;
                    _armTimeout = true;
                    serialDevice.Write(messageData, false, true, false, false);
                    if (logging)
                        CalraVia.Common.Logger.Log.WriteMessage("Nit.PelsaRio.Comm.Core", "serialDevice_OnInternalDataReceived", "Sended packet number: " + (blockedMessages.Length - blockedMessageCount) + " Packet: " + this.GetBytesToHexString(this.lastSendedMessage.ToByteArray()));
                    if (OnDataSended != null)
                        OnDataSended(this.lastSendedMessage);
                    // Each new block starts with a fresh set of attempts.
                    sendRetryCountInternal = 1;
                    return;
                }
                if (messageReceivedParsed.ToString() == "ExecuteNack")
                {
                    this.NackReceived(messageReceivedParsed);
                    return;
                }
            }
            else // simple message sending
            {
                // After an ExecuteAckCont answer, later retries arm the receive timeout.
                if (messageReceivedParsed.ToString() == "ExecuteAckCont")
                    _armTimeout = true;
                // Frames with a bad FCS are not delivered; OnError(BadChecksum) is raised instead.
                if (((Message)messageReceivedParsed).ValidateFCS())
                {
                    if (OnDataReceived != null)
                        OnDataReceived(messageReceivedParsed);

                    // The acknowledgement of the final block lands here, because
                    // blockedMessageCount is already 0 while blockedMessages is still set.
                    if (messageReceivedParsed.ToString() == "ExecuteAck" && blockedMessages != null)
                    {
                        if (blockedMessages.Length > 0 && blockedMessageCount == 0)
                        {
                            if (OnBlockedMessagesEndSending!=null)
                            {
                                // The handler may start a new blocked send on this same thread,
                                // because Monitor locks are reentrant, and that replaces
                                // blockedMessages.
                                IMessage[] endedMessages = blockedMessages;
                                OnBlockedMessagesEndSending(true);
                                if (blockedMessages == endedMessages) // the handler sent no other blocked message
                                {
                                    blockedMessages = null;
                                }
                            }
                        }
                    }
                }
                else
                {
                    if (OnError != null)
                        OnError(Error.BadChecksum);
                }
            }
        }

        [ComVisible(false)]
        private void serialDevice_OnInternalError(SerialIO.ComunicationError error)
        {
            // The two enums share numbers, so the cast keeps the meaning. Receive and send
            // timeouts are retried like a NACK, while SessionTimeout and line errors go straight
            // to OnError; once attempts are spent, the timeout itself is reported.
            Error errorType = (Error)error;
            if (errorType == Error.RXTimeout || errorType == Error.TXTimeout)
                if (sendRetryCount>0)
                {
                    if (sendRetryCountInternal < sendRetryCount)
                    {
                        sendRetryCountInternal += 1;
                        RetrySendMessageInternal(_waitAnswer, _armTimeout);
                        return;
                    }
                }
            if (OnError != null)
                 OnError(errorType);
        }

        [ComVisible(false)]
        private bool RetrySendMessageInternal(bool waitAnswer,bool armTimeout)
        {
            // Any exception from the write or the event handler is swallowed and the method
            // returns false.
            try
            {
                // Takes coreLock itself because the timeout path reaches it from SerialIO without
                // the lock; from the receive handler it re-enters the lock already held.
                Monitor.Enter(coreLock);
                bool retVal = serialDevice.Write(messageData, waitAnswer, armTimeout, false, false);
                if (OnDataSended != null)
                    OnDataSended(this.lastSendedMessage);
                return retVal;
            }
            catch
            { 
            }
            finally
            {
                Monitor.Exit(coreLock);
            }
            return false;
        }

        [ComVisible(false)]
        private bool SendMessageInternal(object message,bool setupRetry)
        {
            // Exceptions are swallowed, so a failed cast or write returns false.
            try
            {
                Monitor.Enter(coreLock);
                // A plain send cancels any blocked series without raising
                // OnBlockedMessagesEndSending.
                blockedMessageCount = 0;
                blockedMessages = null;

                bool waitAnswer=false;
                bool armTimeout = false;
                if (isConnected)
                {
                    messageData.fieldFT = ((Message)message).FieldFT;
                    messageData.fieldFC = ((Message)message).FieldFC;
                    messageData.fieldPD = ((Message)message).FieldPD;
                    messageData.fieldINFO = ((Message)message).FieldINFO;
                    messageData.fieldFCS = ((Message)message).FieldFCS;
                    // An ASK frame waits for an answer. A function code above 0x01 arms the
                    // receive timeout and, with setupRetry, restarts the attempt count; code 0x01
                    // arms it only when INFO is present and leaves the counter as it was.
                    if (messageData.fieldFT == ASK)
                        waitAnswer = true;
                    if (((Message)message).FieldFC[0] > 0x01)
                    {
                        armTimeout = true;

                        if (setupRetry == true)
                            sendRetryCountInternal = 1;
                    }
                    else
                    {
                        if (((Message)message).FieldFC[0] == 0x01)
                            if (((Message)message).FieldINFO!=null)
                                armTimeout = true;
                    }
                    _waitAnswer=waitAnswer;
                    _armTimeout = armTimeout;
                    bool retVal = serialDevice.Write(messageData, waitAnswer, armTimeout, false, false);
                    // OnDataSended gets the caller's object, while lastSendedMessage keeps a clone
                    // for retries and logs.
                    lastSendedMessage = ((IMessage)message).Clone();
                    if (OnDataSended != null)
                        OnDataSended(message);
                    return retVal;
                }
            }
            catch
            { 
            
            }finally
            {
                Monitor.Exit(coreLock);
            }
            return false;
        }

        [ComVisible(false)]
        public int NumOfBlockedMessages(IMessage message,int maxByteToSend)
        {
            // Runs the full split only to count the blocks.
            return GetBlockMessages(message, maxByteToSend).Length;
        }

        [ComVisible(false)]
        private bool SendBlockedMessageInternal(object message, int maxByteToSend, bool setupRetry)
        {
            // Unlike SendMessage, exceptions reach the caller, such as the one GetBlockMessages
            // throws for a buffer too small to hold any INFO byte.
            try
            {
                Monitor.Enter(coreLock);
                blockedMessages = GetBlockMessages((IMessage)message, maxByteToSend);
                blockedMessageCount = blockedMessages.Length;
                // Example with the parameter at 50: 200 blocks give progressStep 4 and 0.25 units
                // per block, so every fourth block reports, up to 50. 10 blocks give progressStep
                // 0 and 5 units, so each block reports 5, 10, … 50. GetBlockMessages returns at
                // least one block, so the count is never zero here.
                if (progressStepParameter != 0)
                {
                    this.progressStep = blockedMessageCount / progressStepParameter;
                    this.BlockMsgUnit = ((float)progressStepParameter / blockedMessageCount);
                }
                if (logging)
                    CalraVia.Common.Logger.Log.WriteMessage("Nit.PelsaRio.Comm.Core", "SendBlockedMessageInternal", "Total number of packets(blocked messages) to send: " + blockedMessageCount);
                if (blockedMessageCount > 0)
                {
                    bool waitAnswer=false;
                    bool armTimeout = false;
                    if (isConnected)
                    {
                        messageData.fieldFT = blockedMessages[0].FieldFT;
                        messageData.fieldFC = blockedMessages[0].FieldFC;
                        messageData.fieldPD = blockedMessages[0].FieldPD;
                        messageData.fieldINFO = blockedMessages[0].FieldINFO;
                        messageData.fieldFCS = blockedMessages[0].FieldFCS;
                        if (messageData.fieldFT == ASK)
                            waitAnswer = true;
                        // The timeout decision reads FC of the whole message, which every block
                        // copies; unlike a plain send, FC 0x01 with INFO does not arm it.
                        if (((Message)message).FieldFC[0] > 0x01)
                        {
                            armTimeout = true;
                            if (setupRetry == true)
                                sendRetryCountInternal = 1;
                        }
                        // The first block counts as sent before the write, so the next ExecuteAck
                        // picks index 1.
                        blockedMessageCount -= 1;
                        _waitAnswer = waitAnswer;
                        _armTimeout = armTimeout;
                        bool realizaretval=serialDevice.Write(messageData, waitAnswer, armTimeout, false, false);
                        // Progress for the first block is reported only if the write succeeded.
                        if (realizaretval == true)
                            this.UpdateProgressStep();
                        if (logging)
                            CalraVia.Common.Logger.Log.WriteMessage("Nit.PelsaRio.Comm.Core", "SendBlockedMessageInternal", "Sended packet number: " + (blockedMessages.Length - blockedMessageCount) + " Packet: " + this.GetBytesToHexString(blockedMessages[0].ToByteArray()));
                        lastSendedMessage = blockedMessages[0].Clone();
                        if (OnDataSended != null)
                            OnDataSended(lastSendedMessage);
                        return realizaretval;
                        
                    }
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                Monitor.Exit(coreLock);
            }
            return false;

        }

        [DispId(20)]
        public IMessage[] GetBlockMessages(IMessage completeMessage, int maxByteToSend)
        {
            return this.GetBlockMessagesInternal(completeMessage, maxByteToSend);
        }
        [ComVisible(false)]
        private IMessage[] GetBlockMessagesInternal(IMessage completeMessage, int maxByteToSend)
        {
            // The first PD byte picks the width of each block's length field: 0x07 gets 4 bytes,
            // and anything else, including a missing PD read as 0x00, gets 2 bytes.
            byte fieldPD = 0x00;
            if (completeMessage.FieldPD != null)
            {
                fieldPD = completeMessage.FieldPD[0];
            }
            List<IMessage> blockMessages = null;
            this.isOneBlockedMessage = false;
            // A message without INFO, or whose whole frame fits in maxByteToSend, becomes a single
            // unchanged block; only this path sets isOneBlockedMessage.
            if (completeMessage.FieldINFO == null || completeMessage.ToByteArray().Length <= maxByteToSend)
            {
                this.isOneBlockedMessage = true;
                blockMessages = new List<IMessage>();
                blockMessages.Add(completeMessage);
                return blockMessages.ToArray();
            }
            // Bytes each block spends outside INFO are FT, FC, the block PD (code, 2-byte index,
            // 2- or 4-byte length) and the 2-byte FCS. With a 1-byte FC that is 9, or 11 for code
            // 0x07, and maxByteToSend must exceed it to leave room for INFO.
            int maxbytetosendMINusNoInfoLength = 0;
            if (fieldPD == 0x07)
                maxbytetosendMINusNoInfoLength = 1 + completeMessage.FieldFC.Length + 7 + 2;
            else
                maxbytetosendMINusNoInfoLength = 1 + completeMessage.FieldFC.Length + 5 + 2;
            // A buffer that can't carry even one INFO byte per block is refused with an exception.
            if (maxByteToSend <= maxbytetosendMINusNoInfoLength)
            {
                CalraVia.Common.Logger.Log.WriteMessage("", "", "{0} {1}. {2}.", "It's impossible to send message for the buffer =" + maxByteToSend + " The buffer can not equal or smaller of 10 byte");
                throw new Exception(string.Format("{0} {1}. {2}.", "It's impossible to send message for the buffer =", maxByteToSend, "The buffer can not equal or smaller of 10 byte"));
            }
            int infoLenth = completeMessage.FieldINFO.Length;
            // INFO shorter than one block's room is also sent whole with its original PD; INFO
            // exactly that long still gets a block PD, as a single block.
            if (infoLenth < maxByteToSend - maxbytetosendMINusNoInfoLength)
            {
                blockMessages = new List<IMessage>();
                blockMessages.Add(completeMessage);
                return blockMessages.ToArray();
            }
            int restByte = 0;
            // Example: a 1-byte FC, PD 0x05 and maxByteToSend 100 leave 91 INFO bytes per block.
            // 200 INFO bytes give 2 remainder 18, so three blocks of 91, 91 and 18 bytes; with no
            // remainder the last block is full size.
            int divisionRestituition = Math.DivRem(infoLenth, maxByteToSend - maxbytetosendMINusNoInfoLength, out restByte);

            int[] dimensions = null;
            if (restByte > 0)
                divisionRestituition += 1;
            dimensions = new int[divisionRestituition];
            for (int i = 0; i < divisionRestituition - 1; i++)
            {
                dimensions[i] = (maxByteToSend - maxbytetosendMINusNoInfoLength);
            }
            if (restByte > 0)
                dimensions[divisionRestituition - 1] = restByte;
            else
                dimensions[divisionRestituition - 1] = (maxByteToSend - maxbytetosendMINusNoInfoLength);

            blockMessages = new List<IMessage>(divisionRestituition);
            int messageIndex=0;
            for (int i = 0; i < divisionRestituition; i++)
            {
                Message toReturnMessage = new Message();
                toReturnMessage.FieldFT = completeMessage.FieldFT;
                toReturnMessage.FieldFC = completeMessage.FieldFC;
                // The block PD is as long as the original code value, 5 bytes for 0x05 and 7 for
                // 0x07. Its first byte becomes 0x10 plus that code, that is 0x15 or 0x17, which
                // SerialIO reads back as block frames.
                toReturnMessage.FieldPD = new byte[fieldPD];
                byte valore=(byte)(0x10 + fieldPD);
                toReturnMessage.FieldPD[0] = valore;
                // Indices count down as 16-bit big-endian values; in the example above they are 2,
                // 1 and 0, so the last block carries 0.
                int indice = divisionRestituition - (i + 1);
                toReturnMessage.FieldPD[1] = (byte)(indice >> 8);
                toReturnMessage.FieldPD[2] = (byte)(indice);
                int totalToSend = dimensions[i];
                // The block's INFO length follows big-endian, in four bytes for code 0x07 and two
                // otherwise.
                if (fieldPD == 0x07)
                {
                    toReturnMessage.FieldPD[3] = (byte)(dimensions[i] >> 24);
                    toReturnMessage.FieldPD[4] = (byte)(dimensions[i] >> 16);
                    toReturnMessage.FieldPD[5] = (byte)(dimensions[i] >> 8);
                    toReturnMessage.FieldPD[6] = (byte)(dimensions[i]);
                }
                else
                {
                    toReturnMessage.FieldPD[3] = (byte)(dimensions[i] >> 8);
                    toReturnMessage.FieldPD[4] = (byte)(dimensions[i]);
                }
                toReturnMessage.FieldINFO = new byte[dimensions[i]];
                int orig;
                // Copies consecutive slices of the original INFO; messageIndex runs across all
                // blocks and ends at infoLenth.
                for (int j = 0; j < dimensions[i]; j++)
                {
                    orig = messageIndex;
                    toReturnMessage.FieldINFO[j]=completeMessage.FieldINFO[orig];
                    messageIndex++;
                }
                // Each block gets its own FCS over its new fields.
                toReturnMessage.CalculateFCS();
                blockMessages.Add(toReturnMessage);
            }
            return blockMessages.ToArray();
        }
        [ComVisible(false)]
        private string GetBytesToHexString(byte[] bytes)
        {
            // Two uppercase hex digits per byte without separators; for example 0x7D, 0x01 gives
            // 7D01.
            StringBuilder hexString = new StringBuilder(bytes.Length);
            for (int i = 0; i < bytes.Length; i++)
            {
                hexString.Append(bytes[i].ToString("X2"));
            }
            return hexString.ToString();
        }

        [ComVisible(false)]
        private void NackReceived(object message)
        {
            // A NACK that ends a blocked series reports false to OnBlockedMessagesEndSending and
            // drops the remaining blocks. The NACK itself is then delivered like any received
            // frame, after the FCS check.
            if (blockedMessages != null)
            {
                if (OnBlockedMessagesEndSending != null)
                    OnBlockedMessagesEndSending(false);

                blockedMessageCount = 0;
                blockedMessages = null;
            }
            if (((Message)message).ValidateFCS())
            {
                if (OnDataReceived != null)
                    OnDataReceived(message);
            }
            else
            {
                if (OnError != null)
                    OnError(Error.BadChecksum);
            }

        }
        [ComVisible(false)]
        private void UpdateProgressStep()
        {
            int actualStep=0;
            // With progressStep 0 every block reports, with the fraction cut off. Otherwise every
            // progressStep-th block reports, plus the last one, rounded to the nearest unit; with
            // 202 blocks and a step of 4, block 202 reports only through the blockedMessageCount
            // == 0 test.
            if (this.progressStep == 0)
            {
                actualStep = (int)((this.BlockMsgUnit * (blockedMessages.Length - blockedMessageCount)));
                if (OnProgressStepsSending != null)
                {
                    OnProgressStepsSending(actualStep, this.progressStepParameter);
                }
            }
            else
            {
                if (((blockedMessages.Length - blockedMessageCount) % progressStep) == 0 || blockedMessageCount == 0)
                {
                    if (OnProgressStepsSending != null)
                    {
                        actualStep = (int)Math.Round((this.BlockMsgUnit * (blockedMessages.Length - blockedMessageCount)));
                        Console.WriteLine("BlockMsgUnit: {0},actualStep: {1}, numBlocco: {2}", this.BlockMsgUnit, actualStep, (blockedMessages.Length - blockedMessageCount));
                        OnProgressStepsSending(actualStep, this.progressStepParameter);
                    }
                }
            }
        }

        /// <summary>
        /// Values up to 12 match SerialIO.ComunicationError so the handler can cast between them;
        /// BadChecksum is raised here when a received FCS fails validation.
        /// </summary>
        [Guid("2A1E7BA8-7BE9-4a85-A206-CB94359FA836")]
        public enum Error
        {
            None        = 0
            , Frame     = 1
            , Overrun   = 2
            , RXOver    = 3
            , RXParity  = 4
            , TXFull    = 5

            , RXTimeout   = 10
            , TXTimeout   = 11
            , SessionTimeout  = 12
            , UnexpectedMessage  = 13
            , BadChecksum = 14
        }

        /// <summary>
        /// OnBlockedMessagesEndSending gets true after the final block is acknowledged and false
        /// when a NACK ends the series.
        /// </summary>
        [Guid("5B9B1F3C-AC7E-4afc-ACB0-55DCE69214CF")]
        public delegate void OnBlockedMessagesEndSendingEventHandler(bool sending);
        [Guid("DB0CD35B-3884-48bc-9BBB-52FE57E5FC5A")]
        public delegate void OnDataReceivedEventHandler(object messageReceived);
        [Guid("41594306-4802-408d-8E8A-9664574B83A7")]
        public delegate void OnDataSendedEventHandler(object messageSended);
        [Guid("9A1CD0BE-3738-44a0-A5CC-52A022F60C64")]
        public delegate void OnErrorEventHandler(Error error);
        /// <summary>
        /// actualStep is progress so far on a scale of totalSteps, which is the
        /// ProgressStepsParameter value.
        /// </summary>
        [Guid("3B6628FD-42DE-4CAE-9F29-DB8EBD37FE91")]
        public delegate void OnProgressStepsSendingEventHandler(int actualStep,int totalSteps);
    }
}
