using System.Collections;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that edits the parameters to write to the device.</summary>
    public interface IWriteableParametersManager
    {
        /// <summary>The writable parameters by id.</summary>
        Hashtable RetrieveWritableParameters();

        /// <summary>Asks the host for the writable parameters of the device.</summary>
        void GetWriteableParameters();
    }
}
