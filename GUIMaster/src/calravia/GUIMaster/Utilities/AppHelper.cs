using System.Collections.Generic;
using calravia.GUIMaster.Managers;
using CalraVia.GUIMaster.Interfaces;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIMasterCommon.Reflection;

namespace calravia.GUIMaster.Utilities
{
    /// <summary>Holds the main window and its controller, which InitManagers creates once the panes are loaded.</summary>
    internal static class AppHelper
    {
        internal static AppController Controller { get; private set; }

        internal static IGuiMasterUI AppMainForm { get; private set; }

        /// <summary>Creates the window (a view item per pane that has a layout, and the pane groups), its status bar manager and the controller.</summary>
        internal static void InitManagers(GuiMasterVisualMode visualMode, string imagePath, GUIMasterComponentManager componentManager)
        {
            var grafics = new List<Grafics>();
            foreach (Component component in componentManager.ComponentsToBeLoaded)
                if (component.GraficsConfig != null)
                    grafics.Add(component.GraficsConfig);

            AppMainForm = new WPFMainForm(grafics, componentManager.Groups);
            Controller = AppController.GetInstance(AppMainForm, new StatusBarManager(AppMainForm), visualMode, imagePath, componentManager);
        }
    }
}
