/*
 * Describes one layout column by order, type, id and width, where the width comes with a WidthType
 * that tells how to read it. The parameterless constructor marks the type and width type Unknown,
 * and the full constructor takes every value as given. The XML constructor reads the width and id
 * attributes and marks the column Normal.
 */
using System;
using System.Text;
using System.Xml;
using CalraVia.SDC.Utility;
using CalraVia.Core.Exceptions;
using CalraVia.SDC.Localization;

namespace CalraVia.SDC.Model
{
    internal class Column
    {
        #region Internal Properties

        internal int Order { get; set; }
        internal ColumnType Type { get; set; }
        internal int Id { get; set; }
        internal int Width { get; set; }
        internal WidthType WType { get; set; }

        #endregion

        #region Constructors

        internal Column()
        {
            Width = 0;
            Id = 0;
            Order = 0;
            Type = ColumnType.Unknown;
            WType = WidthType.Unknown;
        }
        internal Column(ColumnType type, int id, int width, WidthType widthType, int order)
        {
            Type = type;
            Id = id;
            Width = width;
            WType = widthType;
            Order = order;
        }

        internal Column(XmlNode node, int order)
        {
            try
            {
                string widthValue = node.Attributes["width"].Value;

                int colWidth;
                // GetWidthAndType splits the width attribute text into its number and its width
                // type.
                WType = SDCUtility.GetWidthAndType(widthValue, out colWidth);

                this.Width = colWidth;
                this.Id = int.Parse(node.Attributes["id"].Value);
                this.Type = ColumnType.Normal;
                this.Order = order;

            }
            catch
            {
                // Any failure, such as a missing attribute or a non-integer id, becomes a
                // BTException quoting the node's full XML.
                throw new BTException(string.Format(Localize.GetString("err.xml.columnNotCorrect"), node.OuterXml));
            }

        }

        #endregion
    }
}
