using System.Collections;

namespace CalraVia.Core.Tests
{
    /// <summary>The values a test parameter admits: a range, a string length or a list of items.</summary>
    public partial class AdmittedValues
    {
        public int Max_Length_String { get; set; }
        public int Max_Range { get; set; }
        public int Min_Range { get; set; }
        public ArrayList CollectionValue { get; set; }
    }
}
