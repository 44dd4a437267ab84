/*
 * Collects the XML attribute and element names that SVM code reads for leaf, bound, count, master
 * and slave leaf, and data-source settings, plus a name for a dummy root element. As const fields,
 * their values are compiled into each place that uses them.
 */
namespace CalraVia.SVM.Utility
{
    internal class SVMConstants
    {
        #region Fields

        internal const string SVM_XML_LEAF = "leaf";
        internal const string SvmXmlLowerBound = "lower";
        internal const string SvmXmlUpperBound = "upper";
        internal const string SVM_XML_COUNT = "count";
        internal const string SvmXmlMasterleaf = "masterLeaf";
        internal const string SvmXmlSlaveLeaf = "slaveLeaf";
        internal const string SVM_XML_LOWERBOUNDLEAF = "masterLeafLowerBound";
        internal const string SVM_XML_UPPERBOUNDLEAF = "masterLeafUpperBound";
        internal const string SVM_XML_USEDATASOURCE = "useDataSource";
        internal const string SVM_XML_LOWERBOUNDLEAFADDENDUM = "masterLeafLowerBoundAddendum";
        internal const string SVM_XML_UPPERBOUNDLEAFADDENDUM = "masterLeafUpperBoundAddendum";
        internal const string SvmXmlMasterLeafValue = "masterLeafValue";
        internal const string SvmXmlSlaveLeafValue = "slaveLeafValue";
        internal const string Value = "value";

        internal const string DummyRoot = "myDummyRoot";

        #endregion
    }
}
