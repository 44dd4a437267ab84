/*
 * Keeps every tree node in a dictionary keyed by node id and answers queries over it: ordered
 * roots, dynamic or static nodes, children, and whole subtrees. The list queries start from
 * GetRowListOfNodes, which copies the dictionary values into a new list. Child lookup works by
 * matching each node's FatherId against a parent's Id, not by following stored child lists. The
 * class also owns a 16x16, 32-bit ImageList that is filled from node image names. Dynamic nodes
 * are attached by first walking up from a dynamic node to its nearest static ancestor, then
 * re-attaching that chain downward through the nodes' Nodes collections.
 */
namespace CalraVia.BTTree.Model
{
    using CalraVia.BTTree.Localization;
    using CalraVia.Core;
    using CalraVia.Core.Exceptions;
    using CalraVia.Core.SDCCore;
    using CalraVia.Core.Utils;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Windows.Forms;

    internal class BTTreeNodeCollection
    {
        private ImageList _imageList;

        /// <summary>
        /// Counter behind GetNextRootNodeIndex; it starts at 0 and is never reset.
        /// </summary>
        private int rootNodeIndexOrder;

        public ImageList ImageList
        {
            get { return _imageList; }
            set { _imageList = value; }
        }

        /// <summary>
        /// Keyed by BTTreeTreeNode.Id, so each id may appear only once.
        /// </summary>
        internal Dictionary<String, BTTreeTreeNode> DictNodes { get; private set; }

        public BTTreeNodeCollection()
        {
            DictNodes = new Dictionary<String, BTTreeTreeNode>();
            CreateImageList();
        }

        private void CreateImageList()
        {
            _imageList = new ImageList();
            _imageList.ImageSize = new Size(16, 16);
            _imageList.ColorDepth = ColorDepth.Depth32Bit;
        }

        internal void ClearAllNodes()
        {
            // Only each node's attached Nodes collection is emptied; dictionary entries and
            // ChildNodes lists stay, so nodes can be attached again later.
            GetRowListOfNodes().ForEach(node => node.Nodes.Clear());
        }

        internal void AddNode(BTTreeTreeNode node)
        {
            // Dictionary.Add throws ArgumentException on a duplicate Id and ArgumentNullException
            // on a null Id.
            DictNodes.Add(node.Id, node);
        }

        internal void RemoveNode(String nodeId)
        {
            // Removing an id that is not present does nothing.
            DictNodes.Remove(nodeId);
        }

        internal void SetClassToAllNodes(String theClass)
        {
            GetRowListOfNodes().ForEach(node => node.NodeClass = theClass);
        }

        internal void FillImageList(String callerId)
        {
            GetRowListOfNodes().ForEach(tnode =>
            {
                // The default image name is served from embedded resources; any other name is
                // loaded from the node's ImageFullPath, with callerId passed to the loader.
                var img = tnode.ImageName.Equals("Image.bullet_ball_glass_blue") ? global::BTTree.Images.bullet_ball_glass_blue :
                    BTUtil.SafeLoadImage(callerId, tnode.ImageFullPath);

                // The first image stored under a given ImageName is kept, and later nodes with the
                // same name share it.
                if (!_imageList.Images.ContainsKey(tnode.ImageName))
                {
                    _imageList.Images.Add(tnode.ImageName, img);
                }
            });
        }

        internal int GetNextRootNodeIndex()
        {
            // Post-increment: the first call returns 0, the next 1, and so on, giving roots their
            // display order.
            rootNodeIndexOrder++;
            return rootNodeIndexOrder - 1;
        }

        internal List<BTTreeTreeNode> GetDynamicNodes()
        {
            var valueList = GetRowListOfNodes()
                .Where(node => node != null && node.IsDynamic);

            return valueList.ToList();
        }

        internal List<BTTreeTreeNode> GetStaticNodes()
        {
            var valueList = GetRowListOfNodes()
                .Where(node => node != null && !node.IsDynamic);

            return valueList.ToList();
        }

        internal List<BTTreeTreeNode> GetRootNodes()
        {
            var valueList = GetRowListOfNodes()
                .Where(node => node != null && node.IsRoot)
                .OrderBy(node => node.RootNodeOrderIndex);

            return valueList.ToList<BTTreeTreeNode>();
        }

        internal List<BTTreeTreeNode> GetRowListOfNodes()
        {
            // A fresh list on every call, so callers may filter or change it without touching
            // DictNodes.
            List<BTTreeTreeNode> nodesRowList = new List<BTTreeTreeNode>();

            foreach (var pair in DictNodes)
            {
                nodesRowList.Add(pair.Value);
            }

            return nodesRowList;
        }

        /// <summary>
        /// Restituisce la lista dei nodi modificati dall'invio del comando id, estendendo o meno la modifica ai
        /// nodi figli.
        /// </summary>
        /// <param name="nodeId">L'id del nodo su cui il comando id :è stato eseguito</param>
        /// <param name="extendToChild">Indica se il comando è stato eseguito su tutti i figli (true) o meno (false)</param>
        internal List<BTTreeTreeNode> GetAffectedNodes(String nodeId, Boolean extendToChild)
        {
            var affectedNodes = new List<BTTreeTreeNode>();

            // An unknown nodeId gives null here, and with extendToChild false the result is a list
            // holding that single null.
            var focusedNode = GetNode(nodeId);
            affectedNodes.Add(focusedNode);
            if (!extendToChild) return affectedNodes;

            // Depth-first pre-order: for A with children B and C, where B has child D, the result
            // is [A, B, D, C], with sibling order following dictionary enumeration.
            foreach (var child in GetChildNodes(focusedNode))
            {
                affectedNodes.AddRange(GetAffectedNodes(child.Id, true));
            }

            return affectedNodes;
        }

        internal BTTreeTreeNode GetNode(String nodeId)
        {
            // Unknown ids return null instead of throwing; callers such as UpdateNodeStatus rely
            // on this.
            if (!DictNodes.ContainsKey(nodeId))
                return null;
            return DictNodes[nodeId];
        }

        private List<BTTreeTreeNode> GetChildNodes(BTTreeTreeNode node)
        {
            // Scans every node on each call, so collecting a subtree costs one full scan per
            // visited node.
            var valueList = GetRowListOfNodes()
                .Where(n => n.FatherId.Equals(node.Id));

            return valueList.ToList<BTTreeTreeNode>();
        }

        private List<BTTreeTreeNode> GetChildNodes(String nodeId)
        {
            return GetChildNodes(GetNode(nodeId));
        }

        internal BTTreeTreeNode GetFirstVisibleRootNode()
        {
            var rootNodes = GetRootNodes().Where(ntt => ntt.Visible);
            // With no visible root the result is null; otherwise it is the visible root with the
            // lowest RootNodeOrderIndex.
            if (rootNodes.Count() == 0)
            {
                return null;
            }
            return rootNodes.ToList()[0];
        }

        /// <summary>
        /// Any failure returns false rather than throwing: an unknown id, a node that is not
        /// dynamic, or a missing ancestor.
        /// </summary>
        public Boolean AddDynamicNode(String nodeId)
        {
            try
            {
                BTTreeTreeNode dynamicNode = GetNode(nodeId);

                if (!dynamicNode.IsDynamic)
                {
                    throw new BTException(string.Format(Localize.GetString("err.DynamicNodeRequired"), nodeId));
                }

                // lista di nodi dinamici da inserire a partire dal primo nodo statico
                String staticNodeId;
                // The list starts with the requested node and then adds its dynamic ancestors
                // going upward; staticNodeId receives the first non-dynamic ancestor.
                List<BTTreeTreeNode> dynamicNodes = GetDynamicNodesToAdd(dynamicNode, out staticNodeId);
                BTTreeTreeNode staticNode = GetNode(staticNodeId);
                AddDynamicNodes(staticNode, dynamicNodes);

                return true;
            }
            catch
            {
                return false;
            }
        }

        private void AddDynamicNodes(BTTreeTreeNode father, List<BTTreeTreeNode> nodes)
        {
            // Walks downward from the static node, each time attaching the list entry whose
            // FatherId is the current father. Example: static S with chain [D2, D1], where D1's
            // father is S and D2's father is D1, attaches D1 under S, then D2 under D1, and stops
            // when no entry matches.
            while (father != null)
            {
                BTTreeTreeNode child = GetNextNodeToAdd(father.Id, nodes);
                if (child == null)
                {
                    return;
                }

                father.AddChildNode(child);
                father = child;
            }
        }

        /// <summary>
        /// Get the list of the dynamic nodes that have to be added. They are all the nodes between the passed node and 
        /// the first node not dynamic that is also returned.
        /// </summary>
        /// <param name="dynamicNode">The dynamic node from which the list of nodes to add is built.</param>
        /// <param name="staticNodeId">Output param. The ID of the first node not dynamic found.</param>
        private List<BTTreeTreeNode> GetDynamicNodesToAdd(BTTreeTreeNode dynamicNode, out String staticNodeId)
        {
            List<BTTreeTreeNode> dynamicNodes = new List<BTTreeTreeNode> { dynamicNode };

            BTTreeTreeNode node = GetNode(dynamicNode.FatherId);
            // If a FatherId has no entry in the dictionary, GetNode returns null and reading
            // IsDynamic throws; AddDynamicNode catches this and returns false.
            while (node.IsDynamic)
            {
                dynamicNodes.Add(node);
                node = GetNode(node.FatherId);
            }

            staticNodeId = node.Id;

            return dynamicNodes;
        }

        private BTTreeTreeNode GetNextNodeToAdd(String id, List<BTTreeTreeNode> nodes)
        {
            // The first match in list order wins.
            foreach (BTTreeTreeNode node in nodes)
            {
                if (node.FatherId.Equals(id))
                {
                    return node;
                }
            }
            return null;
        }

        internal void UpdateNodeStatus(List<GUIItemStatus> nStatus)
        {
            // Only the Visible flag changes, and ids that are not in the dictionary are skipped.
            // Nodes already attached stay attached; AddChildNode reads the flag the next time
            // nodes are attached.
            nStatus.ForEach(status =>
            {
                var node = GetNode(status.ID);
                if (node != null)
                {
                    node.Visible = status.IsVisible;
                }
            });
        }
    }
}
