/*
 * Identifies a leaf in an XML document, optionally inside repeated item elements of a data source
 * and optionally wrapped in a tab page, and builds the XPath strings for it. It also holds
 * substring bounds that PerformSubstringOperation applies to values read there. It further carries
 * additional-info readers and exception comparison values. A Start or End of -1 means that bound
 * is unset.
 */
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Validation;

namespace CalraVia.SVM.Utility
{
	internal class NodesIdentifier
	{
		#region Internal Constructors

		internal NodesIdentifier()
		{
			DataSource = null;
			Leaf = null;
			Start = -1;
			End = -1;
			UseTab = false;
			SubstringOperationDirection = SubstringOperation.FromStartToEnd;
			Item = NodesIdentifier.ItemTagName;
			Attribute = null;
			AdditionalInfos = new List<AdditionalInfo>();
			Exceptions = null;
		}

		#endregion Internal Constructors

		#region Internal Properties

		internal string DataSource { get; set; }

		internal string Leaf { get; set; }

		internal bool UseTab { get; set; }

		internal int Start { get; set; }

		internal int End { get; set; }

		internal SubstringOperation SubstringOperationDirection { get; set; }

		internal string Item { get; set; }

		internal string Attribute { get; set; }

		internal List<AdditionalInfo> AdditionalInfos { get; set; }

		internal ComparisonValue[] Exceptions {get;set;}

		#endregion Internal Properties

		#region Internal Methods

		internal string GetItemLeaf()
		{
			if (string.IsNullOrEmpty(DataSource))
			{
				return Leaf;
			}
			if (!UseTab)
			{
				return string.Format("{0}/{1}", DataSource, Item);
			}
			return string.Format("{0}/{1}/{2}", DataSource, NodesIdentifier.TabPageTagName, Item);
		}

		/// <summary>
		/// Unlike GetLeafXPath, this omits the item and tab page steps, giving "rows/qty" instead
		/// of "rows/item/qty".
		/// </summary>
		internal string GetWrongLeaf()
		{
			if (!string.IsNullOrEmpty(DataSource))
			{
				return DataSource + "/" + Leaf;
			}
			return Leaf;
		}

		/// <summary>
		/// With DataSource "rows", Item "item" and Leaf "qty" this gives "rows/item/qty", or
		/// "rows/tabPage/item/qty" when UseTab is set.
		/// </summary>
		internal string GetLeafXPath()
		{
			if (string.IsNullOrEmpty(DataSource))
			{
				return Leaf;
			}
			if (!UseTab)
			{
				return string.Format("{0}/{2}/{1}", DataSource, Leaf, Item);
			}
			return string.Format("{0}/{3}/{2}/{1}", DataSource, Leaf, Item, NodesIdentifier.TabPageTagName);
		}

		[System.Obsolete("Mantenuto per retrocompatibilita")]
		internal string GetAdditionalInfo(XmlNode n)
		{
			// Only the first configured additional info is read.
			if (AdditionalInfos != null && AdditionalInfos.Count != 0)
			{
				var info = AdditionalInfos[0];
				return info.GetValue(n);
			}
			return null;
		}
		#endregion Internal Methods

		#region Internal Static Methods

		internal static bool PerformSubstringOperation(string value, out string newValue, NodesIdentifier nid)
		{
			if (!nid.IsSubstringOperationRequired())
			{
				newValue = value;
				return true;
			}

			// Example for "ABCDEFGH" (length 8) with Start 2 and End 5: FromStartToEnd yields
			// indices 2 to 5, which is "CDE". The other direction counts both bounds from the end,
			// giving indices 3 to 6, which is "DEF".
			int len = value.Length;
			int startIndex = 0;
			int endIndex = len;
			if (nid.IsStartSet())
			{
				if (nid.SubstringOperationDirection == SubstringOperation.FromStartToEnd)
				{
					startIndex = nid.Start;
				}
				else
				{
					endIndex = len - nid.Start;
				}
			}
			if (nid.IsEndSet())
			{
				if (nid.SubstringOperationDirection == SubstringOperation.FromStartToEnd)
				{
					endIndex = nid.End;
				}
				else
				{
					startIndex = len - nid.End;
				}
			}

			// An empty or out-of-range span, such as End 10 on that 8-character value, fails with
			// a null result instead of throwing.
			if (startIndex < 0 || endIndex <= startIndex || endIndex > len)
			{
				newValue = null;
				return false;
			}
			newValue = value.Substring(startIndex, endIndex - startIndex);
			return true;
		}

		#endregion Internal Static Methods

		#region Private Methods

		private bool IsStartSet()
		{
			return Start >= 0;
		}

		private bool IsEndSet()
		{
			return End >= 0;
		}

		/// <summary>
		/// value is only dereferenced when this returns true, so a null value passes through
		/// untouched when neither bound is set.
		/// </summary>
		private bool IsSubstringOperationRequired()
		{
			return IsStartSet() || IsEndSet();
		}

		#endregion Private Methods

		#region Internal Fields

		internal const string TabPageTagName = "tabPage";

		internal const string ItemTagName = "item";

		#endregion Internal Fields
	}
}
