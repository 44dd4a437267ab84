/*
 * Carries the id, value and XPath of each value read from a document, with helpers to filter such
 * lists by id and to compare two lists by value. DynamicValidationInfosComparer makes LINQ set
 * operations treat entries with equal Value as the same. XmlValueWithAdditionalInfos pairs one
 * value with named extra values.
 */
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.SVM.Utility
{
	internal class DynamicValidationInfosComparer : IEqualityComparer<DynamicValidationInfos>
	{
		#region Public Methods

		public bool Equals(DynamicValidationInfos x, DynamicValidationInfos y)
		{
			return x.Value.Equals(y.Value);
		}

		/// <summary>
		/// Every entry gets the hash of this comparer instance, so all entries land together and
		/// Equals on Value decides each pair.
		/// </summary>
		public int GetHashCode(DynamicValidationInfos obj)
		{
			return base.GetHashCode();
		}

		#endregion Public Methods
	}

	internal class DynamicValidationInfos
	{
		#region Internal Constructors

		internal DynamicValidationInfos(string id, string value)
		{
			Id = id;
			Value = value;
		}

		internal DynamicValidationInfos(string id, string value, string xpath)
		{
			Id = id;
			Value = value;
			XPath = xpath;
		}

		#endregion Internal Constructors

		#region Internal Properties

		internal string Id { get; set; }

		internal string Value { get; set; }

		internal string XPath { get; set; }

		#endregion Internal Properties

		#region Internal Methods

		internal static List<DynamicValidationInfos> GetValidationInfoById(string id, List<DynamicValidationInfos> infos)
		{
			// A null id returns the given list itself, not a filtered copy.
			if (id == null)
			{
				return infos;
			}

			var q = from ntt in infos
					where id.Equals(ntt.Id)
					select ntt;

			return q.ToList();
		}

		internal static DynamicValidationInfos GetSingleValidationInfoById(string id, List<DynamicValidationInfos> infos)
		{
			if (infos == null)
			{
				return null;
			}

			// With a null id, an entry is returned only when the list has exactly one. With an id,
			// exactly one entry must carry it, so duplicates give null.
			if (id == null)
			{
				if (infos.Count == 1)
				{
					return infos[0];
				}
				return null;
			}

			var q = from ntt in infos
					where id.Equals(ntt.Id)
					select ntt;

			var list = q.ToList();

			if (list == null || list.Count != 1)
			{
				return null;
			}

			return list[0];
		}

		internal static List<DynamicValidationInfos> CompareList(List<DynamicValidationInfos> reference, List<DynamicValidationInfos> values, bool except)
		{
			List<DynamicValidationInfos> result;
			var comparer = new DynamicValidationInfosComparer();
			// Except keeps the entries of values whose Value is absent from reference, and
			// Intersect keeps those present. Both also collapse entries with equal Value into one.
			if (except)
			{
				var a = values.Except(reference, comparer).ToList();
				result = a;
			}
			else
			{
				var a = values.Intersect(reference, comparer).ToList();
				result = a;
			}
			return result;
		}

		#endregion Internal Methods
	}

	public class XmlValueWithAdditionalInfos
	{
		#region Public Constructors

		public XmlValueWithAdditionalInfos(string value)
		{
			_value = value;
			_dictAdditionalInfos = new Dictionary<string, string>();
		}

		#endregion Public Constructors

		#region Public Methods

		/// <summary>
		/// Dictionary.Add throws when the key is already present, and GetAdditionalValue likewise
		/// throws for an unknown key.
		/// </summary>
		public void AddAdditionalInfo(string key, string value)
		{
			_dictAdditionalInfos.Add(key, value);
		}

		public string GetValue()
		{
			return _value;
		}
		
		public string GetAdditionalValue(string key)
		{
			return _dictAdditionalInfos[key];
		}

		#endregion Public Methods

		private readonly string _value;
		private readonly Dictionary<string, string> _dictAdditionalInfos;
	}
}
