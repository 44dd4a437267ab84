/*
 * Swaps a Telerik grid column's filtering control for a new one and closes the popup that hosts it
 * once its apply-filter button is clicked. OnAttached creates the control and subscribes to its
 * Loaded event. The button is looked up by its template part name only after Loaded, because the
 * control's visual children are not there before then. The button's Click handler then closes the
 * nearest Popup ancestor. OnDetaching removes both handlers.
 */
namespace CalraVia.BTValidityManagerWpf {
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Interactivity;
    using Telerik.Windows.Controls;
    using Telerik.Windows.Controls.GridView;

    public class ClosePopupOnApplyFilterBehavior : Behavior<GridViewBoundColumnBase> {
        private FilteringControl customFilteringControl;
        private Button applyFilterButton;

        protected override void OnAttached() {
            this.customFilteringControl = new FilteringControl();
            this.customFilteringControl.Loaded += new RoutedEventHandler(this.OnFilteringControlLoaded);
            base.AssociatedObject.FilteringControl = this.customFilteringControl;
        }

        private void OnApplyFilter(object sender, RoutedEventArgs e) {
            Popup parentOfType = this.applyFilterButton.ParentOfType<Popup>();
            if (parentOfType != null) {
                parentOfType.IsOpen = false;
            }
        }

        private void OnFilteringControlLoaded(object sender, RoutedEventArgs e) {
            // If no child button has this name, the field stays null, no Click handler is
            // attached, and the popup is never closed by this behavior.
            this.applyFilterButton = (from b in this.customFilteringControl.ChildrenOfType<Button>()
                where b.Name == "PART_ApplyFilterButton"
                select b).FirstOrDefault<Button>();
            if (this.applyFilterButton != null) {
                this.applyFilterButton.Click += new RoutedEventHandler(this.OnApplyFilter);
            }
        }

        protected override void OnDetaching() {
            if (this.applyFilterButton != null) {
                this.applyFilterButton.Click -= new RoutedEventHandler(this.OnApplyFilter);
            }
            this.customFilteringControl.Loaded -= new RoutedEventHandler(this.OnFilteringControlLoaded);
        }
    }
}
