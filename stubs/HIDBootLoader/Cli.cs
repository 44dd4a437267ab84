// Stand-in for the vendor's USB HID bootloader library (HIDBootLoader.Cli) and the device it talks to:
// Cli finds a device in boot mode on the simulated USB bus (BootDevice.Bus) by its vid/pid and interface
// guid, writes an Intel HEX image into the device's memory and reads it back to verify, reporting progress.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace HIDBootLoader
{
    public class Cli
    {
        public enum Mode { Downloading, Verifying }

        public delegate void ProgrEventHandler(Mode mode, int percent);

        /// <summary>Progress of the update that runs: phase and percentage.</summary>
        public static event ProgrEventHandler onProgrEvent;

        public const int OK = 0, NOT_CONNECTED = 1, FILE_ERROR = 2, VERIFY_ERROR = 3;

        private BootDevice _device;

        /// <param name="vidpid">"Vid_xxxx&amp;Pid_yyyy"</param>
        public int Init(string vidpid, Guid deviceGuid)
        {
            lock (BootDevice.Bus)
                _device = BootDevice.Bus.Find(d => d.InterfaceGuid == deviceGuid &&
                    string.Equals(string.Format("Vid_{0}&Pid_{1}", d.Vid, d.Pid), vidpid, StringComparison.OrdinalIgnoreCase));
            return _device == null ? NOT_CONNECTED : OK;
        }

        /// <summary>Erases the device, writes the Intel HEX image of the file into it, then verifies it.</summary>
        public int firmwareUpdate(string fileName)
        {
            if (_device == null)
                return NOT_CONNECTED;
            SortedDictionary<uint, byte> image = ReadHex(fileName);
            if (image == null)
                return FILE_ERROR;
            lock (_device)
            {
                _device.Memory.Clear();
                int done = 0;
                foreach (KeyValuePair<uint, byte> cell in image)
                {
                    _device.Memory[cell.Key] = cell.Value;
                    Report(Mode.Downloading, ++done, image.Count);
                }
                done = 0;
                foreach (KeyValuePair<uint, byte> cell in image)
                {
                    byte read;
                    if (!_device.Memory.TryGetValue(cell.Key, out read) || read != cell.Value)
                        return VERIFY_ERROR;
                    Report(Mode.Verifying, ++done, image.Count);
                }
            }
            return OK;
        }

        private static void Report(Mode mode, int done, int total)
        {
            ProgrEventHandler handler = onProgrEvent;
            if (handler != null && (done == total || done * 100 / total != (done - 1) * 100 / total))
                handler(mode, done * 100 / total);
        }

        /// <summary>The bytes of an Intel HEX file by address; null if the file is missing, is no Intel HEX or holds no data.</summary>
        private static SortedDictionary<uint, byte> ReadHex(string fileName)
        {
            if (!File.Exists(fileName))
                return null;
            SortedDictionary<uint, byte> image = new SortedDictionary<uint, byte>();
            uint upper = 0;
            foreach (string raw in File.ReadAllLines(fileName))
            {
                string line = raw.Trim();
                if (line.Length == 0)
                    continue;
                if (line[0] != ':' || line.Length < 11 || line.Length % 2 == 0)
                    return null;
                byte[] rec = new byte[(line.Length - 1) / 2];
                byte sum = 0;
                for (int i = 0; i < rec.Length; i++)
                {
                    if (!byte.TryParse(line.Substring(1 + 2 * i, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out rec[i]))
                        return null;
                    sum += rec[i];
                }
                if (sum != 0 || rec[0] + 5 != rec.Length)
                    return null;
                uint address = (uint)(rec[1] << 8 | rec[2]);
                switch (rec[3])
                {
                    case 0:
                        for (int i = 0; i < rec[0]; i++)
                            image[upper + address + (uint)i] = rec[4 + i];
                        break;
                    case 1:
                        return image.Count > 0 ? image : null;
                    case 2:
                        upper = (uint)(rec[4] << 8 | rec[5]) << 4;
                        break;
                    case 4:
                        upper = (uint)(rec[4] << 8 | rec[5]) << 16;
                        break;
                }
            }
            return null;
        }
    }
}
