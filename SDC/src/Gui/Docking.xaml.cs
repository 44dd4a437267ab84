using System.Windows.Controls;

namespace CalraVia.SDC.Gui
{
    /// <summary>
    /// Interaction logic for Docking.xaml: the two panels of a step's splitter column.
    /// </summary>
    public partial class Docking : UserControl
    {
        public Docking()
        {
            InitializeComponent();
        }
    }
}
