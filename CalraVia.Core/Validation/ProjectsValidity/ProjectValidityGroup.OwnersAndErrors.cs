using System;
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// The results of the validator by kind: the owner of a validity is the check that made it (the projects'
    /// own rules -100, the plant rules -101, the rules across projects -102; the application's messages 0).
    /// </summary>
    public partial class ProjectValidityGroup
    {
        public const int ApplicationOwnerId = 0;
        public const int ProjectOwnerId = -100;
        public const int PlantOwnerId = -101;
        public const int MultiProjectOwnerId = -102;

        /// <summary>The validity that holds the application's own messages, made the first time it is asked for.</summary>
        public ProjectValidity GetProjectValidity()
        {
            lock (_validities)
            {
                ProjectValidity pv = _validities.FirstOrDefault(p => p.OwnerId == ApplicationOwnerId && p.Guids.Count == 0);
                if (pv == null)
                {
                    pv = new ProjectValidity { OwnerId = ApplicationOwnerId };
                    _validities.Add(pv);
                }
                return pv;
            }
        }

        public List<ValidityItem> GetAllErrors() { return Items(i => i.Severity >= Severity.ERROR); }
        public List<ValidityItem> GetAllWarnings() { return Items(i => i.Severity == Severity.WARNING); }

        public bool IsValid()
        {
            return GetAllErrors().Count == 0;
        }

        /// <summary>The validities that concern the project of that device.</summary>
        public ProjectValidityGroup GetProjectValidityGroupByGuid(Guid guid)
        {
            var group = new ProjectValidityGroup();
            lock (_validities)
                group._validities.AddRange(_validities.Where(pv => pv.Guids.Contains(guid)));
            return group;
        }

        public bool HasDeviceSomeErrors(Guid guid) { return HasErrors(guid, null); }
        public bool HasDeviceProjectErrors(Guid guid) { return HasErrors(guid, ProjectOwnerId); }
        public bool HasDevicePlantErrors(Guid guid) { return HasErrors(guid, PlantOwnerId); }
        public bool HasDeviceMultiProjectErrors(Guid guid) { return HasErrors(guid, MultiProjectOwnerId); }

        private bool HasErrors(Guid guid, int? ownerId)
        {
            lock (_validities)
                return _validities.Any(pv => (ownerId == null || pv.OwnerId == ownerId) && pv.Guids.Contains(guid)
                    && pv.Items.Any(i => i.Severity >= Severity.ERROR));
        }

        private List<ValidityItem> Items(Func<ValidityItem, bool> filter)
        {
            lock (_validities)
                return _validities.SelectMany(pv => pv.Items).Where(filter).ToList();
        }
    }
}
