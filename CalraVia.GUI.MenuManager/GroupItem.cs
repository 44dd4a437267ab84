using System.Collections.Generic;

namespace CalraVia.GUI.MenuManager
{
    /// <summary>A ribbon button that shows one set of panes (by component key) and hides the others.</summary>
    public class GroupItem
    {
        public GroupItem(string name, string title, string image, List<string> components)
        {
            Name = name;
            Title = title;
            Image = image;
            Components = components;
        }

        public string Name { get; private set; }

        public string Title { get; private set; }

        public string Image { get; private set; }

        public List<string> Components { get; private set; }
    }
}
