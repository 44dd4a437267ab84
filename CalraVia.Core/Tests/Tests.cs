using System.Collections.Generic;

namespace CalraVia.Core.Tests
{
    /// <summary>The tests that a device offers, as the test form lists them.</summary>
    public partial class Tests
    {
        public Tests()
        {
            TestList = new List<Test>();
        }

        public List<Test> TestList { get; private set; }

        public void AddTest(Test test)
        {
            TestList.Add(test);
        }
    }
}
