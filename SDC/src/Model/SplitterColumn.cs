/*
 * Extends Column with a two-panel splitter in which each panel has an id, a minimum size, a start
 * size and a width type. Both constructors set the column type to Splitter, so a type passed to
 * the explicit constructor is discarded; that constructor also sets both panel width types to
 * Percentage. The XML constructor reads the column width, then the panel1 and panel2 child
 * elements with their id, startWidth and minSize attributes. It keeps the width type of startWidth
 * but only the number of minSize. It reads no id, so Id keeps the base default of 0, and parse
 * errors propagate as thrown instead of being wrapped in a BTException.
 */
using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Utility;
using CalraVia.SDC.Localization;

namespace CalraVia.SDC.Model
{
    internal class SplitterColumn : Column
    {
        /// <summary>
        /// Child element names, looked up relative to the splitter node.
        /// </summary>
        const string SDC_XML_PANEL1 = "panel1";
        const string SDC_XML_PANEL2 = "panel2";

        #region Properties

        internal int Panel1Id { get; set; }
        internal int Panel2Id { get; set; }
        internal int Panel1MinSize { get; set; }
        internal int Panel2MinSize { get; set; }
        internal int Panel1StartSize { get; set; }
        internal int Panel2StartSize { get; set; }
        internal WidthType Panel1WidthType { get; set; }
        internal WidthType Panel2WidthType { get; set; }

        #endregion

        #region Constructor

        internal SplitterColumn(ColumnType type,
                                int id,
                                int width,
                                WidthType widthType,
                                int order,
                                int panel1Id,
                                int panel2Id,
                                int panel1MinSize,
                                int panel2MinSize,
                                int panel1StartSize,
                                int panel2StartSize)
            : base(type,id,width,widthType,order)
        {
            this.Panel1WidthType = WidthType.Percentage;
            this.Panel2WidthType = WidthType.Percentage;
			
            // Overrides whatever type the base constructor stored.
            this.Type = ColumnType.Splitter;
            this.Panel1MinSize = panel1MinSize;
            this.Panel2MinSize = panel2MinSize;
            this.Panel1Id = panel1Id;
            this.Panel2Id = panel2Id;
            this.Panel1StartSize = panel1StartSize;
            this.Panel2StartSize = panel2StartSize;
        }

        /// <summary>
        /// The parameterless base constructor runs first, so every Column field starts at its
        /// Unknown or zero default before the XML values overwrite it.
        /// </summary>
        internal SplitterColumn(XmlNode node, int order)
        {
            this.Type = ColumnType.Splitter;
            this.Order = order;

            string widthValue = node.Attributes["width"].Value;

            int colWidth;
            WType = SDCUtility.GetWidthAndType(widthValue, out colWidth);
            Width = colWidth;

            XmlNode panel1Node = node.SelectSingleNode(SDC_XML_PANEL1);
            Panel1Id = int.Parse(panel1Node.Attributes["id"].Value);

            int startTemp;
            Panel1WidthType = SDCUtility.GetWidthAndType(panel1Node.Attributes["startWidth"].Value, out startTemp);
            Panel1StartSize = startTemp;

            int temp;
            // Only the numeric part is kept; the width type returned for minSize is discarded.
            SDCUtility.GetWidthAndType(panel1Node.Attributes["minSize"].Value, out temp);
            Panel1MinSize = temp;

            XmlNode panel2Node = node.SelectSingleNode(SDC_XML_PANEL2);
            Panel2Id = int.Parse(panel2Node.Attributes["id"].Value);

            Panel2WidthType = SDCUtility.GetWidthAndType(panel2Node.Attributes["startWidth"].Value, out startTemp);
            Panel2StartSize = startTemp;

            SDCUtility.GetWidthAndType(panel2Node.Attributes["minSize"].Value, out temp);
            Panel2MinSize = temp;
        }
    }
        #endregion
}
