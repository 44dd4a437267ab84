using System;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Entity that contains a numeric range
    /// </summary>
    internal class RangeContent : Content
    {
        /// <summary>
        /// Gets or sets a value indicating whether [allow float].
        /// </summary>
        /// <value><c>true</c> if [allow float]; otherwise, <c>false</c>.</value>
        internal bool AllowFloat { get; set; }

        /// <summary>
        /// Container of content Range
        /// </summary>
        internal Range Range { get; set; }

        internal RangeContent()
        {
            Type = ModelEntityType.NumericRange;
        }

        internal void SetRange(object min, object max)
        {
            this.Range = new Range(min, max);
        }

        #region Overrides of Content

        internal override Content Clone()
        {
            RangeContent clone = new RangeContent();
            CloneCommonFields(clone);
            clone.AllowFloat = AllowFloat;
            clone.Range = Range;
            clone.Type = Type;
            return clone;
        }

        #endregion
    }
}
