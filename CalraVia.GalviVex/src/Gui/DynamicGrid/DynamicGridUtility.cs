/*
 * Links Janus GridEX rows and columns to the grid model. Each row holds its GridEntity in a
 * "dynamic_entity" cell, and the lookup helpers read it from there. CreateColumn builds a column
 * from a GridCellEntityModel, choosing its edit type, masking, value list and width. The
 * NextRidRequired event lets other code supply the next row id through GetNextRid.
 */
namespace CalraVia.GalviVex.Gui.DynamicGrid
{
    using System.Collections.Generic;
    using global::CalraVia.GalviVex.Localization;
    using global::CalraVia.GalviVex.Model;
    using Janus.Windows.GridEX;
    using System;
    using System.Diagnostics;
    using global::CalraVia.GalviVex.Managers;
    using global::CalraVia.GalviVex.Parser;

    internal static class DynamicGridUtility
    {
        /// <summary>
        /// This is the backing delegate for NextRidRequired; GetNextRid invokes it directly.
        /// </summary>
        private static NextRidRequiredCallback _nextRidRequiredCallback;

        internal static event NextRidRequiredCallback NextRidRequired
        {
            add
            {
                NextRidRequiredCallback old = _nextRidRequiredCallback;
                NextRidRequiredCallback evHan;

                // Lock-free subscription: the current delegate is read, combined with the handler,
                // and stored only if it has not changed meanwhile. CompareExchange returns the
                // value it found, and a mismatch means another thread got in first, so the loop
                // retries. Remove below follows the same pattern.
                do
                {
                    evHan = old;
                    NextRidRequiredCallback newEvHan = (NextRidRequiredCallback)Delegate.Combine(evHan, value);
                    old = System.Threading.Interlocked.CompareExchange(ref _nextRidRequiredCallback, newEvHan, evHan);
                } while (old != evHan);
            }

            remove
            {
                NextRidRequiredCallback old = _nextRidRequiredCallback;
                NextRidRequiredCallback evHan;

                do
                {
                    evHan = old;
                    NextRidRequiredCallback newEvHan = (NextRidRequiredCallback)Delegate.Remove(evHan, value);
                    old = System.Threading.Interlocked.CompareExchange(ref _nextRidRequiredCallback, newEvHan, evHan);
                } while (old != evHan);
            }
        }

        internal static GridCellEntity GetCellEntity(GridEXRow row, GridEXColumn column)
        {
            return GetGridEntity(row).GetEntityByKey(column.Key);
        }

        /// <summary>
        /// Returns null when the cell holds something other than a GridEntity.
        /// </summary>
        internal static GridEntity GetGridEntity(GridEXRow row)
        {
            return row.Cells["dynamic_entity"].Value as GridEntity;
        }

        /// <summary>
        /// Any exception from the lookup, such as a row without a "dynamic_entity" cell, is caught
        /// and reported as false. A null entity also gives false.
        /// </summary>
        internal static bool TryGetGridEntity(this GridEXRow row, out GridEntity entity)
        {
            try
            {
                entity = GetGridEntity(row);
                return entity != null;
            }
            catch
            {
                entity = null;
                return false;
            }
        }

        private static int GetGridEntityId(GridEXRow row)
        {
            return GetGridEntity(row).Id;
        }

        /// <summary>
        /// On failure entityId is -1 and the method returns false.
        /// </summary>
        internal static bool TryGetGridEntityId(this GridEXRow row, out int entityId)
        {
            try { entityId = GetGridEntityId(row); return true; }
            catch { entityId = -1; return false; }
        }

        /// <summary>
        /// Dynamic content always gets a DynamicCombo, whatever its type. Int, Float and String get
        /// a TextBox, masked with '*' when GenericContent.Encrypt is set. Types that are not listed
        /// keep the column's default edit type.
        /// </summary>
        private static void SetColumnFormatFromContent(Content content, GridEXColumn gridExColumn, bool isContentDynamic)
        {
            if (content != null && gridExColumn != null)
            {
                ModelEntityType modelEntityType = content.Type;

                if (isContentDynamic)
                {
                    gridExColumn.EditType = EditType.DynamicCombo;
                    return;
                }

                switch (modelEntityType)
                {
                    case ModelEntityType.Int:
                    case ModelEntityType.Float:
                    case ModelEntityType.String:

                        bool encrypted = false;
                        if (content is GenericContent)
                            encrypted = (content as GenericContent).Encrypt;

                        gridExColumn.EditType = EditType.TextBox;
                        if (encrypted)
                            gridExColumn.PasswordChar = '*';
                        break;

                    case ModelEntityType.List:
                    case ModelEntityType.TagList:
                    case ModelEntityType.NumericList:
                        gridExColumn.EditType = EditType.DynamicCombo;
                        break;

                    case ModelEntityType.Plugin:
                    case ModelEntityType.Counter:
                        gridExColumn.EditType = EditType.DynamicCombo;
                        gridExColumn.ButtonStyle = ButtonStyle.EllipsisButton;
                        gridExColumn.ButtonDisplayMode = CellButtonDisplayMode.MouseOver;
                        break;
                }
            }
        }

        /// <summary>
        /// The order of steps matters: a disabled model sets NoEdit after the format step,
        /// overriding the edit type chosen there.
        /// </summary>
        internal static GridEXColumn CreateColumn(GridCellEntityModel model)
        {
            GridEXColumn column = new GridEXColumn(model.Key) { Caption = model.GetDescription(), Visible = model.Visible };

            SetColumnFormatFromContent(model.Content, column, model.IsContentDynamic);

            if (!model.Enabled)
                column.EditType = EditType.NoEdit;

            AddListValues(column, model);

            column.Width = model.ColumnWidth;

            return column;
        }

        /// <summary>
        /// Fills the column's value list only for list-type content that really is a ListContent.
        /// Localizable items have their Text replaced in the model's ListItem with the localized
        /// Tag before they are added.
        /// </summary>
        private static void AddListValues(GridEXColumn column, GridCellEntityModel columnModel)
        {
            if (columnModel.Content.Type != ModelEntityType.TagList &&
                columnModel.Content.Type != ModelEntityType.List &&
                columnModel.Content.Type != ModelEntityType.NumericList)
                return;
            ListContent list = columnModel.Content as ListContent;

            if (list == null)
                return;

            column.HasValueList = true;

            foreach (ListItem listItem in list.List)
            {
                if (listItem.Localizable)
                    listItem.Text = Localize.GetString(listItem.Tag);

                column.ValueList.Add(new GridEXValueListItem(listItem.Value, listItem.Text, listItem.Image));
            }
        }

        /// <summary>
        /// Rows whose entity cannot be read are skipped, so the list may be shorter than the list
        /// of rows.
        /// </summary>
        internal static List<GridEntity> GetEntitiesFromRows(List<GridEXRow> rows)
        {
            List<GridEntity> rlist = new List<GridEntity>();
            rows.ForEach(row =>
            {
                GridEntity entity;
                if (TryGetGridEntity(row, out entity))
                    rlist.Add(entity);
            });

            return rlist;
        }

        /// <summary>
        /// With several handlers subscribed, the multicast delegate returns the id from the last
        /// handler invoked.
        /// </summary>
        internal static string GetNextRid()
        {
            return _nextRidRequiredCallback();
        }

        /// <summary>
        /// Returns the number of subscribed handlers, or 0 when there are none.
        /// </summary>
        internal static int GetNumHandlerNextRidEv()
        {
            if (_nextRidRequiredCallback != null)
                return _nextRidRequiredCallback.GetInvocationList().Length;
            else
                return 0;
        }
    }
}
