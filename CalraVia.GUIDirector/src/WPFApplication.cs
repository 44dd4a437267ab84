/*
 * Hosts the WPF application object: the internal constructor wires process-wide handlers and then
 * blocks in Run with a splash window as the main window. The AppDomain hooks route assembly
 * resolution to BTUtil.ResolveAssembly with AppAttributes.DependentModulesLocation and turn an
 * unhandled exception into a formatted error dialog. The Windows Forms ApplicationExit hook drops
 * the splash reference and then tears down the theme and the app folders. Because the handlers are
 * attached before Run, they are already in place for everything the splash window starts.
 */
using System;
using System.Reflection;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Forms;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;
using CalraVia.GUI;
using CalraVia.GUIDirector.Utilities;

namespace CalraVia.GUIDirector
{
    using CalraVia.GUIMasterCommon;

    /// <summary>
    /// Applicazione WPF
    /// </summary>
    internal class WPFApplication : System.Windows.Application
    {
        /// <summary>
        /// Static so that the static exit handler can clear it; each constructor call overwrites
        /// it.
        /// </summary>
        private static SplashFormWpf _splash;

        /// <summary>
        /// Run returns only when the application shuts down, so this constructor blocks its caller
        /// for the app's whole lifetime; the three arguments pass unchanged to SplashFormWpf.
        /// </summary>
        internal WPFApplication(bool appLoad, int logLevel, int logTimingLevel)
        {
            AppDomain.CurrentDomain.UnhandledException += this.CurrentDomain_UnhandledException;
            AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;

            System.Windows.Forms.Application.ApplicationExit += Application_ApplicationExit;

            _splash = new SplashFormWpf(appLoad, logLevel, logTimingLevel);
            this.Run(_splash);
        }

        /// <summary>
        /// Whatever BTUtil.ResolveAssembly returns is handed back to the runtime; a null result
        /// lets the load fail as it would without this handler.
        /// </summary>
        private static Assembly CurrentDomain_AssemblyResolve(object sender,ResolveEventArgs args)
        {
            if (args != null && args.Name != null && sender != null)
            {
                string.Format("Assembly {0} not found, resolving.... Sender : {1}", args.Name, sender);
            }
            return BTUtil.ResolveAssembly(sender, args, AppAttributes.DependentModulesLocation);
        }

        private void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs args)
        {
            System.Text.StringBuilder sbExMessage = new StringBuilder();
            System.Exception outerEx = (System.Exception)args.ExceptionObject;

            // Thread aborts return here with no log entry and no dialog.
            if (outerEx is System.Threading.ThreadAbortException)
                return;

            sbExMessage.AppendLine(string.Format("ExceptionType: {0}", outerEx.GetType().Name));
            sbExMessage.AppendLine(string.Format("HelpLine: {0}", outerEx.HelpLink));
            sbExMessage.AppendLine(string.Format("Message: {0}", outerEx.Message));
            sbExMessage.AppendLine(string.Format("Source: {0}", outerEx.Source));
            sbExMessage.AppendLine(string.Format("StackTrace: {0}", outerEx.StackTrace));
            sbExMessage.AppendLine(string.Format("TargetSite: {0}", outerEx.TargetSite));
            // Walks the InnerException chain and adds one tab per level; for example, an exception
            // wrapping two nested ones yields the outer block with no tab, the first inner block
            // with one tab and the second with two.
            System.Exception innerEx = outerEx;
            string sInnerPrefix = "\t";
            while (innerEx.InnerException != null)
            {
                innerEx = innerEx.InnerException;
                sbExMessage.AppendLine(string.Format("{0}****** Inner Exception ******", sInnerPrefix));
                sbExMessage.AppendLine(string.Format("{0}ExceptionType: {1}", sInnerPrefix, innerEx.GetType().Name));
                sbExMessage.AppendLine(string.Format("{0}HelpLine: {1}", sInnerPrefix, innerEx.HelpLink));
                sbExMessage.AppendLine(string.Format("{0}Message: {1}", sInnerPrefix, innerEx.Message));
                sbExMessage.AppendLine(string.Format("{0}Source: {1}", sInnerPrefix, innerEx.Source));
                sbExMessage.AppendLine(string.Format("{0}StackTrace: {1}", sInnerPrefix, innerEx.StackTrace));
                sbExMessage.AppendLine(string.Format("{0}TargetSite: {1}", sInnerPrefix, innerEx.TargetSite));
                sInnerPrefix += "\t";
            }

            // Logging failures are swallowed so the dialog below is still shown.
            try { LogHelper.LogNotHandledErrorInFile(outerEx); }
            catch { }

            CalraVia.GUI.CommonComponents.WPFCustomComponents.WpfMessageBox.ShowDialog(null,
                "Unhandled Error",
                string.Format("Message:\n\n{0}", sbExMessage),
                CalraVia.GUI.CommonComponents.WPFCustomComponents.TransparentBTWindowsIcon.Error,
                CalraVia.GUI.CommonComponents.WPFCustomComponents.TransparentBTWindowsButton.Ok);
        }

        private static void Application_ApplicationExit(object sender, EventArgs e)
        {
            if(_splash != null)
            {
                _splash = null;
            }

            ThemeHelper.DisposeTheme();
            AppFolderManager.UninitAppFolders();
        }
    }
}
