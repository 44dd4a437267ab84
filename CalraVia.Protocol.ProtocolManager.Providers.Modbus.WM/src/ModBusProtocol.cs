/*
 * Adapts a Modbus communication library to the protocol provider framework. It opens a working
 * session and initializes the library over USB or a serial port. It then reads the device
 * description into one shared device-data object and converts it into readable and writable
 * parameter trees, which reach listeners through update events. Reads, writes, monitoring, curve
 * generation, tests and favorites all work on that same device-data object, and every library call
 * is serialized through one static lock. Most public operations first call
 * CheckWorkingSessionStatus, which reopens the session and rereads the device when the session was
 * closed or nothing has been read yet. The Manage…Result helpers turn library return codes into
 * BTException instances that carry resource keys and numeric codes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Diagnostics;

using Calravia.ModBusLibrary;
using CalraVia.Core;
using CalraVia.Core.Logging;
using CommonEnums = CalraVia.Core.CommonEnums;

using CalraVia.Core.Utils;
using CalraVia.Core.Exceptions;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Tests;

using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;

using CalraVia.ModbusTests;

namespace CalraVia.Protocol.ProtocolManager.Providers.Modbus.WM
{
    /// <summary>
    /// Provider that owns one Modbus Library instance and the cDeviceData read through it. Several
    /// interface members (OpenSession, GetSessionStatusAsynch, AbortSession, GetDeviceInfo,
    /// GetDeviceInfoAsynch) throw NotSupportedException, so callers must only use the read, write,
    /// monitor, curve, test and logging paths.
    /// </summary>
    public class ModBusProtocol : ProtocolProvider, ISupervisor, ISupportDeviceTest, ISupportDeviceLogging, ICallerManageableCommSession, IRS232Working, IVirtualCOMModbus
    {
        /// <summary>
        /// Codes used with typeof(ErrorCodes) when building BTException instances, and exposed to
        /// the framework through GetErrorCodesEnum. Undefined is -1 and NoError is 0; the remaining
        /// members take consecutive values after NoError, so inserting a member in the middle
        /// shifts the numeric value of every member after it.
        /// </summary>
        public enum ErrorCodes : int
        {
            Undefined = -1,
            NoError = 0,
            UnableToInitModbusLib_OpenWorkingSession,
            UnableToInitModbusLib_InitLibrary,
            UnableToGetParams_GetDeviceDataFromAddress,
            UnableToGetParams_GetDeviceService,
            SetSerialParamsErrorInternal,
            GetAllDeviceParamsErrorInternal,
            GetAllDeviceParamsNoDataFound,
            InitLibErrorInternal,
            CloseLibErrorInternal,
            NoDataAcquiredYet,
            UnableToStartMonitoredItemsValue,
            UnableToStopMonitoredItemsValue,
            UnableToLaunchFirmwareUpdate,
            UnableToInitModbusLib_NodeviceFoundOnSelectedPort,
            ErrorDuringCommunicationPortClosed,
            UnableToInitModbusLib_UnknownError,
            UnableToReadParamsForLogging,
            UnableToWriteParams,
            CantLaunchMonitoring,
            UnableToReadWriteableParams,
            UnableToGetIGCurve,
            UnableToGetITCurve,
            UnableToGetIDNCurve,
            WrongDeviceConnected
        }

        #region members
        /// <summary>
        /// Library tha manages ModBus communication
        /// </summary>
        private Library _modBusLibrary;
        /// <summary>
        /// Device's readable and writeable parameters
        /// </summary>
        private cDeviceData _devData;
        /// <summary>
        /// Latest readable parameter tree. It is built by GetAllDeviceParams when readable
        /// parameters are requested and rebuilt on every NewDataCycle event. The public
        /// GetAllDeviceParams overload returns it.
        /// </summary>
        private ParametersTree _currentReadableParametersSet;
        /// <summary>
        /// Latest writable parameter tree. It is rebuilt after a full device read, after
        /// GetWriteableParams and after a successful write, and is then sent with
        /// RaiseParametersUpdatedEvent.
        /// </summary>
        private ParametersTree _currentWriteableParametersSet;
        /// <summary>
        /// Curve availability flags copied from the device data during a full read;
        /// GetAllDeviceParameters returns them as the third array element.
        /// </summary>
        private CalraVia.Converters.ModBus.CurvesPresence _currentCurvePresence;
        /// <summary>
        /// True only after CloseWorkingSession has completed without error, and reset to false by a
        /// successful OpenWorkingSession. CheckWorkingSessionStatus uses it to decide whether to
        /// reopen the session. A new instance starts with false.
        /// </summary>
        private bool _isSessionClosed;
        /// <summary>
        /// Stored session type exposed as a property; OpenWorkingSession reads the session type
        /// from the current MODBUSSingleDeviceInfo instead of this field.
        /// </summary>
        private int _workingSessionType;
        public int WorkingSessionType
        {
            get { return _workingSessionType; }
            set { _workingSessionType = value; }
        }

        /// <summary>
        /// Hardware identifier list exposed as a property; the connected-device check in
        /// GetAllDeviceParams reads ProtocolManagerContext.ID_HWs, not this list.
        /// </summary>
        private List<int> _ID_HWs;
        public List<int> ID_HWs
        {
            get { return _ID_HWs; }
            set { _ID_HWs = value; }
        }
        /// <summary>
        /// Baseline for the diff in _modBusLibrary_NewDataCycle. It starts as an empty tree, so the
        /// first cycle is compared against nothing, and each later cycle is compared with the tree
        /// of the cycle before it.
        /// </summary>
        private ParametersTree _prevParametersSet = new ParametersTree();
        /// <summary>
        /// Device address used only by the serial branch of InitLibrary. It is set by
        /// SetVirtualComParams and stays 0 until that method runs.
        /// </summary>
        private byte _addressOfDevice;

        /// <summary>
        /// Set true only when StartMonitoredItemsValue reports NoError. It is cleared by the
        /// StopDataCycle and ErrorDataCycle events and by a failed start or stop. While it is true,
        /// GetDataForGraphicControl returns null and WriteWriteableParams stops the monitor first.
        /// </summary>
        private bool _isMonitoring;

        /// <summary>
        /// Read and reset by GetDataForGraphicControl: when it is true, one call returns null and
        /// clears it.
        /// </summary>
        private bool _isErrorOnCurve;

        /// <summary>
        /// Static, so every ModBusProtocol instance in the process shares one lock and their
        /// library calls never overlap.
        /// </summary>
        private static readonly object _lockObj = new object();
        #endregion

        #region ctor
        /// <summary>
        /// Creates the library and wires its events without opening a session; the session is
        /// opened later by Init or by InitLibrary.
        /// </summary>
        public ModBusProtocol()
        {
            GetModbusLibraryInstance(false);
        }
        #endregion

        #region private

        /// <summary>
        /// Lazily creates the Library. Handlers are attached only to a newly created instance, so
        /// they are never attached twice to the same object. After Close has set the field to null,
        /// the next call builds a fresh library. The session is opened only when openWorkingSession
        /// is true and a new instance was created here.
        /// </summary>
        private void GetModbusLibraryInstance(bool openWorkingSession)
        {
            if (_modBusLibrary == null)
            {
                ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][GetModbusLibraryInstance] ModbusLibrary is null, create a new instance");
                _modBusLibrary = new Library();

                AssignEventHandlers();

                if (openWorkingSession)
                {
                    ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][InitLibrary] ModbusLibrary is null, call OpenWorkingSession");
                    OpenWorkingSession();
                }
            }
        }
        #endregion
        /// <summary>
        /// Opens the library working session for the current device. A BTException passes through
        /// unchanged; any other exception is wrapped as InitLibErrorInternal with its message and
        /// stack trace as detail parameters.
        /// </summary>
        public override void Init()
        {
            try
            {
                OpenWorkingSession();
            }
            catch (Exception exc)
            {
                if (exc is BTException)
                {
                    throw;
                }
                throw new BTException((int)ErrorCodes.InitLibErrorInternal,
                    new string[] { exc.Message, exc.StackTrace }, typeof(ErrorCodes));
            }
        }
        /// <summary>
        /// Configures the library and opens its working session. It throws
        /// UnableToInitModbusLib_UnknownError when no library exists, for example after Close, and
        /// a BTException when the current device info is not a MODBUSSingleDeviceInfo. Session type
        /// and password come from that device info. ManageOpenWorkingSessionResult throws on every
        /// result except NoError, so _isSessionClosed is cleared only after a successful open.
        /// </summary>
        private void OpenWorkingSession()
        {
            if (_modBusLibrary == null)
            {
                throw new BTException((int)ErrorCodes.UnableToInitModbusLib_UnknownError, typeof(ErrorCodes));
            }

            ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][OpenWorkingSession] Setting modbusLibrary properties...");

            // The library properties are set before OpenWorkingSession is called. Library logging
            // is on only when the context log level is DEBUG_LEVEL, and the UI culture is the
            // context language in upper case.
            _modBusLibrary.ActivityLogging = false;
            _modBusLibrary.Logging = ProtocolManagerContext.LogLevel == Logger.LogLevelEnum.DEBUG_LEVEL;
            _modBusLibrary.UICulture = ProtocolManagerContext.Language.ToUpper();
            _modBusLibrary.PathLogging = ProtocolManagerContext.LogFolder;
            _modBusLibrary.PathSystem = ProtocolManagerContext.ConfigurationFilePath;
            // Picks one of two library brand values depending on whether BrandHelper recognizes
            // the context brand.
            _modBusLibrary.Brand = BrandHelper.IsBrandCalberix(ProtocolManagerContext.Brand) ? Library.enBrand.BranchTBX : Library.enBrand.BranchJalmeMex;

            ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][OpenWorkingSession] ActivityLogging:" + _modBusLibrary.ActivityLogging);
            ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][OpenWorkingSession] Logging:" + _modBusLibrary.Logging);
            ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][OpenWorkingSession] UICulture:" + _modBusLibrary.UICulture);
            ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][OpenWorkingSession] PathLogging:" + _modBusLibrary.PathLogging);
            ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][OpenWorkingSession] PathSystem:" + _modBusLibrary.PathSystem);

            if (!(ProtocolManagerContext.CurrentDeviceInfo is MODBUSSingleDeviceInfo))
            {
                throw new BTException("Modbus protocol manage only MODBUSSingleDeviceInfo");
            }
            MODBUSSingleDeviceInfo currentDevice = ProtocolManagerContext.CurrentDeviceInfo as MODBUSSingleDeviceInfo;
            int workingSessionType = currentDevice.WorkingSessionType;
            string workingSessionPassword = currentDevice.WorkingSessionPassword;

            // The password is written to the log as a fixed mask, never as its value.
            ProtocolManagerContext.MyLogger.Log(
                string.Format(">>> [ModbusProtocol][OpenWorkingSession] Calling OpenWorkingSession on ModbusLibrary({0},{1})",
                workingSessionType, "***"));
            Library.enErrorOpenWorkingSession retVal;
            lock (_lockObj)
            {
                // The integer session type from the device info is cast directly to the library
                // enum, so the stored numbers must match that enum's values.
                retVal = _modBusLibrary.OpenWorkingSession((Library.enWorkinSessionType)workingSessionType, workingSessionPassword);
            }
            ManageOpenWorkingSessionResult(retVal, true);
            _isSessionClosed = false;
        }
        /// <summary>
        /// Writes a library error to the log together with the name of the helper that received it.
        /// </summary>
        private static void LogModbusLibraryError(string source, string error)
        {
            ProtocolManagerContext.MyLogger.Log(
                string.Format(">>> [ModbusProtocol][{0}] Error from ModbusLibrary : {1}",
                source, error));
        }
        /// <summary>
        /// Closes the library session at most once per open. If the close result is an error,
        /// ManageCloseWorkingSessionResult throws before the flag is set, so the session still
        /// counts as open.
        /// </summary>
        private void CloseWorkingSession()
        {
            if (_modBusLibrary == null)
                return;
            // session already closed
            if (_isSessionClosed)
                return;

            Library.enErrorCloseWorkingSession retVal;
            lock (_lockObj)
            {
                retVal = _modBusLibrary.CloseWorkingSession();
            }
            ManageCloseWorkingSessionResult(retVal);
            _isSessionClosed = true;
        }
        /// <summary>
        /// Subscribes to the four library events. UnassignEventHandlers must run before the library
        /// reference is dropped, so the events stop calling into this instance.
        /// </summary>
        private void AssignEventHandlers()
        {
            if (_modBusLibrary != null)
            {
                _modBusLibrary.NewDataCycle += new Library.NewDataCycleEventHandler(_modBusLibrary_NewDataCycle);
                _modBusLibrary.WorkingSessionCloseError += new Library.WorkingSessionCloseErrorEventHandler(_modBusLibrary_WorkingSessionCloseError);
                _modBusLibrary.StopDataCycle += new Library.StopDataCycleEventHandler(_modBusLibrary_StopDataCycle);
                _modBusLibrary.ErrorDataCycle += new Library.ErrorDataCycleEventHandler(_modBusLibrary_ErrorDataCycle);
            }
        }
        /// <summary>
        /// Called by the library when a monitoring cycle fails. It marks monitoring as stopped and
        /// raises a generic "ErrorDataCycle" event. The event's dictionary holds the localized text
        /// under the key "ErrorMessage".
        /// </summary>
        void _modBusLibrary_ErrorDataCycle(Library.enErrorGetReadableMonitoredItemsValue ErrorCode)
        {
            ProtocolManagerContext.MyLogger.Log(">>> [ModBusProtocolProvider._modBusLibrary_ErrorDataCycle()]");
            _isMonitoring = false;
            ProtocolManagerContext.MyLogger.Log("RaiseErrorDataCycleEvent() called");
            string msg = ProtocolManagerContext.RM.GetString("modbus.error.Monitoring.ErrorDataCycle");
            Dictionary<string, object> info = new Dictionary<string, object>();
            info.Add("ErrorMessage", msg);
            RaiseGenericEvent("ErrorDataCycle", info);
        }

        /// <summary>
        /// Called when the library ends its monitoring cycle; it only clears _isMonitoring, which
        /// ManageStopMonitoredItemsValueOperationResult leaves set on success.
        /// </summary>
        void _modBusLibrary_StopDataCycle()
        {
            ProtocolManagerContext.MyLogger.Log(">>> [ModBusProtocolProvider._modBusLibrary_StopDataCycle()]");
            _isMonitoring = false;
        }
        /// <summary>
        /// Called when the library reports a session close error. It detaches the handlers and
        /// drops the library without calling CloseWorkingSession. Any exception is logged and
        /// swallowed, so none reaches the code that raised the event.
        /// </summary>
        void _modBusLibrary_WorkingSessionCloseError(Library.enErrorWorkingSessionCloseError errorcode)
        {
            try
            {
                Close(false);
            }
            catch (Exception exc)
            {
                ProtocolManagerContext.MyLogger.LogException("[ModBusProtocolProvider][_modBusLibrary_WorkingSessionCloseError]", exc);
            }
        }
        /// <summary>
        /// Removes the handlers added by AssignEventHandlers. Delegates built from the same
        /// instance method compare equal, so the new delegate instances remove the earlier
        /// subscriptions.
        /// </summary>
        private void UnassignEventHandlers()
        {
            if (_modBusLibrary != null)
            {
                _modBusLibrary.NewDataCycle -= new Library.NewDataCycleEventHandler(_modBusLibrary_NewDataCycle);
                _modBusLibrary.WorkingSessionCloseError -= new Library.WorkingSessionCloseErrorEventHandler(_modBusLibrary_WorkingSessionCloseError);
                _modBusLibrary.StopDataCycle -= new Library.StopDataCycleEventHandler(_modBusLibrary_StopDataCycle);
                _modBusLibrary.ErrorDataCycle -= new Library.ErrorDataCycleEventHandler(_modBusLibrary_ErrorDataCycle);
            }
        }
        #region event handlers
        /// <summary>
        /// Runs on every monitoring cycle. It rebuilds the readable tree from the current contents
        /// of _devData, compares it with the previous cycle, and raises an update that holds only
        /// what the diff returns. For example, if one value changed since the last cycle, the event
        /// carries just that difference; if nothing changed, no event is raised. The new tree then
        /// becomes the baseline.
        /// </summary>
        void _modBusLibrary_NewDataCycle()
        {
            _currentReadableParametersSet = CalraVia.Converters.ModBus.Converter.ConvertModbusDataToParametersTree(
                _devData, 
                ConvertionParameterTypes.ReadableParameters,
                ProtocolManagerContext.RM);
            ParametersTree parsModified = ParametersTree.Diff(_prevParametersSet, _currentReadableParametersSet);
            if (!parsModified.IsEmpty())
            {
                RaiseParametersUpdatedEvent(parsModified, ConvertionParameterTypes.ReadableParameters);
            }
            _prevParametersSet = _currentReadableParametersSet;
        }

        #endregion

        /// <summary>
        /// Builds curve data for a chart. It returns null while monitoring is active, once after
        /// _isErrorOnCurve has been set, or for an unknown curve type. Otherwise arg must be a
        /// ModbusCurveType, or the cast throws. On success the result is a two-element array: the
        /// DataTable filled by the library and the double it returns. Every non-NoError result from
        /// the library is thrown as a BTException by the matching Manage…Result helper.
        /// </summary>
        public object GetDataForGraphicControl(object arg)
        {
            ProtocolManagerContext.MyLogger.Log(">>> [MODBUSProtocolProvider][GetDataForGraphicControl()]");
            if (_isMonitoring)
            {
                ProtocolManagerContext.MyLogger.Log(">>> [MODBUSProtocolProvider][GetDataForGraphicControl()] _isMonitoring == true, exit");
                return null;
            }
            if (_isErrorOnCurve)
	        {
                ProtocolManagerContext.MyLogger.Log(">>> [MODBUSProtocolProvider][GetDataForGraphicControl()] _isErrorOnCurve == true, modBus lib ha tornato un errore -> exit");
                _isErrorOnCurve = false;
                return null;
	        }

            // Reopens the session and rereads the device if needed before any curve call, so the
            // library has a session and device data.
            CheckWorkingSessionStatus(false);

            CommonEnums.ModbusCurveType curveType = (CommonEnums.ModbusCurveType)arg;
            DataTable data = null;
            double floatParam = 0;
            if (_modBusLibrary != null)
            {
                switch (curveType)
                {
                    case CommonEnums.ModbusCurveType.IGCURVE:
                        Library.enErrorMakeCurveIG retValIg;
                        lock (_lockObj)
                        {
                            retValIg = _modBusLibrary.MakeCurveIG(ref data, ref floatParam);
                        }
                        ManageMakeCurveIgResult(retValIg);
                        break;
                    case CommonEnums.ModbusCurveType.ITCURVE:
                        Library.enErrorMakeCurveIT retValIt;
                        lock (_lockObj)
                        {
                            retValIt = _modBusLibrary.MakeCurveIT(ref data, ref floatParam);
                        }
                        ManageMakeCurveItResult(retValIt);
                        break;
                    // The IDn curve reports its result with the IG error enum, so
                    // ManageMakeCurveIdnResult takes that enum type.
                    case CommonEnums.ModbusCurveType.IDNCURVE:
                        Library.enErrorMakeCurveIG retValIdn;
                        lock (_lockObj)
                        {
                            retValIdn = _modBusLibrary.MakeCurveIDn(ref data, ref floatParam);
                        }
                        ManageMakeCurveIdnResult(retValIdn);
                        break;
                    default:
                        return null;
                }
            }
            // When _modBusLibrary is null, no switch branch runs and the array is { null, 0 }.
            return new object[] { data, floatParam };
        }

        /// <summary>
        /// Initializes without translating error messages: exceptions carry resource keys, not
        /// localized text.
        /// </summary>
        private void InitLibrary()
        {
            InitLibrary(false);
        }
        /// <summary>
        /// Makes sure a library exists, opening a session if it had to create one, then initializes
        /// communication. USB uses address 1 in STD_MODE. Serial uses _addressOfDevice, the COM
        /// port number from the MODBUSSingleDeviceInfo, 38400 baud and STD_MODE.
        /// ManageInitLibraryOperationResult throws on any error; with translateMessage true, the
        /// exception text is the localized message.
        /// </summary>
        private void InitLibrary(bool translateMessage)
        {
            ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][InitLibrary]");

            GetModbusLibraryInstance(true);

            Library.enErrorInitLibrary retVal;
            if (ProtocolManagerContext.CurrentChannel == SupportedProtocol.COM_USB)
            {
                ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][InitLibrary] CurrentChannel is USB");

                ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][InitLibrary] Calling InitLbrary on ModbusLibrary...");
                lock (_lockObj)
                {
                    retVal = _modBusLibrary.InitLibrary(1, Library.enMediaType.USB, Library.enProtocolMode.STD_MODE);
                }
                ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][InitLibrary] InitLibrary on ModbusLibrary end.");
            }
            else
            {
                ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][InitLibrary] CurrentChannel is SERIAL");
                if (!(ProtocolManagerContext.CurrentDeviceInfo is MODBUSSingleDeviceInfo))
                {
                    throw new BTException("Modbus protocol manage only MODBUSSingleDeviceInfo");
                }

                ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][InitLibrary] Calling InitLibrary on ModbusLibrary...");
                // Baud rate and protocol mode are passed by ref, so the library may change them;
                // the values are not read after the call.
                Library.enBaudRate speedVal = Library.enBaudRate.BR_38400;
                Library.enProtocolMode protVal = Library.enProtocolMode.STD_MODE;
                lock (_lockObj)
                {
                    retVal = _modBusLibrary.InitLibrary(_addressOfDevice, Library.enMediaType.SERIAL, 
                        ref protVal, 
                        (ProtocolManagerContext.CurrentDeviceInfo as MODBUSSingleDeviceInfo).ChannelInfo.ComPortNum,
                        ref speedVal, false);
                }
                ProtocolManagerContext.MyLogger.Log(">>> [ModbusProtocol][InitLibrary] InitLibrary on ModbusLibrary end.");
            }

            ManageInitLibraryOperationResult(retVal, translateMessage);
        }
        /// <summary>
        /// Returns the first functionality of _devData whose Group and FunctionInsideGroup both
        /// match, or null. _devData must already be set.
        /// </summary>
        private cFunctionality FindFunctionalityByID(int group, int functionInsideGroup)
        {
            return _devData.Functionality
                .Cast<cFunctionality>().FirstOrDefault(functionality =>
                {
                    return functionality.Group == group && functionality.FunctionInsideGroup == functionInsideGroup;
                });
        }
        /// <summary>
        /// Returns the first writable monitored item of the functionality with the given ID, or
        /// null.
        /// </summary>
        private static cMonitored_Item_RW FindMonitoredWritableItemByID(cFunctionality functionality, int id)
        {
            return functionality.Monitored_Item_Writeable
                .Cast<cMonitored_Item_RW>().FirstOrDefault(item =>
                {
                    return item.ID == id;
                });
        }

        /// <summary>
        /// Returns the first parameter of the monitored item with the given ID, or null.
        /// </summary>
        private static cParameter_RW FindParameterByID(cMonitored_Item_RW item, int id)
        {
            return item.Parameters
                .Cast<cParameter_RW>().FirstOrDefault(param =>
                {
                    return param.ID == id;
                });
        }

        /// <summary>
        /// Converts a text value to the runtime type of the parameter's current value. For bool,
        /// only "0" gives false; any other text, even "1", "true" or an empty string, gives true.
        /// Numbers use the Parse methods with the current culture, so bad text throws
        /// FormatException. For example, a current value of 5 (int) with text "12" gives 12. Any
        /// other type throws UnableToWriteParams, built without the enum type.
        /// </summary>
        private static object ConvertStringValueToOriginType(string strValue, object originValue)
        {
            if (originValue is bool)
            {
                return strValue == "0" ? false : true;
            }
            if (originValue is int)
            {
                return int.Parse(strValue);
            }
            if (originValue is long)
            {
                return long.Parse(strValue);
            }
            if (originValue is float)
            {
                return float.Parse(strValue);
            }
            if (originValue is double)
            {
                return double.Parse(strValue);
            }
            if (originValue is string)
            {
                return strValue;
            }
            throw new BTException((int)ErrorCodes.UnableToWriteParams);
        }

        /// <summary>
        /// Write writeable parameters to target device
        /// </summary>
        /// <param name="values"></param>
        /// <returns></returns>
        public void WriteWriteableParams(Hashtable values)
        {
            // Any active monitor is stopped first. If stopping fails, its exception propagates and
            // no value is written.
            if (_isMonitoring)
            {
                StopDeviceParamsMonitor();
            }
            
            // Writing needs device data from an earlier full read; the values are applied to that
            // cDeviceData in place.
            if (_devData == null)
            {
                throw new BTException((int)ErrorCodes.NoDataAcquiredYet, typeof(ErrorCodes));
            }
            foreach (DictionaryEntry entry in values)
            {
                // valore della checkbox/textbox 
                string[] keys = entry.Key.ToString().Split('|');
                // Each key is split on '|', and fields 1 to 4 are monitored item ID, parameter ID,
                // group and function inside group. For example, key "x|7|3|2|1" targets item 7,
                // parameter 3, group 2, function 1. A key with fewer than five fields throws
                // IndexOutOfRangeException, and a field that is not a number throws
                // FormatException.
                string group = keys[3];
                string functioninsidegrp = keys[4];
                string idMonItem = keys[1];
                string paramId = keys[2];                

                // find functionality
                cFunctionality func = FindFunctionalityByID(int.Parse(group), int.Parse(functioninsidegrp));
                // A key that matches no functionality, item or parameter is skipped without an
                // error.
                if (func == null)
                    continue;

                // find monitored item
                cMonitored_Item_RW monItem = FindMonitoredWritableItemByID(func, int.Parse(idMonItem));
                if (monItem == null)
                    continue;

                // find parameter
                cParameter_RW param = FindParameterByID(monItem, int.Parse(paramId));
                if (param == null)
                    continue;

                // update param value
                param.ForceWrite = entry.Value.ToString().EndsWith("|*");
                // A value ending in "|*" sets ForceWrite. Every "|*" is removed before conversion,
                // so "25|*" gives ForceWrite true and value 25, and "25" gives ForceWrite false.
                param.Value = ConvertStringValueToOriginType(entry.Value.ToString().Replace("|*", string.Empty), param.Value);
            }
            {
                {
                    // A single SetMonitoredItemsValue call sends the whole updated _devData after
                    // all entries have been applied. It runs even when no key matched.
                    Library.enErrorSetMonitoredItemsValue RetVal;
                    lock (_lockObj)
                    {
                        RetVal = _modBusLibrary.SetMonitoredItemsValue(ref _devData);
                    }
                    if (RetVal != Library.enErrorSetMonitoredItemsValue.NoError)
                    {
                        ProtocolManagerContext.MyLogger.Log(
                            string.Format(">>> [WriteWriteableParams()] Errore tornato dalla modBusLib ({0}), eccezione propagata al software", RetVal.ToString()));
                        throw new BTException((int)ErrorCodes.UnableToWriteParams, new string[] { RetVal.ToString() }, typeof(ErrorCodes));
                    }
                    // After a successful write, the writable tree is rebuilt from the same
                    // _devData and raised in full, not as a diff.
                    _currentWriteableParametersSet = CalraVia.Converters.ModBus.Converter.ConvertModbusDataToParametersTree(
                        _devData, 
                        ConvertionParameterTypes.WritableParameters,
                        ProtocolManagerContext.RM);

                    RaiseParametersUpdatedEvent(_currentWriteableParametersSet, ConvertionParameterTypes.WritableParameters);
                }
            }
        }

        /// <summary>
        /// Get readable device params
        /// </summary>
        /// <returns></returns>
        public ParametersTree GetAllDeviceParams()
        {
            // Full read: on USB the library is initialized again first, and tests, readable
            // parameters, curve flags and writable parameters are all refreshed.
            return this.GetAllDeviceParams(false, true);
        }

        /// <summary>
        /// Does a full read and returns a three-element array: readable tree, writable tree, curve
        /// presence.
        /// </summary>
        public object[] GetAllDeviceParameters()
        {
            ParametersTree readed = this.GetAllDeviceParams(false, true);
            return new object[] {readed, _currentWriteableParametersSet, _currentCurvePresence };
        }
        /// <summary>
        /// Reads the whole device description. onlyWritableParams skips test setup, readable
        /// conversion and curve flags, but the method still returns whatever readable tree is
        /// stored. isFirstTime triggers InitLibrary only on the USB channel. The order is: device
        /// data, hardware ID check, result check, sub-device check, services, tests, conversions.
        /// Non-BTException failures are wrapped as GetAllDeviceParamsErrorInternal.
        /// </summary>
        private ParametersTree GetAllDeviceParams(bool onlyWritableParams, bool isFirstTime)
        {
            #region raise operation status changed
            // Tells the UI which operation is running and sends a progress notification with -1
            // and an empty text.
            RaiseOperationStatusChangedEvent(CoreGUINotificationType.OperationInfo, -1,
                "modbus.operation.GetAllDeviceParams");
            RaiseOperationStatusChangedEvent(CoreGUINotificationType.OperationProgress, -1, "");
            #endregion
            try
            {
                Library.enErrorGetDeviceDataFromAddress retVal;
                if (ProtocolManagerContext.CurrentChannel == SupportedProtocol.COM_USB)
                {
                    if (isFirstTime)
                    {
                        InitLibrary();
                    }
                }
                // A new cDeviceData replaces the previous one before the read, so earlier data is
                // gone even when the read fails.
                _devData = new cDeviceData();
                lock (_lockObj)
                {
                    retVal = _modBusLibrary.GetDeviceDataFromAddress(ref _devData);
                }

                var connectedHW = false;
                // The device ObjectCode must be one of ProtocolManagerContext.ID_HWs; a null or
                // empty list always leads to WrongDeviceConnected. This check runs before the
                // read's return code is examined, so after a failed read the error reported is
                // WrongDeviceConnected unless ObjectCode still matches.
                if (ProtocolManagerContext.ID_HWs != null && ProtocolManagerContext.ID_HWs.Count() > 0)
                {
                    foreach (var id_hw in ProtocolManagerContext.ID_HWs)
                    {
                        if (id_hw == _devData.ObjectCode)
                        {
                            connectedHW = true;
                            break;
                        }
                    }
                }
                if (!connectedHW)
                {
                    throw new BTException((int)ErrorCodes.WrongDeviceConnected, typeof(ErrorCodes));
                }

                {
                    // Throws on any result except NoError, with an untranslated resource key.
                    ManageGetDeviceDataFromAddressOperationResult(retVal, false);
                }

                // A description with no sub-device counts as having no data.
                if (_devData.SubDevice.Count <= 0)
                {
                    throw new BTException((int)ErrorCodes.GetAllDeviceParamsNoDataFound,
                        typeof(ErrorCodes));
                }

                Library.enErrorGetDeviceService retval_DeviceService;
                lock (_lockObj)
                {
                    // Device services are read into the same _devData object after the base
                    // description.
                    retval_DeviceService = _modBusLibrary.GetDeviceService(ref _devData);
                }
                if (retval_DeviceService != Library.enErrorGetDeviceService.NoError)
                {
                    throw new BTException((int)ErrorCodes.UnableToGetParams_GetDeviceService,
                        new string[] { retval_DeviceService.ToString() }, typeof(ErrorCodes));
                }

                if (!onlyWritableParams)
                {
                    #region Manage Tests defined for device
                    List<CalraVia.Core.Tests.DeviceTest> availableModbusTests = new List<CalraVia.Core.Tests.DeviceTest>();
                    // Each cTest from the device data is wrapped in a ModbusTest and handed to the
                    // current device. The device info is cast with as, so a device that is not an
                    // EvolutedDevice gives a NullReferenceException, which the catch below wraps
                    // as GetAllDeviceParamsErrorInternal.
                    System.Collections.ArrayList list = _devData.Tests;
                    foreach (var item in list)
                    {
                        availableModbusTests.Add(new ModbusTest((cTest)item));
                    }
                    (ProtocolManagerContext.CurrentDeviceInfo as EvolutedDevice).SetAvailableTests(availableModbusTests);
                    #endregion
                }

                #region raise operation status changed
                RaiseOperationStatusChangedEvent(CoreGUINotificationType.OperationInfo, -1,
                    "modbus.operation.ParamsConversion");
                #endregion
                if (!onlyWritableParams)
                {
                    _currentReadableParametersSet = CalraVia.Converters.ModBus.Converter.ConvertModbusDataToParametersTree(
                        _devData, 
                        ConvertionParameterTypes.ReadableParameters,
                        ProtocolManagerContext.RM);
                    // The curve flags are passed in the order IT, IG, IDn.
                    _currentCurvePresence = new CalraVia.Converters.ModBus.CurvesPresence(
                        _devData.CurveIT_Available,
                        _devData.CurveIG_Available,
                        _devData.CurveIDn_Available);

                }
                // The writable tree is rebuilt on every call, whatever onlyWritableParams is.
                _currentWriteableParametersSet = CalraVia.Converters.ModBus.Converter.ConvertModbusDataToParametersTree(
                    _devData, 
                    ConvertionParameterTypes.WritableParameters,
                    ProtocolManagerContext.RM);
                #region raise operation status changed
                RaiseOperationStatusChangedEvent(CoreGUINotificationType.OperationInfo, -1,
                    "modbus.operation.ParamsConversionEndedOk");
                #endregion
            }
            catch (Exception exc)
            {
                // A BTException passes through unchanged; any other exception is wrapped with its
                // message and stack trace.
                if (exc is BTException)
                {
                    throw;
                }
                throw new BTException((int)ErrorCodes.GetAllDeviceParamsErrorInternal,
                    new string[] { exc.Message, exc.StackTrace }, typeof(ErrorCodes));
            }
            return _currentReadableParametersSet;
        }
        /// <summary>
        /// Disposal closes the session as well as dropping the library.
        /// </summary>
        public override void Dispose()
        {
            Close(true);
        }
        /// <summary>
        /// Detaches the handlers first, so no library event reaches this instance during or after
        /// the close. Then it optionally closes the session and drops the library. If
        /// CloseWorkingSession throws, the field keeps its library reference. A non-BTException
        /// failure is wrapped as CloseLibErrorInternal.
        /// </summary>
        private void Close(bool closeSession)
        {
            try
            {
                UnassignEventHandlers();
                if (closeSession)
                    CloseWorkingSession();
                _modBusLibrary = null;
            }
            catch (Exception exc)
            {
                if (exc is BTException)
                {
                    throw;
                }
                throw new BTException((int)ErrorCodes.CloseLibErrorInternal,
                    new string[] { exc.Message, exc.StackTrace }, typeof(ErrorCodes));
            }
        }

        public override Type GetErrorCodesEnum()
        {
            return typeof(ErrorCodes);
        }
        #region Log methods
        private void LogDeviceData()
        {
        }
        /// <summary>
        /// Writes a fixed success line that names the operation.
        /// </summary>
        private static void LogOperationSuccess(string operation)
        {
            ProtocolManagerContext.MyLogger.Log(
                string.Format(">>> {0}: operation correctly completed!", operation)
                );
        }
        #endregion

        /// <summary>
        /// Reads the current values of every writable monitored item into _devData. It requires a
        /// library, reopens or rereads the device as needed with onlyWritableParams true, and marks
        /// each writable item ForceRead. _isReadingWritable, which blocks StartDeviceParamsMonitor,
        /// is set before the call. It is cleared here only on error, so after a successful call it
        /// stays true until GetWriteableParams clears it.
        /// </summary>
        public void ReadAllWriteableParameters()
        {
            ProtocolManagerContext.MyLogger.Log(">>> ReadAllWriteableParameters()");
            if (_modBusLibrary == null)
            {
                throw new BTException((int)ErrorCodes.UnableToInitModbusLib_UnknownError, typeof(ErrorCodes));
            }
            // always check if working session was closed by the operator (HW test)
            CheckWorkingSessionStatus(true);

            if (_devData == null)
            {
                throw new BTException((int)ErrorCodes.NoDataAcquiredYet, typeof(ErrorCodes));
            }

            var items = (from func in _devData.Functionality.Cast<cFunctionality>()
                         from monItem in func.Monitored_Item_Writeable.Cast<cMonitored_Item_RW>()
                         select monItem);

            // force read of all writable monitored items
            items.ToList()
                 .ForEach(monItem => { monItem.ForceRead = true; });
            _isReadingWritable = true;
            ProtocolManagerContext.MyLogger.Log(">>> [ReadAllWriteableParameters] call GetWriteableMonitoredItemsValue on ModbusLibrary");
            Library.enErrorGetWriteableMonitoredItemsValue retVal;

            lock (_lockObj)
            {
                retVal = _modBusLibrary.GetWriteableMonitoredItemsValue(ref _devData);
            }

            ProtocolManagerContext.MyLogger.Log(">>> [ReadAllWriteableParameters] end of GetWriteableMonitoredItemsValue on ModbusLibrary..");
            if (retVal != Library.enErrorGetWriteableMonitoredItemsValue.NoError)
            {
                _isReadingWritable = false;
                ProtocolManagerContext.MyLogger.Log(
                    string.Format(">>> [ReadAllWriteableParameters()] Errore tornato dalla modBusLib ({0}), eccezione propagata al software", retVal.ToString()));
                throw new BTException((int)ErrorCodes.UnableToReadWriteableParams,
                    new string[] { retVal.ToString() }, typeof(ErrorCodes));
            }
        }
        /// <summary>
        /// Get only writable params of target device
        /// </summary>
        public void GetWriteableParams()
        {
            ProtocolManagerContext.MyLogger.Log(">>> GetWriteableParams()");
            // Reads the writable values, converts them to a tree and raises the whole tree. Only
            // after that is _isReadingWritable cleared, so monitoring cannot start before the
            // update has been sent.
            ReadAllWriteableParameters();

            _currentWriteableParametersSet = CalraVia.Converters.ModBus.Converter.ConvertModbusDataToParametersTree(
                _devData, 
                ConvertionParameterTypes.WritableParameters,
                ProtocolManagerContext.RM);
            ProtocolManagerContext.MyLogger.Log(">>> [GetWriteableParams] call RaiseParametersUpdatedEvent");

            RaiseParametersUpdatedEvent(_currentWriteableParametersSet, ConvertionParameterTypes.WritableParameters);
            _isReadingWritable = false;
        }

        /// <summary>
        /// Start continuous read of device parameters.
        /// </summary>
        /// <returns></returns>
        public void StartDeviceParamsMonitor()
        {
            // Starts continuous reading of all readable items. It needs a library and no writable
            // read in progress; the latter throws CantLaunchMonitoring, built without the enum
            // type. The session and device data are checked next, and every readable item is
            // marked ForceRead before the library starts. Each cycle then arrives through
            // _modBusLibrary_NewDataCycle.
            ProtocolManagerContext.MyLogger.Log(">>> StartDeviceParamsMonitor()");

            if (_modBusLibrary == null)
            {
                throw new BTException((int)ErrorCodes.UnableToInitModbusLib_UnknownError, typeof(ErrorCodes));
            }

            // controllare che non si sta facendo una lettura dei parametri modificabili!!!!!
            if (_isReadingWritable)
            {
                throw new BTException((int)ErrorCodes.CantLaunchMonitoring);
            }

            // always check if working session was closed by the operator (HW test)
            CheckWorkingSessionStatus(false);

            if (_devData == null)
            {
                throw new BTException((int)ErrorCodes.NoDataAcquiredYet, typeof(ErrorCodes));
            }

            var items = (from func in _devData.Functionality.Cast<cFunctionality>()
                         from monItem in func.Monitored_Item_Readable.Cast<cMonitored_Item_RW>()
                         select monItem);

            // force read of all readable monitored items
            items.ToList()
                 .ForEach(monItem => { monItem.ForceRead = true; });

            {
                {
                    Library.enErrorGetReadableMonitoredItemsValue retVal;
                    lock (_lockObj)
                    {
                        lock (_lockObj)
                        {
                            retVal = _modBusLibrary.StartMonitoredItemsValue(ref _devData);
                        }
                        ManageStartMonitoredItemsValueOperationResult(retVal);
                    }
                }
            }
        }
        /// <summary>
        /// Sets _isMonitoring only on NoError. ErrorUnableToStartMonitorThread and
        /// ErrorMonitorAlreadyOn throw with error code 1 and key
        /// "modbus.error.StartMonitoredItems"; every other result throws with code 2 and the
        /// generic key. A monitor-already-on result also clears _isMonitoring.
        /// </summary>
        private void ManageStartMonitoredItemsValueOperationResult(Library.enErrorGetReadableMonitoredItemsValue operationResult)
        {
            string detailStrKey = null;
            string[] detailParameters = null;
            int error = -1;

            switch (operationResult)
            {
                case Library.enErrorGetReadableMonitoredItemsValue.NoError:
                    LogOperationSuccess("StartMonitoredItemsValue");
                    _isMonitoring = true;
                    return;
                case Library.enErrorGetReadableMonitoredItemsValue.ErrorUnableToStartMonitorThread:
                case Library.enErrorGetReadableMonitoredItemsValue.ErrorMonitorAlreadyOn:
                    detailStrKey = "modbus.error.StartMonitoredItems";
                    detailParameters = new string[] { operationResult.ToString() };
                    error = 1;
                    break;
                default:
                    error = 2;
                    detailStrKey = "modbus.error.GenericError";
                    detailParameters = new string[] { operationResult.ToString() };
                    break;
            }
            _isMonitoring = false;
            ProtocolManagerContext.MyLogger.Log(
                string.Format(">>> [StartDeviceParamsMonitor()] Errore tornato dalla modBusLib ({0}), eccezione propagata al software", operationResult.ToString()));
            throw new BTException(detailStrKey, detailParameters) { ErrorCode = error };
        }
        #region asynch operations result managment
        /// <summary>
        /// On NoError it only logs and leaves _isMonitoring as it is; the StopDataCycle event
        /// clears the flag. On any error it clears the flag and throws without setting ErrorCode.
        /// </summary>
        private void ManageStopMonitoredItemsValueOperationResult(Library.enErrorGetReadableMonitoredItemsValue operationResult)
        {
            string detailStrKey = null;
            string[] detailParameters = null;

            switch (operationResult)
            {
                case Library.enErrorGetReadableMonitoredItemsValue.NoError:
                    LogOperationSuccess("StopMonitoredItemsValue");
                    return;
                case Library.enErrorGetReadableMonitoredItemsValue.ErrorUnableToStartMonitorThread:
                    detailStrKey = "modbus.error.StartMonitoredItems";
                    detailParameters = new string[] { operationResult.ToString() };
                    break;
                default:
                    detailStrKey = "modbus.error.GenericError";
                    detailParameters = new string[] { operationResult.ToString() };
                    break;
            }

            ProtocolManagerContext.MyLogger.Log(
                string.Format(">>> [StopDeviceParamsMonitor()] Errore tornato dalla modBusLib ({0}), eccezione propagata al software", operationResult.ToString()));
            _isMonitoring = false;
            throw new BTException(detailStrKey, detailParameters);
        }
        /// <summary>
        /// Maps a device-data read result to an exception. Memory and format errors give code 4
        /// with "modbus.error.fatalError"; init not performed and generic errors give code 2 with
        /// "modbus.error.generic". Any other value keeps code -1 and a null key. The detail
        /// parameters are the operation name and the result name. With translateMessage true, the
        /// key is replaced by the localized text.
        /// </summary>
        private static void ManageGetDeviceDataFromAddressOperationResult(Library.enErrorGetDeviceDataFromAddress operationResult, bool translateMessage)
        {
            int errorCode = -1;
            string detailStrKey = null;
            string[] detailParameters;

            switch (operationResult)
            {
                case Library.enErrorGetDeviceDataFromAddress.NoError:
                    ProtocolManagerContext.MyLogger.Log(
                        ">>> [ManageGetDeviceDataFromAddressOperationResult()] Operation correctly completed!");
                    return;

                case Library.enErrorGetDeviceDataFromAddress.ErrorMemoryLoading:
                case Library.enErrorGetDeviceDataFromAddress.ErrorFormatNotCompliant:
                case Library.enErrorGetDeviceDataFromAddress.ErrorMemoryUsedOverMax:
                    errorCode = 4;
                    detailStrKey = "modbus.error.fatalError";
                    break;

                case Library.enErrorGetDeviceDataFromAddress.InitLibraryNotYetPerformed:
                case Library.enErrorGetDeviceDataFromAddress.GenericError:
                    errorCode = 2;
                    detailStrKey = "modbus.error.generic";
                    break;
            }

            LogModbusLibraryError("ManageGetDeviceDataFromAddressOperationResult",
                operationResult.ToString());
            detailParameters = new string[] { "GetDeviceDataFromAddress", operationResult.ToString() };
            if (translateMessage)
            {
                detailStrKey = ProtocolManagerContext.RM.GetString(detailStrKey, detailParameters);
            }
            throw new BTException(detailStrKey, detailParameters) { ErrorCode = errorCode };
        }
        /// <summary>
        /// Throws for every IT curve result except NoError. The listed failures get error code 1
        /// and all others -1. The resource key ends in the numeric enum value, so a result whose
        /// value is 5 uses "modbus.error.MakeCurveIt.5".
        /// </summary>
        private void ManageMakeCurveItResult(Library.enErrorMakeCurveIT retValIt)
        {
            int errorCode = -1;
            switch (retValIt)
            {
                case Library.enErrorMakeCurveIT.NoError:
                    ProtocolManagerContext.MyLogger.Log(
                        ">>> [ManageMakeCurveItResult()] Operation correctly completed!");
                    return;

                case Library.enErrorMakeCurveIT.CalibrationIT_KO:
                case Library.enErrorMakeCurveIT.ErrorFormatNotCompliant:
                case Library.enErrorMakeCurveIT.ErrorSystemDateNotCompliant:
                case Library.enErrorMakeCurveIT.InternalError:
                case Library.enErrorMakeCurveIT.ErrorDeviceNotCompliant:
                case Library.enErrorMakeCurveIT.ErrorDatabaseIT_GetData:
                    errorCode = 1;
                    break;
            }

            ProtocolManagerContext.MyLogger.Log(
                string.Format(">>> [ManageMakeCurveItResult()] Errore tornato dalla modbusLibrary({0}). Eccezione propagata", retValIt)
                );
            string detailStrKey = string.Format("modbus.error.MakeCurveIt.{0}", (int)retValIt);
            string[] detailParameters = new string[] { retValIt.ToString() };
            throw new BTException(detailStrKey, detailParameters) { ErrorCode = errorCode };
        }
        /// <summary>
        /// Same mapping as the IG helper, with keys under "modbus.error.MakeCurveIdn." plus the
        /// numeric result. Database open failures get code 2, data read failures code 3, the listed
        /// calibration, format and internal errors code 1, and others -1.
        /// </summary>
        private void ManageMakeCurveIdnResult(Library.enErrorMakeCurveIG retValIdn)
        {
            int errorCode = -1;
            switch (retValIdn)
            {
                case Library.enErrorMakeCurveIG.NoError:
                    ProtocolManagerContext.MyLogger.Log(
                        ">>> [ManageMakeCurveIdnResult()] Operation correctly completed!");
                    return;

                case Library.enErrorMakeCurveIG.CalibrationIG_KO:
                case Library.enErrorMakeCurveIG.ErrorFormatNotCompliant:
                case Library.enErrorMakeCurveIG.ErrorSystemDateNotCompliant:
                case Library.enErrorMakeCurveIG.InternalError:
                case Library.enErrorMakeCurveIG.ErrorDeviceNotCompliant:
                case Library.enErrorMakeCurveIG.ErrorDatabaseIG_ConnectionString:
                    errorCode = 1;
                    break;
                case Library.enErrorMakeCurveIG.ErrorDatabaseIG_DatabaseOpen:
                    errorCode = 2;
                    break;
                case Library.enErrorMakeCurveIG.ErrorDatabaseIG_GetData:
                    errorCode = 3;
                    break;
            }

            ProtocolManagerContext.MyLogger.Log(
                string.Format(">>> [ManageMakeCurveIdnResult()] Errore tornato dalla modbusLibrary({0}). Eccezione propagata", retValIdn)
                );
            string detailStrKey = string.Format("modbus.error.MakeCurveIdn.{0}", (int)retValIdn);
            string[] detailParameters = new string[] { retValIdn.ToString() };
            throw new BTException(detailStrKey, detailParameters) { ErrorCode = errorCode };
        }
        /// <summary>
        /// Throws for every IG curve result except NoError. Listed calibration, format, date,
        /// device and connection-string errors get code 1, database open code 2, data read code 3,
        /// others -1. The key is "modbus.error.MakeCurveIg." followed by the numeric result value.
        /// </summary>
        private void ManageMakeCurveIgResult(Library.enErrorMakeCurveIG retValIg)
        {
            int errorCode = -1;
            switch (retValIg)
            {
                case Library.enErrorMakeCurveIG.NoError:
                    ProtocolManagerContext.MyLogger.Log(
                        ">>> [ManageMakeCurveIgResult()] Operation correctly completed!");
                    return;

                case Library.enErrorMakeCurveIG.CalibrationIG_KO:
                case Library.enErrorMakeCurveIG.ErrorFormatNotCompliant:
                case Library.enErrorMakeCurveIG.ErrorSystemDateNotCompliant:
                case Library.enErrorMakeCurveIG.InternalError:
                case Library.enErrorMakeCurveIG.ErrorDeviceNotCompliant:
                case Library.enErrorMakeCurveIG.ErrorDatabaseIG_ConnectionString:
                    errorCode = 1;
                    break;
                case Library.enErrorMakeCurveIG.ErrorDatabaseIG_DatabaseOpen:
                    errorCode = 2;
                    break;
                case Library.enErrorMakeCurveIG.ErrorDatabaseIG_GetData:
                    errorCode = 3;
                    break;
            }

            ProtocolManagerContext.MyLogger.Log(
                string.Format(">>> [ManageMakeCurveIgResult()] Errore tornato dalla modbusLibrary({0}). Eccezione propagata", retValIg)
                );
            string detailStrKey = string.Format("modbus.error.MakeCurveIg.{0}", (int)retValIg);
            string[] detailParameters = new string[] { retValIg.ToString() };
            throw new BTException(detailStrKey, detailParameters) { ErrorCode = errorCode };
        }
        /// <summary>
        /// Crypto and parameter errors give code 4 with the fatal key; InitLibraryNotYetPerformed
        /// gives code 2 with the generic key. Any other failure keeps code -1 and an empty key.
        /// Detail parameters name the operation and the result, and translateMessage swaps the key
        /// for localized text.
        /// </summary>
        private static void ManageOpenWorkingSessionResult(Library.enErrorOpenWorkingSession retVal, bool translateMessage)
        {
            int errorCode = -1;
            string detailStrKey = string.Empty;

            switch (retVal)
            {
                case Library.enErrorOpenWorkingSession.NoError:
                    ProtocolManagerContext.MyLogger.Log(
                        ">>> [ManageOpenWorkingSessionResult()] Operation correctly completed!");
                    return;

                case Library.enErrorOpenWorkingSession.ErrorInitializingCrypto:
                case Library.enErrorOpenWorkingSession.ErrorParameterV1IS6:
                case Library.enErrorOpenWorkingSession.ErrorParameterNotYetInitialized:
                case Library.enErrorOpenWorkingSession.ErrorParameterAreDifferent:
                case Library.enErrorOpenWorkingSession.ErrorParameterBinary:
                case Library.enErrorOpenWorkingSession.ErrorParameterAreNotFormattedForWrite:
                    errorCode = 4;
                    detailStrKey = "modbus.error.fatalError";
                    break;

                case Library.enErrorOpenWorkingSession.InitLibraryNotYetPerformed:
                    errorCode = 2;
                    detailStrKey = "modbus.error.generic";
                    break;
            }

            LogModbusLibraryError("ManageOpenWorkingSessionResult", retVal.ToString());
            string[] detailParameters = new string[] { "OpenWorkingSession", retVal.ToString() };
            if (translateMessage)
            {
                detailStrKey = ProtocolManagerContext.RM.GetString(detailStrKey, detailParameters);
            }
            throw new BTException(detailStrKey, detailParameters) { ErrorCode = errorCode };
        }
        /// <summary>
        /// GenericError gives code 4 and CloseWorkingSessionNotYetPerformed code 2; other failures
        /// keep -1. The key ends in the numeric result value.
        /// </summary>
        private static void ManageCloseWorkingSessionResult(Library.enErrorCloseWorkingSession operationResult)
        {
            int errorCode = -1;
            string detailStrKey;
            string[] detailParameters;

            switch (operationResult)
            {
                case Library.enErrorCloseWorkingSession.NoError:
                    ProtocolManagerContext.MyLogger.Log(
                        ">>> [ManageCloseWorkingSessionResult()] Operation correctly completed!");
                    return;
                case Library.enErrorCloseWorkingSession.GenericError:
                    errorCode = 4;
                    break;
                case Library.enErrorCloseWorkingSession.CloseWorkingSessionNotYetPerformed:
                    errorCode = 2;
                    break;
            }

            LogModbusLibraryError("ManageCloseWorkingSessionResult", operationResult.ToString());
            detailStrKey = string.Format("modbus.error.CloseWorkingSession.{0}", (int)operationResult);
            detailParameters = new string[] { operationResult.ToString() };
            throw new BTException(detailStrKey, detailParameters) { ErrorCode = errorCode };
        }
        /// <summary>
        /// Returns true on NoError and throws for every other result, so it never returns false.
        /// No-device and device-not-found results have their own keys, and any other result uses
        /// the generic InitLibrary key. The exception's ErrorCode is not set here.
        /// </summary>
        private static bool ManageInitLibraryOperationResult(Library.enErrorInitLibrary operationResult, bool translateMessage)
        {
            string detailStrKey = null;
            string[] detailParameters = null;

            switch (operationResult)
            {
                case Library.enErrorInitLibrary.NoError:
                    return true;
                case Library.enErrorInitLibrary.Error_No_disp:
                    detailStrKey = "modbus.error.NoDisp";
                    detailParameters = new string[] { operationResult.ToString() };
                    break;
                case Library.enErrorInitLibrary.ErrorDeviceNotFound:
                    detailStrKey = "modbus.error.InitLibrary.NoErrorDeviceNotFound";
                    detailParameters = new string[] { operationResult.ToString() };
                    break;
                default:
                    detailStrKey = "modbus.error.InitLibrary.GenericError";
                    detailParameters = new string[] { operationResult.ToString() };
                    break;
            }
            LogModbusLibraryError("ManageInitLibraryOperationResult", operationResult.ToString());
            if (translateMessage)
            {
                detailStrKey = ProtocolManagerContext.RM.GetString(detailStrKey, detailParameters);
            }
            throw new BTException(detailStrKey, detailParameters);
        }
        /// <summary>
        /// Unlike the other result helpers, a test failure is logged and reported as false instead
        /// of thrown.
        /// </summary>
        private static bool ManageSendTestOperationResult(Library.enErrorSendTest operationResult)
        {
            switch (operationResult)
            {
                case Library.enErrorSendTest.NoError:
                    return true;

                default:
                    break;
            }
            LogModbusLibraryError("ManageSendTestOperationResult", operationResult.ToString());
            return false;
        }
        #endregion

        /// <summary>
        /// Reads every readable monitored item once, without starting continuous monitoring, so
        /// _devData holds current values before export. It needs a library and device data and runs
        /// the session check first. A library error becomes UnableToStartMonitoredItemsValue with
        /// the result name as detail.
        /// </summary>
        internal void ReadAllparametersForLogging()
        {
            if (_modBusLibrary == null)
            {
                throw new BTException((int)ErrorCodes.UnableToInitModbusLib_UnknownError, typeof(ErrorCodes));
            }

            // always check if working session was closed by the operator (HW test)
            CheckWorkingSessionStatus(false);

            if (_devData == null)
            {
                throw new BTException((int)ErrorCodes.NoDataAcquiredYet, typeof(ErrorCodes));
            }
            var items = (from func in _devData.Functionality.Cast<cFunctionality>()
                         from monItem in func.Monitored_Item_Readable.Cast<cMonitored_Item_RW>()
                         select monItem);

            // force read of all readable monitored items
            items.ToList()
                 .ForEach(monItem => { monItem.ForceRead = true; });

            Library.enErrorGetReadableMonitoredItemsValue retVal = Library.enErrorGetReadableMonitoredItemsValue.NoError;
            try
            {
                lock (_lockObj)
                {
                    retVal = _modBusLibrary.GetReadableMonitoredItemsValue(ref _devData);
                }
            }
            catch (Exception)
            {
                throw;
            }
            if (retVal != Library.enErrorGetReadableMonitoredItemsValue.NoError)
            {
                throw new BTException((int)ErrorCodes.UnableToStartMonitoredItemsValue, 
                    new string[] { retVal.ToString() }, typeof(ErrorCodes));
            }
        }

        /// <summary>
        /// True from the start of ReadAllWriteableParameters until GetWriteableParams finishes, or
        /// until the read fails; StartDeviceParamsMonitor refuses to start while it is set.
        /// </summary>
        private bool _isReadingWritable;

        /// <summary>
        /// Brings the provider back to a usable state before an operation. After a session close,
        /// it reopens the session, initializes the library and does a full read. When no device
        /// data exists yet, it does only the full read. The read passes isFirstTime false, so USB
        /// is not initialized a second time. For example, after CloseSession the next
        /// StartDeviceParamsMonitor reopens, initializes and rereads before monitoring.
        /// </summary>
        private void CheckWorkingSessionStatus(bool onlyWritableParams)
        {
            bool isInitNeeded = false;

            // 1) session was closed
            if (_isSessionClosed)
            {
                OpenWorkingSession();
                // OpenWorkingSession has already run and the library exists, so
                // GetModbusLibraryInstance inside InitLibrary does not open a second session.
                InitLibrary();
                isInitNeeded = true;
            }

            // data never read... atthe first soft launch
            if (_devData == null)
            {
                isInitNeeded = true;
            }

            // 2) protcol provider was reconnected 
            // and didn't read data again...
            if (isInitNeeded)
            {
                GetAllDeviceParams(onlyWritableParams, false);
            }
        }

        /// <summary>
        /// Stop device params monitor
        /// </summary>
        /// <returns></returns>
        public void StopDeviceParamsMonitor()
        {
            // Asks the library to stop monitoring. A null library throws UnknownError, and the
            // result helper throws on any library error.
            ProtocolManagerContext.MyLogger.Log(">>> StopDeviceParamsMonitor()");
            if (_modBusLibrary == null)
            {
                throw new BTException((int)ErrorCodes.UnableToInitModbusLib_UnknownError, typeof(ErrorCodes));
            }
            Library.enErrorGetReadableMonitoredItemsValue retVal;
            lock (_lockObj)
            {
                retVal = _modBusLibrary.StopMonitoredItemsValue();
            }
            ProtocolManagerContext.MyLogger.Log(
                ">>> StopDeviceParamsMonitor() returned value: " + retVal);
            ManageStopMonitoredItemsValueOperationResult(retVal);
        }

        /// <summary>
        /// ICallerManageableCommSession interface implementation
        /// </summary>
        public void CloseSession()
        {
            // Closes only the library session; the library and its handlers stay in place, and the
            // next checked operation reopens the session through CheckWorkingSessionStatus.
            CloseWorkingSession();
        }
        /// <summary>
        /// ICallerManageableCommSession interface implementation
        /// </summary>
        public void OpenSession()
        {
            // Sessions are opened on demand by CheckWorkingSessionStatus, not through this member.
            throw new NotSupportedException();
        }
        /// <summary>
        /// ICallerManageableCommSession interface implementation
        /// </summary>
        public void GetSessionStatusAsynch()
        {
            // Session status is not available asynchronously from this provider.
            throw new NotSupportedException();
        }
        /// <summary>
        /// ICallerManageableCommSession interface implementation
        /// </summary>
        public void AbortSession()
        {
            // Aborting a session is not supported; CloseSession is the available way to end one.
            throw new NotSupportedException();
        }

        #region ISupportDeviceTest Members

        /// <summary>
        /// Sends a test and stores the raw library result on the test without checking it. The test
        /// is cast with as, so an argument that is not a ModbusTest gives a NullReferenceException.
        /// The two data values are cast to byte before sending.
        /// </summary>
        public void ExecuteTest(ref CalraVia.Core.Tests.DeviceTest t)
        {
            CheckWorkingSessionStatus(false);

            ModbusTest test = t as ModbusTest;
            Library.enErrorSendTest retVal;
            lock (_lockObj)
            {
                retVal = _modBusLibrary.SendTest(test.Id, test.Type, (byte)test.Dato_2_MSB.Value, (byte)test.Dato_2_LSB.Value);
            }
            test.TestResult = retVal;
        }
        /// <summary>
        /// Sends a test and returns true only for NoError; any other library result gives false. A
        /// test that is not a ModbusTest throws a BTException, and any non-BTException failure is
        /// replaced by the "modbus.error.Test.GenericError" key.
        /// </summary>
        public bool ExecuteTest(DeviceTest t)
        {
            bool testResult;
            try
            {
                CheckWorkingSessionStatus(false);
                
                if (!(t is ModbusTest))
                {
                    throw new BTException("Modbus protocol manage only DeviceTest tests");
                }
                ModbusTest test = t as ModbusTest;
                Library.enErrorSendTest retVal;
                lock (_lockObj)
                {
                    retVal = _modBusLibrary.SendTest(test.Id, test.Type,
                        (byte)test.Dato_2_MSB.Value, (byte)test.Dato_2_LSB.Value);
                }
                
				testResult = ManageSendTestOperationResult(retVal);
            }
            catch (Exception exc)
            {
                if (exc is BTException)
                {
                    throw exc;
                }
                throw new BTException("modbus.error.Test.GenericError");
            }
            return testResult;
        }

        #endregion

        #region ISupportDeviceLogging Members

        /// <summary>
        /// Reads all readable items once and exports _devData through the library. It returns
        /// PathLogging when the export reports true, an empty string when it reports false, and
        /// null on any exception. arg true turns on library activity logging for the call, and the
        /// finally block always turns it off again.
        /// </summary>
        public string PrintParametersToFile(bool arg)
        {
	        try
            {
                if (arg)
                {
                    _modBusLibrary.ActivityLogging = true;
                }
                ReadAllparametersForLogging();
                bool Retval=_modBusLibrary.ExportToExcel(ref _devData);
                if (Retval)
                {
                    return _modBusLibrary.PathLogging;
                }
                return "";
            }
            catch
            {
                return null;
            }
            finally
            {
              _modBusLibrary.ActivityLogging = false;
            }
        }

        #endregion

        #region ISupportDeviceLogging Members
        /// <summary>
        /// Collects favorite flags from a list of GenericTreeItem roots and passes them to the
        /// library in one call. A null argument returns true without calling the library. A wrong
        /// argument type or any library exception returns false.
        /// </summary>
        public System.Boolean SetFavorite(System.Object ListParam)
        {
            try
            {
                if (ListParam != null)
                {
                    List<GenericTreeItem> GenericTreeList = (List<GenericTreeItem>)ListParam;
                    List<cFavorite> ListFavorite = new List<cFavorite>();
                    foreach (GenericTreeItem GenericTreeItemSingle in GenericTreeList)
                    {
                        SetFavoriteCycle(GenericTreeItemSingle, ref ListFavorite);
                    }
                    _modBusLibrary.SetFavorite(ref _devData, ListFavorite);
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Walks one tree node and its children depth-first. A Parameter node adds one entry. A
        /// Category node with no children adds an entry for every parameter of the category, using
        /// the category's check state. Exceptions are swallowed per node, so a failing node and the
        /// rest of its subtree are skipped while its siblings are still processed.
        /// </summary>
        private void SetFavoriteCycle(GenericTreeItem GenericTreeItemSingle, ref List<cFavorite> ListFavorite)
        {
            try
            {
                if (GenericTreeItemSingle.LinkedItem.GetType() == typeof(CalraVia.Core.ParametersManagement.Parameter))
                {
                    Parameter ParameterSingle = (Parameter)GenericTreeItemSingle.LinkedItem;
                    SetFavoriteFromParam(ParameterSingle, GenericTreeItemSingle.IsChecked, ref ListFavorite);
                }
                if (GenericTreeItemSingle.LinkedItem.GetType() == typeof(CalraVia.Core.ParametersManagement.Category) && GenericTreeItemSingle.Children.Count == 0)
                {
                    Category CategorySingle = (Category)GenericTreeItemSingle.LinkedItem;
                    foreach (Parameter ParameterSingle in CategorySingle.Parameters)
                    {
                        SetFavoriteFromParam(ParameterSingle, GenericTreeItemSingle.IsChecked, ref ListFavorite);
                    }
                }
                if (GenericTreeItemSingle.Children.Count > 0)
                {
                    foreach (GenericTreeItem GenericTreeItemChildren in GenericTreeItemSingle.Children)
                    {
                        SetFavoriteCycle(GenericTreeItemChildren, ref ListFavorite);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Only parameters whose Id starts with "PN" become favorites; a shorter Id throws inside
        /// Substring and is ignored. After the prefix, the Id is split on '|', at least six fields
        /// are required, and fields 1 to 5 are item, parameter, group, function and complexity. For
        /// example, "PNa|7|3|2|1|0" gives item 7, parameter 3, group 2, function 1, complexity 0. A
        /// non-numeric field drops the entry.
        /// </summary>
        private void SetFavoriteFromParam(Parameter Parameter, bool? IsChecked, ref List<cFavorite> ListFavorite)
        {
            try
            {
                if (Parameter.Id.Substring(0, 2) == "PN")
                {
                    cFavorite Fav = new cFavorite();
                    // IsFavorite is set false only for an explicit false; true and null leave the
                    // value cFavorite starts with.
                    if (IsChecked == false && IsChecked != null)
                    {
                        Fav.IsFavorite = false;
                    }
                    string ParametersInLine = Parameter.Id.Substring(2);
                    string[] Parameters = ParametersInLine.Split('|');
                    if (Parameters.Length >= 6)
                    {
                        try
                        {
                            Fav.MonitoItemID = int.Parse(Parameters[1]);
                            Fav.ParameterID = int.Parse(Parameters[2]);
                            Fav.Group = int.Parse(Parameters[3]);
                            Fav.FunctionInsideGroup = int.Parse(Parameters[4]);
                            Fav.Complexity = int.Parse(Parameters[5]);
                            ListFavorite.Add(Fav);
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch
            {
            }
        }


        /// <summary>
        /// Turns library logging on or off; nothing happens when no library exists.
        /// </summary>
        public void ActivateDeviceLogging(bool active)
        {
            if (_modBusLibrary != null)
            {
                _modBusLibrary.Logging = active;
            }
        }
        #endregion

        #region ISupervisor Members

        /// <summary>
        /// Device information is not supplied by this provider; callers get NotSupportedException.
        /// </summary>
        public override Dictionary<string, object> GetDeviceInfo()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The asynchronous variant is not supported either.
        /// </summary>
        public override void GetDeviceInfoAsynch()
        {
            throw new NotSupportedException();
        }

        #endregion

        #region IDeviceLogging Members

        /// <summary>
        /// Same effect as ActivateDeviceLogging.
        /// </summary>
        public void SetDeviceLogging(bool active)
        {
            ActivateDeviceLogging(active);
        }

        #endregion


        #region IVirtualCOMModbus Members

        /// <summary>
        /// Sets up a serial connection. It stores the port name and baud rate on the current device
        /// info, then parses the device address from the first extra argument as a byte (0 to 255).
        /// Finally it initializes the library with translated messages. A missing or non-numeric
        /// address throws, and that exception is wrapped as SetSerialParamsErrorInternal.
        /// </summary>
        public void SetVirtualComParams(bool automaticSearch, List<string> availablePorts, string selectedComPortName, int defBaudRate, params object[] list)
        {
            try
            {
                ProtocolManagerContext.CurrentDeviceInfo.ChannelInfo.ComPortName = selectedComPortName;
                ProtocolManagerContext.CurrentDeviceInfo.ChannelInfo.BaudRate = defBaudRate;
                _addressOfDevice = byte.Parse(list[0].ToString());
                InitLibrary(true);
            }
            catch (Exception exc)
            {
                // A BTException from InitLibrary passes through unchanged, so callers see the
                // library's localized message instead of the internal wrapper.
                if (exc is BTException)
                {
                    throw;
                }
                throw new BTException((int)ErrorCodes.SetSerialParamsErrorInternal,
                    new string[] { exc.Message, exc.StackTrace }, typeof(ErrorCodes));
            }
        }

        #endregion
    }
}
