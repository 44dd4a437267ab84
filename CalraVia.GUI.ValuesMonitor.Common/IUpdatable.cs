using System.Collections;

namespace CalraVia.GUI.ValuesMonitor.Common
{
    /// <summary>A values-monitor component that shows live values: the table maps parameter ids to Parameters.</summary>
    public interface IUpdatable
    {
        void Update(Hashtable table);
    }
}
