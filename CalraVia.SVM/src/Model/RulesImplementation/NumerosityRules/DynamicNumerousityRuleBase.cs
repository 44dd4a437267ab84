/*
 * Counts how often each distinct value of a leaf occurs in the document and flags each value whose
 * count breaks a per-value limit. Validate reads the values through SVMUtility.RetrieveValues with
 * the fixed-leaves filter. Check then builds a value-to-count map and keeps the entries that
 * CheckCount rejects. Each kept entry becomes one ValidityItem, located at the first instance that
 * carries that value. CheckCount is the only step the subclasses change: the maximum variant
 * accepts counts up to _count, and the minimum variant accepts counts of at least _count.
 */
using System;
using System.Collections.Generic;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Utility;

using CalraVia.Core.Validation.ProjectsValidity;
using System.Xml;
using System.Linq;

namespace CalraVia.SVM.Model.RulesImplementation.NumerosityRules
{
    
    // <summary>
    // base class for Dynamic Numerosity rule
    // </summary>
    internal class DynamicNumerousityRuleBase : NumerousityRuleBase
    {

        // <summary>
        // Dynamic numerousity rule contructor
        // </summary>
        // <param name="node">The 'numerousityRule...Type' XmlNode to parse</param>
        internal DynamicNumerousityRuleBase(XmlNode node, RuleType rtype): base(node, rtype)
        {
        }

        internal override ProjectValidity Validate(XmlDocument doc, System.Collections.Hashtable htLeafDescription)
        {
            ProjectValidity result = new ProjectValidity();

            var values = SVMUtility.RetrieveValues(doc, _leaf, DictFixedLeaves);
            // Example with values A, A, B and _count 1 under the maximum rule: the counts are A=2
            // and B=1, so only A is returned, with 2 occurrences.
            var violations = Check(values, _count);
            foreach (var violation in violations)
            {
                ValidityItem item = new ValidityItem();
                item.Severity = GetSeverity();
                // Message arguments in order: the offending value, the leaf description, the
                // configured limit and the actual occurrence count.
                item.ItemValidityDescription = GetErrorMessage(new String[]{violation.Key,
                                                               GetLeafDescription(htLeafDescription, _leaf.GetWrongLeaf()),
                                                               _count.ToString(), violation.Value.ToString()});

                // Each violation key was taken from one of these values, so a matching instance
                // exists, and only the first one found supplies the path and id.
                var errorInfos = GetFirstElementWithError(values, violation.Key);
                item.AbsolutePath = errorInfos.XPath;
                item.DataSource = GetWrongLeafDataSource(_leaf);
                item.RelativeLeaf = GetWrongLeafLeaf(_leaf);
                item.ItemId = errorInfos.Id;
                item.Leaf = GetWrongLeaf(_leaf);
                result.Add(item);
            }

            return result;
        }

        protected virtual bool CheckCount(int cmpValue, int numberOfOccurrences)
        {
            // Subclasses must override this; the base throws, so a rule type without a count test
            // fails as soon as any value is checked.
            throw new NotImplementedException();
        }

        protected Dictionary<String, Int32> GetValuesOccurrencies(List<DynamicValidationInfos> values)
        {
            Dictionary<String, Int32> occurencies = new Dictionary<string, int>();

            foreach(var item in values)
            {
                // Equal strings share one entry, so the map holds one count per distinct value,
                // and every count is at least 1.
                if(occurencies.ContainsKey(item.Value))
                {
                    occurencies[item.Value]++;
                }
                else
                {
                    occurencies.Add(item.Value, 1);
                }
            }

            return occurencies;
        }

        protected Dictionary<String, Int32> GetValuesWithFault(Dictionary<String, Int32> ht, Int32 count)
        {
            Dictionary<String, Int32> faulty = new Dictionary<string, int>();
            foreach (var item in ht)
            {
                // count is passed as the rule's limit and the entry's value as the observed number
                // of occurrences.
                if (!CheckCount(count, item.Value))
                {
                    faulty.Add(item.Key, item.Value);
                }
            }

            return faulty;
        }

        private Dictionary<String, Int32> Check(List<DynamicValidationInfos> values, Int32 count)
        {
            var faulty = this.GetValuesWithFault(this.GetValuesOccurrencies(values), count);

            return faulty;
        }

        private List<DynamicValidationInfos> GetValidationInfosWithValue(List<DynamicValidationInfos> values, String value)
        {
            var v = from ntt in values where ntt.Value.Equals(value) select ntt;
            return v.ToList<DynamicValidationInfos>();
        }

        private DynamicValidationInfos GetFirstElementWithError(List<DynamicValidationInfos> values, String value)
        {
            var v = this.GetValidationInfosWithValue(values, value);
            if (v == null) return null;
            if (v.Count == 0) return null;
            return v[0];
        }
    }

    internal class DynamicMaximumWithValueRule : DynamicNumerousityRuleBase
    {
        internal DynamicMaximumWithValueRule(XmlNode node) : base(node, RuleType.DynamicMaximumWithValue) {}

        protected override bool CheckCount(int max, int numberOfOccurrences)
        {
            // The limit itself passes: with max 3, three occurrences pass and four fail.
            return max >= numberOfOccurrences;
        }
    }

    internal class DynamicMinimumWithValueRule : DynamicNumerousityRuleBase
    {
        internal DynamicMinimumWithValueRule(XmlNode node) : base(node, RuleType.DynamicMinimumWithValue) {}

        protected override bool CheckCount(int min, int numberOfOccurrences)
        {
            // Values that are never found have no map entry, so this rule can only flag values
            // that occur at least once but fewer than min times.
            return min <= numberOfOccurrences;
        }
    }
}
