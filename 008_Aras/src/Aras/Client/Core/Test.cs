/*
 * Leaf of the test configuration builder: a named test that collects script file paths and
 * dependency paths. Calls it cannot serve itself (adding another test or test case, or finishing
 * the build) are passed to its parent TestCase, which is how one chain moves between levels.
 */
using System.Collections.Generic;

namespace Aras.Client.Core
{
    public class Test : IAddTestFile, ICanAddTestFile, IAddDependency, ICanAddTestCase, ICanAddTest, ICanAddDependency, IBuild
    {
        private readonly List<string> _testFiles = new List<string>(); 
        private readonly List<string> _dependencies = new List<string>(); 

        /// <summary>
        /// Set by TestCase.AddTest; TestCaseName and the delegating methods dereference it, so a
        /// Test created any other way throws when they are used.
        /// </summary>
        internal TestCase Parent { get; set; }

        public string TestCaseName
        {
            get { return Parent.Name; }
        }

        public string Name { get; set; }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
        public List<string> TestFiles
        {
            get { return _testFiles; }
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
        public List<string> Dependencies
        {
            get { return _dependencies; }
        }

        public IAddTestFile AddTestFile(string fileName)
        {
            // Appends without checking for duplicates and returns this, so further files or
            // dependencies chain onto the same test.
            TestFiles.Add(fileName);
            return this;
        }

        public ICanAddTest AddTestCase(string testCaseName)
        {
            return Parent.AddTestCase(testCaseName);
        }

        public ICanAddTestFile AddTest(string testName)
        {
            return Parent.AddTest(testName);
        }
        
        public IAddDependency AddDependency(string dependencyName)
        {
            Dependencies.Add(dependencyName);
            return this;
        }

        public IncludeTestsConfigBuilder Build()
        {
            return Parent.Build();
        }
    }
}
