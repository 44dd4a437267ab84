/*
 * Builds SVM modules behind the IGUIMasterModule interface in one of two ways. The first takes a
 * base path and a module XML path. The second takes XML rule strings for the plant, for
 * multi-project validation and for each device type, plus one resource manager per device type.
 */
using System;
using System.Collections.Generic;
using System.Collections;

using CalraVia.GUIMasterCommon;
using CalraVia.SVM;
using CalraVia.SVM.Model;
using CalraVia.Core.Resources;
using CalraVia.GUIDirector;

namespace CalraVia.GUIDirector.Factories
{
    class SVMFactory
    {
        public IGUIMasterModule GetModule(string basePath, string moduleXmlPath, TxtResourceManager resourceManager, String langCode)
        {
            // The SVM constructor takes the language code before the resource manager, so the two
            // arguments are swapped when passed on.
            return new CalraVia.SVM.SVM(basePath, moduleXmlPath, langCode, resourceManager);
        }
        public IGUIMasterModule GetModule(string plantRulesXml, string multiProjectValidationXml, Dictionary<DeviceTypeIdentifier, String> projectRulesXml,
                                          Hashtable deviceTypeResourceManagers, String langCode, TxtResourceManager rm)
        {
            return new CalraVia.SVM.SVM(plantRulesXml, multiProjectValidationXml, projectRulesXml, deviceTypeResourceManagers, langCode, rm);
        }
    }
}
