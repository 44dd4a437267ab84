/*
 * Holds one control condition read from configuration and evaluates it against a list of leaf
 * values. Mode, Operator and Compare are upper-cased when set, and Value is the expected value.
 * IsControlCondition picks which values to test and how to combine the results. CompareValue
 * compares a single value numerically when both sides are integers and as text otherwise.
 */
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Utility
{
	internal class ControlNode
	{
		#region Internal Constructors

		internal ControlNode()
		{
			Item = "item";
			Mode = ControlNode.Mode_Single;
		}

		#endregion Internal Constructors

		#region Internal Properties

		internal string DataSource { get; set; }

		internal string Leaf { get; set; }

		internal string Item { get; set; }

		internal string Attribute { get; set; }

		private string _mode;
		
		/// <summary>
		/// Upper-casing on set lets the evaluation code compare against upper-case constants; null
		/// is stored as is.
		/// </summary>
		internal string Mode
		{
			get { return _mode; }
			set
			{
				if (value == null)
				{
					_mode = value;
					return;
				}
				_mode = value.ToUpper();
			}
		}

		private string _operator;

		internal string Operator
		{
			get { return _operator; }
			set
			{
				if (value == null)
				{
					_operator = value;
					return;
				}
				_operator = value.ToUpper();
			}
		}

		private string _compare;

		internal string Compare
		{
			get { return _compare; }
			set
			{
				if (value == null)
				{
					_compare = value;
					return;
				}
				_compare = value.ToUpper();
			}
		}

		internal string Value { get; set; }

		#endregion Internal Properties


		private const string Mode_Single = "SINGLE";
		private const string Mode_All = "ALL";
		private const string Operator_And = "AND";
		private const string Operator_Or = "OR";
		private const string Compare_Equal = "EQUALS";
		private const string Compare_NotEqual = "DIFFERS";
		private const string Compare_Greater = "MAJOR";
		private const string Compare_Less = "MINOR";
		private const string Compare_GreaterOrEqual = "MAJOREQUALS";
		private const string Compare_LessOrEqual = "MINOREQUALS";
			
		#region Internal Methods

		/// <summary>
		/// With a DataSource the path points at its item elements, so DataSource "rows" gives
		/// "rows/item"; otherwise Leaf alone is returned.
		/// </summary>
		internal string GetItemLeaf()
		{
			if (string.IsNullOrEmpty(DataSource))
			{
				return Leaf;
			}
			return string.Format("{0}/{1}", DataSource, Item);
		}

		internal bool IsControlCondition(List<string> values)
		{
			if (values == null || values.Count <= 0)
			{
				return false;
			}

			// In SINGLE mode only the first value is tested and the others are ignored. Mode must
			// not be null here.
			if (Mode.Equals(ControlNode.Mode_Single))
			{
				return CompareValue(values[0]);
			}

			// In other modes, AND fails at the first non-matching value and OR succeeds at the
			// first matching one. Operator must be set, and any other operator text yields false.
			foreach (var val in values)
			{
				if (Operator.Equals(ControlNode.Operator_And))
				{
					if (!CompareValue(val))
					{
						return false;
					}
				}
				if (Operator.Equals(ControlNode.Operator_Or))
				{
					if (CompareValue(val))
					{
						return true;
					}
				}
			}
			if (Operator.Equals(ControlNode.Operator_And))
			{
				return true;
			}
			return false;
		}

		#endregion Internal Methods

		#region Private Methods

		/// <summary>
		/// Example: actual "007" and Value "7" with EQUALS compare as numbers and match. "abc" with
		/// MAJOR has no numeric form and raises a BTException, since only EQUALS and DIFFERS work
		/// on text.
		/// </summary>
		private bool CompareValue(string actualValue)
		{
			int actualVal;
			bool actualIsNumber = int.TryParse(actualValue, out actualVal);
			int expectedVal;
			bool expectedIsNumber = int.TryParse(Value, out expectedVal);
			if (actualIsNumber && expectedIsNumber)
			{
				switch (Compare.ToUpper())
				{
					case ControlNode.Compare_Equal:
						return actualVal == expectedVal;

					case ControlNode.Compare_NotEqual:
						return actualVal != expectedVal;

					case ControlNode.Compare_Greater:
						return actualVal > expectedVal;

					case ControlNode.Compare_GreaterOrEqual:
						return actualVal >= expectedVal;

					case ControlNode.Compare_Less:
						return actualVal < expectedVal;

					case ControlNode.Compare_LessOrEqual:
						return actualVal <= expectedVal;

					default:
						throw new BTException(Localize.GetString("err.CompareOperatorNotValid", Compare));
				}
			}

			switch (Compare.ToUpper())
			{
				case ControlNode.Compare_Equal:
					// Null and empty are treated as the same, so two empty sides count as equal,
					// and an empty actual against a non-empty Value differs.
					if (string.IsNullOrEmpty(actualValue) && string.IsNullOrEmpty(Value))
					{
						return true;
					}
					if (string.IsNullOrEmpty(actualValue) && !string.IsNullOrEmpty(Value))
					{
						return false;
					}
					return actualValue.Equals(Value);

				case ControlNode.Compare_NotEqual:
					if (string.IsNullOrEmpty(actualValue) && string.IsNullOrEmpty(Value))
					{
						return false;
					}
					if (string.IsNullOrEmpty(actualValue) && !string.IsNullOrEmpty(Value))
					{
						return true;
					}
					return !actualValue.Equals(Value);
			}
			throw new BTException(Localize.GetString("err.CompareOperatorNotValid", Compare));
		}

		#endregion Private Methods
	}
}
