/*
 * Loads one activity assignment record into fields that this class only exposes for reading, and
 * can close that record in the database. Both constructors end in Create: one takes a data set the
 * caller already holds, and the other fetches the row by id using the Activity Assignment item
 * type from the cache and the column list in PropertiesToSelect. Close runs a parameterized UPDATE
 * keyed on Id and does not refresh the fields held here, so ClosedOn and Path keep their loaded
 * values afterwards.
 */
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

#nullable disable
namespace Aras.Workflow;

public class ActivityAssignment
{
  private string _id;
  private string _path;
  private string _lockedById;
  private bool _isDisabled;
  private bool _isRequired;
  private string _relatedId;
  private string _closedOn;
  private string _votingWeight;

  public string Id => this._id;

  public string Path => this._path;

  internal string RelatedId => this._relatedId;

  internal string LockedById => this._lockedById;

  internal string ClosedOn => this._closedOn;

  internal bool IsRequired => this._isRequired;

  internal bool IsDisabled => this._isDisabled;

  internal string VotingWeight => this._votingWeight;

  /// <summary>
  /// Lists the columns that Create reads. A new array is built on each get, so a caller may change
  /// the array it receives without affecting later reads. A column added to Create should also be
  /// added here, or the by-id constructor will not request it.
  /// </summary>
  internal static string[] PropertiesToSelect
  {
    get
    {
      return new string[8]
      {
        "id",
        "locked_by_id",
        "closed_on",
        "is_disabled",
        "is_required",
        "related_id",
        "path",
        "voting_weight"
      };
    }
  }

  internal ActivityAssignment(Aras.Server.Core.InnovatorDataSet rs) => this.Create(rs);

  internal ActivityAssignment(
    Aras.Server.Core.IInnovatorDatabase innovatorDatabase,
    Aras.Server.Core.IErrorLookup errorLookup,
    Aras.Server.Core.Cache cache,
    string id)
  {
    Aras.Server.Core.ItemTypeInfo itemTypeFromCache = cache.GetItemTypeFromCache(Aras.Server.Core.CriteriaType.OfName, "Activity Assignment");
    Aras.Server.Core.InnovatorDataSet byIdFromDatabase = Aras.Server.Core.DB.GetItemInfoFromDatabaseById(innovatorDatabase, errorLookup, itemTypeFromCache, ActivityAssignment.PropertiesToSelect, id);
    this.Create(byIdFromDatabase);
  }

  internal void Create(Aras.Server.Core.InnovatorDataSet rs)
  {
    this._id = Conversions.ToString(rs["id"]);
    this._path = Conversions.ToString(rs["path", null]);
    this._isDisabled = Conversions.ToBoolean(rs["is_disabled", false]);
    this._isRequired = Conversions.ToBoolean(rs["is_required", false]);
    this._lockedById = Conversions.ToString(rs["locked_by_id", null]);
    this._relatedId = Conversions.ToString(rs["related_id", null]);
    this._closedOn = Conversions.ToString(rs["closed_on", null]);
    this._votingWeight = Conversions.ToString(rs["voting_weight", null]);
  }

  internal void Close(
    Aras.Server.Core.IInnovatorDatabase innovatorDatabase,
    Aras.Server.Core.IVariables innovatorVariables,
    string pathName,
    string comments,
    bool disableAssignment)
  {
    string tableName = innovatorDatabase.GetTableName("ACTIVITY_ASSIGNMENT");
    string sql = "UPDATE " + tableName + "\r\n" + "SET    [closed_on] = " + innovatorDatabase.sqlNow() + ", \r\n" + "       [closed_by] = @closed_by, \r\n" + "       [path] = @path, \r\n";
    // The optional is_disabled line comes before comments, so comments stays the last SET item and
    // the comma list is valid whether or not that line is included.
    if (disableAssignment)
      sql += "       [is_disabled] = @is_disabled, \r\n";
    sql += "       [comments] = @comments \r\nWHERE  [id] = @id ";
    Aras.Server.Core.InnovatorDBCommandParameterCollection parameters = new Aras.Server.Core.InnovatorDBCommandParameterCollection();
    parameters.Add("@id", Aras.Server.Core.InnovatorDataType.item_, this.Id);
    parameters.Add("@closed_by", Aras.Server.Core.InnovatorDataType.item_, innovatorVariables.GetUserID());
    // This parameter is added even when disableAssignment is false; in that case the SQL has no
    // @is_disabled reference.
    parameters.Add("@is_disabled", Aras.Server.Core.InnovatorDataType.boolean_, "1");
    parameters.Add("@path", Aras.Server.Core.InnovatorDataType.string_, pathName);
    parameters.Add("@comments", Aras.Server.Core.InnovatorDataType.string_, comments);
    innovatorDatabase.ExecuteSQL(sql, parameters);
  }
}
