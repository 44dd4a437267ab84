// Stand-in for Janus GridEX (not served by a registry): the grid in its plainest form, drawn by a
// WinForms DataGridView. It holds columns and rows (each row a cell per column, hidden columns
// included), lets the user edit cells, and raises the events the project handles. Only the members
// the project calls.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace Janus.Windows.GridEX
{
    public class GridEX : UserControl
    {
        private readonly DataGridView _view = new DataGridView
        {
            Dock = DockStyle.Fill, AllowUserToAddRows = false, AllowUserToDeleteRows = false,
            RowHeadersVisible = false, SelectionMode = DataGridViewSelectionMode.FullRowSelect, MultiSelect = true
        };
        private readonly List<GridEXColumn> _columns = new List<GridEXColumn>();
        private readonly List<GridEXRow> _rows = new List<GridEXRow>();
        private bool _filling;

        public event EventHandler<UpdatingCellEventArgs> UpdatingCell;
        public event EventHandler<ColumnActionEventArgs> CellUpdated;
        public event EventHandler<ColumnActionEventArgs> CellDoubleClick;
        public event EventHandler<ColumnActionEventArgs> ColumnButtonClick;
        public event EventHandler<ColumnActionEventArgs> ColumnResized;
        public event EventHandler SelectionChanged;
        public event EventHandler CurrentCellChanged;

        public GridEX()
        {
            Controls.Add(_view);
            AllowEdit = true;
            _view.CellBeginEdit += (s, e) => e.Cancel = !AllowEdit;
            _view.CellValidating += (s, e) =>
            {
                if (_filling || !_view.IsCurrentCellInEditMode)
                    return;
                string error;
                if (!UpdateCell(RowAt(e.RowIndex), ColumnAt(e.ColumnIndex), Convert.ToString(e.FormattedValue), out error))
                {
                    e.Cancel = true;
                    _view.Rows[e.RowIndex].ErrorText = error;
                }
            };
            _view.CellDoubleClick += (s, e) =>
            {
                if (e.RowIndex >= 0 && e.ColumnIndex >= 0)
                    DoubleClickCell(RowAt(e.RowIndex), ColumnAt(e.ColumnIndex));
            };
            _view.CellContentClick += (s, e) =>
            {
                if (e.RowIndex >= 0 && e.ColumnIndex >= 0 && _view.Columns[e.ColumnIndex] is DataGridViewButtonColumn && ColumnButtonClick != null)
                    ColumnButtonClick(this, new ColumnActionEventArgs(ColumnAt(e.ColumnIndex)));
            };
            _view.ColumnWidthChanged += (s, e) =>
            {
                if (_filling) return;
                var column = (GridEXColumn)e.Column.Tag;
                column.Width = e.Column.Width;
                if (ColumnResized != null) ColumnResized(this, new ColumnActionEventArgs(column));
            };
            _view.SelectionChanged += (s, e) => { if (!_filling && SelectionChanged != null) SelectionChanged(this, EventArgs.Empty); };
            _view.CurrentCellChanged += (s, e) => { if (!_filling && CurrentCellChanged != null) CurrentCellChanged(this, EventArgs.Empty); };
        }

        /// <summary>False makes every cell read-only.</summary>
        public bool AllowEdit { get; set; }

        public IList<GridEXColumn> Columns { get { return _columns.AsReadOnly(); } }

        public GridEXColumn AddColumn(GridEXColumn column)
        {
            column.Index = _columns.Count;
            _columns.Add(column);
            return column;
        }

        /// <summary>A new row at the end, a cell per column.</summary>
        public GridEXRow AddRow()
        {
            var row = new GridEXRow(_columns, _rows.Count);
            _rows.Add(row);
            return row;
        }

        /// <summary>Removes every row, and the columns too when clearColumns is set.</summary>
        public void ClearItems(bool clearColumns)
        {
            _rows.Clear();
            if (clearColumns)
                _columns.Clear();
        }

        public GridEXRow[] GetRows() { return _rows.ToArray(); }

        public GridEXRow CurrentRow
        {
            get { return _view.CurrentCell == null ? null : RowAt(_view.CurrentCell.RowIndex); }
        }

        public GridEXColumn CurrentColumn
        {
            get { return _view.CurrentCell == null ? null : ColumnAt(_view.CurrentCell.ColumnIndex); }
        }

        public GridEXSelectedItemCollection SelectedItems
        {
            get
            {
                var items = new GridEXSelectedItemCollection();
                items.AddRange(_view.SelectedRows.Cast<DataGridViewRow>().OrderBy(r => r.Index).Select(r => new GridEXSelectedItem(RowAt(r.Index))));
                return items;
            }
        }

        /// <summary>Selects the rows at the positions (the others are deselected).</summary>
        public void SelectRows(params int[] positions)
        {
            _view.ClearSelection();
            foreach (int position in positions)
                _view.Rows[position].Selected = true;
            if (SelectionChanged != null) SelectionChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// The user's edit of a cell: the text becomes the value (through the value list), UpdatingCell
        /// may refuse it, else it is stored and CellUpdated raised.
        /// </summary>
        public bool UpdateCell(GridEXRow row, GridEXColumn column, string text, out string error)
        {
            error = null;
            if (!AllowEdit || column.EditType == EditType.NoEdit)
                return false;
            var item = column.ValueList.FirstOrDefault(i => i.Text == text);
            var args = new UpdatingCellEventArgs(column, item != null ? item.Value : text);
            SetCurrent(row, column);
            if (UpdatingCell != null) UpdatingCell(this, args);
            if (args.Cancel)
            {
                error = "Value refused";
                return false;
            }
            row.Cells[column.Index].Value = args.Value;
            row.Cells[column.Index].Text = null;
            if (CellUpdated != null) CellUpdated(this, new ColumnActionEventArgs(column));
            return true;
        }

        /// <summary>The user's double click on a cell: it becomes the current cell and CellDoubleClick is raised.</summary>
        public void DoubleClickCell(GridEXRow row, GridEXColumn column)
        {
            SetCurrent(row, column);
            if (CellDoubleClick != null) CellDoubleClick(this, new ColumnActionEventArgs(column));
        }

        /// <summary>Makes the cell the current one, as a click on it does.</summary>
        private void SetCurrent(GridEXRow row, GridEXColumn column)
        {
            if (!column.Visible || row.Position >= _view.Rows.Count)
                return;
            int viewColumn = _columns.Where(c => c.Visible).ToList().IndexOf(column);
            if (_view.CurrentCell == null || _view.CurrentCell.RowIndex != row.Position || _view.CurrentCell.ColumnIndex != viewColumn)
                _view.CurrentCell = _view.Rows[row.Position].Cells[viewColumn];
        }

        /// <summary>Draws the columns and rows again.</summary>
        public void Refetch()
        {
            _filling = true;
            _view.Rows.Clear();
            _view.Columns.Clear();
            foreach (var column in _columns.Where(c => c.Visible))
            {
                DataGridViewColumn viewColumn = column.ButtonStyle == ButtonStyle.EllipsisButton
                    ? (DataGridViewColumn)new DataGridViewButtonColumn() : new DataGridViewTextBoxColumn();
                viewColumn.HeaderText = column.Caption;
                viewColumn.Width = Math.Max(column.Width, 5);
                viewColumn.ReadOnly = column.EditType == EditType.NoEdit;
                viewColumn.Tag = column;
                _view.Columns.Add(viewColumn);
            }
            foreach (var row in _rows)
            {
                var visible = _columns.Where(c => c.Visible).ToList();
                _view.Rows.Add(visible.Select(c => (object)(c.PasswordChar != '\0' ? new string(c.PasswordChar, row.Cells[c.Index].Text.Length) : row.Cells[c.Index].Text)).ToArray());
            }
            _filling = false;
        }

        private GridEXColumn ColumnAt(int viewIndex) { return (GridEXColumn)_view.Columns[viewIndex].Tag; }

        private GridEXRow RowAt(int viewIndex) { return _rows[viewIndex]; }
    }
}
