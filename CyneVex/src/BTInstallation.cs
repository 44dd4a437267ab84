/*
 * Holds one project's plant: its buses, rooms and boxes, in collections that start empty. The Get
 * methods return the live collections, and boxes are added through GetBTBoxes, since there is no
 * Add method for them.
 */
using System;
using System.Linq;
using CalraVia.Core.Asynch;

namespace CyneVex
{
    /// <summary>The plant of one project: its buses, rooms and boxes.</summary>
    [Serializable]
    public class BTInstallation
    {
        private readonly SafeObservableCollection<BTBus> _buses = new SafeObservableCollection<BTBus>();
        private readonly SafeObservableCollection<Room> _rooms = new SafeObservableCollection<Room>();
        private readonly SafeObservableCollection<Box> _boxes = new SafeObservableCollection<Box>();

        public string ID_Project { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }

        public void AddBTBus(BTBus bus) { _buses.Add(bus); }
        public SafeObservableCollection<BTBus> GetBTBuss() { return _buses; }
        public void AddBTRooms(Room room) { _rooms.Add(room); }
        public SafeObservableCollection<Room> GetBTRooms() { return _rooms; }
        public SafeObservableCollection<Box> GetBTBoxes() { return _boxes; }

        /// <summary>True when the plant bus holds the system.</summary>
        public bool ExistRTBusinSys(int idRtBus, int idRtSystem)
        {
            // True only when a bus with ID_RT_Bus equal to idRtBus has a system with that
            // ID_RT_System. For example, with bus 1 (systems 5 and 6) and bus 2 (system 7), (1, 6)
            // is true and (2, 6) false.
            return _buses.Any(b => b.ID_RT_Bus == idRtBus && b.GetBTSystems().Any(s => s.ID_RT_System == idRtSystem));
        }
    }
}
