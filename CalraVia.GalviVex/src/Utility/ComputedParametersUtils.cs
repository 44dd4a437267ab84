/*
 * Computes the values of a model's computed parameters and writes each result into Parameter.Value
 * as a string. For each parameter, the operand strings come from its ComputedInfo evaluated
 * against the model. The operator then joins the operands, adds them, or subtracts them.
 * Parameters are processed one at a time, in the order GetComputedParameters returns them.
 */
namespace CalraVia.GalviVex.Utility
{
    using CalraVia.GalviVex.Model;
    using System;
    using System.Collections.Generic;

    internal static class ComputedParametersUtils
    {
        internal static void FillComputedParameters(Entities model)
        {
            List<Parameter> computedParameters = model.GetComputedParameters();
            computedParameters.ForEach(delegate(Parameter p)
            {
                p.Value = CalculateValueOfComputedParamter(p, model);
            });
        }

        private static string CalculateValueOfComputedParamter(Parameter p, Entities model)
        {
            int num3;
            bool flag;
            int num5;
            // Any operator other than concat, sum and diff falls through to the final return of
            // null, so that parameter's Value becomes null.
            switch (p.ComputedInfo.ComputedOperator)
            {
                case ComputedOperatorType.concat:
                    {
                        string str = string.Empty;
                        foreach (string str2 in p.ComputedInfo.GetListOfOperators(model))
                        {
                            // An empty running result means no separator is written yet. So
                            // leading empty operands are absorbed: "", "a", "b" with "-" gives
                            // "a-b", while "a", "", "b" gives "a--b".
                            if (str.Equals(string.Empty))
                            {
                                str = str2;
                            }
                            else
                            {
                                str = string.Format("{0}{1}{2}", str, p.ComputedInfo.ConcatenationString, str2);
                            }
                        }
                        // Prefix and Suffix wrap the whole joined text. For example, "[" and "]"
                        // around "a-b" give "[a-b]".
                        return string.Format("{0}{1}{2}", p.ComputedInfo.Prefix, str, p.ComputedInfo.Suffix);
                    }
                case ComputedOperatorType.sum:
                    {
                        int num = 0;
                        foreach (string str3 in p.ComputedInfo.GetListOfOperators(model))
                        {
                            // Operands that are not integers are skipped without error. For
                            // example, "2", "x", "5" sum to 7, and an empty operand list gives
                            // "0".
                            if (int.TryParse(str3, out num3))
                            {
                                num += num3;
                            }
                        }
                        return num.ToString();
                    }
                case ComputedOperatorType.diff:
                    {
                        int num4 = 0;
                        flag = true;
                        foreach (string str4 in p.ComputedInfo.GetListOfOperators(model))
                        {
                            if (int.TryParse(str4, out num5))
                            {
                                // The first operand that parses becomes the starting value, and
                                // each later one is subtracted. For example, "10", "x", "3", "2"
                                // gives 5, and a single "4" gives 4.
                                if (flag)
                                {
                                    num4 += num5;
                                    flag = false;
                                }
                                else
                                {
                                    num4 -= num5;
                                }
                            }
                        }
                        return num4.ToString();
                    }
            }
            return null;
        }
    }
}
