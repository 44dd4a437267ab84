/*
 * Describes a grid entity type: its id, its tag and comment keys for localization, its data
 * sources, and the ordered column models that GridEntity turns into cells. It gathers the image
 * ids of its list columns, finds columns by key or by width type, and translates column content.
 * It clones itself for a new node, drawing a fresh id from an IDGenerator.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CalraVia.GalviVex.Localization;
using CalraVia.Core.Misc;

namespace CalraVia.GalviVex.Model
{
    internal class GridEntityModel
    {
        internal String Id { get; set; }
        internal String Tag { get; set; }
        internal String TagCom { get; set; }

        internal List<GridCellEntityModel> ColumnList { get; set; }
        internal String DataSource { get; set; }
        internal String FatherDataSource { get; set; }
        internal String NodeId { get; set; }
        internal bool AreColumnWidthInited { get; set; }

        internal GridEntityModel()
        {
            Id = null;
            Tag = null;
            DataSource = null;
            NodeId = null;
            ColumnList = new List<GridCellEntityModel>();
            TagCom = null;
            AreColumnWidthInited = false;
        }

        internal List<String> GetImagesId()
        {
            // Joins the image ids of every list-content column in column order; duplicates are
            // kept.
            List<String> ret = new List<string>();
            foreach (GridCellEntityModel cm in ColumnList)
            {
                if (cm.Content is ListContent)
                {
                    ret.AddRange((cm.Content as ListContent).IdImgList);
                }
            }
            return ret;
        }

        internal String GetDescription()
        {
        	// A null tag gives null, with no localization lookup.
        	return Tag != null ? Localize.GetString(Tag) : null;
        }

        internal String GetComment()
        {
            return TagCom != null ? Localize.GetString(TagCom) : null;
        }
        
        internal GridCellEntityModel GetColumnModel(String key)
        {
            // A null or empty key returns null. Null columns and columns without a key are
            // skipped, and the first match wins.
            if (String.IsNullOrEmpty(key)) return null;
            foreach (GridCellEntityModel cem in ColumnList)
            {
                if (cem != null && !String.IsNullOrEmpty(cem.Key) && cem.Key.Equals(key))
                {
                    return cem;
                }
            }
            return null;
        }

        internal void Translate()
        {
            if (ColumnList == null) return;
            foreach (GridCellEntityModel cem in ColumnList)
            {
                cem.Content.Translate();
            }
        }

        internal GridEntityModel Clone(IDGenerator eidGenerator, String nodeId, String fatherDataSource)
        {
            // The clone gets a fresh id that the generator derives from this Id, plus the node id
            // and father data source passed in.
            GridEntityModel model = new GridEntityModel
            {
                Id = eidGenerator.GetNextId(Id),
                NodeId = nodeId,
                Tag = Tag,
                TagCom = TagCom,
                DataSource = DataSource,
                FatherDataSource = fatherDataSource,
                ColumnList = ColumnList
            };
            // ColumnList is the same list instance in both models, so this also sets
            // FatherDataSource on the column models this model holds.
            foreach (GridCellEntityModel cem in model.ColumnList)
            {
                cem.FatherDataSource = fatherDataSource;
            }
            model.AreColumnWidthInited = AreColumnWidthInited;
            return model;
        }

        internal List<GridCellEntityModel> GetCellModelByWidthType(ColumnWidthType widthType)
        {
            // Keeps columns whose WidthType bits all lie within widthType, so a filter that
            // combines flags returns columns of each kind. A WidthType with no bits set matches
            // every filter.
            var query = from cellModel in ColumnList 
                        where (cellModel.WidthType & widthType) == cellModel.WidthType 
                        select cellModel;
            return query.ToList();
        }
    }
}
