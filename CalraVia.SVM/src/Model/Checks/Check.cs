/*
 * Ties a numbered check to the leaf paths it watches and decides whether modified leaves concern
 * it. A leaf matches when the two strings are equal or either one starts with the other, ignoring
 * case.
 */
using System;
using System.Collections.Generic;
using CalraVia.SVM.Model.RulesImplementation;

namespace CalraVia.SVM.Model.Checks
{
    class Check
    {
        public Int32 Id
        {
            get; 
            private set;
        }

	    public CheckType Type
	    {
		    get; 
		    private set;
	    }

	    public List<string> Leaves
	    {
		    get; 
		    private set;
	    }

        public Check(Int32 id, CheckType type)
        {
            Id = id;
            Type = type;
            Leaves = new List<string>();
        }

        public void AddLeaf(string leaf)
        {
            Leaves.Add(leaf);
        }

        public bool Evaluate(string modifiedLeaf)
        {
            foreach (var leaf in Leaves)
            {
                // Example: with the leaf "Net/IP", the modified leaves "net", "NET/IP" and
                // "Net/IP/Mask" all match. The prefix test works on characters rather than path
                // segments, and an empty modifiedLeaf matches every leaf.
                if (leaf.Equals(modifiedLeaf,StringComparison.InvariantCultureIgnoreCase)|| leaf.StartsWith(modifiedLeaf, StringComparison.InvariantCultureIgnoreCase) || modifiedLeaf.StartsWith(leaf, StringComparison.InvariantCultureIgnoreCase))
                    return true;
            }
            return false;
        }

        public bool Evaluate(List<string> modifiedLeaves)
        {
            foreach (var leaf in modifiedLeaves)
            {
                if (Evaluate(leaf))
                    return true;
            }
            return false;
        }
    }
}
