// Stand-in for DevComponents DotNetBar (not served by a registry): the arguments of a tab that
// was dragged to another place of a tab strip.
using System;

namespace DevComponents.DotNetBar
{
    public class TabStripTabMovedEventArgs : EventArgs
    {
        public TabStripTabMovedEventArgs(int oldIndex, int newIndex)
        {
            OldIndex = oldIndex;
            NewIndex = newIndex;
        }

        public int OldIndex { get; private set; }

        public int NewIndex { get; private set; }
    }
}
