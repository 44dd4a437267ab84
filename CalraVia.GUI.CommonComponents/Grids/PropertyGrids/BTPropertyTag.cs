namespace CalraVia.GUI.CommonComponents.Grids.PropertyGrids
{
    /// <summary>The validity status of a property of a BTPropertyGrid.</summary>
    public enum PropertyStatusTags
    {
        Normal,
        Warning,
        Error
    }

    /// <summary>The tag a BTPropertyGrid property carries: its status, which chooses its colour.</summary>
    public class BTPropertyTag
    {
        public BTPropertyTag(PropertyStatusTags status)
        {
            Status = status;
        }

        public PropertyStatusTags Status { get; private set; }
    }
}
