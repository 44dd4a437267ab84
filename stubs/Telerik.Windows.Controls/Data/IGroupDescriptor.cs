// Stand-in for Telerik UI for WPF: what a grid groups its rows by.
namespace Telerik.Windows.Data
{
    public interface IGroupDescriptor
    {
    }
}
