using System;
using CalraVia.Core.Validation;

namespace CalraVia.SVM.Utility
{
	/// <summary>
	/// Describes how to compare two values.
	/// </summary>
	internal class ComparisonValue
	{
		#region Internal Constructors

		/// <summary>
		/// Creates a new instance of the <see cref="ComparisonValue"/> class.
		/// </summary>
		internal ComparisonValue(string value, ComparisonValueType type)
		{
			Value = value;
			Type = type;
		}

		#endregion Internal Constructors

		#region Internal Properties

		internal string Value { get; set; }

		internal ComparisonValueType Type { get; set; }

		#endregion Internal Properties

		#region Internal Methods

		/// <summary>
		/// Checks that the <paramref name="value"/> fullfill the compare rule of the current instance.
		/// </summary>
		/// <param name="value">The value to be checked.</param>
		/// <returns>True if the <paramref name="value"/> fullfill the instance comparer rule, false otherwise.</returns>
		internal bool CompareValue(string value)
		{
			if (value == null)
			{
				return false;
			}
			switch (Type)
			{
				case ComparisonValueType.Value:
					return value.Equals(Value);

				case ComparisonValueType.RegularExpression:
					return Validator.CheckRegex(value, Value);
			}
			return false;
		}

		internal static bool CheckAll(ComparisonValue[] comparisonValues, string value)
		{
			for (int i = 0; i < comparisonValues.Length; i++)
			{
				if (comparisonValues[i].CompareValue(value))
				{
					return true;
				}
			}
			return false;
		}

		#endregion Internal Methods
	}
}
