// Stand-in of the device at the far end of the Pelsario serial link (a device is not rebuilt here).
// It opens a serial port (for example one end of a socat pseudo-terminal pair), reads frames
// FT | FC | PD | INFO | FCS, checks their checksum and answers from its own state, which the requests change:
//  - Execute (7D): ACK (7D 01 00) or NACK (7D 00 00). Fragments (PD 0x15/0x17) are ACKed and joined; the whole
//    message is handled when the last one (remaining 0) arrives. Go2Cfg (02) enters and EndOfCfg (04) leaves the
//    configuration mode, which sections (Go2CfgEx), erasing (09) and firmware blocks (7B) need; TryConnection (08)
//    is ACKed; LingGroup (62) and Skin (64) set the language group and the skin; a firmware block
//    [module, ver, rel, build, base32, data] sets that module's version and image;
//    any other Execute with INFO stores the INFO as a record of its FC, replacing the record with the same index
//    (the first byte, or the first two bytes of an INFO longer than 4 bytes).
//  - Ask (7E): Response (7F, same FC) with the object model (80), firmware (81) and hardware (82) versions, state (79),
//    buffer size (60), language group (62), skin (64; the long form when the skin holds colours) and a sub-module's
//    firmware version (7B [module]). For other FCs it reads the records: INFO = position (little-endian) answers that
//    record, no INFO answers the next one, INFO all 0xFF streams every record followed by an EndOfCfg frame (7D 04 00);
//    past the last record it answers NACK.
//  - Host ACKs and NACKs get no answer. While Responding is false it reads and drops every frame (a silent device).
// The port is opened as a file (a pseudo-terminal, set to return from a read with no data: vmin 0, vtime 1).
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace PelsarioDevice
{
    public class PelsarioDevice
    {
        private const byte EXECUTE = 0x7D, ASK = 0x7E, RESPONSE = 0x7F;

        public byte[] ObjectModel = { 0x01, 0x2C, 0x02 };
        public byte[] FwVersion = { 2, 1, 7 };
        public byte[] HwVersion = { 1, 0, 3 };
        public byte State = 1;
        public ushort BufferSize = 64;
        /// <summary>[code, ver, rel, build, number of languages]</summary>
        public byte[] LanguageGroup = { 4, 1, 2, 3, 6 };
        /// <summary>[code, ver, rel, build] or [code, ver, rel, build, background32, foreground32]</summary>
        public byte[] Skin = { 9, 1, 0, 5 };
        /// <summary>Sub-module firmware versions [ver, rel, build] by module index.</summary>
        public Dictionary<byte, byte[]> ModuleVersions = new Dictionary<byte, byte[]>();
        /// <summary>Sub-module firmware images by module index.</summary>
        public Dictionary<byte, byte[]> ModuleImages = new Dictionary<byte, byte[]>();
        /// <summary>Stored data by FC: the INFO of the Executes, read back by the Asks.</summary>
        public Dictionary<byte, List<byte[]>> Records = new Dictionary<byte, List<byte[]>>();
        public bool ConfigMode;
        public List<byte> Sections = new List<byte>();
        public volatile bool Responding = true;

        private readonly Dictionary<byte, int> cursors = new Dictionary<byte, int>();
        private readonly List<byte> fragments = new List<byte>();
        private readonly List<byte> received = new List<byte>();
        private readonly object stateLock = new object();
        private FileStream port;
        private Thread reader;
        private volatile bool running;

        public void Start(string portName)
        {
            port = new FileStream(portName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
            running = true;
            reader = new Thread(ReadLoop);
            reader.IsBackground = true;
            reader.Start();
        }

        public void Stop()
        {
            running = false;
            if (reader != null)
                reader.Join();
            if (port != null)
                port.Close();
            port = null;
        }

        private void ReadLoop()
        {
            byte[] buffer = new byte[4096];
            while (running)
            {
                int count = port.Read(buffer, 0, buffer.Length);
                for (int i = 0; i < count; i++)
                    received.Add(buffer[i]);
                byte[] frame;
                while ((frame = TakeFrame()) != null)
                {
                    if (Responding)
                        lock (stateLock)
                            Answer(frame);
                }
            }
        }

        /// <summary>Length of the PD field from its first byte, 0 if the byte is no PD.</summary>
        private static int PdLength(byte pd0)
        {
            if (pd0 <= 4) return 1;
            if (pd0 == 5 || pd0 == 6) return 3;
            if (pd0 == 7 || pd0 == 0x15) return 5;
            if (pd0 == 0x17) return 7;
            return 0;
        }

        private static int InfoLength(byte[] f)
        {
            switch (f[2])
            {
                case 5: case 6: return (f[3] << 8) | f[4];
                case 7: return (f[3] << 24) | (f[4] << 16) | (f[5] << 8) | f[6];
                case 0x15: return (f[5] << 8) | f[6];
                case 0x17: return (f[5] << 24) | (f[6] << 16) | (f[7] << 8) | f[8];
                default: return f[2];
            }
        }

        private byte[] TakeFrame()
        {
            while (received.Count > 0 && received[0] != EXECUTE && received[0] != ASK && received[0] != RESPONSE)
                received.RemoveAt(0);
            if (received.Count < 3)
                return null;
            int pdLength = PdLength(received[2]);
            if (pdLength == 0)
            {
                received.RemoveAt(0);
                return TakeFrame();
            }
            if (received.Count < 2 + pdLength)
                return null;
            int length = 2 + pdLength + InfoLength(received.GetRange(0, 2 + pdLength).ToArray()) + 2;
            if (received.Count < length)
                return null;
            byte[] frame = received.GetRange(0, length).ToArray();
            received.RemoveRange(0, length);
            return frame;
        }

        /// <summary>Checksum over FC, PD and INFO (FT left out): A = 1 + sum, B = sum of the running A, both mod 256.</summary>
        private static byte[] Checksum(byte[] frame, int length)
        {
            byte a = 1, b = 0;
            for (int i = 1; i < length; i++)
            {
                a += frame[i];
                b += a;
            }
            return new byte[] { a, b };
        }

        private void Send(byte ft, byte fc, byte[] info)
        {
            List<byte> frame = new List<byte> { ft, fc };
            int length = info == null ? 0 : info.Length;
            if (length <= 4)
                frame.Add((byte)length);
            else
                frame.AddRange(new byte[] { 5, (byte)(length >> 8), (byte)length });
            if (info != null)
                frame.AddRange(info);
            frame.AddRange(Checksum(frame.ToArray(), frame.Count));
            port.Write(frame.ToArray(), 0, frame.Count);
            port.Flush();
        }

        private void Ack() { Send(EXECUTE, 0x01, null); }
        private void Nack() { Send(EXECUTE, 0x00, null); }
        private void Reply(bool ok) { if (ok) Ack(); else Nack(); }

        private void Answer(byte[] frame)
        {
            byte[] fcs = Checksum(frame, frame.Length - 2);
            if (fcs[0] != frame[frame.Length - 2] || fcs[1] != frame[frame.Length - 1])
            {
                Nack();
                return;
            }
            byte ft = frame[0], fc = frame[1];
            int pdLength = PdLength(frame[2]);
            byte[] info = new byte[frame.Length - 4 - pdLength];
            Array.Copy(frame, 2 + pdLength, info, 0, info.Length);
            if (ft == ASK)
                AnswerAsk(fc, info);
            else if (ft == EXECUTE && fc > 0x01)
            {
                if (frame[2] == 0x15 || frame[2] == 0x17)
                {
                    fragments.AddRange(info);
                    if (frame[3] != 0 || frame[4] != 0)
                    {
                        Ack();
                        return;
                    }
                    info = fragments.ToArray();
                    fragments.Clear();
                }
                Reply(Execute(fc, frame[2], info));
            }
        }

        private bool Execute(byte fc, byte pd0, byte[] info)
        {
            switch (fc)
            {
                case 0x02:
                    if (info.Length == 0)
                        ConfigMode = true;
                    else if (ConfigMode)
                        Sections.AddRange(info);
                    return ConfigMode;
                case 0x04:
                    if (!ConfigMode)
                        return false;
                    if (info.Length == 0)
                    {
                        ConfigMode = false;
                        Sections.Clear();
                    }
                    return true;
                case 0x08:
                    return true;
                case 0x62:
                    LanguageGroup = info;
                    return true;
                case 0x64:
                    Skin = info;
                    return true;
                case 0x09:
                    if (!ConfigMode)
                        return false;
                    if (info.Length == 3 && info[0] == 0x07)
                        ModuleImages.Remove(info[2]);
                    return true;
                case 0x7B:
                    if (!ConfigMode || info.Length < 8)
                        return false;
                    ModuleVersions[info[0]] = new byte[] { info[1], info[2], info[3] };
                    byte[] image = new byte[info.Length - 8];
                    Array.Copy(info, 8, image, 0, image.Length);
                    ModuleImages[info[0]] = image;
                    return true;
                default:
                    if (info.Length > 0)
                    {
                        List<byte[]> records = RecordsOf(fc);
                        int keyLength = info.Length > 4 ? 2 : 1;
                        int at = records.FindIndex(r => r.Length >= keyLength && r[0] == info[0] && r[keyLength - 1] == info[keyLength - 1]);
                        if (at >= 0)
                            records[at] = info;
                        else
                            records.Add(info);
                    }
                    return true;
            }
        }

        private List<byte[]> RecordsOf(byte fc)
        {
            if (!Records.ContainsKey(fc))
                Records[fc] = new List<byte[]>();
            return Records[fc];
        }

        private void AnswerAsk(byte fc, byte[] info)
        {
            switch (fc)
            {
                case 0x60: Send(RESPONSE, fc, new byte[] { (byte)(BufferSize >> 8), (byte)BufferSize }); return;
                case 0x62: Send(RESPONSE, fc, LanguageGroup); return;
                case 0x64: Send(RESPONSE, fc, Skin); return;
                case 0x79: Send(RESPONSE, fc, new byte[] { State }); return;
                case 0x80: Send(RESPONSE, fc, ObjectModel); return;
                case 0x81: Send(RESPONSE, fc, FwVersion); return;
                case 0x82: Send(RESPONSE, fc, HwVersion); return;
                case 0x7B:
                    if (info.Length == 1 && ModuleVersions.ContainsKey(info[0]))
                    {
                        byte[] version = ModuleVersions[info[0]];
                        Send(RESPONSE, fc, new byte[] { info[0], version[0], version[1], version[2] });
                    }
                    else
                        Nack();
                    return;
            }
            List<byte[]> records = RecordsOf(fc);
            if (info.Length > 0 && Array.TrueForAll(info, b => b == 0xFF))
            {
                foreach (byte[] record in records)
                    Send(RESPONSE, fc, record);
                Send(EXECUTE, 0x04, null);
                return;
            }
            int position = cursors.ContainsKey(fc) ? cursors[fc] : 0;
            if (info.Length > 0)
            {
                position = 0;
                for (int i = info.Length - 1; i >= 0; i--)
                    position = (position << 8) | info[i];
            }
            if (position < records.Count)
            {
                cursors[fc] = position + 1;
                Send(RESPONSE, fc, records[position]);
            }
            else
            {
                cursors[fc] = 0;
                Nack();
            }
        }
    }
}
