/*
 * Builds a regular-expression character class from Unicode ranges and composes the folder path
 * that holds a firmware's localization pack.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using CalraVia.Database.Manager.src.DatabaseManager;
using CalraVia.GUIMasterCommon;

namespace CalraVia.GUIDirector.Managers
{
    internal class LocalizerManager
    {
        internal string ConvertUniRangesToRegExpr(List<UnicodeRange> unicodeRanges)
        {
            StringBuilder sb = new StringBuilder();
            int i = 0;

            foreach (UnicodeRange unicodeRange in unicodeRanges)
            {
                string stringMin = unicodeRange.Min;
                string stringMax = unicodeRange.Min == unicodeRange.Max ? string.Empty : unicodeRange.Max;

                if (!stringMin.StartsWith(@"\u"))
                    stringMin = @"\u" + stringMin;

                if (!stringMax.StartsWith(@"\u") && stringMax != string.Empty)
                    stringMax = @"\u" + stringMax;

                if (stringMax != string.Empty)
                    stringMax = "-" + stringMax;

                if (i > 0)
                    sb.Append(" ");

                sb.Append(stringMin);
                sb.Append(stringMax);
                i++;
            }

            return string.Format("[{0}]", sb.ToString());
        }

        internal string GetExtraFilePathByFirmPack(string firmwareId, string packId)
        {
            // Nests the pack under the firmware id below AppDataFolder\Localization. For example,
            // "fw1" and "p2" give AppDataFolder\Localization\fw1\p2, written with the platform
            // separator.
            return Path.Combine(Path.Combine(AppFolderManager.AppDataFolder, "Localization"), Path.Combine(firmwareId, packId));
        }
    }
}
