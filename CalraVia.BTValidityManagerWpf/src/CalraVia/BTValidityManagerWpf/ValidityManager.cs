/*
 * Exposes the validity grid as a GUI master component. The host builds it with resources,
 * language, log settings, theme and owner-description keys, then drives it through
 * IncomingCallHandler using method key strings. Each call is forwarded to a PrjValidityManager,
 * which holds the filter state and redraws the BTValidity control. In the other direction,
 * checkbox changes from the control go to PrjValidityManager, while double-clicks and the per-item
 * step-enabled question become GMC events raised back to the host. New validation results may
 * arrive on any thread and are moved to the control's dispatcher thread before the grid is
 * touched.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Windows.Controls;
using System.Windows;
using CalraVia.BTValidityManagerWpf.Utility;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;
using CalraVia.GUIMasterComponent;
using System.Threading;
using System.Windows.Threading;



namespace CalraVia.BTValidityManagerWpf
{
    public class ValidityManager : GUIMasterComponent.GUIMasterComponent
    {

       
        #region properties

        /// <summary>
        /// The WPF control, also returned by GetWpfControlGUI.
        /// </summary>
        public BTValidity BTValidityGUI { get; private set; }

        private static readonly object _lockObj = new object();
        private static ValidityManager _instance;
        private string _language;
        private string _logPath;
        private int _logLevel;
        /// <summary>
        /// Maps an owner id to a text key and is handed to the BTValidity control.
        /// </summary>
        private readonly Dictionary<int, string> _dictOwnerIdDescriptionKey; 

        /// <summary>
        /// Holds the filter state and builds the grid content; Dispose sets it to null.
        /// </summary>
        private PrjValidityManager mgr;
        #endregion

        /// <summary>
        /// Order matters here. Master is set before the component dictionary is loaded, so text
        /// lookups can reach both, and the logger exists before the control is built. The control's
        /// events are hooked before mgr is created, and mgr's step-enabled handler is attached
        /// before the first Update, which draws an empty group.
        /// </summary>
        public ValidityManager(TxtResourceManager master, string language, string logPath, int logLevel, BTThemeParser themeParser, Dictionary<int, string> dictOwnerIdDescriptionKey)
        {
            _dictOwnerIdDescriptionKey = dictOwnerIdDescriptionKey;
            BTValidatorUtility.Master = master;
            InitLanguageManager(language);

            InitLogger(logPath, logLevel);
            BTValidityGUI = new BTValidity(themeParser, _dictOwnerIdDescriptionKey);

            BTValidityGUI.CheckBoxErrors_CheckedChanged += new EventHandler(BTValidityGUI_CheckBoxErrors_CheckedChanged);
            BTValidityGUI.CheckBoxWarnings_CheckedChanged += new EventHandler(BTValidityGUI_CheckBoxWarnings_CheckedChanged);
            BTValidityGUI.validityItemDoubleClick += new ValidityItemDoubleClickHandler(BTValidityGUI_validityItemDoubleClick);

            mgr = new PrjValidityManager(BTValidityGUI);
            mgr.validityItemStepEnabled += new ValidityItemStepEnabledHandler(PrjValidityManager_validityItemStepEnabled);
            
            mgr.Update(new ProjectValidityGroup());
        }

        private void BTValidityGUI_CheckBoxWarnings_CheckedChanged(object sender, EventArgs e)
        {
            mgr.uiCheckBoxWarnings_CheckedChanged(sender, e);
        }

        private void BTValidityGUI_CheckBoxErrors_CheckedChanged(object sender, EventArgs e)
        {
            mgr.uiCheckBoxErrors_CheckedChanged(sender, e);
        }

        private void BTValidityGUI_validityItemDoubleClick(ValidityItem item)
        {
            object returnValue;
            // The host receives the item under the key "item"; its return value is not used.
            RaiseGMCEvent(GMCKey, "VMValidityItemDoubleClick", new Dictionary<string, object> { { "item", item } }, out returnValue);
        }

        /// <summary>
        /// Asks the host through the VMValidityItemStepEnabled event and casts the returned value
        /// to bool. The result marks whether the grid message for this item is step-enabled.
        /// </summary>
        private bool PrjValidityManager_validityItemStepEnabled(ValidityItem valItem)
        {
            object returnValue;
            RaiseGMCEvent(GMCKey, "VMValidityItemStepEnabled", new Dictionary<string, object> { { "item", valItem } }, out returnValue);
            return (bool)returnValue; 
        }

        /// <summary>
        /// Especially called when validation is just finished
        /// </summary>
        /// <param name="prjValidityGroup"></param>
        #region Methods called from remote application
        public void ProjectValidated(ProjectValidityGroup prjValidityGroup)
        {
            // Goes through the dispatcher check because validation may finish on a worker thread.
            SafeSetProjectValidity(prjValidityGroup);
        }

        /// <summary>
        /// Change the language of the BTValidityManager
        /// </summary>
        /// <param name="langCode">The new language</param>
        public void ChangeLanguage(string langCode, TxtResourceManager newMasterRes)
        {
            // The new master resources are set first so that the reloaded language and the
            // control's SetText both use them; the theme and a refresh follow.
            BTValidatorUtility.Master = newMasterRes;
            InitLanguageManager(langCode);
            BTValidityGUI.SetText();
            BTValidityGUI.ApplyTheme();
            BTValidityGUI.Refresh();
        }
        #endregion

        /// <summary>
        /// Unhooks the three control events subscribed in the constructor and releases mgr; the
        /// control itself is kept.
        /// </summary>
        public void Dispose()
        {
            if (BTValidityGUI != null)
            {
                BTValidityGUI.validityItemDoubleClick -= BTValidityGUI_validityItemDoubleClick;
                BTValidityGUI.CheckBoxErrors_CheckedChanged -= BTValidityGUI_CheckBoxErrors_CheckedChanged;
                BTValidityGUI.CheckBoxWarnings_CheckedChanged -= BTValidityGUI_CheckBoxWarnings_CheckedChanged;
            }
           
            mgr = null;
            
        }

        /// <summary>
        /// Specify which group of the validation results must be shown
        /// </summary>
        /// <param name="ownerIds">owner ids to be shown</param>
        /// <param name="guid">the guid of the submenu associated to the owners</param>
        public void SetActiveConfiguration(List<int> ownerIds, Guid guid, List<string> projectNameWithErrors)
        {
            mgr.SetActiveConfiguration(ownerIds, guid, projectNameWithErrors);
        }

        public void SetActiveConfiguration(List<int> ownerIds, Guid guid)
        {
            // Passes an empty name list instead of null, which clears any earlier names, so no
            // project-not-valid messages are added.
            SetActiveConfiguration(ownerIds, guid, new List<string>()); 
        }

        public void SetActiveConfiguration(List<int> ownerIds)
        {
            // Guid.Empty is used when the caller gives no guid.
            SetActiveConfiguration(ownerIds, Guid.Empty); 
        }

        public void SetProjectNameWithErrors(List<string> prjNameWithErrors)
        {
           mgr.SetProjectNameWithErrors(prjNameWithErrors);
        }
        
        #region Private methods

        /// <summary>
        /// Initialize the logger
        /// </summary>
        /// <param name="logPath"></param>
        /// <param name="logLevel"></param>
        private void InitLogger(string logPath, int logLevel)
        {
            BTValidatorUtility.InitLogger(logPath, logLevel);
        }

        /// <summary>
        /// Initialize the language parameter                 
        /// </summary>
        /// <param name="language"></param>
        private void InitLanguageManager(string language)
        {
            // Loads the resource set named after the language code from the folder of this
            // assembly. For example, "en" gives BTValidityManagerWpf.strings.en.
            BTValidatorUtility.BTValidityManagerResourceManager = LanguageManager.InitLanguage("BTValidityManagerWpf.Resources",
                String.Format("BTValidityManagerWpf.strings.{0}", language), language,
                Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
        }

        private void SetProjectValidity(ProjectValidityGroup prjValidityGroup)
        {
            mgr.Update(prjValidityGroup);
        }

        private void ResetProjectValidity()
        {
            mgr.ResetProjectValidity();
        }

        //delegate for the callback of SafeSetProjectValidity
        private delegate void SafeSetProjectValidityCallBack(ProjectValidityGroup prjValidityGroup);

        /// <summary>
        /// On the control's dispatcher thread the group is applied at once. From any other thread,
        /// the method posts itself to that dispatcher with BeginInvoke at Normal priority and
        /// returns before the grid changes. That second pass then runs on the UI thread and takes
        /// the first branch.
        /// </summary>
        private void SafeSetProjectValidity(ProjectValidityGroup prjValidityGroup)
        {
            if (BTValidityGUI.Dispatcher.Thread == System.Threading.Thread.CurrentThread)
            {
                SetProjectValidity(prjValidityGroup);
            }
            else
            {
                SafeSetProjectValidityCallBack safeSetProjectValidityCallBack =
                    new SafeSetProjectValidityCallBack(SafeSetProjectValidity);
                    BTValidityGUI.Dispatcher.BeginInvoke(safeSetProjectValidityCallBack, DispatcherPriority.Normal, new object[] { prjValidityGroup } );

            }

        }


        #endregion

        #region BTMasterComponent interface implementation methods
        /// <summary>
        /// Handler of GMC incoming calls
        /// </summary>
        /// <param name="methodKey">Method key</param>
        /// <param name="parameters">Input parameters</param>
        /// <param name="returnValue">Return Value</param>
        /// <returns>Result of action outcome</returns>
        public override IncomingCallResult IncomingCallHandler(string methodKey, Dictionary<string, object> parameters, out object returnValue)
        {
            // Unknown keys return FunctionalityNotSupported, and failed null checks return
            // WrongParametersOrUncompleteData. A key absent from parameters makes the dictionary
            // indexer throw KeyNotFoundException. That exception, like any other including a bad
            // cast, is caught: returnValue then holds the exception and the result is
            // ProcessCompletedWithError.
            IncomingCallResult processOutcome;

            try
            {
                // Set first so that every early return leaves null in returnValue.
                returnValue = null;

                switch (methodKey)
                {
                    case "Dispose":
                        Dispose();
                        break;
                    case "ChangeLanguage":
                        if (parameters["langCode"] != null && parameters["newMasterRes"] != null)
                            this.ChangeLanguage((string)parameters["langCode"], (TxtResourceManager)parameters["newMasterRes"]);
                        else
                        {
                            return IncomingCallResult.WrongParametersOrUncompleteData;
                        }
                        break;
                    case "ProjectValidated":
                        if (parameters["prjValidityGroup"] != null)
                            this.ProjectValidated((ProjectValidityGroup)parameters["prjValidityGroup"]);
                        else
                        {
                            return IncomingCallResult.WrongParametersOrUncompleteData;
                        }
                        break;
                    case "SetActiveConfiguration":
                        // The overload is chosen by the number of entries. Three entries use owner
                        // ids, guid and project names, and two use owner ids and guid. Any other
                        // count, for example one, uses owner ids only with Guid.Empty. Entries
                        // under other names still count.
                        switch (parameters.Count)
                        {
                            case 3:
                                // A stored null is caught here, while a missing key throws and is
                                // reported through the catch.
                                if (parameters["ownerIds"] == null || parameters["guid"] == null || parameters["projectNameWithErrors"] == null)
                                {
                                    return IncomingCallResult.WrongParametersOrUncompleteData;
                                }
                                this.SetActiveConfiguration((List<int>)parameters["ownerIds"], (Guid)parameters["guid"], (List<string>)parameters["projectNameWithErrors"]);
                                break;
                            case 2:
                                if (parameters["ownerIds"] == null || parameters["guid"] == null)
                                {
                                    return IncomingCallResult.WrongParametersOrUncompleteData;
                                }
                                this.SetActiveConfiguration((List<int>)parameters["ownerIds"], (Guid)parameters["guid"]);
                                break;
                            default:
                                if (parameters["ownerIds"] == null)
                                {
                                    return IncomingCallResult.WrongParametersOrUncompleteData;
                                }

                                this.SetActiveConfiguration((List<int>)parameters["ownerIds"]);
                                break;
                        }

                        break;
                    case "SetProjectNameWithErrors":
                        if (parameters["prjNameWithErrors"] != null)
                            this.SetProjectNameWithErrors((List<string>)parameters["prjNameWithErrors"]);
                        else
                        {
                            return IncomingCallResult.WrongParametersOrUncompleteData;
                        }
                        break;

                    case "GUIControlTabIndex":
                        // Sets the control's tab order from the host's value, which must be a
                        // boxed int for the cast to succeed.
                        if (parameters["index"] != null)
                            BTValidityGUI.TabIndex = (int)parameters["index"];
                        else
                        {
                            return IncomingCallResult.WrongParametersOrUncompleteData;
                        }
                        break;

                    default:
                        return IncomingCallResult.FunctionalityNotSupported;
                }

                processOutcome = IncomingCallResult.ProcessCompletedCorrectly;
            }
            catch (Exception ex)
            {
                returnValue = ex;
                processOutcome = IncomingCallResult.ProcessCompletedWithError;
            }

            return processOutcome;
        }
        #endregion

        #region GUIMasterComponent implementation

        public override UserControl GetWpfControlGUI()
        {
            return BTValidityGUI;
        }

        /// <summary>
        /// Only a WPF control is provided; asking for a Windows Forms control throws
        /// NotSupportedException.
        /// </summary>
        public override object GetWFormsControlGUI()
        {
            throw new NotSupportedException();
        }

       
        #endregion
        
    }
}
