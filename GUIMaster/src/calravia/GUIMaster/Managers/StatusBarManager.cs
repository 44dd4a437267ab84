/*
 * Shows project state, file name, task progress and language in the main window's status bar. Each
 * public method wraps its change in a lambda and hands it to Update, which runs it through
 * ThreadSafetyHelperWpf against the status bar, or drops it when there is none. Controls are
 * looked up by name on every call. The last status and file name are kept in fields, so one can
 * change while the other stays. One progress bar serves both the turning and the counting modes;
 * SafeStartProgressWait sets the maximum that SafeReportProgressText later reads.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using calravia.GUIMaster.Localization;
using calravia.GUIMaster.Utilities;
using CalraVia.GUI.CommonComponents.ThreadSafety;
using CalraVia.GUIMaster.Interfaces;
using CalraVia.GUIMasterCommon;
using Telerik.Windows.Controls;

namespace calravia.GUIMaster.Managers
{
    /// <summary>
    /// Shows in the main window's status bar the project's validity and status, the file name, the progress of a task
    /// (a bar that turns or that counts to a maximum, and a text) and the language, from whatever thread asks.
    /// </summary>
    internal class StatusBarManager
    {
        private readonly IGuiMasterUI _mainForm;
        /// <summary>
        /// Last file name given; shown with " *" while the status has the Dirty flag.
        /// </summary>
        private string _fileName;
        private ProjectStatus _status;

        internal StatusBarManager(IGuiMasterUI mainForm)
        {
            _mainForm = mainForm;
        }

        /// <summary>Unknown status or a null file name keeps the one shown.</summary>
        internal void UpdateStatusBar(ProjectStatus status, string fileName)
        {
            if (status != ProjectStatus.Unknown)
                _status = status;
            if (fileName != null)
                _fileName = fileName;
            // The lambda reads _status and _fileName when it runs, not when this method is called.
            Update(args =>
            {
                // For example, status with Dirty and file "a.prj" gives "a.prj *"; without Dirty
                // it gives "a.prj".
                Find<TextBlock>("fileText").Text = (_status & ProjectStatus.Dirty) != 0 ? _fileName + " *" : _fileName;
                // The tooltip key ends with the status's enum text, so each status needs its own
                // localized string.
                Find<Image>("fileStatusImg").ToolTip = Localizer.GetString("statusBar.status." + _status);
            });
        }

        internal void SafeUpdateValidityIcon(bool isProjectValid)
        {
            Update(args => Find<Image>("prjValidityImg").ToolTip = Localizer.GetString(isProjectValid ? "statusBar.projectValid" : "statusBar.projectNotValid"));
        }

        internal void SafeStartRotatingBar()
        {
            Update(args => Bar(true, true));
        }

        internal void SafeStopRotatingBar()
        {
            Update(args => Bar(false, false));
        }

        /// <summary>
        /// Bar(true, false) switches the bar to counting before the maximum and value are reset to
        /// start from zero.
        /// </summary>
        internal void SafeStartProgressWait(int maxValue)
        {
            Update(args =>
            {
                Bar(true, false);
                Find<RadProgressBar>("progressBar").Maximum = maxValue;
                Find<RadProgressBar>("progressBar").Value = 0;
            });
        }

        internal void SafeStopProgressWait()
        {
            Update(args => Bar(false, false));
        }

        internal void SafeReportProgress(int value)
        {
            Update(args => Find<RadProgressBar>("progressBar").Value = value);
        }

        internal void SafeShowProgressText(string value, string optionalText)
        {
            Update(args => ShowText(value, optionalText));
        }

        /// <summary>Shows value, followed by "/maximum" of the progress bar when asked, and the optional text.</summary>
        internal void SafeReportProgressText(string value, string optionalText, bool showMaxValue)
        {
            // For example, value "3" with a maximum of 10 gives "3/10", then any optional text
            // after a space.
            Update(args => ShowText(showMaxValue ? value + "/" + Find<RadProgressBar>("progressBar").Maximum : value, optionalText));
        }

        internal void SafeHideProgressText()
        {
            // Collapsed removes the text from the layout, unlike the bar, which is only hidden.
            Update(args => Find<TextBlock>("progressText").Visibility = Visibility.Collapsed);
        }

        internal void SafeSetLanguageId()
        {
            Update(args => Find<TextBlock>("langText").Text = GenericUtilities.AppLanguage);
        }

        private void ShowText(string value, string optionalText)
        {
            TextBlock text = Find<TextBlock>("progressText");
            // For example, "Loading" and "x.prj" give "Loading x.prj"; a null or empty optional
            // text leaves only the value.
            text.Text = string.IsNullOrEmpty(optionalText) ? value : value + " " + optionalText;
            text.Visibility = Visibility.Visible;
        }

        private void Bar(bool visible, bool indeterminate)
        {
            RadProgressBar bar = Find<RadProgressBar>("progressBar");
            // Hidden keeps the bar's space in the layout, so the other status bar items do not
            // move when it appears or disappears.
            bar.Visibility = visible ? Visibility.Visible : Visibility.Hidden;
            bar.IsIndeterminate = indeterminate;
        }

        private T Find<T>(string name) where T : class
        {
            // Returns null when no element has that name or it is not of type T.
            return _mainForm.GetWindow.FindName(name) as T;
        }

        // a window without a status bar shows nothing
        private void Update(SafeUpdateUICallerMultiParams update)
        {
            StatusBar statusBar = _mainForm.GetStatusBar;
            if (statusBar != null)
                ThreadSafetyHelperWpf.SafeUpdateUI(statusBar, update);
        }
    }
}
