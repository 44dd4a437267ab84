/*
 * Describes one grid column: its content, keys, data sources and layout settings. GridEntity
 * builds a GridCellEntity from each of these models. ColumnTag, Leaf and IsCustomCell are worked
 * out from Content on each read rather than stored, so they follow any later change to Content.
 */
using System;

namespace CalraVia.GalviVex.Model
{
    class GridCellEntityModel
    {
        internal Content Content { get; set; }
        internal int Order { get; set; }
        internal String Key { get; set; }
        internal String NodeId { get; set; }
        internal String EntityTypeId { get; set; }
        internal String DataSource { get; set; }
        internal String FatherDataSource { get; set; }
        internal String ColumnTag 
        {
            get
            {
                // Null when no content is set, so tag lookups on cells skip such columns.
                return Content != null ? Content.Tag : null;
            }
        }
        internal String Leaf
        {
            get
            {
                // Joins DataSource and the content's relative leaf: "D" and "L" give "D/L".
                // Content must be set before this is read.
                return String.Format("{0}/{1}", DataSource, Content.RelativeLeaf);
            }
        }
        internal bool Enabled { get; set; }
        internal bool ResEnum { get; set; }
        internal bool WriteLeafDirectly { get; set; }
        internal int ColumnWidth { get; set; }
        internal int DefaultColumnWidth { get; set; }
        internal ColumnWidthType WidthType { get; set; }
        internal bool IsContentDynamic { get; set; }
        internal bool IsPartOf { get; set; }
        internal bool Visible { get; set; }
		
		internal String GetDescription()
        {
        	return Content.GetDescription();
        }
        
        internal String GetComment()
        {
            return Content.GetComment();
        }
        
        internal bool IsCustomCell
        {
            get
            {
                // Only HVAC address columns count as custom. In GridEntity their value is composed
                // from an area cell and a device cell.
                return Content.Type == ModelEntityType.HVACAddress; 
            }
        }

        /// <summary>
        /// New columns default to visible, enabled, automatic width and written directly into the
        /// row's XML item.
        /// </summary>
        internal GridCellEntityModel()
        {
            NodeId = String.Empty;
            EntityTypeId = String.Empty;
            WidthType = ColumnWidthType.Auto;
            Enabled = true;
            Visible = true;
            IsContentDynamic = false;
            ResEnum = false;
            WriteLeafDirectly = true;
            IsPartOf = false;
        }
	}
}
