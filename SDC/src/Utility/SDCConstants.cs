namespace CalraVia.SDC.Utility
{
    /// <summary>
    /// The SDC constants class
    /// </summary>
    internal class SDCConstants
    {
        #region Constants

        /// <summary>
        /// Define the SDC XML Class file node name
        /// </summary>
        internal const string SDC_XML_STEP_NAME = "name";

        /// <summary>
        /// define the SDC XML Class File attribute that defines item type
        /// </summary>
        internal const string SDC_XML_TYPE = "type";

        /// <summary>
        /// define the SDC XML Class File attribute that define the item Id
        /// </summary>
        internal const string SDC_XML_ID = "id";

        /// <summary>
        /// Define the SDC XML Class file node for xml filename tag
        /// </summary>
        internal const string SDC_XML_XMLFILENAME = "xmlfilename";

        /// <summary>
        /// Define the SDC XML Class file node for column name tag
        /// </summary>
        internal const string SDC_XML_COLUMN = "column";

        /// <summary>
        /// define the SDC XML Class file attribute about column width
        /// </summary>
        internal const string SDC_XML_WIDTH = "width";

        /// <summary>
        /// define the SDC XML Class file attribute about minSize
        /// </summary>
        internal const string SDC_XML_MINSIZE = "minSize";

        /// <summary>
        /// define the SDC XML Class file attribute about startWidth
        /// </summary>
        internal const string SDC_XML_STARTWIDTH = "startWidth";

        #region SDCComponent Custom properties

        /// <summary>
        /// SDC Component custom property TmpMhzPath. IT defines the path for temporary Mhz file copy.
        /// </summary>
        internal const string sdcComponentCustomPropertyTmpMhzPath = "TmpMhzPath";

        /// <summary>
        /// SDC Component custom property MhzPath. It defines the path for the original Mhz file.
        /// </summary>
        internal const string sdcComponentCustomPropertyMhzPath = "MhzPath";

        /// <summary>
        /// SDC Component custom property TmpFolder. IT defines the path for the TmpFolder copy of Skin.
        /// </summary>
        internal const string sdcComponentCustomPropertyTmpPath = "TmpFolder";

        /// <summary>
        /// SDC Component custom property SkinRepoPath. IT defines the path for the Skin Repository system.
        /// </summary>
        internal const string sdcComponentCustomPropertySkinRepoPath = "SkinRepoFolder";

        /// <summary>
        /// SDC Component custom property SkinContentPath. IT defines the path for the Skin Content.
        /// </summary>
        internal const string sdcComponentCustomPropertySkinContentPath = "SkinContentFolder";

        /// <summary>
        /// SDC Component DebugMode custom property name.
        /// </summary>
        internal const string sdcComponentCustomPropertyDebugMode = "DebugMode";

        /// <summary>
        /// SDC Component MyDocument Folder custom property name.
        /// </summary>
        internal const string sdcComponentCustomPropertyDocumentFolder = "MyDocumentFolder";

        /// <summary>
        /// Brand
        /// </summary>
        internal const string sdcComponentCustomPropertyBrand = "Brand";

        #endregion SDCComponent Custom properties

        #endregion Constants
    }
}
