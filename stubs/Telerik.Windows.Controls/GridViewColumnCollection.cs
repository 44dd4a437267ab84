// Stand-in for Telerik UI for WPF: the columns of a RadGridView, also found by UniqueName.
using System.Collections.ObjectModel;
using System.Linq;

namespace Telerik.Windows.Controls
{
    public class GridViewColumnCollection : Collection<GridViewColumn>
    {
        public GridViewColumn this[string uniqueName]
        {
            get { return this.FirstOrDefault(c => c.UniqueName == uniqueName); }
        }
    }
}
