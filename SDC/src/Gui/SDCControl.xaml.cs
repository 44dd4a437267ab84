/*
 * A WPF user control that loads its minimize and close icons, turns left clicks on them into the
 * internal Minimized and Closed events, and relays size changes of its control area as up to three
 * internal events. The mode constructor first runs the plain constructor, so the icons are loaded
 * before they are hidden. SetBusy shows or clears the wait cursor by sending the change through
 * ThreadSafetyHelper to SetCursor, packing the cursor into an argument array.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Imaging;

using CalraVia.SDC.Manager;
using CalraVia.GUI.CommonComponents.ThreadSafety;

namespace CalraVia.SDC.Gui {
	/// <summary>
	/// Interaction logic for SDCControl.xaml
	/// </summary>
	public partial class SDCControl : UserControl {
		public SDCControl () {
			InitializeComponent ();
			InitTags ();

            // The relative pack URIs resolve inside the SDC assembly, so the images must be built
            // into it as resources.
            this.minimize.Source = new BitmapImage(new Uri("/SDC;component/Resources/riduci.png", UriKind.Relative));
            this.close.Source = new BitmapImage(new Uri("/SDC;component/Resources/chiudi.png", UriKind.Relative));
		}

		/// <summary>
		/// Hidden keeps the minimize icon's layout space. Static mode then collapses both icons,
		/// which overrides that and frees the space.
		/// </summary>
		public SDCControl (SDCMode mode) : this () {
			HideMinimizeButton ();
			if (mode == SDCMode.Static) {
                // Hide minimize and close buttons
                HideButtonsRow();
            }
		}

		private void InitTags () {
			this.SDCLayoutPanel.Tag = "grids/WPFGrid";
		}

        private void HideButtonsRow()
        {
            this.minimize.Visibility = Visibility.Collapsed;
            this.close.Visibility = Visibility.Collapsed;
        }

        internal void HideMinimizeButton() {
            this.minimize.Visibility = Visibility.Hidden;
        }

        #region Events Handling
        internal event EventHandler Closed;
        /// <summary>
        /// The sender passed on is the clicked image, not this control. The null check skips
        /// raising when nothing is subscribed.
        /// </summary>
        private void CloseSdc (Object sender, MouseButtonEventArgs e) {
            if (Closed != null) {
                Closed (sender, e);
            }
        }

        internal event EventHandler Minimized;
        private void MinimizeSdc (Object sender, MouseButtonEventArgs e) {
            if (Minimized != null) {
                Minimized (sender, e);
            }
        }
        #endregion

        private void minimize_MouseLeftButtonDown (object sender, MouseButtonEventArgs e) {
            MinimizeSdc (sender, e);
        }

        private void close_MouseLeftButtonDown (object sender, MouseButtonEventArgs e) {
            CloseSdc (sender, e);
        }

        #region Size Handling
        internal event EventHandler ControlAreaSizeChanged;        
        /// <summary>
        /// One resize can raise all three events. For example, a change in width only raises
        /// ControlAreaSizeChanged and ControlWidthChanged, but not ControlHeightChanged.
        /// </summary>
        private void ControlArea_SizeChanged (object sender, SizeChangedEventArgs e) {
            if (ControlAreaSizeChanged != null) {
                ControlAreaSizeChanged (sender, e);
            }
            if (ControlWidthChanged != null && e.WidthChanged) {
                ControlWidthChanged (sender, e);
            }

            if (ControlHeightChanged != null && e.HeightChanged) {
                ControlHeightChanged(sender, e);
            }
        }

        internal event EventHandler ControlWidthChanged;
        internal event EventHandler ControlHeightChanged;
        #endregion

        #region Busy management
        public void SetBusy(bool busy) {
            // Passing null removes the wait cursor set on this control.
            SafeSetCursor(busy ? System.Windows.Input.Cursors.Wait : null);
        }

        // sicuro: da qualsiasi parte invocata
        // collegato a GUI -> invoke
        private void SafeSetCursor(System.Windows.Input.Cursor cursor)
        {
            ThreadSafetyHelper.SafeUpdateUI(this, new SafeUpdateUICallerMultiParams(SetCursor), new object[] { cursor });
        }

        // UNSAFE
        private void SetCursor(params object[] args)
        {
            // args[0] must be a Cursor or null, or the cast throws. SafeSetCursor always sends a
            // one-element array.
            Cursor = (System.Windows.Input.Cursor)args[0];
        }
        #endregion
    }
}
