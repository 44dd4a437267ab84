namespace CalraVia.Core.CIAR
{
    /// <summary>
    /// Owner ids of validity items beside the components' own ids.
    /// </summary>
    public enum ComponentIdRangesCIAR
    {
        /// <summary>Items of the common tags: those the project's validation reports (owner -100).</summary>
        COMMON_TAG_COMPONENT_ID_RANGE_START = -100
    }
}
