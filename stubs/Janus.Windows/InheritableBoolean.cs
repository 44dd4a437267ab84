// Stand-in for the Janus Windows Forms controls: a property value that is true, false or taken from the parent.
namespace Janus.Windows.UI
{
    public enum InheritableBoolean
    {
        Default,
        True,
        False
    }
}
