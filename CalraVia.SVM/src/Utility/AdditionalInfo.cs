/*
 * Describes where an extra value sits on an XML node, either as a named attribute or as a named
 * subnode, and reads it. The parameterless constructor targets the id attribute. TypeParser turns
 * configuration text into the kind, and GetValue reads the value from a node.
 */
using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Utility
{
	internal class AdditionalInfo
	{
		#region Internal Constructors

		internal AdditionalInfo()
		{
			InfoType = AdditionalInfoType.Attribute;
			ElementName = _id;
		}

		internal AdditionalInfo(AdditionalInfoType infoType, string elementName)
		{
			InfoType = infoType;
			ElementName = elementName;
		}

		#endregion Internal Constructors

		#region Internal Properties

		internal AdditionalInfoType InfoType { get; set; }

		internal string ElementName { get; set; }

		#endregion Internal Properties


		private const string _attribute = "attribute";
		private const string _subnode = "subnode";
		private const string _id = "id";

		#region Internal Methods

		internal static AdditionalInfoType TypeParser(string s)
		{
			// Input is trimmed and lowercased, so " SubNode " is accepted. s must not be null, and
			// unknown text raises a localized BTException.
			switch (s.ToLower().Trim())
			{
				case _attribute:
					return AdditionalInfoType.Attribute;

				case _subnode:
					return AdditionalInfoType.SubNode;
			}
			throw new BTException(Localize.GetString("err.AdditionalInfoTypeNotValid", s));
		}

		internal string GetValue(XmlNode n)
		{
			if (n == null)
			{
				return null;
			}
			try
			{
				switch (InfoType)
				{
					case AdditionalInfoType.Attribute:
						XmlAttribute xa = n.Attributes[ElementName];
						if (xa == null)
						{
							return null;
						}
						return xa.Value;

					case AdditionalInfoType.SubNode:
						XmlNode xn = n.SelectSingleNode(ElementName);
						if (xn == null)
						{
							return null;
						}
						// InnerXml keeps any child markup of the subnode rather than only its
						// text.
						return xn.InnerXml;

					default:
						return null;
				}
			}
			catch
			{
				return null;
			}
		}

		#endregion Internal Methods
	}
}
