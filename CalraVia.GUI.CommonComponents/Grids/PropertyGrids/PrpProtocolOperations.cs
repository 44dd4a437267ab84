using System.Collections.Generic;
using System.Windows.Forms;

namespace CalraVia.GUI.CommonComponents.Grids.PropertyGrids
{
    /// <summary>
    /// The log of a protocol run: one row an operation step (its state and text), rows of a device
    /// between the start and the end of its group. The detailed view shows every row, the compressed
    /// one only the outcomes (success, error, skipped) and the groups.
    /// </summary>
    public class PrpProtocolOperations : VisualHint.SmartPropertyGrid.PropertyGrid
    {
        public enum PrpView
        {
            Compressed,
            Detailed
        }

        public enum PrpIcon
        {
            Init,
            Message,
            Success,
            Error,
            Skipped,
            Group
        }

        public class PrpOperation
        {
            public PrpIcon Icon { get; set; }
            public string Text { get; set; }
            /// <summary>The group (device) the row belongs to, or null.</summary>
            public string Group { get; set; }
        }

        private readonly List<PrpOperation> _operations = new List<PrpOperation>();
        private readonly ListBox _list = new ListBox();
        private string _currentGroup;
        private PrpView _view = PrpView.Detailed;

        public PrpProtocolOperations()
        {
            _list.Dock = DockStyle.Fill;
            _list.IntegralHeight = false;
            Controls.Add(_list);
            // in front of the grid's own controls: docked last, it fills what their bottom bars leave
            _list.BringToFront();
        }

        /// <summary>Whether rows added as categorized are put under the current group.</summary>
        public bool Categorized { get; set; }

        public IList<PrpOperation> Operations
        {
            get { return _operations.AsReadOnly(); }
        }

        public void AddOperation(PrpIcon icon, string text, bool categorized)
        {
            Add(new PrpOperation { Icon = icon, Text = text, Group = Categorized && categorized ? _currentGroup : null });
        }

        public void StartOperationGroup(string text)
        {
            Add(new PrpOperation { Icon = PrpIcon.Group, Text = text });
            _currentGroup = text;
        }

        public void EndOperationGroup(string text)
        {
            _currentGroup = null;
            Add(new PrpOperation { Icon = PrpIcon.Group, Text = text });
        }

        public void Clear()
        {
            _operations.Clear();
            _currentGroup = null;
            _list.Items.Clear();
        }

        public void Redraw(PrpView view)
        {
            _view = view;
            _list.BeginUpdate();
            _list.Items.Clear();
            foreach (PrpOperation op in _operations)
                Show(op);
            _list.EndUpdate();
        }

        private void Add(PrpOperation op)
        {
            _operations.Add(op);
            Show(op);
        }

        private void Show(PrpOperation op)
        {
            if (_view == PrpView.Compressed && (op.Icon == PrpIcon.Init || op.Icon == PrpIcon.Message))
                return;
            string indent = op.Group != null ? "    " : string.Empty;
            _list.Items.Add(op.Icon == PrpIcon.Group ? op.Text : string.Format("{0}[{1}] {2}", indent, op.Icon, op.Text));
        }
    }
}
