using System.Collections.Generic;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Base class to store grid and page grouping status information
    /// </summary>
    internal abstract class StatusInformations
    {
        internal abstract void Reset();
    }

    /// <summary>
    /// Class to store page grouping status information
    /// </summary>
    internal class PgStatusInformation : StatusInformations
    {
        internal int FirstVisiblePropertyId { get; set; }

        internal PgStatusInformation()
        {
            FirstVisiblePropertyId = -1;
        }

        internal override void Reset()
        {
            FirstVisiblePropertyId = -1;
        }

        internal void SetFirstVisiblePropertyId(int propertyId)
        {
            FirstVisiblePropertyId = propertyId;
        }
    }

    /// <summary>
    /// Class to store grid grouping status information
    /// </summary>
    internal class GridStatusInformation : StatusInformations
    {
        internal PMTabPage SelectedTab { get; set; }

        internal List<GridEntity> SelectedItems { get; set; }

        internal GridCellEntity FocusedEntity { get; set; }
  
        internal GridStatusInformation()
        {
            SelectedItems = new List<GridEntity>();
            SelectedTab = null;
            FocusedEntity = null;
        }

        internal override void Reset()
        {
            SelectedTab = null;
            SelectedItems.Clear();
            FocusedEntity = null;
        }
    }
}
