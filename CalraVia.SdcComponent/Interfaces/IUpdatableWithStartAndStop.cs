using System.Collections;
using CalraVia.Core.ParametersManagement;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that shows values read from the device.</summary>
    public interface IUpdatableWithStartAndStop
    {
        void Update(Hashtable values, bool needRedraw, ConvertionParameterTypes parameterTypes);
        void StartUpdates();
        void StopUpdates();
    }
}
