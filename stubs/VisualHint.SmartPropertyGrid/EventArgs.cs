// Stand-in for VisualHint SmartPropertyGrid (not served by a registry): the arguments of the grid's events.
using System;

namespace VisualHint.SmartPropertyGrid
{
    public class PropertyChangedEventArgs : EventArgs
    {
        public PropertyChangedEventArgs(PropertyEnumerator propertyEnum) { PropertyEnum = propertyEnum; }

        public PropertyEnumerator PropertyEnum { get; private set; }
    }

    public class PropertyButtonClickedEventArgs : EventArgs
    {
        public PropertyButtonClickedEventArgs(PropertyEnumerator propertyEnum) { PropertyEnum = propertyEnum; }

        public PropertyEnumerator PropertyEnum { get; private set; }
    }

    /// <summary>Asks for the texts that a list property offers.</summary>
    public class DisplayedValuesNeededEventArgs : EventArgs
    {
        public DisplayedValuesNeededEventArgs(PropertyEnumerator propertyEnum) { PropertyEnum = propertyEnum; }

        public PropertyEnumerator PropertyEnum { get; private set; }

        public string[] DisplayedValues { get; set; }
    }
}
