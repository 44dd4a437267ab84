using System.Windows.Forms;
using CalraVia.GUI.Core.Magrathea;
using CalraVia.GUI.CommonComponents;

namespace CalraVia.GalviVex.Gui
{
    internal class GalviVex : MagratheaControl
    {
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Panel panelGridPars;
        private Panel panelGrid;

        public GalviVex()
        {
            InitializeComponent();
            Format();
        }

        internal void AddControl(Control theControl)
        {
            panelGrid.Controls.Add(theControl);
        }

        internal bool GetInvokeRequired()
        {
            bool invoke = false;
            IGalviVexControl dynamicControl;
            foreach (Control control in panelGrid.Controls)
            {
                if (control is IGalviVexControl)
                {
                    dynamicControl = (control as IGalviVexControl);
                    if (dynamicControl.GetInvokeRequired())
                    {
                        invoke = true;
                        break;
                    }
                }
                else
                {
                    if (control.InvokeRequired)
                    {
                        invoke = true;
                        break;
                    }
                }
            }
            return invoke || InvokeRequired;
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
            panelGridPars = new Panel();
            panelGrid = new Panel();
            SuspendLayout();
            // 
            // panelGridPars
            // 
            panelGridPars.Dock = DockStyle.Fill;
            panelGridPars.Location = new System.Drawing.Point(20, 54);
            panelGridPars.Name = "panelGridPars";
            panelGridPars.Size = new System.Drawing.Size(660, 419);
            panelGridPars.TabIndex = 4;


            // panelGrid

            panelGrid.BackColor = System.Drawing.Color.Transparent;
            panelGrid.Dock = DockStyle.Fill;
            panelGrid.Location = new System.Drawing.Point(0, 0);
            panelGrid.Name = "panelGrid";
            panelGrid.Size = new System.Drawing.Size(192, 110);
            panelGrid.TabIndex = 8;
            // 
            // GalviVex
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            BackColor = System.Drawing.Color.Transparent;
            Controls.Add(panelGrid);
            this.DoubleBuffered = true;
            Margin = new System.Windows.Forms.Padding(0);
            Name = "GalviVex";
            Size = new System.Drawing.Size(192, 110);
            ResumeLayout(false);
        }

        #endregion
    }
}
