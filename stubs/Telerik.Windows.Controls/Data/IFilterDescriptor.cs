// Stand-in for Telerik UI for WPF: what a grid filters its rows by.
namespace Telerik.Windows.Data
{
    public interface IFilterDescriptor
    {
    }
}
