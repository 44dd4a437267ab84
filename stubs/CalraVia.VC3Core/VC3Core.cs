// Stand-in for the KeyO plant engine (CalraVia.VC3Core.dll), the server that commands the plant's gateway and
// devices. It talks to no machine: the gateway and the devices on its bus are those of the plant database
// (DataSource) that it finds at connect; what the commands change (session, configuration each device holds,
// actuators switched on, the operation waiting for a local button) is kept here. Execute answers at once
// (STATUS ok, or error with DESC when it refuses the command); the operation's progress and end come after it,
// in order on a worker thread, as JSON events through notifyEvent, with the keys and values of the VC3Util JSON types.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using CalraVia.Magrathea.DataManager;
using CalraVia.VC3Util.Command.Operation;
using CalraVia.VC3Util.JSon;
using CyneVex;
using Newtonsoft.Json;

namespace CalraVia.VC3Core
{
    public delegate void NotifyEventHandler(string jsonEvent);

    public class VC3Core
    {
        private const int Ok = 0, Warning = 1, Error = 2;
        private const string DefaultPassword = "12345";

        public event NotifyEventHandler notifyEvent;

        /// <summary>The plant database that the next command works on (the secondary one for a scan).</summary>
        public ConnectorInterface DataSource { get; set; }

        private ConnectorInterface _plant;
        private int _gateway = -1;
        private readonly Dictionary<int, string> _configurations = new Dictionary<int, string>();
        private readonly HashSet<int> _actuatorsOn = new HashSet<int>();
        private string _waitingOperation;
        private string _waitingDevice;
        private bool _channelTest;
        private Task _events = Task.FromResult(0);

        private VC3Core() { }

        /// <summary>The native engine reads its command files (.str) from the folder; the stand-in has none to read.</summary>
        public void Init(string assemblyPath, string commandFilesDirectory)
        {
        }

        /// <summary>Runs a general command or a scenario; result is the JSON answer to the call itself.</summary>
        public void Execute(string commandKey, string parameters, string context, out string result)
        {
            var tags = string.IsNullOrEmpty(parameters) ? new Dictionary<string, string>() : new JSonUtil().DeserializeParams(parameters);
            string refusal = Run(commandKey, tags);
            var answer = new Dictionary<string, string> { { JSonConstants.Status, refusal == null ? JSonValues.Ok : JSonValues.Error } };
            if (refusal != null)
                answer[JSonConstants.Desc] = refusal;
            result = JsonConvert.SerializeObject(answer);
        }

        private string Run(string commandKey, Dictionary<string, string> tags)
        {
            GeneralEnum general;
            ScenarioEnum scenario;
            if (Enum.TryParse(commandKey, out general) && Enum.IsDefined(typeof(GeneralEnum), general))
                return RunGeneral(general, tags);
            if (!Enum.TryParse(commandKey, out scenario) || !Enum.IsDefined(typeof(ScenarioEnum), scenario))
                return "Unknown command '" + commandKey + "'";
            if (_gateway < 0)
                return "Plant not connected";
            if (_waitingOperation != null)
                return _waitingOperation + " is waiting for the local button";

            string id = Tag(tags, JSonConstants.ID_RT_Device);
            switch (scenario)
            {
                case ScenarioEnum.SEND_CONFIG:
                case ScenarioEnum.SEND_CONFIG_MAGICO:
                case ScenarioEnum.DIAGNOSIS:
                case ScenarioEnum.DIAGNOSIS_MAGICO:
                case ScenarioEnum.TEST_ACTUATOR:
                    BTDevice device = ReadDevice(id);
                    End(device == null ? new JSonVC3Object(JSonValues.NoID, Error, "Device " + id + " does not answer") { Operation = scenario.ToString() } : Operate(scenario, device));
                    break;
                case ScenarioEnum.SEND_CONFIG_BY_BUTTON:
                case ScenarioEnum.DIAGNOSIS_BY_BUTTON:
                    if (ReadDevice(id) == null)
                        return "Device " + id + " not in the plant";
                    _waitingOperation = scenario.ToString();
                    _waitingDevice = id;
                    Notify(new JSonVC3Object(id, Ok, "Press the local button of the device") { Action = JSonValues.WaitForButtonPress, Operation = _waitingOperation });
                    break;
                default:
                    Scan(scenario, tags);
                    break;
            }
            return null;
        }

        private string RunGeneral(GeneralEnum command, Dictionary<string, string> tags)
        {
            switch (command)
            {
                case GeneralEnum.CONNECT:
                    return Connect(Tag(tags, JSonConstants.Ip), Tag(tags, JSonConstants.Port), Tag(tags, JSonConstants.Pwd));
                case GeneralEnum.DISCONNECT:
                    if (_gateway < 0)
                        return "Plant not connected";
                    string gateway = _gateway.ToString();
                    _gateway = -1;
                    _plant = null;
                    _waitingOperation = null;
                    _channelTest = false;
                    Notify(new JSonVC3Object(gateway, Ok, "Session closed") { Operation = JSonValues.OpDisconnect });
                    End(new JSonVC3Object(gateway, Ok));
                    return null;
                case GeneralEnum.ABORT:
                    if (_waitingOperation == null)
                        return "No operation to abort";
                    End(new JSonVC3Object(_waitingDevice, Ok, _waitingOperation + " aborted") { Operation = _waitingOperation });
                    _waitingOperation = null;
                    return null;
                case GeneralEnum.TEST_CHANNEL:
                    if (_gateway < 0)
                        return "Plant not connected";
                    _channelTest = !_channelTest;
                    End(new JSonVC3Object(_gateway.ToString(), Ok, _channelTest ? "Channel test on" : "Channel test off") { Operation = JSonValues.OpTestChannel });
                    return null;
                default:
                    return "Unknown command '" + command + "'";
            }
        }

        /// <summary>Opens a session with the plant's gateway that sits at the address and port, if the password opens it.</summary>
        private string Connect(string ip, string port, string password)
        {
            if (DataSource == null)
                return "No plant database";
            var devices = new List<BTDevice>();
            DataSource.ListDevice(ref devices);
            BTDevice gateway = devices.FirstOrDefault(d => d.Is_Gateway && Conf(d, "LAN_IP_ADDRESS") == ip && Conf(d, "CMD_PORT") == port);
            if (gateway == null)
                Notify(new JSonVC3Object(JSonValues.NoID, Error, string.Format("No gateway answers at {0}:{1}", ip, port)) { Operation = JSonValues.OpConnect });
            else if ((string.IsNullOrEmpty(gateway.Password) ? DefaultPassword : gateway.Password) != password)
                Notify(new JSonVC3Object(JSonValues.NoID, Error, "Wrong password") { Operation = JSonValues.OpConnect });
            else
            {
                _gateway = gateway.ID_RT_Device;
                _plant = DataSource;
                _waitingOperation = null;
                Notify(new JSonVC3Object(_gateway.ToString(), Ok, "Session opened") { Operation = JSonValues.OpConnect });
            }
            End(new JSonVC3Object(_gateway.ToString(), Ok));
            return null;
        }

        /// <summary>Sends the device its configuration of the plant database, compares what it holds with it, or switches its actuator.</summary>
        private JSonVC3Object Operate(ScenarioEnum scenario, BTDevice device)
        {
            string id = device.ID_RT_Device.ToString();
            string configuration = Configuration(device);
            string held;
            switch (scenario)
            {
                case ScenarioEnum.TEST_ACTUATOR:
                    bool on = !_actuatorsOn.Remove(device.ID_RT_Device);
                    if (on)
                        _actuatorsOn.Add(device.ID_RT_Device);
                    return new JSonVC3Object(id, Ok, "Actuator " + (on ? "on" : "off")) { Operation = (on ? SequenceEnum.TestActuatorON : SequenceEnum.TestActuatorOFF).ToString() };
                case ScenarioEnum.DIAGNOSIS:
                case ScenarioEnum.DIAGNOSIS_MAGICO:
                    if (!_configurations.TryGetValue(device.ID_RT_Device, out held))
                        return new JSonVC3Object(id, Warning, "Device not configured") { Operation = scenario.ToString(), ID_Hex = device.AID };
                    return new JSonVC3Object(id, held == configuration ? Ok : Warning, held == configuration ? "Configuration matches the plant" : "Configuration differs from the plant") { Operation = scenario.ToString(), ID_Hex = device.AID };
                default:
                    _configurations[device.ID_RT_Device] = configuration;
                    return new JSonVC3Object(id, Ok, "Configuration sent") { Operation = scenario.ToString(), ID_Hex = device.AID };
            }
        }

        /// <summary>Finds the devices on the gateway's bus (one AID, or all) and enters them, not yet placed, in DataSource, with the progress events.</summary>
        private void Scan(ScenarioEnum scenario, Dictionary<string, string> tags)
        {
            var devices = new List<BTDevice>();
            _plant.ListDevice(ref devices);
            string aid = Tag(tags, JSonConstants.Aid);
            var found = devices.Where(d => d.ID_RT_Device != _gateway && (scenario != ScenarioEnum.SCAN_SINGLE_AID || string.Equals(d.AID, aid, StringComparison.OrdinalIgnoreCase))).ToList();
            Notify(new JSonVC3Object(_gateway.ToString(), Ok, JSonValues.TotalDevicesNumber) { ContextCode = JSonValues.IDT, ContextValue = found.Count.ToString(), Operation = scenario.ToString() });
            for (int i = 0; i < found.Count; i++)
            {
                int newId = 0;
                bool entered = DataSource != null && DataSource.NewDevice(found[i].ID_Device, null, found[i].AID, found[i].User_Desc, null, null, ref newId) == ConnectorInterface.enRetriveNewDevice.enNoError;
                Notify(new JSonVC3Object(entered ? newId.ToString() : JSonValues.NoID, entered ? Ok : Warning, found[i].Code) { ContextCode = JSonValues.DN, ContextValue = (i + 1).ToString(), ID_Hex = found[i].AID });
            }
            End(new JSonVC3Object(_gateway.ToString(), Ok));
        }

        private BTDevice ReadDevice(string id)
        {
            int idRtDevice;
            BTDevice device = null;
            if (!int.TryParse(id, out idRtDevice) || _plant.ReadDeviceDetail(idRtDevice, ref device) != ConnectorInterface.enReadDeviceDetail.enNoError)
                return null;
            return device;
        }

        /// <summary>The configuration the device gets: its configurators' values and those of its key objects.</summary>
        private static string Configuration(BTDevice device)
        {
            return string.Join(";", device.BTConfs.Select(c => c.Name + "=" + c.ConfValue)
                .Concat(device.KeyObjects.SelectMany(k => k.BTKConfs.Select(c => k.ID_RT_Object + "." + c.Name + "=" + c.ConfValue))));
        }

        private static string Conf(BTDevice device, string name)
        {
            return device.BTConfs.Where(c => c.Name == name).Select(c => c.ConfValue).FirstOrDefault();
        }

        private static string Tag(Dictionary<string, string> tags, string key)
        {
            string value;
            return tags.TryGetValue(key, out value) ? value : null;
        }

        /// <summary>The last event of an operation, with its outcome.</summary>
        private void End(JSonVC3Object message)
        {
            message.Action = JSonValues.EndExecute;
            Notify(message);
        }

        /// <summary>Raises the event, after the events before it, as the JSON the GUIDirector reads: the VC3Util keys, only those that are set.</summary>
        private void Notify(JSonVC3Object message)
        {
            var tags = new Dictionary<string, string>
            {
                { JSonConstants.ID_RT_Device, message.ID_RT_Device },
                { JSonConstants.Status, message.Status == Ok ? JSonValues.Ok : message.Status == Warning ? JSonValues.Warning : JSonValues.Error }
            };
            foreach (var tag in new[] { new[] { JSonConstants.Action, message.Action }, new[] { JSonConstants.Operation, message.Operation }, new[] { JSonConstants.Desc, message.Desc },
                new[] { JSonConstants.ContextCode, message.ContextCode }, new[] { JSonConstants.ContextValue, message.ContextValue }, new[] { JSonConstants.Aid, message.ID_Hex } })
                if (tag[1] != null)
                    tags[tag[0]] = tag[1];
            string json = JsonConvert.SerializeObject(tags);
            _events = _events.ContinueWith(previous =>
            {
                if (notifyEvent != null)
                    notifyEvent(json);
            });
        }
    }
}
