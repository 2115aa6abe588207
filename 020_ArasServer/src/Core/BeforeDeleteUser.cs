using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace Aras.Server.Core
{
    internal class BeforeDeleteUser : CCProxy, IInternalMethod
    {
        internal BeforeDeleteUser(CallContext callContext) : base(callContext)
        {
        }

        public void Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            // Picks the first User item anywhere in the request.
            var xmlItem = (XmlElement)inDom.SelectSingleNode(@"//Item[@type='User']");

            if (xmlItem==null)
            {
                //in that case we don't know who user are, so we can't do anything
                return;
            }

            var db = this.InnDatabase;
            var criteria = new ItemCriteria(CCO.ErrorLookup, "ID", xmlItem);

            var query = "SELECT id \r\n" +
                        "FROM   [USER] \r\n" +
                        "WHERE  " + criteria.SqlClause;

            var dbParams = new InnovatorDBCommandParameterCollection(criteria);

            var rs = db.ExecuteSelectCommand(query, dbParams);
            // The cursor advances right after each id is read, and users without aliases are
            // skipped so the remaining matched users are still processed.
            while (!rs.Eof)
            {
                var userId = (string)rs["id"];
                rs.MoveNext();

                //as we are deleting the user, we need to delete all the identities that related to the user
                //so we are deleting all the memberships of the user
                var allIdentities = Aras.Server.Security.Permissions.GetAliasIdentitiesCollection(this.InnDatabase, userId);

                if (allIdentities.Count() == 0)
                {
                    continue;
                }

                criteria = new ItemCriteria(CCO.ErrorLookup, "[RELATED_ID]", allIdentities.ToList());

                // Aliases are detached before their identities are deleted so the Alias rows no
                // longer point at them.
                query = "\r\nUPDATE " + InnDatabase.GetTableName("ALIAS") + "\r\n" + 
                        "SET [RELATED_ID] = NULL \r\n" +
                        "WHERE [SOURCE_ID] = @source_id AND " + criteria.SqlClause;

                dbParams.Clear();
                dbParams.Add("@source_id", InnovatorDataType.item_, userId);
                dbParams.Add(criteria);
                db.ExecuteSQL(query, dbParams);

                query = "\r\nSELECT [ID], [LOCKED_BY_ID] \r\n" + 
                        "FROM " + InnDatabase.GetTableName("MEMBER") + "\r\n" + 
                        "WHERE " + criteria.SqlClause;

                var itemIds = db.ExecuteSelectCommand(query, dbParams);

                UnlockAndDeleteItems(CCO, itemIds, "Member");
                
                //in order to actually unlock the ID's that were locked by access items, we need to call unlocks them
                //if there wasn't lock on identity - access, and we delete identity - access relationship is deleted too

                dbParams.Add("@is_private", InnovatorDataType.boolean_, "1");

                query = "\r\nSELECT [ID], [LOCKED_BY_ID] \r\nFROM " + InnDatabase.GetTableName("ACCESS") + 
                        "\r\n WHERE " + criteria.SqlClause + " AND \r\n" + InnDatabase.GetTableName("ACCESS") + 
                        ".[SOURCE_ID] IN (SELECT [ID] FROM " + InnDatabase.GetTableName("PERMISSION") + 
                        "\r\n WHERE [IS_PRIVATE] = @is_private)";

                itemIds = db.ExecuteSelectCommand(query, dbParams);

                UnlockAndDeleteItems(CCO, itemIds, "Access");

                // The same identity list is reused, now matched against the Identity table's own
                // ID column.
                dbParams.Clear();
                criteria.ColumnName = "[ID]";
                dbParams.Add(criteria);
                query = "\r\n SELECT [ID], [LOCKED_BY_ID] \r\n FROM " + InnDatabase.GetTableName("IDENTITY") + "\r\n WHERE " + criteria.SqlClause;

                itemIds = db.ExecuteSelectCommand(query, dbParams);

                UnlockAndDeleteItems(CCO, itemIds, "Identity");

            }

        }

        /// <summary>
        /// Items locked by someone must be unlocked first, otherwise deleting them would fail.
        /// </summary>
        private static void UnlockAndDeleteItems(CallContext CCO, IInnovatorDataSet rs, string type)
        {
            if (rs.Eof) return;

            var ids = new string[rs.RowsNumber];
            var unlockList = new Dictionary<string, string>(rs.RowsNumber);
            for (var i = 0; i <= rs.RowsNumber - 1; i++)
            {
                var id = (string)rs["id"];
                ids[i] = id;
                // The null default makes a missing or null lock column read as unlocked.
                var lockedById = (string)rs["locked_by_id", null];
                if (!string.IsNullOrEmpty(lockedById))
                {
                    unlockList.Add(id, lockedById);
                }
                rs.MoveNext();
            }
            if (unlockList.Count > 0) //identity items were locked by other user for edit
            {
                var itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.TypeName, type);
                CCO.LockUnlock.UnlockItems(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.ServerEvents, CCO.DeleteItem, itemTypeInfo, unlockList, null);
            }
            //now proceed with deleting alias identities
            CCO.DeleteItem.DeleteItem(type, ids);
        }
    }
}
