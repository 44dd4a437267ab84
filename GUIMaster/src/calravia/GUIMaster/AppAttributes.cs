/*
 * Holds application-wide settings and device details as static members, so all code in the
 * assembly shares one copy without an instance.
 */
using CalraVia.GUIMasterCommon;

namespace calravia.GUIMaster
{
    internal class AppAttributes
    {
        internal static string Link;
        internal static string Brand;
        internal static string SoftwareFriendlyName;
        internal static string SoftwareVVRRBB;
        internal static string SoftwareStage;
        internal static string AppLanguages;
        internal static string ImagePath;
        internal static string Menu;
        internal static bool IsConnectionManagerPresent;
        internal static DeviceInformationBase DeviceInformations;
        /// <summary>
        /// Auto-property that defaults to false until some code sets it.
        /// </summary>
        static internal bool ProtocolOperationsDisabled { get; set; }
    }
}
