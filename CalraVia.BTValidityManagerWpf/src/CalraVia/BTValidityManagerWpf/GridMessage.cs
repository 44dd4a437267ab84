using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.BTValidityManagerWpf
{
    /// <summary>
    /// One row of the validity grids: the severity (shown as an icon), the text, the validity item it
    /// stands for, a tag, and whether its step is enabled (rows of disabled steps are greyed and
    /// ignore double-clicks).
    /// </summary>
    public class GridMessage
    {
        public GridMessage(Severity msgType, string desc, object entytyRef, object tag, bool enabled)
        {
            MsgType = msgType;
            Desc = desc;
            EntytyRef = entytyRef;
            Tag = tag;
            Enabled = enabled;
        }

        public Severity MsgType { get; private set; }

        public string Desc { get; private set; }

        public object EntytyRef { get; private set; }

        public object Tag { get; private set; }

        public bool Enabled { get; private set; }
    }
}
