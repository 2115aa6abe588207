/*
 * Holds three identity ids, for the creator, the manager and the owner, set once in the
 * constructor and exposed for reading. The values are not checked.
 */
#nullable disable
namespace Aras.Server.Core;

internal class SpecialIdentities
{
  private readonly string _creatorId;
  private readonly string _managerId;
  private readonly string _ownerId;

  public SpecialIdentities(string creatorId, string managerId, string ownerId)
  {
    this._creatorId = creatorId;
    this._managerId = managerId;
    this._ownerId = ownerId;
  }

  public string Creator => this._creatorId;

  public string Manager => this._managerId;

  public string Owner => this._ownerId;
}
