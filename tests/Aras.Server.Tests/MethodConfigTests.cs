/*
 * Compiles and runs C# Method items through the server's Evaluator. The Method helper, which
 * MethodChecksumTests also calls, copies the IOM and server assemblies into a bin folder under the
 * test base directory. It then wraps the code in a CacheMethodInfo keyed by a checksum of that
 * code. The test runs one method against a Part item and reads the name it set, then compiles a
 * broken method and inspects the first error.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Aras.IOME;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    /// <summary>
    /// A C# Method item compiled and run through the server's method-config.xml (web/Server), whose
    /// references name the application's bin folder.
    /// </summary>
    public class MethodConfigTests
    {
        internal static CacheMethodInfo Method(string code)
        {
            string bin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bin");
            // CreateDirectory leaves an existing folder alone and Copy overwrites, so Method can
            // be called any number of times in one run.
            Directory.CreateDirectory(bin);
            foreach (string dll in new[] { "Aras.IOM.dll", "Aras.Server.dll" })
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dll), Path.Combine(bin, dll), true);
            // The checksum argument is computed from the code text, so two different method bodies
            // are cached under different keys, as MethodChecksumTests relies on.
            return new CacheMethodInfo("M1", "Test Method", "", "C#", code, code.Md5String16(), "");
        }

        [Fact]
        public void AMethodRunsInTheTemplateAndItsErrorsCountFromItsFirstLine()
        {
            var callContext = Server.NewCallContext();
            var evaluator = new Evaluator(callContext);
            var outDom = XML.CreateNewXMLDocument();
            XML.MakeBordersImplementation(outDom);
            evaluator.DoEval(Method("this.setProperty(\"name\", \"checked\");\nreturn this;"),
                XML.CreateNewXMLDocument("<Item type='Part' action='Test Method'/>"), outDom, EventSpecificData.None, null);
            // DoEval writes the returned item into outDom, where it is found under
            // //Result/Item[@type='Part'].
            Assert.Equal("checked", outDom.SelectSingleNode("//Result/Item[@type='Part']/name").InnerText);

            var errors = new List<string>();
            Assert.Null(evaluator.GetBestCompilationResults(Method("Item item = this;\nreturn missing;"), errors, new List<string>()));
            Assert.StartsWith("Line number 2, Error Number: CS0103", errors[0]);
        }
    }
}
