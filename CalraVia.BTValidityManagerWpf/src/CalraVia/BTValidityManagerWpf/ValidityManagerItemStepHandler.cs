/*
 * Delegate types for a double-clicked validity item and for asking whether an item's step is
 * enabled.
 */
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.BTValidityManagerWpf
{
    public delegate void ValidityItemDoubleClickHandler(ValidityItem item);

    public delegate bool ValidityItemStepEnabledHandler(ValidityItem valItem);

   
    public delegate bool ValidityStepEnabledHandler(ValidityItem item);

}
