// Stand-in for Janus GridEX (not served by a registry): columns, rows, cells and the enums and
// event arguments of the grid, with only the members the project calls.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Janus.Windows.GridEX
{
    public enum EditType { NoEdit, TextBox, DynamicCombo, TimePicker, CustomEdit }

    public enum ButtonStyle { NoButton, EllipsisButton }

    public enum CellButtonDisplayMode { MouseOver }

    public enum RowType { Record }

    public enum VisualStyle { Office2003, Office2007, Office2010, VS2005 }

    public enum Office2007ColorScheme { Default, Black, Blue, Silver, Custom }

    public class GridEXValueListItem
    {
        /// <summary>The item with the key of its image in the grid's image list.</summary>
        public GridEXValueListItem(object value, string text, string imageKey)
        {
            Value = value;
            Text = text;
        }

        public object Value { get; private set; }

        public string Text { get; private set; }
    }

    public class GridEXValueListItemCollection : List<GridEXValueListItem>
    {
    }

    public class GridEXColumn
    {
        public GridEXColumn(string key)
        {
            Key = key;
            Caption = key;
            Visible = true;
            EditType = EditType.TextBox;
            ValueList = new GridEXValueListItemCollection();
            Width = 100;
        }

        public string Key { get; private set; }

        public string Caption { get; set; }

        public bool Visible { get; set; }

        public EditType EditType { get; set; }

        public char PasswordChar { get; set; }

        public ButtonStyle ButtonStyle { get; set; }

        public CellButtonDisplayMode ButtonDisplayMode { get; set; }

        public bool HasValueList { get; set; }

        public GridEXValueListItemCollection ValueList { get; private set; }

        public int Width { get; set; }

        /// <summary>Position among the grid's columns.</summary>
        public int Index { get; internal set; }

        /// <summary>The text of the value list item that has the value, or the value as text.</summary>
        internal string TextOf(object value)
        {
            var item = ValueList.FirstOrDefault(i => Equals(i.Value == null ? null : i.Value.ToString(), value == null ? null : value.ToString()));
            return item != null ? item.Text : value == null ? "" : value.ToString();
        }
    }

    public class GridEXCell
    {
        internal GridEXCell(GridEXColumn column) { Column = column; }

        public GridEXColumn Column { get; private set; }

        public object Value { get; set; }

        /// <summary>The shown text: set by the grid's user, or the value's text.</summary>
        public string Text
        {
            get { return _text ?? Column.TextOf(Value); }
            set { _text = value; }
        }

        private string _text;
    }

    public class GridEXCellCollection
    {
        private readonly List<GridEXCell> _cells = new List<GridEXCell>();

        internal void Add(GridEXCell cell) { _cells.Add(cell); }

        public GridEXCell this[int index] { get { return _cells[index]; } }

        public GridEXCell this[string key] { get { return _cells.First(c => c.Column.Key == key); } }

        public int Count { get { return _cells.Count; } }
    }

    public class GridEXRow
    {
        internal GridEXRow(IEnumerable<GridEXColumn> columns, int position)
        {
            Cells = new GridEXCellCollection();
            foreach (var column in columns)
                Cells.Add(new GridEXCell(column));
            Position = position;
            RowType = RowType.Record;
        }

        public GridEXCellCollection Cells { get; private set; }

        public int Position { get; internal set; }

        public RowType RowType { get; private set; }
    }

    public class GridEXSelectedItem
    {
        private readonly GridEXRow _row;

        internal GridEXSelectedItem(GridEXRow row) { _row = row; }

        public RowType RowType { get { return _row.RowType; } }

        public int Position { get { return _row.Position; } }

        public GridEXRow GetRow() { return _row; }
    }

    public class GridEXSelectedItemCollection : List<GridEXSelectedItem>
    {
    }

    /// <summary>A cell about to be edited; Cancel keeps it from being edited.</summary>
    public class EditingCellEventArgs : EventArgs
    {
        public EditingCellEventArgs(GridEXColumn column, object value) { Column = column; Value = value; }

        public GridEXColumn Column { get; private set; }

        public object Value { get; private set; }

        public bool Cancel { get; set; }
    }

    /// <summary>A cell whose new value the grid is about to store; Cancel refuses it.</summary>
    public class UpdatingCellEventArgs : EventArgs
    {
        public UpdatingCellEventArgs(GridEXColumn column, object value) { Column = column; Value = value; }

        public GridEXColumn Column { get; private set; }

        public object Value { get; set; }

        public bool Cancel { get; set; }
    }

    public class ColumnActionEventArgs : EventArgs
    {
        public ColumnActionEventArgs(GridEXColumn column) { Column = column; }

        public GridEXColumn Column { get; private set; }
    }

    public class RowLoadEventArgs : EventArgs
    {
    }
}
