/*
 * Builds the main window and routes user actions to the shared controller. The constructor wires
 * up the docking control, the ribbon menu built from the Grafics and Group lists, and the optional
 * connection manager, and it registers the drag-and-drop handlers on the window. Ribbon button
 * keys go through a switch to AppHelper.Controller. View and group toggles change pane visibility
 * in the docking control, and its pane-closed event feeds back into the menu's view item state.
 * Public methods let other code lock, unlock and reconfigure the menu, panes and connection
 * manager, with cursor, docking-control and connection state changes routed through
 * ThreadSafetyHelperWpf. Dropped device lists become Device objects with fresh plant GUIDs and are
 * passed to the controller.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using CyneVex;
using CalraVia.GUI.CommonComponents.WPFCustomComponents;
using CalraVia.GUI.CommonComponents.Misc;
using CalraVia.GUI.CommonComponents.ThreadSafety;
using CalraVia.GUI.ConnectionManager;
using CalraVia.GUI.MenuManager;
using CalraVia.GUIMaster.Common;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIMasterCommon.Reflection;
using CalraVia.PlantDatabaseManager;
using CalraVia.GUIMaster.Interfaces;
using calravia.GUIMaster.Localization;
using calravia.GUIMaster.Utilities;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.DragDrop;
using Telerik.Windows.Controls.GridView;
using DragDropEventArgs = Telerik.Windows.Controls.DragDrop.DragDropEventArgs;
using Component = CalraVia.GUIMasterCommon.Reflection.Component;
using Telerik.Windows.Controls.TreeView;
using GroupItem = CalraVia.GUI.MenuManager.GroupItem;

namespace calravia.GUIMaster
{
    /// <summary>
    /// Interaction logic for WPFMainForm.xaml
    /// </summary>
    public partial class WPFMainForm : IGuiMasterUI
    {
        /// <summary>
        /// Hosts every GMC pane. It is created once in the constructor and added to mainGrid, so
        /// all pane add, remove, show, blink and layout calls go through it.
        /// </summary>
        private readonly WpfDockingControl _wpfDockingControl;
        /// <summary>
        /// Created by SetMenu during construction. Most public menu methods use it without a null
        /// check, so they rely on construction having finished. SetSelectedTab is the only public
        /// method that checks it first.
        /// </summary>
        private CalraVia.GUI.MenuManager.BTMenuManager _menuManager;
        /// <summary>
        /// Kept from the constructor so that a language change can rebuild the localized view and
        /// group items from the same configuration.
        /// </summary>
        private readonly List<Grafics> _grafics;
        private readonly List<Group> _groups;
        /// <summary>
        /// The ribbon currently in menuGrid. SetMenu(string) removes it before adding the
        /// replacement, so only one ribbon sits in the grid after a switch.
        /// </summary>
        private UserControl _currentMenu;

        /// <summary>
        /// Stays null when AppAttributes.IsConnectionManagerPresent is false. The lock, state,
        /// language and event-wiring paths check it for null before use, and GetConnectionManager
        /// can return null.
        /// </summary>
        private ConnectionManager _connectionManager;

        /// <summary>
        /// The order of steps matters. InitializeComponent must run before mainGrid, menuGrid,
        /// statusBar and logo are touched. SetMenu and SetConnectionManager must create their
        /// managers before AssignMenuEventHandlers subscribes to them. The first ribbon can only be
        /// fetched once the menu manager exists.
        /// </summary>
        public WPFMainForm(List<Grafics> grafics, List<Group> groups)
        {
            RadDragAndDropManager.ExecutionMode = DragExecutionMode.Delay;

            InitializeComponent();

            // for RadWindow multithemes...
            Resources["Theme"] = StyleManager.ApplicationTheme ?? new Office_BlackTheme();

            // Registers the three drag-and-drop stages on the whole window. OnDragQuery decides
            // whether a drag may start and builds its cue, OnDropQuery accepts or refuses the
            // drop, and OnDropInfo updates the cue and performs the drop.
            RadDragAndDropManager.AddDragQueryHandler(this, OnDragQuery);
            RadDragAndDropManager.AddDropQueryHandler(this, OnDropQuery);
            RadDragAndDropManager.AddDropInfoHandler(this, OnDropInfo);
            
            // The lists are held by reference, so changes the caller makes to them later show up
            // in the next language rebuild.
            _grafics = grafics;
            _groups = groups;

            // The docking control receives the localizer resources and the theme parser. Its
            // pane-closed event is forwarded to the menu so that the matching view toggle is
            // unchecked.
            _wpfDockingControl = new WpfDockingControl(Localizer.ResourceManager, GenericUtilities.ThemeParser);
            _wpfDockingControl.OnPaneClosed += _wpfDockingControl_OnPaneClosed;
            
            mainGrid.Children.Add(_wpfDockingControl);

            // Tags are assigned before ApplyTheme runs further down, so they are already in place
            // when the theme is applied to the window.
            InitializeTags();

            // Creates _menuManager. It must run before AssignMenuEventHandlers and GetRibbon
            // below, because both dereference it.
            SetMenu(grafics, groups);
            SetConnectionManager();

            AssignMenuEventHandlers();

            GenericUtilities.ThemeParser.ApplyTheme(this);
            // Uses the ribbon stored under AppAttributes.Menu as the starting menu and records it
            // in _currentMenu so that a later SetMenu(string) can remove it.
            _currentMenu = _menuManager.GetRibbon(AppAttributes.Menu);
            menuGrid.Children.Add(_currentMenu);

            if (AppAttributes.IsConnectionManagerPresent)
            {
                // The connection manager is itself a control, and it is placed in the border only
                // when the application is configured to have one.
                connectionManagerBorder.Child = _connectionManager;
            }

            // SetText runs after the connection manager has been created, so its language is set
            // together with the docking control's labels.
            SetText();
            Title = AppAttributes.SoftwareFriendlyName;
        }

        public Window GetWindow
        {
            get { return this; }
        }
        
        public StatusBar GetStatusBar
        {
            get { return statusBar; }
        }
        
        /// <summary>
        /// Wraps the single key in a one-element list because the menu manager enables and disables
        /// elements in batches. PartialLockMenu and PartialUnlockMenu pass whole lists instead.
        /// </summary>
        public void ChangeMenuItemState(string key, bool enabled)
        {
            if (enabled)
            {
                _menuManager.EnableElements(new List<string> { key });
            }
            else
            {
                _menuManager.DisableElements(new List<string> { key });
            }
        }

        /// <summary>
        /// Does nothing if called before the menu manager exists. Otherwise it selects the tab on
        /// the ribbon for the current AppAttributes.Menu key.
        /// </summary>
        public void SetSelectedTab(string tabName)
        {
            if (_menuManager != null)
            {
                _menuManager.SetSelectedTab(AppAttributes.Menu, tabName);
            }
        }
        
        /// <summary>
        /// Shows or hides one menu element using the same one-element list as ChangeMenuItemState.
        /// Visibility is handled separately from the enabled state.
        /// </summary>
        public void ChangeMenuItemVisibility(string key, bool visible)
        {
            if (visible)
            {
                _menuManager.ShowElements(new List<string> { key });
            }
            else
            {
                _menuManager.HideElements(new List<string> { key });
            }
        }

        public void ChangeMenuGroupVisibility(string key, bool visible)
        {
            _menuManager.SetMenuGroupVisibility(key, visible);
        }
        
        /// <summary>
        /// Saving and loading the layout are delegated to the docking control, which holds the pane
        /// arrangement.
        /// </summary>
        public void SaveLayout()
        {
            _wpfDockingControl.SaveLayout();
        }

        public void LoadLayout()
        {
            _wpfDockingControl.LoadLayout();
        }
        
        /// <summary>
        /// Disables the docking control and the whole menu, and optionally shows a wait cursor. The
        /// cursor and docking-control changes go through ThreadSafetyHelperWpf.SafeUpdateUI, while
        /// the menu manager is disabled directly on the calling thread. Unlock reverses all three
        /// steps.
        /// </summary>
        public void Lock(bool isCursorHourglass)
        {
            if (isCursorHourglass)
            {
                SafeSetCursor(Cursors.Wait);
            }

            SafeEnableWPFDockingControl(false);
            _menuManager.Disable();
        }

        /// <summary>
        /// Setting the cursor to null removes any wait cursor left by Lock, whether or not Lock
        /// asked for one.
        /// </summary>
        public void Unlock()
        {
            SafeSetCursor(null);
            SafeEnableWPFDockingControl(true);
            _menuManager.Enable();
        }

        /// <summary>
        /// Does nothing when no connection manager was created.
        /// </summary>
        public void LockConnectionManager()
        {
            if (_connectionManager != null)
            {
                _connectionManager.Lock();
            }
        }

        public void UnlockConnectionManager()
        {
            if (_connectionManager != null)
            {
                _connectionManager.Unlock();
            }
        }

        public void LockMenu()
        {
            _menuManager.Disable();
        }

        public void UnlockMenu()
        {
            _menuManager.Enable();
        }

        /// <summary>
        /// Disables only the listed element keys and leaves the rest of the menu as it is.
        /// </summary>
        public void PartialLockMenu(List<string> keys)
        {
            _menuManager.DisableElements(keys);
        }

        public void PartialUnlockMenu(List<string> keys)
        {
            _menuManager.EnableElements(keys);
        }

        /// <summary>
        /// The blink is matched to a pane by the same key that was used when the control was added
        /// with AddGMCControl.
        /// </summary>
        public void StartBlinkPane(string key, BlinkType blink)
        {
            _wpfDockingControl.StartBlinkingPane(key, blink);
        }

        public void SetBlinkingEnabledPane(string key)
        {
            _wpfDockingControl.SetBlinkingEnabledPane(key);
        }

        /// <summary>
        /// Routes through SafeSetConnectedState, so the connection manager's state is changed by
        /// way of ThreadSafetyHelperWpf. The private params overloads further down are the
        /// callbacks it invokes.
        /// </summary>
        public void SetConnectedState()
        {
            SafeSetConnectedState();
        }

        public void SetDisconnectedState()
        {
            SafeSetDisconnectedState();
        }

        /// <summary>
        /// Switches the ribbon to the one registered under key. If the menu manager has no ribbon
        /// for it, this returns false and leaves both the current ribbon and AppAttributes.Menu
        /// unchanged. Otherwise the old ribbon is taken out of menuGrid and the new one is added.
        /// AppAttributes.Menu is also updated, so SetSelectedTab targets the new menu.
        /// </summary>
        public bool SetMenu(string key)
        {
            UserControl newMenu = _menuManager.GetRibbon(key);

            if (newMenu == null)
            {
                return false;
            }

            RemoveCurrentMenu();
            _currentMenu = newMenu;
            AppAttributes.Menu = key;
            menuGrid.Children.Add(_currentMenu);
            return true;
        }
        
        #region Thread safe methods

        private void SafeSetConnectedState()
        {
            // Passes _connectionManager as the target control and SetConnectedState(params
            // object[]) as the callback. The callback itself checks the manager for null.
            ThreadSafetyHelperWpf.SafeUpdateUI(_connectionManager, SetConnectedState);
        }

        private void SafeSetDisconnectedState()
        {
            ThreadSafetyHelperWpf.SafeUpdateUI(_connectionManager, SetDisconnectedState);
        }

        /// <summary>
        /// Takes a params array to match the callback shape that SafeUpdateUI invokes. The
        /// arguments are ignored here.
        /// </summary>
        private void SetConnectedState(params object[] args)
        {
            if (_connectionManager != null)
            {
                _connectionManager.SetConnectedState();
            }
        }

        private void SetDisconnectedState(params object[] args)
        {
            if (_connectionManager != null)
            {
                _connectionManager.SetDisconnectState();
            }
        }

        /// <summary>
        /// Takes the ribbon out of menuGrid before a new one is added, so ribbons don't pile up in
        /// the grid.
        /// </summary>
        private void RemoveCurrentMenu()
        {
            menuGrid.Children.Remove(_currentMenu);
        }
        
        private void SafeEnableWPFDockingControl(bool isEnabled)
        {
            ThreadSafetyHelperWpf.SafeUpdateUI(_wpfDockingControl, EnableWPFDockingControl, isEnabled);
        }

        /// <summary>
        /// args[0] is the bool passed in by SafeEnableWPFDockingControl. A value of any other type
        /// would make the cast throw.
        /// </summary>
        private void EnableWPFDockingControl(params object[] args)
        {
            _wpfDockingControl.IsEnabled = (bool)args[0];
        }

        private void SafeSetCursor(Cursor cursor)
        {
            ThreadSafetyHelperWpf.SafeUpdateUI(this, SetCursor, cursor);
        }

        /// <summary>
        /// args[0] is the Cursor passed in by SafeSetCursor. A null value casts without error and
        /// restores the default cursor.
        /// </summary>
        private void SetCursor(params object[] args)
        {
            Cursor = (Cursor)args[0];
        }

        #endregion

        /// <summary>
        /// Chooses center or side placement from the configured anchorage. NoAnchorage puts the
        /// control in the center area with only its title. Any other value is turned into its
        /// member name by ToString and parsed into the docking control's own Anchorages enum. Both
        /// enums therefore need matching member names, and a name missing from the target enum
        /// makes Enum.Parse throw. A side pane also takes the size and the float, pin, close,
        /// pinned and own-group flags.
        /// </summary>
        public void AddGMCControl(string gmcKey, object control, Grafics graficConfig)
        {
            if (graficConfig.Anchorage == CalraVia.GUIMasterCommon.Reflection.Anchorages.NoAnchorage)
            {
                _wpfDockingControl.AddControlToCenter(gmcKey, control, graficConfig.Title);
            }
            else
            {
                _wpfDockingControl.AddControlToSide(gmcKey, control, (CalraVia.GUI.CommonComponents.WPFCustomComponents.Anchorages)Enum.Parse(typeof(CalraVia.GUI.CommonComponents.WPFCustomComponents.Anchorages), graficConfig.Anchorage.ToString()), graficConfig.Title, graficConfig.Size, graficConfig.CanFloat, graficConfig.CanPin, graficConfig.CanClose, graficConfig.IsPinned, graficConfig.OwnGroup);
            }
        }

        /// <summary>
        /// Removes the pane by the same key that was given to AddGMCControl.
        /// </summary>
        public void RemoveGMCControl(string gmcKey)
        {
            _wpfDockingControl.RemoveControl(gmcKey);
        }

        /// <summary>
        /// Used by the view, reset and group menu handlers to show or hide a pane without removing
        /// it.
        /// </summary>
        public void SetGMCControlVisibilty(string gmcKey, bool isVisible)
        {
            _wpfDockingControl.SetControlVisibilty(gmcKey, isVisible);
        }

        public void ShowPanel(string key)
        {
            _wpfDockingControl.ShowPanel(key);
        }

        public ConnectionManager GetConnectionManager()
        {
            return _connectionManager;
        }

        #region Private methods

        /// <summary>
        /// Assigns fixed string tags to the window, the status bar and the logo. The constructor
        /// calls this before ApplyTheme.
        /// </summary>
        private void InitializeTags()
        {
            Tag = "standardForm/ribbonWindow";
            statusBar.Tag = "standardForm/statusBar";
            logo.Tag = "standardForm/smallLogoPictureBoxWPF";
        }

        /// <summary>
        /// Runs at construction and again after each accepted language change. Each run passes the
        /// current GenericUtilities.AppLanguage to the connection manager, if there is one, and
        /// relocalizes the docking control from the resource manager.
        /// </summary>
        private void SetText()
        {
            if (_connectionManager != null)
            {
                _connectionManager.ChangeLanguage(GenericUtilities.AppLanguage);
            }

            _wpfDockingControl.Localize(Localizer.ResourceManager);
        }

        /// <summary>
        /// Creates the connection manager only when the application is configured for one and none
        /// exists yet, so a second call keeps the existing instance.
        /// </summary>
        private void SetConnectionManager()
        {
            if (!AppAttributes.IsConnectionManagerPresent)
            {
                return;
            }
            
            if (_connectionManager == null)
            {
                _connectionManager = new ConnectionManager(GenericUtilities.AppLanguage);
            }
        }

        /// <summary>
        /// Builds one ViewItem per Grafics entry, keyed by GMCKey with its localized title. It also
        /// builds one GroupItem per Group, holding the names of the group's components. It then
        /// obtains the menu manager with these items and sets the application name shown in the
        /// menu. The language handler repeats the same item building to relocalize the menu.
        /// </summary>
        private void SetMenu(IEnumerable<Grafics> grafics, List<Group> groups)
        {
            #region ViewItem / GroupItem generation

            List<ViewItem> viewItems = new List<ViewItem>();
            List<GroupItem> groupItems = new List<GroupItem>();

            //Generate ViewItems
            foreach (Grafics graficConfig in grafics)
            {
                // Title is a resource key resolved through Localizer, so the menu shows the text
                // in the current language.
                viewItems.Add(new ViewItem(graficConfig.GMCKey, Localizer.GetString(graficConfig.Title), true));
            }

            //Generate GroupItems
            foreach (Group group in groups)
            {
                List<string> componentList = new List<string>();
                foreach (Component component in group.Components)
                {
                    // Groups store only component names. These must match GMCKey values, because
                    // the group handler passes them straight to SetGMCControlVisibilty as pane
                    // keys.
                    componentList.Add(component.Name);
                }
                groupItems.Add(new GroupItem(group.Name, Localizer.GetString(group.Title), group.Image, componentList));
            }
            #endregion

            // Creo il menu
            _menuManager = BTMenuManager.GetInstance(GenericUtilities.AppLanguage, GenericUtilities.CultureList, viewItems, groupItems);
            
            // setting application name in menu
            string titleString;
            // Underscores in the friendly name become spaces, and the stage is appended only when
            // it is set. For example, name A_B, SoftwareVVRRBB value V and stage S give "A B V -
            // S". Without a stage the result is "A B V".
            if (!string.IsNullOrEmpty(AppAttributes.SoftwareStage))
            {
                titleString = string.Format("{0} {1} - {2}", AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                                            AppAttributes.SoftwareVVRRBB, AppAttributes.SoftwareStage);
            }
            else
            {
                titleString = string.Format("{0} {1}", AppAttributes.SoftwareFriendlyName.Replace('_', ' '),
                                            AppAttributes.SoftwareVVRRBB);
            }
            _menuManager.SetApplicationName(titleString);
        }

        /// <summary>
        /// Removes every handler that AssignMenuEventHandlers adds. Removing a handler that isn't
        /// attached has no effect in C#, so this can run before the first subscription.
        /// </summary>
        private void UnassignMenuEventHandlers()
        {
            _menuManager.ButtonClicked -= _menuManager_ButtonClicked;
            _menuManager.LanguageButtonClicked -= _menuManager_LanguageButtonClicked;
            _menuManager.ResetViewButtonClicked -= _menuManager_ResetViewButtonClicked;
            _menuManager.ViewItemButtonToggled -= _menuManager_ViewItemButtonToggled;
            _menuManager.ToggleButtonClicked -= _menuManager_ToggleButtonClicked;
            _menuManager.GroupItemButtonClicked -= _menuManager_GroupItemButtonClicked;

            if (_connectionManager != null)
            {
                _connectionManager.VC3CoreExecuteRequired -= _connectionManager_VC3CoreExecuteRequired;
            }
        }

        /// <summary>
        /// Unsubscribing first means a repeated call leaves each handler attached once rather than
        /// twice.
        /// </summary>
        private void AssignMenuEventHandlers()
        {
            UnassignMenuEventHandlers();
            _menuManager.ButtonClicked += _menuManager_ButtonClicked;
            _menuManager.LanguageButtonClicked += _menuManager_LanguageButtonClicked;
            _menuManager.ResetViewButtonClicked += _menuManager_ResetViewButtonClicked;
            _menuManager.ViewItemButtonToggled += _menuManager_ViewItemButtonToggled;
            _menuManager.ToggleButtonClicked += _menuManager_ToggleButtonClicked;
            _menuManager.GroupItemButtonClicked += _menuManager_GroupItemButtonClicked;

            if (_connectionManager != null)
            {
                _connectionManager.VC3CoreExecuteRequired += _connectionManager_VC3CoreExecuteRequired;
            }
        }

        /// <summary>
        /// The checked state of the view toggle maps directly to the pane's visibility.
        /// </summary>
        private void _menuManager_ViewItemButtonToggled(object sender, string key, bool isChecked)
        {
            SetGMCControlVisibilty(key, isChecked);
        }

        /// <summary>
        /// The menu passes its view items with their reset states, and each pane's visibility is
        /// set to match its IsChecked value.
        /// </summary>
        private void _menuManager_ResetViewButtonClicked(object sender, List<ViewItem> viewItems)
        {
            foreach (ViewItem viewItem in viewItems)
            {
                SetGMCControlVisibilty(viewItem.Key, viewItem.IsChecked);
            }
        }

        /// <summary>
        /// Leaves exactly the panes of the chosen group visible. First every view item whose key
        /// isn't among the group's components is hidden, then each component key is shown. For
        /// example, with views A, B and C and group components A and C, pane B is hidden and A and
        /// C are shown.
        /// </summary>
        private void _menuManager_GroupItemButtonClicked(object sender, List<ViewItem> viewItems, GroupItem groupItem)
        {
            foreach (ViewItem viewItem in viewItems)
            {
                if (!groupItem.Components.Exists(i => i == viewItem.Key))
                {
                    SetGMCControlVisibilty(viewItem.Key, false);
                }
            }

            foreach (string gmcKey in groupItem.Components)
            {
                SetGMCControlVisibilty(gmcKey, true);
            }
        }

        /// <summary>
        /// Asks the controller to switch language and stops if it reports no change, so nothing is
        /// relocalized when the language stays the same. Otherwise the labels are refreshed, and
        /// the view and group items are rebuilt from the stored _grafics and _groups in the same
        /// way as SetMenu, so the menu picks up the newly translated titles.
        /// </summary>
        private void _menuManager_LanguageButtonClicked(object sender, string buttonKey)
        {
            bool wasCultureChanged = AppHelper.Controller.SetLanguage(buttonKey);

            if (!wasCultureChanged)
            {
                return;
            }

            SetText();

            List<ViewItem> viewItems = new List<ViewItem>();
            List<GroupItem> groupItems = new List<GroupItem>();

            //Generate ViewItems
            foreach (Grafics graficConfig in _grafics)
            {
                viewItems.Add(new ViewItem(graficConfig.GMCKey, Localizer.GetString(graficConfig.Title), true));
            }

            //Generate GroupItems
            foreach (Group group in _groups)
            {
                List<string> componentList = new List<string>();
                foreach (Component component in group.Components)
                {
                    componentList.Add(component.Name);
                }
                groupItems.Add(new GroupItem(group.Name, Localizer.GetString(group.Title), group.Image, componentList));
            }

            // Only the relocalized items are handed over; the menu manager itself is not
            // recreated.
            _menuManager.LocalizeViewItems(viewItems);
            _menuManager.LocalizeGroupItems(groupItems);
        }

        /// <summary>
        /// Statically maps each ribbon button key to a controller action. Several keys share one
        /// action: fwUpdate and updateFrw, the three exit keys, and each key that has a twin ending
        /// in 2. Save and save-as differ only in the bool passed to SaveProject or SavePlant.
        /// selectAll and deselectAll both call PMSelectAll, with true and false respectively. Keys
        /// not listed match no case and do nothing.
        /// </summary>
        private static void _menuManager_ButtonClicked(object sender, string buttonKey)
        {
            switch (buttonKey)
            {
                #region File
                case "initialMenuMatricial":
                    AppHelper.Controller.CallInitialMenuMatricial();
                    break;

                case "newPrj":
                    AppHelper.Controller.NewProject();
                    break;

                case "savePrj":
                    AppHelper.Controller.SaveProject(false);
                    break;

                case "saveAsPrj":
                    AppHelper.Controller.SaveProject(true);
                    break;

                case "openPrj":
                    AppHelper.Controller.OpenProject();
                    break;

                case "about":
                    AppHelper.Controller.ShowAppInfo();
                    break;

                case "checkUpdates":
                    AppHelper.Controller.CheckUpdates();
                    break;

                case "upload":
                    AppHelper.Controller.DoUpload();
                    break;

                case "download":
                    AppHelper.Controller.DoDownload();
                    break;

                case "fwUpdate":
                case "updateFrw":
                    AppHelper.Controller.DoUpdateFirmware();
                    break;
                #endregion

                case "requestInfo":
                    AppHelper.Controller.DoRequestDeviceInfo();
                    break;

                case "import":
                    AppHelper.Controller.Import();
                    break;

                // Each exit button calls Exit with no argument, unlike Window_Closing, which calls
                // Exit(true) and uses its result.
                case "exit":
                case "exitMatricial":
                case "exitPlant":
                    AppHelper.Controller.Exit();
                    break;

                case "csvExport":
                    AppHelper.Controller.DoCSVExport();
                    break;

                case "newPlant":
                    AppHelper.Controller.NewPlant();
                    break;

                case "openPlant":
                    AppHelper.Controller.OpenPlant();
                    break;

                case "savePlant":
                    AppHelper.Controller.SavePlant(false);
                    break;

                case "saveAsPlant":
                    AppHelper.Controller.SavePlant(true);
                    break;

                case "configure":
                    AppHelper.Controller.ConfigureDevice();
                    break;

                case "remove":
                    AppHelper.Controller.RemoveDevices();
                    break;

                case "deviceExport":
                    AppHelper.Controller.ExportDevice();
                    break;

                case "deviceImport":
                    AppHelper.Controller.ImportDevice();
                    break;

                case "copy":
                    AppHelper.Controller.Copy();
                    break;

                case "paste":
                    AppHelper.Controller.Paste();
                    break;

                case "backOffice":
                    AppHelper.Controller.ShowBackOfficeRequest();
                    break;

                case "importMhz":
                    AppHelper.Controller.MhzImport();
                    break;

                case "importMhzSDC":
                    AppHelper.Controller.MhzImportSDC();
                    break;

                case "exportMhz":
                    AppHelper.Controller.MhzExport();
                    break;

                case "selectAll":
                case "selectAll2":
                    AppHelper.Controller.PMSelectAll(true);
                    break;

                case "deselectAll":
                case "deselectAll2":
                    AppHelper.Controller.PMSelectAll(false);
                    break;

                case "removeAll":
                case "removeAll2":
                    AppHelper.Controller.PMRemoveAll();
                    break;

                case "removeSelected":
                case "removeSelected2":
                    AppHelper.Controller.PMRemoveSelected();
                    break;

                case "printToFile":
                    AppHelper.Controller.PrintToFile();
                    break;

                case "beginMonitoring":
                    AppHelper.Controller.BeginMonitoring();
                    break;

                case "stopMonitoring":
                    AppHelper.Controller.StopMonitoring();
                    break;

                case "changeDevice":
                    AppHelper.Controller.ChangeDevice();
                    break;

                case "testExecution":
                    AppHelper.Controller.ExecuteTest();
                    break;

                case "nodesVisibility":
                    AppHelper.Controller.NodesVisibilitySelection();
                    break;

                case "sendConfig":
                    AppHelper.Controller.PMDoSendConfigOnSelectedDevices();
                    break;

                case "sendConfigBtn":
                    AppHelper.Controller.PMDoSendConfigBtnOnSelectedDevices();
                    break;

                case "diagnosis":
                    AppHelper.Controller.PMDoDiagnosisOnSelectedDevices();
                    break;

                case "diagnosisBtn":
                    AppHelper.Controller.PMDoDiagnosisBtnOnSelectedDevices();
                    break;

                case "scanAutomation":
                    AppHelper.Controller.SCSScanAutomation();
                    break;

                case "scanThermoregulation":
                    AppHelper.Controller.SCSScanThermoregulation();
                    break;

                case "scanAutomationBtn":
                    AppHelper.Controller.SCSScanAutomationBtn();
                    break;

                case "scanThermoregulationBtn":
                    AppHelper.Controller.SCSScanThermoregulationBtn();
                    break;

                case "test":
                    AppHelper.Controller.PMDoTestActuatorOnSelectedDevices();
                    break;

                case "rooms":
                    AppHelper.Controller.KOShowRoomsWindow();
                    break;

                case "abort":
                case "abort2":
                    AppHelper.Controller.DoAbort();
                    break;

                case "supportedVersions":
                    AppHelper.Controller.ShowSupportedVersions();
                    break;

                case "addressBook":
                    AppHelper.Controller.ShowAddressBook();
                    break;

                case "launchConfigSw":
                    AppHelper.Controller.LaunchConfigSw();
                    break;

                case "downloadConfigSw":
                    AppHelper.Controller.DownloadConfigSw();
                    break;

                case "toggleView":
                    AppHelper.Controller.DSToggleView();
                    break;

                case "orderByMostUsed":
                    AppHelper.Controller.DSOrderByMostUsed();
                    break;

                case "newBus":
                    AppHelper.Controller.PVNewBus();
                    break;

                case "renameBus":
                    AppHelper.Controller.PVRenameBus();
                    break;

                case "deleteBus":
                    AppHelper.Controller.PVDeleteBus();
                    break;

                case "newSystem":
                    AppHelper.Controller.PVNewSystem();
                    break;

                case "renameSystem":
                    AppHelper.Controller.PVRenameSystem();
                    break;

                case "deleteSystem":
                    AppHelper.Controller.PVDeleteSystem();
                    break;

                case "changeConfig":
                    AppHelper.Controller.KOChangeConfig();
                    break;

                case "setRoom":
                    AppHelper.Controller.KOShowSetRoomWindow();
                    break;

                case "saveChanges":
                    AppHelper.Controller.KOSaveChanges();
                    break;

                case "undoChanges":
                    AppHelper.Controller.KOUndoChanges();
                    break;

                case "newScan":
                    AppHelper.Controller.SCSScanPlant();
                    break;

                case "importDevices":
                    AppHelper.Controller.SCSImportDevices();
                    break;

                case "compareProject":
                    AppHelper.Controller.SCSCompare();
                    break;

                case "search":
                    AppHelper.Controller.UPNPStartNetworkSearch();
                    break;
            }
        }

        /// <summary>
        /// Only the log toggle is handled, and its checked state switches logging on or off. Any
        /// other toggle key is ignored.
        /// </summary>
        private void _menuManager_ToggleButtonClicked(object sender, string buttonKey, bool isChecked)
        {
            switch (buttonKey)
            {
                case "log":
                    AppHelper.Controller.ActivateLogging(isChecked);
                    break;
            }
        }

        /// <summary>
        /// Closing is cancelled when the controller's Exit(true) returns false, so the controller
        /// decides whether the window may close.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            e.Cancel = !AppHelper.Controller.Exit(true);
        }

        /// <summary>
        /// When a pane is closed in the docking control, the matching view item is unchecked so
        /// that the menu matches what is shown.
        /// </summary>
        private void _wpfDockingControl_OnPaneClosed(string paneKey)
        {
            _menuManager.ChangeViewItemState(paneKey, false);
        }

        private void Border_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Opens AppAttributes.Link through Process.Start when the border is clicked with the
            // left mouse button.
            Process.Start(AppAttributes.Link);
        }

        private void _connectionManager_VC3CoreExecuteRequired(object sender, string operation, List<string> operationVar)
        {
            // Forwards the connection manager's operation name and its arguments unchanged to the
            // controller.
            AppHelper.Controller.ConnManagerExecuteRequired(operation, operationVar);
        }

        #region Device selector Drag&Drop

        /// <summary>
        /// Handles two drag sources. A ListBoxItem drag uses the owning ListBox's selected items as
        /// the payload and shows the last selected item as the cue. A GridViewRow drag requires the
        /// payload to be a RadGridView already, and its selected items fill a TreeViewDragCue. A
        /// drag from any other source leaves QueryResult as it is.
        /// </summary>
        protected virtual void OnDragQuery(object sender, DragDropQueryEventArgs e)
        {
            // Drag from torage
            if (e.Options.Source is ListBoxItem)
            {
                ListBoxItem sourceItem = e.Options.Source as ListBoxItem;
                // ItemsControlFromItemContainer returns the control that owns the item container.
                // The as cast gives null when that owner isn't a ListBox, and then no payload or
                // cue is set.
                ListBox sourceListBox = ItemsControl.ItemsControlFromItemContainer(sourceItem) as ListBox;

                if (e.Options.Status == DragStatus.DragQuery && sourceListBox != null)
                {
                    if (sourceListBox.SelectedItems.Count >= 1)
                    {
                        e.Options.Payload = sourceListBox.SelectedItems;

                        ContentControl dragCue = new ContentControl();
                        // The bool asks the controller for the multi-item template when more than
                        // one item is selected. Two selected items take the multi-item template,
                        // and one item takes the single-item template.
                        dragCue.ContentTemplate = AppHelper.Controller.GetTemplateFromDeviceSelector(sourceListBox.SelectedItems.Count > 1);
                        // The cue shows the last entry of SelectedItems; with three items
                        // selected, that is index 2.
                        dragCue.Content = sourceListBox.SelectedItems[sourceListBox.SelectedItems.Count - 1];
                        e.Options.DragCue = dragCue;
                    }
                    else
                    {
                        e.QueryResult = false;
                    }
                }

                e.QueryResult = true;
            }

            // Drag from reflection view
            if (e.Options.Source is GridViewRow)
            {
                // Grid-row drags go ahead only when the payload already holds the source
                // RadGridView. Otherwise the handler returns without setting QueryResult.
                if (!(e.Options.Payload is RadGridView))
                {
                    return;
                }
                RadGridView sourceGrid = (RadGridView)e.Options.Payload;
                if (sourceGrid == null)
                {
                    e.QueryResult = false;
                    return;
                }

                if (e.Options.Status == DragStatus.DragQuery)
                {
                    if (sourceGrid.SelectedItems.Count >= 1)
                    {
                        TreeViewDragCue dragCue = new TreeViewDragCue();

                        dragCue.ItemTemplate = AppHelper.Controller.GetTemplateFromDeviceSelector(sourceGrid.SelectedItems.Count > 1);
                        // This cue lists every selected row through ItemsSource, whereas the
                        // list-box cue shows a single item.
                        dragCue.ItemsSource = sourceGrid.SelectedItems;

                        e.Options.DragCue = dragCue;
                    }
                    else
                    {
                        e.QueryResult = false;
                    }
                }

                e.QueryResult = true;
                // Marking the query handled stops it from being passed on for grid-row drags.
                e.Handled = true;

            }
        }

        /// <summary>
        /// Responds to the drag status. While a TreeViewDragCue is shown, DropPossible puts the
        /// localized allowed text on it and DropImpossible clears that text. On DropComplete the
        /// payload is normalised: a RadGridView becomes its selected items, a DeviceInfo list
        /// becomes Device objects, and every Device list gets new plant GUIDs. Any list that
        /// results goes to AddDevices.
        /// </summary>
        private static void OnDropInfo(object sender, DragDropEventArgs e)
        {
            Object objectPayload;

            // using the drag cue as feedback container during drag and drop operation
            if (e.Options.DragCue is TreeViewDragCue)
            {
                // Only the TreeViewDragCue built for grid-row drags gets this feedback. The
                // list-box cue is a plain ContentControl and is left untouched.
                if (e.Options.Status == DragStatus.DropPossible)
                {
                    ((TreeViewDragCue)e.Options.DragCue).DragActionContent = Localizer.ResourceManager.GetString("dragAndDrop.allowed");
                    ((TreeViewDragCue)e.Options.DragCue).IsDropPossible = true;
                }
                else if (e.Options.Status == DragStatus.DropImpossible)
                {
                    ((TreeViewDragCue)e.Options.DragCue).DragActionContent = null;
                    ((TreeViewDragCue)e.Options.DragCue).IsDropPossible = false;
                }
            }

            // real DragDrop operation
            if (e.Options.Status == DragStatus.DropComplete)
            {
                // Init
                if ((e.Options.Payload is RadGridView))
                {
                    // A grid drag carries the grid itself, so its selected rows are read at drop
                    // time.
                    objectPayload = ((RadGridView)e.Options.Payload).SelectedItems;
                }
                else
                {
                    objectPayload = e.Options.Payload;
                }

                // Received DeviceInfo from DL 
                if (objectPayload is IList<DeviceInfo>)
                {
                    // Each DeviceInfo is wrapped in a Device, and RepairData completes it from the
                    // database record looked up by device type. The out string from the lookup is
                    // not used.
                    List<Device> plantDevices = new List<Device>();

                    // Create a plantDevice Object
                    foreach (DeviceInfo receivedDevice in objectPayload as IList<DeviceInfo>)
                    {
                        string dummy = "";

                        Device device = new Device(receivedDevice);

                        device.RepairData(DatabaseManager.GetInstance()
                            .GetDeviceInfoByCode(device.DeviceType, out dummy));

                        plantDevices.Add(device);
                    }
                    objectPayload = plantDevices;
                }

                // Received a list of Plant Devices 
                if (objectPayload is List<CalraVia.PlantDatabaseManager.Device>)
                {
                    // Every dropped Device gets a fresh PlantGuid, so dropping the same devices
                    // twice gives them different GUIDs. The objects are changed in place and
                    // collected into a new list.
                    List<Device> forceNewGuid = new List<Device>();

                    foreach (var plantDevice in objectPayload as IList<CalraVia.PlantDatabaseManager.Device>)
                    {
                        plantDevice.PlantGuid = Guid.NewGuid();

                        forceNewGuid.Add(plantDevice);
                    }
                    objectPayload = forceNewGuid;
                }

                // A payload that isn't a list at this point never reaches the controller.
                if (objectPayload is System.Collections.IList)
                {
                    AppHelper.Controller.AddDevices(objectPayload as System.Collections.IList);
                }
            }
        }

        /// <summary>
        /// Decides whether a drop is accepted, and a null payload is refused. For a grid payload
        /// the device codes are collected; in the untyped branch, any BTDevice whose
        /// DevCompareStatus isn't BusStatus refuses the drop at once. For a DeviceInfo list the
        /// device types are collected. The collected codes must then pass CheckDevices. When no
        /// list was built, the drop is accepted and a warning is logged.
        /// </summary>
        private static void OnDropQuery(object sender, DragDropQueryEventArgs e)
        {
            if (e.Options.Payload == null)
            {
                e.QueryResult = false;
                return;
            }

            List<string> codeList = null;

            if (e.Options.Payload is RadGridView)
            {
                codeList = new List<string>();

                // SelectedItems is first tested as a typed IList<Device>. If that test fails, each
                // item is checked one by one, so rows that aren't Device objects add no code.
                if ((e.Options.Payload as RadGridView).SelectedItems is IList<Device>)
                {
                    var plantDeviceEnumerable = (e.Options.Payload as RadGridView).SelectedItems as IList<Device>;
                    foreach (Device device in plantDeviceEnumerable)
                    {
                        codeList.Add(device.Code);
                    }
                }
                else
                {

                    var telerikPayload = (e.Options.Payload as RadGridView).SelectedItems;

                    foreach (var singlePayload in telerikPayload)
                    {
                        if (singlePayload is Device)
                        {
                            codeList.Add((singlePayload as Device).Code);
                        }
                    }

                    // A second pass over the same items refuses the whole drop if even one
                    // BTDevice isn't in BusStatus, before CheckDevices is reached.
                    foreach (var item in telerikPayload)
                    {
                        if (item is BTDevice && ((BTDevice) item).DevCompareStatus != CompareStatus.BusStatus)
                        {
                            e.QueryResult = false;
                            return;
                        }
                    }
                }
            }
            else if (e.Options.Payload is IList<DeviceInfo>)
            {
                codeList = new List<string>();
                var deviceInfoCollection = e.Options.Payload as IList<DeviceInfo>;

                foreach (DeviceInfo item in deviceInfoCollection)
                {
                    // For a DeviceInfo, the DeviceType serves as the code, matching OnDropInfo,
                    // which looks devices up by type.
                    codeList.Add(item.DeviceType);
                }
            }

            // An empty list still goes to CheckDevices. Only a payload of neither recognised kind
            // leaves codeList null.
            if (codeList != null)
            {
                if (!AppHelper.Controller.CheckDevices(codeList))
                {
                    e.QueryResult = false;
                    return;
                }
            }
            else
            {
                // Log if I'm receiving a null device collection, otherwhise I don't know what's happening..
                LogManager.Log("WARNING: Devices dragged without check!!!");
            }


            e.QueryResult = true;
        }

        #endregion

        #endregion
    }
}
