/*
 * Represents one cell in a grid row. It is a ModelEntity built from a column model, and it holds a
 * value, its own content taken from the model and the XPath of its owning row. The row passes in
 * its data source. The cell's absolute path is that row path plus the content's relative leaf, and
 * plugin creation hands this path to the plugin. Text for display comes from the plugin's
 * description, from the localized resource-string default, or from list value-to-text mapping.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;

using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Utility;
using CalraVia.Core;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.XML;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Implements a single cell of a grid entity.
    /// </summary>
    internal class GridCellEntity : ModelEntity
    {
        /// <summary>
        /// XPath of the owning grid row, fixed at construction. GetAbsolutePath appends the
        /// content's relative leaf to it.
        /// </summary>
        private readonly String _gridEntityDataSource;

        internal bool IsPartOf { get; set; }
        internal bool WriteLeafDirectly { get; set; }
        internal int EntityId { get; set; }
        internal String EntityTypeId { get; set; }
        internal String Key { get; set; }
        internal String NodeId { get; set; }
        internal String ColumnTag { get; set; }
        internal bool ResEnum { get; set; }

        internal GridCellEntity(GridCellEntityModel model, int entityId, List<GridEntity> otherEntities, bool showMsg, String gridEntityDataSource)
        {
            IsPartOf = model.IsPartOf;
            Visible = model.Visible;
            WriteLeafDirectly = model.WriteLeafDirectly;
            _gridEntityDataSource = gridEntityDataSource;
            EntityTypeId = model.EntityTypeId;
            Key = model.Key;
            NodeId = model.NodeId;
            ColumnTag = model.ColumnTag;
            DataSource = model.DataSource;
            ResEnum = model.ResEnum;
            EntityId = entityId;
            // Pid joins the node id, row id and column key with dots: node "N1", row 4 and key "k"
            // give "N1.4.k". It uses model.NodeId, so a NodeId set afterwards by an object
            // initializer does not change it.
            Pid = String.Format("{0}.{1}.{2}",                                 model.NodeId,
                                               EntityId.ToString(),
                                               model.Key);
            FatherDataSource = model.FatherDataSource;
            // Content must be set before Value is assigned, because the Value setter reads
            // Content.Type to normalise the text.
            SetContent(model.Content);
            Value = model.Content.GetDefaultValue(otherEntities, showMsg);
            if ((Content.Type == ModelEntityType.ResString) && (ResEnum))
            {
                // Appends a space and the row's position to the value that was just assigned: with
                // two other rows, "X" becomes "X 3". This bypasses the Value setter, so there is
                // no normalisation and no previous-value tracking.
                AddResEnumToValue(otherEntities.Count + 1);
            }
            Order = model.Order;
            
        }

        /// <summary>
        /// Copies only the listed properties into a new model. Content is passed as this cell's own
        /// instance.
        /// </summary>
        internal GridCellEntityModel GetModel()
        {
            GridCellEntityModel model = new GridCellEntityModel
            {
                EntityTypeId = this.EntityTypeId,
                Key = Key,
                DataSource = this.DataSource,
                NodeId = NodeId,
                Content = this.Content,
                ResEnum = this.ResEnum,
                WriteLeafDirectly = WriteLeafDirectly,
                IsPartOf = IsPartOf
            };
            return model;
        }

        public override String ToString()
        {
            return GetValueDescription();
        }

        internal String GetValueDescription()
        {
            // Plugin cells describe themselves through their plugin. A resource-string cell that
            // still holds its fixed default is shown localized, and any other value is returned as
            // stored.
            if (Content is PluginContent)
            {
                return (Content as PluginContent).Plugin.GetDescription();
            } 
            if ((Content.Type == ModelEntityType.ResString) &&
                (Value.Equals(Content.GetFixedDefaultValue())))
            {
                return Localize.GetString(Value);
            }
            return Value;
        }

        internal void SetContent(Content content)
        {
            // Stores the object returned by Content.Clone rather than the instance passed in,
            // which is normally the column model's.
            Content = content.Clone();
        }
        
        internal string GetDisplayedText()
        {
            // List cells store a value and show the text the list content maps it to.
            if (Content is ListContent)
            {
                return (Content as ListContent).GetTextFromValue(Value);
            }
            return Value;
        }

        internal void ResetToDefaultGridCell(XmlDocument projectXml, List<GridEntity> otherEntities)
        {
            // Here showMsg is always true, while the constructor forwards the caller's flag.
            // Plugin cells then hand the reset value to their plugin.
            Value = Content.GetDefaultValue(otherEntities, true);
            if (Content.Type == ModelEntityType.Plugin)
            {
                PluginManager.SetPluginValue(this);
            }
        }


        // Returns the GridCellEntity DataSource
        internal override string GetAbsolutePath()
        {
            // Unlike the base version, this result does not pass through XMLParser.FormatXPath:
            // row path "P" and leaf "L" give "P/L".
            return String.Format("{0}/{1}", _gridEntityDataSource, Content.RelativeLeaf);
        }
		
		internal void CreatePluginInstance()
        {
			// Only a PluginContent whose type is Plugin gets an instance. Anything else returns
			// without work.
			if (Content == null) return;
			if (Content.Type != ModelEntityType.Plugin) return;
			if (!(Content is PluginContent)) return;
			(Content as PluginContent).Plugin = PluginManager.CreatePlugin((Content as PluginContent).PluginInstance,
                BELVENEXAttributes.ProjectXml,
                GetAbsolutePath(),
                BELVENEXAttributes.BasePath,
                BELVENEXAttributes.WorkingFolder,
                Dir,
                BELVENEXAttributes.TmpFolder);
            // The cell is handed to PluginManager.SetPluginValue only after the new plugin has
            // been assigned.
            PluginManager.SetPluginValue(this);
		}
    }
}
