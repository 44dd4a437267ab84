using CalraVia.GUIMasterCommon.Reflection;

namespace CalraVia.GUIMaster.Model
{
    /// <summary>A pane of the main window: its component key and where and how it is docked.</summary>
    internal class GUIMasterControlModel
    {
        internal GUIMasterControlModel(string name, Grafics graficsConfiguration)
        {
            Name = name;
            GraficsConfiguration = graficsConfiguration;
        }

        internal string Name { get; private set; }

        internal Grafics GraficsConfiguration { get; private set; }
    }
}
