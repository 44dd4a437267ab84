/*
 * Lists language codes as string constants, the kind of code that
 * CommonLocalizer.InitResourseManagers puts into resource names such as
 * GuiDirector.Common.strings.it.
 */
namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Costanti delle Lingue
    /// </summary>
    public class LanguageCodes
    {
        #region Constants ...

        public const string English = "en";
        public const string Italian = "it";
        public const string German = "de";
        public const string French = "fr";
        public const string Flemish = "nl";
        public const string Spanish = "es";
        public const string Portuguese = "pt";
        public const string Slovenian = "sl";
        public const string Romanian = "ro";
        public const string Slovak = "sk";
		public const string Hungarian = "hu";
		public const string Czech = "cs";
        public const string Croatian = "hr";
        /// <summary>
        /// The Chinese variants add a region after an underscore, so the resource name becomes
        /// GuiDirector.Common.strings.zh_CN.
        /// </summary>
        public const string SimplifiedChinese = "zh_CN";
		public const string TraditionalChinese = "zh_TW";
		public const string Arabic = "ar";
        public const string Hebrew = "he";
        public const string Hindi = "hi";
        public const string Russian = "ru";
        #endregion

    }
}
