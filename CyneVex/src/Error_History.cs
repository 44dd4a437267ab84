using System;

namespace CyneVex
{
    /// <summary>
    /// One entry of the error history of a device or key object (table RT_ERROR_HISTORY),
    /// and the home of the enums that name the kind of item and its status.
    /// </summary>
    [Serializable]
    public class Error_History
    {
        /// <summary>Kind of item an entry is about; older pieces spell the members en*.</summary>
        public enum Error_History_TypeEnum { enDevice = 1, enKeyObject = 2, enOBJECT = enKeyObject, Device = enDevice, KeyObject = enKeyObject }

        /// <summary>Status of a device or key object; the stored numbers 1 to 4 are the other values.</summary>
        public enum Error_History_StatusEnum { NotApply = 0 }

        public int ID_RT_ERROR { get; set; }
        public int ID_RT_OBJECT { get; set; }
        public int ID_RT_DEVICE { get; set; }
        public long Date_Time { get; set; }
        public string Error_Msg { get; set; }
    }
}
