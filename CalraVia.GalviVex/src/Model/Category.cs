/*
 * Represents one node of a category tree. Child categories, child parameters and the parent are
 * linked by id strings, not by object references. Display text comes from GetDescription and
 * GetComment, which pass the stored strings through Localize when the matching flag is set. Clone
 * copies the scalar display fields and gives the copy a new Cid from a generator. The copy gets
 * empty child lists, an empty parent and no prefix.
 */
namespace CalraVia.GalviVex.Model
{
    using CalraVia.GalviVex.Localization;
    using CalraVia.Core.Misc;
    using System.Collections.Generic;

    internal class Category
    {
        /// <summary>
        /// Set only by SetUnlocalizedTag and never cleared here. While true, GetDescription shows
        /// Tag as stored even if LocalizeTag is true.
        /// </summary>
        private bool _isTagUnLocalized;

        internal string Nid { get; set; }

        internal string Cid { get; set; }

        internal string Tag { get; set; }

        internal bool IsRoot { get; set; }

        internal bool LocalizeTag { get; set; }

        internal bool LocalizeTagComm { get; set; }

        internal List<string> ChildCategoriesId { get; set; }

        internal List<string> ChildParametersId { get; set; }

        internal string IdFather { get; set; }

        internal string TagComm { get; set; }

        internal int Order { get; set; }

        internal bool Visible { get; set; }

        internal bool UsePrefix { get; set; }

        internal string Prefix { get; set; }

        /// <summary>
        /// Order and both localize flags keep their defaults (0 and false), and Visible starts
        /// true.
        /// </summary>
        internal Category()
        {
            this.Cid = string.Empty;
            this.Tag = string.Empty;
            this.TagComm = string.Empty;
            this.IdFather = string.Empty;
            this.IsRoot = false;
            this.Nid = string.Empty;
            this.Visible = true;
            this.ChildCategoriesId = new List<string>();
            this.ChildParametersId = new List<string>();
            this.UsePrefix = false;
            this.Prefix = string.Empty;
        }

        internal void AddChildCategoryId(string categoryId)
        {
            this.ChildCategoriesId.Add(categoryId);
        }

        internal void AddChildParameterId(string parameterId)
        {
            this.ChildParametersId.Add(parameterId);
        }

        /// <summary>
        /// The prefix is used only when UsePrefix is true and Prefix is non-empty. It is localized
        /// under LocalizeTag and ignores _isTagUnLocalized. For example, UsePrefix true, Prefix
        /// "P", Tag "T" and LocalizeTag false give "P/T", while UsePrefix false gives just "T".
        /// </summary>
        internal string GetDescription()
        {
            string prefix = null;
            bool isPrefixValid = false;
            if (this.UsePrefix && !string.IsNullOrEmpty(this.Prefix))
            {
                prefix = this.LocalizeTag ? Localize.GetString(this.Prefix) : this.Prefix;
                isPrefixValid = true;
            }
            string tag = this.LocalizeTag && !this._isTagUnLocalized ? Localize.GetString(this.Tag) : this.Tag;
            if (!isPrefixValid)
            {
                return tag;
            }
            return string.Format("{0}/{1}", prefix, tag);
        }

        internal string GetComment()
        {
            // A null or empty comment is returned as it is, with no lookup.
            if (string.IsNullOrEmpty(this.TagComm))
            {
                return this.TagComm;
            }
            return this.LocalizeTagComm ? Localize.GetString(this.TagComm) : this.TagComm;
        }

        /// <summary>
        /// The new Cid is derived by the generator from this category's Cid, and Nid comes from the
        /// caller rather than from the source.
        /// </summary>
        internal Category Clone(IDGenerator cidGenerator, string nid)
        {
            Category clone = new Category
            {
                Cid = cidGenerator.GetNextId(this.Cid),
                Order = this.Order,
                Visible = this.Visible,
                Tag = this.Tag,
                TagComm = this.TagComm,
                IsRoot = this.IsRoot,
                LocalizeTag = this.LocalizeTag,
                LocalizeTagComm = this.LocalizeTagComm,
                Nid = nid
            };
            return clone;
        }

        internal void SetUnlocalizedTag(string tag)
        {
            // The flag is raised together with the new Tag, so a raw tag set this way is never
            // sent to the resource lookup.
            this._isTagUnLocalized = true;
            this.Tag = tag;
        }
    }
}
