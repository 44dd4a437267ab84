/*
 * Holds two plain data records of a plant system: a collection of key objects and a group, each
 * keyed by its RT table id.
 */
using System;

namespace CyneVex
{
    /// <summary>A collection of key objects of a system (RT_COLLECTION_OBJECTS).</summary>
    [Serializable]
    public class BTCollection
    {
        /// <summary>
        /// The only named kind, with value 1. As a nested type it is written
        /// BTCollection.enCollection.Scenari outside this class.
        /// </summary>
        public enum enCollection { Scenari = 1 }

        public int ID_RT_Collection { get; set; }
        public int Derived_From_ID_RT_Collection { get; set; }
        public string Name { get; set; }
        public string Desc { get; set; }
        /// <summary>
        /// Nullable, unlike the other numbers, so an unset type stays distinct from 0 and from
        /// Scenari's 1.
        /// </summary>
        public int? Collection_type { get; set; }
        public string key_conf_collection { get; set; }
        public string key_value_collection { get; set; }
        public string Par { get; set; }
        public int Num_Obj { get; set; }
    }

    /// <summary>A group of a system (RT_GROUP).</summary>
    [Serializable]
    public class BTGroup
    {
        public int ID_RT_Group { get; set; }
        public string Desc { get; set; }
        public int Group_Number { get; set; }
        public bool Is_Light_zone { get; set; }
        public string Color { get; set; }
    }
}
