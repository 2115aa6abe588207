/*
 * Root of a fluent builder that collects named test cases, each holding tests with their script
 * files and dependencies, and answers lookups by test name. Test cases and tests keep a Parent
 * link back to this builder, so chained calls can climb up and Build always ends on this object.
 */
using System.Collections.Generic;

namespace Aras.Client.Core
{
    public class IncludeTestsConfigBuilder : ICanAddTestCase, IBuild
    {
        private readonly List<TestCase> _testCases = new List<TestCase>(); 

        public ICanAddTest AddTestCase(string testCaseName)
        {
            var testCase = new TestCase {Parent = this,  Name = testCaseName};
            _testCases.Add(testCase);
            return testCase;
        }

        /// <summary>
        /// Searches cases in insertion order with a case-sensitive match, so a test name used in
        /// two cases resolves to the first; an unknown name gives an empty string, not null.
        /// </summary>
        public string GetTestCaseName(string testName)
        {
            foreach (var testCase in _testCases)
            {
                var tests = testCase.Tests;
                if (tests.FindIndex(y => y.Name == testName) >= 0)
                {
                    return testCase.Name;
                }
            }

            return string.Empty;
        }

        public IEnumerable<string> GetTestFiles(string testName)
        {
            foreach (var testCase in _testCases)
            {
                var tests = testCase.Tests;
                var test = tests.Find(y => y.Name == testName);

                if (test != null)
                {
                    // Returns the test's own list rather than a copy, so changes made by the
                    // caller alter the configuration.
                    return test.TestFiles;
                }
            }

            // An unknown name gets a fresh empty list instead of null.
            return new List<string>();
        }

        public IEnumerable<string> GetDependencies(string testName)
        {
            foreach (var testCase in _testCases)
            {
                var tests = testCase.Tests;
                var test = tests.Find(y => y.Name == testName);

                if (test != null)
                {
                    return test.Dependencies;
                }
            }

            return new List<string>();
        }
        
        public IncludeTestsConfigBuilder Build()
        {
            return this;
        }
    }
}
