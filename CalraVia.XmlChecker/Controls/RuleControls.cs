using System.Collections.Generic;

namespace CalraVia.XmlChecker.Controls
{
    /// <summary>The conditions parsed from one XML element; all of them must be met.</summary>
    public class RuleControls
    {
        readonly List<BaseControl> _controls = new List<BaseControl>();

        public void Add(BaseControl control)
        {
            _controls.Add(control);
        }

        public IEnumerable<BaseControl> GetControls
        {
            get { return _controls; }
        }
    }
}
