// Stand-in for Janus.Windows.UI.Dock.PanelVisualStyle (Janus Windows Forms controls).
namespace Janus.Windows.UI.Dock
{
    public enum PanelVisualStyle
    {
        Office2003,
        Office2007
    }
}
