/*
 * Holds a device type's protocol settings: names, firmware version, passwords, USB identifiers and
 * device codes. DeviceCodeEthOpen, DeviceCodeUSB and DeviceID return the first entry of their list
 * when that list is non-empty, and fall back to the single stored value otherwise. Update is a
 * hook that subclasses override to fill values when a session opens. ModbusProtocolInfos uses it
 * to refresh the working session and its password.
 */
using System.Collections.Generic;
using CalraVia.Core.Utils;
using CalraVia.GUIMasterCommon;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.GUIDirector.Protocol.ProtocolInfos
{
    internal abstract class ProtocolInfos
    {
        private string _deviceCodeEthOpen;
        private string _deviceCodeUSB;
        private string _deviceId;

        /// <summary>
        /// With ObjectModelList null, both device codes return their stored fields until a
        /// non-empty list is assigned.
        /// </summary>
        protected ProtocolInfos()
        {
            BorderLineVersion = null;
            ObjectModelList = null;
        }

        public string DeviceFriendlyName { get; set; }
        public string ManagedFirmwareVersion { get; set; }
        public SupportedProtocol SupportedProtocols { get; set; }
        public string BorderLineVersion { get; set; }
        
        /// <summary>
        /// When ObjectModelList has entries, both DeviceCodeEthOpen and DeviceCodeUSB return the
        /// same RawValue from its first element, and the values stored through their setters are
        /// ignored.
        /// </summary>
        public string DeviceCodeEthOpen
        {
            get
            {
                if (!IsObjectModelListDefined())
                    return _deviceCodeEthOpen;
                return GetDefaultObjectModel().RawValue;
            }
            set { _deviceCodeEthOpen = value; }
        }

        public string DeviceCodeUSB
        {
            get
            {
                if (!IsObjectModelListDefined())
                    return _deviceCodeUSB;
                return GetDefaultObjectModel().RawValue;
            }
            set { _deviceCodeUSB = value; }
        }

        public List<ObjectModel> ObjectModelList { get; set; }
        public string[] UsbVIdsPids { get; set; }
        public string ConfPwd { get; set; }
        public string DefaultPwd { get; set; }
        public string ExtraPwd { get; set; }
        public string ServicePackPassword { get; set; }

        private ObjectModel GetDefaultObjectModel()
        {
            if (IsObjectModelListDefined()) return ObjectModelList[0];
            return null;
        }

        private bool IsObjectModelListDefined()
        {
            return ObjectModelList != null && ObjectModelList.Count > 0;
        }

        /// <summary>
        /// For example, with DeviceIdList ["A","B"] this returns "A"; with a null or empty list it
        /// returns whatever was last set.
        /// </summary>
        public string DeviceID
        {
            get
            {
                if (!IsDeviceIdListDefined())
                    return _deviceId;
                return GetDefaultDeviceId();
            }
            set { _deviceId = value; }
        }

        public List<string> DeviceIdList { get; set; }
        
        private bool IsDeviceIdListDefined()
        {
            return DeviceIdList != null && DeviceIdList.Count > 0;
        }

        private string GetDefaultDeviceId()
        {
            if (IsDeviceIdListDefined()) return DeviceIdList[0];
            return null;
        }

        /// <summary>
        /// attenzione non sono completi
        /// devo essere completati all'atto dell'apertura della sessione
        /// </summary>
        internal virtual void Update()
        {
            //empty virtual
        }
    }//eof class


    internal class ModbusProtocolInfos : ProtocolInfos
    {
        internal int WorkingSession;
        internal string WorkingSessionPassword;
        internal string DeviceAddress;
        internal string ProtocolType;
        internal string Bauderate;
        internal string ConfFilePath;
        /// <summary>
        /// This field hides the inherited SupportedProtocols property, so the two hold separate
        /// values and code typed as ProtocolInfos reads the property.
        /// </summary>
        internal SupportedProtocol SupportedProtocols;
        internal Dictionary<string, string> DictWorkingSessionPasswords;

        /// <summary>
        /// WorkingSession must be set before the password lookup, because the lookup is keyed by
        /// it.
        /// </summary>
        internal override void Update()
        {
            //aggiorna prendendo i valori dalle properties
            WorkingSession = AppAttributes.InitLibrary.Value;
            WorkingSessionPassword = GetWorkingSessionPassword();
        }

        /// <summary>
        /// The key is the decimal text of WorkingSession; for example, session 2 looks up "2". A
        /// null dictionary or a missing key gives an empty string.
        /// </summary>
        private string GetWorkingSessionPassword()
        {
            //passwords
            if (DictWorkingSessionPasswords == null || !DictWorkingSessionPasswords.ContainsKey(WorkingSession.ToString()))
            {
                return string.Empty;
            }

            return DictWorkingSessionPasswords[WorkingSession.ToString()];
        }

    }//eof class
}//eof namespace
