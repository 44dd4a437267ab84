/*
 * Builds the GUI master module by passing every argument unchanged to a new GUIMasterManager and
 * returning it as IGUIMasterModule, so callers depend only on that interface.
 */
#region using

using System.Collections;
using System.Collections.Generic;
using calravia.GUIMaster;
using CalraVia.GUIMasterCommon;
using CalraVia.GUI.Template.v2;
using CalraVia.Core;

#endregion using

namespace CalraVia.GUIDirector.Factories
{
    class GUIMasterFactory
    {
        internal IGUIMasterModule GetModule(BTThemeParser themeParser, Hashtable appAttributesHT, bool textID,
            bool isValidatorVisible, AppType applicationType, GuiMasterVisualMode visualMode, string imagePath,
            string basePath, string xmlGMPath, Dictionary<string, object> constructorParams)
        {
            // Each call creates a new manager; nothing is cached or shared between calls.
            return new GUIMasterManager(themeParser, appAttributesHT, textID, isValidatorVisible, applicationType,
                visualMode, imagePath, basePath, xmlGMPath, constructorParams);
        }
    }
}
