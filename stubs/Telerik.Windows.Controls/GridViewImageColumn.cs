// Stand-in for Telerik UI for WPF: a column that shows the image whose source the bound member gives.
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls.GridView;

namespace Telerik.Windows.Controls
{
    public class GridViewImageColumn : GridViewDataColumn
    {
        public double ImageHeight { get; set; }

        public double ImageWidth { get; set; }

        internal override FrameworkElementFactory CreateCell()
        {
            FrameworkElementFactory image = new FrameworkElementFactory(typeof(Image));
            image.SetValue(FrameworkElement.HeightProperty, ImageHeight);
            image.SetValue(FrameworkElement.WidthProperty, ImageWidth);
            if (DataMemberBinding != null)
                image.SetBinding(Image.SourceProperty, DataMemberBinding);
            FrameworkElementFactory cell = new FrameworkElementFactory(typeof(GridViewCell));
            cell.AppendChild(image);
            return cell;
        }
    }
}
