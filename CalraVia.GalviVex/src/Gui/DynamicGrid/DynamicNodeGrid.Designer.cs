using System.Drawing;
using System.Windows.Forms;
using CalraVia.GalviVex.Utility;
using CalraVia.GUI.Core.Panels;
using CalraVia.GUI.CommonComponents;

namespace CalraVia.GalviVex.Gui.DynamicGrid
{
    internal class DynamicNodeGrid : UserControl
    {
        private System.ComponentModel.IContainer components;

        private TableLayoutPanel tbLayout;
        private Label lblComment;
        private PanelEx helpPanel;
        private System.Windows.Forms.Label lblCommentHeader;
        internal DynamicNodeGrid()
        {
            InitializeComponent();
            
            this.Dock = DockStyle.Fill;
            SetCommentsFont();
            InitTags();
            ThemeUtils.ApplyTheme(this);

            this.SetStyle(System.Windows.Forms.ControlStyles.AllPaintingInWmPaint, true);
            this.SetStyle(System.Windows.Forms.ControlStyles.UserPaint, true);
            this.SetStyle(System.Windows.Forms.ControlStyles.OptimizedDoubleBuffer, true);
        }

        private void SetCommentsFont()
        {
            lblCommentHeader.Font = new Font(CommonConstants.GraphicsComponentsFont, FontStyle.Bold);
            lblComment.Font = CommonConstants.GraphicsComponentsFont;
        }

        private void InitTags()
        {
            helpPanel.Tag = "parametersManager/parMgrHelpPanel";
        }

        internal void AddControl(Control control, int column, int row)
        {
            tbLayout.Controls.Add(control, column, row);
        }

        internal void SetColumnSpan(Control control, int columnSpan)
        {
            tbLayout.SetColumnSpan(control, columnSpan);
        }

        internal void SetRowSpan(Control control, int rowSpan)
        {
            tbLayout.SetRowSpan(control, rowSpan);
        }

        internal void HideHelpPanel()
        {
            if (this.tbLayout.RowStyles.Count > 3)
            {
            this.helpPanel.Visible = false;
            this.tbLayout.Controls.Remove(this.helpPanel);
            this.tbLayout.RowStyles.RemoveAt(3);
            this.tbLayout.RowCount -= 1;
            }        
        }

        public bool GetInvokeRequired()
        {           
            return InvokeRequired;
        }

        internal void SetCommentHeader(string commentHeader)
        {
            lblCommentHeader.Text = commentHeader;
        }

        internal void SetComment(string comment)
        {
            lblComment.Text = comment;
        }

        internal void SetComments(string commentHeader, string comment)
        {
            SetCommentHeader(commentHeader);
            SetComment(comment);
        }

        internal void ResetCommentHeader()
        {
            lblCommentHeader.Text = string.Empty;
        }

        internal void ResetComment()
        {
            lblComment.Text = string.Empty;
        }

        internal void ResetComments()
        {
            ResetComment();
            ResetCommentHeader();
        }

       
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tbLayout = new TableLayoutPanel();
            this.helpPanel = new PanelEx();
            this.lblComment = new Label();
            this.lblCommentHeader = new System.Windows.Forms.Label();
            this.tbLayout.SuspendLayout();
            this.helpPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // tbLayout
            // 
            this.tbLayout.BackColor = Color.Transparent;
            this.tbLayout.ColumnCount = 1;
            this.tbLayout.ColumnStyles.Add(new ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tbLayout.Controls.Add(this.helpPanel, 0, 3);
            this.tbLayout.Dock = DockStyle.Fill;
            this.tbLayout.Location = new Point(0, 0);
            this.tbLayout.Name = "tbLayout";
            this.tbLayout.RowCount = 4;
            this.tbLayout.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tbLayout.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, 25F));
            this.tbLayout.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            this.tbLayout.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, 90F));
            this.tbLayout.Size = new Size(297, 229);
            this.tbLayout.TabIndex = 0;
            // 
            // helpPanel
            // 
            this.helpPanel.BackColor = Color.Transparent;
            this.helpPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.helpPanel.BorderColor = Color.Gray;
            this.helpPanel.BorderStyle = BorderStyle.FixedSingle;
            this.helpPanel.BorderWidth = 1;
            this.helpPanel.Controls.Add(this.lblComment);
            this.helpPanel.Controls.Add(this.lblCommentHeader);
            this.helpPanel.Dock = DockStyle.Fill;
            this.helpPanel.Location = new Point(1, 141);
            this.helpPanel.Margin = new System.Windows.Forms.Padding(1, 2, 1, 0);
            this.helpPanel.Name = "helpPanel";
            this.helpPanel.Size = new Size(295, 88);
            this.helpPanel.TabIndex = 0;
            // 
            // lblComment
            // 
            this.lblComment.Dock = DockStyle.Bottom;
            this.lblComment.Font = new Font("Arial", 9F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblComment.Location = new Point(0, 28);
            this.lblComment.Name = "lblComment";
            this.lblComment.Size = new Size(293, 58);
            this.lblComment.TabIndex = 1;
            // 
            // lblCommentHeader
            // 
            this.lblCommentHeader.Dock = DockStyle.Top;
            this.lblCommentHeader.Font = new Font("Arial", 9.75F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblCommentHeader.Location = new Point(0, 0);
            this.lblCommentHeader.Name = "lblCommentHeader";
            this.lblCommentHeader.Size = new Size(293, 24);
            this.lblCommentHeader.TabIndex = 0;
           
            // 
            // DynamicNodeGrid
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tbLayout);
            this.DoubleBuffered = true;
            this.Name = "DynamicNodeGrid";
            this.Size = new Size(297, 229);
            this.tbLayout.ResumeLayout(false);
            this.helpPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
