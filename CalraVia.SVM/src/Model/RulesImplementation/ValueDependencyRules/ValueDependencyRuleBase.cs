/*
 * Checks a pairing: when a master leaf holds a given value, a slave entry with the same Id is
 * looked for that holds its own given value. The constructor parses both leaf identifiers and the
 * two mandatory value subnodes. Validate pairs each matching master entry with the slave entries
 * and passes the existence result to the overridable Check. It reports one validity item for each
 * master entry that Check rejects.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using System.Collections;

namespace CalraVia.SVM.Model.RulesImplementation.ValueDependencyRules
{
	internal class ValueDependencyRuleBase : Rule
	{
		#region Private Fields

		private readonly CalraVia.SVM.Utility.NodesIdentifier _slave;
		private readonly CalraVia.SVM.Utility.NodesIdentifier _master;
		private readonly CalraVia.SVM.Utility.ComparisonValue _slaveValue;
		private readonly CalraVia.SVM.Utility.ComparisonValue _masterValue;

		#endregion Private Fields

		#region Internal Constructors

		internal ValueDependencyRuleBase(XmlNode node, RuleType rtype)
			: base(node, rtype)
		{
			try
			{
				_slave = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("slaveLeaf"));
				_master = RuleParser.ParseNodeIdentifier(node.SelectSingleNode("masterLeaf"));
				var slaveValue = node.SelectSingleNode("slaveLeafValue");
				if (slaveValue == null)
				{
					throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule", "slaveLeafValue", rtype));
				}

				var masterValue = node.SelectSingleNode("masterLeafValue");
				if (masterValue == null)
				{
					throw new BTException(string.Format("The subnode {0} is mandatory for {1} rule", "masterLeafValue", rtype));
				}

				_slaveValue = RuleParser.ParseComparisonValueNode(slaveValue);
				_masterValue = RuleParser.ParseComparisonValueNode(masterValue);
			}
			catch (Exception ex)
			{
				if (ex is BTException)
				{
					throw ex;
				}
				throw new BTException(string.Format("Unable parsing {0} rule", rtype), ex);
			}
		}

		#endregion Internal Constructors

		#region Internal Methods

		internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
		{
			var pva = new ProjectValidity();
			var slaveValues = SVMUtility.RetrieveValues(doc, _slave);
			var masterValues = SVMUtility.RetrieveValues(doc, _master);

			// Example: master entries with id 1 = "Y" and id 2 = "N" and a masterLeafValue of "Y".
			// Only entry 1 is examined, and only slave entries with id 1 count toward exist.
			foreach (var masterValue in masterValues)
			{
				if (_masterValue.CompareValue(masterValue.Value))
				{
					// search voice with same id
					var exist = ExistInfoWithIDAndValue(slaveValues, masterValue.Id, _slaveValue);
					if (!Check(exist))
					{
						var vi = new ValidityItem();
						vi.Severity = this.GetSeverity();
						var args = GetErrorMessageArgs(htLeafDescription);
						vi.ItemValidityDescription = this.GetErrorMessage(args);
						vi.Leaf = GetWrongLeaf(_slave);
						vi.DataSource = GetWrongLeafDataSource(_slave);
						vi.RelativeLeaf = GetWrongLeafLeaf(_slave);
						vi.ItemId = masterValue.Id;
						// The reported path and id are those of the master entry, while Leaf,
						// DataSource and RelativeLeaf describe the slave.
						vi.AbsolutePath = masterValue.XPath;
						pva.Add(vi);
					}
				}
			}

			return pva;
		}

		/// <summary>
		/// Arguments are ordered slave description, slave value, master description, master value.
		/// </summary>
		protected string[] GetErrorMessageArgs(Hashtable htLeafDescription)
		{
			return new string[] { Rule.GetLeafDescription(htLeafDescription, _slave.GetWrongLeaf()), _slaveValue.Value, Rule.GetLeafDescription(htLeafDescription, _master.GetWrongLeaf()), _masterValue.Value };
		}

		#endregion Internal Methods

		#region Private Methods

		/// <summary>
		/// A null id means the master entry has no id, so any slave entry whose value matches
		/// counts, whatever its own id.
		/// </summary>
		private static bool ExistInfoWithIDAndValue(IEnumerable<DynamicValidationInfos> l, string id, ComparisonValue value)
		{
			if (id == null)
			{
				var slaveAlone = from info in l
								 where value.CompareValue(info.Value)
								 select info;
				return slaveAlone.Count() > 0;
			}

			var q = from info in l
					where id.Equals(info.Id) && value.CompareValue(info.Value)
					select info;

			return q.Count() > 0;
		}

		/// <summary>
		/// This default returns true for every input, so the base rule reports nothing. A derived
		/// rule overrides it to demand or forbid a matching slave entry.
		/// </summary>
		protected virtual bool Check(bool existValue)
		{
			return true;
		}

		#endregion Private Methods
	}
}
