/*
 * Wraps each of the five mutating overrides of ObservableCollection in a lock on one private
 * object, so concurrent inserts, removals, replacements, moves and clears run one at a time.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace CalraVia.Core.Asynch
{
    /// <summary>
    /// An observable collection whose changes may come from any thread: every change runs under one lock.
    /// </summary>
    [Serializable]
    public partial class SafeObservableCollection<T> : ObservableCollection<T>
    {
        /// <summary>
        /// Only the overrides below take this lock; reads and enumeration do not.
        /// </summary>
        private readonly object _sync = new object();

        public SafeObservableCollection() { }

        public SafeObservableCollection(IEnumerable<T> items) : base(items) { }

        /// <summary>
        /// The base call raises the change events, so their handlers run while the lock is held.
        /// </summary>
        protected override void InsertItem(int index, T item) { lock (_sync) base.InsertItem(index, item); }

        protected override void RemoveItem(int index) { lock (_sync) base.RemoveItem(index); }

        protected override void SetItem(int index, T item) { lock (_sync) base.SetItem(index, item); }

        protected override void MoveItem(int oldIndex, int newIndex) { lock (_sync) base.MoveItem(oldIndex, newIndex); }

        protected override void ClearItems() { lock (_sync) base.ClearItems(); }
    }
}
