using System.Collections.Generic;

namespace CalraVia.Core.Tests
{
    /// <summary>A device test with its name, description (and their resource ids) and its parameters.</summary>
    public partial class Test : DeviceTest
    {
        public Test()
        {
            ParameterList = new List<TestParameter>();
        }

        public int Id { get; set; }
        public string Name { get; set; }
        public int Name_IDS { get; set; }
        public string Description { get; set; }
        public int Description_IDS { get; set; }
        public List<TestParameter> ParameterList { get; set; }
    }
}
