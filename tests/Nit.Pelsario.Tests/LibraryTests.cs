/*
 * Drives the higher-level libraries over the shared link: device identification and validation,
 * extra identification with language group and skin, a sub-module firmware update, uploads under
 * each upload policy, and sending the characters of an NFZ font. Each test sets the device's state
 * it depends on, starts an asynchronous operation and waits up to 30 seconds on done, which its
 * result event sets. Libraries that take the core by ref get a local copy of link.Core, because a
 * readonly field cannot be passed by ref outside a constructor.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Threading;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.UpdateLib;
using Nit.Pelsario.UploadLib;
using Xunit;

namespace Nit.Pelsario.Tests
{
    [Collection("link")]
    public class LibraryTests
    {
        private readonly LinkFixture link;
        /// <summary>
        /// xUnit creates a new instance for each test, so every test starts with its own
        /// unsignalled event.
        /// </summary>
        private readonly ManualResetEvent done = new ManualResetEvent(false);

        public LibraryTests(LinkFixture link)
        {
            this.link = link;
        }

        [Fact]
        public void IdentifyAndValidateTheDevice()
        {
            // The device is given the state, model and versions that the ValidationInfo below asks
            // for, so the check across all criteria comes out Valid.
            link.Device.State = 1;
            link.Device.ObjectModel = new byte[] { 0x01, 0x90, 0x02 };
            link.Device.FwVersion = new byte[] { 3, 2, 5 };
            link.Device.HwVersion = new byte[] { 1, 4, 3 };
            link.Device.BufferSize = 128;
            DevInfoData info = null;
            ValidationResult validation = null;
            DeviceInformation device = new DeviceInformation();
            device.OnDeviceInformationResult += (i, v, cause) => { info = i; validation = v; done.Set(); };
            device.Validation(new ValidationInfo(400, new VVRRBB(3, 2, 5), 1, (int)ValidationInfo.Check.CheckAll));
            Assert.True(done.WaitOne(30000));

            Assert.Equal(ValidationResult.Validation.Valid, validation.IsValid);
            Assert.Equal((short)400, info.ModObj);
            // The release is the second of the hardware version bytes 1, 4, 3.
            Assert.Equal((byte)4, info.HwVersion.Release);
            Assert.Equal((short)128, info.BufferSize);
        }

        [Fact]
        public void ReadLanguageGroupAndSkin()
        {
            // The assertions read the skin's ID and foreground back from these bytes; the language
            // count of 6 is the device's own, which a session test keeps unchanged.
            link.Device.Skin = new byte[] { 9, 1, 0, 5, 0, 0, 0xFF, 0xFF, 0xFF, 0xFF };
            DevInfoExtraData info = null;
            DeviceInformationExtra device = new DeviceInformationExtra();
            device.ExtendedResponseSkin = true;
            device.OnDeviceInformationExtraResult += (i, v, cause) => { info = i; done.Set(); };
            device.IdentificationExtra();
            Assert.True(done.WaitOne(30000));

            Assert.Equal((byte)6, info.LingGroup.Totlangnum);
            Assert.Equal((byte)9, info.Skin.Id);
            Assert.Equal(0xFFFFFFu, info.Skin.Fg);
        }

        [Fact]
        public void UpdateASubModuleFirmware()
        {
            link.Device.ModuleVersions[3] = new byte[] { 1, 4, 0 };
            // The cast keeps only the low byte of i * 7, giving a non-uniform pattern, so an image
            // written out of order would not match.
            byte[] image = new byte[300];
            for (int i = 0; i < image.Length; i++)
                image[i] = (byte)(i * 7);
            string path = Path.GetTempFileName();
            File.WriteAllBytes(path, image);
            Updater.UpdateError result = Updater.UpdateError.GenericError;
            Updater updater = new Updater(3, null, 2, 0, 1, 64, 0, 0, 0x08004000);
            updater.OnBINUpgradeResult += (e, text) => { result = e; done.Set(); };
            Core core = link.Core;
            updater.UpdateFirmwareModule(path, 64, ref core);
            Assert.True(done.WaitOne(30000));
            File.Delete(path);

            // Success means the module's stored image equals the file byte for byte and the module
            // now reports version 2.0.1 instead of 1.4.0.
            Assert.Equal(Updater.UpdateError.None, result);
            Assert.Equal(image, link.Device.ModuleImages[3]);
            Assert.Equal(new byte[] { 2, 0, 1 }, link.Device.ModuleVersions[3]);
        }

        /// <summary>
        /// Three key-object records with progressives 0, 1 and 2 are read through five upload
        /// commands, one per policy plus a second counter read.
        /// </summary>
        [Fact]
        public void ReadDataOutOfTheDeviceWithEachPolicy()
        {
            link.Device.Records[0x8B] = new List<byte[]> { new byte[] { 0, 0x10, 1 }, new byte[] { 1, 0x10, 2 }, new byte[] { 2, 0x10, 3 } };
            Uploader.UploadError error = Uploader.UploadError.Session_Error;
            Session read = null;
            Core core = link.Core;
            Uploader uploader = new Uploader(new byte[] { 1 }, ref core);
            uploader.OnUploadResult += (e, text, session) => { error = e; read = session; done.Set(); };
            uploader.AddUploadCommand("AskKeyObjectEx", new byte[] { 2 }, "ResponseKeyObject", Uploader.UploadPolitic.UploadPunctual);
            uploader.AddUploadCommand("AskKeyObjectEx", new byte[] { 0 }, "ResponseKeyObject", Uploader.UploadPolitic.UploadCounter);
            uploader.AddUploadCommand("AskKeyObjectEx", new byte[] { 1 }, "ResponseKeyObject", Uploader.UploadPolitic.UploadNext);
            uploader.AddUploadCommand("AskKeyObjectEx", new byte[] { 0 }, "ResponseKeyObject", Uploader.UploadPolitic.UploadCounter);
            // The plugged command ends with ExecuteEndOfCfg, after which the device is expected
            // out of config mode.
            uploader.AddUploadCommand("AskKeyObjectEx", new byte[] { 0xFF }, "ResponseKeyObject", Uploader.UploadPolitic.UploadPlugged, "ExecuteEndOfCfg");
            uploader.Execute();
            Assert.True(done.WaitOne(30000));

            Assert.Equal(Uploader.UploadError.None, error);
            List<byte> progressives = new List<byte>();
            foreach (SessionItem item in read.CommandsQueue)
                if (item.Direction == SessionItem.DirectionType.Input)
                    progressives.Add(item.Message.FieldINFO[0]);
            // Split by command this reads 2 (punctual), 0 1 2 (counter), 1 2 (next from 1), 0 1 2
            // (counter) and 0 1 2 (plugged), counting only input items.
            Assert.Equal(new byte[] { 2, 0, 1, 2, 1, 2, 0, 1, 2, 0, 1, 2 }, progressives);
            Assert.False(link.Device.ConfigMode);
        }

        /// <summary>
        /// With the plugged command first, the upload must still succeed, so the device has to be
        /// in config mode when the closing end of config is sent.
        /// </summary>
        [Fact]
        public void APluggedFirstCommandIsSentInConfigMode()
        {
            link.Device.Records[0x8B] = new List<byte[]> { new byte[] { 0, 0x10, 1 }, new byte[] { 1, 0x10, 2 } };
            Uploader.UploadError error = Uploader.UploadError.Session_Error;
            Core core = link.Core;
            Uploader uploader = new Uploader(new byte[] { 1 }, ref core);
            uploader.OnUploadResult += (e, text, session) => { error = e; done.Set(); };
            uploader.AddUploadCommand("AskKeyObjectEx", new byte[] { 0xFF }, "ResponseKeyObject", Uploader.UploadPolitic.UploadPlugged, "ExecuteEndOfCfg");
            uploader.AddUploadCommand("AskKeyObjectEx", new byte[] { 1 }, "ResponseKeyObject", Uploader.UploadPolitic.UploadPunctual);
            uploader.Execute();
            Assert.True(done.WaitOne(30000));

            // A device left out of config mode refuses the end of config that closes the upload.
            Assert.Equal(Uploader.UploadError.None, error);
        }

        /// <summary>
        /// Writes a zip of two 8×8 PNG glyphs named by hexadecimal character code, each white with
        /// one black pixel on the top row, and sends them as font-character block messages.
        /// </summary>
        [Fact]
        public void SendTheCharactersOfAnNfzFont()
        {
            string path = Path.Combine(Path.GetTempPath(), "test.NFZ");
            using (ZipArchive nfz = new ZipArchive(File.Create(path), ZipArchiveMode.Create))
                foreach (string name in new[] { "0041", "0042" })
                    using (Bitmap glyph = new Bitmap(8, 8))
                    using (Stream entry = nfz.CreateEntry(name + ".png").Open())
                    {
                        using (System.Drawing.Graphics drawing = System.Drawing.Graphics.FromImage(glyph))
                            drawing.Clear(Color.White);
                        glyph.SetPixel(name == "0041" ? 0 : 7, 0, Color.Black);
                        glyph.Save(entry, ImageFormat.Png);
                    }
            bool? sent = null;
            Nit.Pelsario.MultimediaHelper.Graphics graphics = new Nit.Pelsario.MultimediaHelper.Graphics();
            graphics.OnNFZBlockedMessagesEndSending += ok => { sent = ok; done.Set(); };
            Core core = link.Core;
            graphics.SendNFZFontCharBlockedMessages(path, 64, ref core);
            Assert.True(done.WaitOne(30000));
            File.Delete(path);

            Assert.True(sent);
            List<byte[]> chars = link.Device.Records[0x69];
            // The two glyphs differ only in which top-row pixel is black, and their expected
            // records differ only in that byte: 0x80 for x = 0 and 0x01 for x = 7.
            Assert.Equal(new byte[] { 0x00, 0x41, 8, 8, 8, 0x80, 0, 0, 0, 0, 0, 0, 0 }, chars[0]);
            Assert.Equal(new byte[] { 0x00, 0x42, 8, 8, 8, 0x01, 0, 0, 0, 0, 0, 0, 0 }, chars[1]);
        }
    }
}
