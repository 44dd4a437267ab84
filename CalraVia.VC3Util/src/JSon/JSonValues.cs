using System.Linq;

namespace CalraVia.VC3Util.JSon
{
    public static class JSonValues
    {
        public const string NoID = "-1";
        public const string None = "none";
        public const string Ok = "ok";
        public const string OkMaj = "Ok";
        public const string Warning = "warning";
        public const string WarningMaj = "Warning";
        public const string Error = "error";
        public const string Undefined = "undefined";
       

        // Status
        public const string EndExecute = "endExecute";
        public const string WaitForButtonPress = "waitForButtonPress";
        public const string ButtonPressed = "buttonPressed";

        // JSon dictionary constants
        public const string ExpiredTimeout = "Expired Timeout";
        public const string Start = "Start"; // used in multiple enumerator messages coming from native code
        // Operations
        public const string OpConnect = "OpenSession";
        public const string OpDisconnect = "CloseSession";
        public const string OpTestChannel = "TestChannel";
        // messages from native code
        public const string TotalDevicesNumber = "Total devices number";
        public const string ZoneEnvStarted = "Zone/Env started";
        public const string TotalZoneEnvToBeScanned = "Total zones/envs to be scanned";
        // -- this is used during enumeration of installation bus devices, when new devices are discovered
        public const string IDT = "IDT";
		public const string DN = "DN";
		public const string ZT = "ZT";
		public const string ZN = "ZN";


    }

}
