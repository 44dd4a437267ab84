using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>A component that shows validation results.</summary>
    public interface IManageValidationResult
    {
        /// <summary>Shows the item; returns the object that a linked component should select.</summary>
        object ValidityItemDoubleClicked(ValidityItem item);

        void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic);
    }
}
