/*
 * Declares the calls the controller makes on the main window: reach its Window and StatusBar,
 * enable or show menu items and groups by string key, place and remove component controls by key
 * with their Grafics layout, lock parts of the UI, blink panes and switch connected state.
 * AppController holds the window through this interface yet casts it to WPFMainForm to reach the
 * connection manager.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls.Primitives;
using CalraVia.GUI.CommonComponents.Misc;
using CalraVia.GUIMasterCommon.Reflection;

namespace CalraVia.GUIMaster.Interfaces
{
    /// <summary>What the main window's controller asks of the window: menu, panes, status bar, locks and connection.</summary>
    internal interface IGuiMasterUI
    {
        Window GetWindow { get; }
        StatusBar GetStatusBar { get; }
        void ChangeMenuItemState(string key, bool enabled);
        void ChangeMenuItemVisibility(string key, bool visible);
        void ChangeMenuGroupVisibility(string key, bool visible);
        void SetSelectedTab(string tabName);
        bool SetMenu(string key);
        /// <summary>
        /// AppController passes either a WPF UserControl or a Windows Forms control here, under the
        /// same key later given to RemoveGMCControl and SetGMCControlVisibilty.
        /// </summary>
        void AddGMCControl(string gmcKey, object control, Grafics graficConfig);
        void RemoveGMCControl(string gmcKey);
        void SetGMCControlVisibilty(string gmcKey, bool isVisible);
        void ShowPanel(string key);
        void SaveLayout();
        void LoadLayout();
        void Lock(bool isCursorHourglass);
        void Unlock();
        void LockMenu();
        void UnlockMenu();
        void PartialLockMenu(List<string> keys);
        void PartialUnlockMenu(List<string> keys);
        void LockConnectionManager();
        void UnlockConnectionManager();
        void StartBlinkPane(string key, BlinkType blink);
        void SetBlinkingEnabledPane(string key);
        void SetConnectedState();
        void SetDisconnectedState();
    }
}
