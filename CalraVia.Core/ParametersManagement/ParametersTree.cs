/*
 * Holds a device's categories; Diff keeps, per current category, only parameters that are new or
 * changed, and drops categories left empty.
 */
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Core.ParametersManagement
{
    public partial class ParametersTree
    {
        public ParametersTree()
        {
            Categories = new List<Category>();
        }

        public List<Category> Categories { get; private set; }

        public bool IsEmpty()
        {
            // All returns true when there are no categories, so such a tree counts as empty.
            return Categories.All(c => c.Parameters.Count == 0);
        }

        /// <summary>The parameters of current that previous lacks or holds with another value, by category.</summary>
        public static ParametersTree Diff(ParametersTree previous, ParametersTree current)
        {
            // Matching is by id across all categories, and for duplicate ids the first value wins.
            Dictionary<string, object> old = previous.Categories.SelectMany(c => c.Parameters)
                .GroupBy(p => p.Id).ToDictionary(g => g.Key, g => g.First().Value);
            ParametersTree diff = new ParametersTree();
            foreach (Category category in current.Categories)
            {
                Category changed = new Category { Id = category.Id, Description = category.Description };
                object value;
                // Equals treats two nulls as equal, and two boxed ints of 5 as equal too, so
                // neither case is reported as a change.
                changed.Parameters.AddRange(category.Parameters.Where(p => !old.TryGetValue(p.Id, out value) || !Equals(value, p.Value)));
                if (changed.Parameters.Count > 0)
                    diff.Categories.Add(changed);
            }
            return diff;
        }
    }
}
