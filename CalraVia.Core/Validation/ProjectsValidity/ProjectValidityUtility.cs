using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// Queries over a ProjectValidityGroup: the validities of some owners and their items.
    /// </summary>
    public static partial class ProjectValidityUtility
    {
        /// <summary>The validities whose owner is one of the ids.</summary>
        public static List<ProjectValidity> GetProjectsValidityFromIds(ProjectValidityGroup group, int[] ownerIds)
        {
            return group == null ? new List<ProjectValidity>() : group.GetProjectValiditiesByOwnerIds(ownerIds);
        }

        public static List<ValidityItem> GetValidityItems(List<ProjectValidity> validities)
        {
            return validities.SelectMany(pv => pv.Items).ToList();
        }

        public static List<ValidityItem> GetValidityItemBySeverity(List<ProjectValidity> validities, Severity severity)
        {
            return GetValidityItems(validities).Where(item => item.Severity == severity).ToList();
        }
    }
}
