// Stand-in for WPF's PresentationFramework assembly (see UserControl.cs): the message box, which writes its
// message to the error output instead of showing it.
namespace System.Windows
{
    public enum MessageBoxButton { OK, OKCancel, YesNoCancel = 3, YesNo }

    public enum MessageBoxImage { None, Error = 16, Question = 32, Warning = 48, Information = 64 }

    public enum MessageBoxResult { None, OK, Cancel, Yes = 6, No }

    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            Console.Error.WriteLine(caption + ": " + messageBoxText);
            return MessageBoxResult.OK;
        }

        public static MessageBoxResult Show(Window owner, string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            return Show(messageBoxText, caption, button, icon);
        }
    }
}
