/*
 * Shows a standard WPF message box and translates between the program's own dialog enums and
 * WPF's. ShowDialog maps the requested buttons and icon through ToButton and ToImage, shows the
 * box over the window that holds the owner when there is one, and maps the pressed button back.
 */
using System.Windows;

namespace CalraVia.GUI.CommonComponents.WPFCustomComponents
{
    /// <summary>The program's message box, shown over the window that holds the owner.</summary>
    public static class WpfMessageBox
    {
        public static TransparentBTWindowsDialogResult ShowDialog(DependencyObject owner, string caption, string text,
            TransparentBTWindowsIcon icon, TransparentBTWindowsButton button)
        {
            // A null owner, or one not inside any window, leaves window null, so the box is shown
            // without an owner.
            Window window = owner == null ? null : Window.GetWindow(owner);
            MessageBoxResult result = window == null
                ? MessageBox.Show(text, caption, ToButton(button), ToImage(icon))
                : MessageBox.Show(window, text, caption, ToButton(button), ToImage(icon));
            switch (result)
            {
                case MessageBoxResult.OK: return TransparentBTWindowsDialogResult.OK;
                case MessageBoxResult.Cancel: return TransparentBTWindowsDialogResult.Cancel;
                case MessageBoxResult.Yes: return TransparentBTWindowsDialogResult.Yes;
                case MessageBoxResult.No: return TransparentBTWindowsDialogResult.No;
                // Any result not listed above maps to None.
                default: return TransparentBTWindowsDialogResult.None;
            }
        }

        internal static MessageBoxButton ToButton(TransparentBTWindowsButton button)
        {
            switch (button)
            {
                case TransparentBTWindowsButton.OKCancel: return MessageBoxButton.OKCancel;
                case TransparentBTWindowsButton.YesNo: return MessageBoxButton.YesNo;
                case TransparentBTWindowsButton.YesNoCancel: return MessageBoxButton.YesNoCancel;
                // Any other button value falls back to a single OK button.
                default: return MessageBoxButton.OK;
            }
        }

        internal static MessageBoxImage ToImage(TransparentBTWindowsIcon icon)
        {
            switch (icon)
            {
                case TransparentBTWindowsIcon.Information: return MessageBoxImage.Information;
                case TransparentBTWindowsIcon.Warning: return MessageBoxImage.Warning;
                case TransparentBTWindowsIcon.Error: return MessageBoxImage.Error;
                case TransparentBTWindowsIcon.Question: return MessageBoxImage.Question;
                // Any other icon value shows no image.
                default: return MessageBoxImage.None;
            }
        }
    }
}
