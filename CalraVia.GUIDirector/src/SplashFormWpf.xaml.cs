/*
 * Shows the splash window and, in loading mode, drives application startup. With appLoad true, the
 * constructor initializes the application and themes the window, and the first activation starts a
 * 100 ms timer. That timer's single tick activates logging, initializes managers and the
 * controller, shows the main GUI, hides the splash and runs an update check. With appLoad false,
 * the window only displays the name, version and build, and closes on a mouse click.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.GUIDirector.Localization;
using CalraVia.GUIDirector.Managers;
using CalraVia.GUIDirector.Utilities;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIMasterComponent;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// Interaction logic for SplashFormWpf.xaml
    /// </summary>
    public partial class SplashFormWpf : Window
    {
        #region Private Fields

        /// <summary>
        /// Stays 0 when a negative level is passed, as the default constructor does with -1.
        /// </summary>
        private readonly int _logLevel;
        private readonly int _logTimingLevel;

        private bool _isAlreadyActivated;
        /// <summary>
        /// True when no startup work is pending: from construction in display-only mode, or once
        /// the tick has begun; CloseSplash closes the window only while it is true.
        /// </summary>
        private bool _isTimerDisabled;
        private DispatcherTimer _timer;

        #endregion

        #region Construction

        /// <summary>
        /// Display-only splash with no startup work.
        /// </summary>
        public SplashFormWpf()
            : this(false, -1, -1)
        {
            _isAlreadyActivated = false;
        }

        public SplashFormWpf(bool appLoad, int logLevel, int logTimingLevel)
        {
            if (logLevel >= 0)
                _logLevel = logLevel;
            if (logTimingLevel >= 0)
                _logTimingLevel = logTimingLevel;

            _isTimerDisabled = !appLoad;

            this.InitializeComponent();
            this.SetText();
            this.SetTag();
            this.Title = AppAttributes.SoftwareFriendlyName;

            if (appLoad)
            {
                Mouse.OverrideCursor = Cursors.Wait;

                AppHelper.InitApplication();
                ThemeHelper.ApplyTheme(this);
                InitTimer();
            }
            else
            {
                Mouse.OverrideCursor = null;
            }

        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Creates the timer without starting it; Window_Activated starts it.
        /// </summary>
        private void InitTimer()
        {
            if (_timer == null)
            {
                _timer = new DispatcherTimer();
                _timer.Interval = new TimeSpan(0, 0, 0, 0, 100);
                _timer.Tick += _timer_Tick;
            }
        }

        /// <summary>
        /// Disables the timer first, so the work runs once, on the UI thread. The notification to
        /// behaviors and the hiding of the splash come only after the main GUI is shown. An
        /// exception here is not caught, but the finally block still clears the wait cursor.
        /// </summary>
        private void _timer_Tick(object sender, EventArgs e)
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;
                _timer.IsEnabled = false;
                _isTimerDisabled = true;

                LogHelper.ActivateLogs(_logLevel);
                LogHelper.ActivateTimingLog(_logTimingLevel);

                ModuleCreator.GetInstance().InitManagers();
                AppAttributes.UpdateProtocolInformationsOnDeviceAttributes();
                AppHelper.Controller.InitApplication();
                AppHelper.Controller.ShowGUIMaster();

                AppHelper.Controller.RaiseApplicationStartedToSpecificBehavior();
                Hide();

                AppHelper.Controller.ExecuteUpdateCheck(true);

            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        private void SetText()
        {
            Version version = AppAttributes.GetApplicationVersion();
            // Underscores become spaces, so "My_App" shows as "My App".
            this.labelAppTitle.Content = AppParamsHelper.GetSoftwareFriendlyName().Replace('_', ' ');
            this.labelAppDesc.Content = AppParamsHelper.GetSplashMessage();
            this.labelVersion.Content = string.Format("Version {0}.{1}", version.Major, version.Minor);
            this.labelBuild.Content = string.Format("Build {0}", version.Build);
        }

        /// <summary>
        /// These keys are set before ThemeHelper.ApplyTheme runs in the constructor or on
        /// activation; both version labels share one key.
        /// </summary>
        private void SetTag()
        {
            this.Tag = "wpfSplash/splash";
            this.image1.Tag = "wpfSplash/appIcon";
            this.labelVersion.Tag = "wpfSplash/version";
            this.labelBuild.Tag = "wpfSplash/version";
            this.labelAppDesc.Tag = "wpfSplash/appDesc";
            this.labelCopyright.Tag = "wpfSplash/copyright";
            this.labelAppTitle.Tag = "wpfSplash/appTitle";
            this.splashForm.Tag = "wpfSplash/splashGrid";
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Only the first activation acts, so refocusing the window never restarts the timer or
        /// reapplies the theme.
        /// </summary>
        private void Window_Activated(object sender, EventArgs e)
        {
            if (_isAlreadyActivated) return;
            _isAlreadyActivated = true;

            if (_isTimerDisabled)
            {
                //add this line to apply theme also when Mouse.OverrideCursor = Cursors.Wait; for e.g. stand alone start
                ThemeHelper.ApplyTheme(this);
            }
            else
            {
                // Only starting the timer is guarded here. A failure shows an error, localized
                // when resources are loaded, and then shuts the application down.
                try
                {
                    _timer.IsEnabled = true;
                    _timer.Start();
                }
                catch (Exception ex)
                {
                    _timer.IsEnabled = false;

                    if (Localize.ApplicationResourceManager != null)
                        MessageBox.Show(ErrorManager.GetErrorMessage(ex, Localize.ApplicationResourceManager), Localize.GetString("err.error"), MessageBoxButton.OK, MessageBoxImage.Error);
                    else
                        MessageBox.Show(ErrorManager.GetErrorMessage(ex), "Error in Splash", MessageBoxButton.OK, MessageBoxImage.Error);

                    Application.Current.Shutdown();
                }
            }
        }

        private void Window_MouseDown(object sender, MouseButtonEventArgs e)
        {
            this.CloseSplash();
        }

        #endregion

        /// <summary>
        /// Ignored while startup work is pending, so a click cannot close the splash during
        /// loading.
        /// </summary>
        private void CloseSplash()
        {
            if (_isTimerDisabled)
            {
                this.Close();
            }
        }
    }
}
