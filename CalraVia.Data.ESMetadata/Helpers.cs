using System.Collections.Generic;
using System.Linq;

namespace CalraVia.Data.ESMetadataHelpers
{
    /// <summary>Builds the parameter lists of the custom loaders' SQL.</summary>
    public static class SqlParameters
    {
        /// <summary>"@pN, @pN+1, ..." for the values, which are added to args.</summary>
        public static string InList(List<object> args, IEnumerable<string> values)
        {
            var names = new List<string>();
            foreach (string value in values)
            {
                names.Add("@p" + args.Count);
                args.Add(value);
            }
            return string.Join(", ", names);
        }
    }
}
