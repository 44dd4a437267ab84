/*
 * Builds one editing panel for a DynamicNode by putting a grid manager, a tab-strip manager and an
 * item-manager button bar into a DynamicNodeGrid container. It turns their UI events into changes
 * on the current node and into notifications sent through optional delegate fields that
 * subscribers set via the events at the end of the class. Draw stores the node in _getNode, and
 * most handlers then read it without a null check, so Draw has to run before the user can act on
 * the grid. Handlers that change data finish by calling the RaiseEvents, RaiseSaveDynamicNode or
 * ReportCountChanged helpers. Most of them catch their exceptions and pass them to one of two
 * logging delegates instead of rethrowing. Dispose detaches the handlers and then disposes each
 * part.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Parser;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GalviVex.Gui;
using CalraVia.GalviVex.Gui.DynamicGrid;
using CalraVia.GalviVex.Gui.DynamicGrid.Managers;
using CalraVia.GalviVex.Model;
using CalraVia.GalviVex.Utility;
using CalraVia.GUI.CommonComponents.Grids.Misc;

using DevComponents.DotNetBar;
using Janus.Windows.GridEX;

namespace CalraVia.GalviVex.Managers
{
    /// <summary>
    /// Owns the three sub-managers and the container for its whole lifetime, and keeps the node
    /// being shown in _getNode.
    /// </summary>
    internal sealed class DynamicNodeGridManager : IGalviVexControl
    {
        #region Constructors

        /// <summary>
        /// Creates all three sub-managers and places them in the container at positions (0,0),
        /// (0,1) and (0,2), in the order grid, tab strip, item manager. When showHelp is false, the
        /// help panel is hidden and its comment text cleared. canReorderTabs is passed straight to
        /// the TabManager.
        /// </summary>
        internal DynamicNodeGridManager(PGImagesContainer imgCont, bool showHelp, bool canReorderTabs)
        {
            _theItemManagerInstance = new ItemManagerManager();
            _theGridManagerInstance = new PMGridManager(imgCont) { };
            _theTabManagerInstance = new TabManager(canReorderTabs);
            _grid = new DynamicNodeGrid();
            if (!showHelp)
            {
                _grid.HideHelpPanel();
                _grid.ResetComments();
            }

            _grid.AddControl(_theGridManagerInstance.GetGrid, 0, 0);
            _grid.AddControl(_theTabManagerInstance.GetTabManagerInstance, 0, 1);
            _grid.AddControl(_theItemManagerInstance.ItemManagerGui, 0, 2);

            // AssignEventHandler skips any sub-manager that is null, so it runs only after all
            // three have been created; this way every handler gets attached.
            AssignEventHandler();
        }


        #endregion
        #region Methods public

        //*************************************************************************************
        //*************************************************************************************
        // 
        // Called when a validity has changed
        //*************************************************************************************
        //*************************************************************************************
        internal void UpdateGridEx()
        {
            // Only the grid is refreshed from its data; tabs and buttons are left as they are.
            _theGridManagerInstance.UpdateData();
        }

        /// <summary>
        /// Handlers are removed first, while the manager fields are still set, because
        /// UnssignEventHandler skips null managers. Each part is then disposed and its field
        /// nulled, so a second call finds nothing left to dispose.
        /// </summary>
        internal void Dispose()
        {
            UnssignEventHandler();
            if (_grid != null)
            {
                _grid.Dispose(); _grid = null;
            }
            if (_theGridManagerInstance != null)
            {
                _theGridManagerInstance.Dispose(); _theGridManagerInstance = null;
            }
            if (_theItemManagerInstance != null)
            {
                _theItemManagerInstance.Dispose(); _theItemManagerInstance = null;
            }
            if (_theTabManagerInstance != null)
            {
                _theTabManagerInstance.Dispose(); _theTabManagerInstance = null;
            }
        }

        // ***********************************************************
        // ***********************************************************
        //
        // Show/Hide the list
        // ***********************************************************
        // ***********************************************************
        internal void SetVisibility(bool visible)
        {
            // Only the container's Visible flag changes; the sub-manager controls inside it are
            // shown or hidden along with their parent control.
            _grid.Visible = visible;
        }

        // ***********************************************************
        // ***********************************************************
        //
        // Change language
        // ***********************************************************
        // ***********************************************************
        internal void ChangeLanguage()
        {
            // The null check lets this run after Dispose has cleared the field. Only the item
            // manager's texts are relocalized here.
            if (_theItemManagerInstance != null)
            {
                _theItemManagerInstance.ChangeLanguage();
            }
        }

        //*************************************************************************************
        //*************************************************************************************
        // 
        // Sets a tab page as selected (i.e. visible) in projectbrowser
        //*************************************************************************************
        //*************************************************************************************
        internal void SetTabPageSelected(PMTabPage tpage)
        {
            // PMTabPage.Order is 1-based and the tab strip index is 0-based; for example, a page
            // with Order 3 becomes SelectedPageIndex 2.
            _theTabManagerInstance.SelectedPageIndex = tpage.Order - 1;
        }

        /// <summary>
        /// Clears the node's selected page, but only once a node has been drawn.
        /// </summary>
        private void ResetSelectedTabPage()
        {
            if (_getNode != null)
            {
                _getNode.ResetSelectedPage();
            }
        }

        /// <summary>
        /// Rebuilds the whole panel for the given node and makes it the node that all later
        /// handlers act on. The steps run in this order: item manager setup, tab rebuild, grid draw
        /// and column widths, comment panel, button enabling, and finally the Enabled state.
        /// clearNeeded is not read here.
        /// </summary>
        internal void Draw(DynamicNode node, bool clearNeeded)
        {
            _getNode = node;

            // If the node allows the item manager, it receives the node's editing parameters and
            // is reinitialized. Otherwise the add, add-page, move-up, move-down and remove buttons
            // are hidden.
            if (_getNode.Editing.IsItemManagerVisible)
            {
                _theItemManagerInstance.SetEditingParameters(_getNode.Editing);
                _theItemManagerInstance.ReInitItemManager();
            }
            else
            {
                SetItemManagerButtonsVisibility(false);
            }

            // The tab strip is reset on every draw before pages are added again, so tabs left from
            // a previously drawn node are removed. Its visibility then follows the item manager's
            // AreTabPagesManaged flag.
            _theTabManagerInstance.ResetPageManager();
            _theTabManagerInstance.SetVisible = _theItemManagerInstance.AreTabPagesManaged;

            #region Refresh pages
            // A node with no pages leaves the tab strip empty after the reset above, and
            // SetTabIndexTabIdDictionaries is not called for it.
            if (_getNode.GetNumberOfPages() != 0)
            {
                var pages = _getNode.GetTabPagesSorted();
                // Maps each tab position to a page id in sorted order. For example, sorted pages
                // with ids 7, 3 and 9 give {0:7, 1:3, 2:9}. pageNames is filled in the same loop,
                // so tab i shows the page whose id sits at key i.
                var idDictionary = new Dictionary<int, int>();
                var idx = 0;
                var pageNames = new List<string>();
                foreach (var page in pages)
                {
                    pageNames.Add(page.Name);
                    idDictionary.Add(idx++, page.Id);
                }

                // The node keeps this map. The handlers below pass the tab strip's
                // SelectedPageIndex to GetPageIdFromIndex, which relies on positions and ids being
                // translated consistently.
                _getNode.SetTabIndexTabIdDictionaries(idDictionary);

                _theTabManagerInstance.AddPages(pageNames);
                // Uses the node's current page, or else asks the node to select its first page. If
                // both give null, the tab strip keeps no explicit selection.
                var page2Show = _getNode.GetSelectedPage() ?? _getNode.SetFirstTabPageSelected();
                if (page2Show != null)
                {
                    _theTabManagerInstance.SetSelectedPageIndex(_getNode.GetPageIndexFromId(page2Show.Id));
                }
            }
            #endregion

            // Refresh runs after the pages and selection are set, so the strip is repainted once
            // with the final state.
            _theTabManagerInstance.Refresh();

            // The grid is drawn first. Column widths are then computed from the entity model and
            // applied for the node, so the widths match the columns that were just drawn.
            _theGridManagerInstance.Draw(_getNode);
            _theGridManagerInstance.CalculateColumnWidth(_getNode.EntityModel);
            _theGridManagerInstance.SetColumnsWidth(_getNode);
            // Set comments
            _grid.SetComments(_getNode.EntityModel.GetDescription(), _getNode.EntityModel.GetComment());
            // Enable buttons
            SetButtonsEnabled();
            // The grid and the item manager both follow the node's Enabled flag, and this is
            // applied after the buttons' own enabling has been computed.
            _theGridManagerInstance.SetEnabled(node.Enabled);
            _theItemManagerInstance.SetEnabled(node.Enabled);
        }


        //*************************************************************************************
        //*************************************************************************************
        // 
        // Return the grid container control
        //*************************************************************************************
        //*************************************************************************************
        internal Control GetControl()
        {
            // Returns the container that the host puts into its form; it holds all three
            // sub-manager controls.
            return _grid;
        }

        #endregion
        #region Methods private Grid-related

        /// <summary>
        /// Forwards exceptions reported by the grid manager to the same logging delegate this class
        /// uses, with this class as the sender instead of the grid manager.
        /// </summary>
        private void TheGridManagerInstanceLogExceptionRequired(
            object sender, string sourceDescription, Exception ex)
        {
            LogException(sourceDescription, ex);
        }

        /// <summary>
        /// Turns the grid's current row and column into a model cell and stores it as the node's
        /// focused entity. With no current column, or a row that carries no GridEntity, the focus
        /// stays as it was. Errors are logged, not thrown.
        /// </summary>
        private void TheGridManagerInstanceCurrentCellChanged(GridEXRow row, GridEXColumn column)
        {
            try
            {
                if (column == null)
                {
                    return;
                }

                GridEntity gridEntity;
                if (!row.TryGetGridEntity(out gridEntity))
                {
                    return;
                }

                // The column key selects the matching cell entity inside the row's GridEntity.
                var gridCellEntity = gridEntity.GetEntityByKey(column.Key);
                _getNode.SetFocusedEntity(gridCellEntity);
            }
            catch (Exception exc)
            {
                LogException("[DynamicNodeGridManager][_theGridManagerInstance_CurrentCellChanged]", exc);
            }
        }

        /// <summary>
        /// The node's selection is replaced as a whole by the entities behind the selected rows.
        /// This handler has no try/catch, so any exception goes back to the grid manager.
        /// </summary>
        private void TheGridManagerInstanceSelectedRowsChanged(List<GridEXRow> selectedRows)
        {
            var selectedEntities = DynamicGridUtility.GetEntitiesFromRows(selectedRows);
            _getNode.GetGridStatus.SelectedItems = selectedEntities;
        }

        /// <summary>
        /// Validates an edit before the grid commits it. A FormalCheckRequired subscriber is
        /// required, and an exception is thrown without one. The subscriber's return value goes
        /// back to the grid manager unchanged, and errorDescription comes from the returned
        /// ValidityItem, or is null when none is returned.
        /// </summary>
        private bool TheGridManagerInstanceCellUpdating(
            GridCellEntity nttColumn, object value, out string errorDescription)
        {
            if (_formalCheckRequired == null)
            {
                throw new Exception("");
            }

            // A null value is replaced by an empty string, so the check always receives a non-null
            // value.
            if (value == null)
            {
                value = string.Empty;
            }

            ValidityItem validityItem;
            // The last argument is false here. UpdateDynamicEntityColumnValue calls the same
            // delegate with true after the value has been stored, so the flag tells the pre-commit
            // check from the post-commit one.
            var result = _formalCheckRequired(nttColumn, value, out validityItem, false);
            errorDescription = validityItem == null ? null : validityItem.ItemValidityDescription;

            return result;
        }

        /// <summary>
        /// Shows the description and comment of the column the user is on in the help panel. Draw
        /// shows the ones of the whole entity model instead. A sender that is not a GridEXColumn is
        /// ignored.
        /// </summary>
        private void TheGridManagerInstanceCommentPanelChanged(object sender, EventArgs e)
        {
            if (!(sender is GridEXColumn))
            {
                return;
            }

            var col = sender as GridEXColumn;
            // The column model is looked up by the grid column's key in the current node's entity
            // model.
            var columnModel = _getNode.EntityModel.GetColumnModel(col.Key);
            var description = columnModel.GetDescription();
            var comment = columnModel.GetComment();
            _grid.SetComments(description, comment);
        }

        //*************************************************************************************
        //
        // Method used to handle the double click event 
        // on dynamic node cell
        //*************************************************************************************
        private void TheGridManagerInstanceCellDoubleClicked(GridEntity row, GridCellEntity cell)
        {
            try
            {
                // A disabled cell ignores the double click, so its value cannot change this way.
                if (!cell.Enabled)
                {
                    return;
                }

                // The cell's value is changed in the model. ManagePropertyModification then raises
                // the modification, save (ModifyXml) and project-modified notifications, and only
                // afterwards is the grid refreshed to show the new value.
                cell.IncrementValue();
                ManagePropertyModification(row, cell);
                _theGridManagerInstance.Refresh();
            }
            catch (Exception exc)
            {
                LogException("[DynamicNodeGridManager][_theGridManagerInstance_CellDoubleClicked]", exc);
            }
        }

        //*************************************************************************************
        //
        // Called when a grid cell has been updated
        //*************************************************************************************
        private void TheGridManagerInstanceCellUpdated(string columnKey, GridEntity ntt, string value)
        {
            try
            {
                // All work is done in UpdateDynamicEntityColumnValue; this wrapper only makes sure
                // failures are logged instead of reaching the grid.
                UpdateDynamicEntityColumnValue(ntt, columnKey, value);
            }
            catch (Exception exc)
            {
                LogException("[DynamicNodeGridManager][_theGridManagerInstance_CellUpdated]", exc);
            }
        }

        //*************************************************************************************
        //
        // Called when a grid column has been resized
        //*************************************************************************************
        private void TheGridManagerInstanceColumnResized(object sender, EventArgs e)
        {
            // Any single column resize copies the widths of all model columns from the grid back
            // into the node's entity model.
            SaveColumnWidth();
        }

        /// <summary>
        /// Recomputes column widths when the grid is resized. _getNode is null until the first
        /// Draw, and then nothing is done.
        /// </summary>
        private void TheGridManagerInstanceGridSizeChanged(object sender, EventArgs e)
        {
            if (_getNode == null)
            {
                return;
            }
            _theGridManagerInstance.CalculateColumnWidth(_getNode.EntityModel);
        }

        /// <summary>
        /// Lets a subscriber supply a cell value, typically through its own UI. Nothing happens
        /// when there is no subscriber, when the row has no GridEntity, or when the delegate
        /// returns false. On success the stored value and the displayed text are kept apart:
        /// retValue goes to the model and retText to the grid cell.
        /// </summary>
        private void TheGridManagerInstancePluginCallRequired(GridEXRow currentRow, GridEXColumn currentColumn)
        {
            // Get a reference to the function to call
            if (_pluginCallRequired == null)
            {
                return;
            }

            GridEntity gridEntity;
            if (!currentRow.TryGetGridEntity(out gridEntity))
            {
                return;
            }

            var gridCellEntityPlugin = gridEntity.GetEntityByKey(currentColumn.Key);
            string retValue;
            string retText;
            if (!_pluginCallRequired(gridCellEntityPlugin, out retValue, out retText))
            {
                return;
            }

            // The model cell gets the raw value, while the grid cell below shows retText, which
            // can differ from it.
            gridCellEntityPlugin.Value = retValue;
            // Aggiorno la cella del grid dopo il salvataggio in projectobject
            currentRow.Cells[currentColumn.Index].Text = retText;

            // Ensure the changes are reflected in the grid

            var node = _getNode.GetEntity(gridEntity.Id);
            // The node's own entity with the same id is updated by column key. That entity and the
            // cell returned for it, not the row's GridEntity, are passed on to
            // ManagePropertyModification.
            var updatedCell = node.UpdateCellValueByColumnKey(gridCellEntityPlugin.Key, gridCellEntityPlugin.Value);

            // Update the status
            ManagePropertyModification(node, updatedCell);
        }

        /// <summary>
        /// The grid manager reports whether the selected rows can move up or down. These flags set
        /// the two move buttons directly, and then the full button state is recomputed from the
        /// node.
        /// </summary>
        private void TheGridManagerInstanceArrowEnabledChanged(bool enableUp, bool enableDown)
        {
            _theItemManagerInstance.SetMoveUpButtonEnabling(enableUp);
            _theItemManagerInstance.SetMoveDownButtonEnabling(enableDown);
            SetButtonsEnabled();
        }

        #endregion
        #region Methods private TabManager-related

        //*************************************************************************************
        //
        // Manages the index changed event from tab manager
        //*************************************************************************************
        private void TheTabManagerInstanceSelectedIndexChanged(object sender, PageManagerEventArgs e)
        {
            // This is required to be able to draw the record from node
            _getNode.SetSelectedPage(e.SelectedId);
            // e.SelectedId is a page id, not a tab index. Only the grid is redrawn; the tab strip,
            // the comment panel and the buttons are left unchanged.
            _theGridManagerInstance.Draw(_getNode);
        }

        private void TheTabManagerInstancePageMoved(TabStripTabMovedEventArgs e)
        {
            // The node's page order follows the tab drag using the old and new tab positions. The
            // change is then saved and the project is marked modified.
            _getNode.ChangeTabPageIndex(e.OldIndex, e.NewIndex);
            SetButtonsEnabled();

            RaiseEvents(true, true);
        }

        #endregion
        #region Methods private ItemManager-related

        //*************************************************************************************
        //
        // Remove an item in grid
        //*************************************************************************************
        private void TheItemManagerInstanceRemoveClick(object sender, EventArgs e)
        {
            // Removes only the selected rows after asking the user; RemoveItems(true) below
            // removes every entity in scope.
            RemoveItems(false);
        }

        private void TheItemManagerInstanceRemoveAllClick(object sender, EventArgs e)
        {
            RemoveItems(true);
        }

        //*************************************************************************************
        //
        // Add an item in grid
        //*************************************************************************************
        private void TheItemManagerInstanceAddItemClick(object sender, EventArgs e)
        {
            // Adds one entity. It resolves the target page, has a subscriber create the entity,
            // moves selection and focus to it, saves it, runs the external and templated add
            // events, reports the new count, and finally marks the project modified.
            try
            {
                // Get current tab page id
                int? newEntityIdPage = null;
                // The page id is only set when the node manages tab pages; otherwise null is
                // passed to the creation delegate.
                if (_getNode.ManageTabPages())
                {
                    // The selected tab index is turned into a page id through the node's position
                    // map, and only the page's Id is used further on.
                    var pageId = _getNode.GetPageIdFromIndex(_theTabManagerInstance.SelectedPageIndex);
                    var tabPage = _getNode.GetTabPage(pageId);

                    newEntityIdPage = tabPage.Id;
                }


                // Create an entity, adding it to the page and saving if necessary
                GridEntity newEntity = null;
                if (_gridEntityCreationRequested != null)
                {
                    // The subscriber receives the node, true and the page id, and returns the
                    // created entity. Without a subscriber newEntity stays null.
                    newEntity = _gridEntityCreationRequested(_getNode, true, newEntityIdPage);
                }

                // Set selected pointer and entity
                _getNode.ResetSelectedEntities();
                // Focus moves to the same column on the new entity. If the focused cell was in
                // column key K of some row, it ends up on column K of the added row.
                // ResetSelectedEntities above does not clear the focused entity, which is why it
                // can still be read here.
                var gridCellEntity = _getNode.GetFocusedEntity();
                if (gridCellEntity != null)
                {
                    var newGridCellEntity = newEntity.GetEntityByKey(gridCellEntity.Key);
                    _getNode.SetFocusedEntity(newGridCellEntity);
                }

                // After the reset above, the new entity is the only selected one.
                _getNode.AddSelectedEntity(newEntity);

                if (_gridEntityAdded != null)
                {
                    _gridEntityAdded(_getNode, newEntity);
                }

                // The save notification (AddXml with the new entity) is sent before the
                // external-entity and templated-node handlers run.
                RaiseSaveDynamicNode(WriteDynAction.AddXml, newEntity);
                if (_addItemToExternalEntity != null)
                {
                    // The external-entity delegate runs only if the node defines an
                    // OnAddOrRemoveItem event. The templated one below needs OnAddItem and gets
                    // the new id as a string.
                    var nodeEvent = _getNode.GetEventByType(EventType.OnAddOrRemoveItem);
                    if (nodeEvent != null)
                    {
                        _addItemToExternalEntity(_getNode, nodeEvent, newEntity);
                    }
                }

                // raise counter change event
                ReportCountChanged(true);
                if (_templatedNodeAddRequested != null)
                {
                    var nodeEvent = _getNode.GetEventByType(EventType.OnAddItem);
                    if (nodeEvent != null)
                    {
                        _templatedNodeAddRequested(_getNode, nodeEvent, newEntity.Id.ToString());
                    }
                }
                // Project-modified is raised last, after the save, the count report and the
                // cascaded events.
                RaiseProjectModified();
            }
            catch (Exception exc)
            {
                // A BTException is passed on as it is; any other exception is wrapped with a
                // message. Failed add operations go to the log-and-collect delegate, not to plain
                // LogException.
                BTException newExc = exc is BTException ? exc as BTException : new BTException("Unable to create the item", exc);
                LogAndCollectException(newExc, "[DynamicNodeGridManager][TheItemManagerInstanceAddItemClick]");
            }
        }
        //*************************************************************************************
        //
        // Manages the rename page click event
        //*************************************************************************************
        private void TheItemManagerInstanceRenamePageClick(object sender, EventArgs e)
        {
            // The page behind the selected tab is resolved through the node's index-to-id map; if
            // no page is found, nothing happens.
            var pageId = _getNode.GetPageIdFromIndex(_theTabManagerInstance.SelectedPageIndex);
            var page = _getNode.GetTabPage(pageId);
            if (page == null)
            {
                return;
            }

            var pageNameForm = new PageNameForm(page.Name);
            // The dialog is modal. Only Cancel aborts; any other result applies the entered name.
            pageNameForm.ShowDialog();
            if (pageNameForm.DialogResult == DialogResult.Cancel)
            {
                return;
            }

            // Set the page name, update the gui and send required events
            page.Name = pageNameForm.PageName;
            RaiseEvents(true, true);
        }

        /// <summary>
        /// Removes the selected page together with all of its entities, without asking for
        /// confirmation. Afterwards the node picks a new selected page if it needs one, the change
        /// is saved, the project is marked modified, the new count is reported, and the tab strip
        /// is repainted.
        /// </summary>
        private void TheItemManagerInstanceRemovePageClick(object sender, EventArgs e)
        {
            // Get current page id
            var pageIndex = _theTabManagerInstance.SelectedPageIndex;
            var pageId = _getNode.GetPageIdFromIndex(pageIndex);
            var page = _getNode.GetTabPage(pageId);

            if (page == null)
            {
                return;
            }

            // The page is removed before its entities. Both removals use the page id resolved
            // above, so the removal of the tab does not change which entities are deleted.
            _getNode.RemoveTabPage(pageId);
            _getNode.RemoveAllEntitiesOfPage(pageId);
            // The selected page is cleared first so that SetSelectedTabPageIfNecessary can choose
            // a replacement among the remaining pages.
            _getNode.ResetSelectedPage();
            _getNode.SetSelectedTabPageIfNecessary();
            // Save
            RaiseEvents(true, true);
            ReportCountChanged(true);

            _theTabManagerInstance.Invalidate();

        }

        private void TheItemManagerInstanceMoveUpClick(object sender, EventArgs e)
        {
            // Up and down share MoveRows; only the direction flag differs.
            MoveRows(RowMoveDirection.Up);
        }

        //*************************************************************************************
        //
        // Move down the node
        //*************************************************************************************
        private void TheItemManagerInstanceMoveDownClick(object sender, EventArgs e)
        {
            MoveRows(RowMoveDirection.Down);
        }

        //*************************************************************************************
        //
        // Add a new tab page
        //*************************************************************************************
        private void TheItemManagerInstanceAddPageClick(object sender, EventArgs e)
        {
            try
            {
                // Name, order and id of the new page all come from the node, so they follow its
                // own numbering.
                var name = _getNode.GetNextPageName();
                var order = _getNode.GetNextTabOrder();

                var nextTab = new PMTabPage(_getNode.GetNextTabId(), name, order);
                // The new page is made the selected one before it is added to the node.
                _getNode.SetSelectedPage(nextTab);
                _getNode.AddTabPage(nextTab);
                RaiseEvents(true, true);
            }
            catch (Exception exc)
            {
                BTException newExc = exc is BTException ? exc as BTException : new BTException("Unable to add the page", exc);
                LogAndCollectException(newExc, "[DynamicNodeGridManager][TheItemManagerInstanceAddPageClick]");
            }
        }

        #endregion
        #region Methods private CommonControl-related

        //*************************************************************************************
        //
        // Assigns all the event handlers for this class
        //*************************************************************************************
        private void AssignEventHandler()
        {
            // Wires eleven grid-manager events, eight item-manager events and two tab-manager
            // events to this instance's handlers. Because these handlers are instance methods,
            // each sub-manager holds a reference to this object until they are removed again.
            if (_theGridManagerInstance != null)
            {
                _theGridManagerInstance.ArrowEnabledChanged +=
                    TheGridManagerInstanceArrowEnabledChanged;

                _theGridManagerInstance.PluginCallRequired +=
                    TheGridManagerInstancePluginCallRequired;

                _theGridManagerInstance.CellUpdated +=
                    TheGridManagerInstanceCellUpdated;

                _theGridManagerInstance.CellDoubleClicked +=
                    TheGridManagerInstanceCellDoubleClicked;

                _theGridManagerInstance.CommentPanelChanged +=
                    TheGridManagerInstanceCommentPanelChanged;

                _theGridManagerInstance.GridSizeChanged +=
                    TheGridManagerInstanceGridSizeChanged;

                _theGridManagerInstance.ColumnResized +=
                    TheGridManagerInstanceColumnResized;

                // CellUpdating returns a value, so the grid manager receives the result of
                // TheGridManagerInstanceCellUpdating as its validation result.
                _theGridManagerInstance.CellUpdating +=
                    TheGridManagerInstanceCellUpdating;

                _theGridManagerInstance.SelectedRowsChanged +=
                    TheGridManagerInstanceSelectedRowsChanged;

                _theGridManagerInstance.CurrentCellChanged +=
                    TheGridManagerInstanceCurrentCellChanged;

                _theGridManagerInstance.LogExceptionRequired +=
                    TheGridManagerInstanceLogExceptionRequired;
            }

            if (_theItemManagerInstance != null)
            {
                _theItemManagerInstance.AddItemClick +=
                    TheItemManagerInstanceAddItemClick;

                _theItemManagerInstance.AddPageClick +=
                    TheItemManagerInstanceAddPageClick;

                _theItemManagerInstance.MoveDownClick +=
                    TheItemManagerInstanceMoveDownClick;

                _theItemManagerInstance.MoveUpClick +=
                    TheItemManagerInstanceMoveUpClick;

                _theItemManagerInstance.RemoveClick +=
                    TheItemManagerInstanceRemoveClick;

                _theItemManagerInstance.RemoveAllClick +=
                    TheItemManagerInstanceRemoveAllClick;

                _theItemManagerInstance.RemovePageClick +=
                    TheItemManagerInstanceRemovePageClick;

                _theItemManagerInstance.RenamePageClick +=
                    TheItemManagerInstanceRenamePageClick;
            }

            if (_theTabManagerInstance != null)
            {
                _theTabManagerInstance.PageMoved +=
                    TheTabManagerInstancePageMoved;

                _theTabManagerInstance.SelectedIndexChanged +=
                    TheTabManagerInstanceSelectedIndexChanged;
            }
        }


        //*************************************************************************************
        //
        // Unassigns all the event handlers for this class
        //*************************************************************************************
        private void UnssignEventHandler()
        {
            // Detaches the handlers from each sub-manager that is still set. Dispose calls it
            // before it nulls the manager fields.
            if (_theGridManagerInstance != null)
            {
                _theGridManagerInstance.ArrowEnabledChanged -=
                    TheGridManagerInstanceArrowEnabledChanged;

                _theGridManagerInstance.PluginCallRequired -=
                    TheGridManagerInstancePluginCallRequired;

                _theGridManagerInstance.CellUpdated -=
                    TheGridManagerInstanceCellUpdated;

                _theGridManagerInstance.CellDoubleClicked -=
                    TheGridManagerInstanceCellDoubleClicked;

                _theGridManagerInstance.CommentPanelChanged -=
                    TheGridManagerInstanceCommentPanelChanged;

                _theGridManagerInstance.GridSizeChanged -=
                    TheGridManagerInstanceGridSizeChanged;

                _theGridManagerInstance.ColumnResized -=
                    TheGridManagerInstanceColumnResized;

                _theGridManagerInstance.SelectedRowsChanged -=
                    TheGridManagerInstanceSelectedRowsChanged;

                _theGridManagerInstance.CurrentCellChanged -=
                    TheGridManagerInstanceCurrentCellChanged;

                _theGridManagerInstance.LogExceptionRequired -=
                    TheGridManagerInstanceLogExceptionRequired;
            }

            if (_theItemManagerInstance != null)
            {
                _theItemManagerInstance.AddItemClick -=
                    TheItemManagerInstanceAddItemClick;

                _theItemManagerInstance.AddPageClick -=
                    TheItemManagerInstanceAddPageClick;

                _theItemManagerInstance.MoveDownClick -=
                    TheItemManagerInstanceMoveDownClick;

                _theItemManagerInstance.MoveUpClick -=
                    TheItemManagerInstanceMoveUpClick;

                _theItemManagerInstance.RemoveClick -=
                    TheItemManagerInstanceRemoveClick;

                _theItemManagerInstance.RemoveAllClick -=
                    TheItemManagerInstanceRemoveAllClick;

                _theItemManagerInstance.RemovePageClick -=
                    TheItemManagerInstanceRemovePageClick;

                _theItemManagerInstance.RenamePageClick -=
                    TheItemManagerInstanceRenamePageClick;
            }

            if (_theTabManagerInstance != null)
            {
                _theTabManagerInstance.PageMoved -=
                    TheTabManagerInstancePageMoved;

                _theTabManagerInstance.SelectedIndexChanged -=
                    TheTabManagerInstanceSelectedIndexChanged;
            }
        }

        /// <summary>
        /// Shows a modal Yes/No box with the exclamation icon and returns true only when the user
        /// picks Yes.
        /// </summary>
        private static bool AskConfirmToUser(string message, string caption)
        {
            DialogResult dr = MessageBox.Show(
                message,
                caption,
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Exclamation);

            return dr == DialogResult.Yes;
        }
        #endregion
        #region Methods private Operation-special

        /// <summary>
        /// Removes entities after asking the user to confirm. The ids are collected before removal,
        /// then the node removes them and the templated and linked cascades run. The next selection
        /// is chosen, the removal is announced, and finally project-modified and the new count
        /// follow. Unlike adding an item, RaiseEvents(true, false) does not call the save delegate
        /// here.
        /// </summary>
        private void RemoveItems(bool removeAll)
        {
            try
            {
                // The confirmation text key depends on whether all items or only the selected ones
                // will be removed; answering No leaves everything unchanged.
                var locString =
                    Localize.GetString(removeAll ? "GalviVex.ConfirmDeleteAllItems" : "GalviVex.ConfirmDeleteItems");
                if (!AskConfirmToUser(locString, BELVENEXAttributes.ApplicationName))
                {
                    return;
                }

                // Create a list with all the row id to remove
                var listIdToRemove = GetSelectedEntityIds(removeAll);

                // Remove entities (this will automatically call the set count)
                _getNode.RemoveEntities(listIdToRemove);

                // Handle any event required for template pages
                if (_templatedNodeRemovedRequested != null)
                {
                    // attingo all'eventuale eventuale cascata di eventi per nodi templati
                    NodeEvent nodeEvent = _getNode.GetEventByType(EventType.OnRemoveItem);
                    if (nodeEvent != null)
                    {
                        // Templated-node cascades run only when the node defines an OnRemoveItem
                        // event, and they receive the full list of removed ids.
                        _templatedNodeRemovedRequested(
                            _getNode,
                            nodeEvent,
                            listIdToRemove);
                    }
                }

                // Handle the linked remove event (used for regulation)
                if (_linkedNodeRemoveRequested != null)
                {
                    NodeEvent nodeEvent = _getNode.GetEventByType(EventType.OnAddOrRemoveItem);
                    if (nodeEvent != null)
                    {
                        // The linked delegate uses the same OnAddOrRemoveItem event type that the
                        // add path passes to AddItemToExternalEntity.
                        _linkedNodeRemoveRequested(
                            _getNode,
                            nodeEvent,
                            listIdToRemove);
                    }
                }

                string previouslySelectedKey = null;
                // Determine the next entity id to select
                int nextEntity2Select = -1;
                var modelHasBeenSet = false;
                // Only a partial removal tries to keep a selection. The focused column key is
                // remembered, and the node proposes the entity to select next from the removed
                // ids.
                if (!removeAll)
                {
                    var focusEntity = _getNode.GetFocusedEntity();
                    modelHasBeenSet = focusEntity != null;
                    if (modelHasBeenSet)
                    {
                        previouslySelectedKey = focusEntity.Key;
                    }
                    nextEntity2Select = _getNode.GetNextSelectedEntityOnRemove(listIdToRemove);
                }

                // Reset focused and selected entity pointers
                _getNode.ResetSelectedEntities();
                _getNode.ResetFocusedEntity();

                // select next entity 
                if (!removeAll && nextEntity2Select > 0)
                {
                    var nextEntity = _getNode.GetEntity(nextEntity2Select);
                    if (nextEntity != null)
                    {
                        _getNode.AddSelectedEntity(nextEntity);
                        if (modelHasBeenSet)
                        {
                            // Focus returns to the same column key on the newly selected entity,
                            // so the cursor stays in the column the user was editing.
                            _getNode.SetFocusedEntity(nextEntity.GetEntityByKey(previouslySelectedKey));
                        }
                    }
                }
                // disable buttons
                SetButtonsEnabled();

                // Raise events
                RaiseEntitiesRemoved(listIdToRemove);
                // Project-modified is raised without a save. The entities-removed notification
                // above carries the ids instead.
                RaiseEvents(true, false);
                // raise counter change event
                ReportCountChanged(true);
            }
            catch (Exception exc)
            {
                BTException newExc = exc is BTException ? exc as BTException : new BTException("Unable to remove items", exc);
                LogAndCollectException(newExc, "[DynamicNodeGridManager][RemoveItems]");
            }

        }
        //*************************************************************************************
        //
        // Save newly calculated column width  into page model
        //*************************************************************************************
        private void SaveColumnWidth()
        {
            // For every column model of the node, the width is read from the grid by its key and
            // written into the model, so the next Draw can apply it again.
            _getNode.EntityModel.ColumnList.ForEach(columnModel =>
            {
                columnModel.ColumnWidth = _theGridManagerInstance.GetColumnWidth(columnModel.Key);
            });
        }

        /// <summary>
        /// Chooses the ids to remove. With removeAll and tab pages, only the current page's
        /// entities are taken; with removeAll and no tab pages, every entity of the node is taken.
        /// Otherwise the ids come from the selected grid rows, and rows for which
        /// TryGetGridEntityId fails are skipped; for example, three selected rows of which one has
        /// no id give two ids.
        /// </summary>
        private List<int> GetSelectedEntityIds(bool removeAll)
        {
            if (removeAll)
            {
                if (_getNode.ManageTabPages())
                {
                    var pageId = _getNode.GetPageIdFromIndex(_theTabManagerInstance.SelectedPageIndex);
                    return _getNode.GetAllEntityIdsInPage(pageId);
                }
                else
                {
                    return _getNode.GetEntityIds();
                }

            }

            var idsToRemove = new List<int>();
            foreach (var selectedRow in _theGridManagerInstance.GetSelectedRows())
            {
                int entityId;
                if (selectedRow.TryGetGridEntityId(out entityId))
                {
                    idsToRemove.Add(entityId);
                }
            }

            return idsToRemove;
        }

        //**********************************************************************************
        //
        // Rows and cell here are model objects
        //**********************************************************************************
        private void ManagePropertyModification(GridEntity row, GridCellEntity col)
        {
            // Cell edits, double clicks and plugin results all take this path, with raiseEvents
            // set to true.
            ManagePropertyModification(row, col, true);
        }

        /// <summary>
        /// Manages the modification of a cell or the addition of a row
        /// </summary>
        /// <param name="row">entity</param>
        /// <param name="column">cell</param>
        /// <param name="raiseEvents">if true, I've to raise the modified event (used when loading vars from planProperties window)</param>
        private void ManagePropertyModification(GridEntity row, GridCellEntity column, bool raiseEvents)
        {
            // Handle the events (i.e. the cascading effects that "On modification" have)
            var nodeEvents = _getNode.GetModificationNodeEvents();

            if (_propertyModified != null)
            {
                if (raiseEvents)
                {
                    _propertyModified(_getNode, column, nodeEvents);
                }
            }
            RaiseEvents(true, true, WriteDynAction.ModifyXml, row);
        }

        //*************************************************************************************
        //
        // Set the item manager buttons status
        //*************************************************************************************
        private void SetButtonsEnabled()
        {
            try
            {
                // The item manager decides each button's state from the node and from whether the
                // grid has a selected row. A failure here is logged so the calling handler can go
                // on.
                _theItemManagerInstance.SetButtonsEnabled(
                    _getNode,
                    _theGridManagerInstance.IsARowSelected());
            }
            catch (Exception exc)
            {
                LogException("[DynamicNodeGridManager][SetButtonsEnabled]", exc);
            }
        }

        #endregion
        #region Methods private Events-special

        private void RaiseEvents(bool raiseProjectModified, bool raiseSaveDynamicNode)
        {
            // The short form sends the save with WriteDynAction.NotSpecified and no entity.
            RaiseEvents(raiseProjectModified, raiseSaveDynamicNode, WriteDynAction.NotSpecified, null);
        }

        private void RaiseEvents(
            bool raiseProjectModified, bool raiseSaveDynamicNode, WriteDynAction writeDynAction, GridEntity ntt)
        {
            // The save notification always comes before project-modified, so subscribers to
            // project-modified see data that has already been saved.
            if (raiseSaveDynamicNode)
            {
                RaiseSaveDynamicNode(writeDynAction, ntt);
            }

            if (raiseProjectModified)
            {
                RaiseProjectModified();
            }
        }

        private void RaiseProjectModified()
        {
            if (_projectModified != null)
            {
                // Raised with this instance as the sender and null as the event arguments.
                _projectModified(this, null);
            }
        }

        /// <summary>
        /// Raise the event that notifies the removal of entities from the grid
        /// </summary>
        /// <param name="removedIds">ids of the removed entities</param>
        private void RaiseEntitiesRemoved(List<int> removedIds)
        {
            if (_entitiesRemoved != null)
            {
                _entitiesRemoved(_getNode, removedIds);
            }
        }

        private void RaiseSaveDynamicNode(WriteDynAction writeDynAction, GridEntity ntt)
        {
            if (_saveDynamicNode != null)
            {
                _saveDynamicNode(_getNode, writeDynAction, ntt);
            }
        }

        /// <summary>
        /// Reports the node's Nid, its current entity count as returned by the node, and the
        /// modified flag. Adding items, removing items and removing a page all pass true.
        /// </summary>
        private void ReportCountChanged(bool isModified)
        {
            if (_dynamicNodeCountChanged != null)
            {
                _dynamicNodeCountChanged(_getNode.Nid, _getNode.GetNumberOfEntities(), isModified);
            }
        }
        #endregion
        #region Methods private Moving

        //*************************************************************************************
        //
        // Manages the up and down click actions
        //*************************************************************************************
        private void MoveRows(RowMoveDirection direction)
        {
            try
            {
                // Rows are put in ascending order of position for a move up. For a move down,
                // OrderByDescending sorts them again from scratch, highest position first. For
                // example, rows at positions 2 and 3 moved down give ids in the order 3, 2, so the
                // row nearest the destination comes first in the list.
                var orderedRows = _theGridManagerInstance.GetSelectedRows().OrderBy(r => r.Position);
                if (direction == RowMoveDirection.Down)
                {
                    orderedRows = orderedRows.OrderByDescending(r => r.Position);
                }

                var movingRows = new List<int>();
                orderedRows.ToList().ForEach(row =>
                {
                    GridEntity gridEntity;
                    // Rows without a GridEntity are left out, so movingRows can hold fewer ids
                    // than there are selected rows.
                    if (!row.TryGetGridEntity(out gridEntity))
                    {
                        return;
                    }
                    movingRows.Add(gridEntity.Id);
                });

                // The node reorders its entities using this id order and the direction flag; the
                // grid is then redrawn from the node, not changed row by row.
                _getNode.SwitchEntitiesOrder(movingRows, direction == RowMoveDirection.Down);

                // Refresh and select rows
                _theGridManagerInstance.Draw(_getNode);

                RaiseEvents(true, true);
            }
            catch (Exception exc)
            {
                BTException newExc = exc is BTException ? exc as BTException : new BTException("Unable to move the row", exc);
                LogAndCollectException(newExc, "[DynamicNodeGridManager][MoveRows]");
            }
        }
        #endregion

        #region Methods private Grid

        /// <summary>
        /// Stores an edited value in the model and keeps the related state consistent. The cell is
        /// updated by column key. A cell that is part of a calculated value makes the entity
        /// recompute that value. A post-commit formal check sets the cell's FormalValidity. Then
        /// the modification notifications run and the grid is refreshed.
        /// </summary>
        private void UpdateDynamicEntityColumnValue(GridEntity ntt, string key, string value)
        {
            // aggiorno l'entity e
            var gridCell = ntt.UpdateCellValueByColumnKey(key, value);

            // se è una cella calcolata, devo aggiornare tutte le parti!!!
            if (gridCell.IsPartOf)
            {
                // Whether the cell belongs to a calculated value is read from the cell returned by
                // the update, so the recompute always uses the new value.
                ntt.SetCalculatedCellValue(gridCell);
            }

            // Do manual formal check if needed
            if (_formalCheckRequired != null)
            {
                ValidityItem validityItem;
                // Here the check's bool result is ignored; only the ValidityItem is kept on the
                // cell. Without a subscriber, FormalValidity is left as it was.
                _formalCheckRequired(gridCell, value, out validityItem, true);
                gridCell.FormalValidity = validityItem;
            }

            ManagePropertyModification(ntt, gridCell);
            _theGridManagerInstance.Refresh();
        }
        #endregion

        /// <summary>
        /// Used for grid and UI handler failures. Failed user operations (add item, add page,
        /// remove, move) use LogAndCollectException with a BTException instead.
        /// </summary>
        private void LogException(string sourceDescription, Exception ex)
        {
            if (_logExceptionRequired != null)
            {
                _logExceptionRequired(this, sourceDescription, ex);
            }
        }

        #region Methods private Logging

        /// <summary>
        /// Uses a separate delegate from LogException, so subscribers can handle failed user
        /// operations differently from UI glitches.
        /// </summary>
        private void LogAndCollectException(Exception ex, string sourceDescription)
        {
            if (_logAndCollectExceptionRequired != null)
            {
                _logAndCollectExceptionRequired(this, sourceDescription, ex);
            }
        }

        #endregion

        #region Methods private GUI

        private void SetItemManagerVisible(bool visible)
        {
            // Shows or hides the whole item manager, not single buttons.
            _theItemManagerInstance.SetVisible(visible);
        }

        private void SetItemManagerButtonsVisibility(bool visible)
        {
            // Hides or shows five buttons. The rename-page, remove-page and remove-all buttons are
            // not touched here.
            _theItemManagerInstance.SetAddButtonVisibility(visible);
            _theItemManagerInstance.SetAddPageButtonVisibility(visible);
            _theItemManagerInstance.SetMoveDownButtonVisibility(visible);
            _theItemManagerInstance.SetMoveUpButtonVisibility(visible);
            _theItemManagerInstance.SetRemoveButtonVisibility(visible);
        }


        #endregion
        #region Methods public

        public bool GetInvokeRequired()
        {
            // True if the container or any of the three sub-managers is owned by another thread;
            // callers then have to marshal their calls to the UI thread before touching this
            // panel.
            return _grid.InvokeRequired ||
                   _theGridManagerInstance.GetInvokeRequired() ||
                   _theItemManagerInstance.GetInvokeRequired() ||
                   _theTabManagerInstance.GetInvokeRequired();
        }
        #endregion

        #region Events
        internal event SaveDynamicNodeCallback SaveDynamicNode
        {
            // Each event stores its handlers in a private delegate field through explicit
            // accessors, so the class can test the field for null and call it directly. Several
            // subscribers are combined into one multicast delegate.
            add { _saveDynamicNode += value; }
            remove { _saveDynamicNode -= value; }
        }

        internal event DynamicNodeCountChangedEventHandlerCallback DynamicNodeCountChanged
        {
            add { _dynamicNodeCountChanged += value; }
            remove { _dynamicNodeCountChanged -= value; }
        }

        internal event EventHandler ProjectModified
        {
            add { _projectModified += value; }
            remove { _projectModified -= value; }
        }

        internal event GridEntityAddedCallback GridEntityAdded
        {
            add { _gridEntityAdded += value; }
            remove { _gridEntityAdded -= value; }
        }
        internal event PropertyModifiedCallback PropertyModified
        {
            add { _propertyModified += value; }
            remove { _propertyModified -= value; }
        }
        /// <summary>
        /// With several subscribers, a multicast call returns the result and out values of the last
        /// handler invoked, so only that handler's verdict reaches the grid.
        /// </summary>
        internal event FormalCheckRequiredCallback FormalCheckRequired
        {
            add { _formalCheckRequired += value; }
            remove { _formalCheckRequired -= value; }
        }
        internal event LogExceptionRequiredEventHandler LogExceptionRequired
        {
            add { _logExceptionRequired += value; }
            remove { _logExceptionRequired -= value; }
        }
        internal event TemplatedNodeAddRequestedCallback TemplatedNodeAddRequested
        {
            add { _templatedNodeAddRequested += value; }
            remove { _templatedNodeAddRequested -= value; }
        }
        internal event TemplatedNodeRemovedRequestedCallback TemplatedNodeRemovedRequested
        {
            add { _templatedNodeRemovedRequested += value; }
            remove { _templatedNodeRemovedRequested -= value; }
        }
        internal event PluginCallRequiredCallback PluginCallRequired
        {
            add { _pluginCallRequired += value; }
            remove { _pluginCallRequired -= value; }
        }
        internal event AddItemToExternalEntityCallback AddItemToExternalEntity
        {
            add { _addItemToExternalEntity += value; }
            remove { _addItemToExternalEntity -= value; }
        }
        internal event LinkedNodeRemoveRequestedCallback LinkedNodeRemoveRequested
        {
            add { _linkedNodeRemoveRequested += value; }
            remove { _linkedNodeRemoveRequested -= value; }
        }
        internal event EntitiesRemovedCallback EntitiesRemoved
        {
            add { _entitiesRemoved += value; }
            remove { _entitiesRemoved -= value; }
        }
        internal event GridEntityCreationRequestedCallback GridEntityCreationRequested
        {
            add { _gridEntityCreationRequested += value; }
            remove { _gridEntityCreationRequested -= value; }
        }
        internal event LogExceptionRequiredEventHandler LogAndCollectExceptionRequired
        {
            add { _logAndCollectExceptionRequired += value; }
            remove { _logAndCollectExceptionRequired -= value; }
        }
        #endregion
        #region Members
        #region Events version

        /// <summary>
        /// Each field stays null until something subscribes. Every call site checks for null first,
        /// except CellUpdating, which throws without a FormalCheckRequired subscriber.
        /// </summary>
        SaveDynamicNodeCallback _saveDynamicNode;
        DynamicNodeCountChangedEventHandlerCallback _dynamicNodeCountChanged;
        EventHandler _projectModified;
        GridEntityAddedCallback _gridEntityAdded;
        PropertyModifiedCallback _propertyModified;
        FormalCheckRequiredCallback _formalCheckRequired;
        LogExceptionRequiredEventHandler _logExceptionRequired;
        TemplatedNodeAddRequestedCallback _templatedNodeAddRequested;
        TemplatedNodeRemovedRequestedCallback _templatedNodeRemovedRequested;
        PluginCallRequiredCallback _pluginCallRequired;
        AddItemToExternalEntityCallback _addItemToExternalEntity;
        LinkedNodeRemoveRequestedCallback _linkedNodeRemoveRequested;
        EntitiesRemovedCallback _entitiesRemoved;
        GridEntityCreationRequestedCallback _gridEntityCreationRequested;
        LogExceptionRequiredEventHandler _logAndCollectExceptionRequired;
        #endregion

        #region Managers
        /// <summary>
        /// Created in the constructor and set to null by Dispose. The null checks in ChangeLanguage
        /// and in the wiring methods rely on that.
        /// </summary>
        private ItemManagerManager _theItemManagerInstance;
        private TabManager _theTabManagerInstance;
        private PMGridManager _theGridManagerInstance;
        #endregion

        #region Generic members
        /// <summary>
        /// Set only by Draw. It is the node that every handler reads and changes.
        /// </summary>
        private DynamicNode _getNode;
        /// <summary>
        /// The container this class owns: it is returned by GetControl and disposed by Dispose.
        /// </summary>
        private DynamicNodeGrid _grid;
        #endregion
        #endregion

    }
}
