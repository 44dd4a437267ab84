using System.Collections;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that takes part in the validation of the project.</summary>
    public interface IValidable
    {
        /// <summary>True if the item belongs to the component; nodeId then tells where it shows it.</summary>
        bool DoesManageValidityItem(ValidityItem vItem, out object nodeId);

        /// <summary>The errors that the component finds itself, or null.</summary>
        ProjectValidity GetCustomErrors();

        /// <summary>The descriptions of the project leaves that the component shows (leaf path to a list of texts).</summary>
        Hashtable GetLeafDescription();
    }
}
