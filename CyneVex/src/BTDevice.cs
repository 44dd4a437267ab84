/*
 * Models a device twice. CatalogueBTDevice holds what the catalogue defines for a device type.
 * BTDevice extends it with one device placed in a plant: the ids of its apartment, bus, system,
 * room and box, its address, versions and statuses, and its own key objects. Because BTDevice
 * inherits the catalogue members, a plant device also carries its type's configurators and default
 * key objects. The lists are filled through Add methods, and the Get methods return the live
 * collections rather than copies, so changes made through them reach the device.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.Asynch;

namespace CyneVex
{
    /// <summary>
    /// A device as the catalogue (MHCatalogue.db) defines it: its systems, object models,
    /// configuration modes, default key objects and configurators.
    /// </summary>
    [Serializable]
    public class CatalogueBTDevice : ABaseDevice
    {
        private readonly List<ConfigModeEnum> _configModes = new List<ConfigModeEnum>();
        private readonly List<string> _systems = new List<string>();
        private readonly List<VirginKeyObject> _virginKeyObjects = new List<VirginKeyObject>();
        /// <summary>
        /// Read-only and without a setter, so this collection can be changed only through
        /// AddModObjs or the one GetModObjs returns.
        /// </summary>
        private readonly SafeObservableCollection<ObjectModel> _modObjs = new SafeObservableCollection<ObjectModel>();

        public string Code { get; set; }
        public bool Is_Gateway { get; set; }
        public string Device_Family { get; set; }
        public string Default_System { get; set; }
        public int NumberModObj { get; set; }
        public int PrimaryModObj { get; set; }
        /// <summary>
        /// Starts empty rather than null. Assigning a new collection through the setter also
        /// changes what the Add and Get methods use, since they go through the property.
        /// </summary>
        public SafeObservableCollection<DefaultKeyObject> DefaultKeyobjects { get; set; } = new SafeObservableCollection<DefaultKeyObject>();
        public SafeObservableCollection<BTConf> BTConfs { get; set; } = new SafeObservableCollection<BTConf>();

        public void AddConfigModes(ConfigModeEnum mode) { _configModes.Add(mode); }
        public void AddSystems(string idSystem) { _systems.Add(idSystem); }
        public void AddVirginKeyObject(VirginKeyObject keyObject) { _virginKeyObjects.Add(keyObject); }
        public void AddModObjs(ObjectModel modObj) { _modObjs.Add(modObj); }
        public SafeObservableCollection<ObjectModel> GetModObjs() { return _modObjs; }
        public void AddDefaultKeyObjects(DefaultKeyObject keyObject) { DefaultKeyobjects.Add(keyObject); }
        public void AddBTConfs(BTConf conf) { BTConfs.Add(conf); }
        public SafeObservableCollection<BTConf> GetBTConfs() { return BTConfs; }
    }

    /// <summary>
    /// A device of the plant (table RT_DEVICE): where it sits and its key objects.
    /// </summary>
    [Serializable]
    public class BTDevice : CatalogueBTDevice
    {
        public int ID_RT_Device { get; set; }
        public int ID_RT_Apartment { get; set; }
        public int ID_RT_Bus { get; set; }
        public int ID_RT_Bus_Out { get; set; }
        public int ID_RT_System { get; set; }
        public int ID_RT_Collection { get; set; }
        public int ID_RT_Room { get; set; }
        public int ID_RT_Box { get; set; }
        public string AID { get; set; }
        public string User_Desc { get; set; }
        public string Bus { get; set; }
        public string System { get; set; }
        public int ModObj { get; set; }
        public int Model { get; set; }
        public ConfigModeEnum ConfigMode { get; set; }
        public string Serial { get; set; }
        public string Fw_Ver { get; set; }
        public string Hw_Ver { get; set; }
        public string diag_BitMask_A { get; set; }
        public string diag_BitMask_B { get; set; }
        public string Password { get; set; }
        public string Error_Msg { get; set; }
        /// <summary>
        /// Both statuses use the enum nested in Error_History: one general and one from a
        /// comparison.
        /// </summary>
        public Error_History.Error_History_StatusEnum DevGeneralStatus { get; set; }
        public Error_History.Error_History_StatusEnum DevCompareStatus { get; set; }
        /// <summary>
        /// The plant device's own key objects, kept apart from the inherited DefaultKeyobjects of
        /// its type.
        /// </summary>
        public SafeObservableCollection<KeyObject> KeyObjects { get; set; } = new SafeObservableCollection<KeyObject>();

        public void AddKeyObjects(KeyObject keyObject) { KeyObjects.Add(keyObject); }
        public SafeObservableCollection<KeyObject> GetKeyObjects() { return KeyObjects; }
    }
}
