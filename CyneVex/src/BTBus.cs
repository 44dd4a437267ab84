using System;
using CalraVia.Core.Asynch;

namespace CyneVex
{
    /// <summary>Base of every bus.</summary>
    [Serializable]
    public abstract class ABaseBus
    {
        public string Name { get; set; }
        public string Desc { get; set; }
        public int Level { get; set; }
    }

    /// <summary>A bus type as the catalogue defines it (EN_BUS).</summary>
    [Serializable]
    public class CatalogueBTBus : ABaseBus
    {
        public int Id_Bus { get; set; }
        public int Level_Id { get; set; }
        public int Type { get; set; }
    }

    /// <summary>A bus of the plant (RT_BUS) with its systems.</summary>
    [Serializable]
    public class BTBus : CatalogueBTBus
    {
        public int ID_RT_Bus { get; set; }
        public string Interface_Address { get; set; }
        public int Progressive { get; set; }
        public SafeObservableCollection<BTSystem> BTSystems { get; set; } = new SafeObservableCollection<BTSystem>();

        public void AddBTSystems(BTSystem system) { BTSystems.Add(system); }
        public SafeObservableCollection<BTSystem> GetBTSystems() { return BTSystems; }
    }

    /// <summary>A plant bus reached through an interface, in the order of its logic level.</summary>
    [Serializable]
    public class BTBusLogic
    {
        public int Id_Logic_Bus { get; set; }
        public int Id_RT_Bus { get; set; }
    }
}
