/*
 * Wraps a GridEX so a DynamicNode's entities appear as rows, and turns grid events into the node's
 * terms. Draw rebuilds the columns and rows for a node and stores each GridEntity in a hidden
 * column, so later handlers can map a row back to its entity. Refresh then copies each cell's
 * value and display text from the entity. Edit, double-click, selection and current-cell events
 * are passed on as this class's own events. Safe wraps several of these paths, sending their
 * exceptions to LogExceptionRequired instead of letting them reach the grid.
 */
namespace CalraVia.GalviVex.Gui.DynamicGrid.Managers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows.Forms;
    using CalraVia.GalviVex.Gui.DynamicGrid.GridEx;
    using CalraVia.GalviVex.Model;
    using Janus.Windows.GridEX;

    /// <summary>
    /// The grid of a dynamic node: a row per grid entity (kept in the hidden cell "dynamic_entity")
    /// and a column per column model. It turns the grid's events into the node's terms.
    /// </summary>
    internal class PMGridManager
    {
        /// <summary>
        /// This is the key of the hidden column that holds each row's GridEntity. Refresh skips
        /// this column when it copies cell values.
        /// </summary>
        private const string EntityColumnKey = "dynamic_entity";
        private readonly GridEX _grid = new GridEX { Dock = DockStyle.Fill };
        private DynamicNode _node;

        internal event ArrowEnabledChangedEventHandler ArrowEnabledChanged;
        internal event CellActionEventHandler PluginCallRequired;
        internal event CellUpdatedEventHandler CellUpdated;
        internal event CellDoubleClickActionEventHandler CellDoubleClicked;
        internal event EventHandler CommentPanelChanged;
        internal event EventHandler GridSizeChanged;
        internal event EventHandler ColumnResized;
        internal event UpdatingTheCellEventHandler CellUpdating;
        internal event SelectedRowsChangedEventHandler SelectedRowsChanged;
        internal event CellActionEventHandler CurrentCellChanged;
        internal event LogExceptionRequiredEventHandler LogExceptionRequired;

        internal PMGridManager(PGImagesContainer imagesContainer)
        {
            _grid.UpdatingCell += GridUpdatingCell;
            _grid.CellUpdated += GridCellUpdated;
            _grid.CellDoubleClick += GridCellDoubleClick;
            // The plugin call gets the current row and the clicked column. A failure is logged
            // through Safe instead of being thrown.
            _grid.ColumnButtonClick += (s, e) => Safe("ColumnButtonClick", () => { if (PluginCallRequired != null) PluginCallRequired(_grid.CurrentRow, e.Column); });
            // The resized column is passed as the sender, not this manager.
            _grid.ColumnResized += (s, e) => { if (ColumnResized != null) ColumnResized(e.Column, EventArgs.Empty); };
            _grid.SizeChanged += (s, e) => { if (GridSizeChanged != null) GridSizeChanged(this, EventArgs.Empty); };
            _grid.SelectionChanged += (s, e) => Safe("SelectionChanged", GridSelectionChanged);
            _grid.CurrentCellChanged += (s, e) => Safe("CurrentCellChanged", GridCurrentCellChanged);
        }

        internal Control GetGrid
        {
            get { return _grid; }
        }

        /// <summary>Shows the node's rows (those of the selected page when it has pages).</summary>
        internal void Draw(DynamicNode node)
        {
            _node = node;
            _grid.ClearItems(true);
            // Model columns are added in Order, and the hidden entity column comes last.
            foreach (GridCellEntityModel model in node.EntityModel.ColumnList.OrderBy(m => m.Order))
                _grid.AddColumn(DynamicGridUtility.CreateColumn(model));
            _grid.AddColumn(new GridEXColumn(EntityColumnKey) { Visible = false, EditType = EditType.NoEdit });
            foreach (GridEntity entity in node.GetEntitiesToDisplay())
            {
                GridEXRow row = _grid.AddRow();
                // The entity is stored on the row so that Refresh and the event handlers can get
                // back to it.
                row.Cells[EntityColumnKey].Value = entity;
            }
            // Refresh fills the visible cells only after every row exists. Until then each row
            // holds only its entity.
            Refresh();
            // A null selection from the node counts as no selection. Rows whose entity the node
            // lists as selected are selected again by position.
            List<GridEntity> selected = node.GetSelectedEntities() ?? new List<GridEntity>();
            _grid.SelectRows(_grid.GetRows().Where(r => selected.Contains((GridEntity)r.Cells[EntityColumnKey].Value)).Select(r => r.Position).ToArray());
        }

        /// <summary>Shows the current values of the rows' entities.</summary>
        internal void Refresh()
        {
            foreach (GridEXRow row in _grid.GetRows())
            {
                var entity = (GridEntity)row.Cells[EntityColumnKey].Value;
                foreach (GridEXColumn column in _grid.Columns.Where(c => c.Key != EntityColumnKey))
                {
                    GridCellEntity cell = entity.GetEntityByKey(column.Key);
                    // A column with no matching cell in the entity shows empty text and a null
                    // value.
                    row.Cells[column.Index].Value = cell == null ? null : cell.Value;
                    row.Cells[column.Index].Text = cell == null ? "" : cell.GetDisplayedText();
                }
            }
            // Refetch makes the grid show the values just written into the cells.
            _grid.Refetch();
        }

        internal void UpdateData()
        {
            Refresh();
        }

        /// <summary>Widths of the columns sized in percent of the grid, or to the grid's width (auto).</summary>
        internal void CalculateColumnWidth(GridEntityModel model)
        {
            // The width base is at least 100, so a grid that has not been sized yet still gives
            // usable widths.
            int available = Math.Max(_grid.ClientSize.Width, 100);
            List<GridCellEntityModel> auto = model.GetCellModelByWidthType(ColumnWidthType.Auto);
            // This sums the width taken by visible non-auto columns: percent columns from
            // DefaultColumnWidth, the others from their current ColumnWidth.
            int fixedWidth = model.ColumnList.Where(m => m.Visible && !auto.Contains(m)).Sum(m => m.WidthType == ColumnWidthType.Percentuage ? available * m.DefaultColumnWidth / 100 : m.ColumnWidth);
            foreach (GridCellEntityModel m in model.ColumnList)
            {
                // Percent columns are resized even when hidden, while auto columns are resized
                // only when visible. Example: a width of 600 with one 25% column (150) and one
                // fixed column of 100 leaves 350, so two visible auto columns get 175 each, and
                // never less than 20. Max(...,1) avoids a division by zero when no auto column is
                // visible.
                if (m.WidthType == ColumnWidthType.Percentuage)
                    m.ColumnWidth = available * m.DefaultColumnWidth / 100;
                else if (auto.Contains(m) && m.Visible)
                    m.ColumnWidth = Math.Max((available - fixedWidth) / Math.Max(auto.Count(a => a.Visible), 1), 20);
            }
            // This marks that the widths have been computed. SetColumnsWidth is what applies them
            // to the grid.
            model.AreColumnWidthInited = true;
        }

        internal void SetColumnsWidth(DynamicNode node)
        {
            foreach (GridCellEntityModel m in node.EntityModel.ColumnList)
            {
                // Models whose key has no grid column are skipped.
                GridEXColumn column = _grid.Columns.FirstOrDefault(c => c.Key == m.Key);
                if (column != null)
                    column.Width = m.ColumnWidth;
            }
            _grid.Refetch();
        }

        internal int GetColumnWidth(string key)
        {
            GridEXColumn column = _grid.Columns.FirstOrDefault(c => c.Key == key);
            // An unknown key gives 0 instead of an error.
            return column == null ? 0 : column.Width;
        }

        internal List<GridEXRow> GetSelectedRows()
        {
            // Only record rows count. Other selected items, such as group rows, are left out.
            return _grid.SelectedItems.Where(i => i.RowType == RowType.Record).Select(i => i.GetRow()).ToList();
        }

        internal bool IsARowSelected()
        {
            return GetSelectedRows().Count > 0;
        }

        internal void SetEnabled(bool enabled)
        {
            // Only editing is switched; the grid control itself stays enabled.
            _grid.AllowEdit = enabled;
        }

        internal bool GetInvokeRequired()
        {
            return _grid.InvokeRequired;
        }

        internal void Dispose()
        {
            _grid.Dispose();
        }

        private void GridUpdatingCell(object sender, UpdatingCellEventArgs e)
        {
            GridEntity entity;
            // With no subscriber, or no entity on the current row, the edit goes through
            // unchecked.
            if (CellUpdating == null || !_grid.CurrentRow.TryGetGridEntity(out entity))
                return;
            string error;
            // A false result from CellUpdating cancels the edit.
            e.Cancel = !CellUpdating(entity.GetEntityByKey(e.Column.Key), e.Value, out error);
        }

        private void GridCellUpdated(object sender, ColumnActionEventArgs e)
        {
            GridEntity entity;
            if (CellUpdated == null || !_grid.CurrentRow.TryGetGridEntity(out entity))
                return;
            // The new value is read back from the row after the update and passed on as text, with
            // null becoming an empty string.
            object value = _grid.CurrentRow.Cells[e.Column.Index].Value;
            Safe("CellUpdated", () => CellUpdated(e.Column.Key, entity, value == null ? string.Empty : value.ToString()));
        }

        private void GridCellDoubleClick(object sender, ColumnActionEventArgs e)
        {
            GridEntity entity;
            if (CellDoubleClicked == null || !_grid.CurrentRow.TryGetGridEntity(out entity))
                return;
            Safe("CellDoubleClick", () => CellDoubleClicked(entity, entity.GetEntityByKey(e.Column.Key)));
        }

        private void GridSelectionChanged()
        {
            List<GridEXRow> rows = GetSelectedRows();
            if (SelectedRowsChanged != null)
                SelectedRowsChanged(rows);
            // Up is enabled when no selected row is the first, and Down when none is the last.
            // Example: of 4 rows (positions 0 to 3), selecting positions 1 and 2 enables both;
            // selecting position 3 disables Down.
            if (ArrowEnabledChanged != null)
                ArrowEnabledChanged(rows.Count > 0 && rows.Min(r => r.Position) > 0,
                                    rows.Count > 0 && rows.Max(r => r.Position) < _grid.GetRows().Length - 1);
        }

        private void GridCurrentCellChanged()
        {
            if (CurrentCellChanged != null)
                CurrentCellChanged(_grid.CurrentRow, _grid.CurrentColumn);
            // The comment panel event fires only when there is a current column, which is passed
            // as the sender.
            if (CommentPanelChanged != null && _grid.CurrentColumn != null)
                CommentPanelChanged(_grid.CurrentColumn, EventArgs.Empty);
        }

        private void Safe(string source, System.Action action)
        {
            try
            {
                action();
            }
            catch (Exception ex)
            {
                // The source tag names the event that failed. With no subscriber, the exception is
                // dropped.
                if (LogExceptionRequired != null)
                    LogExceptionRequired(this, "[PMGridManager][" + source + "]", ex);
            }
        }
    }
}
