// Stand-in for Telerik UI for WPF: the width of a grid column, a value and its unit.
namespace Telerik.Windows.Controls
{
    public struct GridViewLength
    {
        public GridViewLength(double value) : this(value, GridViewLengthUnitType.Pixel)
        {
        }

        public GridViewLength(double value, GridViewLengthUnitType type)
        {
            Value = value;
            UnitType = type;
        }

        public double Value { get; private set; }

        public GridViewLengthUnitType UnitType { get; private set; }
    }
}
