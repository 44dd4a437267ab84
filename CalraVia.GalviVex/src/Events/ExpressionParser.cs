/*
 * Turns an event's target text into a value string. Text fully wrapped in "[...]" is a reference,
 * and its raw Value is returned from a parameter or, when a grid entity id is given, from a cell
 * of that grid entity. Text holding a "{...}" part has that part evaluated as arithmetic over
 * numbers and "[...]" references, and the result is put in place of the braces. Any other text is
 * returned unchanged.
 */
namespace CalraVia.GalviVex.Events
{
    using System;
    using CalraVia.GalviVex.Localization;
    using CalraVia.GalviVex.Model;
    using CalraVia.Core.Exceptions;

    internal static class ExpressionParser
    {
        private const string _openedBracket = "[";
        private const string _closedBracket = "]";

        private const string _openedBrace = "{";
        private const string _closedBrace = "}";

        private static readonly string[] _allowedOperations = new string[] { "+", "-", "/", "*" };

        /// <summary>
        /// entityId selects grid-cell lookups. entityModelId is the grid entity type id used with
        /// it.
        /// </summary>
        internal static string EvaluateExpression(Entities model, string expression, string entityId, string entityModelId)
        {
            var isGridEntity = !string.IsNullOrEmpty(entityId);

            string modelEntityId;
            if (IsExpressionASingleModelEntity(expression, out modelEntityId))
            {
                if (isGridEntity)
                {
                    // The referenced value is returned as raw text, without numeric parsing.
                    GridEntity gridEntity = model.GetGridEntity(entityModelId, int.Parse(entityId));
                    return gridEntity.GetGridCellEntityByKey(modelEntityId).Value;
                }
                else
                    return model.GetParameter(modelEntityId).Value;
            }

            // Text without both braces is a literal and is returned as given.
            if (!IsAnExpression(expression)) return expression;

            int openedPos = expression.IndexOf(_openedBrace);
            int closedPos = expression.IndexOf(_closedBrace);

            // Takes the text between the first "{" and the first "}". For "Total {[p1]*2}" with p1
            // = 3, exp is "[p1]*2", codeToPlot becomes "Total {0}", and the result is "Total 6".
            string exp = expression.Substring(openedPos + 1, closedPos - openedPos - 1);

            string codeToPlot = expression.Replace(exp, "0");
            float value = EvalExpressionRecursive(model, exp, entityId, entityModelId);

            return string.Format(codeToPlot, value.ToString());
        }

        private static bool IsExpressionASingleModelEntity(string expression, out string modelEntityId)
        {
            modelEntityId = null;
            if (string.IsNullOrEmpty(expression))
                return false;

            // The test looks only at the first and last characters, so the brackets are then
            // stripped from the whole text to give the id.
            var isExpressionASingleModelEntity = expression.StartsWith(_openedBracket) && expression.EndsWith(_closedBracket);
            if (isExpressionASingleModelEntity)
                modelEntityId = expression.Replace(_openedBracket, string.Empty).Replace(_closedBracket, string.Empty);

            return isExpressionASingleModelEntity;
        }

        private static bool IsAnExpression(string expression)
        {
            if (string.IsNullOrEmpty(expression))
                return false;

            return expression.Contains(_openedBrace) && expression.Contains(_closedBrace);
        }

        /// <summary>
        /// Evaluates without parentheses by splitting at the last "+" or "-", or at the last "*" or
        /// "/" when neither is present. This makes + and - left-associative and binds * and /
        /// tighter. For example, "2*3+4" becomes (2*3)+4 = 10, and "8-2-1" becomes (8-2)-1 = 5.
        /// </summary>
        private static float EvalExpressionRecursive(Entities model, string expression, string entityId, string entityType)
        {
            // The split is used only to count operands; a single operand ends the recursion.
            string[] occurrencesFound = expression.Split(_allowedOperations, StringSplitOptions.RemoveEmptyEntries);

            //base case
            if (occurrencesFound.Length == 1)
                return GetSingleValue(model, occurrencesFound[0], entityId, entityType);

            int operationPos = expression.LastIndexOfAny(new[] { '+', '-' });
            if (operationPos < 0)
                operationPos = expression.LastIndexOfAny(new[] { '*', '/' });

            string elementOccurrence = expression.Substring(0, operationPos);
            float firstArgumentValue = EvalExpressionRecursive(model, elementOccurrence, entityId, entityType);

            string operation = expression.Substring(operationPos, 1);
            string nextPartOfExpressionToEval = expression.Substring(operationPos + 1);

            switch (operation)
            {
                case "-":
                    return firstArgumentValue - EvalExpressionRecursive(model, nextPartOfExpressionToEval, entityId, entityType);

                case "+":
                    return firstArgumentValue + EvalExpressionRecursive(model, nextPartOfExpressionToEval, entityId, entityType);

                case "*":
                    return firstArgumentValue * EvalExpressionRecursive(model, nextPartOfExpressionToEval, entityId, entityType);

                case "/":
                    return firstArgumentValue / EvalExpressionRecursive(model, nextPartOfExpressionToEval, entityId, entityType);
            }

            throw new BTException("The value for expressions must be numeric");
        }

        private static float GetSingleValue(string parameterId, Entities model)
        {
            Parameter t = model.GetParameter(parameterId);
            return float.Parse(t.Value);
        }

        /// <summary>
        /// Reads the cell with the given key from the grid entity found by type id and id, and
        /// parses its value as a float.
        /// </summary>
        private static float GetSingleValue(int entityId, string entityTypeId, string key, Entities model)
        {
            return float.Parse(model.GetGridEntity(entityTypeId, entityId).GetGridCellEntityByKey(key).Value);
        }

        /// <summary>
        /// An operand in "[...]" is resolved as a grid cell when entityId is set and as a parameter
        /// otherwise. Any other operand is parsed as a float literal.
        /// </summary>
        private static float GetSingleValue(Entities model, string elementOccurrence, string entityId, string entityType)
        {
            string modelEntityId;

            if (IsExpressionASingleModelEntity(elementOccurrence, out modelEntityId))
            {
                if (!string.IsNullOrEmpty(entityId))
                    return GetSingleValue(int.Parse(entityId), entityType, modelEntityId, model);
                else
                    return GetSingleValue(modelEntityId, model);
            }
            else
                return float.Parse(elementOccurrence);
        }
    }
}
