/*
 * Builds a wizard of UserControl pages for the operations a device set needs and moves the user
 * through it. The constructor reads the requested operations, lays the pages out as ordered groups
 * in a Steps sequence (choosing them from the UPNP selection mode, the provider's interfaces and
 * the device count), attaches SkipStep handlers and hides every page. InitCurrentStep must run
 * next to show the first page; Next and Prev then swap pages, while c_SkipStep lets a page request
 * a move itself. Much of the state is shared through ProtocolManagerContext: the running flag, the
 * current channel and the current device info.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.GUI.Steps;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Protocol.ProtocolManager.BMManager;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;

namespace CalraVia.Protocol.ProtocolManager.GUI.Service
{
    [System.Runtime.InteropServices.ComVisible(false)]
    public class StepManager
    {
        /// <summary>
        /// Rebuilt on every read by flattening each group's controls in sequence order. Pages
        /// created in InitStepList but never added to a group are absent, so they are not hidden,
        /// wired or disposed by this class.
        /// </summary>
        internal List<Control> StepList
        {
            get
            {
                return this._steps.GetStepList();
            }
        }

        private Control stepCommType;

        private Control stepEthernet;

        private Control stepUPNPDevices;

        private Control stepSerialPort;

        private Control stepUSBDevice;

        private Control stepDateTime;

        private Control stepDataTransfer;

        private Control stepOperation;

        private Control stepFirmware;

        private readonly List<Control> _stepList;

        private Steps _steps;

        /// <summary>
        /// Set by InitStepList to the only control of the first group, then replaced on every
        /// successful Next or Prev.
        /// </summary>
        public Step CurrentStep;  //control corrente

        /// <summary>
        /// When true, the firmware page is left out of the sequence even if UpdateFirmware is
        /// requested.
        /// </summary>
        private readonly bool _isMultiDevice = false;

        public StepManager(MultiDeviceInfo multiDevInfo, bool isMultiDevice)
        {
            _isMultiDevice = isMultiDevice;
            // The operation list decides whether the date-time and firmware pages are included.
            List<OperationType> requestedOperations = multiDevInfo.GetAllOperations();

            try
            {
                this._steps = new Steps();
                this.InitStepList(requestedOperations);
                // The cast assumes every control in the groups derives from Step.
                this.StepList.ForEach(c => this.AssignEventHandlers((Step)c));
                this.UnvisibleAll();
            }
            catch (Exception)
            {
                throw;
            }
        }


        public void InitCurrentStep()
        {
            // Relies on InitStepList having set CurrentStep; the constructor leaves every page
            // hidden, so this is what makes the first page appear.
            CurrentStep.Visible = true;
            CurrentStep.Initialize();
            ProtocolManagerContext.SetRunning(false);

        }


        /// <summary>
        /// Group order is: date-time (if requested), firmware (if requested and single-device),
        /// then the connection pages for the current UPNP mode. For example, in EthernetCanSerial
        /// mode with a non-Modbus RS232 provider the groups are [CommType], [Ethernet, USB,
        /// Serial], [DataTransfer]. If the mode matches neither case and no date or firmware page
        /// is requested, there is no first group and the check below throws.
        /// </summary>
        private void InitStepList(List<OperationType> requestedOperations)
        {
            //create controls
            this.stepCommType = new StepCommunicationType(this);
            this.stepEthernet = new StepEthernet(this);
            this.stepUPNPDevices = new StepUPNPDevices(this);
            //serial
            bool isRS232Protocol = ProtocolManagerContext.CurrentProtocolProvider is IRS232Working;
            this.stepSerialPort = new StepSerialPort(this);


            bool isModbus = false;
            // Modbus providers get the Modbus serial page instead, and the USB page is kept out of
            // the connection group further down.
            if (ProtocolManagerContext.CurrentProtocolProvider is IVirtualCOMModbus)
            {
                    isModbus = true;
                    this.stepSerialPort = new StepModbusSerial(this);
            }
            
            this.stepUSBDevice = new StepUSBDevice(this);
            this.stepDateTime = new StepDateTime(this);
            this.stepDataTransfer = new StepDataTransfer(this);
            this.stepFirmware = new StepFirmware(this);
            bool involvedDateTime = requestedOperations.Contains(OperationType.SetDateTime);
            bool involvedFirmware = requestedOperations.Contains(OperationType.UpdateFirmware);

            SingleStep ssComType = new SingleStep(this.stepCommType);

            SingleStep ssFirmware = new SingleStep(this.stepFirmware);

            SingleStep ssDateTime = new SingleStep(this.stepDateTime);

            SingleStep ssUPNPDevices = new SingleStep(this.stepUPNPDevices);

            SingleStep ssDataTransfer = new SingleStep(this.stepDataTransfer);

            // A group that may hold several alternative connection pages; Next later marks one of
            // them as selected to decide which page opens.
            SingleStep ssOthersConn = new SingleStep();

            if (involvedDateTime)
            {
                _steps.AddSingleStep(ssDateTime);
            }
            if (involvedFirmware && !this._isMultiDevice)
            {
                _steps.AddSingleStep(ssFirmware);
            }
            switch (ProtocolManagerContext.UPNPSelMode)
            {
                case UPNPSelectionMode.EthernetCanSerial:
                    ssOthersConn.AddControl(this.stepEthernet);
                    if (!isModbus)
                    {
                        ssOthersConn.AddControl(this.stepUSBDevice);
                    }

                    if (isRS232Protocol)
                    {
                        ssOthersConn.AddControl(this.stepSerialPort);
                    }


                    _steps.AddSingleSteps(new List<SingleStep>() { ssComType, ssOthersConn, ssDataTransfer });
                    break;
                case UPNPSelectionMode.UPNP:
                    // With one device the user first picks the communication type; with several,
                    // the UPNP device list comes first and then data transfer, with no type page.
                    if (ProtocolManagerContext.MultiDevInfo.GetDeviceCount() == 1)
                    {
                        _steps.AddSingleStep(ssComType);
                        _steps.AddSingleStep(ssUPNPDevices);
                        if (!isModbus)
                        {
                            ssOthersConn.AddControl(this.stepUSBDevice);
                        }

                        if (isRS232Protocol)
                        {
                            ssOthersConn.AddControl(this.stepSerialPort);
                        }

                        // When only the USB page is added, this group holds one control and is
                        // navigated like an ordinary page.
                        if (ssOthersConn.GetControls.Count > 0)
                        {
                            _steps.AddSingleStep(ssOthersConn);
                        }
                        _steps.AddSingleStep(ssDataTransfer);
                    }
                    else
                    {
                        _steps.AddSingleStep(ssUPNPDevices);
                        _steps.AddSingleStep(ssDataTransfer);
                    }
                    break;
            }
            _steps.SetFirst();

            SingleStep ssFirst = _steps.GetFirstStep();
            // The first group needs exactly one control so that there is a single page to open on.
            if (ssFirst == null || !ssFirst.IsUnique())
            {
                throw new BTException("First step must be unique");
            }
            this.CurrentStep = ssFirst.GetFirstControl() as Step;
            // Index 0 matches the group that CurrentStep came from, which MoveToNextStep and
            // MoveToPreviousStep rely on.
            this._steps.SetCurrentIndex(0);

        }


        private void UnvisibleAll()
        {
            foreach (Control c in StepList)
            {
                c.Visible = false;
            }

        }

        public void Prev()
        {
            Control oldCtrl = this.CurrentStep;

            // Going back from the first group does nothing.
            if (_steps.GetStepIndex(this.CurrentStep) == 0)
            {
                return;

            }
            // MoveToPreviousStep passes over groups with several controls, so going back from a
            // connection page lands on the communication-type page.
            this.CurrentStep = (_steps.MoveToPreviousStep() as Step);
            if (this.CurrentStep == null)
            {
                throw new BTException("NO STEP FOUND (LOOKING FOR PREVIOUS STEP)");
            }            ProtocolManagerContext.SetRunning(false);
            // The new page is shown and initialized before the old one is uninitialized and
            // hidden.
            this.CurrentStep.Visible = true;
            this.CurrentStep.Initialize();
            
            if (oldCtrl != null)
            {
                (oldCtrl as Step).UnInit();
                oldCtrl.Visible = false;
            }
        }

        public void Next()
        {
            Next(true);
        }

        /// <summary>
        /// Passing false skips the current page's Validate call, which is what page-requested skips
        /// use.
        /// </summary>
        public void Next(bool validate)
        {
            Control oldCtrl = this.CurrentStep;

            if (validate && !this.CurrentStep.Validate())
            {
                return;
            }

            // On the last group, Next does nothing.
            if (_steps.GetStepIndex(this.CurrentStep) == _steps.Count - 1)
            {
                return;
            }
            int selectedIndex = -1;

            // Leaving the communication-type page decides which alternative connection page opens
            // next. Without a selection, MoveToNextStep passes over the group with several
            // controls.
            if (this.CurrentStep is StepCommunicationType)
            {
                bool inBootMode = false;
                if (ProtocolManagerContext.CurrentDeviceInfo is PELSARIOSingleDeviceInfo)
                {
                    try
                    {
                        // The running flag is raised only while the boot-mode probe runs; the
                        // finally block lowers it even if the probe throws.
                        ProtocolManagerContext.SetRunning(true);

                        string bootloaderToolId = ProtocolManagerContext.CurrentDeviceInfo.BootloaderToolId;
                        string bootloaderVid = ((PELSARIOSingleDeviceInfo)ProtocolManagerContext.CurrentDeviceInfo).BootloaderVid;
                        string bootloaderPid = ((PELSARIOSingleDeviceInfo)ProtocolManagerContext.CurrentDeviceInfo).BootloaderPid;
                        string deviceGuid = ((PELSARIOSingleDeviceInfo)ProtocolManagerContext.CurrentDeviceInfo).BootloaderDeviceGuid;
                        string hexAddress = ((PELSARIOSingleDeviceInfo)ProtocolManagerContext.CurrentDeviceInfo).BootloaderBaseAddress;
                        int? lastAddress = null;

                        if (BootloadersManager.IsInBootMode(bootloaderToolId, bootloaderVid,
                                                bootloaderPid, deviceGuid, hexAddress, lastAddress, ProtocolManagerContext.MyLogger, ProtocolManagerContext.RM, null, false))
                        {
                            inBootMode = true;
                        }
                    }
                    finally
                    {
                        ProtocolManagerContext.SetRunning(false);
                    }
                    ((EvolutedDevice)(ProtocolManagerContext.CurrentDeviceInfo as PELSARIOSingleDeviceInfo)).IsInBootMode = inBootMode;
                }

                // In boot mode nothing is selected. For example, with groups [CommType],
                // [Ethernet, USB, Serial], [DataTransfer], Next then goes straight to
                // DataTransfer.
                if (!inBootMode)
                {
                    // Maps the chosen channel to its page: lanUPNP_USB gives Ethernet or UPNP
                    // depending on the selection mode, RS232 gives the serial page, and USB or
                    // Modbus give the USB page. If that page is in no group, SetSelectedControl
                    // returns -1 and nothing is selected.
                    switch (ProtocolManagerContext.CurrentChannel)
                    {
                        case SupportedProtocol.lanUPNP_USB:
                            UPNPSelectionMode sel = ProtocolManagerContext.UPNPSelMode;
                            switch (sel)
                            {
                                case UPNPSelectionMode.EthernetCanSerial:
                                    selectedIndex = this._steps.SetSelectedControl(this.stepEthernet);
                                    break;
                                case UPNPSelectionMode.UPNP:
                                    selectedIndex = this._steps.SetSelectedControl(this.stepUPNPDevices);
                                    break;
                            }
                            break;
                        case SupportedProtocol.RS232:
                            selectedIndex = this._steps.SetSelectedControl(this.stepSerialPort);
                            break;
                        default:
                            if (ProtocolManagerContext.CurrentChannel == SupportedProtocol.USB |
                                ProtocolManagerContext.CurrentChannel == SupportedProtocol.Modbus)
                            {
                                selectedIndex = this._steps.SetSelectedControl(this.stepUSBDevice);
                            }
                            break;

                    }
                }
            }

            this.CurrentStep = (_steps.MoveToNextStep() as Step);
            if (this.CurrentStep == null)
            {
                throw new BTException("NO STEP FOUND (LOOKING FOR PREVIOUS STEP)");
            }
            
            // The selection is cleared once it has been used, so a later pass through the group
            // has to be chosen again.
            if (selectedIndex >= 0)
            {
                _steps.ResetSelectedControl(selectedIndex);
            }
            ProtocolManagerContext.SetRunning(false);

            this.CurrentStep.Visible = true;
            this.CurrentStep.Initialize();

            if (oldCtrl != null)
            {
                (oldCtrl as Step).UnInit();
                oldCtrl.Visible = false;
            }

        }



        /// <summary>
        /// Detaches the SkipStep handler from each page in StepList and then disposes it.
        /// </summary>
        internal void Dispose()
        {
            foreach (Step s in StepList)
            {
                if (s != null)
                {
                    try
                    {
                        this.UnassignEventHandlers(s);
                        s.Dispose();
                    }
                    catch (Exception)
                    {
                        throw;
                    }
                }
            }

        }

        private void UnassignEventHandlers(Step c)
        {
            c.SkipStep -= new SkipStepHandler(this.c_SkipStep);
        }

        private void AssignEventHandlers(Step c)
        {
            c.SkipStep += new SkipStepHandler(this.c_SkipStep);
        }


        /// <summary>
        /// Runs the move through Invoke on the current page, which puts it on that control's UI
        /// thread. A forward skip calls Next(false), so validation is bypassed; a backward skip is
        /// the same as Prev.
        /// </summary>
        private void c_SkipStep(Direction dir)
        {
            this.CurrentStep.Invoke(new MethodInvoker(delegate
            {
                switch (dir)
                {
                    case Direction.Ahead:
                        this.Next(false);
                        break;
                    case Direction.Back:
                        this.Prev();
                        break;
                    default:
                        break;
                }
            }));
            
        
        }
    }


}
