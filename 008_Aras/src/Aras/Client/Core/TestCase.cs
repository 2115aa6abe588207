/*
 * Middle level of the test configuration builder: a named group of tests that creates each Test
 * with a link back to itself, and hands AddTestCase and Build up to the root builder.
 */
using System.Collections.Generic;

namespace Aras.Client.Core
{
    public class TestCase : ICanAddTestCase, ICanAddTest, IBuild
    {
        private readonly List<Test> _tests = new List<Test>(); 

        internal IncludeTestsConfigBuilder Parent { get; set; }
        
        public string Name { get; set; }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
        public List<Test> Tests
        {
            get { return _tests; }
        }

        public ICanAddTest AddTestCase(string testCaseName)
        {
            return Parent.AddTestCase(testCaseName);
        }

        public ICanAddTestFile AddTest(string testName)
        {
            // A repeated test name is accepted; lookups by name return the first match.
            var test = new Test { Parent = this, Name = testName };
            _tests.Add(test);
            return test;
        }
        
        public IncludeTestsConfigBuilder Build()
        {
            return Parent.Build();
        }
    }
}
