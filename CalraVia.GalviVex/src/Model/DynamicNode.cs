/*
 * Holds the state of a grid-style model node: its tab pages, its grid entities, its editing rules
 * and a GridStatusInformation that records the selected tab, the selected items and the focused
 * cell. Most members pass calls through to _pages or _gridEntities. Selection members read and
 * write the status object through GetGridStatus, so Status must stay a GridStatusInformation,
 * which the constructor sets up. Entity order is changed by swapping Order values between
 * neighbouring entities. ValidateNodeContent checks each page's item count against the Editing
 * limits.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Misc;
using CalraVia.GalviVex.Model;
using System.Linq;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Class containing all information about dynamic nodes
    /// </summary>
    internal sealed class DynamicNode : Node
    {

        #region Fields

        /// <summary>
        /// Tab pages of the node. ResetTabPages replaces this collection, and when it holds no
        /// pages the node shows all of its entities without tabs.
        /// </summary>
        private PmTabPages _pages;
        /// <summary>
        /// All grid entities of the node, across every page. ResetDynamicEntities replaces this
        /// collection.
        /// </summary>
        private GridEntities _gridEntities;

        #region Properties

        /// <summary>
        /// Entity model
        /// </summary>

        internal GridEntityModel EntityModel { get; set; }
        /// <summary>
        /// Gets or sets the editing.
        /// </summary>
        /// <value>The editing.</value>
        internal Editing Editing { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="DynamicNode"/> is enabled.
        /// </summary>
        /// <value><c>true</c> if enabled; otherwise, <c>false</c>.</value>
        internal bool Enabled { get; set; }

        internal GridStatusInformation GetGridStatus
        {
            get
            {
                // Any other status, including null, raises a BTException. Every selection and
                // focus accessor therefore fails unless Status is a GridStatusInformation.
                if (Status is GridStatusInformation)
                {
                    return Status as GridStatusInformation;
                }
                else
                {
                    throw new BTException("Internal error");
                }
            }
        }
        #endregion

        #endregion

        #region Methods

        #region Public

        /// <summary>
        /// Initializes a new instance of the <see cref="DynamicNode" /> class.
        /// </summary>
        internal DynamicNode()
        {
            Mode = NodeViewMode.Grid;
            Enabled = true;
            _pages = new PmTabPages();
            _gridEntities = new GridEntities();
            Editing = new Editing();
            // A new node has no pages and no entities, is enabled, and starts with default editing
            // rules, under which tabs are not managed.
            Status = new GridStatusInformation();
        }

        /// <summary>
        /// Manages the tab pages.
        /// </summary>
        /// <returns>bool</returns>
        internal bool ManageTabPages()
        {
            return Editing.ManageTabs;
        }

        /// <summary>
        /// Determines whether [is item manager visible].
        /// </summary>
        /// <returns>
        ///   <c>true</c> if [is item manager visible]; otherwise, <c>false</c>.
        /// </returns>
        internal bool IsItemManagerVisible()
        {
            return Editing.IsItemManagerVisible;
        }

        internal int GetNumberOfPages()
        {
            return _pages.GetNumberOfPages();
        }

        /// <summary>
        /// Gets the names of the tab pages, sorted.
        /// </summary>
        /// <returns>list of tab page names</returns>
        internal List<string> GetTabPagesNames()
        {
            return _pages.GetTabPagesNamesSorted();
        }

        /// <summary>
        /// Gets the tab page identifier from entity identifier.
        /// </summary>
        /// <param name="entityId">The entity identifier.</param>
        /// <returns>PMTabPage</returns>
        internal PMTabPage GetTabPageFromEntityId(int entityId)
        {
            try
            {
                // Any exception, for example from an unknown entity id, gives null instead of a
                // page.
                return GetTabPage(GetEntity(entityId).TabPageId);
            }
            catch (Exception)
            {
                return null;
            }
        }

        internal List<PMTabPage> GetTabPagesSorted()
        {
            return _pages.GetTabPagesSorted();
        }

        internal void ResetSelectedPage()
        {
            _pages.ResetSelectedPage();
            // Clears both the selection flag held by the pages and the tab recorded in the status.
            GetGridStatus.SelectedTab = null;
        }

        internal int GetPageIdFromIndex(int index)
        {
            return _pages.GetPageIdFromIndex(index);
        }

        internal int GetPageIndexFromId(int id)
        {
            return _pages.GetPageIndexFromId(id);
        }

        internal void ChangeTabPageIndex(int oldIndex, int newIndex)
        {
            _pages.ChangeTabPageIndex(oldIndex, newIndex);
        }

        internal bool RemoveTabPage(int id)
        {
            return _pages.RemovePage(id);
        }

        internal int GetNumberOfEntities()
        {
            return _gridEntities.GetNumberOfEntities();
        }

        /// <summary>
        /// number of entities in all pages
        /// </summary>
        /// <param name="tabId">The tab id.</param>
        /// <returns>int number entities</returns>
        internal int GetNumberOfEntitiesFromTabId(int tabId)
        {
            return _gridEntities.GetNumberOfEntitiesFromTabId(tabId);
        }

        internal List<GridEntity> GetAllEntitiesInPage(int pageId)
        {
            return _gridEntities.GetAllEntitiesInPageSorted(pageId);
        }

        internal List<GridEntity> GetAllEntitiesInPageSorted(int pageId)
        {
            // The list from GetAllEntitiesInPage is sorted in place with GridEntity.Compare before
            // it is returned.
            List<GridEntity> lst = GetAllEntitiesInPage(pageId);
            lst.Sort(GridEntity.Compare);
            return lst;
        }

        internal List<int> GetAllEntityIdsInPage(int tabId)
        {
            return _gridEntities.GetGridEntitiesIdsOfPage(tabId, true);
        }

        internal GridEntity GetEntity(int entityId)
        {
            return _gridEntities.GetEntity(entityId);
        }

        internal bool RemoveEntity(int id)
        {
            return _gridEntities.RemoveEntity(id);
        }

        internal void RemoveEntities(List<int> ids)
        {
            _gridEntities.RemoveEntities(ids);
        }

        internal List<int> GetEntityIds()
        {
            return _gridEntities.GetGridEntitiesIdsSorted();
        }

        internal List<int> RemoveAllEntities()
        {
            return _gridEntities.RemoveAllEntities();
        }

        internal List<int> RemoveAllEntitiesOfPage(int tabId)
        {
            return _gridEntities.RemoveAllEntitiesOfPage(tabId);
        }

        internal int GetNextSelectedEntityOnRemove(List<int> ids)
        {
            try
            {
                // The result is the id to select once ids are removed, or -1 if there is none. An
                // empty list gives -1, and so does any exception thrown during the lookup.
                if (ids.Count < 1)
                {
                    return -1;
                }

                if (ids.Count > 1)
                {
                    // When several ids are removed, the first id that will remain is chosen, or -1
                    // if nothing remains.
                    List<int> idsNonSelected = GetRemainingIds(ids);
                    if (idsNonSelected.Count == 0)
                    {
                        return -1;
                    }

                    return idsNonSelected[0];
                }

                // For a single id, its position is found in the unsorted entity list and a
                // neighbour is chosen. With 5 entities, removing index 4 selects index 3, and
                // removing index 2 selects index 3.
                List<GridEntity> allEntities = _gridEntities.GetGridEntities(false);
                int indx = allEntities.FindIndex(ntt => ntt.Id == ids[0]);
                if (indx < 0)
                {
                    return -1;
                }

                // Removing the only entity leaves nothing to select.
                if (GetNumberOfEntities() == 1)
                {
                    return -1;
                }

                int nextIndex = -1;
                if (indx == GetNumberOfEntities() - 1)
                {
                    nextIndex = indx - 1;
                }
                else
                {
                    nextIndex = indx + 1;
                }
                if (nextIndex < 0 || nextIndex > GetNumberOfEntities() - 1)
                {
                    return -1;
                }

                return _gridEntities.GetGridEntities(false)[nextIndex].Id;
            }
            catch
            {
                return -1;
            }
        }

        internal int GetNextEntityOrder()
        {
            return _gridEntities.GetNextEntityOrder();
        }

        internal int GetNextEntityOrder(int tabId)
        {
            // The result is one more than the highest Order on the page. For example, orders 0, 3
            // and 1 give 4, and a null or empty page gives 0.
            List<GridEntity> allEntities = GetAllEntitiesInPage(tabId);
            if (allEntities == null)
            {
                return 0;
            }
            if (allEntities.Count == 0)
            {
                return 0;
            }

            int max = allEntities.Max(w => w.Order);
            return max + 1;
        }

        internal void SwitchEntitiesOrder(List<int> idList, bool moveDown)
        {
            // Moving down processes the highest Order first, and moving up processes the lowest
            // first. For example, Orders 4, 2 and 7 moving down are handled as 7, 4, 2. Each id
            // then swaps Order with its neighbour in the chosen direction.
            if (moveDown)
            {
                idList = idList.OrderByDescending(id => GetEntity(id).Order).ToList();
            }
            else
            {
                idList = idList.OrderBy(id => GetEntity(id).Order).ToList();
            }
            idList.ForEach(id => SwitchEntitiesOrder(id, GetNearEntityId(id,moveDown)));
        }

        internal string GetItemXPath()
        {
            return GetItemXPath(ManageTabPages());
        }

        /// <summary>
        /// Gets the item XPath.
        /// </summary>
        /// <param name="manageTabs">if set to <c>true</c> [manage tabs].</param>
        /// <returns>string path to access DynamicEntity</returns>
        internal static string GetItemXPath(bool manageTabs)
        {
            // Without tab management the item path is "item", and with it the path is
            // "tabPage/item".
            if (!manageTabs)
            {
                return "item";
            }
            return string.Format("{0}/{1}", "tabPage", "item");
        }

        internal string GetItemDataSource(string id)
        {
            // For example, data source D with tabs managed and id 5 gives "D/tabPage/item[@id=5]".
            return string.Format("{0}/{1}[@id={2}]", this.GetDataSource(), this.GetItemXPath(), id);
        }

        internal int GetNextTabOrder()
        {
            return _pages.GetNextTabOrder();
        }

        internal int GetNextTabId()
        {
            return _pages.GetNextTabId();
        }

        internal PMTabPage GetSelectedPage()
        {
            return GetGridStatus.SelectedTab;
        }

        internal List<GridEntity> GetSelectedEntities()
        {
            return GetGridStatus.SelectedItems;
        }

        internal List<GridEntity> GetEntitiesToDisplay()
        {
            // When pages exist, only the selected page's entities are returned, so a page must be
            // selected first or reading Id on null throws. Without pages, all entities are
            // returned through GetGridEntities(true).
            if (_pages.GetNumberOfPages() != 0)
            {
                return GetAllEntitiesInPage(GetSelectedPage().Id);
            }
            return _gridEntities.GetGridEntities(true);
        }

        internal void ResetSelectedEntities()
        {
            GetGridStatus.SelectedItems = new List<GridEntity>();
        }

        internal void ResetFocusedEntity()
        {
            SetFocusedEntity(null);
        }

        internal void AddSelectedEntity(GridEntity ntt)
        {
            GetGridStatus.SelectedItems.Add(ntt);
        }

        internal void SetSelectedPage(int selectedPageIndex)
        {
            SetSelectedPage(GetTabPage(GetPageIdFromIndex(selectedPageIndex)));
        }

        #region Set

        internal void SetTabIndexTabIdDictionaries(Dictionary<int, int> dictTabIndexTabId)
        {
            _pages.SetTabIndexTabIdDictionaries(dictTabIndexTabId);
        }

        internal void SetSelectedPage(PMTabPage page)
        {
            // The previous selection is cleared first so that only one page carries Selected. A
            // null page leaves no page selected.
            ResetSelectedPage();
            if (page != null)
            {
                page.Selected = true;
            }

            GetGridStatus.SelectedTab = page;
        }

        internal void SetFocusedEntity(GridCellEntity ntt)
        {
            GetGridStatus.FocusedEntity = ntt;
        }

        internal  void ResetDynamicEntities()
        {
           
            // Drops every entity by replacing the collection with an empty one.
            _gridEntities = new GridEntities();
        }
       
        internal void ResetTabPages()
        {
          
            // Drops every tab page by replacing the collection with an empty one.
            _pages = new PmTabPages();
        }
       
        #endregion

        internal void AddTabPage(PMTabPage tPage)
        {
            _pages.AddPage(tPage);
        }

        internal PMTabPage GetTabPage(int id)
        {
           
            return _pages.GetTabPage(id);
        }
       
        internal PMTabPage SetFirstTabPageSelected()
        {
            PMTabPage firstPage = GetFirstTabPage();
            SetSelectedPage(firstPage);
            return firstPage;
        }

        internal PMTabPage GetFirstTabPage()
        {
            return _pages.GetFirstTabPage();
        }

        internal void AddEntity(GridEntity gridEntity)
        {
            
            _gridEntities.AddEntity(gridEntity);
        }

        internal List<GridEntity> GetGridEntities(bool sort)
        {
            return _gridEntities.GetGridEntities(sort);
        }

        internal List<GridCellEntity> GetGridCellEntitiesByKey(string key)
        {
            return _gridEntities.GetGridCellEntitiesByKey(key);
        }

        internal GridCellEntity GetFocusedEntity()
        {
            return GetGridStatus.FocusedEntity;
        }

        internal void SetSelectedTabPageIfNecessary()
        { 
            // Only when pages exist and none is selected is the last tab page chosen. An existing
            // selection is kept.
            if (_pages.GetNumberOfPages() == 0)
            {
                return;
            }

            if (GetSelectedPage() != null)
            {
                return;
            }

            SetSelectedPage(_pages.GetLastTabPage());
        }

        internal override Node CloneNode(IDGenerator nidGenerator, IDGenerator eidGenerator, string tid, string fatherDataSource)
        {
            // The clone gets a new Nid from nidGenerator, a fresh empty status and a cloned
            // EntityModel. It shares this node's Editing instance. Its tab pages and grid entities
            // start empty from the constructor rather than being copied.
            DynamicNode newNode = new DynamicNode
                                      {
                                          Tid = tid,
                                          Nid = nidGenerator.GetNextId(Nid),
                                          Mode = Mode,
                                          Status = new GridStatusInformation(),
                                          HtNodeEvents = HtNodeEvents,
                                          Editing = Editing,
                                          DataSource = DataSource,
                                          EntityModel = EntityModel.Clone(eidGenerator, Nid, fatherDataSource),
                                          FatherDataSource = fatherDataSource
                                      };
            return newNode;
        }
       
        internal List<GridCellEntity> GetAllGridCellEntities()
        {
            return _gridEntities.GetAllGridCellEntities();
        }

        internal List<CalraVia.Core.Validation.ProjectsValidity.ValidityItem> ValidateNodeContent()
        {
            List<CalraVia.Core.Validation.ProjectsValidity.ValidityItem> vitems = new List<CalraVia.Core.Validation.ProjectsValidity.ValidityItem>();
            
            // The result holds one ParameterException item for each page whose item count lies
            // outside Editing.TabPages' minimum and maximum. Pages must only exist when TabPages
            // is set, because it is read for every page.
            if (this._pages == null)
            {
                return vitems;
            }

            foreach (PMTabPage p in _pages.TabPagesList)
            {
                int items = this.GetAllEntitiesInPage(p.Id).Count;
                string pageName = p.Name;
                string errDesc = null;
                bool HaveError = false;
                if (items < this.Editing.TabPages.MinItemsInPage)
                {
                    HaveError = true;
                    errDesc = Localization.Localize.GetString("err.TabPageContent.LessThanMinItems", pageName, this.Editing.TabPages.MinItemsInPage.ToString());
                }
                // If both limits fail, the maximum message replaces the minimum one, so each page
                // yields at most one item.
                if (items > this.Editing.TabPages.MaxItemsInPage)
                {
                    HaveError = true;
                    errDesc = Localization.Localize.GetString("err.TabPageContent.MoreThanMaxItems", pageName, this.Editing.TabPages.MaxItemsInPage.ToString());
                }
                if (HaveError)
                {
                    vitems.Add(new CalraVia.Core.Validation.ProjectsValidity.ValidityItem()
                    {
                        Severity = Core.Validation.ProjectsValidity.Severity.ParameterException, 
                        AbsolutePath = this.GetDataSource(),
                        ItemValidityDescription = errDesc
                    });                    
                }
            }

            return vitems;
        }

        internal string GetNextPageName()
        {
            return _pages.GetNextPageName();
        }

        #endregion

        #region Private

        private List<int> GetRemainingIds(List<int> ids)
        {
            return _gridEntities.GetRemainingIds(ids);            
        }
        
        private int GetNearEntityId(int id, bool moveDown)
        {
            // The neighbour is looked up in the sorted list of all entities, or in the selected
            // page's entities when a page is selected. A neighbour must exist in the requested
            // direction, or indexing throws.
            List<GridEntity> gridEntities = _gridEntities.GetGridEntities(true);
            PMTabPage selPage = GetSelectedPage();
            if (selPage != null)
            {
                gridEntities = GetAllEntitiesInPage(selPage.Id);
            }

            int pos = gridEntities.FindIndex(ntt => ntt.Id == id);

            if (!moveDown)
            {
                return gridEntities[pos - 1].Id;
            }
            return gridEntities[pos + 1].Id;
        }

        private void SwitchEntitiesOrder(int ntt1Id, int ntt2Id)
        {
            GridEntity ntt1 = GetEntity(ntt1Id);
            GridEntity ntt2 = GetEntity(ntt2Id);

            //switch
            int oldntt1Order = ntt1.Order;
            // The two entities exchange Order values, so the set of orders in use stays the same.
            ntt1.Order = ntt2.Order;
            ntt2.Order = oldntt1Order;
        }

        #endregion

        #endregion
    }

    #region DynamicNode support classes

    /// <summary>
    /// Class that represents editing of DynamicNode
    /// </summary>
    internal class Editing
    {
        /// <summary>
        /// These defaults make the item and page limits effectively unlimited.
        /// </summary>
        private const int _xmlDynamicnodesTabpagesMaxitemsDefault = int.MaxValue;
        private const bool _xmlDynamicnodesAllowaddremoveitemDefault = true;
        private const int _xmlDynamicnodesTabpagesMinpagesDefault = 0;  
        private const int _xmlDynamicnodesTabpagesMaxpagesDefault = Int32.MaxValue;

        /// <summary>
        /// Gets or sets a value indicating whether this instance is item manager visible.
        /// </summary>
        /// <value>
        /// 	<c>true</c> if this instance is item manager visible; otherwise, <c>false</c>.
        /// </value>
        internal bool IsItemManagerVisible { get; set; }
        /// <summary>
        /// Gets or sets the min pages.
        /// </summary>
        /// <value>The min pages.</value>
        internal int MinPages { get; set; }
        /// <summary>
        /// Gets or sets the max pages.
        /// </summary>
        /// <value>The max pages.</value>
        internal int MaxPages { get; set; }
        /// <summary>
        /// Gets or sets the tab pages editing strategies.
        /// </summary>
        /// <value>The tab pages.</value>
        internal TabPagesEditing TabPages { get; set; }
        /// <summary>
        /// Maximum item number
        /// </summary>
        internal int MaxItems { get; set; }
        /// <summary>
        /// can users add or remove items
        /// </summary>
        internal bool AddOrRemoveItem { get; set; }
        /// <summary>
        /// Determines whether [manage tabs].
        /// </summary>
        /// <returns></returns>
        internal bool ManageTabs
        {
            get
            {
                // A null TabPages means tabs are not managed, which also selects the plain "item"
                // path.
                return (TabPages != null);
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Editing"/> class.
        /// </summary>
        internal Editing()
        {
            MaxItems = _xmlDynamicnodesTabpagesMaxitemsDefault;
            AddOrRemoveItem = _xmlDynamicnodesAllowaddremoveitemDefault;
            MinPages = _xmlDynamicnodesTabpagesMinpagesDefault;
            MaxPages = _xmlDynamicnodesTabpagesMaxpagesDefault;
            IsItemManagerVisible = true;
            TabPages = null;
        }
    }


#endregion
}
