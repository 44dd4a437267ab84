using System;
using System.Windows;
using System.Windows.Controls;

namespace CalraVia.GUI.CommonComponents.Buttons
{
    /// <summary>
    /// A square button of the GUI (its image comes from the theme, by Tag): raises ButtonClicked
    /// when clicked; Enabled and Visible switch it on/off and show/hide it.
    /// </summary>
    public partial class ButtonSquare : Button
    {
        public event EventHandler ButtonClicked;

        public bool Enabled
        {
            get { return IsEnabled; }
            set { IsEnabled = value; }
        }

        public bool Visible
        {
            get { return Visibility == Visibility.Visible; }
            set { Visibility = value ? Visibility.Visible : Visibility.Collapsed; }
        }

        protected override void OnClick()
        {
            base.OnClick();
            EventHandler handler = ButtonClicked;
            if (handler != null)
                handler(this, EventArgs.Empty);
        }
    }
}
