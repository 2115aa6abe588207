/*
 * Runs item actions against a Database that answers each reader command from a dictionary of
 * tables, keyed by the bracketed name after FROM, and records each update statement.
 * NewCallContext seeds every test's database with one ITEMTYPE row and one RELATIONSHIPTYPE row
 * for "Part BOM", and each test adds whatever further tables its action reads. Every test passes a
 * distinct database name; one test also uses that name as the HttpRuntime.Cache key for its
 * ItemCache.
 */
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml;
using Aras.IOME;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class ItemActionTests
    {
        /// <summary>
        /// The order must match the values passed in NewCallContext: 27 columns are listed but only
        /// 25 values are given, so history_template and team_id are left DBNull.
        /// </summary>
        private const string ItemTypeColumns = "id,name,label,label_plural,open_icon,close_icon,large_icon,revisions,instance_data,permission_id,class_structure," +
            "structure_view,keyed_name,is_versionable,is_dependent,core,is_relationship,hide_where_used,manual_versioning,unlock_on_logout,use_src_access," +
            "default_page_size,allow_private_permission,implementation_type,enforce_discovery,history_template,team_id";

        /// <summary>
        /// A database that answers each SELECT with the rows given for the first table it reads
        /// (none for the others), and keeps the other statements it is sent.
        /// </summary>
        private sealed class Database : InnovatorSQLServerDatabase
        {
            /// <summary>
            /// Keys include the brackets exactly as the SQL writes them, for example "[ITEMTYPE]".
            /// </summary>
            internal readonly Dictionary<string, DataTable> Tables = new Dictionary<string, DataTable>();
            /// <summary>
            /// Holds the text of each command run through ExecuteUpdater, in order, so tests can
            /// assert on the exact SQL.
            /// </summary>
            internal readonly List<string> Statements = new List<string>();

            internal Database() : base(XML.CreateNewXMLDocument("<DB-Connection database='Items'/>").DocumentElement) { }

            /// <summary>
            /// The parameters are dropped, so only the command text decides which table a read
            /// returns.
            /// </summary>
            internal override InnovatorDBCommand CreateCommand(string cmdText, InnovatorDBCommandParameterCollection cmdParams)
            {
                return new Command(this, cmdText);
            }

            private sealed class Command : InnovatorDBCommand
            {
                private readonly Database _db;
                private readonly string _text;

                internal Command(Database db, string text) { _db = db; _text = text; }

                internal override InnovatorDataSet ExecuteReader()
                {
                    DataTable table;
                    // Takes the first bracketed name after FROM, so "SELECT ... FROM [USER] WHERE
                    // ..." yields "[USER]". The match is case-sensitive; a lowercase "from" or an
                    // unbracketed name finds no table.
                    _db.Tables.TryGetValue(Regex.Match(_text, @"FROM\s+(\[[^\]]+\])").Groups[1].Value, out table);
                    var dataSet = new DataSet();
                    // A DataTable can belong to only one DataSet, so a copy is added. This lets
                    // the same stored table answer repeated reads and leaves its rows untouched.
                    dataSet.Tables.Add(table == null ? new DataTable() : table.Copy());
                    return new InnovatorDataSet(dataSet);
                }

                internal override int ExecuteUpdater()
                {
                    _db.Statements.Add(_text);
                    // Reports zero affected rows whatever the statement was.
                    return 0;
                }
            }
        }

        /// <summary>
        /// The columns are untyped objects, so strings, ints and nulls all fit. When fewer values
        /// than columns are given, the trailing columns are DBNull.
        /// </summary>
        private static DataTable Row(string columns, params object[] values)
        {
            var table = new DataTable();
            foreach (string column in columns.Split(','))
            {
                table.Columns.Add(column, typeof(object));
            }
            table.Rows.Add(values);
            return table;
        }

        // Item type "Part BOM" (id I1) and its relationship type, on a database of its own.
        private static CallContext NewCallContext(Database db, string databaseName)
        {
            var callContext = Server.NewCallContext();
            callContext.DB.DatabaseName = databaseName;
            callContext.DB.InnDatabase = db;
            // Traced against ItemTypeColumns: "PART_BOM" is instance_data (9th), "1" is
            // is_relationship (17th), the int 0 is default_page_size and "table" is
            // implementation_type.
            db.Tables["[ITEMTYPE]"] = Row(ItemTypeColumns, "I1", "Part BOM", null, null, null, null, null, null, "PART_BOM", null, null, null, null,
                "0", "0", "0", "1", "0", "0", "0", "0", 0, "0", "table", "0");
            // Of the 23 columns, 14 get values: name is "Part BOM", relationship_id "I1" points at
            // the item type above, and id is "R1".
            db.Tables["[RELATIONSHIPTYPE]"] = Row("itemtype_name,instance_data,use_src_access,parent_itemtype_name,parent_instance_data,related_itemtype_name," +
                "related_instance_data,related_is_dependent,name,relationship_id,min_occurs,max_occurs,label,id,source_id,related_id,is_list_type,auto_search," +
                "default_page_size,behavior,grid_view,hide_in_all,sort_order", "Part BOM", "PART_BOM", null, null, null, null, null, null, "Part BOM", "I1", null, null, null, "R1");
            return callContext;
        }

        [Fact]
        public void NewRelationshipAnswersTheRequestItemWithTheNewRelationship()
        {
            var callContext = NewCallContext(new Database(), "NewRelationship");
            var outDom = XML.CreateNewXMLDocument();

            callContext.ApplyItem.NewRelationship(XML.CreateNewXMLDocument("<Item type='Part' id='A1' action='newRelationship' relName='Part BOM'/>"), outDom);

            Assert.False(XML.HasAnyFault(outDom));
            Assert.NotNull(outDom.SelectSingleNode("//Result/Item[@id='A1']/Relationships/Item[@type='Part BOM' and @action='add']"));
        }

        [Fact]
        public void AMethodRunAsTheItemTypesEventOfTheActionAnswersItsResult()
        {
            var db = new Database();
            var callContext = NewCallContext(db, "MethodEvent");
            // source_id I1 ties the event to the item type, related_id M1 names the method, and
            // server_event matches the action name ResetCache sent below.
            db.Tables["[SERVER_EVENT]"] = Row("id,source_id,related_id,server_event,is_required,event_version", "E1", "I1", "M1", "ResetCache", 0, "version_1");
            var itemCache = new ItemCache();
            HttpRuntime.Cache["MethodEvent"] = itemCache;
            // The key list mirrors the method lookup, so M1 is found in the cache without any
            // METHOD table being seeded.
            itemCache.SetItem(new ArrayList { "GetMethodFromCache", "M1" }, new CacheMethodInfo("M1", "ResetCache", null, "Internal", "ResetSpecialLicenseCache", null, null));
            var inDom = XML.CreateNewXMLDocument("<Item type='Part BOM' id='B1' action='ResetCache'/>");
            var outDom = XML.CreateNewXMLDocument();

            callContext.ApplyItem.ApplyItem(ref inDom, null, ref outDom);

            Assert.Equal("OK", outDom.SelectSingleNode("//Result")?.InnerText);
        }

        [Fact]
        public void ADecimalPropertyWithAnEmptyScaleGetsItsTypeWithScaleZero()
        {
            var db = new Database();
            var callContext = NewCallContext(db, "DecimalProperty");
            var property = XML.CreateNewXMLDocument("<Item type='Property' id='P1'><name>cost</name><data_type>decimal</data_type><prec>10</prec><scale/><default_value>0</default_value></Item>");
            var info = new AddItemProxy.AddItemImplementationAdditionalInfo { TableNameToUseInAfterPropertyAdd = "PART" };

            // AfterPropertyAdd is non-public, so it is reached by reflection on the AddItem proxy;
            // the info object supplies the table name PART.
            typeof(AddItemProxy).GetMethod("AfterPropertyAdd", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(callContext.AddItem, new object[] { property.DocumentElement, info });

            // Assert.Contains on a list needs whole-string equality, so the double space before
            // NULL is part of the expected text. The empty <scale/> with prec 10 becomes
            // DECIMAL(10,0).
            Assert.Contains("CREATE TYPE [DATA_TYPE_P1] FROM DECIMAL(10,0)  NULL", db.Statements);
        }

        [Fact]
        public void AWorkingDirectoryWithAnAmpersandIsAnsweredAsItIs()
        {
            var db = new Database();
            var callContext = NewCallContext(db, "WorkingDirectory");
            // The stored value holds a raw ampersand; the Result's InnerText must equal it
            // character for character.
            db.Tables["[USER]"] = Row("working_directory", @"C:\R&D");
            var outDom = XML.CreateNewXMLDocument();

            callContext.DB.GetUserWorkingDirectoryInternal(XML.CreateNewXMLDocument("<Item type='User' id='U1'/>"), outDom);

            Assert.Equal(@"C:\R&D", outDom.SelectSingleNode("//Result")?.InnerText);
        }
    }
}
