// Stand-in for System.Windows.Interactivity: a behaviour for one object of type T. Nothing attaches one
// here, so OnAttached and OnDetaching are only there to be overridden.
namespace System.Windows.Interactivity
{
    public abstract class Behavior<T> : DependencyObject where T : DependencyObject
    {
        protected T AssociatedObject { get; private set; }

        protected virtual void OnAttached()
        {
        }

        protected virtual void OnDetaching()
        {
        }
    }
}
