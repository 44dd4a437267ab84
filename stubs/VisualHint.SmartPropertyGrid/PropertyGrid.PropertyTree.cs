// Stand-in for VisualHint SmartPropertyGrid (not served by a registry): a property grid in its
// plainest form. Categories and properties stand in a tree ("name: value"); the selected property
// is edited in the box below (a drop-down of the offered texts for a "list" feel, a "..." button
// for a "button" feel), its comment shown under it. Only the members the project calls.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace VisualHint.SmartPropertyGrid
{
    public partial class PropertyGrid
    {
        /// <summary>
        /// Shows the registered categories and properties as a WinForms TreeView. Each Append call
        /// registers a PropertyEnumerator under its id and links it under its parent.
        /// RefreshProperties rebuilds every node from the root list, skipping hidden properties and
        /// graying disabled ones. Selecting a node fills the combo-box editor from the value's
        /// DisplayString; for a "list" feel it first asks OnDisplayedValuesNeeded for the offered
        /// texts. Pressing Enter or picking an item commits the text through EditValue, which
        /// converts and validates it, then raises PropertyChanged and redraws.
        /// OnDisplayedValuesNeeded and OnPropertyButtonClicked are empty here, so only a derived
        /// class that overrides them answers.
        /// </summary>
        public delegate void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs e);

        public event PropertyChangedEventHandler PropertyChanged;

        private readonly TreeView _tree = new TreeView { Dock = DockStyle.Fill, HideSelection = false };
        private readonly ComboBox _editor = new ComboBox { Dock = DockStyle.Fill };
        private readonly Button _button = new Button { Text = "...", Dock = DockStyle.Right, Width = 30 };
        private readonly Label _comment = new Label { Dock = DockStyle.Bottom, Height = 40 };
        private readonly Panel _editPanel = new Panel { Dock = DockStyle.Bottom, Height = 24 };
        private readonly Dictionary<int, PropertyEnumerator> _properties = new Dictionary<int, PropertyEnumerator>();
        private readonly Dictionary<string, PropertyFeel> _feels = new Dictionary<string, PropertyFeel>();
        private readonly List<PropertyEnumerator> _roots = new List<PropertyEnumerator>();

        public PropertyGrid()
        {
            foreach (string feel in new[] { "list", "button", "datetime", "editpwd", "trackbar", "maskededit", "edit" })
                _feels[feel] = new PropertyFeel(feel);
            _editPanel.Controls.Add(_editor);
            _editPanel.Controls.Add(_button);
            Controls.Add(_tree);
            Controls.Add(_editPanel);
            Controls.Add(_comment);
            DrawManager = new PropertyGridDrawManager();
            _tree.AfterSelect += (s, e) => ShowEditor(e.Node.Tag as PropertyEnumerator);
            _editor.KeyDown += (s, e) => { if (e.KeyCode == Keys.Enter) CommitEditor(); };
            _editor.SelectionChangeCommitted += (s, e) => { _editor.Text = (string)_editor.SelectedItem; CommitEditor(); };
            _button.Click += (s, e) => { if (SelectedProperty != null) OnPropertyButtonClicked(new PropertyButtonClickedEventArgs(SelectedProperty)); };
        }

        public bool CommentsVisibility
        {
            get { return _comment.Visible; }
            set { _comment.Visible = value; }
        }

        public Color CommentsForeColor
        {
            get { return _comment.ForeColor; }
            set { _comment.ForeColor = value; }
        }

        public int CommentsHeight
        {
            get { return _comment.Height; }
            set { _comment.Height = value; }
        }

        public PropertyGridDrawManager DrawManager { get; private set; }

        /// <summary>The property shown first; setting it scrolls the grid to it.</summary>
        public PropertyEnumerator FirstDisplayedProperty
        {
            get { return _tree.TopNode == null ? null : _tree.TopNode.Tag as PropertyEnumerator; }
            set
            {
                TreeNode node = value == null ? null : NodeOf(value);
                if (node != null)
                    _tree.TopNode = node;
            }
        }

        /// <summary>The property being edited.</summary>
        public PropertyEnumerator SelectedProperty { get; private set; }

        public PropertyFeel GetRegisteredFeel(string name)
        {
            PropertyFeel feel;
            return _feels.TryGetValue(name, out feel) ? feel : null;
        }

        public PropertyEnumerator AppendRootCategory(int id, string name)
        {
            var e = Register(new Property(id, name, null), null);
            _roots.Add(e);
            return e;
        }

        public PropertyEnumerator AppendSubCategory(PropertyEnumerator parent, int id, string name)
        {
            var e = Register(new Property(id, name, null), parent);
            parent.Property.Children.Add(e);
            return e;
        }

        /// <summary>A property whose value is the property propertyName of target.</summary>
        public PropertyEnumerator AppendProperty(PropertyEnumerator parent, int id, string name, object target, string propertyName, string comment)
        {
            var e = Register(new Property(id, name, new PropertyValue(target, propertyName)) { Comment = comment, Font = Font }, parent);
            parent.Property.Children.Add(e);
            RefreshProperties();
            return e;
        }

        private PropertyEnumerator Register(Property property, PropertyEnumerator parent)
        {
            var e = new PropertyEnumerator(property, parent);
            _properties[property.Id] = e;
            return e;
        }

        public PropertyEnumerator FindProperty(int id)
        {
            PropertyEnumerator e;
            return _properties.TryGetValue(id, out e) ? e : null;
        }

        public void EnableProperty(PropertyEnumerator e, bool enable)
        {
            e.Property.Enabled = enable;
            RefreshProperties();
        }

        public void ShowProperty(PropertyEnumerator e, bool show)
        {
            e.Property.Visible = show;
            RefreshProperties();
        }

        public void SelectAndFocusProperty(PropertyEnumerator e, bool focus)
        {
            TreeNode node = e == null ? null : NodeOf(e);
            if (node == null)
                return;
            _tree.SelectedNode = node;
            ShowEditor(e);
            if (focus)
                _editor.Focus();
        }

        public void Clear()
        {
            _properties.Clear();
            _roots.Clear();
            SelectedProperty = null;
            RefreshProperties();
        }

        /// <summary>Draws the tree again from the properties.</summary>
        public void RefreshProperties()
        {
            _tree.BeginUpdate();
            _tree.Nodes.Clear();
            foreach (var root in _roots)
                AddNode(_tree.Nodes, root);
            _tree.ExpandAll();
            _tree.EndUpdate();
        }

        private void AddNode(TreeNodeCollection nodes, PropertyEnumerator e)
        {
            Property p = e.Property;
            if (!p.Visible)
                return;
            string text = p.Value == null ? p.DisplayName
                : p.DisplayName + ": " + (p.Look ?? new PropertyLook()).Format(p.Value.DisplayString);
            var node = new TreeNode(text) { Tag = e, Name = p.Id.ToString() };
            node.ForeColor = p.Enabled ? ForeColor : SystemColors.GrayText;
            if (p.Font != null)
                node.NodeFont = p.Font;
            nodes.Add(node);
            foreach (var child in p.Children)
                AddNode(node.Nodes, child);
        }

        private TreeNode NodeOf(PropertyEnumerator e)
        {
            return _tree.Nodes.Find(e.Property.Id.ToString(), true).FirstOrDefault();
        }

        private void ShowEditor(PropertyEnumerator e)
        {
            SelectedProperty = e;
            _comment.Text = e == null ? "" : e.Property.Comment;
            bool editable = e != null && e.Property.Value != null && e.Property.Enabled && !e.Property.Value.ReadOnly;
            _editor.Enabled = editable;
            _button.Visible = editable && e.Property.Feel != null && e.Property.Feel.Name == "button";
            _editor.Items.Clear();
            if (!editable)
            {
                _editor.Text = "";
                return;
            }
            if (e.Property.Feel != null && e.Property.Feel.Name == "list")
            {
                var args = new DisplayedValuesNeededEventArgs(e);
                OnDisplayedValuesNeeded(args);
                if (args.DisplayedValues != null)
                    _editor.Items.AddRange(args.DisplayedValues);
            }
            _editor.Text = e.Property.Value.DisplayString;
        }

        private void CommitEditor()
        {
            if (SelectedProperty != null)
                EditValue(SelectedProperty, _editor.Text);
        }

        /// <summary>
        /// The user's edit of a property: the text is converted and checked; an accepted value is
        /// set and PropertyChanged raised, a refused one shows the validator's message.
        /// </summary>
        public bool EditValue(PropertyEnumerator e, string text)
        {
            if (!e.Property.Enabled || !e.Property.Value.SetValueFromText(text))
            {
                if (e.Property.Value.Validator != null)
                    _comment.Text = e.Property.Value.Validator.Message;
                return false;
            }
            OnPropertyChanged(new PropertyChangedEventArgs(e));
            RefreshProperties();
            return true;
        }

        protected virtual void OnDisplayedValuesNeeded(DisplayedValuesNeededEventArgs e)
        {
        }

        protected virtual void OnPropertyButtonClicked(PropertyButtonClickedEventArgs e)
        {
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
                handler(this, e);
        }
    }

    /// <summary>Layout of the grid: DrawManager.Grid.LabelColumnWidthRatio.</summary>
    public class PropertyGridDrawManager
    {
        public PropertyGridDrawManager() { Grid = new GridLayout(); }

        public GridLayout Grid { get; private set; }

        public class GridLayout
        {
            public double LabelColumnWidthRatio { get; set; }
        }
    }
}
