namespace CalraVia.GUI.MenuManager
{
    /// <summary>A pane that the ribbon's view tab shows or hides: its component key, title and state.</summary>
    public class ViewItem
    {
        public ViewItem(string key, string title, bool isChecked)
        {
            Key = key;
            Title = title;
            IsChecked = isChecked;
        }

        public string Key { get; private set; }

        public string Title { get; private set; }

        public bool IsChecked { get; set; }
    }
}
