/*
 * Window owned by the caller that shows a header, a message and a localized abort button. Clicking
 * the button raises AbortClicked; the window does not close itself and leaves that to subscribers.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Utilities;
using Telerik.Windows.Controls;
using CalraVia.GUIMasterComponent;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// Interaction logic for UserActionWindow.xaml
    /// </summary>
    public partial class UserActionWindow : BTWindow
    {
        #region Constructors

        public UserActionWindow(Window owner, string header, string message)
        {
            this.InitializeComponent();
            this.Owner = owner;
            this.Header = header;
            this.txkmessage.Text = message;
            this.abortButton.ToolTip = Localize.GetString("button.abort.toolTip");
            this.txkAbort.Text = Localize.GetString("button.abort.toolTip");
        }

        #endregion

        #region Events

        public event EventHandler AbortClicked;

        #endregion

        #region Handlers

        /// <summary>
        /// Does nothing when no handler is attached, and the event arguments carry no data.
        /// </summary>
        private void abortButton_Click(object sender, RoutedEventArgs e)
        {
            if (this.AbortClicked != null)
                this.AbortClicked(this, new EventArgs());
        }

        #endregion

    }
}
