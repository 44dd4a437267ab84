using System.Windows;

namespace CalraVia.GUI.CommonComponents.WPFCustomComponents
{
    /// <summary>The program's WPF window: its Header is the window's title.</summary>
    public class BTWindow : Window
    {
        public string Header
        {
            get { return Title; }
            set { Title = value; }
        }
    }
}
