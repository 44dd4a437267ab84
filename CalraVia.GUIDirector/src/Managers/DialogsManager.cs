using System.Text;
using System.Windows.Forms;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector.Managers
{
    /// <summary>
    /// The file dialogs of projects (.prj and the other formats that the current device accepts) and of plants
    /// and plant exchange files (.mhz). Each returns the chosen file, with cancel telling whether the user gave up.
    /// </summary>
    internal static class DialogsManager
    {
        private const string PlantFilter = "*.mhz";
        private static string _projectFilter = "*.prj";

        /// <summary>Takes the project extensions of the device (prj and its managed ones) for the project dialogs.</summary>
        internal static void Update(DeviceAttributes deviceAttributes)
        {
            var filter = new StringBuilder("*.prj");
            if (deviceAttributes != null && deviceAttributes.ConversionManager != null
                && !string.IsNullOrEmpty(deviceAttributes.ConversionManager.CustomFileExtensions))
            {
                foreach (string extension in deviceAttributes.ConversionManager.CustomFileExtensions.Split(',', ';'))
                    if (extension.Trim().Length > 0)
                        filter.Append(";*.").Append(extension.Trim().TrimStart('*', '.'));
            }
            _projectFilter = filter.ToString();
        }

        /// <summary>The dialogs take their texts when shown: nothing is kept between languages.</summary>
        internal static void ChangeLanguage()
        {
        }

        internal static string OpenPrj(out bool cancel)
        {
            return Open(_projectFilter, out cancel);
        }

        internal static string OpenPlant(out bool cancel)
        {
            return Open(PlantFilter, out cancel);
        }

        internal static string ImportMhz(out bool cancel)
        {
            return Open(PlantFilter, out cancel);
        }

        internal static string SavePlant(string fileName, out bool cancel)
        {
            return Save(fileName, PlantFilter, out cancel);
        }

        internal static string ExportMhz(string fileName, out bool cancel)
        {
            return Save(fileName, PlantFilter, out cancel);
        }

        internal static string SavePrj(string fileName, out bool cancel)
        {
            return Save(fileName, "*.prj", out cancel);
        }

        private static string Open(string pattern, out bool cancel)
        {
            using (var dialog = new OpenFileDialog { Filter = Filter(pattern), CheckFileExists = true })
            {
                cancel = dialog.ShowDialog() != DialogResult.OK;
                return cancel ? null : dialog.FileName;
            }
        }

        private static string Save(string fileName, string pattern, out bool cancel)
        {
            using (var dialog = new SaveFileDialog { Filter = Filter(pattern), FileName = fileName, OverwritePrompt = true })
            {
                cancel = dialog.ShowDialog() != DialogResult.OK;
                return cancel ? null : dialog.FileName;
            }
        }

        private static string Filter(string pattern)
        {
            return string.Format("{0} ({1})|{1}", AppAttributes.SoftwareFriendlyName, pattern);
        }
    }
}
