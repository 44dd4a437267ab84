/*
 * Models a node of the template tree: its ids, view mode, status object, data sources and a table
 * of events keyed by event type. CloneNode makes a copy with a new node id drawn from a generator,
 * a fresh status of the same kind and cloned events. GetClonedExpression rewrites expression
 * strings through a map from old ids to new ones. GetDataSource joins the father and own data
 * sources into one path.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using CalraVia.Core.Misc;

namespace CalraVia.GalviVex.Model
{
    // This class implements the model of a template tree node
    internal class Node
    {
        internal NodeViewMode Mode { get; set; }
        internal String Nid { get; set; }
        internal StatusInformations Status { get; set; }
        /// <summary>
        /// Keyed by EventType with NodeEvent values, holding at most one event per type.
        /// </summary>
        internal Hashtable HtNodeEvents;

        // These are conveyed from the template node (see URD) 
        internal String FatherDataSource { get; set;  }
        internal String DataSource { get; set; }

        // This will be set true at the node instantiation
        internal bool IsDynamicallyGenerated { get; set; }

        // This will be set when generating a dynamic node
        internal String FatherGridEntityId { get; set; }
        // This will be set when generating a dynamic node
        internal String FatherNodeId { get; set; }

        internal String Tid { get; set; }
        internal bool IsSCTemplate { get; set; }
        internal string LeafSC { get; set; }
        internal string ValueSC { get; set; }
        internal Node()
        {
            Tid = null;
            Nid = null;
            Mode = NodeViewMode.PropertyGrid;
            Status = new PgStatusInformation();
            HtNodeEvents = new Hashtable();
            IsDynamicallyGenerated = false;
            FatherGridEntityId = null;
            FatherNodeId = null;
        }

        internal void AddEvent(NodeEvent nodeEvent)
        {
            // The first event of a type wins, and later events of the same type are dropped
            // without notice.
            if (!HtNodeEvents.ContainsKey(nodeEvent.EventType))
            {
                HtNodeEvents.Add(nodeEvent.EventType, nodeEvent);
            }
        }

        internal NodeEvent GetEventByType(EventType eventType)
        {
            if (HtNodeEvents.ContainsKey(eventType))
            {
                return (NodeEvent)HtNodeEvents[eventType];
            }
            // Null when the node has no event of that type.
            return null;
        }

        internal void ResetStatus()
        {
            Status.Reset();
        }
        
        internal virtual Node CloneNode(IDGenerator nidGenerator, IDGenerator eidGenerator, string tid, string fatherDataSource)
        {
            // Fields not set in the initializer, such as IsDynamicallyGenerated and the father
            // ids, keep the constructor defaults.
            Node cloned = new Node
            {
                Nid = nidGenerator.GetNextId(Nid),
                Mode = Mode,
                DataSource = DataSource,
                FatherDataSource = fatherDataSource,
                Tid = tid,
                LeafSC = LeafSC,
                ValueSC = ValueSC,
                IsSCTemplate = IsSCTemplate
            };
            // The clone gets a new status of the same kind, so the source's status contents are
            // not carried over. Any other status kind leaves the constructor's
            // PgStatusInformation.
            if (Status is GridStatusInformation)
            {
                cloned.Status = new GridStatusInformation();
            }
            else if (Status is PgStatusInformation)
            {
                cloned.Status = new PgStatusInformation();
            }
            foreach (NodeEvent nodeEvent in HtNodeEvents.Values)
            {
                // Events go through NodeEvent.Clone and then AddEvent, so the one-per-type rule
                // also holds in the copy.
                NodeEvent clonedNodeEvent = nodeEvent.Clone();
                cloned.AddEvent(clonedNodeEvent);
            }
            return cloned;
        }

        internal static String GetClonedExpression(String initialString, Dictionary<String, String> oldPidNewPid)
        {
            return GetClonedExpression(initialString, oldPidNewPid, false);
        }

        internal static String GetClonedExpression(String initialString, Dictionary<String, String> oldPidNewPid, bool simpleSubstitution)
        {
            String result = initialString;
            // Simple substitution replaces only a whole-string match and leaves ids inside
            // brackets alone.
            if (simpleSubstitution)
            {
                if (oldPidNewPid.ContainsKey(result))
                {
                    result = oldPidNewPid[result];
                }
                return result;
            }
            // Pairs are applied in dictionary order to the running result, so a later key can
            // match text produced by an earlier replacement.
            foreach (KeyValuePair<String, String> kvp in oldPidNewPid)
            {
                if (result != null)
                {
                    // An exact match swaps the whole string. Otherwise every "[old]" becomes
                    // "[new]": "[P1]+[P2]" with P1 mapped to Q1 gives "[Q1]+[P2]" before the next
                    // pair is applied.
                    if(result.Equals(kvp.Key))
                    {
                        result = kvp.Value;
                    }
                    else
                    {
                        String oldValue = String.Format("[{0}]", kvp.Key);
                        if (result.Contains(oldValue))
                        {
                            String newValue = String.Format("[{0}]", kvp.Value);
                            result = result.Replace(oldValue, newValue);
                        }
                    }
                }
            }
            return result;
        }

        internal String GetDataSource()
        {
            // Father "a" and own "b" give "a/b". With only father "a" the result is "a"; otherwise
            // DataSource is returned, which may be null or empty.
            if (!String.IsNullOrEmpty(FatherDataSource) &&
                !String.IsNullOrEmpty(DataSource))
            {
                return String.Format("{0}/{1}", FatherDataSource, DataSource);
            }

            if (!String.IsNullOrEmpty(FatherDataSource))
            {
                return FatherDataSource;
            }

            return DataSource;
        }

        internal List<NodeEvent> GetModificationNodeEvents()
        {
            // Always holds three entries in a fixed order: string-modified, set-param, then
            // cell-modified. An entry is null when the node lacks that event.
            List<NodeEvent> nodeEvents = new List<NodeEvent>();
            NodeEvent nodeEvent1 = GetEventByType(EventType.OnStringValueModified);
            NodeEvent nodeEvent2 = GetEventByType(EventType.OnSetParamValue);
            NodeEvent nodeEvent3 = GetEventByType(EventType.OnCellValueModified);
            nodeEvents.Add(nodeEvent1);
            nodeEvents.Add(nodeEvent2);
            nodeEvents.Add(nodeEvent3);
            return nodeEvents;
        }
    }
}
