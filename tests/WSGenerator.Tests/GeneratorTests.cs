/*
 * Runs the web service generator's private Main by reflection over a copy of the example
 * service.config, compiles the App_Code it writes with CSharpCodeProvider, and inspects the result
 * by reflection. Generate is the shared step: it rewrites the config for compat mode and extra
 * config paths, runs the generator into a fresh temp folder and fails on any compile error. The
 * tests then check the web methods, AML conversion both ways, the type of an item property and
 * date formatting under another culture. The connections point at port 1 of the loopback address
 * and are never logged in.
 */
using System;
using System.CodeDom.Compiler;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web.Services;
using Aras.IOM;
using Microsoft.CSharp;
using Xunit;

namespace WSGenerator.Tests
{
    /// <summary>
    /// The generator run as its command runs it, on the example service.config (Part and Document)
    /// and the shipped template, and the generated App_Code compiled against Aras.IOM.
    /// </summary>
    public class GeneratorTests
    {
        /// <summary>
        /// Found once, when the class is first used, by walking up from the test output folder.
        /// </summary>
        private static readonly string Part018 = FindPart();

        private static string FindPart()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!Directory.Exists(Path.Combine(dir.FullName, "018_ArasToolsWebServices"))) dir = dir.Parent;
            return Path.Combine(dir.FullName, "018_ArasToolsWebServices");
        }

        /// <summary>Runs GenerateWS into a fresh folder and compiles what it wrote; configPath goes before Part's own.</summary>
        private static Assembly Generate(bool compatMode, string configPath = "")
        {
            string output = Path.Combine(Path.GetTempPath(), "wsgen-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(output);
            string config = Path.Combine(output, "service.config");
            // The fragment is inserted before every "<config_path " occurrence, so the default
            // empty string leaves the file as it was. The compat swap only changes a file that
            // contains compatmode="false".
            File.WriteAllText(config, File.ReadAllText(Path.Combine(Part018, "service.config"))
                .Replace("compatmode=\"false\"", compatMode ? "compatmode=\"true\"" : "compatmode=\"false\"").Replace("<config_path ", configPath + "<config_path "));
            // Main takes, in order, the output folder, the config file, the 018 folder and the
            // service name.
            typeof(Aras.Tools.WebServices.WSGenerator).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, new object[] { new[] { output, config, Part018, "PartsService" } });

            string appCode = Path.Combine(output, "InnovatorWebService", "App_Code");
            var options = new CompilerParameters(new[] { "System.dll", "System.Xml.dll", "System.Web.dll", "System.Web.Services.dll", "System.Configuration.dll", typeof(Item).Assembly.Location })
            { OutputAssembly = Path.Combine(output, Path.GetFileName(output) + ".dll") };
            CompilerResults results = new CSharpCodeProvider().CompileAssemblyFromFile(options, Directory.GetFiles(appCode, "*.cs"));
            // Warnings are filtered out, so only errors fail, and each error's text shows in the
            // assertion message.
            Assert.Empty(results.Errors.Cast<CompilerError>().Where(e => !e.IsWarning).Select(e => e.ToString()));
            return results.CompiledAssembly;
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void GeneratesACompilingServiceWithTheConfiguredMethods(bool compatMode)
        {
            Assembly service = Generate(compatMode);
            Type type = service.GetType("Aras.Tools.WebServices.GeneratedService");
            Assert.Equal("PartsService", type.GetCustomAttribute<WebServiceAttribute>().Name);
            // Only methods marked WebMethod are counted, sorted by name so the comparison does not
            // depend on reflection order.
            var methods = type.GetMethods().Where(m => m.GetCustomAttribute<WebMethodAttribute>() != null).Select(m => m.Name).OrderBy(n => n);
            Assert.Equal(new[] {
                "AddDocument", "AddPart", "Copy_PartPart", "DeletePart", "EditDocument", "EditPart", "GetDocument", "GetDocumentByAml",
                "GetPart", "GetPartByAml", "GetPartConfig", "ValidatePart", "Where_UsedPart" }, methods);
            Assert.Equal("Part[]", type.GetMethod("Where_UsedPart").ReturnType.Name);
            Assert.Equal(typeof(string), type.GetMethod("ValidatePart").ReturnType);
        }

        [Fact]
        public void GeneratedTypesConvertToAndFromAml()
        {
            Assembly service = Generate(false);
            Type part = service.GetType("Aras.Tools.WebServices.Part");
            Innovator innovator = IomFactory.CreateInnovator(IomFactory.CreateHttpServerConnection("http://127.0.0.1:1/", "db", "user", "password"));

            // An edit without an id is sent as an add; a '*' makes a like condition, "\*" a plain '*'.
            object request = Activator.CreateInstance(part);
            part.GetProperty("Number").SetValue(request, "P-*");
            part.GetProperty("Name").SetValue(request, @"a\*b");
            part.GetProperty("Is_released").SetValue(request, (bool?)true);
            // ConvertToItem takes the Innovator, the action and the number of levels.
            var item = (Item)part.GetMethod("ConvertToItem").Invoke(request, new object[] { innovator, "edit", 0 });
            Assert.Equal("add", item.node.GetAttribute("action"));
            Assert.Equal("like", ((System.Xml.XmlElement)item.node.SelectSingleNode("item_number")).GetAttribute("condition"));
            Assert.Equal("a*b", item.node.SelectSingleNode("name").InnerText);
            // A nullable bool set to true is written as "1".
            Assert.Equal("1", item.node.SelectSingleNode("is_released").InnerText);

            // A get with levels asks for the configured path.
            var get = (Item)part.GetMethod("ConvertToItem").Invoke(Activator.CreateInstance(part), new object[] { innovator, "get", 2 });
            // Asking for 2 levels adds the config path from Part through Part Document, with
            // levels as an attribute.
            Assert.Equal(".|Part Document", get.node.GetAttribute("config_path"));
            Assert.Equal("2", get.node.GetAttribute("levels"));

            Item response = innovator.newItem();
            response.loadAML("<Item type='Part' id='1'><item_number>P-1</item_number><cost>2.5</cost><is_released>0</is_released>"
                + "<Relationships><Item type='Part Document' id='2'><related_id><Item type='Document' id='3'><name>Spec</name></Item></related_id></Item></Relationships></Item>");
            // ConvertFromItem is static and returns an array whose first entry is the Part with id
            // 1.
            var parts = (Array)part.GetMethod("ConvertFromItem").Invoke(null, new object[] { response });
            object p = parts.GetValue(0);
            Assert.Equal("1", part.GetProperty("Id").GetValue(p));
            // The cost text "2.5" becomes the decimal 2.5m, and is_released "0" becomes false.
            Assert.Equal(2.5m, part.GetProperty("Cost").GetValue(p));
            Assert.Equal(false, part.GetProperty("Is_released").GetValue(p));
            // Relationships land in the public part_document field, and each entry holds its
            // related Document in Related_id.
            var documents = (Array)part.GetField("part_document").GetValue(p);
            object related = documents.GetValue(0).GetType().GetProperty("Related_id").GetValue(documents.GetValue(0));
            Assert.Equal("Spec", related.GetType().GetProperty("Name").GetValue(related));
        }

        [Fact]
        public void AnItemPropertyOfAConfigPathGetsItsTargetType()
        {
            Assembly service = Generate(false, "<config_path path=\"Part BOM\" properties=\"quantity:integer,created_by_id:User\"/>");
            // The extra config path declares created_by_id with type User, and the generated
            // Part_BOM property takes that type.
            Assert.Equal("User", service.GetType("Aras.Tools.WebServices.Part_BOM").GetProperty("Created_by_id").PropertyType.Name);
        }

        [Fact]
        public void DatesAreSentInTheInvariantCalendarWhateverTheCulture()
        {
            Type part = Generate(false).GetType("Aras.Tools.WebServices.Part");
            Innovator innovator = IomFactory.CreateInnovator(IomFactory.CreateHttpServerConnection("http://127.0.0.1:1/", "db", "user", "password"));
            object request = Activator.CreateInstance(part);
            part.GetProperty("Effective_date").SetValue(request, (DateTime?)new DateTime(2020, 1, 31, 8, 5, 0));
            CultureInfo culture = CultureInfo.CurrentCulture;
            try
            {
                // By default th-TH uses the Buddhist calendar, so formatting that follows the
                // culture would write a year 543 higher; the expected text keeps 2020.
                CultureInfo.CurrentCulture = new CultureInfo("th-TH");
                var item = (Item)part.GetMethod("ConvertToItem").Invoke(request, new object[] { innovator, "add", 0 });
                Assert.Equal("2020-01-31T08:05:00", item.node.SelectSingleNode("effective_date").InnerText);
            }
            finally
            {
                // Restored in finally so that a failing assert does not leave the thread in th-TH
                // for later tests.
                CultureInfo.CurrentCulture = culture;
            }
        }
    }
}
