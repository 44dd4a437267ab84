/*
 * Adds validity items with a chosen severity and edits the list of project guids. The items go
 * through Add, so they also take the owner id.
 */
using System;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    public partial class ProjectValidity
    {
        public void AddError(ValidityItem item) { AddWithSeverity(item, Severity.ERROR); }
        public void AddWarning(ValidityItem item) { AddWithSeverity(item, Severity.Warning); }
        public void AddInfo(ValidityItem item) { AddWithSeverity(item, Severity.Info); }

        private void AddWithSeverity(ValidityItem item, Severity severity)
        {
            item.Severity = severity;
            Add(item);
        }

        public void ResetGuids()
        {
            // Items already tagged by SetItemsGuids keep their own copies of the list.
            Guids.Clear();
        }

        public void AddGuid(Guid guid)
        {
            Guids.Add(guid);
        }
    }
}
