using System;
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// The validity of a whole plant: one ProjectValidity per owner and set of projects.
    /// </summary>
    public partial class ProjectValidityGroup
    {
        private readonly List<ProjectValidity> _validities = new List<ProjectValidity>();

        public void RemoveOwnerId(int ownerId)
        {
            lock (_validities)
                _validities.RemoveAll(pv => pv.OwnerId == ownerId);
        }

        /// <summary>Drops every validity that concerns the project.</summary>
        public void RemoveGuid(Guid guid)
        {
            lock (_validities)
                _validities.RemoveAll(pv => pv.Guids.Contains(guid));
        }

        /// <summary>
        /// The stored validity of the same owner and projects, with the items of the checks that
        /// were run again (checkIds, and the rules outside any check) replaced by those of pv.
        /// With no check ids pv replaces the stored validity whole.
        /// </summary>
        public ProjectValidity GetMergedProjectValidity(ProjectValidity pv, List<int> checkIds)
        {
            ProjectValidity old = Find(pv);
            if (old == null || checkIds == null)
                return pv;
            var merged = new ProjectValidity { OwnerId = pv.OwnerId };
            merged.Guids.AddRange(pv.Guids);
            merged.Items.AddRange(old.Items.Where(i => i.CheckId != -1 && !checkIds.Contains(i.CheckId)));
            merged.Merge(pv);
            return merged;
        }

        /// <summary>Stores pv in place of the validity of the same owner and projects.</summary>
        public void SetProjectValidity(ProjectValidity pv)
        {
            lock (_validities)
            {
                _validities.Remove(Find(pv));
                _validities.Add(pv);
            }
        }

        /// <summary>The items of the given owners that concern the project (all projects for Guid.Empty).</summary>
        public List<ValidityItem> GetValidityItemsByOwnerIdsAndGuid(List<int> ownerIds, Guid guid)
        {
            lock (_validities)
                return _validities.Where(pv => ownerIds.Contains(pv.OwnerId) && (guid == Guid.Empty || pv.Guids.Contains(guid)))
                    .SelectMany(pv => pv.Items).ToList();
        }

        private ProjectValidity Find(ProjectValidity pv)
        {
            lock (_validities)
                return _validities.FirstOrDefault(p => p.OwnerId == pv.OwnerId && p.HasSameGuids(pv.Guids));
        }
    }
}
