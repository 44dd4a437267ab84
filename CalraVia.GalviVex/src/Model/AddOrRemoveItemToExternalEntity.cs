/*
 * Parses the external entity references used by the linked-column actions. An ExternalEntity
 * element gives an entity id and holds ColumnsLinked children, each of which pairs an internal
 * column with an external one. Parsing is lenient: an element that does not match returns false,
 * and its child is skipped by the caller. Both structs clone into separate list instances.
 */
using System;
using System.Xml;
using System.Collections.Generic;
using CalraVia.GalviVex.Localization;
using CalraVia.Core.Exceptions;

namespace CalraVia.GalviVex.Model
{
	internal struct ExternalEntity
	{
		internal string EntityId { get; set; } 
		internal List<LinkedColumn> LinkedColumns { get; set; }

		/// <summary>
		/// Returns false and leaves a default value (null id and list) unless the node is an
		/// element named exactly ExternalEntity, compared case-sensitively, with an id attribute.
		/// </summary>
		internal static bool ParseExternalEntity(XmlNode node, out ExternalEntity externalEntity)
		{
			externalEntity = new ExternalEntity();

			if (node == null ||
				node.NodeType != XmlNodeType.Element ||
				node.Name == null ||
				!node.Name.Equals("ExternalEntity"))
			{
				return false;
			}

			XmlAttribute idAttribute = node.Attributes["id"];
			if (idAttribute == null)
			{
				return false;
			}

			externalEntity.EntityId = idAttribute.Value;

			externalEntity.LinkedColumns = new List<LinkedColumn>();
			XmlNodeList childNodes = node.ChildNodes;
			// Whitespace, comments and malformed ColumnsLinked children fail ParseLinkedColumn and
			// are skipped without error.
			for (int i = 0, n = childNodes.Count; i < n; i++)
			{
				LinkedColumn linkedColumn;
				if (LinkedColumn.ParseLinkedColumn(childNodes[i], out linkedColumn))
				{
					externalEntity.LinkedColumns.Add(linkedColumn);
				}
			}

			return true;
		}
		/// <summary>
		/// Builds a new list so the clone does not share this entity's list; LinkedColumns must not
		/// be null.
		/// </summary>
		internal ExternalEntity Clone()
		{
			ExternalEntity retValue = new ExternalEntity();
			retValue.EntityId = this.EntityId;
			retValue.LinkedColumns = new List<LinkedColumn>();
			foreach (var entry in this.LinkedColumns)
			{
				retValue.LinkedColumns.Add(entry.Clone());
			}
			return retValue;
		}
	}

	internal struct LinkedColumn
	{
		internal string Internal { get; set; }
		internal string External { get; set; }

        /// <summary>
        /// Both the internal and the external attribute are required; if either is missing, the
        /// column is rejected.
        /// </summary>
        internal static bool ParseLinkedColumn(XmlNode node, out LinkedColumn linkedColumn)
        {
            linkedColumn = new LinkedColumn();

			if (node == null ||
				node.NodeType != XmlNodeType.Element ||
				node.Name == null ||
				!node.Name.Equals("ColumnsLinked"))
			{
				return false;
			}

			XmlAttribute internalAttribute = node.Attributes["internal"];
			XmlAttribute externalAttribute = node.Attributes["external"];
			if (internalAttribute == null || externalAttribute == null)
			{
				return false;
			}

            linkedColumn.External = externalAttribute.Value;
            linkedColumn.Internal = internalAttribute.Value;

			return true;
		}
		internal LinkedColumn Clone()
		{
			LinkedColumn retValue = new LinkedColumn()
			{
				External = this.External,
				Internal = this.Internal
			};
			return retValue;
		}
	}
}
