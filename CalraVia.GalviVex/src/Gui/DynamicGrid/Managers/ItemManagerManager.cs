/*
 * Builds a row of eight buttons under a grid and passes each click on as its own event.
 * SetEditingParameters stores the Editing settings, ReInitItemManager shows or hides the buttons
 * by those settings, and SetButtonsEnabled then enables them from the node's counts and the row
 * selection. The move buttons also depend on flags kept by SetMoveUpButtonEnabling and
 * SetMoveDownButtonEnabling, so SetButtonsEnabled cannot turn a move back on once it has been
 * switched off there.
 */
namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    using System;
    using System.Windows.Forms;
    using CalraVia.GalviVex.Localization;
    using CalraVia.GalviVex.Model;

    /// <summary>
    /// The buttons under a dynamic node's grid: add, remove, remove all, move up and down the rows,
    /// and add, rename and remove tab pages. Each click raises its event; the buttons are enabled
    /// by the node's editing limits (maximum items, pages) and the selection.
    /// </summary>
    internal class ItemManagerManager
    {
        private readonly FlowLayoutPanel _panel = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoSize = true };
        private readonly Button _add = new Button(), _remove = new Button(), _removeAll = new Button(),
            _moveUp = new Button(), _moveDown = new Button(), _addPage = new Button(), _renamePage = new Button(), _removePage = new Button();
        /// <summary>
        /// Starts as a new Editing, so it is not null before the first SetEditingParameters call.
        /// </summary>
        private Editing _editing = new Editing();
        /// <summary>
        /// These hold the last values passed to the two SetMove...Enabling methods.
        /// SetButtonsEnabled combines them with the row selection.
        /// </summary>
        private bool _moveUpEnabled, _moveDownEnabled;

        internal event EventHandler AddItemClick, RemoveClick, RemoveAllClick, MoveUpClick, MoveDownClick, AddPageClick, RenamePageClick, RemovePageClick;

        internal ItemManagerManager()
        {
            _panel.Controls.AddRange(new Control[] { _add, _remove, _removeAll, _moveUp, _moveDown, _addPage, _renamePage, _removePage });
            // Each handler reads the event field when the click happens, so subscribers added
            // after construction are still reached.
            _add.Click += (s, e) => Raise(AddItemClick);
            _remove.Click += (s, e) => Raise(RemoveClick);
            _removeAll.Click += (s, e) => Raise(RemoveAllClick);
            _moveUp.Click += (s, e) => Raise(MoveUpClick);
            _moveDown.Click += (s, e) => Raise(MoveDownClick);
            _addPage.Click += (s, e) => Raise(AddPageClick);
            _renamePage.Click += (s, e) => Raise(RenamePageClick);
            _removePage.Click += (s, e) => Raise(RemovePageClick);
            // The texts are set once here. Call ChangeLanguage again after the language changes.
            ChangeLanguage();
        }

        private void Raise(EventHandler handler)
        {
            if (handler != null)
                handler(this, EventArgs.Empty);
        }

        internal Control ItemManagerGui
        {
            get { return _panel; }
        }

        internal bool AreTabPagesManaged
        {
            get { return _editing.ManageTabs; }
        }

        internal void SetEditingParameters(Editing editing)
        {
            // This only stores the settings. Nothing is shown or enabled until ReInitItemManager
            // and SetButtonsEnabled run.
            _editing = editing;
        }

        /// <summary>Shows the buttons that the editing parameters allow.</summary>
        internal void ReInitItemManager()
        {
            SetVisible(_editing.IsItemManagerVisible);
            // The move buttons are left as they are. Only the add and remove group and the page
            // buttons follow the settings.
            _add.Visible = _remove.Visible = _removeAll.Visible = _editing.AddOrRemoveItem;
            _addPage.Visible = _removePage.Visible = _editing.ManageTabs;
            // Rename needs both tab management and AllowRename. Because of the short-circuit,
            // TabPages is read only when ManageTabs is true.
            _renamePage.Visible = _editing.ManageTabs && _editing.TabPages.AllowRename;
        }

        internal void ChangeLanguage()
        {
            _add.Text = Localize.GetString("GalviVex.ItemManager.Add");
            _remove.Text = Localize.GetString("GalviVex.ItemManager.Remove");
            _removeAll.Text = Localize.GetString("GalviVex.ItemManager.RemoveAll");
            _moveUp.Text = Localize.GetString("GalviVex.ItemManager.MoveUp");
            _moveDown.Text = Localize.GetString("GalviVex.ItemManager.MoveDown");
            _addPage.Text = Localize.GetString("GalviVex.ItemManager.AddPage");
            _renamePage.Text = Localize.GetString("GalviVex.ItemManager.RenamePage");
            _removePage.Text = Localize.GetString("GalviVex.ItemManager.RemovePage");
        }

        /// <summary>Enables each button by the node's limits and whether a row is selected.</summary>
        internal void SetButtonsEnabled(DynamicNode node, bool rowSelected)
        {
            int pages = node.GetNumberOfPages();
            int items = node.GetNumberOfEntities();
            bool pageFull = false;
            // Only the selected page is checked for fullness. With no tab management or no
            // selected page, pageFull stays false and MaxItems is the only limit.
            if (node.ManageTabPages() && node.GetSelectedPage() != null)
                pageFull = node.GetNumberOfEntitiesFromTabId(node.GetSelectedPage().Id) >= _editing.TabPages.MaxItemsInPage;
            // Example: with MaxItems 10 and 4 items, a selected page holding 5 items with
            // MaxItemsInPage 5 makes pageFull true, so Add is disabled. When tabs are managed but
            // there are no pages, Add is disabled as well.
            _add.Enabled = _editing.AddOrRemoveItem && items < _editing.MaxItems && !pageFull && (!node.ManageTabPages() || pages > 0);
            _remove.Enabled = _editing.AddOrRemoveItem && rowSelected;
            _removeAll.Enabled = _editing.AddOrRemoveItem && items > 0;
            _moveUp.Enabled = rowSelected && _moveUpEnabled;
            _moveDown.Enabled = rowSelected && _moveDownEnabled;
            // The page buttons ignore AddOrRemoveItem. Example: with MinPages 1 and one page,
            // Remove page is disabled, and Rename needs at least one page.
            _addPage.Enabled = pages < _editing.MaxPages;
            _removePage.Enabled = pages > _editing.MinPages && pages > 0;
            _renamePage.Enabled = pages > 0;
        }

        /// <summary>
        /// This also sets the button itself, so the change shows at once without waiting for
        /// SetButtonsEnabled.
        /// </summary>
        internal void SetMoveUpButtonEnabling(bool enabled) { _moveUpEnabled = enabled; _moveUp.Enabled = enabled; }

        internal void SetMoveDownButtonEnabling(bool enabled) { _moveDownEnabled = enabled; _moveDown.Enabled = enabled; }

        internal void SetEnabled(bool enabled) { _panel.Enabled = enabled; }

        internal void SetVisible(bool visible) { _panel.Visible = visible; }

        internal void SetAddButtonVisibility(bool visible) { _add.Visible = visible; }

        /// <summary>
        /// Remove and Remove all are always shown or hidden together.
        /// </summary>
        internal void SetRemoveButtonVisibility(bool visible) { _remove.Visible = _removeAll.Visible = visible; }

        internal void SetMoveUpButtonVisibility(bool visible) { _moveUp.Visible = visible; }

        internal void SetMoveDownButtonVisibility(bool visible) { _moveDown.Visible = visible; }

        /// <summary>
        /// One switch sets all three page buttons, including Rename, without the AllowRename check
        /// that ReInitItemManager makes.
        /// </summary>
        internal void SetAddPageButtonVisibility(bool visible) { _addPage.Visible = _renamePage.Visible = _removePage.Visible = visible; }

        /// <summary>
        /// Tells callers whether they must marshal to the panel's UI thread before touching the
        /// buttons.
        /// </summary>
        internal bool GetInvokeRequired() { return _panel.InvokeRequired; }

        /// <summary>
        /// Disposing the panel also disposes the buttons it contains.
        /// </summary>
        internal void Dispose() { _panel.Dispose(); }
    }
}
