/*
 * Describes a value computed from other parameters: an operator, prefix and suffix text, a
 * concatenation string and the ids of the parameters that are combined. GetListOfOperators
 * resolves those ids to their current values in the model. ConvertOperatorType maps configuration
 * text onto the operator enum.
 */
using System;
using System.Collections.Generic;
using CalraVia.GalviVex.Localization;
using CalraVia.Core.Exceptions;

namespace CalraVia.GalviVex.Model
{
    internal class ComputedInfo
    {
        #region Properties
        internal ComputedOperatorType ComputedOperator { get; set; }

        internal string Prefix { get; set; }

        internal string Suffix { get; set; }

        internal string ConcatenationString { get; set; }

        /// <summary>
        /// Null until set; GetListOfOperators needs it to hold parameter ids.
        /// </summary>
        internal string[] Parameters { get; set; }
        #endregion

        #region Utility
        /// <summary>
        /// Returns the values in the same order as Parameters, one for each id.
        /// </summary>
        internal List<string> GetListOfOperators(Entities model)
        {
            List<string> retValue = new List<string>();
            foreach (var entry in this.Parameters)
            {
                retValue.Add(model.GetParameter(entry).Value);
            }
            return retValue;
        }
        #endregion
      
        internal ComputedInfo()
        {
            ComputedOperator = ComputedOperatorType.unknown;
            Prefix = string.Empty;
            Suffix = string.Empty;
            ConcatenationString = string.Empty;
            Parameters = null;
        }


        internal static ComputedOperatorType ConvertOperatorType(string type)
        {
            ComputedOperatorType retValue;
            try
            {
                // Matching ignores case and surrounding spaces, so " CONCAT " gives concat; a null
                // type throws inside the try and gives unknown.
                switch (type.ToLower().Trim())
                {
                    case "concat":
                        retValue = ComputedOperatorType.concat;
                        break;
                    case "+":
                        retValue = ComputedOperatorType.sum;
                        break;
                    case "-":
                        retValue = ComputedOperatorType.diff;
                        break;
                    default:
                        retValue = ComputedOperatorType.unknown;
                        break;
                }
            }
            catch (Exception)
            {
                retValue = ComputedOperatorType.unknown;
            }
            return retValue;
        }

    }
}
