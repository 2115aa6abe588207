namespace Aras.Server.Replication
{
  using System;
  using System.Collections.Generic;
  using System.Xml;
  using System.Data;
  using System.Security.Cryptography;
  using System.IO;
  using System.Runtime.InteropServices;
  using System.Diagnostics;
  using System.Security;
  using System.Security.Principal;
  using System.Web.UI;
  using System.Web.UI.WebControls;
  using System.Globalization;
  using Aras.IOM;
  using Aras.Server.Core;
  using Aras.Server.Security;
  using Aras.VisualBasic.CompilerServices;
  using CallContext = Aras.Server.Core.CallContext;
  using Item = Aras.IOM.Item;
  using Innovator = Aras.IOM.Innovator;

  /// <remarks>
  /// In a replication scenario, manage the replication of a file for a single item 
  /// from a vault where the file currently located.
  /// This class is used for both replication queued through the committing of an item
  /// as well as replication queued by a separate thread.
  /// </remarks>
  internal class RequestProcessor
  {
    /// <summary>
    /// For each file id it picks an up-to-date source vault, matches the active rules, and adds
    /// ReplicationTxn items for their target vaults.
    /// </summary>
    private readonly Innovator _innovator;
    private String _vaultWithHighestReadPriority;
    private readonly CallContext _callContext;

    internal RequestProcessor(CallContext callContext)
    {
      // Checks the replication license before any processing.
      Utils.IsVaultReplicationLicenseValid();
      _callContext = callContext;
      _innovator = new Innovator(new IOMConnection(_callContext));
    }

    internal void Process(XmlDocument inDom)
    {
      XmlElement item = _callContext.XML.GetNotNullRequestItem(inDom);
      var initiatingEvent = item.GetAttribute("event");

      // the event attribute may not be available in case of server events from the old Vault
      if (string.IsNullOrEmpty(initiatingEvent))
      {
        initiatingEvent = "onEvent";
      }
      else if (string.Equals(initiatingEvent, "onDemand", StringComparison.Ordinal))
      {
        // For onDemand requests this vault is the target. It is computed once and reused for every
        // id in idlist.
        _vaultWithHighestReadPriority = GetVaultWithHighestReadPriority();
      }

      string idsList = item.GetAttribute("idlist");

      if (string.IsNullOrEmpty(idsList))
      {
        DoProcess(item, item.GetAttribute("id"), initiatingEvent);
      }
      else
      {
        item.RemoveAttribute("idlist");
        foreach (string fileId in idsList.Split(','))
        {
          // The same element is changed in place for each id, so FindSourceVault reads the Located
          // relationships from the request for every file.
          item.SetAttribute("id", fileId); // instead of id attribute
          DoProcess(item, fileId, initiatingEvent);
        }
      }
    }

    private void DoProcess(XmlNode item, string fileId, string initiatingEvent)
    {
      string sourceVaultId = FindSourceVault(item, fileId, initiatingEvent);
      if (string.IsNullOrEmpty(sourceVaultId))
      {
        //If we can't access source vault, then there is no point to proceed
        return;
      }

      // Nothing is done when the only non-stale source is already the requesting user's
      // highest-priority vault.
      if (string.Equals(initiatingEvent, "onDemand", StringComparison.Ordinal) &&
        string.Equals(sourceVaultId, _vaultWithHighestReadPriority, StringComparison.Ordinal))
      {
        /*If the initiating event is "onDemand" and the target vault has the highest read priority,
        there is no need to do replication for this file.
        */
        return;
      }

      Dictionary<string, Item> matchingReplicationRules = FindMatchingReplicationRules(fileId, sourceVaultId, initiatingEvent);
      foreach (var rule in matchingReplicationRules)
      {
        CreateReplicationTxns(fileId, rule.Value, sourceVaultId);
      }
    }

    /// <summary>
    /// Returns the first Located vault from the request that is not stale. If there is none,
    /// onEvent falls back to a server-side lookup and other events return null.
    /// </summary>
    private string FindSourceVault(XmlNode item, string fileId, string initiatingEvent)
    {
      var sourceVaultId = string.Empty;
      var lockedBy = Utils.GetAllLocated(_innovator, fileId);

      /*
      Find a vault that will be source for replication.
      
      The file is located in multiple vaults, which one has actual?
      There may be the following cases
      - all files have equal timestamps;
      - one of the files has greater timestamp; 
      
      For this reasons we check all vaults and first try to find the vault that is not stale.
      If all files have equal timestamps the file from the first found vault will be replicated.
      If there is a vault with greater timestamp the file from this vault will be replicated.
      */

      var locValues = item.SelectNodes("Relationships/Item[@type='Located']/related_id/Item[@type = 'Vault']");
      foreach (XmlElement locValue in locValues)
      {
        string vaultId = locValue.GetAttribute("id");
        if (!Utils.IsFileStaleInVault(_innovator, fileId, vaultId, lockedBy))
        {
          sourceVaultId = vaultId;
          break;
        }
      }

      //In general, if there is no any not stale vault, then there are no sense to do replication.
      if (string.IsNullOrEmpty(sourceVaultId))
      {
        // Only onEvent may fall back to a vault that is not listed in the request.
        if (string.Equals(initiatingEvent, "onEvent", StringComparison.Ordinal))
        {
          sourceVaultId = Utils.GetFirstNotStaleVault(_innovator, fileId, lockedBy);
        }
        else
        {
          return null;
        }
      }
      return sourceVaultId;
    }

    private Dictionary<string, Item> FindMatchingReplicationRules(string fileId, string sourceVaultId, string initiatingEvent)
    {
      var isOnDemand = string.Equals(initiatingEvent, "onDemand", StringComparison.Ordinal);

      var res = _callContext.GetItem.GetItemByCriteria("File", CriteriaType.FileId, fileId, "file_type");
      var fileType = Aras.Server.Core.XML.GetNodeElement(_callContext.XML.GetNotNullResponseItem(res), "file_type");

      /*
      Check that replication can be initiated for the document of this type
      Note: TargetVaultSpan will be checked in queue processing thread
      */
      var filter = _innovator.newItem("ReplicationRule", "get");
      filter.setAttribute("select", "initiator_type, replication_mode, replication_time, related_id(id)");
      filter.setAttribute("expandRelated", "0");
      filter.setProperty("source_id", sourceVaultId);
      filter.setProperty("is_active", "1");
      filter.setProperty("initiator_type", initiatingEvent);
      Item relTypes = _innovator.newItem("ReplicationRuleFileType", "get");
      relTypes.setAttribute("select", "related_id(id)");
      filter.addRelationship(relTypes);
      Item relTargetVaults = _innovator.newItem("ReplicationRuleTargetVault", "get");
      //We don't expand the network path because we don't need all its properties here
      relTargetVaults.setAttribute("select", "related_id(id)");
      filter.addRelationship(relTargetVaults);

      filter = filter.apply();

      // An error with code "0" means no rows, which gives an empty rule set.
      if (filter.isError() && !string.Equals(filter.getErrorCode(), "0", StringComparison.Ordinal))
      {
        throw new ReplicationException(filter);
      }

      //Find the rules that greater or equal than access rule. Note: in case of ChangeOwner, our identity may be already revoked at this moment.
      var itemCount = filter.getItemCount();
      var resultRules = new Dictionary<string, Item>(itemCount);
      for (int i = 0; i <= (itemCount - 1); i++)
      {
        var replicationRule = filter.getItemByIndex(i);

        // Rules that are not onDemand need explicit target vaults. onDemand rules target the
        // user's read-priority vault instead.
        if (!isOnDemand && replicationRule.getRelationships("ReplicationRuleTargetVault").getItemCount() == 0)
        {
          // This is an error, we cannot proceed.
          continue;
        }

        var identities = Aras.Server.Security.Permissions.Current.IdentitiesList;
        // The rule's related_id is treated as an identity that the current user must hold.
        if (Aras.Server.Core.Permissions.IdentityListHasId(identities, new[] {replicationRule.getRelatedItemID()}))
        {
          // Check replicated file type
          var fileTypes = replicationRule.getRelationships("ReplicationRuleFileType");
          var ftCount = fileTypes.getItemCount();
          //if no file types defined, then we assume that rule is applicable for all file types.
          var isFileTypeApplicable = ftCount==0;

          for (int j = 0; j <= (ftCount - 1); j++)
          {
            Item ft = fileTypes.getItemByIndex(j);
            if (string.Equals(ft.getRelatedItemID(), fileType, StringComparison.Ordinal))
            {
              //file type found in the list
              isFileTypeApplicable = true;
              break;
            }
          }

          //If the file type is listed in the rule, then it is applicable for replication
          if (isFileTypeApplicable)
          {
            // Rule ids are unique in the result, so Add never throws on a duplicate key here.
            resultRules.Add(replicationRule.getID(), replicationRule);
          }
        }
      }

      return resultRules;
    }

    /// <summary>
    /// Runs as Administrators so adding ReplicationTxn does not depend on the caller's rights. The
    /// grant is revoked only if it was actually granted.
    /// </summary>
    private void CreateReplicationTxns(string fileId, Item replicationRule, string sourceVaultId)
    {
      bool elevated = false;
      Identity administrators = null;
      try
      {
        administrators = Identity.GetById(SysIdentities.Administrators);
        elevated = Aras.Server.Security.Permissions.GrantIdentity(administrators);

        var initiatorType = replicationRule.getProperty("initiator_type");

        var targetVaultIds = new List<string>();

        if (string.Equals(initiatorType, "onDemand", StringComparison.Ordinal))
        {
          targetVaultIds.Add(_vaultWithHighestReadPriority);
        }
        else
        {
          var targetVaults = replicationRule.getRelationships("ReplicationRuleTargetVault");
          for (int j = 0; j <= (targetVaults.getItemCount() - 1); j++)
          {
            targetVaultIds.Add(targetVaults.getItemByIndex(j).getRelatedItemID());
          }
        }

        foreach (var targetVaultId in targetVaultIds)
        {
          CreateReplicationTxnForTargetVault(fileId, replicationRule, sourceVaultId, targetVaultId);
        }
      }
      finally
      {
        // Revoking happens in finally, so the elevation is undone even when adding a txn throws.
        if (elevated)
        {
          Aras.Server.Security.Permissions.RevokeIdentity(administrators);
        }
      }
    }

    private void CreateReplicationTxnForTargetVault(string fileId, Item replicationRule, string sourceVaultId, string targetVaultId)
    {
      //skip target vaults that are the same as source vault.
      if (string.Equals(sourceVaultId, targetVaultId, StringComparison.Ordinal))
      {
        return;
      }

      Item txn = _innovator.newItem("ReplicationTxn", "add");
      txn.setAttribute("doGetItem", "0");
      txn.setProperty("from_vault", sourceVaultId);
      txn.setProperty("to_vault", targetVaultId);
      txn.setProperty("file_id", fileId);
      txn.setProperty("user_id", _callContext.Variables.GetUserID());
      txn.setProperty("replication_status", "NotStarted");
      // create relationship to the corresponding Replication Rule.
      txn.setProperty("replication_rule", replicationRule.getID());
      // We have two txn which for the different Replication Rule can be executed with one Replication Task event.
      // That would create queued request that deny to start this event in the queue processing thread.
      // That was the root cause why one txn can not be replicated with OnDemand rule.
      if (!string.Equals(replicationRule.getProperty("replication_mode"), "Manual", StringComparison.Ordinal))
      {
        // Manual txns get no not_before.
        txn.setProperty("not_before", CalcNotBeforeTime(replicationRule));
      }
      Item res = txn.apply();

      if (res.isError())
      {
        throw new ReplicationException(res);
      }
    }

    /// <summary>
    /// Returns the UTC time before which the txn must not run. Immediate gives now, Delayed gives
    /// now plus HHMM, and Scheduled gives the next HH:MM in UTC.
    /// </summary>
    private string CalcNotBeforeTime(Item replicationRule)
    {
      string notbefore = null;
      var now = DateTime.UtcNow;

      //Calculate "not_before" parameter - we need it for replication not_before scheduling
      string replmode = replicationRule.getProperty("replication_mode");

      if (string.Equals(replmode, "Manual", StringComparison.Ordinal))
      {
        return null;
      }
      else if (!string.Equals(replmode, "Immediate", StringComparison.Ordinal))
      {
        string replTime = replicationRule.getProperty("replication_time");
        // A missing time counts as 0000, so Delayed runs at once and Scheduled runs at midnight
        // UTC.
        if (replTime == null)
        {
          replTime = "0000";
        }
        double hrs, mins;
        try
        {
          // The text is read as HHMM. For example, "0130" gives 1 hour and 30 minutes. Text that
          // is too short or not numeric falls back to 0 and 0.
          hrs = Math.Abs(double.Parse(replTime.Substring(0, 2), NumberStyles.Integer, CultureInfo.InvariantCulture));
          mins = Math.Abs(double.Parse(replTime.Substring(2, 2), NumberStyles.Integer, CultureInfo.InvariantCulture));
        }
        catch (Exception)
        {
          hrs = 0;
          mins = 0;
        }

        if (string.Equals(replmode, "Delayed", StringComparison.Ordinal))
        {
          //add parsed delay to the current time
          now = now.AddHours(hrs);
          now = now.AddMinutes(mins);
        }
        else if (string.Equals(replmode, "Scheduled", StringComparison.Ordinal))
        {
          // Times out of range make the schedule midnight.
          if (hrs > 23 || mins > 59)
          {
            hrs = 0;
            mins = 0;
          }
          // A time earlier than now moves to the next day. For example, at 14:20 UTC a schedule of
          // "1400" gives tomorrow at 14:00, while "1420" stays today.
          if (now.Hour > hrs || now.Hour == Conversions.ToInteger(hrs) && now.Minute > Conversions.ToInteger(mins))
          {
            //specified time the is past for today, so use the same time for tomorrow
            now = now.AddDays(1);
          }
          now = new DateTime(now.Year, now.Month, now.Day, Conversions.ToInteger(hrs), Conversions.ToInteger(mins), 0, 0, DateTimeKind.Utc);
        }
      }

      notbefore = Utils.GetDateTimeStringForAml(_callContext, now, _innovator);
      return notbefore;
    }

    /// <summary>
    /// Returns the vault with the lowest priority number from the user's ReadPriority list. If the
    /// list is empty, it uses the user's default_vault.
    /// </summary>
    private string GetVaultWithHighestReadPriority()
    {
      //Find the smallest read_priority value to get a vault with highest read priority.
      //It is a local vault (user property) or central vault (configuration for a database).
      //Note that user property have higher priority than central configuration.
      var amlTemplate = @"<Item type='User' id='{0}' select='default_vault' config_path='ReadPriority' levels='1' action='get'/>";
      var userVaultsAml = String.Format(CultureInfo.InvariantCulture, amlTemplate, _callContext.Variables.GetUserID());
      var userReadRels = _innovator.newItem();
      userReadRels.loadAML(userVaultsAml);
      var res = userReadRels.apply();
      if (res.isError())
      {
        throw (new ReplicationException("RequestProcessor: Failed to execute AML:\\n " + userVaultsAml + "\\n\\nError: " + res.getErrorString()));
      }

      var resRels = res.getRelationships("ReadPriority");
      var relCount = resRels.getItemCount();
      if (relCount > 0)
      {
        string vaultId = null;
        int priority = int.MaxValue;
        for (int i = 0; i < relCount; i++)
        {
          var readRel = resRels.getItemByIndex(i);
          var tmp = int.Parse(readRel.getProperty("priority"), NumberStyles.Integer, CultureInfo.InvariantCulture);
          // With equal priorities, the first one listed wins. A priority that is not numeric
          // throws.
          if (priority > tmp)
          {
            priority = tmp;
            vaultId = readRel.getRelatedItemID();
          }
        }
        return vaultId;
      }
      else
      {
        return res.getProperty("default_vault");
      }

    }
  }
}
