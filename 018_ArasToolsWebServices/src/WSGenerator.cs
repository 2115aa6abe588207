/*
 * Generates a web service project by copying a project template directory to an output location
 * and writing C# source into the copy's App_Code folder. Main reads up to four positional
 * arguments and loads a ServiceConfig into a static field, which the static generator methods read
 * through CurrentServiceConfig. It then builds a WSGenerator, whose constructor performs the copy.
 * Run writes one class file per configured item type, then rewrites the copied service source so
 * web methods for each configured action sit after its generated-methods region marker. The
 * configuration must be loaded, and the copy finished, before Run.
 */
using System;
using System.IO;
using System.Globalization;
using System.Collections;
using Microsoft.VisualBasic.FileIO;

namespace Aras.Tools.WebServices
{
    public class WSGenerator
    {
        /// <summary>
        /// Name of the template root folder, looked up under the template directory or the current
        /// directory; its whole content is copied into the output directory.
        /// </summary>
        const string WS_Temp_Root_Dir_Name = "InnovatorWebService.VS2005.template";
        /// <summary>
        /// Name of the project folder inside the template root; also the folder created under the
        /// output directory and the default service name.
        /// </summary>
        const string WS_Temp_Dir_Name = "InnovatorWebService";

        /// <summary>
        /// Service source file in App_Code that Run rewrites with the generated web methods
        /// inserted.
        /// </summary>
        const string ASMX_Source = "Innovator.asmx.cs";
        const string Project_File = "InnovatorWebService.csproj";

        /// <summary>
        /// Namespace written into every generated class file and used to fully qualify generated
        /// type references, so generated classes refer to each other as TargetNamespace.TypeName.
        /// </summary>
        const string TargetNamespace = "Aras.Tools.WebServices";

        /// <summary>
        /// Shared configuration set once in Main; the static generation methods read it through
        /// CurrentServiceConfig, so it must be initialised before Run.
        /// </summary>
        static ServiceConfig _sc;
        /// <summary>
        /// Copied project directory under the output directory; assigned at the end of
        /// CopyTemplateToOutputDir and used by Run and GenerateType as the base for App_Code.
        /// </summary>
        DirectoryInfo _template;
        string _output_dir;
        string _template_dir;
        string _service_name;

        [STAThread]
        static void Main(string[] args)
        {
            // Help is shown only when '-help' is the sole argument; alongside other arguments it
            // would be taken as the output directory.
            if (args.Length == 1 && args[0].Equals("-help"))
            {
                printHelp();

                return;
            }

            // Arguments are positional and a missing or whitespace-only one falls back to its
            // default, e.g. args { "out", "", "tpl" } gives output 'out', a null config file,
            // template dir 'tpl' and service name 'InnovatorWebService'.
            string output_dir = (args.Length > 0 && args[0].Trim().Length > 0) ? args[0] : ".";
            string conf_file = (args.Length > 1 && args[1].Trim().Length > 0) ? args[1] : null;
            string template_dir = (args.Length > 2 && args[2].Trim().Length > 0) ? args[2] : null;
            string ws_name = (args.Length > 3 && args[3].Trim().Length > 0) ? args[3] : WS_Temp_Dir_Name;

            // The configuration must be in _sc before Run, since every generation method reads
            // item types and actions from it; a null conf_file is passed to Init unchanged.
            _sc = new ServiceConfig();
            _sc.Init(conf_file);

            WSGenerator gen = new WSGenerator(output_dir, template_dir, ws_name);

            gen.Run();
        }

        internal static ServiceConfig CurrentServiceConfig
        {
            get { return _sc; }
        }

        /// <summary>
        /// The template copy happens during construction, so _template is set before Run can be
        /// called; a copy failure surfaces here as an ApplicationException and no generator is
        /// returned.
        /// </summary>
        private WSGenerator(string output_dir, string template_dir, string service_name)
        {
            _output_dir = output_dir;
            _template_dir = template_dir;
            _service_name = service_name;

            CopyTemplateToOutputDir();
        }

        /// <summary>
        /// Writes the item type classes first, then streams the copied service source line by line
        /// into a '.generated' sibling, replacing the ServiceName placeholder in the WebService
        /// attribute and inserting web methods after the region marker. Only when all of this
        /// succeeds is the original deleted and the '.generated' file renamed over it; on any
        /// exception the message is printed and the original service source stays as it was.
        /// </summary>
        private void Run()
        {
            StreamWriter output = null;
            // Set only after the whole copy loop finishes; the finally block uses it to decide
            // whether to replace the original file.
            bool success = false;
            string app_code_path = Path.Combine(_template.FullName, "App_Code");

            try
            {
                // Class files are written before the service source is read; a failure here, such
                // as an unknown custom return type, skips the rewrite entirely.
                GenerateTypes();

                using (StreamReader sr = new StreamReader(Path.Combine(app_code_path, ASMX_Source)))
                {
                    output = File.CreateText(
                        Path.Combine(
                            app_code_path,
                            string.Format(CultureInfo.InvariantCulture, "{0}.generated", ASMX_Source)));
                    // Unix newlines are used for all generated output, matching the class files
                    // written by GenerateType.
                    output.NewLine = "\n";

                    string inLine;
                    while ((inLine = sr.ReadLine()) != null)
                    {
                        // Only a line containing the exact WebService attribute text from the
                        // template is rewritten; any other line mentioning ServiceName is copied
                        // unchanged.
                        if (inLine.IndexOf("[WebService(Namespace = \"http://www.aras.com/\", Name = \"ServiceName\")]", StringComparison.Ordinal) != -1)
                        {
                            inLine = inLine.Replace("ServiceName", _service_name);
                            output.WriteLine(inLine);
                        }
                        else if (inLine.IndexOf("#region GENERATED WEB METHODS", StringComparison.Ordinal) != -1)
                        {
                            // The marker line itself is kept, followed by a blank line and all
                            // generated web methods, so they end up inside that region.
                            output.WriteLine(inLine);
                            output.WriteLine("");
                            GenerateTypeMethods(output);
                        }
                        else
                        {
                            output.WriteLine(inLine);
                        }
                    }
                }

                success = true;
            }
            catch (Exception exc)
            {
                Console.WriteLine(exc.Message);
            }
            finally
            {
                // Closing flushes the generated content and releases the file before it is moved
                // below.
                if (output != null)
                    output.Close();

                if (success)
                {
                    // File.Move does not overwrite an existing target, so the original must be
                    // deleted first.
                    File.Delete(Path.Combine(app_code_path, ASMX_Source));

                    File.Move(
                        Path.Combine(
                            app_code_path,
                            string.Format(CultureInfo.InvariantCulture, "{0}.generated", ASMX_Source)),
                        Path.Combine(app_code_path, ASMX_Source));
                }
            }
        }

        /// <summary>
        /// Emits web methods for every configured item type that has an Actions table, one group
        /// per action key, in the tables' enumeration order. 'get' produces a plain get, a config
        /// get when the type has config paths, and a get-by-AML method; 'edit', 'add' and 'delete'
        /// map to their own generators; any other key is a custom action whose method name and
        /// return type come from the action's value.
        /// </summary>
        private static void GenerateTypeMethods(StreamWriter sw)
        {
            foreach (DictionaryEntry config_entry in CurrentServiceConfig.ItemTypeConfigs)
            {
                ItemTypeConfig itc = (ItemTypeConfig)config_entry.Value;
                // Types with no Actions table produce no web methods, though GenerateTypes still
                // writes their class file.
                System.Collections.ICollection supported_actions = (itc.Actions == null) ? null : itc.Actions.Keys;

                if (supported_actions != null)
                {
                    foreach (string action in supported_actions)
                    {
                        switch (action)
                        {
                            case "get":
                                GenerateGet(sw, itc);

                                if (itc.ConfigPaths.Count > 0)
                                    GenerateGetConfig(sw, itc);

                                _generateGetAml(sw, itc);

                                break;
                            case "edit":
                                GenerateEdit(sw, itc);

                                break;
                            case "add":
                                GenerateAdd(sw, itc);

                                break;
                            case "delete":
                                GenerateDelete(sw, itc);

                                break;
                            default:
                                GenerateCustomActionMethod(sw, itc, action);

                                break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes one class file per configured item type, including types without actions, which
        /// other generated classes can reference as property or relationship types.
        /// </summary>
        private void GenerateTypes()
        {
            foreach (DictionaryEntry itc_entry in CurrentServiceConfig.ItemTypeConfigs)
                GenerateType(((ItemTypeConfig)itc_entry.Value));
        }

        /// <summary>
        /// Writes App_Code/&lt;TypeName&gt;.cs, overwriting any template file of that name. The
        /// class gets a private field and public property per configured property, a public array
        /// field per relationship subtype, a parameterless constructor, and the
        /// ConvertToItem/ConvertFromItem pair that maps between the class and item AML.
        /// </summary>
        private void GenerateType(ItemTypeConfig itc)
        {
            string app_code_path = Path.Combine(_template.FullName, "App_Code");

            // generate class files for every configured server type
            using (StreamWriter sw = File.CreateText(
                Path.Combine(
                    app_code_path,
                    string.Format(CultureInfo.InvariantCulture, "{0}.cs", itc.TypeName))))
            {
                sw.NewLine = "\n";
                sw.WriteLine("using System;");
                sw.WriteLine("using System.Globalization;");
                sw.WriteLine("using Aras.IOM;\n");
                
                // Aliases go before the namespace declaration because C# only allows using
                // directives ahead of namespace members in a file.
                DefineNullableTypes(sw);

                sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "namespace {0}", TargetNamespace));
                sw.WriteLine("{");

                sw.WriteLine("\tpublic class {0} : IInnovatorWSO", itc.TypeName);
                sw.WriteLine("\t{");

                // property config statements
                foreach (DictionaryEntry pc_entry in itc.Properties)
                {
                    // Item-typed properties get a TargetNamespace prefix so the field type names
                    // the generated class of the referenced item type; other types are written
                    // exactly as MapType returns them.
                    Property pc = (Property)pc_entry.Value;

                    // map property type
                    string complex_prefix = (pc.Type == Property.PType.Item) ? 
                        string.Format(CultureInfo.InvariantCulture, "{0}.", TargetNamespace) : "";

                    // private field
                    sw.WriteLine("\t\tprivate {0}{1} {2};\n", 
                        complex_prefix, pc.MapType( pc.Type), pc.FieldName);

                    // property accessors
                    sw.WriteLine("\t\t[System.Xml.Serialization.XmlElementAttribute(IsNullable=true)]");
                    // The XmlElementAttribute(IsNullable=true) written just before makes null
                    // values serialize as explicit nil elements instead of being omitted.
                    sw.WriteLine("\t\tpublic {0}{1} {2}", 
                        complex_prefix, pc.MapType(pc.Type), pc.PropertyName);
                    sw.WriteLine("\t\t{");

                    // get accessor
                    sw.Write("\t\t\tget { ");
                    sw.Write("return {0}; ", pc.FieldName);
                    sw.WriteLine("}");

                    // set accessor
                    sw.Write("\t\t\tset { ");
                    sw.Write("{0} = value; ", pc.FieldName);
                    sw.WriteLine("}");

                    sw.WriteLine("\t\t}\n");
                }

                // relships
                foreach (DictionaryEntry subtype_de in itc.Subtypes)
                {
                    ItemTypeConfig subtype = (ItemTypeConfig)subtype_de.Value;

                    // Relationship subtypes become public array fields named by the subtype's
                    // VarName; ConvertToItem reads them and ConvertFromItem fills them.
                    sw.WriteLine("\t\tpublic {0}.{1}[] {2};", 
                        TargetNamespace, subtype.TypeName, subtype.VarName);
                }
                
                // A public parameterless constructor is required for XML serialization of the web
                // method parameters and results.
                sw.WriteLine("\n\t\tpublic {0}()", itc.TypeName);
                sw.WriteLine("\t\t{}\n");

                GenerateConvertToItemMethod(sw, itc);
                GenerateConvertFromItemMethod(sw, itc);

                sw.WriteLine("\t}");
                sw.WriteLine("}");
            }
        }

        /// <summary>
        /// Writes using aliases so generated code can always say NullableIntType, NullableFloatType
        /// and so on. In NullableCompatMode they point to the NullableInt-style types in
        /// TargetNamespace, otherwise to System.Nullable&lt;T&gt;. ConvertFromItem follows the same
        /// switch, because in compat mode values are assigned through .Value after construction.
        /// </summary>
        private static void DefineNullableTypes(StreamWriter sw)
        {
            if (CurrentServiceConfig.NullableCompatMode)
            {
                sw.WriteLine("using NullableIntType = {0}.NullableInt;", TargetNamespace);
                sw.WriteLine("using NullableFloatType = {0}.NullableFloat;", TargetNamespace);
                sw.WriteLine("using NullableDecimalType = {0}.NullableDecimal;", TargetNamespace);
                sw.WriteLine("using NullableBoolType = {0}.NullableBool;", TargetNamespace);
                sw.WriteLine("using NullableDateTimeType = {0}.NullableDateTime;\n", TargetNamespace);
            }
            else
            {
                sw.WriteLine("using NullableIntType = System.Nullable<int>;");
                sw.WriteLine("using NullableFloatType = System.Nullable<float>;");
                sw.WriteLine("using NullableDecimalType = System.Nullable<decimal>;");
                sw.WriteLine("using NullableBoolType = System.Nullable<bool>;");
                sw.WriteLine("using NullableDateTimeType = System.Nullable<System.DateTime>;\n");
            }
        }

        /// <summary>
        /// Emits ConvertToItem, which builds an AML Item string from the object's non-null fields
        /// and loads it into a new Item from the given innovator. For get it adds select, levels
        /// and config_path attributes; otherwise it adds the id when one is set. For every action
        /// except delete it then writes one element per non-null property and a Relationships block
        /// from the subtype arrays.
        /// </summary>
        private static void GenerateConvertToItemMethod(StreamWriter sw, ItemTypeConfig itc)
        {
            sw.WriteLine("\t\tpublic Item ConvertToItem(Innovator innovator, string action, int levels)");
            sw.WriteLine("\t\t{");

            sw.WriteLine("\t\t\tstring aml = \"\";");
            sw.WriteLine("\t\t\tstring attrs = string.Empty;");
            sw.WriteLine("\t\t\tstring cond = string.Empty;");

            // The emitted code reads a p_id field, so the configured properties must yield a field
            // with that name for the generated class to compile; a blank or whitespace id counts
            // as absent.
            sw.WriteLine("\n\t\t\tbool has_id = this.p_id != null && this.p_id.Trim().Length > 0;");
            sw.WriteLine("\n\t\t\tif (action == InnAction.StdAction(StdAction.Get))");
            sw.WriteLine("\t\t\t{");

            bool has_gconf = false;
            // config_path is only emitted when the type has config paths, and then only for calls
            // with levels above zero.
            if (itc.ConfigPaths.Count > 0)
            {
                has_gconf = true;
                sw.WriteLine("\t\t\t\tstring cpath_attr = (levels > 0) ? \"config_path='{0}'\" : string.Empty;", 
                    itc.GetAMLConfigPath());
            }
            else
            {
                sw.WriteLine("\t\t\t\tstring cpath_attr = string.Empty;");
            }

            // Example: levels 2 gives levels='2'; levels 0 gives an empty string, so such requests
            // carry no levels attribute.
            sw.WriteLine("\t\t\t\tstring levels_attr = (levels > 0) ? string.Format(CultureInfo.InvariantCulture, \"levels='{0}'\", levels) : string.Empty; ");
            // With config paths, deep requests use GetSelectList(false) and shallow ones
            // GetSelectList(true); without config paths the true list is always used.
            if (has_gconf)
                sw.WriteLine("\t\t\t\tstring select_attr = (levels > 0) ? \"select='{0}'\" : \"select='{1}'\";", 
                    itc.GetSelectList(false), itc.GetSelectList(true));
            else
                sw.WriteLine("\t\t\t\tstring select_attr = \"select='{0}'\";",
                    itc.GetSelectList(true));

            // Empty parts simply leave extra spaces in the attribute list.
            sw.WriteLine("\t\t\t\tattrs = string.Format(CultureInfo.InvariantCulture, \"{0} {1} {2}\", select_attr, levels_attr, cpath_attr);");
            sw.WriteLine("\t\t\t}");
            sw.WriteLine("\t\t\telse if (has_id)");
            sw.WriteLine("\t\t\t{");
            // For non-get actions the id is XML-escaped before going into the single-quoted
            // attribute.
            sw.WriteLine("\t\t\t\tattrs = string.Format(CultureInfo.InvariantCulture, \"id='{0}'\", System.Security.SecurityElement.Escape(this.p_id));");
            sw.WriteLine("\t\t\t}");

            // An edit without an id becomes an add: with action 'edit' and p_id empty, aml_action
            // is 'add', so the item is created rather than updated.
            sw.WriteLine("\t\t\tstring aml_action = (action == InnAction.StdAction(StdAction.Edit) && !has_id) ? InnAction.StdAction(StdAction.Add) : action;");
            // The item type name is fixed at generation time from itc.Name; only the action and
            // attributes are filled in at run time.
            sw.WriteLine("\t\t\taml += string.Format(CultureInfo.InvariantCulture, \"<Item type=" + string.Format(CultureInfo.InvariantCulture, "'{0}'", itc.Name) + " action='{0}' {1}>\", aml_action, attrs);");
            // Delete requests carry only the identifying attributes; no property values or
            // relationships are written.
            sw.WriteLine("\n\t\t\tif (action != InnAction.StdAction(StdAction.Delete))");
            sw.WriteLine("\t\t\t{");

            foreach (DictionaryEntry de in itc.Properties)
            {
                Property p = (Property)de.Value;

                // Each property is written only when its field is non-null, so unset fields are
                // left out of the request rather than cleared.
                sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\t\t\tif (this.{0} != null)", p.FieldName));
                sw.WriteLine("\t\t\t\t{");

                sw.WriteLine("\t\t\t\t\ttry");
                // Item-typed properties are nested as child Item AML, with action 'get' when the
                // referenced object has an id and 'add' when it does not, always at levels 0.
                if (p.Type == Property.PType.Item)
                {
                    sw.WriteLine("\t\t\t\t\t{");
                    sw.WriteLine("\t\t\t\t\t\tstring item_action = \"get\";");
                    sw.WriteLine("\t\t\t\t\t\tif (this.{0}.Id == null || this.{0}.Id.Trim().Length == 0)", p.FieldName);
                    sw.WriteLine("\t\t\t\t\t\t\titem_action = \"add\";");
                    sw.WriteLine("\t\t\t\t\t\tItem {0}_item = this.{0}.ConvertToItem(innovator, item_action, 0 );", p.FieldName);
                    sw.WriteLine("\t\t\t\t\t\taml += string.Format(CultureInfo.InvariantCulture, \"" + string.Format(CultureInfo.InvariantCulture, "<{0}>", p.Name) + "{0}" + string.Format(CultureInfo.InvariantCulture, "</{0}>\", {1}_item.node.OuterXml );", p.Name, p.FieldName));
                    sw.WriteLine("\t\t\t\t\t}");
                }
                else if (p.Type == Property.PType.String || p.Type == Property.PType.Text)
                {
                    sw.WriteLine("\t\t\t\t\t{");
                    // The emitted wildcard handling looks only at the first '*'. Traced: 'ab*' has
                    // indx 2 with 'b' before it, so condition='like' is added; '*x' at indx 0 is
                    // also 'like'; 'a\*' has a backslash before the star, so escape is set, the
                    // backslash is removed giving 'a*', and no condition is added; a value with no
                    // star has indx -1 and no condition.
                    sw.WriteLine("\t\t\t\t\t\tint indx = this.{0}.IndexOf(\"*\", StringComparison.OrdinalIgnoreCase);", p.FieldName);
                    sw.WriteLine("\t\t\t\t\t\tbool escape = false;");
                    // The doubled escaping here emits a one-backslash string literal; escape is
                    // only assigned when indx > 0, because the || short-circuits when indx is 0.
                    sw.WriteLine("\t\t\t\t\t\tif (indx == 0 || (indx > 0 && !(escape =(this.{0}.Substring(indx - 1, 1) == \"\\\\\"))))", p.FieldName);
                    sw.WriteLine("\t\t\t\t\t\t\tcond = \" condition='like'\";");
                    sw.WriteLine("\t\t\t\t\t\telse");
                    sw.WriteLine("\t\t\t\t\t\t{");
                    sw.WriteLine("\t\t\t\t\t\t\tcond = string.Empty;");
                    sw.WriteLine("\t\t\t\t\t\t\tif (escape)");
                    // This changes the object's own field, so after the call the property holds
                    // the unescaped value.
                    sw.WriteLine("\t\t\t\t\t\t\t\tthis.{0} = this.{0}.Substring(0, indx - 1) + this.{0}.Substring(indx, this.{0}.Length - indx);", p.FieldName);
                    sw.WriteLine("\t\t\t\t\t\t}");
                    // The string value is XML-escaped; the condition attribute, if any, goes
                    // inside the opening tag.
                    sw.WriteLine("\t\t\t\t\t\taml += string.Format(CultureInfo.InvariantCulture, \"" + string.Format(CultureInfo.InvariantCulture, "<{0}", p.Name) + "{0}>{1}" + string.Format(CultureInfo.InvariantCulture, "</{0}>\", cond, System.Security.SecurityElement.Escape(this.{1}));", p.Name, p.FieldName));
                    sw.WriteLine("\t\t\t\t\t}");
                }
                else if (p.Type == Property.PType.Boolean)
                {
                    sw.WriteLine("\t\t\t\t\t{");
                    // Booleans are sent as '1' or '0'; ConvertFromItem accepts '1' or any casing
                    // of 'true' back as true.
                    sw.WriteLine("\t\t\t\t\t\taml += string.Format(CultureInfo.InvariantCulture, \"" + string.Format(CultureInfo.InvariantCulture, "<{0}>", p.Name) + "{0}" + string.Format(CultureInfo.InvariantCulture, "</{0}>\", this.{1}.Value ? \"1\" : \"0\" );", p.Name, p.FieldName));
                    sw.WriteLine("\t\t\t\t\t}");
                }
                else if (p.Type == Property.PType.Date)
                {
                    sw.WriteLine("\t\t\t\t\t{");
                    // Dates use the fixed invariant pattern yyyy-MM-ddTHH:mm:ss, with no fraction
                    // or time zone.
                    sw.WriteLine("\t\t\t\t\t\taml += string.Format(CultureInfo.InvariantCulture, \"" + string.Format(CultureInfo.InvariantCulture, "<{0}>", p.Name) + "{0}" + string.Format(CultureInfo.InvariantCulture, "</{0}>\", this.{1}.Value.ToString(\"yyyy-MM-ddTHH:mm:ss\", CultureInfo.InvariantCulture));", p.Name, p.FieldName));
                    sw.WriteLine("\t\t\t\t\t}");
                }
                else
                {
                    sw.WriteLine("\t\t\t\t\t{");
                    sw.WriteLine("\t\t\t\t\t\tcond = string.Empty;");
                    // Remaining types are written from .Value, formatted through string.Format
                    // with the invariant culture; cond is cleared so a wildcard condition set by
                    // an earlier string property does not carry over.
                    sw.WriteLine("\t\t\t\t\t\taml += string.Format(CultureInfo.InvariantCulture, \"" + string.Format(CultureInfo.InvariantCulture, "<{0}", p.Name) + "{0}>{1}" + string.Format(CultureInfo.InvariantCulture, "</{0}>\", cond, this.{1}.Value);", p.Name, p.FieldName));
                    sw.WriteLine("\t\t\t\t\t}");
                }

                sw.WriteLine("\t\t\t\t\tcatch (Exception exc)");
                sw.WriteLine("\t\t\t\t\t{");
                // Failures are rethrown with the field name followed by the inner stack trace as
                // the message, keeping the original exception as inner.
                sw.WriteLine("\t\t\t\t\t\tthrow new Exception(\"{0}\" + exc.StackTrace, exc);", p.FieldName);
                sw.WriteLine("\t\t\t\t\t}");

                sw.WriteLine("\t\t\t\t}");
            }

            // relationships
            if (itc.Subtypes.Count > 0)
            {
                // Relationships are emitted only when at least one subtype array is non-null; the
                // generated condition ORs them, e.g. two subtypes a and b give 'if (a != null || b
                // != null)'.
                sw.Write("\t\t\t\tif (");
                // The flag starts false, becomes true after the first term, and from then on
                // writes ' || ' before each later term.
                bool first = false;
                foreach (DictionaryEntry subtype_de in itc.Subtypes)
                {
                    ItemTypeConfig subtype = (ItemTypeConfig)subtype_de.Value;

                    if (first) sw.Write(" || ");
                    else first = true;

                    sw.Write("{0} != null", subtype.VarName);
                }

                sw.WriteLine(")");
                sw.WriteLine("\t\t\t\t{");
                sw.WriteLine("\t\t\t\t\taml += \"<Relationships>\";");

                foreach (DictionaryEntry subtype_de in itc.Subtypes)
                {
                    ItemTypeConfig subtype = (ItemTypeConfig)subtype_de.Value;
                    
                    sw.WriteLine("\t\t\t\t\tif ({0} != null && {0}.Length > 0)", subtype.VarName);
                    sw.WriteLine("\t\t\t\t\t{");
                    sw.WriteLine("\t\t\t\t\t\tforeach ({0}.{1} {2}_obj in {2})", TargetNamespace, subtype.TypeName, subtype.VarName);
                    sw.WriteLine("\t\t\t\t\t\t{");
                    // Each relationship object is converted with the parent's action and levels 0;
                    // under edit, one without an id becomes an add by the same rule. A non-null
                    // but empty array still opens the block, producing an empty Relationships
                    // element.
                    sw.WriteLine("\t\t\t\t\t\t\tItem {0}_item = {0}_obj.ConvertToItem(innovator, action, 0);", subtype.VarName);
                    sw.WriteLine("\t\t\t\t\t\t\taml += {0}_item.node.OuterXml;", subtype.VarName);
                    sw.WriteLine("\t\t\t\t\t\t}");
                    sw.WriteLine("\t\t\t\t\t}");
                }

                sw.WriteLine("\t\t\t\t\taml += \"</Relationships>\";");
                sw.WriteLine("\t\t\t\t}");
            }

            sw.WriteLine("\t\t\t}");

            sw.WriteLine("\t\t\taml += \"</Item>\";");
            sw.WriteLine("\t\t\tItem item = innovator.newItem();");
            // The assembled string is loaded into a fresh Item from the passed innovator, which
            // ConvertToItem returns.
            sw.WriteLine("\t\t\titem.loadAML(aml);\n");
            sw.WriteLine("\t\t\treturn item;");

            sw.WriteLine("\t\t}\n");
        }

        /// <summary>
        /// Emits the static ConvertFromItem, which turns a response Item, single or collection,
        /// into an array of generated objects. Each property is read from the item, skipped when
        /// null or empty, and parsed with the invariant culture into the field's type.
        /// Relationships are read by name and converted recursively through the subtype class's own
        /// ConvertFromItem.
        /// </summary>
        private static void GenerateConvertFromItemMethod(StreamWriter sw, ItemTypeConfig itc)
        {
            string type = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", TargetNamespace, itc.TypeName);
            sw.WriteLine("\t\tpublic static {0}[] ConvertFromItem(Item response)", type);
            sw.WriteLine("\t\t{");
            // A collection yields one element per node and anything else a one-element array; e.g.
            // a response of three items gives size 3 and three converted objects.
            sw.WriteLine("\t\t\tint size = (response.isCollection()) ? response.nodeList.Count : 1;");
            sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\t\t{0}[] array = new {0}[size];\n", type));
            sw.WriteLine("\t\t\tstring pvalue;");

            // ipvalue is declared only when the type has an Item-typed property, the only case
            // whose emitted code reads it.
            if (itc.HasItemProperties())
                sw.WriteLine("\t\t\tItem ipvalue;");

            sw.WriteLine("\t\t\tfor (int i = 0; i < size; i++)");
            sw.WriteLine("\t\t\t{");

            string var_obj = string.Format(CultureInfo.InvariantCulture, "{0}_obj", itc.VarName);
            sw.WriteLine("\t\t\t\tItem next_item = (response.isCollection()) ? response.getItemByIndex(i) : response;");
            sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\t\t\t{0} {1} = new {0}();", type, var_obj));

            foreach (DictionaryEntry de in itc.Properties)
            {
                Property p = (Property)de.Value;

                Property.PType ptype = p.Type;
                string name = p.Name;
                string field_name = p.FieldName;

                string pvalue_name = "pvalue";
                // The id is read with getID(); every other property goes through getProperty with
                // its configured name.
                string method_name = (name == "id") ? "getID()" : string.Format(CultureInfo.InvariantCulture, "getProperty(\"{0}\")", name);

                // Empty strings count as missing, so the field stays null instead of reaching a
                // parse call.
                string ifline = string.Format(CultureInfo.InvariantCulture, "\t\t\t\tif ({0} != null && {0}.Length > 0)", pvalue_name);

                string pstmt = string.Empty;
                string new_stmt = string.Empty;
                string preline = string.Empty;
                string postline = string.Empty;
                // The switch sets up to four pieces: pstmt, a statement run before assignment;
                // new_stmt, '.Value' when compat mode assigns into a freshly made wrapper; and
                // preline/postline, which wrap the value in a parse call. String, Text and any
                // unlisted type leave all four empty, so the raw string is assigned.
                switch (ptype)
                {
                    case Property.PType.Integer:
                        if (CurrentServiceConfig.NullableCompatMode)
                        {
                            // Traced for Integer field p_qty on object x_obj in compat mode:
                            // 'x_obj.p_qty = new NullableIntType();' then 'x_obj.p_qty.Value =
                            // System.Int32.Parse(pvalue, CultureInfo.InvariantCulture);'. Without
                            // compat mode only 'x_obj.p_qty = System.Int32.Parse(...)' is written,
                            // relying on the implicit conversion to Nullable<int>.
                            pstmt = "\t\t\t\t\t{1}.{0} = new NullableIntType();";
                            new_stmt = ".Value";
                        }
                        preline = "System.Int32.Parse(";
                        postline = ", CultureInfo.InvariantCulture)";
                        break;
                    case Property.PType.Float:
                        if (CurrentServiceConfig.NullableCompatMode)
                        {
                            pstmt = "\t\t\t\t\t{1}.{0} = new NullableFloatType();";
                            new_stmt = ".Value";
                        }
                        preline = "System.Single.Parse(";
                        postline = ", CultureInfo.InvariantCulture)";
                        break;
                    case Property.PType.Decimal:
                        if (CurrentServiceConfig.NullableCompatMode)
                        {
                            pstmt = "\t\t\t\t\t{1}.{0} = new NullableDecimalType();";
                            new_stmt = ".Value";
                        }
                        preline = "System.Decimal.Parse(";
                        postline = ", CultureInfo.InvariantCulture)";
                        break;
                    case Property.PType.Boolean:
                        if (CurrentServiceConfig.NullableCompatMode)
                        {
                            // Booleans are normalised first: '1' or any casing of 'true' becomes
                            // TrueString and anything else FalseString, so Boolean.Parse always
                            // gets a value it accepts.
                            pstmt = "\t\t\t\t\t{1}.{0} = new NullableBoolType();\n" +
                                "\t\t\t\t\tif (pvalue == \"1\" || pvalue.ToUpperInvariant() == \"TRUE\")\n\t\t\t\t\t\tpvalue = Boolean.TrueString;\n\t\t\t\t\telse\n\t\t\t\t\t\tpvalue = Boolean.FalseString;";
                            new_stmt = ".Value";
                        }
                        else
                        {
                            pstmt = "\t\t\t\t\tif (pvalue == \"1\" || pvalue.ToUpperInvariant() == \"TRUE\")\n\t\t\t\t\t\tpvalue = Boolean.TrueString;\n\t\t\t\t\telse\n\t\t\t\t\t\tpvalue = Boolean.FalseString;";
                        }
                        preline = "System.Boolean.Parse(";
                        postline = ")";
                        break;
                    case Property.PType.Date:
                        if (CurrentServiceConfig.NullableCompatMode)
                        {
                            pstmt = "\t\t\t\t\t{1}.{0} = new NullableDateTimeType();";
                            new_stmt = ".Value";
                        }
                        preline = "System.DateTime.Parse(";
                        postline = ", CultureInfo.InvariantCulture)";
                        break;
                    case Property.PType.Item:
                        // Item properties read the nested item with getPropertyItem, test only for
                        // null, and convert it with the referenced class's ConvertFromItem, taking
                        // element [0].
                        pvalue_name = "ipvalue";
                        method_name = string.Format(CultureInfo.InvariantCulture, "getPropertyItem(\"{0}\")", name);
                        ifline = string.Format(CultureInfo.InvariantCulture, "\t\t\t\tif ({0} != null)", pvalue_name);

                        preline = string.Format(CultureInfo.InvariantCulture, "{0}.{1}.ConvertFromItem(", TargetNamespace, p.MapType(ptype));
                        postline = ")[0]";
                        break;
                }

                // pstmt is written through the format overload with {0} as field name and {1} as
                // object variable, so it must not contain other braces.
                sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\t\t\t{0} = next_item.{1};", pvalue_name, method_name));
                sw.WriteLine(ifline);
                sw.WriteLine("\t\t\t\t{");
                if (pstmt.Length > 0)
                    sw.WriteLine(pstmt, field_name, var_obj);
                // Arguments map as {4}.{0}{1} = {2}{5}{3}: object, field, optional .Value, parse
                // prefix, value variable, parse suffix.
                sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\t\t\t\t{4}.{0}{1} = {2}{5}{3};", field_name, new_stmt, preline, postline, var_obj, pvalue_name));
                sw.WriteLine("\t\t\t\t}\n");
            }

            foreach (DictionaryEntry relemntType in itc.Subtypes)
            {
                ItemTypeConfig sub_itc = (ItemTypeConfig)relemntType.Value;

                // Relationships are fetched by the subtype's item type Name and stored in the
                // field named by its VarName; with no matching relationships that array field
                // stays null.
                sw.WriteLine("\t\t\t\tItem {0}_rels = next_item.getRelationships(\"{1}\");", sub_itc.VarName, sub_itc.Name);
                sw.WriteLine("\t\t\t\tif ({0}_rels.nodeList.Count > 0)", sub_itc.VarName);
                sw.WriteLine("\t\t\t\t\t{0}.{1} = {2}.{3}.ConvertFromItem({1}_rels);\n", var_obj, sub_itc.VarName, TargetNamespace, sub_itc.TypeName);
            }

            sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\t\t\tarray[i] = {0};", var_obj));
            sw.WriteLine("\t\t\t}\n");
            sw.WriteLine("\t\t\treturn array;");
            sw.WriteLine("\t\t}");
        }

        /// <summary>
        /// Emits Get&lt;TypeName&gt;, which sends the request object with action 'get' and levels
        /// 0.
        /// </summary>
        private static void GenerateGet(StreamWriter sw, ItemTypeConfig itc)
        {
            _generateGet(sw, itc, false);
        }

        /// <summary>
        /// Emits Get&lt;TypeName&gt;Config, the same get but with the type's configured Levels
        /// passed instead of 0.
        /// </summary>
        private static void GenerateGetConfig(StreamWriter sw, ItemTypeConfig itc)
        {
            _generateGet(sw, itc, true);
        }

        /// <summary>
        /// Shared body for both get variants; levels is baked into the emitted call as a literal,
        /// and the whole converted array is returned, so callers get every item in the response.
        /// </summary>
        private static void _generateGet(StreamWriter sw, ItemTypeConfig itc, bool is_config)
        {
            string clas = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", TargetNamespace, itc.TypeName);
            string type = (is_config) ? 
                string.Format(CultureInfo.InvariantCulture, "Get{0}Config", itc.TypeName) :
                string.Format(CultureInfo.InvariantCulture, "Get{0}", itc.TypeName);

            sw.WriteLine("\t\t[WebMethod(EnableSession = true, Description=\"Get items.\")]");
            sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\tpublic {0}[] {1}({0} request)", clas, type));
            sw.WriteLine("\t\t{");

            int levels = (is_config) ? itc.Levels : 0;

            sw.WriteLine("\t\t\tItem response = this._SendRequest(request, \"get\", {0});", levels);
            sw.WriteLine("\t\t\treturn {0}.ConvertFromItem(response);", clas);
            sw.WriteLine("\t\t}\n");
        }

        /// <summary>
        /// Emits Get&lt;TypeName&gt;ByAml, which passes caller-supplied AML to the one-argument
        /// _SendRequest and converts the result with this type's class.
        /// </summary>
        private static void _generateGetAml(StreamWriter sw, ItemTypeConfig itc)
        {
            string clas = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", TargetNamespace, itc.TypeName);
            string type = string.Format(CultureInfo.InvariantCulture, "Get{0}ByAml", itc.TypeName);

            sw.WriteLine("\t\t[WebMethod(EnableSession = true, Description=\"Get items by aml criteria.\")]");
            sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\tpublic {0}[] {1}(string aml)", clas, type));
            sw.WriteLine("\t\t{");

            sw.WriteLine("\t\t\tItem response = this._SendRequest(aml);");
            sw.WriteLine("\t\t\treturn {0}.ConvertFromItem(response);", clas);
            sw.WriteLine("\t\t}\n");
        }

        /// <summary>
        /// Edit and Add return only the first converted object, element [0], of the response.
        /// </summary>
        private static void GenerateEdit(StreamWriter sw, ItemTypeConfig itc)
        {
            string clas = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", TargetNamespace, itc.TypeName);

            sw.WriteLine("\t\t[WebMethod(EnableSession = true, Description=\"Edit item.\")]");
            sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\tpublic {0} Edit{1}({0} request)", clas, itc.TypeName));
            sw.WriteLine("\t\t{");
            sw.WriteLine("\t\t\tItem response = this._SendRequest(request, \"edit\", 0);");
            sw.WriteLine("\t\t\treturn {0}.ConvertFromItem(response)[0];", clas);
            sw.WriteLine("\t\t}\n");
        }

        private static void GenerateAdd(StreamWriter sw, ItemTypeConfig itc)
        {
            string clas = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", TargetNamespace, itc.TypeName);

            sw.WriteLine("\t\t[WebMethod(EnableSession = true, Description=\"Add new Item.\")]");
            sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\tpublic {0} Add{1}({0} request)", clas, itc.TypeName));
            sw.WriteLine("\t\t{");
            sw.WriteLine("\t\t\tItem response = this._SendRequest(request, \"add\", 0);");
            sw.WriteLine("\t\t\treturn {0}.ConvertFromItem(response)[0];", clas);
            sw.WriteLine("\t\t}\n");
        }

        /// <summary>
        /// Delete sends the request with action 'delete' and returns nothing, so the response is
        /// discarded.
        /// </summary>
        private static void GenerateDelete(StreamWriter sw, ItemTypeConfig itc)
        {
            string clas = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", TargetNamespace, itc.TypeName);

            sw.WriteLine("\t\t[WebMethod(EnableSession = true, Description=\"Delete Item.\")]");
            sw.WriteLine(string.Format(CultureInfo.InvariantCulture, "\t\tpublic void Delete{1}({0} request)", clas, itc.TypeName));
            sw.WriteLine("\t\t{");
            sw.WriteLine("\t\t\tthis._SendRequest(request, \"delete\", 0);");
            sw.WriteLine("\t\t}\n");
        }

        /// <summary>
        /// Emits a web method for a custom action. The action's value has the form 'name' or
        /// 'name:ReturnType', optionally with '[]'; spaces in the name become underscores and the
        /// method is named name + TypeName. Traced: value 'Do Thing:Doc[]' on type Doc gives method
        /// Do_ThingDoc returning TargetNamespace.Doc[] and sending action 'Do_Thing'. A return type
        /// of 'string' in any casing, or none, makes the method return the response's XML text.
        /// </summary>
        private static void GenerateCustomActionMethod(StreamWriter sw, ItemTypeConfig itc, string action)
        {
            string param_value = (string)itc.Actions[action];

            string method_name = null;
            ItemTypeConfig ritc = null; string return_type;
            bool return_array = false;

            // attempt to extract name and return type of the method
            string[] method_parts = param_value.Split(':');
            method_name = method_parts[0].Trim().Replace(" ", "_");
            if (method_parts.Length > 1)
            {
                string return_part = method_parts[1].Split('[')[0].Trim();
                if (return_part.ToUpperInvariant() != "STRING")
                {
                    ritc = (ItemTypeConfig)CurrentServiceConfig.ItemTypeConfigs[return_part];
                    // An unknown return type stops generation with an ArgumentException, which Run
                    // catches and reports, leaving the service source unchanged.
                    if (ritc == null) throw new ArgumentException(
                        string.Format(CultureInfo.InvariantCulture,
                        "Unknown return type for custom method '{0}' in type '{1}'", return_part, itc.TypeName));

                    // The array marker is searched for anywhere after the colon; 'string[]' still
                    // returns a single string because this branch is skipped.
                    return_array = method_parts[1].
                        IndexOf("[]", StringComparison.OrdinalIgnoreCase) > -1;
                }
            }

            return_type = (ritc != null) ?
                string.Format(CultureInfo.InvariantCulture, "{0}.{1}", TargetNamespace, ritc.TypeName) :
                "string";

            string req_type = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", TargetNamespace, itc.TypeName);
            string array_suffix = (return_array) ? "[]" : string.Empty;

            sw.WriteLine("\t\t[WebMethod(EnableSession = true, Description=\"{0} item.\")]", method_name);
            sw.WriteLine("\t\tpublic {0}{1} {2}{3}( {4} request )", return_type, array_suffix, method_name, itc.TypeName, req_type);
            sw.WriteLine("\t\t{");
            // The request action is the underscored method name, not the original action key.
            sw.WriteLine("\t\t\tItem response = this._SendRequest(request, \"{0}\", 0);", method_name);
            if (ritc == null)
            {
                sw.WriteLine("\t\t\treturn response.dom.OuterXml;");
            }
            else
            {
                string array_index = (return_array) ? string.Empty : "[0]";
                sw.WriteLine("\t\t\treturn {0}.ConvertFromItem(response){1};", return_type, array_index);
            }
            sw.WriteLine("\t\t}\n");
        }

        /// <summary>
        /// Copies the whole template root, the InnovatorWebService.VS2005.template folder under the
        /// template dir or current dir, into the output directory, so its InnovatorWebService
        /// folder becomes the working project. For example, output 'out' with no template dir
        /// copies that root from the current directory into 'out' and sets _template to
        /// out/InnovatorWebService. An earlier project folder at that path is deleted first, and
        /// each failure is rethrown as an ApplicationException with the cause inside.
        /// </summary>
        private void CopyTemplateToOutputDir()
        {
            string root_dir = (_template_dir != null) ?
                _template_dir : Directory.GetCurrentDirectory();

            root_dir = Path.Combine(root_dir, WS_Temp_Root_Dir_Name);

            string template_dir = Path.Combine(root_dir, WS_Temp_Dir_Name);
            string output_dir = Path.Combine(_output_dir, WS_Temp_Dir_Name);

            DirectoryInfo di_template = new DirectoryInfo(template_dir);
            DirectoryInfo di_output = new DirectoryInfo(output_dir);

            // Comparing full paths blocks the case where deleting the old output project would
            // remove the template itself.
            if (di_template.FullName == di_output.FullName)
                throw new ApplicationException(
                    string.Format(CultureInfo.CurrentCulture, "The temporary directory for the web service project can't be the same " +
                    "as the web service template source directory '{0}'", di_template.FullName));

            try
            {
                // Only the project folder is removed, recursively; other files already in the
                // output directory stay and may be overwritten by the copy.
                if (Directory.Exists(output_dir))
                    Directory.Delete(output_dir, true);
            }
            catch (Exception exc)
            {
                throw new ApplicationException(
                    string.Format(CultureInfo.CurrentCulture, "Failed to remove existing temporary directory '{0}'",
                    output_dir), exc);
            }

            DirectoryInfo _root = new DirectoryInfo(root_dir);
            DirectoryInfo _adir = new DirectoryInfo(_output_dir);

            if (!_adir.Exists)
            {
                try
                {
                    Directory.CreateDirectory(_adir.FullName);
                }
                catch (Exception exc)
                {
                    throw new ApplicationException(
                        string.Format(CultureInfo.CurrentCulture, "Failed to create the temporary directory {0}",
                        _adir.FullName), exc);
                }
            }

            try
            {
                // The third argument lets the copy overwrite files already present in the output
                // directory.
                FileSystem.CopyDirectory(_root.FullName, _adir.FullName, true);
            }
            catch (Exception exc)
            {
                throw new ApplicationException(
                    string.Format(CultureInfo.CurrentCulture, "Failed to copy project template to the temporary directory {0}",
                    _adir.FullName), exc);
            }

            // Set last, so _template is only assigned once the copy has succeeded.
            _template = new DirectoryInfo(output_dir);
        }

        /// <summary>
        /// Prints usage for the four positional arguments read by Main.
        /// </summary>
        private static void printHelp()
        {
            Console.WriteLine("Usage: GenerateWS [output dir] [config file] [template dir] [ws name]");
            Console.WriteLine("where:");
            Console.WriteLine("\toutput dir - the output directory; '.' assumed by default");
            Console.WriteLine("\tconfig file - path to the web service configuration file;");
            Console.WriteLine("\t              'service.config' assumed by default");
            Console.WriteLine("\ttemplate dir - the directory that contains");
            Console.WriteLine("\t               'InnovatorWebService.VS2005.template' directory");
            Console.WriteLine("\t               with the project template for the web service");
            Console.WriteLine("\tws name - name of the generated web service;");
            Console.WriteLine("\t          'InnovatorWebService' assumed by default");
        }
    }
}
