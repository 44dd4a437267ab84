// Stand-in for Telerik UI for WPF: a column of a RadGridView. It says how its cells look; the grid
// shows it when IsVisible, with its Header, Width and HeaderCellStyle.
using System.Windows;
using Telerik.Windows.Controls.GridView;

namespace Telerik.Windows.Controls
{
    public class GridViewColumn : DependencyObject
    {
        public GridViewColumn()
        {
            IsVisible = true;
        }

        public string UniqueName { get; set; }

        /// <summary>The title; a column on show takes a new one at once.</summary>
        public object Header
        {
            get { return _header; }
            set { _header = value; if (Shown != null) Shown.Header = value; }
        }

        object _header;

        /// <summary>The column that shows this one in its grid, if shown.</summary>
        internal System.Windows.Controls.GridViewColumn Shown;

        public bool IsVisible { get; set; }

        public bool IsReadOnly { get; set; }

        public bool IsFilterable { get; set; }

        public GridViewLength Width { get; set; }

        public Style HeaderCellStyle { get; set; }

        /// <summary>The element shown in each cell of the column: an empty cell.</summary>
        internal virtual FrameworkElementFactory CreateCell()
        {
            return new FrameworkElementFactory(typeof(GridViewCell));
        }
    }
}
