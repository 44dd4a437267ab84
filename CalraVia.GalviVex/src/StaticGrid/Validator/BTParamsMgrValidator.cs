/*
 * Validates a parameter value in stages, and the first failing stage decides the result. A null
 * value fails, and a blank value passes only for a non-mandatory parameter. Any other value must
 * pass the type check and then the regular expression check from ValidatorManager, and the failing
 * check's text goes into Message.
 */
using System;
using VisualHint.SmartPropertyGrid;
using CalraVia.GalviVex.Gui.StaticGrid.PropGrid;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.StaticGrid.Validator
{
	/// <summary>
	/// Description of BTParamsMgrValidator.
	/// </summary>
	class BTParamsMgrValidator : PropertyValidatorBase
	{
		PGParametersManager pg;
		PropertyEnumerator pEnum;
		Parameter par;
		
		public BTParamsMgrValidator(PGParametersManager pg, PropertyEnumerator pEnum, Parameter par)
		{
			this.pg = pg;
			this.pEnum = pEnum;
			this.par = par;
		}
		
		public override bool Check(object value, bool modify)
		{
			string message = "";
			
			// value = null
			if (value == null) {
				Console.WriteLine("[TextValidator][Check] value=null!");
				return false;
			}
			
			// value is empty
			if (value.ToString().Trim().Equals("") && !par.Mandatory) {
				// A blank value on a mandatory parameter does not stop here and goes on to the
				// type and pattern checks.
				return true;
			}

			// check type
			if (!ValidatorManager.CheckType(par, value, out message)) {
				Message = message;
				return false;
			}
			
			
			// check regExp
			if (!ValidatorManager.CheckRegExp(par, value, out message)) {
				Message = message;
				return false;
			}
			
			// Checks passed!
			return true;
		}
	}
}
