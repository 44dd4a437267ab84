/*
 * Collects validity items for an owner and sets the owner id on each item as it is added, and
 * again whenever OwnerId changes. Guids lists the projects concerned. SetItemsGuids copies that
 * list onto every item, and ToHomogeneousList regroups the items by the set of projects they
 * concern.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Core.Validation.ProjectsValidity
{
    /// <summary>
    /// The validity items that one owner found for one project (or a set of projects).
    /// </summary>
    public partial class ProjectValidity
    {
        private int _ownerId;

        public ProjectValidity()
        {
            Items = new List<ValidityItem>();
            Guids = new List<Guid>();
        }

        public ProjectValidity(int ownerId, Guid guid) : this()
        {
            _ownerId = ownerId;
            Guids.Add(guid);
        }

        /// <summary>The owner; setting it sets it on the items too.</summary>
        public int OwnerId
        {
            get { return _ownerId; }
            set { _ownerId = value; SetItemsOwnerId(); }
        }

        public List<Guid> Guids { get; private set; }

        public List<ValidityItem> Items { get; private set; }

        public void Add(ValidityItem item)
        {
            item.OwnerId = _ownerId;
            Items.Add(item);
        }

        /// <summary>Adds the items of another validity.</summary>
        public void Merge(ProjectValidity other)
        {
            // The other validity's items are added as the same objects, not copies, and they take
            // this owner's id. A null validity adds nothing.
            if (other != null)
                other.Items.ForEach(Add);
        }

        public void SetItemsCheckId(int checkId)
        {
            Items.ForEach(i => i.CheckId = checkId);
        }

        public void SetItemsOwnerId()
        {
            Items.ForEach(i => i.OwnerId = _ownerId);
        }

        public void SetItemsGuids()
        {
            Items.ForEach(i => i.Guids = new List<Guid>(Guids));
        }

        /// <summary>Splits the items into validities whose items concern the same projects.</summary>
        public List<ProjectValidity> ToHomogeneousList()
        {
            var list = new List<ProjectValidity>();
            foreach (ValidityItem item in Items)
            {
                // An item without guids of its own falls back to this validity's guids.
                List<Guid> guids = item.Guids != null && item.Guids.Count > 0 ? item.Guids : Guids;
                ProjectValidity pv = list.FirstOrDefault(p => p.HasSameGuids(guids));
                if (pv == null)
                {
                    // Each new group copies the guids and keeps the owner. Example: with Guids
                    // {A}, items tagged {A}, {A,B} and nothing give two groups: {A} with the first
                    // and third items, and {A,B} with the second.
                    pv = new ProjectValidity { OwnerId = _ownerId };
                    pv.Guids.AddRange(guids);
                    list.Add(pv);
                }
                pv.Add(item);
            }
            return list;
        }

        internal bool HasSameGuids(ICollection<Guid> guids)
        {
            // Order is ignored, so {A,B} matches {B,A}.
            return Guids.Count == guids.Count && Guids.All(guids.Contains);
        }
    }
}
