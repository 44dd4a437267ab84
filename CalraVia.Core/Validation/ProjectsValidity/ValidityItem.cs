using System;
using System.Collections.Generic;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// One violation found by a validation: where it is, how severe, what it says,
    /// which check and owner produced it and which projects it concerns.
    /// </summary>
    public partial class ValidityItem
    {
        public ValidityItem()
        {
            CheckId = -1;
            Guids = new List<Guid>();
        }

        public Severity Severity { get; set; }

        public string ItemValidityDescription { get; set; }

        /// <summary>Full XPath of the wrong node.</summary>
        public string AbsolutePath { get; set; }

        public string Leaf { get; set; }

        public string DataSource { get; set; }

        public string RelativeLeaf { get; set; }

        public string ItemId { get; set; }

        /// <summary>-100 project, -101 plant, -102 multi-project, &gt;0 component id.</summary>
        public int OwnerId { get; set; }

        /// <summary>Id of the check whose rule produced the item (-1 for none).</summary>
        public int CheckId { get; set; }

        public List<Guid> Guids { get; set; }

        public void SetSingleGuid(Guid guid)
        {
            Guids = new List<Guid> { guid };
        }
    }
}
