/*
 * Shows a modal picker in which the user checks exactly one row from a caller-supplied list of
 * FormObject entries and confirms it. The constructor builds the controls, sets theme tags and
 * localized captions, then binds the grid straight to the caller's list, so checkbox edits write
 * back into each entry's Selected flag. OK reads those flags from the same list, stores the chosen
 * entry's Obj in SelectedObject and closes with DialogResult.OK. Cancel closes with
 * DialogResult.Cancel, and Enter triggers the OK path.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using calravia.GUIMaster.Utilities.GenericUtilities;
using calravia.GUIMaster.Sdc;
using calravia.GUIMaster.Localization;


namespace calravia.GUIMaster
{

    public class SelectBabelFishObject : DevComponents.DotNetBar.Office2007Form
    {
        /// <summary>
        /// Caller-owned list shared with the grid; OK reads the Selected values the grid wrote into
        /// these entries.
        /// </summary>
        private readonly List<FormObject> _mh200s;
        private IContainer components;
        private Splitter splitter1;
        private TableLayoutPanel tableLayoutPanelCtrl;
        private Janus.Windows.EditControls.UIButton uiButtonOK;
        private Janus.Windows.EditControls.UIButton uiButtonCancel;
        private Panel panelMain;
        private Janus.Windows.EditControls.UIGroupBox uiGroupBox;
        private Panel panelInfo;
        private Label labelHelp;
        private Label label3;
        internal Janus.Windows.GridEX.GridEX nodeGrid;

        public SelectBabelFishObject(List<FormObject> mh200s)
        {
            _mh200s = mh200s;

            InitializeComponent();
            ShowInTaskbar = false;
            InitializeTags();
            SetText();
            // Set after InitializeComponent, so it replaces the designer's client size.
            Size = new Size(678, 600);

            ThemeParser.ApplyTheme(this);

            // DATASOURCE
            nodeGrid.DataSource = _mh200s;
        }

        private void InitializeTags()
        {
            Tag = "standardForm/mainOffice2007Form";
            splitter1.Tag = "standardForm/splitter";
            panelInfo.Tag = "standardForm/panelInfo";
            tableLayoutPanelCtrl.Tag = "standardForm/tableLayoutPanel";
            uiGroupBox.Tag = "standardForm/groupBox";
        }
        internal void SetText()
        {
            // Underscores in the product name become spaces, so a name like "A_B" shows as "A B".
            Text = string.Format("{0} - {1}", AppAttributes.SoftwareFriendlyName.Replace('_', ' '), AppAttributes.SoftwareVVRRBB);
            uiGroupBox.Text = Localizer.GetString("selectBabelFishObject.groupBox.text").Replace('_', ' ');
            uiButtonOK.Text = Localizer.GetString("genericText.ok");
            uiButtonCancel.Text = Localizer.GetString("genericText.cancel");
            labelHelp.Text = Localizer.GetString("selectBabelFishObject.help.text");

            // Column text
            nodeGrid.RootTable.Columns["Selected"].Caption = Localizer.GetString("selectBabelFishObject.col.Selected");
            nodeGrid.RootTable.Columns["UnivocalCode"].Caption = Localizer.GetString("selectBabelFishObject.col.UnivocalCode");
            nodeGrid.RootTable.Columns["UserDescription"].Caption = Localizer.GetString("selectBabelFishObject.col.UserDescription");
            nodeGrid.RootTable.Columns["MacAddress"].Caption = Localizer.GetString("selectBabelFishObject.col.MacAddress");
            nodeGrid.RootTable.Columns["LanIpAddress"].Caption = Localizer.GetString("selectBabelFishObject.col.LanIpAddress");
        }
        
        /// <summary>
        /// Stays null unless OK succeeds with exactly one checked entry; a retry after a failed OK
        /// sees it unchanged.
        /// </summary>
        public object SelectedObject { get; private set; }
        
        private void uiButtonCancel_Click(object sender, EventArgs e)
        { 
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void uiButtonOK_Click(object sender, EventArgs e)
        {
            // Zero or several checked entries, say two, show the message and return, leaving the
            // dialog open and DialogResult unset.
            var tmpMh200NodesEnumerable  = _mh200s.Where(mh200 => mh200.Selected);
            var tmpMh200Nodes = tmpMh200NodesEnumerable.ToList();
            if (tmpMh200Nodes.Count != 1)
            {
                MessageBox.Show(this, Localizer.GetString("selectBabelFishObject.msgBox.text"), Localizer.GetString("selectMh200.msgBox.caption"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                return;
            }
            
            SelectedObject = tmpMh200Nodes[0].Obj;

            DialogResult = DialogResult.OK;
            Close();
        }

        private void NewProjectForm_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Char 13 is carriage return; KeyPreview lets the form see Enter before the focused
            // control does.
            if (e.KeyChar != (char)13)
                return;

            if (uiButtonOK.Enabled)
            {
                // The handler ignores both arguments, so passing null for the event args is
                // harmless.
                uiButtonOK_Click(uiButtonOK, null);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            var gridLayout = new Janus.Windows.GridEX.GridEXLayout();
            var resources = new ComponentResourceManager(typeof(SelectBabelFishObject));
            splitter1 = new Splitter();
            uiButtonOK = new Janus.Windows.EditControls.UIButton();
            uiButtonCancel = new Janus.Windows.EditControls.UIButton();
            tableLayoutPanelCtrl = new TableLayoutPanel();
            panelMain = new Panel();
            uiGroupBox = new Janus.Windows.EditControls.UIGroupBox();
            nodeGrid = new Janus.Windows.GridEX.GridEX();
            panelInfo = new Panel();
            labelHelp = new Label();
            label3 = new Label();
            tableLayoutPanelCtrl.SuspendLayout();
            panelMain.SuspendLayout();
            ((ISupportInitialize)uiGroupBox).BeginInit();
            uiGroupBox.SuspendLayout();
            ((ISupportInitialize)nodeGrid).BeginInit();
            panelInfo.SuspendLayout();
            SuspendLayout();
            // 
            // splitter1
            // 
            splitter1.BackColor = Color.FromArgb(255, 102, 34);
            splitter1.Dock = DockStyle.Bottom;
            splitter1.Enabled = false;
            splitter1.Location = new Point(0, 523);
            splitter1.Name = "splitter1";
            splitter1.Size = new Size(672, 3);
            splitter1.TabIndex = 27;
            splitter1.TabStop = false;
            // 
            // uiButtonOK
            // 
            uiButtonOK.Anchor = AnchorStyles.None;
            uiButtonOK.Font = new Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
            uiButtonOK.Location = new Point(463, 12);
            uiButtonOK.Name = "uiButtonOK";
            uiButtonOK.Office2007ColorScheme = Janus.Windows.UI.Office2007ColorScheme.Default;
            uiButtonOK.ShowFocusRectangle = false;
            uiButtonOK.Size = new Size(100, 25);
            uiButtonOK.TabIndex = 1;
            uiButtonOK.Text = "$Conferm";
            uiButtonOK.VisualStyle = Janus.Windows.UI.VisualStyle.Office2007;
            uiButtonOK.Click += uiButtonOK_Click;
            // 
            // uiButtonCancel
            // 
            uiButtonCancel.Anchor = AnchorStyles.None;
            uiButtonCancel.Font = new Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
            uiButtonCancel.Location = new Point(569, 12);
            uiButtonCancel.Name = "uiButtonCancel";
            uiButtonCancel.Office2007ColorScheme = Janus.Windows.UI.Office2007ColorScheme.Default;
            uiButtonCancel.ShowFocusRectangle = false;
            uiButtonCancel.Size = new Size(100, 25);
            uiButtonCancel.TabIndex = 2;
            uiButtonCancel.Text = "$Annula";
            uiButtonCancel.VisualStyle = Janus.Windows.UI.VisualStyle.Office2007;
            uiButtonCancel.Click += uiButtonCancel_Click;
            // 
            // tableLayoutPanelCtrl
            // 
            tableLayoutPanelCtrl.BackColor = Color.WhiteSmoke;
            tableLayoutPanelCtrl.BackgroundImageLayout = ImageLayout.Stretch;
            tableLayoutPanelCtrl.ColumnCount = 5;
            tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanelCtrl.Controls.Add(uiButtonOK, 1, 0);
            tableLayoutPanelCtrl.Controls.Add(uiButtonCancel, 4, 0);
            tableLayoutPanelCtrl.Dock = DockStyle.Bottom;
            tableLayoutPanelCtrl.Location = new Point(0, 526);
            tableLayoutPanelCtrl.Name = "tableLayoutPanelCtrl";
            tableLayoutPanelCtrl.RowCount = 1;
            tableLayoutPanelCtrl.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            tableLayoutPanelCtrl.Size = new Size(672, 50);
            tableLayoutPanelCtrl.TabIndex = 26;
            // 
            // panelMain
            // 
            panelMain.BackColor = Color.Transparent;
            panelMain.Controls.Add(uiGroupBox);
            panelMain.Dock = DockStyle.Fill;
            panelMain.Location = new Point(0, 0);
            panelMain.Name = "panelMain";
            panelMain.Padding = new Padding(25, 20, 25, 25);
            panelMain.Size = new Size(672, 523);
            panelMain.TabIndex = 28;
            // 
            // uiGroupBox
            // 
            uiGroupBox.Controls.Add(nodeGrid);
            uiGroupBox.Controls.Add(panelInfo);
            uiGroupBox.Dock = DockStyle.Fill;
            uiGroupBox.Font = new Font("Tahoma", 9F, FontStyle.Bold, GraphicsUnit.Point, 0);
            uiGroupBox.Location = new Point(25, 20);
            uiGroupBox.Name = "uiGroupBox";
            uiGroupBox.Office2007ColorScheme = Janus.Windows.UI.Office2007ColorScheme.Black;
            uiGroupBox.Padding = new Padding(16, 10, 16, 18);
            uiGroupBox.Size = new Size(622, 478);
            uiGroupBox.TabIndex = 0;
            uiGroupBox.Text = "uiGroupBox";
            uiGroupBox.VisualStyle = Janus.Windows.UI.Dock.PanelVisualStyle.Office2007;
            // 
            // nodeGrid
            // 
            nodeGrid.AllowColumnDrag = false;
            nodeGrid.AlternatingRowFormatStyle.BackColor = Color.Empty;
            nodeGrid.AutomaticSort = false;
            nodeGrid.BackColor = Color.WhiteSmoke;
            nodeGrid.CellToolTip = Janus.Windows.GridEX.CellToolTip.TruncatedText;
            nodeGrid.ColumnAutoResize = true;
            nodeGrid.ControlStyle.ControlTextColor = Color.Black;
            gridLayout.LayoutString = resources.GetString("nodeGrid_DesignTimeLayout.LayoutString");
            nodeGrid.DesignTimeLayout = gridLayout;
            nodeGrid.Dock = DockStyle.Bottom;
            nodeGrid.FocusCellFormatStyle.BackColor = Color.LightGray;
            nodeGrid.FocusStyle = Janus.Windows.GridEX.FocusStyle.Solid;
            nodeGrid.Font = new Font("Tahoma", 9F);
            nodeGrid.GridLineColor = Color.DimGray;
            nodeGrid.GridLineStyle = Janus.Windows.GridEX.GridLineStyle.Solid;
            nodeGrid.GroupByBoxVisible = false;
            nodeGrid.HideSelection = Janus.Windows.GridEX.HideSelection.HighlightInactive;
            nodeGrid.Location = new Point(19, 96);
            nodeGrid.Margin = new Padding(15);
            nodeGrid.Name = "nodeGrid";
            nodeGrid.Office2007ColorScheme = Janus.Windows.GridEX.Office2007ColorScheme.Default;
            nodeGrid.RowFormatStyle.BackColor = Color.WhiteSmoke;
            nodeGrid.RowFormatStyle.BackColorGradient = Color.Gainsboro;
            nodeGrid.RowFormatStyle.BackgroundGradientMode = Janus.Windows.GridEX.BackgroundGradientMode.Vertical;
            nodeGrid.RowFormatStyle.FontBold = Janus.Windows.GridEX.TriState.True;
            nodeGrid.SelectedFormatStyle.BackColor = Color.LightGray;
            nodeGrid.SelectedFormatStyle.FontBold = Janus.Windows.GridEX.TriState.True;
            nodeGrid.SelectedInactiveFormatStyle.BackColor = Color.WhiteSmoke;
            nodeGrid.Size = new Size(584, 361);
            nodeGrid.TabIndex = 7;
            nodeGrid.TableHeaderFormatStyle.BackColor = Color.WhiteSmoke;
            nodeGrid.TableHeaderFormatStyle.BackColorGradient = Color.Gainsboro;
            nodeGrid.TableHeaderFormatStyle.BackgroundGradientMode = Janus.Windows.GridEX.BackgroundGradientMode.Center;
            nodeGrid.TableHeaderFormatStyle.FontBold = Janus.Windows.GridEX.TriState.True;
            nodeGrid.TableHeaderFormatStyle.ForeColor = Color.OrangeRed;
            nodeGrid.ThemedAreas = Janus.Windows.GridEX.ThemedArea.None;
            nodeGrid.TreeLineColor = Color.DimGray;
            nodeGrid.UpdateMode = Janus.Windows.GridEX.UpdateMode.CellUpdate;
            nodeGrid.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007;
            nodeGrid.VisualStyleAreas.CheckBoxStyle = Janus.Windows.GridEX.VisualStyle.Office2007;
            // 
            // panelInfo
            // 
            panelInfo.BackgroundImageLayout = ImageLayout.Stretch;
            panelInfo.BorderStyle = BorderStyle.FixedSingle;
            panelInfo.Controls.Add(labelHelp);
            panelInfo.Controls.Add(label3);
            panelInfo.Location = new Point(19, 19);
            panelInfo.Name = "panelInfo";
            panelInfo.Size = new Size(581, 59);
            panelInfo.TabIndex = 6;
            // 
            // labelHelp
            // 
            labelHelp.BackColor = Color.Transparent;
            labelHelp.Dock = DockStyle.Left;
            labelHelp.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
            labelHelp.ForeColor = Color.Black;
            labelHelp.ImageAlign = ContentAlignment.TopRight;
            labelHelp.Location = new Point(0, 0);
            labelHelp.Name = "labelHelp";
            labelHelp.Padding = new Padding(5);
            labelHelp.Size = new Size(532, 57);
            labelHelp.TabIndex = 4;
            labelHelp.Text = "$Inserire nome progetto";
            // 
            // label3
            // 
            label3.BackColor = Color.Transparent;
            label3.Dock = DockStyle.Fill;
            label3.ForeColor = Color.Black;
            label3.ImageAlign = ContentAlignment.TopRight;
            label3.Location = new Point(0, 0);
            label3.Name = "label3";
            label3.Size = new Size(579, 57);
            label3.TabIndex = 5;
            // 
            // SelectBabelFishObject
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(672, 576);
            ControlBox = false;
            Controls.Add(panelMain);
            Controls.Add(splitter1);
            Controls.Add(tableLayoutPanelCtrl);
            DoubleBuffered = true;
            EnableGlass = false;
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            KeyPreview = true;
            Name = "SelectBabelFishObject";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "ModBasNodesForm";
            KeyPress += NewProjectForm_KeyPress;
            tableLayoutPanelCtrl.ResumeLayout(false);
            panelMain.ResumeLayout(false);
            ((ISupportInitialize)uiGroupBox).EndInit();
            uiGroupBox.ResumeLayout(false);
            ((ISupportInitialize)nodeGrid).EndInit();
            panelInfo.ResumeLayout(false);
            ResumeLayout(false);
        }
    }

    /// <summary>
    /// One grid row, and the Obj it carries is what the dialog returns.
    /// </summary>
    public class FormObject
    {
        public FormObject()
        {
            Selected = false;
           
        }
        public object Obj { get; set; }
        public bool Selected { get; set; }
        public string LanIpAddress { get; set; }
        public string UserDescription { get; set; }
        public string MacAddress { get; set; }
        public string UnivocalCode { get; set; }
    }

    /// <summary>
    /// The handler sets cancel through the out parameter.
    /// </summary>
    public delegate void GUICommandEventWithCancelHandler(object sender, object param, out bool cancel);
    /// <summary>
    /// Only File is given a value; the rest follow in order, so Info is 8.
    /// </summary>
    public enum Menu
    {
        File = 0,
        FileMatricial,
        FilePlant,
        Edit,
        Device,
        Tools,
        View,
        Language,
        Info
    }
}
