// Stand-in for the Janus Windows Forms controls: the visual styles and Office 2007 colour schemes a control records.
namespace Janus.Windows.UI
{
    public enum VisualStyle { Default, Office2003, Office2007, Office2010, VS2005 }

    public enum Office2007ColorScheme { Default, Black, Blue, Silver, Custom }
}
