/*
 * Returns a new list, built while holding the lock on the shared list, of the stored validities
 * whose owner is one of the given ids.
 */
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    public partial class ProjectValidityGroup
    {
        internal List<ProjectValidity> GetProjectValiditiesByOwnerIds(int[] ownerIds)
        {
            lock (_validities)
                return _validities.Where(pv => ownerIds.Contains(pv.OwnerId)).ToList();
        }
    }
}
