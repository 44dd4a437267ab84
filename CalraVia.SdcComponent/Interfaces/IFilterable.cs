using System.Collections.Generic;
using CalraVia.Core.SDCCore;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component whose items the host may hide or show.</summary>
    public interface IFilterable
    {
        bool IsFilterable();

        /// <summary>Applies the status of the items; true if the component must be drawn again.</summary>
        bool Filter(List<GUIItemStatus> itemStatus);
    }
}
