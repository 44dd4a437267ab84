/*
 * Holds the loaded rules together with the checks that group them, and picks the rules to run
 * after a change. A rule's CheckId of -1 means it belongs to no check and is always selected. Call
 * SetChecks before adding rules, because AddRule validates each rule against the current checks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalraVia.SVM.Model.Checks;
using CalraVia.SVM.Model.RulesImplementation;

namespace CalraVia.SVM.Model
{
    class Rules
    {
        private readonly List<Rule> _rules;
        private Checks.Checks _checks;

        public Rules()
        {
            _rules = new List<Rule>();
            _checks = new Checks.Checks();
        }

        public void SetChecks(Checks.Checks checks)
        {
            _checks = checks;
        }

        public void AddRule(Rule rule)
        {
            // A rule whose CheckId names no known check is silently dropped. The constructor
            // starts with an empty Checks, so every such rule is dropped until SetChecks runs.
            if (rule.CheckId != -1 && !_checks.ExistsCheck(rule.CheckId))
            {
                return;
            }
            _rules.Add(rule);
        }

        public List<Rule> GetRules()
        {
            return _rules;
        }

        public IEnumerable<Rule> GetRulesByCheckId(Int32 checkId)
        {
            var rules = _rules.Where(rule => rule.CheckId == checkId);
            return rules;
        }

        public List<Rule> GetRulesToRun(List<string> modifiedLeaves, out List<Int32> evaluatedChecks)
        {

            // With no modified leaves, every rule runs and every check counts as evaluated. The
            // stored list itself is returned, not a copy.
            if (modifiedLeaves == null || modifiedLeaves.Count == 0)
            {
                evaluatedChecks = new List<Int32>(_checks.GetAllChecksIds());
                return _rules;
            }
            evaluatedChecks = _checks.EvaluateChecks(modifiedLeaves);

            var result = new List<Rule>();

            // Example: if checks 1 and 2 exist and only check 1 matches, the result holds check
            // 1's rules followed by the -1 rules.
            foreach (var checkId in evaluatedChecks)
            {
                result.AddRange(GetRulesByCheckId(checkId)); 
            }
            
            // Add the rules with no Check id.
            result.AddRange(GetRulesByCheckId(-1));
            return result;
        }

    }
}
