/*
 * Drives a two-phase firmware update of one device module from a BIN file, reporting results
 * through the OnBINUpgradeResult event. Init, or the full constructor, stores the module id, the
 * file's version, release and build, buffer size, check mode and base address;
 * UpdateFirmwareModule then takes a Core and calls PrimaryUpdaterCheck. That first session, in
 * CheckAll mode, asks the module for its firmware data and checks it in ValidateVersion; on
 * success sc_OnSessionResult builds a second session that enters configuration, erases, sends the
 * whole file as one message and ends configuration. The sc and session fields are replaced between
 * phases, each with its own handler pair.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;

using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.SessionManager;
using Core = Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm;
using Logger = Nit.CalraVia.Common.Logger;

namespace Nit.Pelsario.UpdateLib
{
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch),
    Guid("618D49C9-276A-486A-B33D-07088D987AD2")]
    public interface IUpdateHelperEvents
    {
        [DispId(1)]
        void OnBINUpgradeResult(Updater.UpdateError error, string additional);
    }

    [Guid("0F39FC0D-EFE5-41DE-9DE4-904AD2869958")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [ComSourceInterfaces(typeof(IUpdateHelperEvents))]
    public class Updater
    {
        /// <summary>
        /// Signature of OnBINUpgradeResult; additional is empty in most paths and carries detail
        /// text for GenericError and for the update-phase None.
        /// </summary>
        [Guid("0AA4CB45-60EB-42B1-B757-21B015E4D2AC")]
        public delegate void OnBINUpgradeResultEventHandler(UpdateError error, string additional);
        [Guid("C46CC2C9-AA02-4DAF-8674-8A045AFC27BC")]
        public enum UpdateError
        {
            /// <summary>
            /// No errors
            /// </summary>
            None,
            /// <summary>
            /// Updating error: firmware version wrong
            /// </summary>
            Version,
            /// <summary>
            /// Updating error: missing some block from the updating file
            /// </summary>
            MissingBlock,
            /// <summary>
            /// Warning updating selected: downgrade selected
            /// </summary>
            Warning,

            /// <summary>
            /// Raised by UpdateFirmwareModule when the BIN path does not exist; no session is
            /// started.
            /// </summary>
            FileNotFound,

            /// <summary>
            /// Used for a wrong module id, session errors, exceptions while building the update
            /// session and failed session results; the additional text carries the detail.
            /// </summary>
            GenericError
        }

        /// <summary>
        /// The event name matches the method in IUpdateHelperEvents, which is how COM interop
        /// routes it to sinks; renaming one alone breaks delivery.
        /// </summary>
        [DispId(5)]
        public event OnBINUpgradeResultEventHandler OnBINUpgradeResult;

        /// <summary>
        /// Firmware messages built from the BIN file; dropped once the blocked-send handler
        /// finishes or fails.
        /// </summary>
        [ComVisible(false)]
        private IMessage[] bin = null;

        /// <summary>
        /// Messages still to hand to core: -1 means no transfer, 0 means all sent and success is
        /// next; the next index is bin.Length - binToSend.
        /// </summary>
        [ComVisible(false)]
        private int binToSend = -1;

        [ComVisible(false)]
        private Core.Core core = null;

        [ComVisible(false)]
        int buffer = 0;

        [ComVisible(false)]
        int progressStepParameter = 0;

        /// <summary>
        /// Becomes session.MaxMsgLenght for the firmware message; UpdateFirmwareModule overwrites
        /// the value Init set.
        /// </summary>
        [ComVisible(false)]
        int bufferDimension = 0;

        [ComVisible(false)]
        string pathFileName;

        [ComVisible(false)]
        byte moduleID = 0;

        [ComVisible(false)]
        byte fileFirmwareVersion = 0;

        [ComVisible(false)]
        byte fileFirmwareRelease = 0;

        [ComVisible(false)]
        byte fileFirmwareBuild = 0;

        [ComVisible(false)]
        uint baseAddr = 0;

        /// <summary>
        /// Init casts its integer argument to this: 0 is CheckAll, 1 is SkipVersion.
        /// </summary>
        [ComVisible(false)]
        enum Check
        {
            CheckAll,
            SkipVersion
        }

        [ComVisible(false)]
        Check noCheck = Check.CheckAll;

        /// <summary>
        /// Created fresh for each phase; the first-phase result or error handler closes it before
        /// the second is made.
        /// </summary>
        [ComVisible(false)]
        SessionController sc = null;

        [ComVisible(false)]
        Session session = null;

        /// <summary>
        /// COM activation needs this parameterless form; it leaves every setting at its default
        /// until Init is called.
        /// </summary>
        public Updater() { }

        public Updater(Byte moduleId, String pathname, Byte fileVersion, Byte fileRelease, Byte fileBuild, Int32 BufferDimension, Int32 noCheck, Int32 progressStepParam, UInt32 baseAddress)
        {
            this.Init(moduleId, pathname, fileVersion, fileRelease, fileBuild, BufferDimension, noCheck, progressStepParam, baseAddress);
        }

        [DispId(2)]
        public void Close()
        {
            if (core != null)
            {
                // Removing a newly built delegate works because delegate equality compares target
                // and method, so a matching attached handler is detached.
                core.OnBlockedMessagesEndSending -= new Core.Core.OnBlockedMessagesEndSendingEventHandler(core_OnBlockedMessagesEndSending);
                core = null;
            }

            if (sc != null)
            {
                // The session is closed before the handlers are removed, and sc is dropped.
                sc.Close(session);
                sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
                sc = null;
            }
        }

        [DispId(3)]
        public IMessage[] GetExecuteOtherFirmwareMessagesFromBIN(String pathBINFile)
        {
            // Stays null when getStreamFromFile returns null for an empty path, making the method
            // return null.
            List<IMessage> listOfMessages = null;
            MemoryStream streamOfFile = null;

            try
            {
                streamOfFile = this.getStreamFromFile(pathBINFile);

                if (streamOfFile != null)
                {
                    streamOfFile.Position = 0;
                    Byte[] bytesOfPayload = streamOfFile.ToArray();
                    listOfMessages = new List<IMessage>();

                    // The whole file becomes the payload of one message, tagged with the Init
                    // values, so the result array holds one element.
                    ExecuteOtherFirmware message = new ExecuteOtherFirmware(this.moduleID, this.fileFirmwareVersion,  this.fileFirmwareRelease, this.fileFirmwareBuild, this.baseAddr, bytesOfPayload);
                    listOfMessages.Add(message);
                }

            }
            catch (Exception)
            {
                // Rethrows with the original stack; the finally block still disposes the stream.
                throw;
            }
            finally
            {
                if (streamOfFile != null)
                {
                    streamOfFile.Close();
                    streamOfFile.Dispose();
                    streamOfFile = null;
                }
            }
            if (listOfMessages != null)
            {
                return listOfMessages.ToArray();
            }
            else
                return null;
        }

        [DispId(4)]
        public void UpdateFirmwareModule(String pathBINFile, int maxByteToSend, ref Core.Core coreObj)
        {
            // A missing file raises FileNotFound; a null coreObj returns without raising any
            // event.
            if (File.Exists(pathBINFile))
            {
                if (coreObj == null)
                    return;

                // Detaches a previous Core's blocked-send handler before the new Core replaces it.
                if (core != null)
                {
                    core.OnBlockedMessagesEndSending -= new Core.Core.OnBlockedMessagesEndSendingEventHandler(core_OnBlockedMessagesEndSending);
                    core = null;
                }

                core = coreObj;
                core.ProgressStepsParameter = this.progressStepParameter;
                this.pathFileName = pathBINFile;
                this.bufferDimension = maxByteToSend;

                // Starts the first session; results arrive later through the session handlers, not
                // from this call.
                this.PrimaryUpdaterCheck();
            }
            else
            {
                if (OnBINUpgradeResult != null)
                    OnBINUpgradeResult(UpdateError.FileNotFound, "");
            }
        }

        // quest'evento viene scatenato quando tutti i messaggi nn confermati vengono inviati
        [ComVisible(false)]
        void core_OnBlockedMessagesEndSending(bool sending)
        {
            // A failed send ends the transfer: MissingBlock is raised and binToSend is left at 0
            // with bin null.
            if (!sending)
            {
                Logger.Log.WriteMessage("Nit.Pelsario.UpdateLib", "core_OnBlockedMessagesEndSending", "Error: impossible to complete the updating, error while sending upgrade file");
                if (OnBINUpgradeResult != null)
                    OnBINUpgradeResult(UpdateError.MissingBlock, "");
                binToSend = 0;
                bin = null;

                return;
            }

            // Sends messages in array order. Example with three: binToSend 3 sends index 0, 2
            // sends 1, 1 sends 2; the next call sees 0 and reports success.
            if (binToSend > 0)
            {
                core.SendBlockedMessage(bin[bin.Length - binToSend], buffer);
                binToSend--;
            }
            else if (binToSend == 0)
            {
                 // Success resets binToSend to -1, so later calls do nothing until a new transfer
                 // sets it.
                 if (OnBINUpgradeResult != null)
                    OnBINUpgradeResult(UpdateError.None, "");

                bin = null;
                binToSend = -1;

                Logger.Log.WriteMessage("Nit.Pelsario.UpdateLib", "core_OnBlockedMessagesEndSending", "Updating successful");
            }
               
        }

        [DispId(6)]
        public void Init(Byte moduleId, String pathname, Byte fileVersion, Byte fileRelease, Byte fileBuild, Int32 buffDim, Int32 noCheck, Int32 progressStepParam, UInt32 baseAddress)
        {
            // Only stores settings and logs them; no device traffic starts until
            // UpdateFirmwareModule.
            this.moduleID = moduleId;
            this.pathFileName = pathname;
            this.fileFirmwareVersion = fileVersion;
            this.fileFirmwareRelease = fileRelease;
            this.fileFirmwareBuild = fileBuild;
            this.bufferDimension = buffDim;
            this.baseAddr = baseAddress;

            // Any integer passes this cast; values other than 0 and 1 match no case in
            // PrimaryUpdaterCheck and so add no commands, like SkipVersion.
            this.noCheck = (Check)noCheck;
            this.progressStepParameter = progressStepParam;

            Logger.Log.WriteMessage("Nit.PelsaRio.UpdateLib.dll", "Init", "Input Parameters");
            Logger.Log.WriteMessage("Nit.PelsaRio.UpdateLib.dll", "Init", "ID of the managed module", "ModuleID: " + moduleId);
            Logger.Log.WriteMessage("Nit.PelsaRio.UpdateLib.dll", "Init", "Path of the file for the updating", "PathFileName: " + pathname);
            Logger.Log.WriteMessage("Nit.PelsaRio.UpdateLib.dll", "Init", "Version of the module file for the updating", "FileFirmwareVersion: " + fileFirmwareVersion);
            Logger.Log.WriteMessage("Nit.PelsaRio.UpdateLib.dll", "Init", "Release of the module file for the updating", "FileFirmwareRelease: " + fileFirmwareRelease);
            Logger.Log.WriteMessage("Nit.PelsaRio.UpdateLib.dll", "Init", "Build of the module file for the updating", "FileFirmwareBuild: " + fileFirmwareBuild);
            Logger.Log.WriteMessage("Nit.PelsaRio.UpdateLib.dll", "Init", "Devie buffer dimension", "BufferDimension: " + bufferDimension);

      }

        [ComVisible(false)]
        internal bool ValidateVersion(Nit.Pelsario.Comm.SessionManager.Session session)
        {
            // Dequeue removes the head item and Peek reads the following one without removing it;
            // that second item's message supplies the fields decoded below.
            SessionItem sessionItem1 = session.CommandsQueue.Dequeue();
            SessionItem sessionItem2 = session.CommandsQueue.Peek();

            ResponseOtherFirmware response = new ResponseOtherFirmware();
            // Copying FieldINFO into a ResponseOtherFirmware lets its Index, Version, Release and
            // Build properties be read.
            response.FieldINFO = sessionItem2.Message.Clone().FieldINFO;

            Boolean result = false;

            Logger.Log.WriteMessage("Nit.PelsaRio.UpdateLib", "ValidateVersion", "Firmware version of the managed module", "Firmware Version: " + response.Version);

            // A reply for another module fails with GenericError before any version check.
            if (response.Index == this.moduleID)
            {

                // Example: device 3.2.5 against file 2.9.9 fails with Version; file 3.2.4 raises
                // Warning but passes; file 3.3.0 passes silently, since build counts only when
                // releases match.
                if (this.fileFirmwareVersion < response.Version)
                {
                    Logger.Log.WriteMessage("Nit.Pelsario.UpdateLib", "ValidateVersion", "Error: the device is yet updated");
                    if (OnBINUpgradeResult != null)
                        OnBINUpgradeResult(UpdateError.Version, "");
                    result = false;
                }
                else
                    if (this.fileFirmwareVersion == response.Version)
                {
                    //if updating file versio is equal to the device one
                    if (this.fileFirmwareRelease < response.Release || (this.fileFirmwareRelease == response.Release && this.fileFirmwareBuild < response.Build))
                    {
                        //downgrade
                        Logger.Log.WriteMessage("Nit.Pelsario.UpdateLib", "ValidateVersion", "Warning: downgrade");
                        // Warning does not stop the update, so a caller can receive Warning and
                        // later a final result.
                        if (OnBINUpgradeResult != null)
                            OnBINUpgradeResult(UpdateError.Warning, "");
                        result = true;
                    }
                    else
                    {
                        result = true;
                    }
                }
                else
                {
                    result = true;
                }

            }
            else
            {
                Logger.Log.WriteMessage("Nit.Pelsario.UpdateLib", "ValidateVersion", "Error: wrong module id");
                if (OnBINUpgradeResult != null)
                    OnBINUpgradeResult(UpdateError.GenericError, "Wrong ModuleID received. Can't do firmware version check.");
                result = false;
            }
            return result;
        }

        [ComVisible(false)]
        internal void PrimaryUpdaterCheck()
        {
            SessionItem sessionItem = null;

            // A new controller and session are made on every call, replacing any held in sc and
            // session.
            this.sc = new SessionController();
            this.session = sc.CreateSession("UpdateLib");
            sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);

            switch (noCheck)
            {
                case Check.CheckAll:
                    {
                        AskOtherFirmware request = new AskOtherFirmware((Byte)moduleID);
                        session.AddCommand(request, SessionItem.DirectionType.TX);

                        // The expected reply is registered with ValidateVersion as its validator,
                        // which compares the module's version with the file's.
                        sessionItem = session.AddCommandFromType("ResponseOtherFirmware", SessionItem.DirectionType.RX);
                        sessionItem.Validate = new SessionItem.OnValidate(ValidateVersion);
                        break;
                    }
                // SkipVersion adds nothing, so an empty session is executed.
                case Check.SkipVersion:
                    break;
            }
            // Completion comes through sc_OnSessionResult or sc_OnSessionError.
            sc.Execute(session);
        }

        [ComVisible(false)]
        void sc_OnSessionResult(Session sessionResult)
        {
            // The first-phase handlers are detached and its session closed before sc and session
            // are replaced for the update phase.
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
            sc.Close(this.session);

            if (sessionResult.ExecuteOk)
            {

                //session address of module firmware info ok. e version check done.
                //start update module firmware and reset module
                try
                {
                    sc = new SessionController();
                    this.session = sc.CreateSession("UpdateFirmwareModule");
                    sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnUpdateFwModuleSessionError);
                    sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnUpdateFwModuleSessionResult);
                    
                    //Go2Cfgex 7

                    session.AddCommand(new ExecuteGo2Cfg(), SessionItem.DirectionType.TX);

                    // The command order is fixed: Go2Cfg, Go2CfgEx, EraseExx for this module, the
                    // firmware message, EndOfCfgEx, then EndOfCfg; the module id is widened to
                    // UInt16 for EraseExx.
                    Byte[] operationCodes = new Byte[] { 0x7 };
                    session.AddCommand(new ExecuteGo2CfgEx(operationCodes), SessionItem.DirectionType.TX);

                    Byte commandCode = (Byte)0x7;
                    UInt16 module = (UInt16)moduleID;
                    session.AddCommand(new ExecuteEraseExx(commandCode, module), SessionItem.DirectionType.TX);
                    

                    // Adds one message carrying the whole file and sets the session's maximum
                    // message length; if the file yields no messages nothing is added.
                    addFirmwareModuleToSession(pathFileName, bufferDimension, ref this.session);


                    ////end firmware update

                    ////reset module

                    Byte[] operationCodes1 = new Byte[] { 0x7 };
                    session.AddCommand(new ExecuteEndOfCfgEx(operationCodes1), SessionItem.DirectionType.TX);

                    session.AddCommand(new ExecuteEndOfCfg(), SessionItem.DirectionType.TX);

                    ////end resetting module

                    sc.Execute(session);
                }
                catch (Exception e)
                {
                    // Any exception while building or starting the session, such as a file read
                    // error, is reported as GenericError with its message.
                    if (OnBINUpgradeResult != null)
                        OnBINUpgradeResult(UpdateError.GenericError, e.Message);
                }
            }
            else
            {
                if (OnBINUpgradeResult != null)
                    OnBINUpgradeResult(UpdateError.GenericError, "Module Firmware informations not received");
            }
        }

        [ComVisible(false)]
        void sc_OnSessionError(Nit.Pelsario.Comm.Core.Core.Error error)
        {
            // Detaches the first-phase handlers and closes the session, so no second phase starts
            // after an error.
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
            sc.Close(this.session);

            if (OnBINUpgradeResult != null)
                OnBINUpgradeResult(UpdateError.GenericError, "" + error);
        }

        [ComVisible(false)]
        void sc_OnUpdateFwModuleSessionResult(Session sessionResult)
        {
            // Detaches the update-phase handlers; ExecuteOk alone decides between None and
            // GenericError.
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnUpdateFwModuleSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnUpdateFwModuleSessionResult);
            sc.Close(this.session);

            if (sessionResult.ExecuteOk)
            {
                //module firmware update ok and reset sent
                if (OnBINUpgradeResult != null)
                    OnBINUpgradeResult(UpdateError.None, "Module firmware update ok.");
            }
            else
                if (OnBINUpgradeResult != null)
                OnBINUpgradeResult(UpdateError.GenericError, "Module firmware update failed.");
        }

        [ComVisible(false)]
        void sc_OnUpdateFwModuleSessionError(Nit.Pelsario.Comm.Core.Core.Error error)
        {
            sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnUpdateFwModuleSessionError);
            sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnUpdateFwModuleSessionResult);
            sc.Close(this.session);

            if (OnBINUpgradeResult != null)
                OnBINUpgradeResult(UpdateError.GenericError, "" + error);
        }

        [ComVisible(false)]
        internal void addFirmwareModuleToSession(String pathBINFile, int maxByteToSend, ref Session session)
        {
            // Reset first so a failed or empty read leaves no pending count for the blocked-send
            // handler.
            binToSend = -1;
            try
            {
                bin = GetExecuteOtherFirmwareMessagesFromBIN(pathBINFile);
                if (bin == null)
                    return;
                // Only bin[0] goes into the session here; binToSend still counts every message in
                // bin.
                binToSend = bin.Length;
                if (bin != null && bin.Length > 0)
                {
                    session.MaxMsgLenght = maxByteToSend;
                    session.AddCommand(bin[0], SessionItem.DirectionType.TX);
                }
            }
            catch
            {
                throw;
            }
        }

        [ComVisible(false)]
        internal MemoryStream getStreamFromFile(String filePath)
        {
            // An empty or null path yields null rather than an exception.
            if (String.IsNullOrEmpty(filePath))
                return null;

            MemoryStream streamToReturn = null;
            FileStream fileStream = null;

            try
            {
                streamToReturn = new MemoryStream();
                fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read);
                // The buffer is sized to the whole file, so the file is held in memory at once.
                Byte[] buffer = new Byte[fileStream.Length];

                if (fileStream != null)
                {
                    fileStream.Position = 0;

                    Int32 readSize = Int32.MaxValue;
                    Int32 offsetInByteToRead = 0;
                    Int32 totalBytesToRead = (Int32)fileStream.Length;

                    // Read may return fewer bytes than asked, so it loops: a 10-byte file read as
                    // 6 then 4 moves the offset to 6, then 10; Read then asks for 0 bytes and
                    // returns 0.
                    while ((readSize = fileStream.Read(buffer, offsetInByteToRead, totalBytesToRead - offsetInByteToRead)) > 0)
                        offsetInByteToRead += readSize;

                    streamToReturn.Write(buffer, 0, totalBytesToRead);

                    fileStream.Flush();
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;
                    streamToReturn.Position = 0;
                }

                return streamToReturn;
            }
            catch (Exception e)
            {

                throw e;
            }
            finally
            {
                // Reached only when an exception came before the normal close, which otherwise
                // sets fileStream to null.
                if (fileStream != null)
                {
                    fileStream.Flush();
                    fileStream.Close();
                    fileStream.Dispose();
                    fileStream = null;
                }
            }

        }
    }
}
