/*
 * Represents one parsed step: its layout, rule controls, events and the components placed in its
 * columns. Components are grouped by their Column value as they are added, then read back per
 * column, by type name or all together. Event queries are forwarded to the Events instance the
 * parser assigns. UpdateEnable recomputes Enabled by checking every rule control against a project
 * document. SetSdcComponentVisible works only on a column-to-visible-component table that must be
 * assigned beforehand.
 */
using CalraVia.SDC.Manager;
using CalraVia.SDC.Model;
using CalraVia.SdcComponent;
using CalraVia.XmlChecker.Controls;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Linq;
using System.Linq;

namespace CalraVia.SDC.Model
{
    /// <summary>
    /// this class represents step list item of the window
    /// </summary>
    internal class Step
    {

        /// <summary>
        /// Key is the model's Column value; each list keeps the order in which models were added to
        /// that column.
        /// </summary>
        private readonly Dictionary<int, List<SDCComponentModel>> _sdcComponentDictionary;

        internal Layout Layout
        {
            get;
            set;
        }

        /// <summary>
        /// Zero-based position of the step node in document order, as set by StepParser.ParseSteps;
        /// CompareStepsByIndex sorts on it.
        /// </summary>
        internal int Index { get; set; }

        /// <summary>
        /// an eventList list has a publisher id and a list of subscribers id 
        /// </summary>
        internal Events EventList
        {
            get;
            set;
        }

        /// <summary>
        /// id of the step
        /// </summary>
        internal int Id
        {
            get;
            set;
        }
        /// <summary>
        /// name of the step
        /// </summary>
        internal string Name
        {
            get;
            set;
        }
        /// <summary>
        /// is the step valid or not
        /// </summary>
        internal bool Valid
        {
            get;
            set;
        }
        /// <summary>
        /// is the step enabled or not
        /// </summary>
        internal bool Enabled
        {
            get;
            set;
        }
        /// <summary>
        /// position of the step in the stepList
        /// </summary>
        internal int Position
        {
            get;
            set;
        }

        /// <summary>
        /// int,int: column id and component visible id
        /// </summary>
        internal Hashtable HtColumnIdVisibleComponentId
        {
            // The getter is private, so only SetSdcComponentVisible reads the table, and it must
            // be assigned before that method is called.
            private get;
            set;
        }

        internal RuleControls Controls
        {
            get;
            set;
        }

        /// <summary>
        /// step visibility condition
        /// </summary>
        internal bool Visible
        {
            get;
            set;
        }

        internal bool IsAvailable
        {
            get
            {
                // Enabled plays no part here: a step that is visible and valid counts as available
                // even while disabled.
                return Visible && Valid;
            }
        }

        internal Step()
        {
            // Every new step starts valid, enabled and visible until parsing or UpdateEnable
            // changes it.
            Valid = true;
            Enabled = true;
            Visible = true;
            _sdcComponentDictionary = new Dictionary<int, List<SDCComponentModel>>();
        }

        internal void AddComponentModel(SDCComponentModel sdcControlModel)
        {
            // Creates the list the first time a column is seen; ids are not checked, so the same
            // id can be stored twice.
            if (_sdcComponentDictionary.ContainsKey(sdcControlModel.Column))
            {
                _sdcComponentDictionary[sdcControlModel.Column].Add(sdcControlModel);
            }
            else
            {
                _sdcComponentDictionary.Add(sdcControlModel.Column, new List<SDCComponentModel>() { sdcControlModel });
            }
        }

        internal List<SDCComponentModel> GetAllSDCComponentModels()
        {

            // Flattens all columns into one new list: columns come in dictionary enumeration
            // order, and insertion order holds within each column.
            Dictionary<int, List<SDCComponentModel>>.ValueCollection val = _sdcComponentDictionary.Values;

            var rValue = new List<SDCComponentModel>();

            foreach (List<SDCComponentModel> listControl in val)
            {
                if (listControl != null && listControl.Count > 0)
                {
                    rValue.AddRange(listControl);
                }
            }
            return rValue;
        }

        internal int GetSDCComponentIdFromColumnId(int columnId)
        {
            List<SDCComponentModel> sdcModelList = GetSdcComponentModelsFromColumn(columnId);

            // Returns -1 when the column has no entry or its list is empty.
            if (sdcModelList == null || sdcModelList.Count == 0)
            {
                return -1;
            }

            // get all active sdc control models
            IEnumerable<SDCComponentModel> depenControlIdListTemp = sdcModelList.Where(depCmpId => depCmpId.Active);
            // Returns the first active model's id in insertion order, or -1 when all are inactive;
            // for example, with id 5 inactive and id 7 active in column 2, the result is 7.
            return depenControlIdListTemp.Select(depCmp => depCmp.Id).DefaultIfEmpty(-1).First();
        }

        private List<SDCComponentModel> GetSdcComponentModelsFromColumn(int columnId)
        {
            List<SDCComponentModel> sdcModels;
            // Returns a copy of the column's list, or null when the column key is missing; the
            // caller above treats both null and empty as "not found".
            return _sdcComponentDictionary.TryGetValue(columnId, out sdcModels) ? sdcModels.ToList() : null;
        }

        /// <summary>
        /// Unlike GetSDCComponentIdFromColumnId, this includes inactive models and returns an empty
        /// list rather than -1 when the column is unknown.
        /// </summary>
        internal List<int> GetSDCComponentIdsFromColumnId(int columnId)
        {
            var rValue = new List<int>();
            if (!_sdcComponentDictionary.ContainsKey(columnId))
            {
                return rValue;
            }

            foreach (var sdcControlModel in _sdcComponentDictionary[columnId])
            {
                rValue.Add(sdcControlModel.Id);
            }


            return rValue;
        }

        internal List<int> GetSubscribers(int publisherId, string eventType)
        {
            // Relies on EventList being set; StepParser.ParseStep always assigns one, which is
            // empty when the step has no events node.
            var rValue = EventList.GetSubscribers(publisherId, eventType);

            return rValue;
        }

        internal List<Event> GetEvents(int publisherId, string eventType)
        {
            return EventList.GetEvents(publisherId, eventType);
        }

        internal Event GetEvent(int publisherId, string eventType)
        {
            return EventList.GetEvent(publisherId, eventType);
        }

        internal int GetComponentIdFromType(string componentType)
        {
            var componentModel = GetComponentModelFromType(componentType);
            if (componentModel != null)
                return componentModel.Id;

            return -1;
        }

        /// <summary>
        /// ForEach does not stop early, so when several models share a type, the last one in
        /// GetAllSDCComponentModels order wins; the comparison is ordinal and case-sensitive, and
        /// the result is null when nothing matches.
        /// </summary>
        internal SDCComponentModel GetComponentModelFromType(string componentType)
        {
            SDCComponentModel rValue = null;


            GetAllSDCComponentModels().ForEach(componentModel =>
                {
                    if (componentModel.ControlType.Equals(componentType))
                    {
                        rValue = componentModel;
                    }
                });

            return rValue;
        }

        /// <summary>
        /// set a sdccomponent visible, and
        /// return if the step has to updated
        /// </summary>
        /// <param name="columnId"></param>
        /// <param name="sdcComponentId"></param>
        /// <returns></returns>
        internal bool SetSdcComponentVisible(int columnId, int sdcComponentId)
        {
            // Only columns already present in the table are updated; an unknown column returns
            // false and adds no entry.
            if (HtColumnIdVisibleComponentId.ContainsKey(columnId))
            {
                var oldValue = (int)HtColumnIdVisibleComponentId[columnId];
                // Setting the id that is already visible reports no change, so the caller only
                // refreshes the step when the visible component really switches.
                if (oldValue == sdcComponentId)
                {
                    return false;
                }

                HtColumnIdVisibleComponentId[columnId] = sdcComponentId;
                return true;
            }

            return false;
        }


        /// <summary>
        /// update the step enable state, but only 
        /// if the input xml has been transmitted from a controller
        /// </summary>
        /// <param name="projectXml"></param>
        internal void UpdateEnable(XmlDocument projectXml)
        {
            // A null document leaves Enabled as it was.
            if (projectXml == null)
            {
                return;
            }

            // Reset first so that a step disabled earlier can become enabled again; any single
            // failing control then disables it, and all controls are still checked.
            Enabled = true;
            
            foreach (BaseControl rControl in Controls.GetControls)
            {
                if (!rControl.Check(XDocument.Parse(projectXml.OuterXml)))
                {
                    Enabled = false;
                    
                }
            }
        }

        /// <summary>
        /// Comparison delegate for List.Sort, ordering steps by ascending Index, which restores
        /// document order.
        /// </summary>
        internal static int CompareStepsByIndex(Step x, Step y)
        {
            return x.Index.CompareTo(y.Index);

        }

    }
}
