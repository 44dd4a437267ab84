using System;
using System.Collections.Generic;
using VisualHint.SmartPropertyGrid;

namespace CalraVia.GUI.CommonComponents.Grids.PropertyGrids
{
    /// <summary>
    /// The framework's property grid: hands out property ids, keeps the list of the properties it
    /// shows, sets their status tags (BTPropertyTag) and lets a trackbar value move in steps.
    /// </summary>
    public class BTPropertyGrid : PropertyGrid
    {
        private int _lastId;

        public BTPropertyGrid()
        {
            PropList = new List<PropertyEnumerator>();
        }

        /// <summary>The properties shown, in the order they were appended.</summary>
        public List<PropertyEnumerator> PropList { get; private set; }

        /// <summary>A property id not yet handed out.</summary>
        public int NewId()
        {
            return ++_lastId;
        }

        /// <summary>Sets every shown property back to the normal status.</summary>
        public void ResetTag()
        {
            PropList.ForEach(e => e.Property.Tag = new BTPropertyTag(PropertyStatusTags.Normal));
        }

        public new void Clear()
        {
            PropList.Clear();
            base.Clear();
        }

        /// <summary>Moves the trackbar value to the nearest multiple of its step.</summary>
        protected void OnPropertyChangedForTrackbar(PropertyChangedEventArgs e, int step, string value)
        {
            int v;
            if (step <= 0 || !int.TryParse(value, out v))
                return;
            int snapped = (int)Math.Round(v / (double)step) * step;
            if (snapped != v)
                e.PropertyEnum.Property.Value.SetValue(snapped.ToString());
        }
    }
}
