/*
 * Wraps the back-office GUI as a GUIMasterComponent. The constructor builds a TabbedContainer,
 * stores the connection string in a static database setting and initialises logging. It also
 * subscribes to the container's close request, which it passes on to the host as a GMC event. The
 * host gets the WPF control through GetWpfControlGUI, and Windows Forms hosting is not supported.
 */
using CalraVia.Data.Backoffice.DBManager_WPF;
using CalraVia.GUIMasterComponent;
using System;
using System.Collections.Generic;
using System.Windows.Controls;

namespace CalraVia.BackOffice
{
    internal class BackOfficeManager : CalraVia.GUIMasterComponent.GUIMasterComponent
    {

        #region Fields

        public TabbedContainer Gui { get; private set; }
        #endregion Fields

        #region Constructors (1)

        /// <summary>
        /// Constructor
        /// </summary>
        public BackOfficeManager(
            string langCode, //language for local lang file
            CalraVia.GUI.Template.v2.BTThemeParser themeParser,
            string basePath,
            string connectionString
        )
        {
            Gui = new TabbedContainer();
            Gui.CloseBackOffice += Gui_CloseBackOffice;
            // The connection string is held in a static setting, so it applies to every
            // data-access caller in the process and is replaced by each new manager.
            CalraVia.Data.Backoffice.Database.DbSettings.MagratheaConnectionString = connectionString;
            Log.InitLogger();
        }

        private void Gui_CloseBackOffice(object sender, EventArgs e)
        {
            object result;
            Dictionary<string, object> data = new Dictionary<string, object>()
            {
                {"sender",sender},
                {"e",e}
            };
            // The original sender and event args travel to the host under the keys "sender" and
            // "e"; whatever the host returns in result is ignored.
            RaiseGMCEvent(GMCKey, "BackOfficeCloseEvent", data, out result);
        }
        /// <summary>
        /// Definition of incoming message hander
        /// </summary>
        /// <returns> IncomingCallResult enumerator</returns>
        public override IncomingCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue)
        {
            // Every incoming call, whatever its method key, is answered with Processing and a null
            // return value.
            returnValue = null;
            return IncomingCallResult.Processing;
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Returns a control to bind using WFadapter
        /// </summary>
        /// <returns>a usercontrol gui element</returns>
        public override System.Windows.Controls.UserControl GetWpfControlGUI()
        {
            return Gui;
        }
         /// <summary>
        /// Returns a control to bind using WPFAdapter
        /// </summary>
        /// <returns></returns>
        public override object GetWFormsControlGUI()
        {
            // Only WPF hosting is provided, so asking for a Windows Forms control always throws
            // NotSupportedException.
            throw new NotSupportedException();
        }

        #endregion Methods
    }
}
