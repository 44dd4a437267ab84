/*
 * Extends the catalogue key object with the plant-side ids that place it on a device, bus, system,
 * collection and room, plus user text, icon, enable flag and status.
 */
using System;

namespace CyneVex
{
    /// <summary>
    /// A key object (function) of a device of the plant (table RT_OBJECT).
    /// </summary>
    [Serializable]
    public class KeyObject : CatalogueKeyObject
    {
        public int ID_RT_Object { get; set; }
        public int ID_RT_Device { get; set; }
        public int ID_RT_Bus { get; set; }
        public int ID_RT_System { get; set; }
        public int ID_RT_Collection { get; set; }
        public int ID_RT_Room { get; set; }
        public int ID_System { get; set; }
        public string User_Descr { get; set; }
        public string Position { get; set; }
        public int ID_ICON { get; set; }
        public bool Enable { get; set; }
        public string Error_Msg { get; set; }
        /// <summary>
        /// Error_History_StatusEnum names only NotApply (0); other statuses are cast numbers, as
        /// CompareStatus.BusStatus does with 1.
        /// </summary>
        public Error_History.Error_History_StatusEnum KeyOGeneralStatus { get; set; }
    }
}
