/*
 * Tests the HID and DFU bootloader tools that BootloadersManager creates, against simulated
 * devices added to the static BootDevice.Bus and DfuDevice.Bus lists. Each simulated device
 * exposes a Memory dictionary keyed by address, so a test can check exactly which bytes a flash
 * wrote. The constructor gives each test its own temp folder as log folder, a logger and English
 * resources. Tool hooks ProgressChanged so that every report is recorded as phase and percent. The
 * buses are static, so devices added by one test stay there for the tests that follow.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Protocol.ProtocolManager.BMManager;
using CalraVia.Protocol.ProtocolManager.BMManager.Common;
using CalraVia.Protocol.ProtocolManager.Common;
using HIDBootLoader;
using Interop_DfuSe;
using Xunit;

namespace CalraVia.Protocol.ProtocolManager.Providers.BM.Tests
{
    public class BootloaderToolsTests
    {
        /// <summary>
        /// A fixed Guid, so the devices on the bus and the ids passed to the tools match.
        /// </summary>
        static readonly Guid HidGuid = new Guid("7b0d6c1e-5f3a-4d2b-9e8f-1a2b3c4d5e6f");
        readonly string _dir = Path.Combine(Path.GetTempPath(), "bm-tests-" + Guid.NewGuid().ToString("N"));
        readonly Logger _logger;
        readonly TxtResourceManager _rm;
        readonly List<string> _progress = new List<string>();

        public BootloaderToolsTests()
        {
            Directory.CreateDirectory(_dir);
            // The static log folder is pointed at this test's folder.
            ProtocolManagerContext.LogFolder = _dir;
            _logger = new Logger(_dir, "bm", 2);
            _rm = ProtocolManagerResources();
        }

        static TxtResourceManager ProtocolManagerResources()
        {
            return LanguageManager.InitLanguage("CalraVia.Protocol.ProtocolManager.Resources",
                "CalraVia.Protocol.ProtocolManager.strings.en", "en", AppDomain.CurrentDomain.BaseDirectory);
        }

        BootloaderTool Tool(string id)
        {
            BootloaderTool tool = BootloadersManager.GetBootloaderTool(id, _logger, _rm);
            // Each progress report is stored as phase, a space and the percentage.
            tool.ProgressChanged = (phase, percent) => _progress.Add(phase + " " + percent);
            return tool;
        }

        string HexFile(params string[] lines)
        {
            string path = Path.Combine(_dir, "fw.hex");
            // Writes one Intel HEX record per line, replacing any earlier fw.hex in the folder.
            File.WriteAllLines(path, lines);
            return path;
        }

        [Fact]
        public void DetectsBootModeOfTheDeviceOnItsBootloaderIds()
        {
            BootDevice.Bus.Add(new BootDevice("04D8", "0B01", HidGuid));

            // The Vid and Pid are given in lower case and still match, while a different Pid
            // (0B02) does not.
            Assert.True(BootloadersManager.IsInBootMode("HID", "04d8", "0b01", HidGuid.ToString(), "0x1D000000", null, _logger, _rm, null, false));
            Assert.False(BootloadersManager.IsInBootMode("HID", "04D8", "0B02", HidGuid.ToString(), "0x1D000000", null, _logger, _rm, null, false));
            Assert.False(BootloadersManager.IsInBootMode("DFU", "0483", "DF11", "", null, null, _logger, _rm, null, false));
        }

        [Fact]
        public void FlashesIntelHexThroughTheHidBootloaderWithProgress()
        {
            BootDevice device = new BootDevice("04D8", "0B03", HidGuid);
            // A byte set before flashing. The key check after the update shows it is gone and that
            // only the four written addresses remain.
            device.Memory[0x1FFF] = 0xAA;
            BootDevice.Bus.Add(device);
            // Intel HEX: the first record sets the upper address to 0x0001, giving a base of
            // 0x10000. The second writes DE AD BE EF at offsets 0 to 3, so address 0x10003 holds
            // 0xEF. The last record ends the file.
            string file = HexFile(":020000040001F9", ":04000000DEADBEEFC4", ":00000001FF");
            BootloaderTool tool = Tool("HID");

            Assert.Equal(0, tool.Init("04D8", "0B03", HidGuid.ToString(), null));
            Assert.Equal(0, tool.ExecuteUpdate(new Dictionary<string, object> { { "FileName", file } }));

            Assert.Equal(new uint[] { 0x10000, 0x10001, 0x10002, 0x10003 }, device.Memory.Keys);
            Assert.Equal(0xEF, device.Memory[0x10003]);
            // Download and verify each report progress in four steps of 25.
            Assert.Equal(new[] { "Downloading 25", "Downloading 50", "Downloading 75", "Downloading 100",
                "Verifying 25", "Verifying 50", "Verifying 75", "Verifying 100" }, _progress);
        }

        [Fact]
        public void FlashesDfuSeFileThroughTheDfuBootloaderWithProgress()
        {
            DfuDevice device = new DfuDevice("0483", "DF11", Guid.NewGuid());
            DfuDevice.Bus.Add(device);
            string file = Path.Combine(_dir, "fw.dfu");
            // Two elements: three bytes at 0x08000000 and one byte at 0x08004000, which match the
            // memory keys checked below.
            File.WriteAllBytes(file, DfuSeFile(0x08000000, new byte[] { 1, 2, 3 }, 0x08004000, new byte[] { 4 }));
            BootloaderTool tool = Tool("DFU");

            Assert.Equal(Dfu.DFUERR_NO_ERROR, tool.Init("0483", "DF11", device.InterfaceGuid.ToString(), null));
            Assert.Equal(Dfu.DFUERR_NO_ERROR, tool.ExecuteUpdate(new Dictionary<string, object> { { "FileName", file } }));

            Assert.Equal(new uint[] { 0x08000000, 0x08000001, 0x08000002, 0x08004000 }, device.Memory.Keys);
            Assert.Equal(4, device.Memory[0x08004000]);
            // Erase, download and verify each report twice, at 50 and then 100, and the second
            // report carries an empty phase text.
            Assert.Equal(new[] { "Erasing 50", " 100", "Downloading 50", " 100", "Verifying 50", " 100" }, _progress);
        }

        [Fact]
        public void RefusedFirmwareFilesGiveTheToolsErrors()
        {
            BootDevice.Bus.Add(new BootDevice("04D8", "0B04", HidGuid));
            DfuDevice.Bus.Add(new DfuDevice("0483", "DF12", Guid.NewGuid()));
            string dfuSeFile = Path.Combine(_dir, "fw.dfu");
            File.WriteAllBytes(dfuSeFile, DfuSeFile(0x08000000, new byte[] { 1 }));
            BootloaderTool hid = Tool("HID"), dfu = Tool("DFU");
            hid.Init("04D8", "0B04", HidGuid.ToString(), null);
            dfu.Init("0483", "DF12", "", null);

            // The HID tool given a DfuSe file returns its file error, and the DFU tool given a
            // missing file returns its exception error.
            Assert.Equal(Cli.FILE_ERROR, hid.ExecuteUpdate(new Dictionary<string, object> { { "FileName", dfuSeFile } }));
            Assert.Equal(Dfu.DFUERR_EXCEPTION, dfu.ExecuteUpdate(new Dictionary<string, object> { { "FileName", Path.Combine(_dir, "none.dfu") } }));
            // Both updates fail before any progress is reported.
            Assert.Empty(_progress);
        }

        /// <summary>A DfuSe file of one target whose elements are (address, data) pairs.</summary>
        static byte[] DfuSeFile(params object[] elements)
        {
            // Writes a DfuSe file made of the prefix, one named target, its element count and
            // elements, and then a fixed suffix. The image size and the final int are left as 0.
            // Elements must alternate an int address and a byte array, otherwise the casts throw.
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(Encoding.ASCII.GetBytes("DfuSe"));
            w.Write((byte)1);
            w.Write(0);
            w.Write((byte)1);
            w.Write(Encoding.ASCII.GetBytes("Target"));
            w.Write(new byte[264]);
            // The element count is half the argument count, one for each address and data pair.
            w.Write(elements.Length / 2);
            for (int i = 0; i < elements.Length; i += 2)
            {
                w.Write((int)elements[i]);
                w.Write(((byte[])elements[i + 1]).Length);
                w.Write((byte[])elements[i + 1]);
            }
            w.Write(new byte[] { 0, 0, 0x11, 0xDF, 0x83, 0x04, 0x1A, 0x01 });
            w.Write(Encoding.ASCII.GetBytes("UFD"));
            w.Write((byte)16);
            w.Write(0);
            return ms.ToArray();
        }
    }
}
