/*
 * Holds a per-request key/value store and the shared constants, name patterns and escape table the
 * core code reads. RequestState wraps one ListDictionary behind IContextState, so every key
 * operation goes through that single instance, which suits the few entries a request carries.
 * Constants is static; its Regex fields are built once when the class is first used, and the
 * compiled ones pay their compile cost then rather than on each match.
 */
namespace Aras.Server.Core
{
    using System;
    using System.CodeDom;
    using System.CodeDom.Compiler;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Text.RegularExpressions;
    using System.Web;
    using System.Web.Security;
    using System.Xml.XPath;
    using System.Xml.Xsl;
    using Aras.Server;
    using Aras.IOM;
    using Aras.Server.Security;
    using Microsoft.CSharp;

    /// <summary>
    /// Lookups walk the list linearly, so cost grows with the number of entries, and keys are
    /// matched by the objects' own Equals.
    /// </summary>
    internal class RequestState : IContextState
    {
        /// <summary>
        /// Created once in the constructor and never replaced, so Clear empties the same instance
        /// rather than swapping it.
        /// </summary>
        private ListDictionary parameters;

        /// <summary>
        /// Each RequestState starts empty and shares no entries with another.
        /// </summary>
        internal RequestState()
        {
            this.parameters = new ListDictionary();
        }

        public void Add(object key, object value)
        {
            // ListDictionary.Add throws on a duplicate key; the indexer setter overwrites instead.
            this.parameters.Add(key, value);
        }

        public void Remove(object key)
        {
            // Checked first so removing an absent key is a no-op.
            if (this.parameters.Contains(key))
            {
                this.parameters.Remove(key);
            }
        }

        /// <summary>
        /// Removes every entry but keeps the wrapper, so anything holding this state still sees the
        /// emptied store.
        /// </summary>
        public void Clear()
        {
            this.parameters.Clear();
        }

        /// <summary>
        /// Reading an absent key gives null rather than throwing; setting adds the key when it is
        /// missing and replaces its value when it is present.
        /// </summary>
        public object this[object key]
        {
            get
            {
                return this.parameters[key];
            }
            set
            {
                this.parameters[key] = value;
            }
        }

        public int Count
        {
            get
            {
                return this.parameters.Count;
            }
        }

        public bool Contains(object key)
        {
            return this.parameters.Contains(key);
        }
    }

    internal static class Constants
    {
        /// <summary>
        /// Maps characters to the XML name escape form _xHHHH_, with the Unicode code point in four
        /// hex digits.
        /// </summary>
        internal static readonly StringDictionary SpecialCharacters =
            new StringDictionary
            {
                        {">", "_x003E_"},
                        {"<", "_x003C_"},
                        {"&", "_x0026_"},
                        {"%", "_x0025_"},
                        {"\"", "_x0022_"},
                        {"'", "_x0027_"},
                        {":", "_x003A_"},
                        {"^", "_x005E_"},
                        {"+", "_x002B_"},
                        {"*", "_x002A_"},
                        {"/", "_x002F_"},
                        {"`", "_x0060_"},
                        {"~", "_x007E_"},
                        {"@", "_x0040_"},
                        {"#", "_x0023_"},
                        {"$", "_x0024_"},
                        {"(", "_x0028_"},
                        {")", "_x0029_"},
                        {"!", "_x0021_"},
                        {"№", "_x2116_"},
                        {";", "_x003B_"},
                        {"?", "_x003F_"},
                        {"\\", "_x005C_"},
                        {"|", "_x007C_"},
                        {",", "_x002C_"},
                        {"{", "_x007B_"},
                        {"}", "_x007D_"},
                        {"=", "_x003D_"},
                        {"[", "_x005B_"},
                        {"]", "_x005D_" },
            };

        internal const string CanGet = "9";
        internal const string GetPermsFuncName = "GetPermissions";
        internal const string GetDiscoverPermsFuncName = "GetDiscoverPermissions";
        /// <summary>
        /// GenerateTableOfIdsFuncName and the names around it are the text by which the code refers
        /// to functions, so changing one here changes every place that uses the constant.
        /// </summary>
        internal const string GenerateTableOfIdsFuncName = "GenerateTableOfIDs";
        internal const string GenerateTableOfValsFuncName = "GenerateTableOfValues";
        internal const string CreateProtectedSchemaAndVariableTableName = "CreateProtectedSchemaAndVariableTable";

        /// <summary>
        /// Names of ItemType fields in AML.
        /// </summary>
        internal static class DomProperty
        {
            internal const string Id = "id";
            internal const string Name = "name";
            internal const string ImplementationType = "implementation_type";
            internal const string IsVersionable = "is_versionable";
            internal const string IsRelationship = "is_relationship";
            internal const string IsDependent = "is_dependent";
            internal const string UseSrcAccess = "use_src_access";
            internal const string ClassStructure = "class_structure";
            internal const string ClassPath = "class_path";
            internal const string FormClassification = "form_classification";
        }

        /// <summary>
        /// The namespace of the per-language elements of ml_string properties in AML.
        /// </summary>
        internal static class Namespaces
        {
            /// <summary>
            /// Bound to I18NHelper's constants, so the two always hold the same text and a change
            /// there reaches this class on rebuild.
            /// </summary>
            internal const string I18nPrefix = I18NHelper.NamespacePrefix;
            internal const string I18nNamespace = I18NHelper.NamespaceUri;
        }

        /// <summary>
        /// Matches whole names only, case-insensitive; a name containing one of these, such as
        /// my_id, does not match.
        /// </summary>
        internal static Regex SystemProperties = new Regex(
                "^classification$|^keyed_name$|^id$|^created_by_id$|^created_on$|^modified_by_id$|^modified_on$"
                + "|^current_state$|^state$|^locked_by_id$|^is_current$|^major_rev$|^minor_rev$|^is_released$"
                + "|^not_lockable$|^css$|^source_id$|^related_id$|^behavior$|^sort_order$|^config_id$"
                + "|^new_version$|^generation$|^permission_id$|^managed_by_id$|^owned_by_id$|^itemtype$"
                + "|^release_date$|^effective_date$|^superseded_date$|^team_id$",
                RegexOptions.Compiled | RegexOptions.IgnoreCase);

        /// <summary>
        /// Matches only the exact name id in any case, so ID and Id match but item_id does not;
        /// unlike most patterns beside it, it is not compiled.
        /// </summary>
        internal static Regex AutoGeneratedColumns = new Regex("^id$", RegexOptions.IgnoreCase);

        /// <summary>
        /// Names must start with a letter or underscore and hold only ASCII letters, digits and
        /// underscores.
        /// </summary>
        internal static Regex SysValidPropNameRe = new Regex("^[a-z_][a-z0-9_]*$", RegexOptions.Compiled | RegexOptions.IgnoreCase);

        /// <summary>
        /// Case-sensitive, unlike the property patterns, so Add does not match.
        /// </summary>
        internal static Regex SysAddLikeActions = new Regex("^add$|^create$|^merge$", RegexOptions.Compiled);

        /// <summary>
        /// Anchored on each alternative and case-sensitive, so only the four lowercase names match;
        /// Float or float_x does not.
        /// </summary>
        internal static Regex PossibleRelationshipBehaviors = new Regex("^float$|^fixed$|^hard_float$|^hard_fixed$", RegexOptions.Compiled);

        /// <summary>
        /// Holds only constants; the private constructor prevents instances.
        /// </summary>
        internal class DoGetItemAttribute
        {
            /// <summary>
            /// The attribute name that goes with the two values below, which are text, so they are
            /// compared and written as strings.
            /// </summary>
            internal const string Name = "doGetItem";
            internal const string DoGet = "1";
            internal const string DoNotGet = "0";
            private DoGetItemAttribute() { }
        }
    }
}
