using CalraVia.SdcComponent.Interfaces;
using System.Collections.Generic;

namespace CalraVia.GalviVex
{
    /// <summary>
    /// ParametersManager and writeable parameter interfaces implementation
    /// </summary>
    public class BTWriteableParametersManagerManager : GalviVexManager, IWriteableParametersManager
    {
        public BTWriteableParametersManagerManager(string applicationName, CalraVia.SdcComponent.SDCComponentConfiguration configuration, string language, string basePath, string workingFolder, bool textId, CalraVia.GUI.Template.v2.BTThemeParser themeParser, CalraVia.Core.Logging.Logger logger, CalraVia.Core.Resources.TxtResourceManager callerResourceManager)
            : base(applicationName, configuration, language, basePath, workingFolder, textId, themeParser, logger, callerResourceManager)
        {
        }

        /// <summary>
        /// Raise an event. If this manager is subscripted by a core manager, that manager receive the notification            
        /// </summary>
        public void GetWriteableParameters()
        {
            this.RaiseEvent("WriteableParametersRequested", new Dictionary<string, object>());
        }
    }
}
