/*
 * Holds one event type and the actions it triggers. The static parsers map configuration strings
 * to EventType and ActionType while ignoring case and surrounding whitespace, and they return
 * Undefined for anything unrecognised. Clone copies the event deeply by cloning each action.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalraVia.GalviVex.Model;
using CalraVia.Core.Misc;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Event specified by a node
    /// </summary>
    internal class NodeEvent
    {
        internal static EventType ParseEventType(string eventType)
        {
            // For example, " OnAddItem " parses to OnAddItem. A null string throws, because Trim
            // is called on it.
            switch (eventType.Trim().ToLower())
            {
                case "onadditem":
                    return EventType.OnAddItem;
                case "onremoveitem":
                    return EventType.OnRemoveItem;
                case "oncellvaluemodified":
                    return EventType.OnCellValueModified;
                case "onaddorremoveitem":
                    return EventType.OnAddOrRemoveItem;
                case "onstringvaluemodified":
                    return EventType.OnStringValueModified;
                case "onsetparamvalue":
                    return EventType.OnSetParamValue;
                default:
                    return EventType.Undefined;
            }
        }

        internal static ActionType ParseActionType(string actionType)
        {
            // Some names differ from their enum members: "hide" and "show" map to HideNode and
            // ShowNode, and "addorremoveitem2externalentity" maps to
            // AddOrRemoveItemToExternalEntity.
            switch (actionType.Trim().ToLower())
            {
                case "addnode":
                    return ActionType.AddNode;
                case "removenode":
                   return ActionType.RemoveNode;
                case "labelrefresh":
                    return ActionType.LabelRefresh;
                case "addorremoveitem2externalentity":
                    return ActionType.AddOrRemoveItemToExternalEntity;
                case "onchangevaluelinkedcolumn":
                    return ActionType.OnChangeValueLinkedColumn;
                case "hide":
                    return ActionType.HideNode;
                case "show":
                    return ActionType.ShowNode;
                default:
                    return ActionType.Undefined;
            }
        }

        /// <summary>
        /// Gets or sets the type of the event.
        /// </summary>
        /// <value>The type of the event.</value>
        internal EventType EventType { get; set; }
        /// <summary>
        /// Actions of event
        /// </summary>
        internal List<Action> Actions { get; set; }

        internal Action GetActionByType(ActionType actionType)
        {
            // Returns the first action of the given type, or the default value when none matches.
            // Actions must not be null.
            IEnumerable<Action> acts = from a in Actions
                                       where a.ActionType == actionType
                                       select a;

            return acts.FirstOrDefault();
        }

        internal void AddAction(Action newAction)
        {
            // The list is created on the first add, so Actions stays null until an action is
            // added.
            if (Actions == null)
            {
                Actions = new List<Action>();
            }
            Actions.Add(newAction);
        }

        internal NodeEvent Clone()
        {
            NodeEvent clone = new NodeEvent();
            clone.EventType = EventType;
            clone.Actions = new List<Action>();
            // Each action is cloned, so the copy does not share Action objects with the original.
            // Actions must not be null here.
            foreach (Action actt in this.Actions)
            {
                clone.Actions.Add(actt.Clone());
            }
            return clone;
        }

    }
}
