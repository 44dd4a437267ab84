/*
 * Stands in for a plug-in component. It answers the SDC interfaces from its item attributes and
 * records what it is told, so tests can read back events, data, validation calls and the project
 * it received. Its leaf attribute decides which validity paths it manages, the error it reports
 * and its leaf description. linkedTo gives its linked component, and veto decides whether its step
 * may be left.
 */
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.GUI.Template.v2;
using CalraVia.SdcComponent;
using CalraVia.SdcComponent.Interfaces;

namespace SDC.Tests
{
    /// <summary>
    /// A plug-in component as SDC loads them: its item attributes say which project leaf it
    /// manages ("leaf"), which component it is linked to ("linkedTo") and whether it lets its step go ("veto").
    /// </summary>
    class TestComponent : SDCComponent, IManageProjectXml, IValidable, IManageValidationResult, ILinkable, IStepValidator
    {
        public TestComponent(string applicationName, SDCComponentConfiguration configuration, string language, string basePath, string workingFolder,
            bool textId, BTThemeParser themeParser, Logger logger, TxtResourceManager callerResourceManager)
            : base(applicationName, configuration, language, basePath, workingFolder, textId, themeParser, logger, callerResourceManager)
        {
        }

        public string Brand { get; set; }
        public XmlDocument Project;
        public SetProjectXmlAction Action;
        public bool Reset;
        public object Selected;
        public readonly List<string> Received = new List<string>();

        string Leaf { get { return Configuration.Attributes["leaf"]; } }

        public override void ResetProjectData() { Reset = true; }

        public override object ManageEvent(string eventType, Dictionary<string, object> parameters)
        {
            Received.Add(eventType);
            // Answers with the event type followed by the component id, so component 4 answers
            // "NodeClicked" with "NodeClicked4".
            return eventType + Id;
        }

        public void SetProjectXml(XmlDocument projectXml, SetProjectXmlAction action) { Project = projectXml; Action = action; }

        public bool DoesManageValidityItem(ValidityItem vItem, out object nodeId)
        {
            nodeId = vItem.AbsolutePath;
            // Matches any path beginning with the leaf, so /project/zones/zone[1] belongs to the
            // component whose leaf is /project/zones. nodeId is set to the path whether or not it
            // matches.
            return Leaf != null && vItem.AbsolutePath.StartsWith(Leaf);
        }

        public ProjectValidity GetCustomErrors()
        {
            if (Leaf == null)
                return null;
            // Reports one Error item at the leaf path, owned by this component.
            ProjectValidity validity = new ProjectValidity { OwnerId = Id };
            validity.Add(new ValidityItem { OwnerId = Id, AbsolutePath = Leaf, Severity = Severity.Error });
            return validity;
        }

        public Hashtable GetLeafDescription()
        {
            return Leaf == null ? null : new Hashtable { { Leaf, new List<string> { "component " + Id } } };
        }

        public object ValidityItemDoubleClicked(ValidityItem item) { return "node " + item.AbsolutePath; }

        public void ValidationPerformed(ProjectValidityGroup projectValidityGroup, bool updateGraphic) { Received.Add("validated " + updateGraphic); }

        public int? GetLinkedComponentId()
        {
            int id;
            // A linkedTo that does not parse as an integer gives null; item 1's value '2' gives 2.
            return int.TryParse(Configuration.Attributes["linkedTo"], out id) ? id : (int?)null;
        }

        public object GetData() { return "data of " + Id; }

        /// <summary>
        /// Expects the string that GetData returns; any other type fails the cast.
        /// </summary>
        public void SetData(object data) { Received.Add((string)data); }

        public void SetSelectedObject(object obj) { Selected = obj; }

        /// <summary>
        /// Only the exact value "true" vetoes leaving the step.
        /// </summary>
        public bool CanMoveToOtherStep() { return Configuration.Attributes["veto"] != "true"; }
    }
}
