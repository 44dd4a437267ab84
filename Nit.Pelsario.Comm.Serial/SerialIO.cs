/*
 * Keeps one serial connection open and moves frames in both directions. Callers write whole frames
 * through Write, while a background reader thread collects bytes into a buffer, cuts frames off
 * its head and raises OnInternalDataReceived for each one. Write arms the answer and session
 * deadlines, the reader moves or clears them as frames arrive, and the reader checks them after
 * every read attempt, so timeouts are raised from the reader thread. The deadlines are shared
 * between threads under timeoutLock, while the byte buffer belongs to the reader. Write does
 * nothing until OpenConnection has succeeded, and CloseConnection stops the reader before
 * releasing the port.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Threading;
using System.Xml;

namespace Nit.Pelsario.Comm.Serial
{
    /// <summary>
    /// Serial link of the Pelsario devices: writes frames FT|FC|PD|INFO|FCS, splits the received bytes into frames
    /// by their PD field, and watches the answer timeouts. Reads on its own thread (SerialPort.DataReceived does not
    /// fire under Mono). The settings come from an XML element whose attributes are all optional, for example
    /// &lt;serial baudRate="115200" parity="None" dataBits="8" stopBits="One" rxTimeout="1000" txTimeout="1000" sessionTimeout="30000"/&gt;
    /// (times in milliseconds).
    /// Mono's SerialPort refuses a pseudo-terminal (it sets the DTR line, which a pseudo-terminal lacks): such a port
    /// is used as a file, with the line settings it has; it must return from a read with no data (vmin 0, vtime 1).
    /// </summary>
    public class SerialIO
    {
        /// <summary>
        /// Raw fields of one frame in wire order. Write skips any null array; received frames
        /// always carry a 1-byte FC and a 2-byte FCS, with INFO null when it is empty.
        /// </summary>
        public struct MessageDataStruct
        {
            public byte fieldFT;
            public byte[] fieldFC;
            public byte[] fieldPD;
            public byte[] fieldINFO;
            public byte[] fieldFCS;
        }

        /// <summary>Same numbers as Core.Error.</summary>
        public enum ComunicationError
        {
            None = 0,
            Frame = 1,
            Overrun = 2,
            RXOver = 3,
            RXParity = 4,
            TXFull = 5,
            RXTimeout = 10,
            TXTimeout = 11,
            SessionTimeout = 12,
        }

        public delegate void OnInternalDataReceivedEventHandler(MessageDataStruct message);
        public delegate void OnInternalErrorEventHandler(ComunicationError error);

        public event OnInternalDataReceivedEventHandler OnInternalDataReceived;
        public event OnInternalErrorEventHandler OnInternalError;

        private const byte EXECUTE = 0x7D;
        private const byte ASK = 0x7E;
        private const byte RESPONSE = 0x7F;

        private SerialPort port;
        private Stream stream;
        private Thread reader;
        /// <summary>
        /// Cleared by CloseConnection on the caller's thread so that the reader leaves its loop at
        /// the next pass.
        /// </summary>
        private volatile bool running;
        private readonly object timeoutLock = new object();
        /// <summary>
        /// Bytes read but not yet cut into frames; once OpenConnection starts the reader, only that
        /// thread touches it.
        /// </summary>
        private readonly List<byte> received = new List<byte>();
        private int rxTimeout = 1000;
        private int sessionTimeout = 30000;
        /// <summary>
        /// DateTime.MaxValue means disarmed. The answer deadline is rxTimeout after the last armed
        /// send or continuation frame, and the session deadline caps the exchange from the last
        /// armed send.
        /// </summary>
        private DateTime answerDeadline = DateTime.MaxValue;
        private DateTime sessionDeadline = DateTime.MaxValue;

        public bool OpenConnection(string deviceName, string configXml)
        {
            // Any earlier connection is closed first, so reopening replaces it.
            CloseConnection();
            // The 50 ms read timeout keeps the reader loop turning, so deadlines are checked
            // during silence.
            port = new SerialPort(deviceName, 115200, Parity.None, 8, StopBits.One);
            port.ReadTimeout = 50;
            port.WriteTimeout = 1000;
            // Malformed XML or an unparsable value throws out of this method before the port is
            // opened.
            if (!string.IsNullOrEmpty(configXml))
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(configXml);
                XmlElement settings = doc.DocumentElement;
                if (settings.HasAttribute("baudRate"))
                    port.BaudRate = int.Parse(settings.GetAttribute("baudRate"));
                if (settings.HasAttribute("parity"))
                    port.Parity = (Parity)Enum.Parse(typeof(Parity), settings.GetAttribute("parity"));
                if (settings.HasAttribute("dataBits"))
                    port.DataBits = int.Parse(settings.GetAttribute("dataBits"));
                if (settings.HasAttribute("stopBits"))
                    port.StopBits = (StopBits)Enum.Parse(typeof(StopBits), settings.GetAttribute("stopBits"));
                if (settings.HasAttribute("txTimeout"))
                    port.WriteTimeout = int.Parse(settings.GetAttribute("txTimeout"));
                if (settings.HasAttribute("rxTimeout"))
                    rxTimeout = int.Parse(settings.GetAttribute("rxTimeout"));
                if (settings.HasAttribute("sessionTimeout"))
                    sessionTimeout = int.Parse(settings.GetAttribute("sessionTimeout"));
            }
            try
            {
                port.Open();
                stream = port.BaseStream;
            }
            catch (IOException)
            {
                // An IOException from Open falls back to opening the device as a file when the
                // path exists. port stays set but closed, and CloseConnection uses that to choose
                // what to close.
                if (!File.Exists(deviceName))
                {
                    port = null;
                    return false;
                }
                // A buffer size of 1 keeps FileStream from holding written bytes back.
                stream = new FileStream(deviceName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
            }
            catch (Exception)
            {
                port = null;
                return false;
            }
            // Leftover bytes and deadlines from an earlier session are cleared before the new
            // reader starts; the thread is a background one, so it doesn't keep the process alive.
            received.Clear();
            Disarm();
            running = true;
            reader = new Thread(ReadLoop);
            reader.IsBackground = true;
            reader.Start();
            return true;
        }

        public bool CloseConnection()
        {
            running = false;
            // The join is skipped on the reader thread itself, for example when an event handler
            // closes the link, since a thread can't wait for itself; otherwise it gives up after 1
            // s.
            if (reader != null && reader != Thread.CurrentThread)
                reader.Join(1000);
            reader = null;
            // Returns false when nothing was open.
            if (stream == null)
                return false;
            // A port opened normally is closed through SerialPort; the file fallback closes its
            // own stream.
            if (port.IsOpen)
                port.Close();
            else
                stream.Close();
            stream = null;
            port = null;
            return true;
        }

        /// <summary>
        /// Writes one frame. With waitAnswer or armTimeout an answer must come within rxTimeout, else RXTimeout is raised;
        /// an ExecuteAckCont answer extends the wait, up to sessionTimeout. The last two flags are passed false by every caller.
        /// </summary>
        public bool Write(MessageDataStruct message, bool waitAnswer, bool armTimeout, bool flag3, bool flag4)
        {
            if (stream == null)
                return false;
            List<byte> frame = new List<byte>();
            frame.Add(message.fieldFT);
            AddBytes(frame, message.fieldFC);
            AddBytes(frame, message.fieldPD);
            AddBytes(frame, message.fieldINFO);
            AddBytes(frame, message.fieldFCS);
            // Deadlines are set before the bytes go out, so a quick answer read back disarms them
            // instead of being followed by a fresh deadline. A send that expects nothing disarms
            // any wait still pending.
            lock (timeoutLock)
            {
                if (waitAnswer || armTimeout)
                {
                    answerDeadline = DateTime.Now.AddMilliseconds(rxTimeout);
                    sessionDeadline = DateTime.Now.AddMilliseconds(sessionTimeout);
                }
                else
                    Disarm();
            }
            try
            {
                stream.Write(frame.ToArray(), 0, frame.Count);
                stream.Flush();
                return true;
            }
            catch (TimeoutException)
            {
                // A failed write disarms the wait, since no answer will come. It reports TXTimeout
                // when WriteTimeout expires, or TXFull on other I/O errors, on the caller's
                // thread.
                Disarm();
                RaiseError(ComunicationError.TXTimeout);
            }
            catch (IOException)
            {
                Disarm();
                RaiseError(ComunicationError.TXFull);
            }
            return false;
        }

        private static void AddBytes(List<byte> frame, byte[] bytes)
        {
            if (bytes != null)
                frame.AddRange(bytes);
        }

        private void Disarm()
        {
            lock (timeoutLock)
            {
                answerDeadline = DateTime.MaxValue;
                sessionDeadline = DateTime.MaxValue;
            }
        }

        private void ReadLoop()
        {
            byte[] buffer = new byte[4096];
            while (running)
            {
                try
                {
                    // A serial read throws TimeoutException after 50 ms of silence; either way the
                    // loop reaches CheckTimeout.
                    int count = stream.Read(buffer, 0, buffer.Length);
                    for (int i = 0; i < count; i++)
                        received.Add(buffer[i]);
                    // One read may hold several frames, so frames are cut until only an incomplete
                    // one is left.
                    while (TakeFrame()) { }
                }
                catch (TimeoutException)
                {
                }
                catch (Exception)
                {
                    // Other read errors end the loop once closing has begun; otherwise the loop
                    // waits 50 ms and tries again, so a failing device doesn't spin the thread.
                    if (!running)
                        break;
                    Thread.Sleep(50);
                }
                CheckTimeout();
            }
        }

        private void CheckTimeout()
        {
            ComunicationError error = ComunicationError.None;
            lock (timeoutLock)
            {
                DateTime now = DateTime.Now;
                // The session deadline is checked first, so SessionTimeout wins when both have
                // passed. Both deadlines are then disarmed, so the error is raised once.
                if (now > sessionDeadline)
                    error = ComunicationError.SessionTimeout;
                else if (now > answerDeadline)
                    error = ComunicationError.RXTimeout;
                if (error != ComunicationError.None)
                {
                    answerDeadline = DateTime.MaxValue;
                    sessionDeadline = DateTime.MaxValue;
                }
            }
            if (error != ComunicationError.None)
            {
                // Partial bytes of the missing answer are dropped so that a late tail can't start
                // the next frame; the error is raised after the lock is released.
                received.Clear();
                RaiseError(error);
            }
        }

        /// <summary>
        /// Takes one whole frame from the head of the received bytes, if there is one; bytes that can't start a frame are dropped with a Frame error.
        /// </summary>
        private bool TakeFrame()
        {
            if (received.Count == 0)
                return false;
            byte ft = received[0];
            // A byte that is not a frame type is dropped, one at a time, with a Frame error;
            // returning true lets the caller keep resynchronising.
            if (ft != EXECUTE && ft != ASK && ft != RESPONSE)
            {
                received.RemoveAt(0);
                RaiseError(ComunicationError.Frame);
                return true;
            }
            // received[2] is the first PD byte, which fixes the PD length.
            if (received.Count < 3)
                return false;
            int pdLength;
            // PD codes 0 to 4 are a 1-byte PD whose value is the INFO length itself. Codes 5 and 6
            // carry a 16-bit length and 7 a 32-bit one. 0x15 and 0x17 are Core's block codes, with
            // a 16-bit index before a 16- or 32-bit length.
            switch (received[2])
            {
                case 0: case 1: case 2: case 3: case 4: pdLength = 1; break;
                case 5: case 6: pdLength = 3; break;
                case 7: case 0x15: pdLength = 5; break;
                case 0x17: pdLength = 7; break;
                default:
                    received.RemoveAt(0);
                    RaiseError(ComunicationError.Frame);
                    return true;
            }
            // Waits for the rest of PD before reading it.
            if (received.Count < 2 + pdLength)
                return false;
            byte[] pd = received.GetRange(2, pdLength).ToArray();
            long infoLength;
            switch (pd[0])
            {
                case 5: case 6: infoLength = (pd[1] << 8) | pd[2]; break;
                case 7: infoLength = BigEndian(pd, 1); break;
                case 0x15: infoLength = (pd[3] << 8) | pd[4]; break;
                case 0x17: infoLength = BigEndian(pd, 3); break;
                default: infoLength = pd[0]; break;
            }
            // The leading 2 counts FT and a one-byte FC. Example: 7D 02 05 00 03, three INFO bytes
            // and the FCS give pdLength 3, INFO length 3 and a frame of 2 + 3 + 3 + 2 = 10 bytes.
            long frameLength = 2 + pdLength + infoLength + 2;
            if (received.Count < frameLength)
                return false;
            MessageDataStruct message = new MessageDataStruct();
            message.fieldFT = ft;
            message.fieldFC = new byte[] { received[1] };
            message.fieldPD = pd;
            if (infoLength > 0)
                message.fieldINFO = received.GetRange(2 + pdLength, (int)infoLength).ToArray();
            message.fieldFCS = received.GetRange((int)frameLength - 2, 2).ToArray();
            // The frame leaves the buffer only here, so an incomplete frame stays for the next
            // read.
            received.RemoveRange(0, (int)frameLength);
            lock (timeoutLock)
            {
                // An EXECUTE frame with function code 0x01 and INFO restarts the answer wait while
                // the session deadline keeps running; any other frame ends the wait.
                if (ft == EXECUTE && message.fieldFC[0] == 0x01 && message.fieldINFO != null)
                    answerDeadline = DateTime.Now.AddMilliseconds(rxTimeout);
                else
                {
                    answerDeadline = DateTime.MaxValue;
                    sessionDeadline = DateTime.MaxValue;
                }
            }
            // Raised on the reader thread; Core's handler sends the next block from inside this
            // call.
            if (OnInternalDataReceived != null)
                OnInternalDataReceived(message);
            return true;
        }

        private static long BigEndian(byte[] bytes, int start)
        {
            // Reads four bytes big-endian into a long, so 00 00 01 00 gives 256; the long keeps a
            // set top bit from making the length negative.
            return ((long)bytes[start] << 24) | ((long)bytes[start + 1] << 16) | ((long)bytes[start + 2] << 8) | bytes[start + 3];
        }

        /// <summary>
        /// Errors are raised on the thread that found them: the reader for Frame errors and
        /// timeouts, the writer's thread for TX errors.
        /// </summary>
        private void RaiseError(ComunicationError error)
        {
            if (OnInternalError != null)
                OnInternalError(error);
        }
    }
}
