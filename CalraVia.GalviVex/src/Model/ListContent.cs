/*
 * Holds the item list of a list-type entity. It inherits a numeric range from RangeContent, and
 * CreateNumericListItems uses that range to build one item per integer. Clone shares the same List
 * instance with the copy, so a change through one is seen by the other.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using CalraVia.GalviVex.Localization;


namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Entity that contains a List
    /// </summary>
    internal class ListContent : RangeContent
    {
        /// <summary>
        /// Container of ListItem
        /// </summary>
        internal List<ListItem> List { get; set; }

        internal ListContent(ModelEntityType entityType)
        {
            Type = entityType;
            List = new List<ListItem>();
            IdImgList = new List<string>();
        }

        #region Overrides of Content

        internal override Content Clone()
        {
            ListContent clone = new ListContent(Type);
            CloneCommonFields(clone);
            clone.List = List;
            return clone;
        }

        #endregion

        internal string GetTextFromValue(string inValue)
        {
            // Returns the Text of the first item whose Value matches exactly, or an empty string
            // when no item matches.
            foreach (ListItem li in this.List)
            {
                if (li.Value == inValue)
                {
                    return li.Text;
                }
            }
            return String.Empty;
        }

        #region Importer helpers
        internal List<string> GetIdList()
        {
            // Collects each item's Image in list order, including repeats.
            List<string> idList = new List<string>();

            foreach (ListItem li in this.List)
            {
                idList.Add(li.Image);
            }
            return idList;
        }
        #endregion

        internal override void Translate()
        {
            // Only TagList contents are translated, and each Text is replaced by the localized
            // string for its Tag.
            if (Type != ModelEntityType.TagList)
            {
                return;
            }

            for (int j = 0; j < this.List.Count; j++)
            {
                this.List[j].Text = Localize.GetString(this.List[j].Tag);
            }
        }

        internal void CreateNumericListItems()
        {
            // Any existing items are discarded before the list is rebuilt.
            if (List == null)
            {
                List = new List<ListItem>();
            }
            else
            {
               List.Clear();
            }
            // Both bounds must print as integers for int.Parse. For example, Min 1 and Max 3 give
            // items "1", "2" and "3", and Min above Max gives an empty list.
            for (int i = int.Parse(this.Range.Min.ToString()); i <= int.Parse(this.Range.Max.ToString()); i++)
            {
                string val = i.ToString();
                this.List.Add(new ListItem(val, val, val, false, string.Empty));
            }
        }
    }
}
