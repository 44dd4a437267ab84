namespace CalraVia.Core.SDCCore
{
    /// <summary>
    /// Whether the GUI item (tree node, category or parameter) with an id is shown: the filter
    /// that the host hands to the filterable SDC components.
    /// </summary>
    public partial class GUIItemStatus
    {
        public GUIItemStatus(string id, string description, bool isVisible)
        {
            ID = id;
            Description = description;
            IsVisible = isVisible;
        }

        public string ID { get; set; }

        public string Description { get; set; }

        public bool IsVisible { get; set; }
    }
}
