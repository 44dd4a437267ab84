/*
 * Turns an SDC XML document into the step model. ParseSteps reads the root mode and the steps
 * style, checks the number of steps against that style, and then calls ParseStep for each step
 * node in document order. ParseStep builds the layout, the rule controls, the component models and
 * the events. Component models are found by matching each item reference against definitions in
 * the shared items section. Every parse rule that fails raises a BTException with a localized
 * message.
 */
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Localization;
using CalraVia.SDC.Manager;
using CalraVia.SDC.Model;
using CalraVia.SdcComponent;
using CalraVia.XmlChecker.Parser;
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
namespace CalraVia.SDC.Parser
{
    /// <summary>
    /// step parser configures the data model with the necessary elements, loading data with
    /// the help of SDCcomponentParser object
    /// </summary>
    internal class StepParser
    {
        private const string sdcXmlSteps = "steps";
        private const string sdcXmlRoot = "sdc";
        private const string sdcXmlItem = "item";
        private const string sdcXmlItems = "items";
        private const string sdcXmlLayout = "layout";
        /// <summary>
        /// The same attribute name is read on the root element (static/dynamic) and on the steps
        /// element (wizard/tab/single).
        /// </summary>
        private const string sdcXmlStepsMode = "mode";
        // mode is the default argument for step item, 
        // in this way is not used in the items
        // specification for the moment
        private const string sdcModeDynamic = "dynamic";
        private const string sdcModeStatic = "static";
        private const SDCMode sdcDefaultMode = SDCMode.Static;

        private const string sdcXmlStep = "step";
        private const string sdcXmlSplitter = "splitter";
        private const string sdcXmlStepWizard = "wizard";
        private const string sdcXmlStepTab = "tab";
        private const string sdcXmlStepSingle = "single";
        private const string sdcXmlColumn = "column";

        /// <summary>
        /// This attribute holds colon-separated subscriber ids, for example "3:7:12".
        /// </summary>
        private const string sdcXMLEventSubscriberid = "subscriberId";
        private const char sdcXmlEventSubscriberIdSeparator = ':';
        private const string sdcXMLEventPublisherid = "publisherId";
        private const string sdcXMLEventType = "type";

        private const string _stepVisibility = "visible";
        private const string eventNodeName = "event";

        /// <summary>
        /// Outputs the mode, the style and the steps in document order; any failed rule throws
        /// before stepList is assigned.
        /// </summary>
        internal static void ParseSteps(XmlDocument doc, out SDCMode sdcMode, out SDCStyle style, out List<Step> stepList)
        {

            XmlNode rootNode = doc.DocumentElement;
            // A missing root mode attribute means Static, while an attribute that is present but
            // empty or unknown becomes Undefined and is rejected just below.
            sdcMode = SDCMode.Static;

            if (rootNode.Attributes[sdcXmlStepsMode] != null)
            {
                sdcMode = ParseSdcMode(rootNode.Attributes[sdcXmlStepsMode].Value);
            }

            if (sdcMode == SDCMode.Undefined)
            {
                throw new BTException("Sdc mode not correct. Please check its value!!");
            }

            // Both paths are rooted at the document, so they only match when the root element is
            // named sdc.
            XmlNode stepsNode = doc.SelectSingleNode(string.Format(@"{0}/{1}", sdcXmlRoot, sdcXmlSteps));
            XmlNode itemsNode = doc.SelectSingleNode(string.Format(@"{0}/{1}", sdcXmlRoot, sdcXmlItems));

            // the only attribute which is mandatory is the mode
            if (stepsNode.Attributes[sdcXmlStepsMode] == null)
            {
                throw new BTException(string.Format(Localize.GetString("err.AttributeManadatory"), sdcXmlStepsMode, sdcXmlSteps));
            }

            // check the mode ( wizard / tab / single ) and decide the style
            string styleStr = stepsNode.Attributes[sdcXmlStepsMode].Value;
            // Case and surrounding whitespace are ignored, so " Wizard " selects the wizard style.
            switch (styleStr.ToLower().Trim())
            {
                case sdcXmlStepWizard:
                    style = SDCStyle.Wizard;
                    break;
                case sdcXmlStepSingle:
                    style = SDCStyle.SingleStep;
                    break;
                case sdcXmlStepTab:
                    style = SDCStyle.Tab;
                    break;
                default:
                    throw new BTException(Localize.GetString("err.SDCModeNotValid"));
            }

            // Only direct step children of the steps element are taken.
            XmlNodeList stepNodeList = stepsNode.SelectNodes(sdcXmlStep);
            if (stepNodeList == null || stepNodeList.Count == 0)
            {
                throw new BTException(Localize.GetString("err.StepsNodeMandatory"));
            }

            // count the step nodes 
            if (stepNodeList.Count == 1 && style != SDCStyle.SingleStep)
            {
                // Wizard and tab styles need at least two steps, so a single step is accepted only
                // with the single style.
                throw new BTException(Localize.GetString("err.OnlyOneStepInWizardOrTab"));
            }

            if (stepNodeList.Count > 1 && style == SDCStyle.SingleStep)
            {
                // The single style allows exactly one step.
                throw new BTException(Localize.GetString("err.SingleStepModeWithMultipleSteps"));
            }

            stepList = new List<Step>();

            // Each step's zero-based document position is stored as Step.Index.
            int index = 0;
            foreach (XmlNode stepNode in stepNodeList)
            {
                stepList.Add(ParseStep(stepNode, itemsNode, style, index++));
            }

        }

        /// <summary>
        ///Parse a single step
        /// </summary> 
        private static Step ParseStep(XmlNode stepNode, XmlNode itemsNode, SDCStyle style, int index)
        {
            Step rValue = new Step();

            rValue.Index = index;

            // The step id is required, and a missing value and a non-numeric value raise the same
            // message.
            if (stepNode.Attributes["id"] == null)
            {
                throw new BTException(Localize.GetString("IDMandatory"));
            }


            int stepID;
            if (!int.TryParse(stepNode.Attributes["id"].Value, out stepID))
            {
                throw new BTException(Localize.GetString("IDMandatory"));
            }
            rValue.Id = stepID;

            // Name is read and required only in tab style; in the other styles it stays null.
            if (style == SDCStyle.Tab)
            {
                if (stepNode.Attributes["name"] == null)
                {
                    throw new BTException(Localize.GetString("err.NameMandatoryInTabs"));
                }
                rValue.Name = stepNode.Attributes["name"].Value;
            }

            #region visibility
            // The visible attribute is optional, and bool.TryParse accepts only true/false in any
            // case, so a value like "yes" is ignored and the step stays visible.
            var visibilityAttribute = stepNode.Attributes[_stepVisibility];
            bool visibilityAttributeValue;
            if (visibilityAttribute != null
                && bool.TryParse(visibilityAttribute.Value, out visibilityAttributeValue))
            {
                rValue.Visible = visibilityAttributeValue;
            }
            #endregion visibility

            // ////////////////////////////////////////////////////////////////////////
            // ////////////////////layout parsing/////////////////////////////////////
            // //////////////////////////////////////////////////////////////////////

            XmlNode layoutNode = stepNode.SelectSingleNode(sdcXmlLayout);
            // A step without a layout element gets an empty Layout.
            rValue.Layout = ParseLayout(layoutNode);


            // ////////////////////////////////////////////////////////////////////////
            // ////////////////////control parsing/////////////////////////////////////
            // //////////////////////////////////////////////////////////////////////

            rValue.Controls = ControlParser.ParseControls(stepNode);


            // ////////////////////////////////////////////////////////////////////////
            // ////////////////////items parsing/////////////////////////////////////
            // //////////////////////////////////////////////////////////////////////

            XmlNodeList itemNodeList = stepNode.SelectNodes(sdcXmlItem);

            foreach (XmlNode tempNode in itemNodeList)
            {
                // control id check
                if (tempNode.Attributes["id"] == null)
                {
                    throw new BTException(Localize.GetString("IDMandatory"));
                }

                int id;
                if (!int.TryParse(tempNode.Attributes["id"].Value, out id))
                {
                    throw new BTException(Localize.GetString("IDNotCorrect"));
                }

                // column id control... should be in rappresented in infopackage first
                int column = -1;
                // A missing column attribute places the item in column 0, while a non-numeric
                // value throws.
                if (tempNode.Attributes[sdcXmlColumn] == null)
                {
                    column = 0;
                }
                else if (!int.TryParse(tempNode.Attributes[sdcXmlColumn].Value, out column))
                {
                    throw new BTException(Localize.GetString("ColumnNotCorrect"));
                }

                // a control node definition ( telecamera or other ) can be founded only one time in the items list => thanks to uniqueness relation in xsd
                string xpathExpression = string.Format(@"*/*[@id='{0}']", id);
                XmlNodeList nodeListDefinition = itemsNode.SelectNodes(xpathExpression);
                if (nodeListDefinition == null || nodeListDefinition.Count == 0)
                {
                    throw new BTException(Localize.GetString("err.sdcComponentDefinitionNotFound"));
                }

                if (nodeListDefinition.Count != 1)
                {
                    throw new BTException(Localize.GetString("err.doubleSdcComponentDefinition"));
                }

                XmlNode itemNode = nodeListDefinition[0];
                // The definition's element name becomes the model's ControlType, which
                // Step.GetComponentModelFromType later matches against.
                string controlType = itemNode.Name;

                // For example, an item with id 5 and column 2 whose definition element is named X
                // becomes a model with Id 5, Column 2, ControlType "X" and this step's id.
                rValue.AddComponentModel(ParseSdcControlModel(itemNode, id, stepID, controlType, column));
            }

            // ////////////////////////////////////////////////////////////////////////
            // ////////////////////event parsing/////////////////////////////////////
            // //////////////////////////////////////////////////////////////////////
            XmlNode eventNode = stepNode.SelectSingleNode("events");
            // The events element is optional; without it the step gets an empty Events instance.
            rValue.EventList = ParseEvents(eventNode);

            return rValue;
        }
        /// <summary>
        /// parse a single sdc component
        /// </summary>
        /// <param name="n"></param>
        /// <param name="id"></param>
        /// <param name="stepId"></param>
        /// <param name="controltype"></param>
        /// <param name="column"></param>
        /// <returns></returns>
        private static SDCComponentModel ParseSdcControlModel(XmlNode n, int id, int stepId, string controltype, int column)
        {
            // The configuration is built from the definition node found in the items section, not
            // from the step's item reference.
            SDCComponentModel rValue = new SDCComponentModel()
            {
                Column = column,
                Configuration = new SDCComponentConfiguration(n),
                ControlType = controltype,
                Id = id,
                StepId = stepId
            };

            return rValue;
        }

        /// <summary>
        /// Lower-cases the value without trimming, so "Static" maps to Static while " static"
        /// becomes Undefined.
        /// </summary>
        private static SDCMode ParseSdcMode(string mode)
        {
            if (string.IsNullOrEmpty(mode))
            {
                return SDCMode.Undefined;
            }

            switch (mode.ToLower())
            {
                case sdcModeStatic:
                    {
                        return SDCMode.Static;
                    }
                case sdcModeDynamic:
                    {
                        return SDCMode.Dynamic;
                    }
                default:
                    {
                        return SDCMode.Undefined;
                    }
            }
        }

        internal static Events ParseEvents(XmlNode node)
        {
            // if for the moment the events element is not mandatory => if (node == null) => exit scope
            if (node == null)
            {
                return new Events();
            }

            XmlNodeList eventNodeList = node.SelectNodes(eventNodeName);

            // Both a missing events element and a missing node list yield an empty Events, so
            // callers never receive null.
            if (eventNodeList == null)
            {
                return new Events();
            }

            var rValue = new Events();

            foreach (XmlNode eventNode in eventNodeList)
            {
                // Events.Add merges events with the same publisher and type. For example,
                // publisher 4, type "click", with subscribers "1:2" in one event and "3" in
                // another gives one event with [1, 2, 3]; repeated subscriber ids are kept.
                rValue.Add(ParseEvent(eventNode));
            }

            return rValue;
        }

        private static Event ParseEvent(XmlNode node)
        {
            // The type, publisherId and subscriberId attributes are all read directly, so each
            // event element is expected to carry all three.
            string eventType = node.Attributes[sdcXMLEventType].Value;

            int publisherId;
            if (!int.TryParse(node.Attributes[sdcXMLEventPublisherid].Value, out publisherId))
            {
                throw new BTException(string.Format(Localize.GetString("err.ValueMustBeNumeric"), sdcXMLEventPublisherid));
            }

            string strSubscriberIdList = node.Attributes[sdcXMLEventSubscriberid].Value;

            // Splitting "3:7" gives tokens "3" and "7", while "3::7" gives an empty token that
            // fails int.TryParse and throws.
            string[] subscriberTokens = strSubscriberIdList.Split(sdcXmlEventSubscriberIdSeparator);

            var subscriberIdList = new List<int>();

            foreach (string subscriberId in subscriberTokens)
            {
                int tempSubscriberId;
                if (!int.TryParse(subscriberId, out tempSubscriberId))
                {
                    throw new BTException(string.Format(Localize.GetString("err.ValueMustBeNumeric"), sdcXMLEventSubscriberid));
                }

                subscriberIdList.Add(tempSubscriberId);
            }

            var eventRValue = new Event()
            {
                EventType = eventType,
                PublisherId = publisherId,
                SubscriberIdList = subscriberIdList
            };
            return eventRValue;
        }

        /// <summary>
        /// Reads only column and splitter children and ignores other nodes; both kinds take the
        /// next value from one shared position counter.
        /// </summary>
        internal static Layout ParseLayout(XmlNode node)
        {
            if (node == null)
            {
                return new Layout();
            }

            var rValue = new Layout();

            XmlNodeList nodeList = node.ChildNodes;

            var pos = 0;
            int counterSplitter = 0;

            foreach (XmlNode xmlNode in nodeList)
            {
                Column column = null;

                switch (xmlNode.Name)
                {
                    case sdcXmlColumn:
                        // For children column, splitter, column, the positions passed are 0, 1 and
                        // 2.
                        column = new Column(xmlNode, pos++);
                        break;
                    case sdcXmlSplitter:
                        counterSplitter += 1;
                        column = new SplitterColumn(xmlNode, pos++);
                        break;
                }

                if (column != null)
                {
                    rValue.AddColumn(column);
                }
            }

            // Checked after the loop, so a second splitter is rejected only once all columns are
            // read; a missing layout element skips this check because it returns early.
            if (counterSplitter > 1)
            {
                throw new BTException(Localize.GetString("err.OnlyOneSplitterInStep"));
            }

            return rValue;
        }
    }
}
