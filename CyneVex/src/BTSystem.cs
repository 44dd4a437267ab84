using System;
using CalraVia.Core.Asynch;

namespace CyneVex
{
    /// <summary>Base of every system.</summary>
    [Serializable]
    public abstract class ABaseSystem
    {
        public string Name { get; set; }
        public string Desc { get; set; }
    }

    /// <summary>A system type as the catalogue defines it (EN_SYSTEM).</summary>
    [Serializable]
    public class CatalogueBTSystem : ABaseSystem
    {
        public int ID_System { get; set; }
        public int ModObj { get; set; }
        public string Type { get; set; }
    }

    /// <summary>A system of a plant bus (RT_SYSTEM) with its collections and groups.</summary>
    [Serializable]
    public class BTSystem : CatalogueBTSystem
    {
        public int ID_RT_System { get; set; }
        public int Progressive { get; set; }
        public SafeObservableCollection<BTCollection> BTCollections { get; set; } = new SafeObservableCollection<BTCollection>();
        public SafeObservableCollection<BTGroup> BTGroups { get; set; } = new SafeObservableCollection<BTGroup>();

        public void AddBTCollections(BTCollection collection) { BTCollections.Add(collection); }
        public SafeObservableCollection<BTCollection> GetBTCollections() { return BTCollections; }
        public SafeObservableCollection<BTGroup> GetBTGroups() { return BTGroups; }
    }
}
