/*
 * Keeps one working copy of the project XML and reads or writes individual settings in it through
 * XPath strings supplied by a DeviceAttributes instance. SetProjectXml must run before the
 * instance accessors that query the document directly (device language, time zone, project name
 * setter, linguistic group). Those accessors would otherwise dereference a null document. The
 * value getters go through the static GetValueFromProject, which returns false on a null document
 * instead. Edits made through SetProjectName and SetTimeZone raise ProjectXmlModified with the
 * changed path. Replacing the whole document can raise ProjectNameModified when the name differs
 * from the previous one.
 */
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Utils;
using System;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector.DataFlow
{
    internal class ProjectXmlManager
    {
        /// <summary>
        /// Returned by GetTimeZone whenever the project has no node at the time zone path.
        /// </summary>
        private const string defaultTimeZone = "001";

        /// <summary>
        /// Private copy built in SetProjectXml; null until the first call, and every setter edits
        /// it in place.
        /// </summary>
        private XmlDocument _projectXml;
        private XmlDocument _tmpDoc;
        private readonly DeviceAttributes _deviceAttributes;

        internal event ProjectXmlModifiedHandler ProjectXmlModified;
        internal event PropertyModifiedHandler ProjectNameModified;

        internal ProjectXmlManager(DeviceAttributes deviceAttributes)
        {
            this._deviceAttributes = deviceAttributes;
        }

        internal string GetDeviceLang()
        {
            // Throws if SetProjectXml has not run yet, because _projectXml is still null here.
            var node = _projectXml.SelectSingleNode(_deviceAttributes.DeviceLangPath);
            // A project without a language node falls back to the application-wide language.
            return node==null ? AppAttributes.Language : node.InnerText;
        }

        internal XmlDocument GetProjectXml()
        {
            return _projectXml;
        }

        internal void SetProjectXml(XmlDocument source)
        {
            // raise the ProjectNameModified event after the ProjectXml has been set
            string oldProjectName;
            // Read before the document is replaced; on the very first call _projectXml is null, so
            // this returns false and no name-change event can fire.
            var isOldPrjNameRetrieved = GetProjectName(out oldProjectName);

            _projectXml = new XmlDocument();
            // Reloading from InnerXml gives an independent copy, so later edits here do not touch
            // the caller's document.
            _projectXml.LoadXml(source.InnerXml);

            // Keeps the global time zone in step with every newly loaded project, using "001" when
            // the node is absent.
            AppAttributes.TimeZone = GetTimeZone();

            string newProjectName;
            // The event needs both names, so a project that gains or loses its name node is not
            // reported as a rename.
            if (isOldPrjNameRetrieved && GetProjectName(out newProjectName))
            {
                if (!newProjectName.Equals(oldProjectName))
                    RaiseProjectNameModified(newProjectName);
            }
        }

        internal bool GetProjectName(out string projectName)
        {
            return GetValueFromProject(_deviceAttributes.ProjectNamePath, out projectName);
        }

        internal string GetProjectNameOrDefault()
        {
            // If the name is missing, the software's friendly name is used, and an empty string if
            // that is also unset.
            string prjName;
            if (!GetProjectName(out prjName))
            {
                if(!String.IsNullOrEmpty(AppAttributes.SoftwareFriendlyName))
                    return AppAttributes.SoftwareFriendlyName;

                return string.Empty;
            }
            return prjName;
        }

        internal bool SetProjectName(string projectName)
        {
            // Returns false without raising any event when the project has no name node.
            var node = _projectXml.SelectSingleNode(_deviceAttributes.ProjectNamePath);
            if (node==null)
                return false;

            projectName = projectName ?? String.Empty;

            node.InnerText = projectName;
            // Only ProjectXmlModified is raised; ProjectNameModified is reserved for a
            // whole-document swap in SetProjectXml.
            RaiseProjectXmlModified(new List<string> {_deviceAttributes.ProjectNamePath});
            return true;
        }

        internal string GetTimeZone()
        {
            if (_projectXml.SelectSingleNode(_deviceAttributes.TimeZonePath) != null)
                return _projectXml.SelectSingleNode(_deviceAttributes.TimeZonePath).InnerText;

            return defaultTimeZone;
        }

        internal void SetTimeZone(string timeZone)
        {
            // A missing node is silently ignored. The global AppAttributes.TimeZone is not changed
            // here and is refreshed only by SetProjectXml.
            if (_projectXml.SelectSingleNode(_deviceAttributes.TimeZonePath) == null)
                return;

            _projectXml.SelectSingleNode(_deviceAttributes.TimeZonePath).InnerText = timeZone;
            RaiseProjectXmlModified(new List<string> { _deviceAttributes.TimeZonePath });
        }

        /// <summary>
        /// Static form that lets callers probe any document. It returns false with deviceType null
        /// for a null document, a null path or a missing node.
        /// </summary>
        internal static bool GetDeviceType(string deviceTypeXPath, XmlDocument projectXml, out string deviceType)
        {
            deviceType = null;

            if (projectXml == null)
                return false;
            if (deviceTypeXPath == null)
                return false;
            if (projectXml.SelectSingleNode(deviceTypeXPath) == null)
                return false;

            deviceType = projectXml.SelectSingleNode(deviceTypeXPath).InnerText;
            return true;
        }

        internal bool GetDeviceType(out string deviceType)
        {
            return GetValueFromProject(_deviceAttributes.DeviceTypePath, out deviceType);
        }

        internal void SetProjectValidity(bool validityStatus)
        {
            // Reads and writes go through BTUtil on the live document; no ProjectXmlModified event
            // is raised.
            BTUtil.SetProjectValidity(GetProjectXml(), validityStatus);
        }

        internal bool? GetProjectValidity()
        {
            return BTUtil.GetProjectValidity(GetProjectXml());
        }

        #region PE and PI Addresses management

        /// <summary>
        /// Each getter here returns false with a null value when its path is null or its node is
        /// missing; values stay as raw node text.
        /// </summary>
        internal bool GetPEEnabled(out string PEEnabled)
        {
            return GetValueFromProject(_deviceAttributes.PEEnabledPath, out PEEnabled);
        }

        internal bool GetPEBaseAddress(out string PEBaseAddress)
        {
            return GetValueFromProject(_deviceAttributes.PEBaseAddressPath, out PEBaseAddress);
        }

        internal bool GetPELowAddress(out string PELowAddress)
        {
            return GetValueFromProject(_deviceAttributes.PELowAddressPath, out PELowAddress);
        }

        internal bool GetPEHighAddress(out string PEHighAddress)
        {
            return GetValueFromProject(_deviceAttributes.PEHighAddressPath, out PEHighAddress);
        }


        internal bool GetPIEnabled(out string PIEnabled)
        {
            return GetValueFromProject(_deviceAttributes.PIEnabledPath, out PIEnabled);
        }

        internal bool GetPIBaseAddress(out string PIBaseAddress)
        {
            return GetValueFromProject(_deviceAttributes.PIBaseAddressPath, out PIBaseAddress);
        }

        internal bool GetPILowAddress(out string PILowAddress)
        {
            return GetValueFromProject(_deviceAttributes.PILowAddressPath, out PILowAddress);
        }

        internal bool GetPIHighAddress(out string PIHighAddress)
        {
            return GetValueFromProject(_deviceAttributes.PIHighAddressPath, out PIHighAddress);
        }
        #endregion

        #region Linguistic group management
        /// <summary>
        /// Copies five application-level language values into the project. Each value is written
        /// only when it is non-null, its path is non-empty and the node exists, so each pair is
        /// skipped independently. An empty string value is still written. No change event is
        /// raised.
        /// </summary>
        internal void SetLinguisticGroup()
        {
            XmlNode node;

            if ((AppAttributes.LanguagePackageId != null) 
                && (!string.IsNullOrEmpty(_deviceAttributes.LanguageGroupPath)))
            {
                node = _projectXml.SelectSingleNode(_deviceAttributes.LanguageGroupPath);
                if (node != null)
                    node.InnerText = AppAttributes.LanguagePackageId;
            }

            if ((AppAttributes.LangGroupVV != null)
                && (!string.IsNullOrEmpty(_deviceAttributes.LangGroupVVPath)))
            {
                node = _projectXml.SelectSingleNode(_deviceAttributes.LangGroupVVPath);
                if (node != null)
                    node.InnerText = AppAttributes.LangGroupVV;
            }

            if ((AppAttributes.LangGroupRR != null)
               && (!string.IsNullOrEmpty(_deviceAttributes.LangGroupRRPath)))
            {
                node = _projectXml.SelectSingleNode(_deviceAttributes.LangGroupRRPath);
                if (node != null)
                    node.InnerText = AppAttributes.LangGroupRR;
            }

            if ((AppAttributes.LangGroupBB != null)
               && (!string.IsNullOrEmpty(_deviceAttributes.LangGroupBBPath)))
            {
                node = _projectXml.SelectSingleNode(_deviceAttributes.LangGroupBBPath);
                if (node != null)
                    node.InnerText = AppAttributes.LangGroupBB;
            }

            if ((AppAttributes.LanguageNum != null)
               && (!string.IsNullOrEmpty(_deviceAttributes.LanguageNumPath)))
            {
                node = _projectXml.SelectSingleNode(_deviceAttributes.LanguageNumPath);
                if (node != null)
                    node.InnerText = AppAttributes.LanguageNum;
            }
        }
        #endregion

        // should only be used by internal classes
        internal static bool GetValueFromProject(string valueXPath, XmlDocument projectXml, out string valueFromXml)
        {
            // Set first so every false return leaves the out value null.
            valueFromXml = null;
            if (projectXml == null)
                return false;
            if (valueXPath == null)
                return false;
            if (projectXml.SelectSingleNode(valueXPath) == null)
                return false;

            valueFromXml = projectXml.SelectSingleNode(valueXPath).InnerText;

            return true;
        }

        internal static bool SetValueToProject(string valueXPath, XmlDocument projectXml, string valueToXml)
        {
            // Unlike the getter, an empty path is also rejected here; returns true only after the
            // node text has been overwritten.
            if (projectXml == null ||
                string.IsNullOrEmpty(valueXPath) ||
                projectXml.SelectSingleNode(valueXPath) == null)
                return false;

            projectXml.SelectSingleNode(valueXPath).InnerText = valueToXml;
            return true;
        }

        private void RaiseProjectXmlModified(List<string> paths)
        {
            if (ProjectXmlModified != null)
                ProjectXmlModified(Guid.Empty, _projectXml, paths);
        }

        private void RaiseProjectNameModified(string projectName)
        {
            if (ProjectNameModified != null)
                ProjectNameModified(Guid.Empty, projectName);
        }

        /// <summary>
        /// Instance shortcut that targets _projectXml; it tolerates a null document by returning
        /// false.
        /// </summary>
        private bool GetValueFromProject(string valueXPath, out string valueFromXml)
        {
            return GetValueFromProject(valueXPath, _projectXml, out valueFromXml);
        }
    }
}
