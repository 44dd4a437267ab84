// Stand-in for Telerik UI for WPF: the legacy drag and drop manager, on WPF's own drag and drop. Pressing the mouse on
// an element under a registered one and moving it asks the drag query handlers (Status DragQuery) and, if they agree,
// drags the options; dropping on a registered element asks its drop query handlers and, if they agree, tells its drop
// info handlers that the drop is complete. No cue is drawn while dragging.
using System;
using System.Windows;
using System.Windows.Input;

namespace Telerik.Windows.Controls.DragDrop
{
    public static class RadDragAndDropManager
    {
        public static readonly RoutedEvent DragQueryEvent = EventManager.RegisterRoutedEvent("DragQuery", RoutingStrategy.Bubble, typeof(EventHandler<DragDropQueryEventArgs>), typeof(RadDragAndDropManager));
        public static readonly RoutedEvent DropQueryEvent = EventManager.RegisterRoutedEvent("DropQuery", RoutingStrategy.Bubble, typeof(EventHandler<DragDropQueryEventArgs>), typeof(RadDragAndDropManager));
        public static readonly RoutedEvent DropInfoEvent = EventManager.RegisterRoutedEvent("DropInfo", RoutingStrategy.Bubble, typeof(EventHandler<DragDropEventArgs>), typeof(RadDragAndDropManager));

        public static DragExecutionMode ExecutionMode { get; set; }

        public static void AddDragQueryHandler(DependencyObject target, EventHandler<DragDropQueryEventArgs> handler)
        {
            var element = (UIElement)target;
            element.AddHandler(DragQueryEvent, handler);
            element.MouseMove += (s, e) =>
            {
                var source = e.OriginalSource as FrameworkElement;
                if (e.LeftButton != MouseButtonState.Pressed || source == null)
                    return;
                var options = new DragDropOptions { Source = FindItem(source), Status = DragStatus.DragQuery };
                var query = new DragDropQueryEventArgs(DragQueryEvent, options.Source, options);
                options.Source.RaiseEvent(query);
                if (query.QueryResult == true)
                    System.Windows.DragDrop.DoDragDrop(options.Source, new DataObject(typeof(DragDropOptions), options), DragDropEffects.Copy);
            };
        }

        public static void AddDropQueryHandler(DependencyObject target, EventHandler<DragDropQueryEventArgs> handler)
        {
            var element = (UIElement)target;
            element.AddHandler(DropQueryEvent, handler);
            element.AllowDrop = true;
            element.Drop += (s, e) =>
            {
                var options = e.Data.GetData(typeof(DragDropOptions)) as DragDropOptions;
                if (options == null)
                    return;
                options.Destination = e.OriginalSource as FrameworkElement;
                options.Status = DragStatus.DropDestinationQuery;
                var query = new DragDropQueryEventArgs(DropQueryEvent, options.Destination, options);
                element.RaiseEvent(query);
                if (query.QueryResult != true)
                    return;
                options.Status = DragStatus.DropComplete;
                element.RaiseEvent(new DragDropEventArgs(DropInfoEvent, options.Destination, options));
            };
        }

        public static void AddDropInfoHandler(DependencyObject target, EventHandler<DragDropEventArgs> handler)
        {
            ((UIElement)target).AddHandler(DropInfoEvent, handler);
        }

        // the list box item or grid row under the mouse, else the element itself
        static FrameworkElement FindItem(FrameworkElement element)
        {
            for (DependencyObject current = element; current != null; current = System.Windows.Media.VisualTreeHelper.GetParent(current))
                if (current is System.Windows.Controls.ListBoxItem || current is GridView.GridViewRow)
                    return (FrameworkElement)current;
            return element;
        }
    }
}
