/*
 * Stores checks by Id and reports which of them a set of modified leaves concerns. Rules uses it
 * to choose which rules to run.
 */
using System;
using System.Collections.Generic;
using System.Linq;


namespace CalraVia.SVM.Model.Checks
{
    class Checks
    {
        private readonly Dictionary<Int32, Check> _checkDict;

        public Checks()
        {
            _checkDict = new Dictionary<Int32,Check>();
        }

        public bool ExistsCheck(Check check)
        {
            return ExistsCheck(check.Id);
        }

        public bool ExistsCheck(Int32 checkId)
        {
            return _checkDict.ContainsKey(checkId);
        }

        public bool AddCheck(Check check)
        {
            // An Id already present is rejected and the first check is kept; the false result is
            // the only signal of this.
            if (ExistsCheck(check)) return false;
            _checkDict.Add(check.Id,check);
            return true;
        }

        public List<Check> GetAllChecks()
        {
            // Returns a copy, so callers may change the list without touching the stored checks.
            // Its order follows dictionary enumeration.
            return new List<Check>(_checkDict.Values);
        }

        public List<Int32> EvaluateChecks(List<string> modifiedLeaves)
        {
            // Collects the Id of every check that any modified leaf matches. An empty list in
            // gives an empty list out.
            var evaluetedChecks = new List<Int32>();
            foreach (var check in GetAllChecks())
            {
                if(check.Evaluate(modifiedLeaves))
                    evaluetedChecks.Add(check.Id);
            }
            return evaluetedChecks;
        }

        public IList<Int32> GetAllChecksIds()
        {
            var result = GetAllChecks().Select(c => c.Id);
            return result.ToList();
        }
    }
}
