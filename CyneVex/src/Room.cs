/*
 * Holds the plain data of a plant room and of a box inside a room, each with its own id, name,
 * description and type.
 */
using System;

namespace CyneVex
{
    /// <summary>A room of the plant (RT_COLLECTION_ROOM).</summary>
    [Serializable]
    public class Room
    {
        public int ID_RT_ROOM { get; set; }
        public string Name { get; set; }
        public string Desc { get; set; }
        public int Type { get; set; }
        public int Room_Floor { get; set; }
        public string Floor { get; set; }
        public bool Fixed { get; set; }
    }

    /// <summary>A box of a room (RT_COLLECTION_BOX).</summary>
    [Serializable]
    public class Box
    {
        public int ID_RT_BOX { get; set; }
        /// <summary>
        /// The box's own id is ID_RT_BOX; this field holds the id of the room it sits in.
        /// </summary>
        public int ID_RT_ROOM { get; set; }
        public string Name { get; set; }
        public string Desc { get; set; }
        public int Type { get; set; }
    }
}
