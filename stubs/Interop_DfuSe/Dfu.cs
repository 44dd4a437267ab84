// Stand-in for the DfuSe interop library (Interop_DfuSe.Dfu) and the device it talks to: Dfu opens a device
// in DFU mode on the simulated USB bus (DfuDevice.Bus) by vid/pid and, if given, interface guid, then writes
// the elements of a DfuSe file into the device's memory (erase, download, verify), reporting progress.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Interop_DfuSe
{
    /// <param name="phaseCode">10 erasing, 20 downloading, 30 verifying</param>
    public delegate void DfuProgressCallback(string msg, int phaseCode, int percent);

    public static class Dfu
    {
        public const int DFUERR_NO_ERROR = 0, DFUERR_NOT_CONNECTED = 1, DFUERR_BAD_FILE = 2, DFUERR_VERIFY = 3, DFUERR_EXCEPTION = 4;

        private static DfuDevice _device;
        private static DfuProgressCallback _progress;

        public static int Init(string vid, string pid, string logFolder, DfuProgressCallback progress)
        {
            return Init(vid, pid, null, logFolder, progress);
        }

        /// <param name="guid">interface guid "{...}" of the device, null for any</param>
        public static int Init(string vid, string pid, string guid, string logFolder, DfuProgressCallback progress)
        {
            lock (DfuDevice.Bus)
                _device = DfuDevice.Bus.Find(d => string.Equals(d.Vid, vid, StringComparison.OrdinalIgnoreCase)
                    && string.Equals(d.Pid, pid, StringComparison.OrdinalIgnoreCase)
                    && (guid == null || d.InterfaceGuid == new Guid(guid)));
            _progress = progress;
            return _device == null ? DFUERR_NOT_CONNECTED : DFUERR_NO_ERROR;
        }

        /// <summary>Flashes the DfuSe file into the device opened by Init.</summary>
        public static int Upgrade(string fileName)
        {
            DfuDevice device = _device;
            if (device == null)
                return DFUERR_NOT_CONNECTED;
            List<KeyValuePair<uint, byte[]>> elements = ReadDfuSe(File.ReadAllBytes(fileName));
            if (elements == null)
                return DFUERR_BAD_FILE;
            lock (device)
            {
                for (int i = 0; i < elements.Count; i++)
                {
                    for (uint a = 0; a < elements[i].Value.Length; a++)
                        device.Memory.Remove(elements[i].Key + a);
                    Report("Erasing", 10, i + 1, elements.Count);
                }
                for (int i = 0; i < elements.Count; i++)
                {
                    for (uint a = 0; a < elements[i].Value.Length; a++)
                        device.Memory[elements[i].Key + a] = elements[i].Value[a];
                    Report("Downloading", 20, i + 1, elements.Count);
                }
                for (int i = 0; i < elements.Count; i++)
                {
                    for (uint a = 0; a < elements[i].Value.Length; a++)
                    {
                        byte read;
                        if (!device.Memory.TryGetValue(elements[i].Key + a, out read) || read != elements[i].Value[a])
                            return DFUERR_VERIFY;
                    }
                    Report("Verifying", 30, i + 1, elements.Count);
                }
            }
            return DFUERR_NO_ERROR;
        }

        public static void Close()
        {
            _device = null;
            _progress = null;
        }

        private static void Report(string msg, int phaseCode, int done, int total)
        {
            DfuProgressCallback progress = _progress;
            if (progress != null)
                progress(msg, phaseCode, done * 100 / total);
        }

        /// <summary>
        /// The elements (address, data) of all targets of a DfuSe file: prefix "DfuSe", version, size, target count;
        /// each target "Target", alternate setting, name, size, element count, then its elements (address, size, data);
        /// a 16-byte suffix with "UFD". Null if the file is not one.
        /// </summary>
        private static List<KeyValuePair<uint, byte[]>> ReadDfuSe(byte[] file)
        {
            int end = file.Length - 16;
            if (end < 11 || Encoding.ASCII.GetString(file, 0, 5) != "DfuSe" || Encoding.ASCII.GetString(file, end + 8, 3) != "UFD")
                return null;
            List<KeyValuePair<uint, byte[]>> elements = new List<KeyValuePair<uint, byte[]>>();
            int pos = 11;
            for (int t = 0; t < file[10]; t++)
            {
                if (pos + 274 > end || Encoding.ASCII.GetString(file, pos, 6) != "Target")
                    return null;
                int count = BitConverter.ToInt32(file, pos + 270);
                pos += 274;
                for (int e = 0; e < count; e++)
                {
                    if (pos + 8 > end)
                        return null;
                    int size = BitConverter.ToInt32(file, pos + 4);
                    if (size < 0 || pos + 8 + size > end)
                        return null;
                    byte[] data = new byte[size];
                    Array.Copy(file, pos + 8, data, 0, size);
                    elements.Add(new KeyValuePair<uint, byte[]>(BitConverter.ToUInt32(file, pos), data));
                    pos += 8 + size;
                }
            }
            return elements.Count > 0 ? elements : null;
        }
    }
}
