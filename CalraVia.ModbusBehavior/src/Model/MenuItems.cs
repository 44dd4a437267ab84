using System;
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.ModbusBehavior.Model
{
    /// <summary>
    /// Class representing a list of Main Menu items
    /// </summary>
    internal class MenuItems : List<MenuItem>
    {
        /// <summary>
        /// Method that returns all MenuItems's keys in a list
        /// </summary>
        /// <returns>List of strings</returns>
        internal List<String> GetKeys()
        {
            IEnumerable<String> query =
                from menuItem in this
                select menuItem.Key;

            return query.ToList();
        }

        public int ForceDisabledUpdFRW {
            get { return _ForceDisabledUpdFRW; }
            set { _ForceDisabledUpdFRW = value; }
        }

        /// <summary>
        /// Method that gets MenuItems divided by Enabled or Disabled 
        /// </summary>
        /// <param name="currentPage">Enum representing a current PCS page</param>
        /// <param name="isMonitoringActive">Monitoring (Sone of Values) is active or not</param>
        /// <param name="isDataError">Data are corrupted or not</param>
        /// <param name="enabled">Enabled Menu Items</param>
        /// <param name="disabled">Disabled Menu Items</param>
        internal void GetEnabledAndDisabledMenus(PcsCurrentPage currentPage, bool isMonitoringActive,
            bool isDataError, out MenuItems enabled, out MenuItems disabled)
        {
            enabled = new MenuItems();
            disabled = new MenuItems();
            foreach (MenuItem menuItem in this)
            {
                if (menuItem.Key == "fwUpdate" && _ForceDisabledUpdFRW == 1)
                {
                    disabled.Add(menuItem);
                }
                else if (menuItem.IsEnabled(currentPage, isMonitoringActive, isDataError))
                {
                    enabled.Add(menuItem);
                }
                else
                {
                    disabled.Add(menuItem);
                }           
            }
        }
        int _ForceDisabledUpdFRW = 1;


        /// <summary>
        /// Method that gets MenuItems divided by Visible or Hidden 
        /// </summary>
        /// <param name="visible">Visible Menu Items</param>
        /// <param name="hidden">Hidden Menu Items</param>
        internal void GetVisibleAndHiddenMenus(out MenuItems visible, out MenuItems hidden)
        {
            visible = new MenuItems();
            hidden = new MenuItems();
            foreach (MenuItem menuItem in this)
            {
                if (menuItem.Visible)
                {
                    visible.Add(menuItem);
                }
                else
                {
                    hidden.Add(menuItem);
                }
            }
        }



        /// <summary>
        /// Method that creates list of all MenuItems
        /// </summary>
        /// <returns>List of MenuItems</returns>
        internal static MenuItems CreateMenuItems()
        {
            return new MenuItems
            {
                new MenuItem("about", true, true, true, true, true, true, true, true)
                , new MenuItem("beginMonitoring", false, false, true, false, false, false, false, false)
                , new MenuItem("changeDevice", true, false, true, true, true, true, true, true)
                , new MenuItem("checkUpdates", true, false, true, true, true, true, true, true)
                , new MenuItem("exit", true, false, true, true, true, true, true, true)
                , new MenuItem("fwUpdate", true, false, true, true, true, true, true, true)
                , new MenuItem("log", true, true, true, true, true, true, true, true)
                , new MenuItem("nodesVisibility", false, true, true, true, true, true, true, false)
                , new MenuItem("printToFile", false, false, true, false, true, true, true, false)
                , new MenuItem("stopMonitoring", false, true, false, false, false, false, false, false)
                , new MenuItem("testExecution", false, false, true, false, false, true, true, false)
                , new MenuItem("download", false, false, false, false, false, true, true, false)
                , new MenuItem("upload", false, false, false, false, false, true, true, false)
            };

        }

        /// <summary>
        /// Method that returns MenuItem according its Key
        /// </summary>
        /// <param name="key">Key string</param>
        internal MenuItem GetMenuItem(string key)
        {
            return this.Where(mItem => mItem.Key.Equals(key)).FirstOrDefault();
        }

        /// <summary>
        /// Method that returns the keys of all hidden MenuItems in a list
        /// </summary>
        /// <returns>List of strings</returns>
        internal List<String> GetHiddenMenuItemKeys()
        {
            IEnumerable<String> query =
                from menuItem in this
                where menuItem.Visible == false
                select menuItem.Key;

            return query.ToList();
        }

        /// <summary>
        /// Method that returns the keys of all visible MenuItems in a list
        /// </summary>
        /// <returns>List of strings</returns>
        internal List<String> GetVisibleMenuItemKeys()
        {
            IEnumerable<String> query =
                from menuItem in this
                where menuItem.Visible == true
                select menuItem.Key;

            return query.ToList();
        }

    }

}
