// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): the list whose selected items a dropped grid hands on.
using System.Collections;

namespace System.Windows.Controls
{
    public class ListBox
    {
        public IList SelectedItems { get; set; }
    }
}
