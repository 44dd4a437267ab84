/*
 * Models one row of a grid node. It builds a GridCellEntity for each column of a GridEntityModel,
 * gives each cell the row's XPath, and writes the row out as an XML item element. Cells are looked
 * up by key or by column tag; a lookup that finds nothing throws BTException unless the caller
 * asks for null instead. When the row has an HVAC address cell, it is kept in step with the area
 * and device cells it names. SetCalculatedCellValue composes the address from those two cells, and
 * UpdateDependantCellValues splits it back into them. Rows sort by Order, and two rows are equal
 * when their id, node id and entity type match.
 */
using System;
using System.Collections.Generic;
using CalraVia.GalviVex.Utility;
using CalraVia.Core;
using System.Xml;
using CalraVia.Core.XML;
using System.Linq;
using CalraVia.Core.Exceptions;

namespace CalraVia.GalviVex.Model
{
    // This class implements the model of a visualized occurrence of a gridentity 
    internal sealed class GridEntity
    {
        /// <summary>
        /// Data source of the owning node. When it is empty, the row's XPath is just the item path,
        /// with no id filter.
        /// </summary>
        private readonly String _nodeDataSource;
        private readonly bool _manageTab;
        private readonly String _nodeId;
        /// <summary>
        /// Shared defaults. The value -1 marks ids that the public constructor has not yet
        /// assigned.
        /// </summary>
        private GridEntity(int order) 
        {
            Order = order;
            TabPageId = -1;
            Id = -1;
            Rid = -1;
            EntityTypeId = String.Empty;
            _nodeId = String.Empty;
            Entities = new List<GridCellEntity>();
        }

        internal GridEntity(GridEntityModel entityModel, int order, int id, List<GridEntity> otherEntities, bool showMsg, String nodeDataSource, bool manageTab)
            : this(order)
        {
            EntityTypeId = entityModel.Id;
           _nodeId = entityModel.NodeId;
            _nodeDataSource = nodeDataSource;
            _manageTab = manageTab;
            // Id and Rid are set before the cells are built, because each cell's Pid uses Id and
            // GetDataSource uses Rid.
            Id = id;
            Rid = id;
            foreach (GridCellEntityModel cem in entityModel.ColumnList)
            {
                // The initializer runs after the cell constructor and replaces the cell's
                // EntityTypeId and NodeId with the row's values.
                GridCellEntity ce = new GridCellEntity(cem, Id, otherEntities, showMsg, GetDataSource())
                                        {
                                            EntityTypeId = entityModel.Id,
                                            NodeId = _nodeId
                                        };
                Entities.Add(ce);
            }
            // Once every cell exists, an HVAC address cell, if any, is composed from its area and
            // device cells.
            SetCalculatedCellValue();
        }

        internal String GetDataSource()
        {
            String nodeType = DynamicNode.GetItemXPath(_manageTab);
            if (!String.IsNullOrEmpty(_nodeDataSource))
            {
                // Node data source "A", item path "B" and Rid 5 give "A/B[@id=5]".
                return String.Format("{0}/{1}[@id={2}]", _nodeDataSource, nodeType, Rid);
            }
            return nodeType;
        }
		
		internal void CreatePluginInstance()
		{
			foreach (GridCellEntity entity in Entities)
			{
				entity.CreatePluginInstance();
			}
		}

        /// <summary>
        /// Orders rows ascending by Order and fits List.Sort as a Comparison.
        /// </summary>
        internal static int Compare(GridEntity d1, GridEntity d2)
        {
            return d1.Order.CompareTo(d2.Order);
        }
		
        internal GridCellEntity GetEntityByColumnTag(String columTag)
        {
            // Cells with a null tag are skipped. With duplicate tags the first cell in column
            // order wins, and no match throws BTException.
            IEnumerable<GridCellEntity> query = Entities.Where(col => col.ColumnTag != null && col.ColumnTag.Equals(columTag));
            List<GridCellEntity> resultsList = query.ToList();
            if (resultsList == null || resultsList.Count <= 0) throw new BTException();
            return resultsList[0];
        }

        internal GridCellEntity GetEntityByKey(String key)
        {
            // Same rule as GetEntityByColumnTag, matched on Key instead of the column tag.
            IEnumerable<GridCellEntity> query = Entities.Where(col => col.Key != null && col.Key.Equals(key));
            List<GridCellEntity> resultsList = query.ToList();
            if (resultsList == null || resultsList.Count <= 0) throw new BTException();
            return resultsList[0];
        }

        internal GridCellEntity GetGridCellEntityByKey(String key)
        {
            return GetGridCellEntityByKey(key, true);
        }

        internal GridCellEntity GetGridCellEntityByKey(String key, bool throwException)
        {
            // Returns the first cell whose key matches. With throwException false, a missing key
            // gives null instead of a BTException naming the key.
            IEnumerable<GridCellEntity> query = Entities.Where(col => col.Key.Equals(key));
            List<GridCellEntity> dummy = query.ToList();
            if (dummy.Count <= 0)
            {
                if (throwException)
                {
                    throw new BTException(String.Format("The cell with key {0} is not present", key));
                }
                else
                {
                    return null;
                }
            }
            return dummy[0];
        }

        internal void AddNonMergeableNode(String nodeTag)
        {
            // The list is created on first use, so NonMergeableNodes stays null until a tag is
            // added. A repeated tag is stored once.
            if (NonMergeableNodes == null)
            {
                NonMergeableNodes = new List<string>();
            }
            if (!NonMergeableNodes.Contains(nodeTag))
            {
                NonMergeableNodes.Add(nodeTag);
            }
        }

        internal GridCellEntity UpdateCellValueByColumnTag(String tag, String value)
        {
            // The value goes through the Value setter, so type normalisation and previous-value
            // tracking apply. A missing tag throws before anything changes.
            GridCellEntity dummy = GetEntityByColumnTag(tag);
            dummy.Value = value;
            return dummy;
        }

        internal GridCellEntity UpdateCellValueByColumnKey(String key, String value)
        {
            // Uses the throwing overload, so an unknown key raises BTException.
            GridCellEntity dummy = GetGridCellEntityByKey(key);
            dummy.Value = value;
            return dummy;
        }

        // Properties
        internal String EntityTypeId { get; private set; }
        internal int Id { get; set; }
        internal int Rid { get; set; }
        internal int Order { get; set; }
        internal int TabPageId { get; set; }
        internal List<GridCellEntity> Entities { get; set; }
        internal List<String> NonMergeableNodes { get; private set; }

        public override bool Equals(Object obj)
        {
            // Equality ignores Order and cell values: two rows match when Id, node id and entity
            // type id are equal.
            GridEntity ge = obj as GridEntity;
            if (ge == null) return false;
            return (ge.Id == Id) &&
                   (ge._nodeId.Equals(_nodeId)) &&
                   (ge.EntityTypeId.Equals(EntityTypeId));
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public override String ToString()
        {
           return String.Format("Id={0};Order={1}", Id.ToString(), Order.ToString());
        }

        internal XmlNode ToXmlNode(XmlDocument ownerDocument)
        {
            // Builds an item element with an id attribute and one child per cell flagged
            // WriteLeafDirectly. Other cells are left out of the XML.
            XmlNode currentEntityNode = ownerDocument.CreateNode(XmlNodeType.Element, "item", null);
            XmlAttribute idAttribute = ownerDocument.CreateAttribute("id");
            idAttribute.Value = Id.ToString();
            currentEntityNode.Attributes.Append(idAttribute);
            foreach (GridCellEntity entity in Entities)
            {
                if (entity.WriteLeafDirectly)
                {
                    XmlNode leafNode = XMLParser.SafeCreateChildNode(currentEntityNode, entity.Content.RelativeLeaf);
                    // The value is assigned as InnerXml, so it is parsed as markup, not escaped as
                    // text. Text with markup characters becomes child nodes, or throws if it is
                    // not well-formed.
                    leafNode.InnerXml = entity.Value;
                }
            }
            return currentEntityNode;
        }

        private void SetHvacValue(GridCellEntity hvacEntity, GridCellEntity modifiedCell)
        {
            if (hvacEntity == null) return;
            if (!(hvacEntity.Content is HvacContent)) return;
            HvacContent content = (hvacEntity.Content as HvacContent);
            // Area and device come from the modified cell when its key is one of the two.
            // Otherwise each is read from the row's cell with that key, which throws BTException
            // if it is missing.
            String deviceKey = content.DeviceAddressKey;
            String areaKey = content.AreaKey;
            String area = null;
            String device = null;
            if (modifiedCell != null)
            {
                if (deviceKey.Equals(modifiedCell.Key)) device = modifiedCell.Value;
                if (areaKey.Equals(modifiedCell.Key)) area = modifiedCell.Value;
            }
            if (device == null) device = GetGridCellEntityByKey(deviceKey).Value;
            if (area == null) area = GetGridCellEntityByKey(areaKey).Value;
            String val = "";

            // The address is overwritten only when CreateHvacAddress reports success; otherwise
            // the old value stays.
            if (HvacContent.CreateHvacAddress(area, device, out val))
            {
                hvacEntity.Value = val;
            }
        }

        /// <summary>
        /// cellEntity may be null, as it is from the constructor. Both parts are then read from the
        /// row's own cells.
        /// </summary>
        internal void SetCalculatedCellValue(GridCellEntity cellEntity)
        {
            GridCellEntity hvacEntity;
            if (ContainsHvacEntity(out hvacEntity))
            {
                SetHvacValue(hvacEntity, cellEntity);
            }
        }

        private void SetCalculatedCellValue()
        {
            SetCalculatedCellValue(null);
        }

        private GridCellEntity GetHvacEntity()
        {
            // Returns the first HVAC address cell in column order; a second one would be ignored.
            foreach (GridCellEntity entity in Entities)
            {
                if (entity.Content.Type == ModelEntityType.HVACAddress)                
                {
                    return entity;
                }

            }
            return null;
        }

        private bool ContainsHvacEntity(out GridCellEntity hvacEntity)
        {
            hvacEntity = GetHvacEntity();
            return hvacEntity != null;
        }

        internal void UpdateDependantCellValues()
        {
            GridCellEntity hvacEntity;
            if (ContainsHvacEntity(out hvacEntity))
            {
                UpdateHvacDependantCellsValue(hvacEntity);
            }
        }

        /// <summary>
        /// The reverse of SetHvacValue. It splits the address and writes area and device back into
        /// their cells through the Value setter, but only when the split succeeds.
        /// </summary>
        private void UpdateHvacDependantCellsValue(GridCellEntity hvacEntity)
        {
            if (hvacEntity == null) return;
            string area, device;
            if (HvacContent.SplitHvacAddress(hvacEntity.Value, out area, out device))
            {
                GridCellEntity deviceCellEntity = GetGridCellEntityByKey((hvacEntity.Content as HvacContent).DeviceAddressKey);
                GridCellEntity areaCellEntity = GetGridCellEntityByKey((hvacEntity.Content as HvacContent).AreaKey);
                areaCellEntity.Value = area;
                deviceCellEntity.Value = device;
            }
        }
    }
}
