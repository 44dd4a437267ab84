/*
 * Keeps a template project's tab pages in two places: a list that is sorted in place by Order
 * whenever a sorted or first/last page is asked for, and an id-keyed dictionary holding the same
 * instances. Separately it keeps a map from tab index to page id, loaded through
 * SetTabIndexTabIdDictionaries and reordered by ChangeTabPageIndex. After each such change it
 * rebuilds a reverse map from page id to index. Adding and removing pages touch only the list and
 * the id dictionary, so the index maps change only through those two methods.
 */
using System.Collections.Generic;
using System.Linq;
using CalraVia.GalviVex.Localization;
using CalraVia.Core.Exceptions;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Contains all the list of tab pages of a template project
    /// </summary>
    internal sealed class PmTabPages
    {
        readonly Dictionary<int, PMTabPage> _tabPagesDict;
        readonly List<PMTabPage> _tabPagesList;
        /// <summary>
        /// Reverse of _dictPageIndexPageId, rebuilt wholesale by RecreatePageIdPageIndexDict and
        /// never edited directly.
        /// </summary>
        readonly Dictionary<int, int> _dictPageIdPageIndex;
        readonly Dictionary<int, int> _dictPageIndexPageId;

        internal List<PMTabPage> TabPagesList { get { return _tabPagesList; } }

        internal PmTabPages()
        {
            _tabPagesDict = new Dictionary<int, PMTabPage>();
            _tabPagesList = new List<PMTabPage>();
            _dictPageIdPageIndex = new Dictionary<int, int>();
            _dictPageIndexPageId = new Dictionary<int, int>();
        }

        internal void AddPage(PMTabPage page)
        {
            // Ids must be unique: a second page with an existing Id throws BTException and neither
            // collection is changed.
            if (_tabPagesDict.ContainsKey(page.Id))
            {
                throw new BTException(string.Format("The page with id={0} is already present",page.Id));
            }

            _tabPagesDict.Add(page.Id, page);
            _tabPagesList.Add(page);
        }

        /// <summary>
        /// Copies the entries rather than keeping the caller's dictionary. The reverse rebuild uses
        /// Add, so two indexes mapping to the same id throw ArgumentException.
        /// </summary>
        internal void SetTabIndexTabIdDictionaries(Dictionary<int, int> dictTabIndexTabId)
        {
            _dictPageIndexPageId.Clear();
            foreach (var item in dictTabIndexTabId)
            {
                _dictPageIndexPageId.Add(item.Key, item.Value);
            }
            RecreatePageIdPageIndexDict();
        }

        private void RecreatePageIdPageIndexDict()
        {
            _dictPageIdPageIndex.Clear();
            foreach (var item in _dictPageIndexPageId)
            {
                _dictPageIdPageIndex.Add(item.Value, item.Key);
            }
        }

        internal bool RemovePage(int id)
        {
            // An unknown id makes GetTabPage return null, which the list does not contain, so the
            // call returns false without touching anything.
            return RemovePage(GetTabPage(id));
        }

        /// <summary>
        /// Returns -1 when the id has no index, as GetPageIdFromIndex does for an unmapped index.
        /// </summary>
        internal int GetPageIndexFromId(int id)
        {
            if (_dictPageIdPageIndex.ContainsKey(id))
            {
                return _dictPageIdPageIndex[id];
            }
            return -1;
        }

        internal int GetPageIdFromIndex(int index)
        {
            if (_dictPageIndexPageId.ContainsKey(index))
            {
                return _dictPageIndexPageId[index];
            }
            return -1;
        }

        /// <summary>
        /// Moves the page at oldIndex to newIndex, shifting the pages between them by one slot and
        /// adjusting each shifted page's Order by one. The moved page takes the Order of the page
        /// that was at the target. Example with 0→A(1), 1→B(2), 2→C(3) and a move from 2 to 0: B
        /// goes to 2 with Order 3, A goes to 1 with Order 2, and C lands at 0 with Order 1. Every
        /// id in the index map must have an added page, because GetTabPage's result is used
        /// directly.
        /// </summary>
        internal void ChangeTabPageIndex(int oldIndex, int newIndex)
        {
            if (!_dictPageIndexPageId.ContainsKey(oldIndex) ||
                !_dictPageIndexPageId.ContainsKey(newIndex))
            {
                // If either index is unmapped, the call returns with nothing changed.
                return;
            }

            int index1 = 0, index2 = 0, pageId1 = 0, order = 0;

            if (oldIndex > newIndex)
            {
                index1 = oldIndex;
                index2 = newIndex;
                pageId1 = _dictPageIndexPageId[index1];
                order = GetTabPage(_dictPageIndexPageId[index2]).Order;
                for (var i = index1; i > index2; i--)
                {
                    _dictPageIndexPageId[i] = _dictPageIndexPageId[i - 1];
                    GetTabPage(_dictPageIndexPageId[i]).Order = GetTabPage(_dictPageIndexPageId[i]).Order + 1;
                }
                _dictPageIndexPageId[index2] = pageId1;
                GetTabPage(_dictPageIndexPageId[index2]).Order = order;
            }
            else if (newIndex > oldIndex)
            {
                index1 = newIndex;
                index2 = oldIndex;
                pageId1 = _dictPageIndexPageId[index2];
                order = GetTabPage(_dictPageIndexPageId[index1]).Order;
                for (var i = index2; i < index1; i++)
                {
                    _dictPageIndexPageId[i] = _dictPageIndexPageId[i + 1];
                    GetTabPage(_dictPageIndexPageId[i]).Order = GetTabPage(_dictPageIndexPageId[i]).Order - 1;
                }
                _dictPageIndexPageId[index1] = pageId1;
                GetTabPage(_dictPageIndexPageId[index1]).Order = order;
            }

            // Equal indexes skip both branches and only rebuild the reverse map.
            RecreatePageIdPageIndexDict();
        }

        internal PMTabPage GetTabPage(int id)
        {
            return _tabPagesDict.ContainsKey(id) ? _tabPagesDict[id] : null;
        }

		/// <summary>
		/// Returns the internal list itself, not a copy. List.Sort is not stable, so pages with
		/// equal Order may come back in either relative order.
		/// </summary>
		internal List<PMTabPage> GetTabPagesSorted()
		{
			SortTabPages();
			return _tabPagesList;
		}

        internal List<string> GetTabPagesNamesSorted()
        {
            var result = from tp in GetTabPagesSorted() select tp.Name;
            return result.ToList();
        }

		internal PMTabPage GetFirstTabPage()
		{
			if (_tabPagesList.Count == 0)
			{
				return null;
			}

            SortTabPages();
			return _tabPagesList[0];
		}

		internal PMTabPage GetLastTabPage()
		{
			if (_tabPagesList.Count == 0)
			{
				return null;
			}

            SortTabPages();
			return _tabPagesList[GetNumberOfPages() - 1];
		}

		/// <summary>
		/// Clears Selected on every page. The dictionary holds the same instances that AddPage put
		/// in the list.
		/// </summary>
		internal void ResetSelectedPage()
		{
            _tabPagesList.ForEach(tp => { tp.Selected = false; });
            foreach (var kvp in _tabPagesDict)
            {
                kvp.Value.Selected = false;
            }
		}

		internal int GetNumberOfPages()
		{
			return _tabPagesList.Count;
		}

		/// <summary>
		/// Gives one past the largest Id, or 1 when there are no pages; for example, ids 3 and 7
		/// give 8.
		/// </summary>
		internal int GetNextTabId()
		{
			return GetMaxTabId() + 1;
		}

		/// <summary>
		/// Gives one past the largest Order, or 1 when empty, so a new page sorts after all
		/// existing ones.
		/// </summary>
		internal int GetNextTabOrder()
		{
			return GetMaxTabOrder() + 1;
		}

        #region Private methods

        private void SortTabPages()
        {
            _tabPagesList.Sort(PMTabPage.CompareOnOrder);
        }

		private int GetMaxTabId()
		{
		    if (_tabPagesList.Count == 0)
		    {
		        return 0;
		    }

		    return _tabPagesList.Max(tp => tp.Id);
		}

		private int GetMaxTabOrder()
		{
			if (_tabPagesList.Count == 0)
			{
				return 0;
			}

		    return _tabPagesList.Max(tp => tp.Order);
		}

		private bool RemovePage(PMTabPage page)
		{
			// The dictionary is touched only if the list removal succeeded, because &&
			// short-circuits.
			return RemovePageFromList(page) && RemovePageFromDictionary(page);
		}

        private bool RemovePageFromList(PMTabPage page)
        {
            return _tabPagesList.Contains(page) && _tabPagesList.Remove(page);
        }

        private bool RemovePageFromDictionary(PMTabPage page)
        {
            return _tabPagesDict.ContainsKey(page.Id) && _tabPagesDict.Remove(page.Id);
        }

	    /// <summary>
	    /// If the localized template contains {0}, it tries 0, 1, 2 and so on until no page has
	    /// that name. With a template "Page {0}" and pages "Page 0" and "Page 1", the result is
	    /// "Page 2". A template without {0} is returned as-is even if a page already has that name.
	    /// </summary>
	    internal string GetNextPageName()
	    {
	        string nextPageName = Localize.GetString("NewPageName");

            if (nextPageName.Contains("{0}"))
            {
                int pageNumber = 0;
                string newName = string.Format(nextPageName, pageNumber);

                while (ExistsPage(newName))
                {
                    newName = string.Format(nextPageName, ++pageNumber);
                }
                return newName;
            }
            return nextPageName;
	    }

	    private bool ExistsPage(string name)
	    {
	        foreach (PMTabPage page in _tabPagesList)
	        {
	            // The comparison is case-sensitive and ordinal, and pages with null or empty names
	            // never match.
	            if (!string.IsNullOrEmpty(page.Name) && page.Name.Equals(name))
	            {
	                return true;
	            }
	        }
	        return false;
	    }

	    #endregion
    }
}
