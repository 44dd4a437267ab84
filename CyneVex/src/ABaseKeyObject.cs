using System;
using System.Collections.Generic;
using CalraVia.Core.Asynch;

namespace CyneVex
{
    /// <summary>Base of every key object (function of a device).</summary>
    [Serializable]
    public abstract class ABaseKeyObject
    {
        public string Name { get; set; }
        public string Desc { get; set; }
    }

    /// <summary>A key object that a catalogue device has by default, at a slot.</summary>
    [Serializable]
    public class DefaultKeyObject : ABaseKeyObject
    {
        public string ID_Object { get; set; }
        public int SlotsSize { get; set; }
        public int Slot { get; set; }
        public int id_conv_rule { get; set; }
    }

    /// <summary>A key object as the catalogue defines it, with its configurators.</summary>
    [Serializable]
    public class CatalogueKeyObject : DefaultKeyObject
    {
        private int _idDevice;
        private readonly List<SpecialFunction> _specialFunctions = new List<SpecialFunction>();

        public bool Is_Interface { get; set; }
        public string KeyObject_Family { get; set; }
        public SafeObservableCollection<BTKConf> BTKConfs { get; set; } = new SafeObservableCollection<BTKConf>();

        public void AddBTKConfs(BTKConf conf) { BTKConfs.Add(conf); }
        public SafeObservableCollection<BTKConf> GetBTKConfs() { return BTKConfs; }
        public void AddSpecialFunction(SpecialFunction function) { _specialFunctions.Add(function); }
        public int GetIdDevice() { return _idDevice; }
        public void SetIdDevice(int idDevice) { _idDevice = idDevice; }

        /// <summary>Copies the catalogue data of this key object into another one; true when done.</summary>
        public bool CopyTo(CatalogueKeyObject target)
        {
            if (target == null) return false;
            target.Name = Name;
            target.Desc = Desc;
            target.ID_Object = ID_Object;
            target.SlotsSize = SlotsSize;
            target.Slot = Slot;
            target.id_conv_rule = id_conv_rule;
            target.Is_Interface = Is_Interface;
            target.KeyObject_Family = KeyObject_Family;
            target._idDevice = _idDevice;
            target._specialFunctions.Clear();
            target._specialFunctions.AddRange(_specialFunctions);
            target.BTKConfs = new SafeObservableCollection<BTKConf>(BTKConfs);
            return true;
        }
    }

    /// <summary>A virgin key object of a catalogue device (AS_ITEM_VIRGIN_OBJECT).</summary>
    [Serializable]
    public class VirginKeyObject
    {
        public string Name { get; set; }
    }
}
