/*
 * Turns an NFZ graphic-font file into one ExecuteFontChar message per glyph, and can push those
 * messages one at a time through a Core object, reporting the outcome to COM clients through an
 * event. GetExecuteFontCharMessagesFromNFZ reads the file into memory with getStreamFromFile and
 * parses it with the MultimediaLib converter. It then builds each message's fields, taking the
 * 2-byte glyph identifier from isHexString and stringToBytes. sendNFZFontCharBlockedMessages
 * subscribes to the core's end-of-sending event and sends the first message;
 * core_OnBlockedMessagesEndSending then sends each next one as the previous completes, using the
 * nfz, nfzToSend and buffer fields. Close detaches from the core.
 */
namespace Nit.Pelsario.MultimediaHelper
{
    using System;
    using System.Collections.Generic;
    using System.Drawing.Imaging;
    using System.Globalization;
    using System.IO;
    using System.Runtime.InteropServices;
    using Pelsario.Comm.Core;
    using Pelsario.Comm.Command;
    using Pelsario.MultimediaLib;

    /// <summary>
    /// COM-creatable with a dual class interface; its events reach COM sinks through
    /// IMultimediaHelperEvents.
    /// </summary>
    [Guid("4B6D9C97-CBF8-4382-B406-6CBA91AEE702")]
    [ComSourceInterfaces(typeof(IMultimediaHelperEvents))]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class Graphics
    {
        #region Constants

        [ComVisible(false)]
        private const short PD_INFOBYTEFONTCHAR = 5;

        #endregion Constants

        #region Variables

        [ComVisible(false)]
        private IMessage[] nfz;
        [ComVisible(false)]
        private Core core;

        [ComVisible(false)]
        private int nfzToSend = -1;

        [ComVisible(false)]
        private int buffer;

        #endregion Variables

        #region Properties

        [Guid("B1AA2B19-8B4C-4f7b-A566-D206AEF79002")]
        public delegate void OnNFZBlockedMessagesEndSendingEventHandler(bool sending);

        [DispId(5)]
        public event OnNFZBlockedMessagesEndSendingEventHandler OnNFZBlockedMessagesEndSending;

        #endregion Properties

        #region Public Methods

        public Graphics()
        {
        }

        [DispId(2)]
        public void Close()
        {
            // Removing the handler stops the core from calling back into this instance; nfz and
            // the counter are left as they are.
            if (core != null)
            {
                core.OnBlockedMessagesEndSending -= new Core.OnBlockedMessagesEndSendingEventHandler(core_OnBlockedMessagesEndSending);
                core = null;
            }
        }

        [DispId(3)]
        public IMessage[] GetExecuteFontCharMessagesFromNFZ(string pathNFZFile)
        {
            FileInfo nfzFile = new FileInfo(pathNFZFile);
            // The extension check ignores case; any other extension returns null without opening
            // the file.
            if (nfzFile.Extension.ToUpper() != ".NFZ")
            {
                return null;
            }
            List<IMessage> execFCharMessages = null;
            MemoryStream nfzStream = null;
            try
            {
                // getStreamFromFile returns null for an empty path or any read error, and this
                // method then returns null rather than throwing.
                nfzStream = this.getStreamFromFile(pathNFZFile);
                if (nfzStream != null)
                {
                    nfzStream.Position = 0;
                    Pelsario.MultimediaLib.ImageConverter converter = new Pelsario.MultimediaLib.ImageConverter();
                    List<GraphicFont> graphicFonts = converter.GetGraphicObjectsFromNFZ(nfzStream);
                    // An empty or null parse result also yields null, not an empty array.
                    if ((graphicFonts != null) && (graphicFonts.Count > 0))
                    {
                        execFCharMessages = new List<IMessage>();
                        for (int graphicIndex = 0; graphicIndex < graphicFonts.Count; graphicIndex++)
                        {
                            // Get a 2 bytes identifier
                            byte[] fc = null;
                            // The name must be exactly four hex digits: "00E9" gives {0x00, 0xE9}.
                            // An odd-length or non-hex name fails the first check, and any other
                            // even length, including the empty string, fails the length check.
                            if (isHexString(graphicFonts[graphicIndex].UnicodeName))
                            {
                                fc = stringToBytes(graphicFonts[graphicIndex].UnicodeName);
                            }
                            else
                            {
                                throw new Exception(string.Format("{0}: '{1}' {2}.", "The font name", graphicFonts[graphicIndex].UnicodeName, "is not in unicode codification"));
                            }
                            if (fc.Length != 2)
                            {
                                throw new Exception(string.Format("{0}. '{1}' {2}.", "The font name", graphicFonts[graphicIndex].UnicodeName, "is not valid, it is must be four characters long"));
                            }

                            ExecuteFontChar execFChar = new ExecuteFontChar();
                            byte[] infoByte = graphicFonts[graphicIndex].ByteArray;
                            // Example: a 300-byte bitmap gives 305 = 0x0131, stored high byte
                            // first as PD = {5, 0x01, 0x31}; Convert.ToInt16 throws
                            // OverflowException once the total passes 32767.
                            short pdLenght = Convert.ToInt16(infoByte.Length + MultimediaHelper.Graphics.PD_INFOBYTEFONTCHAR);
                            execFChar.FieldFT = 125;
                            execFChar.FieldFC = new byte[1];
                            execFChar.FieldFC[0] = 105;
                            execFChar.FieldPD = new byte[3];
                            execFChar.FieldPD[0] = (byte)MultimediaHelper.Graphics.PD_INFOBYTEFONTCHAR;
                            execFChar.FieldPD[2] = (byte)pdLenght;
                            execFChar.FieldPD[1] = (byte)(pdLenght >> 8);
                            // INFO layout: bytes 0-1 identifier, 2 height, 3 width, 4 height
                            // again, then the bitmap from offset 5; each dimension keeps only its
                            // low 8 bits.
                            byte[] infoField = new byte[pdLenght];
                            // set identifier
                            infoField[0] = fc[0];
                            infoField[1] = fc[1];
                            // image size (y,z)
                            infoField[2] = (byte)graphicFonts[graphicIndex].OriginalImage.Size.Height;
                            infoField[3] = (byte)graphicFonts[graphicIndex].OriginalImage.Size.Width;
                            infoField[4] = (byte)graphicFonts[graphicIndex].OriginalImage.Size.Height;
                            infoByte.CopyTo(infoField, MultimediaHelper.Graphics.PD_INFOBYTEFONTCHAR);
                            execFChar.FieldINFO = infoField;
                            // Called after every field is set, so the check value covers the final
                            // contents.
                            execFChar.CalculateFCS();
                            execFCharMessages.Add(execFChar);
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Runs on success and on exceptions, which are rethrown unchanged.
                if (nfzStream != null)
                {
                    nfzStream.Close();
                    nfzStream.Dispose();
                    nfzStream = null;
                }
            }
            return execFCharMessages != null ? execFCharMessages.ToArray() : null;
        }

        [DispId(4)]
        public void SendNFZFontCharBlockedMessages(string pathNFZFile, int maxByteToSend, ref Core coreObj)
        {
            // Returns as soon as the first message is handed to the core; the remaining messages
            // go out from the completion callback.
            this.sendNFZFontCharBlockedMessages(pathNFZFile, maxByteToSend, ref coreObj);
        }

        #endregion Public Methods

        #region Interface Methods

        #endregion Interface Methods

        #region Event Handlers

        [ComVisible(false)]
        private void core_OnBlockedMessagesEndSending(bool sending)
        {
            // A false completion ends the sequence: listeners get false, the remaining messages
            // are dropped and the counter is set to 0.
            if (!sending)
            {
                if (this.OnNFZBlockedMessagesEndSending != null)
                {
                    this.OnNFZBlockedMessagesEndSending(false);
                }
                nfzToSend = 0;
                nfz = null;
                return;
            }
            if (nfzToSend > 0)
            {
                // With 3 messages, nfz[0] went out at the start and the counter is 2, so later
                // callbacks send nfz[3-2] = nfz[1], then nfz[2], leaving 0.
                core.SendBlockedMessage(nfz[nfz.Length - nfzToSend], buffer);
                nfzToSend--;
                return;
            }
            else if (nfzToSend == 0)
            {
                // A counter of 0 means the last message has completed: listeners get true and the
                // state returns to idle (-1), where further callbacks do nothing.
                if (this.OnNFZBlockedMessagesEndSending != null)
                {
                    this.OnNFZBlockedMessagesEndSending(true);
                }
                nfz = null;
                nfzToSend = -1;
            }
        }

        #endregion Event Handlers

        #region Internal Methods

        [ComVisible(false)]
        internal void sendNFZFontCharBlockedMessages(string pathNFZFile, int maxByteToSend, ref Core coreObj)
        {
            // Resetting to idle first means core callbacks are ignored until the new messages are
            // ready.
            nfzToSend = -1;

            if (coreObj == null)
            {
                return;
            }

            // Only one core subscription is kept: the handler is removed from the earlier core
            // before it is attached to coreObj, so completions are not handled twice.
            if (core != null)
            {
                core.OnBlockedMessagesEndSending -= new Core.OnBlockedMessagesEndSendingEventHandler(core_OnBlockedMessagesEndSending);
                core = null;
            }
            core = coreObj;
            core.OnBlockedMessagesEndSending += new Core.OnBlockedMessagesEndSendingEventHandler(core_OnBlockedMessagesEndSending);
            try
            {
                // Errors from building the messages, such as a bad identifier, reach the caller
                // with the new subscription still in place.
                nfz = GetExecuteFontCharMessagesFromNFZ(pathNFZFile);
                if (nfz == null)
                {
                    return;
                }
                // With no messages, or a maxByteToSend of 0 or less, nothing is sent here, yet the
                // counter still holds the message count.
                nfzToSend = nfz.Length;
                if ((nfz != null) && (nfz.Length > 0) && (maxByteToSend > 0))
                {
                    buffer = maxByteToSend;
                    // The counter is decremented before the send, so when the core reports
                    // completion it counts only the messages after nfz[0].
                    nfzToSend--;
                    core.SendBlockedMessage(nfz[0], maxByteToSend);
                }
            }
            catch
            {
                throw;
            }
        }

        [ComVisible(false)]
        internal System.IO.MemoryStream getStreamFromFile(string filePath)
        {
            // A null or empty path returns null rather than throwing.
            if (string.IsNullOrEmpty(filePath))
            {
                return null;
            }
            FileStream fileStream = null;
            try
            {
                // Crea un stream que recibe todo el fichero.
                MemoryStream fileContentStream = new MemoryStream();
                // fichero a leer
                fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read);
                byte[] content = new byte[fileStream.Length];
                if (fileStream != null)
                {
                    fileStream.Position = 0;
                    int numBytesLeidos = 0;
                    int numBytesAcumulados = 0;
                    int numBytes = (int)fileStream.Length;
                    // Read may return fewer bytes than asked for, so the loop keeps reading at the
                    // accumulated offset until Read returns 0.
                    while ((numBytesLeidos = fileStream.Read(content, numBytesAcumulados, (numBytes - numBytesAcumulados))) > 0)
                    {
                        numBytesAcumulados = numBytesAcumulados + numBytesLeidos;
                    }
                    // The whole file buffer is copied and the memory stream is rewound, so callers
                    // read from position 0.
                    fileContentStream.Write(content, 0, numBytes);
                    fileStream.Flush();
                    // The file is closed and the variable set to null here, so the finally block
                    // closes it only on the exception path.
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;
                    fileContentStream.Position = 0;
                }
                return fileContentStream;
            }
            catch (Exception)
            {
                // Any failure, such as a missing file or denied access, is reported as null.
                return null;
            }
            finally
            {
                if (fileStream != null)
                {
                    fileStream.Flush();
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;
                }
            }
        }

        [ComVisible(false)]
        internal bool isHexString(string s)
        {
            if (s == null)
            {
                return false;
            }

            // Odd lengths are rejected because each byte takes two digits; the empty string passes
            // and converts to zero bytes.
            if (s.Length % 2 != 0)
            {
                return false;
            }

            for (int i = 0; i < s.Length; ++i)
            {
                // Digits may be upper or lower case.
                if ("0123456789abcdefABCDEF".IndexOf(s[i]) < 0)
                {
                    return false;
                }
            }
            return true;
        }

        [ComVisible(false)]
        internal byte[] stringToBytes(string s)
        {
            if (!isHexString(s))
            {
                throw new ArgumentException("Invalid hex characters", "s");
            }

            byte[] bytes = new byte[s.Length / 2];
            // Lowercasing lets a single lowercase digit table serve both cases.
            string slower = s.ToLower(CultureInfo.CurrentCulture);
            for (int i = 0; i < s.Length; i += 2)
            {
                // Each pair gives the high nibble, then the low one: for "A1", 'a' gives 10,
                // shifted to 160, then OR 1 gives 161 (0xA1).
                bytes[i / 2] = (byte)"0123456789abcdef".IndexOf(slower[i]);
                bytes[i / 2] <<= 4;
                bytes[i / 2] |= (byte)"0123456789abcdef".IndexOf(slower[i + 1]);
            }
            return bytes;
        }

        #endregion Internal Methods
    }

    /// <summary>
    /// COM clients receive OnNFZBlockedMessagesEndSending through this dispatch interface: true
    /// when every message was sent, false when the core reported a completion of false.
    /// </summary>
    [Guid("AD36EC8A-4B27-472c-89C1-5829A31C16E3")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IMultimediaHelperEvents
    {
        [DispId(1)]
        void OnNFZBlockedMessagesEndSending(bool sending);
    }
}
