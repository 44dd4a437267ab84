/*
 * Shows a dialog that asks the user for a page name and returns it in PageName. The OK button is
 * enabled only while the edit box holds more than whitespace. Pressing Enter anywhere in the form
 * acts as OK, but only while OK is enabled. OK stores the trimmed text and closes with
 * DialogResult.OK. Cancel closes with DialogResult.Cancel and leaves PageName as the constructor
 * argument. Captions come from Localize, so a language must be set before the form is built.
 */
namespace CalraVia.GalviVex.Gui
{
    using CalraVia.GalviVex.Localization;
    using CalraVia.GalviVex.Utility;
    using DevComponents.DotNetBar;
    using Janus.Windows.UI;
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    internal class PageNameForm : Office2007Form
    {
        private IContainer components;
        private Splitter splitter1;
        private TableLayoutPanel tableLayoutPanelCtrl;
        private Janus.Windows.EditControls.UIButton uiButtonOK;
        private Janus.Windows.EditControls.UIButton uiButtonCancel;
        private Panel panel1;
        private Janus.Windows.EditControls.UIGroupBox uiGroupBox;
        private Panel panelHelp;
        private Label labelHelp;
        private Label label3;
        private Janus.Windows.GridEX.EditControls.MaskedEditBox maskedEditBox;

        /// <summary>
        /// Holds the constructor argument until OK replaces it with the trimmed box text; after
        /// Cancel it still holds the original value.
        /// </summary>
        internal string PageName { get; private set; }

        internal PageNameForm(string pageName)
        {
            // InitializeTags and SetText dereference controls that InitializeComponent creates, so
            // it must run first.
            this.InitializeComponent();
            this.InitializeTags();
            this.SetText();
            this.PageName = pageName;
            // This replaces the form size that InitializeComponent derived from its ClientSize.
            this.Size = new Size(360, 270);
            ThemeUtils.ApplyTheme(this);
        }

        private void InitializeTags()
        {
            base.Tag = "standardForm/mainOffice2007Form";
            this.splitter1.Tag = "standardForm/splitter";
            this.panelHelp.Tag = "standardForm/panelInfo";
            this.tableLayoutPanelCtrl.Tag = "standardForm/tableLayoutPanel";
        }

        private void SetText()
        {
            this.Text = Localize.GetString("GalviVex.PageNameForm.RenameTabPage");
            this.uiButtonOK.Text = Localize.GetString("GalviVex.PageNameForm.Ok");
            this.uiButtonCancel.Text = Localize.GetString("GalviVex.PageNameForm.Cancel");
            this.uiGroupBox.Text = Localize.GetString("GalviVex.PageNameForm.gbText");
            this.labelHelp.Text = Localize.GetString("GalviVex.PageNameForm.helpText");
        }

        private void maskedEditBox_TextChanged(object sender, EventArgs e)
        {
            // A blank or all-space entry such as "   " trims to empty and keeps OK disabled, so an
            // empty name can never be confirmed.
            this.uiButtonOK.Enabled = (((Janus.Windows.GridEX.EditControls.MaskedEditBox)sender).Text.Trim() != string.Empty);
        }

        private void uiButtonCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// KeyPreview is set in InitializeComponent, so this handler sees keys before the focused
        /// control does.
        /// </summary>
        private void NewProjectForm_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (e.KeyChar != '\r')
            {
                return;
            }
            // This check applies the same non-blank rule as the button, so Enter cannot confirm an
            // empty name. The null EventArgs is harmless because uiButtonOK_Click never reads it.
            if (this.uiButtonOK.Enabled)
            {
                this.uiButtonOK_Click(this.uiButtonOK, null);
            }
        }

        private void uiButtonOK_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.OK;
            // Surrounding spaces are dropped, so " Main " is stored as "Main".
            this.PageName = this.maskedEditBox.Text.Trim();
            this.Close();
        }

        private void NewProjectForm_Shown(object sender, EventArgs e)
        {
            // Focus is moved in Shown rather than in the constructor because the control cannot
            // take focus before the form is visible.
            this.maskedEditBox.Focus();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// OK starts disabled and is enabled only by maskedEditBox_TextChanged. The edit box
        /// accepts at most 15 characters. Enter and Shown are wired here to the handlers above.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(PageNameForm));
            this.splitter1 = new Splitter();
            this.uiButtonOK = new Janus.Windows.EditControls.UIButton();
            this.uiButtonCancel = new Janus.Windows.EditControls.UIButton();
            this.tableLayoutPanelCtrl = new TableLayoutPanel();
            this.panel1 = new Panel();
            this.uiGroupBox = new Janus.Windows.EditControls.UIGroupBox();
            this.panelHelp = new Panel();
            this.labelHelp = new Label();
            this.label3 = new Label();
            this.maskedEditBox = new Janus.Windows.GridEX.EditControls.MaskedEditBox();
            this.tableLayoutPanelCtrl.SuspendLayout();
            this.panel1.SuspendLayout();
            this.uiGroupBox.BeginInit();
            this.uiGroupBox.SuspendLayout();
            this.panelHelp.SuspendLayout();
            base.SuspendLayout();
            this.splitter1.BackColor = Color.FromArgb(0xff, 0x66, 0x22);
            this.splitter1.Dock = DockStyle.Bottom;
            this.splitter1.Enabled = false;
            this.splitter1.Location = new Point(0, 0xbd);
            this.splitter1.Name = "splitter1";
            this.splitter1.Size = new Size(0x162, 3);
            this.splitter1.TabIndex = 0x1b;
            this.splitter1.TabStop = false;
            this.uiButtonOK.Anchor = AnchorStyles.None;
            this.uiButtonOK.Enabled = false;
            this.uiButtonOK.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            this.uiButtonOK.Image = (Image)resources.GetObject("uiButtonOK.Image");
            this.uiButtonOK.Location = new Point(0x91, 12);
            this.uiButtonOK.Name = "uiButtonOK";
            this.uiButtonOK.Office2007ColorScheme = Janus.Windows.UI.Office2007ColorScheme.Silver;
            this.uiButtonOK.ShowFocusRectangle = false;
            this.uiButtonOK.Size = new Size(100, 0x19);
            this.uiButtonOK.TabIndex = 1;
            this.uiButtonOK.Text = "$Conferm";
            this.uiButtonOK.VisualStyle = VisualStyle.Office2007;
            this.uiButtonOK.Click += new EventHandler(this.uiButtonOK_Click);
            this.uiButtonCancel.Anchor = AnchorStyles.None;
            this.uiButtonCancel.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            this.uiButtonCancel.Image = (Image)resources.GetObject("uiButtonCancel.Image");
            this.uiButtonCancel.Location = new Point(0xfb, 12);
            this.uiButtonCancel.Name = "uiButtonCancel";
            this.uiButtonCancel.Office2007ColorScheme = Janus.Windows.UI.Office2007ColorScheme.Silver;
            this.uiButtonCancel.ShowFocusRectangle = false;
            this.uiButtonCancel.Size = new Size(100, 0x19);
            this.uiButtonCancel.TabIndex = 2;
            this.uiButtonCancel.Text = "$Annula";
            this.uiButtonCancel.VisualStyle = VisualStyle.Office2007;
            this.uiButtonCancel.Click += new EventHandler(this.uiButtonCancel_Click);
            this.tableLayoutPanelCtrl.BackColor = Color.WhiteSmoke;
            this.tableLayoutPanelCtrl.BackgroundImage = (Image)resources.GetObject("tableLayoutPanelCtrl.BackgroundImage");
            this.tableLayoutPanelCtrl.BackgroundImageLayout = ImageLayout.Stretch;
            this.tableLayoutPanelCtrl.ColumnCount = 5;
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelCtrl.ColumnStyles.Add(new ColumnStyle());
            this.tableLayoutPanelCtrl.Controls.Add(this.uiButtonOK, 1, 0);
            this.tableLayoutPanelCtrl.Controls.Add(this.uiButtonCancel, 4, 0);
            this.tableLayoutPanelCtrl.Dock = DockStyle.Bottom;
            this.tableLayoutPanelCtrl.Location = new Point(0, 0xc0);
            this.tableLayoutPanelCtrl.Name = "tableLayoutPanelCtrl";
            this.tableLayoutPanelCtrl.RowCount = 1;
            this.tableLayoutPanelCtrl.RowStyles.Add(new RowStyle(SizeType.Percent, 100f));
            this.tableLayoutPanelCtrl.Size = new Size(0x162, 50);
            this.tableLayoutPanelCtrl.TabIndex = 0x1a;
            this.panel1.BackColor = Color.Transparent;
            this.panel1.Controls.Add(this.uiGroupBox);
            this.panel1.Dock = DockStyle.Fill;
            this.panel1.Location = new Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Padding = new Padding(0x19, 0x14, 0x19, 0x19);
            this.panel1.Size = new Size(0x162, 0xbd);
            this.panel1.TabIndex = 0x1c;
            this.uiGroupBox.BackColor = Color.Transparent;
            this.uiGroupBox.Controls.Add(this.panelHelp);
            this.uiGroupBox.Controls.Add(this.maskedEditBox);
            this.uiGroupBox.Dock = DockStyle.Fill;
            this.uiGroupBox.Font = new Font("Tahoma", 9f, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.uiGroupBox.Location = new Point(0x19, 20);
            this.uiGroupBox.Name = "uiGroupBox";
            this.uiGroupBox.Office2007ColorScheme = Janus.Windows.UI.Office2007ColorScheme.Silver;
            this.uiGroupBox.Size = new Size(0x130, 0x90);
            this.uiGroupBox.TabIndex = 0;
            this.uiGroupBox.Text = "uiGroupBox";
            this.uiGroupBox.VisualStyle = Janus.Windows.UI.Dock.PanelVisualStyle.Office2007;
            this.panelHelp.BackgroundImage = (Image)resources.GetObject("panelHelp.BackgroundImage");
            this.panelHelp.BackgroundImageLayout = ImageLayout.Stretch;
            this.panelHelp.BorderStyle = BorderStyle.FixedSingle;
            this.panelHelp.Controls.Add(this.labelHelp);
            this.panelHelp.Controls.Add(this.label3);
            this.panelHelp.Location = new Point(0x13, 0x13);
            this.panelHelp.Name = "panelHelp";
            this.panelHelp.Size = new Size(0x107, 0x3b);
            this.panelHelp.TabIndex = 6;
            this.labelHelp.BackColor = Color.Transparent;
            this.labelHelp.Dock = DockStyle.Left;
            this.labelHelp.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            this.labelHelp.ForeColor = Color.Black;
            this.labelHelp.ImageAlign = ContentAlignment.TopRight;
            this.labelHelp.Location = new Point(0, 0);
            this.labelHelp.Name = "labelHelp";
            this.labelHelp.Padding = new Padding(5);
            this.labelHelp.Size = new Size(220, 0x39);
            this.labelHelp.TabIndex = 4;
            this.labelHelp.Text = "$Inserire nome progetto";
            this.label3.BackColor = Color.Transparent;
            this.label3.Dock = DockStyle.Fill;
            this.label3.ForeColor = Color.Black;
            this.label3.Image = (Image)resources.GetObject("label3.Image");
            this.label3.ImageAlign = ContentAlignment.TopRight;
            this.label3.Location = new Point(0, 0);
            this.label3.Name = "label3";
            this.label3.Size = new Size(0x105, 0x39);
            this.label3.TabIndex = 5;
            this.maskedEditBox.AccessibleRole = AccessibleRole.None;
            this.maskedEditBox.BackColor = Color.FromArgb(0xe0, 0xe0, 0xe0);
            this.maskedEditBox.Font = new Font("Tahoma", 9f, FontStyle.Regular, GraphicsUnit.Point, 0);
            this.maskedEditBox.ForeColor = Color.SteelBlue;
            this.maskedEditBox.ImeMode = ImeMode.On;
            this.maskedEditBox.IncludeLiterals = false;
            this.maskedEditBox.Location = new Point(60, 0x60);
            this.maskedEditBox.MaxLength = 15;
            this.maskedEditBox.Name = "maskedEditBox";
            this.maskedEditBox.Office2007ColorScheme = Janus.Windows.GridEX.Office2007ColorScheme.Silver;
            this.maskedEditBox.Size = new Size(0xb8, 0x16);
            this.maskedEditBox.TabIndex = 0;
            this.maskedEditBox.VisualStyle = Janus.Windows.GridEX.VisualStyle.Office2007;
            this.maskedEditBox.TextChanged += new EventHandler(this.maskedEditBox_TextChanged);
            base.AutoScaleDimensions = new SizeF(6f, 13f);
            base.AutoScaleMode = AutoScaleMode.Font;
            base.ClientSize = new Size(0x162, 0xf2);
            base.ControlBox = false;
            base.Controls.Add(this.panel1);
            base.Controls.Add(this.splitter1);
            base.Controls.Add(this.tableLayoutPanelCtrl);
            this.EnableGlass = false;
            base.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            base.Icon = (Icon)resources.GetObject("$this.Icon");
            base.KeyPreview = true;
            base.Name = "PageNameForm";
            base.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "NewProjectForm";
            base.Shown += new EventHandler(this.NewProjectForm_Shown);
            base.KeyPress += new KeyPressEventHandler(this.NewProjectForm_KeyPress);
            this.tableLayoutPanelCtrl.ResumeLayout(false);
            this.panel1.ResumeLayout(false);
            this.uiGroupBox.EndInit();
            this.uiGroupBox.ResumeLayout(false);
            this.uiGroupBox.PerformLayout();
            this.panelHelp.ResumeLayout(false);
            base.ResumeLayout(false);
        }
    }
}
