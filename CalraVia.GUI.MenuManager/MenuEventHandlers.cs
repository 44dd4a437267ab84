using System.Collections.Generic;

namespace CalraVia.GUI.MenuManager
{
    /// <summary>A ribbon button (or a language button) was clicked.</summary>
    public delegate void MenuButtonClickedEventHandler(object sender, string buttonKey);

    /// <summary>A ribbon toggle button (or a view item) changed state.</summary>
    public delegate void MenuToggleEventHandler(object sender, string key, bool isChecked);

    /// <summary>The view was reset: every view item with its default state.</summary>
    public delegate void ResetViewEventHandler(object sender, List<ViewItem> viewItems);

    /// <summary>A group button was clicked: the view items and the group.</summary>
    public delegate void GroupItemClickedEventHandler(object sender, List<ViewItem> viewItems, GroupItem groupItem);
}
