// Stand-in for Telerik UI for WPF: one field of a RadDataForm: its label beside a text box bound by DataMemberBinding.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Telerik.Windows.Controls
{
    public class DataFormDataField : ContentControl
    {
        public object Label { get; set; }

        public Binding DataMemberBinding { get; set; }

        /// <summary>Shows the label and the editor; RadDataForm calls it once the field is settled.</summary>
        internal void Build()
        {
            DockPanel panel = new DockPanel();
            panel.Children.Add(new Label { Content = Label, Width = 150 });
            panel.Children.Add(CreateEditor());
            Content = panel;
        }

        protected virtual FrameworkElement CreateEditor()
        {
            TextBox box = new TextBox();
            if (DataMemberBinding != null)
                box.SetBinding(TextBox.TextProperty, DataMemberBinding);
            return box;
        }
    }
}
