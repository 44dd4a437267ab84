using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Common;

namespace CalraVia.Protocol.ProtocolManager.GUI.Steps
{
    /// <summary>A page of the protocol wizard.</summary>
    public partial class Step
    {
        private bool _first;

        /// <summary>Checks the page's input and hands it on; false keeps the wizard on the page.</summary>
        public new virtual bool Validate()
        {
            return true;
        }

        public virtual bool IsFirst()
        {
            return _first;
        }

        public virtual bool SetFirst(bool isFirst)
        {
            return _first = isFirst;
        }

        public virtual bool IsLast()
        {
            return false;
        }

        /// <summary>Called when the wizard leaves the page.</summary>
        public virtual void UnInit()
        {
        }

        /// <summary>The page's frame: a group box that fills the page, with the text of the key and a flow of controls.</summary>
        protected FlowLayoutPanel AddGroup(string captionKey)
        {
            GroupBox group = new GroupBox { Dock = DockStyle.Fill, Text = ProtocolManagerContext.RM.GetString(captionKey) };
            FlowLayoutPanel flow = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, WrapContents = false };
            group.Controls.Add(flow);
            Controls.Add(group);
            Size = new System.Drawing.Size(594, 320);
            return flow;
        }
    }
}
