/*
 * Shows validation messages in a tab control. A main tab's grid lists messages of owners without a
 * description key. Each active owner id that has a key gets its own tab. SetActiveConfiguration
 * stores the owner ids. Each SafeSetItemSource runs on the UI thread, rebuilds the owner tabs and
 * the hashtable that maps owner id to tab, and gives every grid a filtered copy of the messages.
 * FormatGrid configures every grid alike: it wires double-clicks on enabled rows to
 * validityItemDoubleClick and greys disabled rows. Checkbox changes are forwarded through two
 * internal events.
 */
namespace CalraVia.BTValidityManagerWpf {
    using CalraVia.BTValidityManagerWpf.Converter;
    using CalraVia.BTValidityManagerWpf.Utility;
    using CalraVia.Core.Validation.ProjectsValidity;
    using CalraVia.GUI.CommonComponents.Grids.TelerikGridView;
    using CalraVia.GUI.Template.v2;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Resources;
    using System.Runtime.CompilerServices;
    using System.Threading;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Data;
    using System.Windows.Interactivity;
    using System.Windows.Markup;
    using System.Windows.Media;
    using System.Windows.Threading;
    using Telerik.Windows;
    using Telerik.Windows.Controls;
    using Telerik.Windows.Controls.GridView;

    public partial class BTValidity : UserControl, IComponentConnector {
        private const string _radTabItemPrefix = "radTabItem_";
        private const string _radGridViewPrefix = "radGridView_";
        /// <summary>
        /// Maps an owner id to the resource key of its tab header. An owner in this map gets its
        /// own tab when active, and its messages are kept off the main grid.
        /// </summary>
        private Dictionary<int, string> _dictOwnerIdDescriptionKey;
        /// <summary>
        /// Maps an owner id to the tab currently in the tab control; rebuilt on every item-source
        /// update.
        /// </summary>
        private Hashtable htOwnerId_TabItem;
        private int _border;
        /// <summary>
        /// Active owner ids, empty until SetActiveConfiguration; while empty, only the main grid is
        /// filled.
        /// </summary>
        private List<int> _ownerIds = new List<int>();

        internal event EventHandler CheckBoxErrors_CheckedChanged;

        internal event EventHandler CheckBoxWarnings_CheckedChanged;

        public event ValidityItemDoubleClickHandler validityItemDoubleClick;

        public event ValidityStepEnabledHandler validityStepEnabled;

        public BTValidity(BTThemeParser themeParser, Dictionary<int, string> dictOwnerIdDescriptionKey) {
            // InitializeComponent creates the tab control and the main tab. The main grid must
            // exist before SetText, which casts the main tab's content to a grid and renames its
            // Desc column. The theme parser is stored before ApplyTheme and CreateGridView use it.
            this.InitializeComponent();
            this.htOwnerId_TabItem = new Hashtable();
            this._dictOwnerIdDescriptionKey = dictOwnerIdDescriptionKey;
            this.CreateMainGrid();
            this.InitTags();
            BTValidatorUtility.TP = themeParser;
            this.ApplyTheme();
            this.SetText();
        }

        internal void ApplyTheme() {
            if (BTValidatorUtility.TP != null) {
                BTValidatorUtility.TP.ApplyTheme(this);
            }
        }

        /// <summary>
        /// Checking and unchecking raise the same event, so handlers must read the state from the
        /// sender.
        /// </summary>
        private void checkBoxError_Checked(object sender, RoutedEventArgs e) {
            if (this.CheckBoxErrors_CheckedChanged != null) {
                this.CheckBoxErrors_CheckedChanged(sender, e);
            }
        }

        private void checkBoxError_Unchecked(object sender, RoutedEventArgs e) {
            if (this.CheckBoxErrors_CheckedChanged != null) {
                this.CheckBoxErrors_CheckedChanged(sender, e);
            }
        }

        private void checkBoxWarning_Checked(object sender, RoutedEventArgs e) {
            if (this.CheckBoxWarnings_CheckedChanged != null) {
                this.CheckBoxWarnings_CheckedChanged(sender, e);
            }
        }

        private void checkBoxWarning_Unchecked(object sender, RoutedEventArgs e) {
            if (this.CheckBoxWarnings_CheckedChanged != null) {
                this.CheckBoxWarnings_CheckedChanged(sender, e);
            }
        }

        private void CreateMainGrid() {
            RadGridView rgv = new RadGridView {
                Name = "radGridViewMainGrid"
            };
            this.FormatGrid(rgv);
            this.radTabItemMainTab.Content = rgv;
        }

        private RadGridView CreateGridView(int ownerId) {
            RadGridView radGridView = new RadGridView();
            // The absolute value keeps the name a valid element name, which a minus sign would not
            // be: owner -7 gives radGridView_7.
            radGridView.Name = "radGridView_" + Math.Abs(ownerId);
            this.FormatGrid(radGridView);
            BTValidatorUtility.TP.ApplyTheme(radGridView);
            return radGridView;
        }

        private RadTabItem CreateTabItem(int ownerId) {
            // The header key lookup throws for an owner missing from the map; UpdateGraphic only
            // calls this for owners the map contains.
            return new RadTabItem { 
                Name = "radTabItem_" + Math.Abs(ownerId),
                Header = BTValidatorUtility.GetString(this._dictOwnerIdDescriptionKey[ownerId]),
                Content = this.CreateGridView(ownerId)
            };
        }

        private void FormatGrid(RadGridView radGridView) {
            if (radGridView != null) {
                radGridView.Tag = "grids/radGridView";
                radGridView.AutoGenerateColumns = false;
                radGridView.ColumnWidth = new GridViewLength(1.0, GridViewLengthUnitType.Star);
                radGridView.IsFilteringAllowed = true;
                radGridView.RowIndicatorVisibility = Visibility.Collapsed;
                radGridView.ShowColumnHeaders = true;
                radGridView.ShowGroupPanel = false;
                radGridView.RowHeight = 20.0;
                // Columns in order: a hidden Tag column; a 40 px Type icon column bound to MsgType
                // through the converter, with a custom filtering control; the Desc text column;
                // and a hidden EntytyRef column. SetText resets the Desc header when the language
                // changes.
                GridViewDataColumn column = new GridViewDataColumn {
                    IsFilterable = false,
                    IsReadOnly = true,
                    UniqueName = "Tag"
                };
                Binding binding = new Binding("Tag");
                column.IsVisible = false;
                column.DataMemberBinding = binding;
                radGridView.Columns.Add(column);
                FilterableImageColumn gridViewImageTypeColumn = new FilterableImageColumn {
                    IsFilterable = false,
                    IsReadOnly = true,
                    UniqueName = "Type",
                    Width = new GridViewLength(40.0),
                    ImageHeight = 16.0,
                    ImageWidth = 16.0
                };
                Binding typeBinding = new Binding("MsgType");
                MsgTypeTypeConverter converter = new MsgTypeTypeConverter();
                typeBinding.Converter = converter;
                gridViewImageTypeColumn.DataMemberBinding = typeBinding;
                gridViewImageTypeColumn.Header = "";
                ValidationFilteringControl imageFilterControl = new ValidationFilteringControl();
                gridViewImageTypeColumn.FilteringControl = imageFilterControl;
                radGridView.Columns.Add(gridViewImageTypeColumn);
                GridViewDataColumn column3 = new GridViewDataColumn {
                    IsFilterable = false,
                    UniqueName = "Desc",
                    IsReadOnly = true
                };
                binding = new Binding("Desc");
                column3.DataMemberBinding = binding;
                column3.Header = BTValidatorUtility.GetString("grid.colCaption.Desc");
                column = column3;
                radGridView.Columns.Add(column);
                GridViewDataColumn column4 = new GridViewDataColumn {
                    IsFilterable = false,
                    UniqueName = "EntytyRef",
                    IsVisible = false
                };
                binding = new Binding("EntytyRef");
                column4.DataMemberBinding = binding;
                column = column4;
                radGridView.Columns.Add(column);
                // Header row and cell styles are read from this control's resources; the loop
                // covers every column added above.
                radGridView.HeaderRowStyle = (Style) base.Resources["MetalGridViewHeaderRowStyle"];
                foreach (Telerik.Windows.Controls.GridViewColumn column2 in radGridView.Columns) {
                    column2.HeaderCellStyle = (Style) base.Resources["MetalGridViewHeaderCellStyle"];
                }
                // Registered with handledEventsToo set to true, so double-clicks still arrive
                // after the grid marks them handled.
                radGridView.AddHandler(GridViewCellBase.CellDoubleClickEvent, new EventHandler<Telerik.Windows.RadRoutedEventArgs>(this.OnCellDoubleClick), true);
                radGridView.RowLoaded += new EventHandler<RowLoadedEventArgs>(this.radGridView_RowLoaded);
            }
        }

        private List<GridMessage> GetMainGridMessages(List<GridMessage> source) {
            List<GridMessage> list = new List<GridMessage>();
            foreach (GridMessage message in source) {
                // Only messages about a ValidityItem whose owner has no description key reach the
                // main grid, each copied into a new GridMessage.
                if ((message != null) && (message.EntytyRef is ValidityItem)) {
                    ValidityItem entytyRef = (ValidityItem) message.EntytyRef;
                    if (!this._dictOwnerIdDescriptionKey.ContainsKey(entytyRef.OwnerId)) {
                        list.Add(new GridMessage(message.MsgType, message.Desc, message.EntytyRef, message.Tag, message.Enabled));
                    }
                }
            }
            return list;
        }

        private List<GridMessage> GetOwnerIdMessages(List<GridMessage> source, int ownerId) {
            List<GridMessage> list = new List<GridMessage>();
            foreach (GridMessage message in source) {
                // Selects by exact owner id; messages whose reference is not a ValidityItem are
                // left out.
                if (message.EntytyRef is ValidityItem) {
                    ValidityItem entytyRef = (ValidityItem) message.EntytyRef;
                    if (entytyRef.OwnerId == ownerId) {
                        list.Add(new GridMessage(message.MsgType, message.Desc, message.EntytyRef, message.Tag, message.Enabled));
                    }
                }
            }
            return list;
        }

        public void SetActiveConfiguration(List<int> ownerIds) {
            // Only stores the ids; the tabs are rebuilt on the next SafeSetItemSource.
            this._ownerIds = ownerIds;
        }

        private void SetItemsSource(List<GridMessage> messages) {
            // Tabs are recreated before the grids are filled, so each call starts from fresh tabs
            // for the current owner ids.
            this.UpdateGraphic();
            if ((this.radTabItemMainTab.Content != null) && (this.radTabItemMainTab.Content is RadGridView)) {
                ((RadGridView) this.radTabItemMainTab.Content).ItemsSource = this.GetMainGridMessages(messages);
            }
            // An owner that has a description key but is not in the active list gets no tab, and
            // the main grid leaves its messages out too, so they are shown in no grid.
            foreach (int num in this._ownerIds) {
                if (this.htOwnerId_TabItem.ContainsKey(num)) {
                    RadTabItem item = (RadTabItem) this.htOwnerId_TabItem[num];
                    ((RadGridView) item.Content).ItemsSource = this.GetOwnerIdMessages(messages, num);
                }
            }
        }

        public void SetText() {
            this.radTabItemMainTab.Header = BTValidatorUtility.GetString("title");
            ((RadGridView) this.radTabItemMainTab.Content).Columns["Desc"].Header = BTValidatorUtility.GetString("grid.colCaption.Desc");
            if ((this.htOwnerId_TabItem != null) && (this.htOwnerId_TabItem.Count > 0)) {
                foreach (KeyValuePair<int, string> pair in this._dictOwnerIdDescriptionKey) {
                    // A Hashtable returns null for a missing key, so owners with a description key
                    // but no current tab are skipped.
                    RadTabItem item = (RadTabItem) this.htOwnerId_TabItem[Convert.ToInt32(pair.Key)];
                    if (item == null) {
                        continue;
                    }
                    item.Header = BTValidatorUtility.GetString(pair.Value);
                    ((RadGridView) item.Content).Columns["Desc"].Header = BTValidatorUtility.GetString("grid.colCaption.Desc");
                }
            }
        }

        public void Refresh() {
            // Runs an empty delegate synchronously on the UI thread at Send priority, so a caller
            // on another thread blocks until the dispatcher executes it.
            base.Dispatcher.Invoke(DispatcherPriority.Send, new MyDelegate(delegate {
            }));
        }

        public void SafeSetItemSource(List<GridMessage> messages) {
            // Off the UI thread the call is queued to the dispatcher, and this method returns
            // before the grids change. The queued call re-enters this method on the UI thread and
            // takes the first branch.
            if (base.Dispatcher.Thread == Thread.CurrentThread) {
                this.SetItemsSource(messages);
            } else {
                SafeSetItemSourceCallBack method = new SafeSetItemSourceCallBack(this.SafeSetItemSource);
                base.Dispatcher.BeginInvoke(DispatcherPriority.Normal, method, messages);
            }
        }

        private void UpdateGraphic() {
            // Clearing the map first keeps ids from earlier calls from colliding with
            // Hashtable.Add, which throws on a key already present.
            this.RemoveSuppTabs();
            if (this.htOwnerId_TabItem == null) {
                this.htOwnerId_TabItem = new Hashtable();
            }
            if ((this._ownerIds != null) && (this._ownerIds.Count > 0)) {
                foreach (int num in this._ownerIds) {
                    // Only owners with a description key get a tab, appended after the main tab in
                    // the order of the active list.
                    if (this._dictOwnerIdDescriptionKey.ContainsKey(num)) {
                        RadTabItem item = this.CreateTabItem(num);
                        this.radTabControlValidityManager.Items.Add(item);
                        this.htOwnerId_TabItem.Add(num, item);
                    }
                }
            }
        }

        private void RemoveSuppTabs() {
            foreach (DictionaryEntry entry in this.htOwnerId_TabItem) {
                this.radTabControlValidityManager.Items.Remove(entry.Value);
            }
            if (this.htOwnerId_TabItem != null) {
                this.htOwnerId_TabItem.Clear();
            }
        }

        public int Border {
            get {
                return this._border;
            }
            set {
                this._border = value;
            }
        }

        private void InitTags() {
            this.Tag = "standardForm/VMBorder";
            this.grid1.Tag = "grids/WPFGrid";
        }

        private void OnCellDoubleClick(object sender, Telerik.Windows.RadRoutedEventArgs args) {
            if (this.validityItemDoubleClick != null) {
                object originalSource = args.OriginalSource;
                // Only double-clicks on data cells count. The row's GridMessage must be enabled,
                // and its EntytyRef is passed on as a ValidityItem.
                if (originalSource is GridViewCell) {
                    GridViewCell cell = args.OriginalSource as GridViewCell;
                    GridMessage message = (GridMessage) cell.DataContext;
                    if (message.Enabled) {
                        this.validityItemDoubleClick((ValidityItem) message.EntytyRef);
                    }
                }
            }
        }

        private void radGridView_RowLoaded(object sender, RowLoadedEventArgs e) {
            if (e.Row.DataContext is GridMessage) {
                GridMessage dataContext = e.Row.DataContext as GridMessage;
                // Rows of disabled steps get a grey foreground; enabled rows keep the default.
                if (!dataContext.Enabled) {
                    BrushConverter converter = new BrushConverter();
                    Brush brush = converter.ConvertFromString("#878787") as Brush;
                    e.Row.Foreground = brush;
                }
            }
        }

        private delegate void MyDelegate();

        private delegate void SafeSetItemSourceCallBack(List<GridMessage> messages);
    }
}
