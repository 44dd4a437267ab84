/*
 * Each instance is one condition of an event: where a value is read from (a parameter, a grid cell
 * or an XML leaf), how it is compared with ConditionValue, and the Operator that Event.Check uses
 * to join its result with the next origin's. CheckCondition reads the current value, evaluates
 * ConditionValue as an expression and passes both to CheckValue, which applies ConditionOp.
 * SomethingClonedOnParEvent and Clone both take a map from old to new parameter ids. The first
 * tells whether the origin refers to any old id, and the second rewrites those references.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.XML;
using System.Xml;
using CalraVia.GalviVex.Parser;
using CalraVia.GalviVex.Events;

namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// Classe che rappresenta un'origine di un'evento sui parametri
	/// </summary>
	internal class EventOrigin
	{	
		/// <summary>
		/// Proprietà che rappresenta la sorgente dell'evento
		/// </summary>
		internal string Origin { get; set; }		

		/// <summary>
		/// Proprietà che definisce se l'origine è un nodo xml oppure un parametro
		/// </summary>
		internal E_EvOriginType OriginType { get; set; }

		/// <summary>
		/// La proprietà impedisce di utilizzare percorsi cablati sul file xml in modo da rendere 
		/// applicabile l'evento in questione a tutte le istanze dell'entità aggregante
		/// </summary>
		internal bool IsDynamic { get; set; }

		/// <summary>
		/// Proprietà per la verifica delle sorgenti sugli eventi
		/// </summary>
		internal ConditionOperator ConditionOp {get; set;}

		/// <summary>
		/// Proprietà per la verifica delle sorgenti sugli eventi
		/// </summary>
		internal string ConditionValue { get; set; }

		/// <summary>
		/// Proprietà che rappresenta l'operatore che aggrega altri eventi di origine
		/// </summary>
		internal E_EvOriginOperator Operator { get; set; }

		/// <summary>
		/// Origin and ConditionValue stay null here, and both must be set before cloning, because
		/// the cloning methods look up Origin as a dictionary key and call methods on
		/// ConditionValue.
		/// </summary>
		internal EventOrigin()
		{
			this.OriginType = E_EvOriginType.Parameter;
			this.IsDynamic = false;
			this.Operator = E_EvOriginOperator.NotSetted;
		}

		/// <summary>
		/// Returns true if Origin is a key of the map, or if ConditionValue equals a key or
		/// contains one in square brackets. For example, with map {P1→P7}, the condition "[P1]+1"
		/// contains "[P1]", so the result is true.
		/// </summary>
		internal bool SomethingClonedOnParEvent(Dictionary<string, string> oldPidNewPid)
		{
      string keyBrackket;

      if (oldPidNewPid.ContainsKey(this.Origin))
        return true;

			foreach (KeyValuePair<string, string> source in oldPidNewPid)
			{
				if (this.ConditionValue.Equals(source.Key))
					return true;

        keyBrackket = string.Format("[{0}]", source.Key);

        if (ConditionValue.Contains(keyBrackket))
          return true;
			}
			return false;
		}

    /// <summary>
    /// Type, operator, dynamic flag and ConditionOp are copied as they are. Origin and
    /// ConditionValue are remapped only when isParameterEvent is true; Event.Clone passes false for
    /// entity-bound events.
    /// </summary>
    internal EventOrigin Clone(Dictionary<string, string> oldPidNewPid, bool isParameterEvent)
    {
      EventOrigin newEventOrigin= new EventOrigin()
      {
        OriginType = this.OriginType,
        Operator = this.Operator,
        IsDynamic = this.IsDynamic,
        ConditionOp = this.ConditionOp
      };

			string newOrigin = this.Origin;
			if (isParameterEvent && oldPidNewPid.ContainsKey(this.Origin))
			{
				newOrigin = oldPidNewPid[this.Origin];
			}
			
			newEventOrigin.Origin = newOrigin;

			string cond = this.ConditionValue;

			if (isParameterEvent)
			{
				// Each map entry is applied to the running value. An exact match replaces the
				// whole string; otherwise every bracketed occurrence is replaced. For example,
				// "[P1]*[P2]" with {P1→P7, P2→P8} becomes "[P7]*[P8]".
				foreach (KeyValuePair<string, string> source in oldPidNewPid)
				{
					if (cond.Equals(source.Key))
					{
						cond = source.Value;
					}
					else
					{
						string compKeySource = string.Format("[{0}]", source.Key);

						if (cond.Contains(compKeySource))
						{
							string compKeyDest = string.Format("[{0}]", source.Value);
							cond = cond.Replace(compKeySource, compKeyDest);
						}
					}
				}
			}

			newEventOrigin.ConditionValue = cond;
      
      return newEventOrigin;
    }

		/// <summary>
		/// Restituisce il path di un nodo se questo ha un percorso dinamico
		/// </summary>
		/// <param name="templateInstanceId"></param>
		/// <param name="model"></param>
		/// <returns></returns>
		internal string GetDynamicPath(string templateInstanceId, Entities model)
		{
			// With no template instance there is no base path. HasOrigin compares this result only
			// when the modified leaf is non-empty, so an empty return never matches there.
			if (string.IsNullOrEmpty(templateInstanceId))
				return string.Empty;

			// Joins the data source path of the template instance node with the relative Origin.
			return XMLParser.CombinePath(model.GetNode(templateInstanceId).GetDataSource(), this.Origin);
		}

		internal bool CheckCondition(Entities model, GridEntity currRow, 
                                 XmlDocument projectXml, string targetId, string templateInstanceId)
		{
      bool allowFloat = false;

      string value = null;

			// When there is no row, the global parameter value is used. allowFloat is taken only
			// from a RangeContent, so the range operators parse ints in every other case.
			if (this.OriginType == E_EvOriginType.Parameter)
			{
				if (currRow == null)
				{
					Parameter p = model.GetParameter(this.Origin);
          if (p.Content is RangeContent)
          {
            allowFloat = (p.Content as RangeContent).AllowFloat;
          }
					
					value= p.Value;
				}
				else
				{
					// When evaluating per grid row, the row's cell keyed by Origin takes
					// precedence, and the global parameter is the fallback.
					GridCellEntity cellEnt = currRow.GetGridCellEntityByKey(this.Origin, false);
					if (cellEnt != null)
						value = cellEnt.Value;
					else
					{
						Parameter p = model.GetParameter(this.Origin);
            if (p.Content is RangeContent)
            {
              allowFloat = (p.Content as RangeContent).AllowFloat;
            }
						
						value = p.Value;
					}
				}
			}
			else
			{				
				string path = string.Empty;
				// A dynamic leaf is resolved against the row's data source or, with no row,
				// against the template instance. With neither of these the condition is false.
				if (this.IsDynamic)
				{
					if (currRow == null)
					{
						if (string.IsNullOrEmpty(templateInstanceId))
							return false;
						else
							path = GetDynamicPath(templateInstanceId, model);
					}
					else
						path = XMLParser.CombinePath(currRow.GetDataSource(), this.Origin);
				}
				else
				{
					path = this.Origin;
				}

				value = XMLConfParser.ReadLeaf(projectXml, XMLParser.FormatXPath(path));
			}

			//Valuta se l'origine è soddisfatta
			//Aggiungendo il codice sottostante consento la 
			//valutazione degli eventi anche se il compareValue
			//è referenziato con parentesi quadra
			//esempio: [id=%{1}%]
			string compareValue = string.Empty;

			// Passing the row id and entity type lets the expression resolve references tied to
			// the current row.
			if (currRow == null)
				compareValue = ExpressionParser.EvaluateExpression(model, this.ConditionValue, null,null);
			else
				compareValue = ExpressionParser.EvaluateExpression(model, this.ConditionValue, currRow.Id.ToString(),
                                                           currRow.EntityTypeId);

			return CheckValue(value, compareValue, allowFloat);
		}

		/// <summary>
		/// For the string operators, a null value yields false whatever compareValue is.
		/// </summary>
		private bool CheckValue(string value, string compareValue, bool allowFloat)
		{
			switch (this.ConditionOp)
			{
				case ConditionOperator.Equal:
					return value != null && value.Equals(compareValue);

				case ConditionOperator.NotEqual:
					return value != null && !value.Equals(compareValue);

				case ConditionOperator.ContainsStr:
					return value != null && value.Contains(compareValue);

				case ConditionOperator.StartWith:
					return value != null && value.StartsWith(compareValue);

				case ConditionOperator.EndWith:
					return value != null && value.EndsWith(compareValue);

				// Entries are split on '|' and trimmed, but value is not trimmed. For example,
				// value "B" against "A | B" gives true.
				case ConditionOperator.In:
          if (value == null)
            return false;

          string[] ins = compareValue.Split('|');

					bool inResult = false;

					for (int i = 0; i < ins.Length; i++)
					{
						if (value.Equals(ins[i].Trim()))
						{
							inResult = true;
							break;
						}
					}

					return inResult;				

				// A value that does not parse on either side gives false rather than throwing. For
				// example, "10" against "9" is true for GreaterThan.
				case ConditionOperator.GreaterEqualThan:
          float valueFloat, compareValFloat;
          return float.TryParse(value, out valueFloat) && float.TryParse(compareValue, out compareValFloat) && valueFloat >= compareValFloat;

				case ConditionOperator.GreaterThan:
          return float.TryParse(value, out valueFloat) && float.TryParse(compareValue, out compareValFloat) && valueFloat > compareValFloat;

				case ConditionOperator.LessEqualThan:
          return float.TryParse(value, out valueFloat) && float.TryParse(compareValue, out compareValFloat) && valueFloat <= compareValFloat;

				case ConditionOperator.LessThan:
          return float.TryParse(value, out valueFloat) && float.TryParse(compareValue, out compareValFloat) && valueFloat < compareValFloat;

				// compareValue must be "min|max". Parse throws on missing or invalid parts. For
				// example, "5" against "1|10" is false here and true for InsideRange, whose bounds
				// are inclusive.
				case ConditionOperator.OutsideRange:
          if (value == null)
            return false;

          string[] outs = compareValue.Split('|');

          if (!allowFloat)
          {
            return int.Parse(value) < int.Parse(outs[0]) || int.Parse(value) > int.Parse(outs[1]);
          }
          else
          {
            return float.Parse(value) < float.Parse(outs[0]) || float.Parse(value) > float.Parse(outs[1]);
          }
				
				case ConditionOperator.InsideRange:
          if (value == null)
            return false;

          string[] ranges = compareValue.Split('|');

          if (!allowFloat)
          {
            return int.Parse(value) >= int.Parse(ranges[0]) && int.Parse(value) <= int.Parse(ranges[1]);
          }
          else
          {
            return float.Parse(value) >= float.Parse(ranges[0]) && float.Parse(value) <= float.Parse(ranges[1]);
          }

				// An operator not listed above never satisfies the condition.
				default:
					return false;
			}
		}
	}
}
