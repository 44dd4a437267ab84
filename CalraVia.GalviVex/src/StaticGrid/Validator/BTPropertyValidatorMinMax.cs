/*
 * Range validator that parses the value's text as an int and compares it with Min and Max.
 * Out-of-range values fail and, when modify is true, are clamped to the nearest bound. Min and Max
 * must be boxed ints for the CompareTo calls to work.
 */
using System;
using System.ComponentModel;
using VisualHint.SmartPropertyGrid;


namespace CalraVia.GalviVex.StaticGrid.Validator
{
	internal class BTPropertyValidatorMinMax : PropertyValidatorMinMax
	{
		#region FIELDS
		TypeConverter _typeConverter;
		Model.Parameter _par;
		Property _property;
		#endregion
		
		public BTPropertyValidatorMinMax(IComparable min, IComparable max, TypeConverter typeConverter, Model.Parameter par, Property ownerProperty) : base(min, max)
		{
			this._typeConverter = typeConverter;
			this._par = par;
			this._property = ownerProperty;
		}
		
		public override bool Check(object value, bool modify)
		{
			// A null value passes because the property may be left empty.
			if (value == null)
				return true; // The property can be left empty
			
			if (Enumerator == null)
				throw new NullReferenceException("The constructor of the validator should have been passed an enumerator on the corresponding property.");
			
			
			// Convert the value to type int
			IComparable valueToCheck = (IComparable)value;
			System.Console.WriteLine("[BTPropertyValidatorMinMax][Check] valueToCheck = {0}", valueToCheck);
			// Parsing goes through the text, so "12" becomes 12 while text such as "abc" throws
			// FormatException.
			valueToCheck = (IComparable)Int32.Parse(valueToCheck.ToString());

			bool ok = true;
			// Example with Min 0 and Max 100: the value 150 compares as 1 against Max, so with
			// modify set it is stored as 100 and the message reads "150 is not contained between 0
			// and 100."
			if (valueToCheck.CompareTo(Min) == -1)
			{
				if (modify) Enumerator.Property.Value.SetValue(Min);
				ok = false;
			}
			else if (valueToCheck.CompareTo(Max) == 1)
			{
				if (modify) Enumerator.Property.Value.SetValue(Max);
				ok = false;
			}
			
			// Error message
			if (!ok) {
				Message = valueToCheck + " is not contained between " + Min + " and " + Max + ".";
			} else {
				// A passing value clears any message left from an earlier failed check.
				Message = "";
			}

			return ok;
		}
	}
}
