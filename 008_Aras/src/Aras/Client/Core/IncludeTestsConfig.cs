/*
 * Holds the single built-in test configuration, built once when the class is first used;
 * TakeInstance returns that same object on every call.
 */
namespace Aras.Client.Core
{
    public static class IncludeTestsConfig
    {
        internal static IncludeTestsConfigBuilder Instance = Build();

        public static IncludeTestsConfigBuilder TakeInstance()
        {
            return Instance;
        }

        

        private static IncludeTestsConfigBuilder Build()
        {
            // Each call returns the node it just added, so the AddTest after AddDependency adds a
            // sibling test under Other. BrowserInfoTest gets one file and one dependency, and the
            // final Build climbs up to return the root builder.
            return new IncludeTestsConfigBuilder()
                .AddTestCase("IOM")
                    .AddTest("BaseIOM")
                        .AddTestFile("~/Tests/TestCases/IOM/IomTests.ScriptSharp.test.js")
                .AddTestCase("Other")
                    .AddTest("BrowserInfoTest")
                        .AddTestFile("~/Tests/TestCases/Other/BrowserInfoTest.js")
                            .AddDependency("~/javascript/BrowserInfo.js")
                    .AddTest("sampleTest")
                        .AddTestFile("~/Tests/TestCases/Other/SampleTest.js")
                .Build();
        }
    }
}
