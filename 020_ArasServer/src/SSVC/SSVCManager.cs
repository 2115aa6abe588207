/*
 * Serves the secure social discussion features. Every instance first requires a per-database
 * feature license, cached for 30 seconds. It then builds aggregation data linking items to the
 * feeds and file selectors that reach them, reads and filters secure messages, lists a user's
 * forums, erases and flags messages, collects viewable files, and rewrites incoming SecureMessage
 * get requests. Aggregated item nodes carry single-quoted JSON in aggregation_data, which
 * GetFilesForViewing reads back through the paired serializer helpers. Most reads build AML, run
 * it through the CallContext and read Result/Item from the SOAP envelope. Identity grants made for
 * message, flag and tooltip work are revoked in finally blocks.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using Aras.IOM;
using Aras.Server.Core;
using Aras.Server.Licensing;
using Aras.Server.Security;

namespace Aras.Server.SSVC
{
	internal class SSVCManager
	{
		/// <summary>
		/// Per-request context used for every query, cache lookup and error text; set once by the
		/// constructor.
		/// </summary>
		private CallContext CallContext;
		/// <summary>
		/// Property list put into the select attribute of every SecureMessage query built here. The
		/// returned message nodes therefore carry thread_id and disabled_by_id, which
		/// RemoveErasedSecureMessagesAndDublicates relies on.
		/// </summary>
		private static string[] _secureMessageProps = new string[] { "id", "thread_id", "disabled_on", "disabled_by_id", "created_on", "created_on_tick", "created_by_id(login_name)", "comments", "classification", "item_major_rev", "item_version", "item_state", "item_keyed_name", "item_type_id", "item_type_name", "item_id", "item_config_id" };
	    
	    /// <summary>
	    /// Shared across all instances and threads: one LicenseInfo per database name, so the
	    /// 30-second license cache is per database rather than per manager. ResetLicenseCache
	    /// empties it, forcing the next caller to consume again.
	    /// </summary>
	    private static ConcurrentDictionary<string, SSVCManager.LicenseInfo > dbToLicenseInfo = new ConcurrentDictionary<string, SSVCManager.LicenseInfo>();
		
		/// <summary>
		/// Caches the outcome of the last license consume for one database. Both IsOk and
		/// EnsureConsumeLicense refresh that outcome first whenever it is missing or stale.
		/// </summary>
		private class LicenseInfo
		{
			/// <summary>
			/// Seconds a consume result is reused; after that the next check consumes again.
			/// </summary>
			private const int LastConsumeLicenseMaxLifetime = 30; // seconds
			private const string FeatureName = "Aras.SecureSocial";
			/// <summary>
			/// Null means no consume has run yet, which makes IsConsumeRequired true; after a run
			/// it holds whether a non-empty ticket came back.
			/// </summary>
			private bool? LastConsumeLicenseIsOk = null;
			/// <summary>
			/// The InnovatorServerException from the last failed consume, passed as the inner
			/// exception by EnsureConsumeLicense; cleared when a consume call returns without
			/// throwing.
			/// </summary>
			private InnovatorServerException LastConsumeLicenseException = null;
			private DateTime LastConsumeLicenseDateTime = System.DateTime.MinValue;
			/// <summary>
			/// Refreshes the cached result if needed. When the result is false, it throws the
			/// looked-up SSVC_FailedToConsumeLicense error, wrapping the last recorded consume
			/// exception.
			/// </summary>
			internal void EnsureConsumeLicense()
			{
				EnsureConsumeLicenseImplementation();
				if (!this.LastConsumeLicenseIsOk.Value)
					throw new InnovatorServerException(InnovatorServerContext.Current.CCO.ErrorLookup.Lookup("SSVC_FailedToConsumeLicense"), LastConsumeLicenseException);
			}
			/// <summary>
			/// Same refresh as EnsureConsumeLicense, but reports failure as false instead of
			/// throwing.
			/// </summary>
			internal bool IsOk
			{
				get
				{
					EnsureConsumeLicenseImplementation();
					return this.LastConsumeLicenseIsOk.Value;
				}
			}
			/// <summary>
			/// Double-checked refresh. The staleness test runs once without the lock, so fresh
			/// results cost nothing. It runs again under Monitor on this instance, so only one
			/// thread per database consumes when several find the result stale together. A thread
			/// that enters second sees the timestamp the first one wrote and skips the consume.
			/// </summary>
			private void EnsureConsumeLicenseImplementation()
			{
				bool isConsumeRequired = IsConsumeRequired();
				if (isConsumeRequired)
				{
					string consumerTicket = null;
					try
					{
						System.Threading.Monitor.Enter(this);
						// Re-checks under the lock; if another thread already refreshed,
						// isConsumeRequired becomes false and the finally block leaves the stored
						// result untouched.
						isConsumeRequired = IsConsumeRequired();
						if (isConsumeRequired)
						{
							bool isNetAvailable = true;
							if (isNetAvailable)
							{
								var lm = new Aras.Server.Licensing.LicenseManager(InnovatorServerContext.Current.CCO);
								// The ticket returned here is the only success signal: a null or
								// empty ticket records a failure even when no exception is thrown.
								consumerTicket = lm.ConsumeLicense(FeatureName);
							}
							this.LastConsumeLicenseException = null;
						}
					}
					catch (InnovatorServerException e)
					{
						// A licensing error is kept for the exception chain rather than rethrown;
						// the ticket stays null, so the finally block records failure.
						this.LastConsumeLicenseException = e;
					}
					finally
					{
						// Runs on success, on a caught licensing error and on any other exception
						// that propagates, so each attempted consume stamps both the result and
						// the time. An uncaught exception therefore leaves the result false until
						// the next refresh.
						if (isConsumeRequired)
						{
							this.LastConsumeLicenseIsOk = !string.IsNullOrEmpty(consumerTicket);
							this.LastConsumeLicenseDateTime = System.DateTime.Now;
						}
						// Released in finally so the lock is never left held when the consume
						// throws.
						System.Threading.Monitor.Exit(this);
					}
				}
			}
			/// <summary>
			/// A consume is required when none has run, when more than 30 seconds have passed, or
			/// when the clock now reads earlier than the last stamp. Example: consumed at t=0, a
			/// check at t=20s reuses the result and a check at t=31s consumes again. If the clock
			/// is then set back below the stamp, the next check also consumes.
			/// </summary>
			private bool IsConsumeRequired()
			{
				bool isConsumeRequired = this.LastConsumeLicenseIsOk == null
					|| System.DateTime.Now > this.LastConsumeLicenseDateTime.AddSeconds(LastConsumeLicenseMaxLifetime) // somevalue like 30 seconds to prevent System clock changes deceiving our license logic
					|| System.DateTime.Now < this.LastConsumeLicenseDateTime; // detects change of system clock from future to past
				return isConsumeRequired;
			}
		}
		
		/// <summary>
		/// Every instance requires a valid license for its database: the constructor throws on
		/// failure, so instance methods never run unlicensed.
		/// </summary>
		internal SSVCManager(CallContext context)
		{
			CallContext = context;
			string dbName = context.DB.DatabaseName;
			LicenseInfo li = GetLicenseInfo(dbName);
			li.EnsureConsumeLicense();
		}
		
		/// <summary>
		/// Returns the single shared LicenseInfo for a database. If two threads race, TryAdd keeps
		/// only the first instance and both read it back through the indexer, so neither works with
		/// an unregistered copy.
		/// </summary>
		private static LicenseInfo GetLicenseInfo(string dbName)
		{
			if (dbToLicenseInfo.TryGetValue(dbName, out LicenseInfo result))
				return result;
			result = new LicenseInfo();
			dbToLicenseInfo.TryAdd(dbName, result);
			return dbToLicenseInfo[dbName];
		}
		
		/// <summary>
		/// Static check usable without constructing a manager; it may trigger a consume if the
		/// cached result is stale.
		/// </summary>
		internal static bool IsLicenseOk(string dbName)
		{
			LicenseInfo li = GetLicenseInfo(dbName);
			return li.IsOk;
		}
		
		internal static void EnsureConsumeLicense(string dbName)
		{
			LicenseInfo li = GetLicenseInfo(dbName);
			li.EnsureConsumeLicense();
		}
		
		/// <summary>
		/// Drops every cached per-database result; the next check in each database consumes a
		/// license again.
		/// </summary>
		internal static void ResetLicenseCache()
		{
			dbToLicenseInfo.Clear();
		}
		
		/// <summary>
		/// A negative itemSelDepth means unlimited item depth, and a negative fileSelDepth means
		/// file selectors are taken at any depth. Null depths compare as false here and are later
		/// filled from discussion settings. Each aggregated item node gets an aggregation_data
		/// attribute holding its AggregationData as single-quoted JSON, and a deep copy is placed
		/// under Result of a new SOAP envelope.
		/// </summary>
		public  XmlDocument GetItemsForAggregation(XmlNodeList items, int? fileSelDepth, int? itemSelDepth)
		{
			Dictionary<string, AggregationData> itemsForAggregation = new Dictionary<string, AggregationData>();
			// Maps an item id to the discussion feed ids already expanded from it. It is shared
			// through the whole recursion, so an item reached again by the same discussion feed is
			// not expanded twice.
			Dictionary<string, List<string>> processedItemsIds = new Dictionary<string, List<string>>();
			var isUnlim = itemSelDepth < 0;
			var ignoreFileSelDepth = fileSelDepth < 0;
			var resData = GetItemsForAggregation_Implemenation(items, fileSelDepth, itemSelDepth, itemsForAggregation, processedItemsIds, isUnlim, ignoreFileSelDepth);

			var resultDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			// Gives the new document the envelope whose Result node the XPath below finds.
			Aras.Server.Core.CCProxy.MakeBordersInternal(resultDoc);
			var resultInResultDoc = resultDoc.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");
			foreach (KeyValuePair<string, AggregationData> aggregatedItem in resData)
			{
				string aggregationDataAsString = SerializeDataToJsonString(aggregatedItem.Value, typeof(AggregationData));
				((XmlElement)aggregatedItem.Value.ItemNode).SetAttribute("aggregation_data", aggregationDataAsString);
				resultInResultDoc.AppendChild(resultDoc.ImportNode(aggregatedItem.Value.ItemNode, true));
			}
			return resultDoc;
		}
		
		/// <summary>
		/// Recursive worker that fills aggrDataDict. Items are grouped, and each group's feeds are
		/// run against each item. Discussion feeds recurse into the returned items with both depths
		/// reduced by one. Other feeds record the returned items as aggregated, together with the
		/// feed, the starting item and the feed's file selectors. The same dictionary is returned
		/// to the caller.
		/// </summary>
		private Dictionary<string, AggregationData> GetItemsForAggregation_Implemenation(XmlNodeList items, int? fileSelDepth, int? itemSelDepth, Dictionary<string, AggregationData> aggrDataDict, Dictionary<string, List<string>> processedItemsIds, bool isUnlim, bool ignoreFileSelDepth)
		{
			var hasNoItemSelDepth = !itemSelDepth.HasValue;
			// A level is processed while the depth is unknown, zero or more, or marked unlimited.
			// With itemSelDepth 1, the top level recurses with 0; at 0 discussion feeds are
			// skipped, so recursion ends there. With unlimited depth the values keep falling below
			// zero, and only processedItemsIds stops the descent.
			if (hasNoItemSelDepth || (itemSelDepth >= 0) || isUnlim)
			{
				var itemsGroups = ItemsGroupHelper.GetItemsGroups(CallContext, items);
				foreach (AggregationItemsGroup itemsGroup in itemsGroups)
				{
					var firstGrItem = itemsGroup.itemsList.FirstOrDefault();
					XmlNode firstItem = firstGrItem.Value;
					// When either depth is missing, the group's first item supplies it from its
					// discussion settings. The ref arguments change this call's locals, so values
					// found for one group carry over to later groups, and the unlimited and ignore
					// flags are recomputed from them.
					if (!itemSelDepth.HasValue || !fileSelDepth.HasValue)
					{
						isUnlim = GetSelectionDepth(firstItem, ref fileSelDepth, ref itemSelDepth);
						ignoreFileSelDepth = fileSelDepth < 0;
					}

					// Rejects an item depth smaller than the file depth unless unlimited; if
					// either depth is still null the comparison is false and no error is raised.
					if ((itemSelDepth < fileSelDepth) && !isUnlim)
						throw new ArgumentException(this.CallContext.ErrorLookup.Lookup("SSVC_ItemSelectionDepthShouldBeGreaterOrEqual"));
					// Non-individual groups share one set of feed templates read from their first
					// item; individual groups use the groupFeeds they already carry.
					if (!itemsGroup.IsIndividual)
						itemsGroup.groupFeeds = FeedTypeHelper.GetFeedTemplatesFromItems(CallContext, itemsGroup.itemsList.FirstOrDefault().Value);
					foreach (var itemNode in itemsGroup.itemsList)
					{
						//process aggregation items summary data
						foreach (XmlNode forum in itemsGroup.groupFeeds)
						{
							// Feed type is compared ignoring case; only DISCUSSION feeds recurse,
							// and every other feed type aggregates its results directly.
							bool isDiscussion = string.Compare(CallContext.XML.GetItemProperty(forum, "feed_type"), "DISCUSSION", StringComparison.OrdinalIgnoreCase) == 0;
							string itemId = CallContext.XML.GetItemProperty(itemNode.Value, "id");
							var forumID = CallContext.XML.GetItemProperty(forum, "id");

							//process only parents when depth is set to 0
							if (isDiscussion && itemSelDepth == 0)
								continue;

							//to avoid recursions, but not if the feed type is a board.
							if (isDiscussion && processedItemsIds.ContainsKey(itemId) && processedItemsIds[itemId].Contains(forumID))
								continue;

							// Records the item and discussion feed pair before running the feed,
							// so a cycle leading back to the same item through the same feed is
							// cut off by the check above.
							if (isDiscussion)
							{
								if (processedItemsIds.ContainsKey(itemId))
								{
									processedItemsIds[itemId].Add(forumID);
								}
								else
								{
									processedItemsIds.Add(itemId,new List<string>{forumID});
								}
							}

							//get file selecors from feed
							Collection<FileselectorItem> groupFileSelContainer = BoardFeed.GetFileSelectors(CallContext, fileSelDepth, ignoreFileSelDepth, forum);

							//get items
							XmlDocument result = BoardFeed.Execute(CallContext, forum, itemNode.Value,isDiscussion);
							// Selects Result/Item under the SOAP Body, accepting the envelope
							// namespace or none.
							XmlNodeList returnedItems = result.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");

							// A faulted run or an empty result contributes nothing for this feed
							// and item.
							if (Aras.Server.Core.XML.HasAnyFault(result) || returnedItems.Count == 0)
								continue;

							//go deep if we have parent-child relations
							if (isDiscussion)
							{
								// The returned items become the next level, with both depths
								// reduced by one (null stays null) and the same shared
								// dictionaries, so items aggregated at deeper levels land in the
								// same result.
								GetItemsForAggregation_Implemenation(returnedItems, fileSelDepth - 1, itemSelDepth - 1, aggrDataDict, processedItemsIds, isUnlim, ignoreFileSelDepth);
								continue;
							}

							// FeedType is taken from the type attribute of the feed's id element;
							// GetHistoryEventsForFeed later queries that type.
							FeedListItem feedItem = new FeedListItem
							{
								FeedId = CallContext.XML.GetItemProperty(forum, "id"),
								FeedType = forum.SelectSingleNode("id").Attributes["type"].Value
							};

							// The id of the item the aggregation started from at this level,
							// recorded in InitialItemIds of each result.
							var initialItemId = CallContext.XML.GetItemProperty(itemNode.Value, "id");

							// group and aggregate files for all items
							foreach (XmlNode resultItem in returnedItems)
							{
								var aggData = new AggregationData();
								// Reuses itemId for the returned item's id attribute, which keys
								// the dictionary.
								itemId = resultItem.Attributes["id"].Value;
								if (aggrDataDict.ContainsKey(itemId))
								{
									// If either the feed or the starting item is new for this
									// result, both are appended together, so the two lists stay
									// the same length but either may hold repeats. Example: a
									// result reached by feed F from items A and then B gets F
									// twice in FeedList and A, B in InitialItemIds.
									if (!aggrDataDict[itemId].FeedList.Any(feed => string.CompareOrdinal(feed.FeedId,feedItem.FeedId) == 0) || !aggrDataDict[itemId].InitialItemIds.Contains(initialItemId))
									{
										aggrDataDict[itemId].FeedList.Add(feedItem);
										aggrDataDict[itemId].InitialItemIds.Add(initialItemId);
									}
									// Merges this feed's selectors into the existing entry.
									foreach (FileselectorItem fsItem in groupFileSelContainer)
									{
										//to avoid adding duplicate markup holders if there is more than one way to get one item in forum use
										if (!aggrDataDict[itemId].FileSelectors.Any(fs => string.CompareOrdinal(fs.FileSelectorId, fsItem.FileSelectorId) == 0))
										{
											aggrDataDict[itemId].FileSelectors.Add(fsItem);
										}
									}
								}
								else
								{
									aggData.InitialItemIds.Add(initialItemId);
									aggData.FeedList.Add(feedItem);
									// The new entry gets its own copy of the feed's selector
									// collection, so later additions to this item stay with it.
									aggData.FileSelectors = new Collection<FileselectorItem>(groupFileSelContainer.ToList());
									aggrDataDict.Add(itemId, aggData);
								}
								// The stored node is overwritten on every hit, so the entry keeps
								// the last returned copy of the item; that node later receives the
								// aggregation_data attribute.
								aggrDataDict[itemId].ItemNode = resultItem;
							}
						}
					}
				}
			}
			return aggrDataDict;
		}
		
		/// <summary>
		/// Fills only the depths still null, searching three sources in order. First comes the
		/// item's own DiscussionDefinition. Next is a DiscussionTemplate of its item type matching
		/// its classification, or one without class_path when the item is unclassified. Last is any
		/// DiscussionTemplate of the type. Earlier values are never overwritten, so the most
		/// specific source wins. Returns true when the item depth ends up negative, i.e. unlimited;
		/// a null depth returns false.
		/// </summary>
		private bool GetSelectionDepth(XmlNode node, ref int? fileSelDepth, ref int? itemSelDepth)
		{
			//at first we take selection depth for item itself. if there is a requirement for some fs or item selection depth - we can take it from item type
			string itemQuery = "\t<Item type='DiscussionDefinition' select='id,file_selection_depth,item_selection_depth,item_config_id' action='get' {0}>\t\t<item_config_id>{1}</item_config_id>\t\t{2}\t</Item>";
			string nodeConfigId = CallContext.XML.GetItemProperty(node, "config_id");
			// DiscussionDefinitions are matched by item_config_id, falling back to the item's id
			// when it has no config_id.
			ProcessSelectionDepthRequest(itemQuery, "", string.IsNullOrEmpty(nodeConfigId) ? CallContext.XML.GetItemProperty(node, "id") : nodeConfigId, "", ref fileSelDepth, ref itemSelDepth);

			//if some of values is not defined in item we search it in it's item type.
			if (!fileSelDepth.HasValue ||! itemSelDepth.HasValue)
			{
				// Used only for unclassified items, limiting the first template query to templates
				// with no class path; {0} is filled with the type name below.
				string where = "where='[{0}].class_path is null'";
				string classificationProp = "";
				if (!string.IsNullOrEmpty(CallContext.XML.GetItemProperty(node, "classification")))
				{
					// Classified items match templates by class_path instead, so the where
					// restriction is dropped.
					classificationProp = string.Format(CultureInfo.InvariantCulture, "<class_path>{0}</class_path>", CallContext.XML.GetItemProperty(node, "classification"));
					where = "";
				}
				itemQuery = "\t<Item type='DiscussionTemplate' select='id,file_selection_depth,item_selection_depth,source_id' action='get' {0}>\t\t<source_id>{1}</source_id>\t\t{2}\t</Item>";
				// Templates are matched by source_id equal to the node's typeId attribute, so the
				// item node must carry typeId.
				ProcessSelectionDepthRequest(itemQuery, string.Format(CultureInfo.InvariantCulture, where, "DiscussionTemplate"), node.Attributes["typeId"].Value, classificationProp, ref fileSelDepth, ref itemSelDepth);
				if (!fileSelDepth.HasValue || !itemSelDepth.HasValue)
				{
					// Falls back to any template of the type, without a classification filter, for
					// whatever is still missing.
					ProcessSelectionDepthRequest(itemQuery, "", node.Attributes["typeId"].Value, "", ref fileSelDepth, ref itemSelDepth);
				}
			}

			return itemSelDepth < 0;
		}

		/// <summary>
		/// Runs one depth query and copies file_selection_depth and item_selection_depth into the
		/// ref values, only where they are still null and the returned text is non-empty. With
		/// several results, the first one holding each value wins. A faulted query changes nothing;
		/// a value that is not an integer makes Convert.ToInt32 throw.
		/// </summary>
		private void ProcessSelectionDepthRequest(string request, string classificationAttr, string propertyId, string classificationProp, ref int? fileSelDepth, ref int? itemSelDepth)
		{
			var tmpRes = Aras.Server.Core.XML.CreateNewXMLDocument();
			string strVal = null;
			Aras.Server.Core.CCProxy.MakeBordersInternal(tmpRes);

			var depthRequest = Aras.Server.Core.XML.CreateNewXMLDocument();
			depthRequest.LoadXml(string.Format(CultureInfo.InvariantCulture, request, classificationAttr, propertyId, classificationProp));
			CallContext.GetItem.GetItemInternal(depthRequest, tmpRes);
			if (!Aras.Server.Core.XML.HasAnyFault(tmpRes))
			{
				XmlNodeList allItems = tmpRes.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
				foreach (XmlNode itemInfo in allItems)
				{
					strVal = CallContext.XML.GetItemProperty(itemInfo, "file_selection_depth");
					if (!string.IsNullOrEmpty(strVal) && !fileSelDepth.HasValue)
						fileSelDepth = Convert.ToInt32(strVal);
					strVal = CallContext.XML.GetItemProperty(itemInfo, "item_selection_depth");
					if (!string.IsNullOrEmpty(strVal) && !itemSelDepth.HasValue)
						itemSelDepth = Convert.ToInt32(strVal);
				}
			}
		}

		/// <summary>
		/// Writes data with DataContractJsonSerializer for the given type, decodes it as UTF-8 and
		/// swaps every double quote for a single quote. The buffer is one byte longer than the
		/// stream; that unfilled trailing byte and any other zero byte are dropped before decoding.
		/// DeserializeDataStringToObject reverses the quote swap.
		/// </summary>
		internal static string SerializeDataToJsonString(object data, Type type)
		{
			DataContractJsonSerializer dataContractJsonSerializer = new DataContractJsonSerializer(type);
			byte[] result = null;
			string strData = null;
			using (MemoryStream stream = new MemoryStream())
			{	
			    dataContractJsonSerializer.WriteObject(stream, data);
			    int len = (int) stream.Length;
			    result = new byte[len + 1];
			    stream.Position = 0;
			    stream.Read(result, 0, len);
			    //we should trim last zero-element in result. There is no sense in this zero-element  
			    byte[] netoResult = result.Where(b => b != 0).ToArray(); 
			    strData = Encoding.UTF8.GetString(netoResult);
			    strData = strData.Replace("\"", "'");
			    stream.Flush();
			}
			return strData;
		}

		/// <summary>
		/// Inverse of SerializeDataToJsonString: turns every single quote back into a double quote,
		/// then reads the UTF-8 bytes with DataContractJsonSerializer for the given type; the
		/// caller casts the result.
		/// </summary>
		internal static object DeserializeDataStringToObject(string data, Type type)
		{
			DataContractJsonSerializer dataContractJsonSerializer = new DataContractJsonSerializer(type);
			object myObject = null;

			byte[] dataInByteFormat = Encoding.UTF8.GetBytes(data.Replace("'", "\""));

			using (MemoryStream memoryStream = new MemoryStream(dataInByteFormat))
			{
			    myObject = dataContractJsonSerializer.ReadObject(memoryStream);
			}
			return myObject;
		}

		/// <summary>
		/// Returns secure messages for the given items in one SOAP envelope; an empty list returns
		/// an empty envelope at once. Otherwise a user filter is validated, items the caller cannot
		/// get are dropped, and items without feeds are skipped. Each remaining item is queried
		/// either up to its own generation or across all generations. Messages are de-duplicated by
		/// id, and erased ones are reordered or dropped only when a filter was supplied.
		/// </summary>
		internal XmlDocument GetMessagesForItems(XmlNodeList items, XmlElement filter, string orderBy, bool allGenerations = false)
		{
			if (items.Count == 0)
			{
				var doc = Aras.Server.Core.XML.CreateNewXMLDocument();
				Aras.Server.Core.CCProxy.MakeBordersInternal(doc);
				return doc;
			}
			
			bool hasUserDefinedFilter = filter != null;
			if (hasUserDefinedFilter)
			{
				ValidateFilter(filter);
			}
			
			// Throws when none of the items has both a type and an id; otherwise keeps only items
			// the current user can get, in reverse input order.
			items = this.CheckPermissionsForItems(items);
			
			List<ItemForMessages> messagesList = GetItemsForMessagesList(items);
			
			List<XmlNode> messagesNodeList = new List<XmlNode>();
			Identity identity = null;
			bool isIdGranted = false;
			try
			{
				// Messages are read with the SecureMessageReaderWriter identity granted. The grant
				// covers every per-item query and is undone in finally only if this call made it.
				identity = Identity.GetByName("SecureMessageReaderWriter");
				isIdGranted = Aras.Server.Security.Permissions.GrantIdentity(identity);
				foreach (ItemForMessages messages in messagesList)
				{
					if (allGenerations)
					{
						XmlNodeList tmp = GetMessagesForAllGenerations(messages, filter, orderBy);
						// Null means the query found nothing or failed with a zero fault; such
						// items add no messages.
						if (tmp != null)
						{
							messagesNodeList.AddRange(tmp.Cast<XmlElement>().Cast<XmlNode>());
						}
					}
					else
					{
						XmlNodeList tmp = this.GetMessagesForVersion(messages, filter, orderBy);
						if (tmp != null)
						{
							messagesNodeList.AddRange(tmp.Cast<XmlElement>().Cast<XmlNode>());
						}
					}

				}
			}
			finally
			{
				if (isIdGranted)
				{
					Aras.Server.Security.Permissions.RevokeIdentity(identity);
				}
			}
			// The flag passed as removeErased is whether a user filter was supplied, so
			// erased-message handling applies only to filtered reads.
			return this.RemoveErasedSecureMessagesAndDublicates(messagesNodeList,hasUserDefinedFilter);
		}

		/// <summary>
		/// Builds the result envelope from messages de-duplicated by id, keeping the first
		/// occurrence in input order. With removeErased, an erased message (non-empty
		/// disabled_by_id) is dropped unless it is its own thread's root. An erased root is held
		/// back and emitted just before the first later non-erased message of its thread. Example:
		/// erased root R, then reply X, gives R, X. An erased root with no later reply is never
		/// emitted, and a reply that comes before its root does not bring it back.
		/// </summary>
		private XmlDocument RemoveErasedSecureMessagesAndDublicates(IEnumerable<XmlNode> secureMessages, bool removeErased = false)
		{
			var returnDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			Aras.Server.Core.CCProxy.MakeBordersInternal(returnDoc);
			var returnDocResultNode = returnDoc.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");
			
			var groupedMessges = secureMessages.GroupBy(secureMessage => 
				this.CallContext.XML.GetItemProperty(secureMessage, "id")).Select(group => group.First());

			Dictionary<string, XmlElement> erasedMessages = new Dictionary<string, XmlElement>();

			foreach (XmlElement message in groupedMessges)
			{
				if (removeErased)
				{
					string isErased = CallContext.XML.GetItemProperty(message, "disabled_by_id");
					string threadId = CallContext.XML.GetItemProperty(message, "thread_id");

					if (!string.IsNullOrEmpty(isErased))
					{
						string messageId = message.GetAttribute("id");

						//Sometimes we can have SM in which thread_id != id, because of parent history split. In these cases, we don't 
						//need non-erased SMs.
						if (string.Equals(messageId, threadId) == false)
						{
							continue;
						}

						// Dictionary.Add would throw on a duplicate id, but ids are unique here
						// after the grouping above.
						erasedMessages.Add(messageId, message);
						continue;
					}
					
					if (erasedMessages.ContainsKey(threadId))
					{
						Aras.Server.Core.XML.ImportNode(erasedMessages[threadId], returnDoc, returnDocResultNode);
						erasedMessages.Remove(threadId);
					}
				}
				Aras.Server.Core.XML.ImportNode(message, returnDoc, returnDocResultNode);
			}
			return returnDoc;
		}
		
		/// <summary>
		/// Groups the items by type, asks the server for them under the current user's permissions,
		/// and keeps input nodes whose id appears among returned items not marked discover_only=1.
		/// Ids are matched without regard to type. The list is walked from the end, so kept nodes
		/// come back as copies in a new ItemsForMessages document, in reverse input order.
		/// </summary>
		private  XmlNodeList CheckPermissionsForItems(XmlNodeList itemsNodeList)
		{
			var items = SortItemsByItemType(itemsNodeList);
			// Items lacking a type or id are dropped by SortItemsByItemType; if none is left, the
			// request is rejected.
			if (items.Count < 1)
			{
				throw new Aras.Server.Core.PropertyValueFormatException(this.CallContext.ErrorLookup.Lookup("SSVC_NoItemForWichMessagesShouldBeRetrieved"));
			}

			XmlDocument itemsWithPermissions = this.GetItemsByTypeAndIds(items);
			XmlDocument allItems = Aras.Server.Core.XML.CreateNewXMLDocument();

			IEnumerable<XmlElement> query = itemsWithPermissions.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[not(@discover_only) or @discover_only != 1]").Cast<XmlElement>();

			allItems.AppendChild(allItems.CreateElement("ItemsForMessages"));
			if (query.Count() > 0)
			{
				for (int i = itemsNodeList.Count - 1; i >= 0; i--)
				{
					string itemId = itemsNodeList[i].Attributes["id"].Value;
					if (!query.Any(resultItem => resultItem.GetAttribute("id") == itemId))
					{
						continue;
					}
					XmlNode itemToAdd = allItems.ImportNode(itemsNodeList[i], true);
					allItems.DocumentElement.AppendChild(itemToAdd);
				}
			}

			itemsNodeList = allItems.SelectNodes("/ItemsForMessages/Item");
			return itemsNodeList;
		}
		
		/// <summary>
		/// Sends one get per item type with all its ids in idlist, batched in a single AML
		/// document. Any exception is rethrown as an InnovatorServerException whose message embeds
		/// the original message; the original exception is not attached.
		/// </summary>
		private XmlDocument GetItemsByTypeAndIds(Dictionary<string, ArrayList> items)
		{
			XmlDocument itemsWithPermissions = Aras.Server.Core.XML.CreateNewXMLDocument();
			XmlElement amlElement = itemsWithPermissions.CreateElement("AML");
			itemsWithPermissions.AppendChild(amlElement);

			foreach (var kvp in items)
			{
				XmlElement itemRequest = itemsWithPermissions.CreateElement("Item");
				itemRequest.SetAttribute("type", kvp.Key);
				itemRequest.SetAttribute("idlist", string.Join(",", kvp.Value.ToArray()));
				itemRequest.SetAttribute("action", "get");
				amlElement.AppendChild(itemRequest);
			}

			XmlDocument result = Aras.Server.Core.XML.CreateNewXMLDocument();
			try
			{
				this.CallContext.Utilities.ApplyAML(itemsWithPermissions, result);
			}
			catch (Exception ex)
			{
				throw new InnovatorServerException(string.Format(CultureInfo.InvariantCulture, this.CallContext.ErrorLookup.Lookup("SSVC_CouldntCheckPermissionsForItems"), ex.Message));
			}
			return result;
		}

		/// <summary>
		/// Groups ids by the type attribute, keeping input order within each type; nodes without a
		/// type or id are skipped and duplicate ids are kept.
		/// </summary>
		private static Dictionary<string, ArrayList> SortItemsByItemType(XmlNodeList nodes)
		{
			Dictionary<string, ArrayList> sorted = new Dictionary<string, ArrayList>();
			foreach (XmlElement item in nodes)
			{
				String type = item.GetAttribute("type");				
				String id = item.GetAttribute("id");
				if (!string.IsNullOrEmpty(type) && !string.IsNullOrEmpty (id)) {
					if (sorted.ContainsKey(type))
					{
						sorted[type].Add(id);
					}
					else
					{
						sorted.Add(type, new ArrayList {id});
					}
				}	
			}
			return sorted;
		}
		
		/// <summary>
		/// Accepts only a SecureMessage get without a where attribute, comparing type and action
		/// ignoring case. The where attribute is rejected because GetMessagesForVersion and
		/// GetMessagesForAllGenerations overwrite it with their own classification condition.
		/// </summary>
		private static void ValidateFilter(XmlElement filterItem)
		{
			string filterItemType = filterItem.GetAttribute("type");
			if (string.IsNullOrEmpty(filterItemType) || !string.Equals(filterItemType, "SecureMessage", StringComparison.OrdinalIgnoreCase))
			{
				throw new Aras.Server.Core.PropertyValueFormatException(InnovatorServerContext.Current.CCO.ErrorLookup.Lookup("SSVC_FilterInvalidFormatTypeNotSM"));
			}

			string actionItem = filterItem.GetAttribute("action");
			if (string.IsNullOrEmpty(actionItem) || !string.Equals(actionItem, "get", StringComparison.OrdinalIgnoreCase))
			{
				throw new Aras.Server.Core.PropertyValueFormatException(InnovatorServerContext.Current.CCO.ErrorLookup.Lookup("SSVC_FilterInvalidFormatActionNotGet"));
			}

			string whereItem = filterItem.GetAttribute("where");
			if (!string.IsNullOrEmpty(whereItem))
			{
				throw new Aras.Server.Core.PropertyValueFormatException(InnovatorServerContext.Current.CCO.ErrorLookup.Lookup("SSVC_FilterInvalidFormatFilterCannotHaveWhere"));
			}
		}

		/// <summary>
		/// Creates a child element with the given text in the target's document and appends it,
		/// returning it so callers can add attributes.
		/// </summary>
		private static XmlElement AddChildElement(XmlElement target, string nodeName, string nodeValue)
		{
			System.Xml.XmlElement el = target.OwnerDocument.CreateElement(nodeName);
			el.InnerText = nodeValue;
			target.AppendChild(el);
			return el;
		}
		
		/// <summary>
		/// Queries messages on the item's config up to and including its generation, using
		/// item_version with condition le; for generation 3, versions 1 to 3 match. With a filter,
		/// the filter element is copied and extended, keeping its own attributes and ignoring
		/// orderBy; without one, a plain SecureMessage get is built. Returns the message nodes, or
		/// null when the result is faulted or the query throws with a zero fault. Any other thrown
		/// fault becomes an ArgumentException carrying the fault text.
		/// </summary>
		private XmlNodeList GetMessagesForVersion(ItemForMessages item, XmlElement filter, string orderBy)
		{
			string where = GetWhereAttribute(item);

			XmlDocument requestDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			XmlDocument docWithResults = Aras.Server.Core.XML.CreateNewXMLDocument();

			if (filter != null)
			{
				// Imports the filter as the document element, so the /Item lookup below finds it.
				Aras.Server.Core.XML.ImportNode(filter, requestDoc,requestDoc);

				XmlElement itemRequest = (XmlElement)requestDoc.SelectSingleNode("/Item");
				// Replaces whatever where the filter had; ValidateFilter already refused a filter
				// that carries one.
				itemRequest.SetAttribute("where", GetWhereAttribute(item));
				itemRequest.SetAttribute("select",string.Join(",",SSVCManager._secureMessageProps));
				AddChildElement(itemRequest, "item_config_id", item.ConfigId);
				AddChildElement(itemRequest, "item_type_name", item.TypeName);
				XmlElement versNmb = AddChildElement(itemRequest, "item_version", item.Generation);
				versNmb.SetAttribute("condition", "le");
			}
			else
			{
				requestDoc.LoadXml("<Item type=\"SecureMessage\" action=\"get\" />");

				XmlElement itemRequest = (XmlElement)requestDoc.SelectSingleNode("/Item");
				itemRequest.SetAttribute("orderBy", orderBy ?? string.Empty);
				itemRequest.SetAttribute("where", where);
				AddChildElement(itemRequest, "item_config_id", item.ConfigId);
				AddChildElement(itemRequest, "item_type_name", item.TypeName);
				XmlElement versNmb = AddChildElement(itemRequest, "item_version", item.Generation);
				versNmb.SetAttribute("condition", "le");
				itemRequest.SetAttribute("select",string.Join(",",SSVCManager._secureMessageProps));
				
			}

			try
			{
				// GetItemInternal writes its response into docWithResults, which the catch block
				// also inspects.
				CallContext.GetItem.GetItemInternal(requestDoc, docWithResults);
				if (!Aras.Server.Core.XML.HasAnyFault(docWithResults))
				{
					return docWithResults.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
				}
			}
			catch
			{
				if (Aras.Server.Core.XML.HasZeroFault(docWithResults))
				{
					return null;
				}
				throw new ArgumentException(Aras.Server.Core.XML.GetFaultStringInternal(docWithResults));
			}
			return null;
		}
		
		/// <summary>
		/// Same as GetMessagesForVersion without the item_version condition, so messages from every
		/// generation of the config are returned. In the filter branch, the config and type
		/// conditions are set with SetItemProperty rather than appended.
		/// </summary>
		private XmlNodeList GetMessagesForAllGenerations(ItemForMessages item, XmlElement filter, string orderBy)
		{
			string where = GetWhereAttribute(item);

			XmlDocument requestDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			XmlDocument docWithResults = Aras.Server.Core.XML.CreateNewXMLDocument();

			if (filter != null)
			{
				Aras.Server.Core.XML.ImportNode(filter, requestDoc, requestDoc);

				XmlElement itemRequest = (XmlElement)requestDoc.SelectSingleNode("/Item");
				itemRequest.SetAttribute("where", GetWhereAttribute(item));
				itemRequest.SetAttribute("select",string.Join(",",SSVCManager._secureMessageProps));
				Aras.Server.Core.XML.SetItemProperty(itemRequest, "item_config_id", item.ConfigId);
				Aras.Server.Core.XML.SetItemProperty(itemRequest, "item_type_name", item.TypeName);
			}
			else
			{
				requestDoc.LoadXml("<Item type=\"SecureMessage\" action=\"get\" />");

				var itemRequest = (XmlElement)requestDoc.SelectSingleNode("/Item");
				itemRequest.SetAttribute("orderBy", orderBy ?? string.Empty);
				itemRequest.SetAttribute("where", where);
				AddChildElement(itemRequest, "item_config_id", item.ConfigId);
				AddChildElement(itemRequest, "item_type_name", item.TypeName);
				itemRequest.SetAttribute("select",string.Join(",",SSVCManager._secureMessageProps));					
			}

			try
			{
				CallContext.GetItem.GetItemInternal(requestDoc, docWithResults);
				if (!Aras.Server.Core.XML.HasAnyFault(docWithResults))
				{
					return docWithResults.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
				}
			}
			catch
			{
				if (Aras.Server.Core.XML.HasZeroFault(docWithResults))
				{
					return null;
				}
				throw new ArgumentException(Aras.Server.Core.XML.GetFaultStringInternal(docWithResults));				
			}
			return null;			
		}

		/// <summary>
		/// Builds the SQL where that restricts SecureMessage rows by classification. Markup,
		/// Manual, Video, Audio and unclassified messages are always allowed; History messages are
		/// added only through Board feeds that list history events. A '*' in any feed's events
		/// allows every History message. Otherwise History rows whose action is among the collected
		/// events are allowed, and with no events History is left out.
		/// </summary>
		private string GetWhereAttribute(ItemForMessages item)
		{
			//SecureMessage doesn't have the property 'action'. So we have to define all actions which trigger updating of specific message type (only eventId for dynamic history is used).
			bool regularMessagesOnly = false;
			// Event ids collected from every feed without repeats; for example, feeds listing
			// Promote|Update and Update|Lock give Promote, Update, Lock.
			var eventIds = new List<string>();
			
			foreach (FeedListItem feed in item.AggregationData.FeedList)
			{
				string[] feedEventIds = GetHistoryEventsForFeed(feed);
				if (feedEventIds != null)
				{
					// A wildcard ends the scan, since every History message is then allowed.
					if (feedEventIds.Contains("*"))
					{
						regularMessagesOnly = true;
						break;
					}
					foreach (var feedEventId in feedEventIds)
					{
						if (!eventIds.Contains(feedEventId))
						{
							eventIds.Add(feedEventId);
						}
					} 
				}
			}

			if (regularMessagesOnly)
			{
				// Table names come from GetTableName rather than being written literally.
				return string.Format(CultureInfo.InvariantCulture, "({0}.CLASSIFICATION in ('Markup', 'Manual', 'Video', 'Audio') or {0}.CLASSIFICATION is null) or ({0}.CLASSIFICATION = 'History' AND {0}.ID in (SELECT ID FROM {1}))", CallContext.DB.InnDatabase.GetTableName("SecureMessage"), CallContext.DB.InnDatabase.GetTableName("History"));
			}

			if (eventIds.Count != 0)
			{
				// Each event becomes an escaped quoted literal, e.g. 'Promote', 'Update', 'Lock'.
				var eventsList = GetStringForRequest(eventIds);
				return string.Format(CultureInfo.InvariantCulture, "({0}.CLASSIFICATION in ('Markup', 'Manual', 'Video', 'Audio') or {0}.CLASSIFICATION is null) or ({0}.CLASSIFICATION = 'History' AND {0}.ID in (SELECT ID FROM {1} as h where h.[ACTION] in ({2})))", CallContext.DB.InnDatabase.GetTableName("SecureMessage"), CallContext.DB.InnDatabase.GetTableName("History"), eventsList);
			}

			return string.Format(CultureInfo.InvariantCulture, "({0}.CLASSIFICATION in ('Markup', 'Manual', 'Video', 'Audio') or {0}.CLASSIFICATION is null)",CallContext.DB.InnDatabase.GetTableName("SecureMessage"));
		}

		/// <summary>
		/// Rewrites each entry of the passed list in place as a quoted SQL literal with apostrophes
		/// doubled, then joins them with comma and space. Example: a, O'b becomes 'a', 'O''b'. An
		/// empty list gives an empty string, and callers see their list changed.
		/// </summary>
		private static string GetStringForRequest(List<string> list)
		{
			if (list.Count > 0)
			{
				for (int y = 0; y <= list.Count - 1; y++)
				{
					list[y] = string.Format(CultureInfo.InvariantCulture, "'{0}'", EscapeSqlLiteral(list[y]));
				}
				return string.Join(", ", list);
			}
			return string.Empty;
		}

		/// <summary>
		/// Doubles single quotes so a value can sit inside a quoted SQL literal; null stays null.
		/// </summary>
		private static string EscapeSqlLiteral(string value)
		{
			return value == null ? null : value.Replace("'", "''");
		}
				
		/// <summary>
		/// Reads the feed item named by the FeedListItem and returns its history_events split on
		/// '|', but only when feed_type is exactly Board. Any other type, an empty value or a fault
		/// gives null.
		/// </summary>
		private string[] GetHistoryEventsForFeed(FeedListItem feed)
		{
			XmlDocument feedRequestDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			feedRequestDoc.LoadXml(string.Format(CultureInfo.InvariantCulture,"<Item action='get' type='{0}' id='{1}' select='history_events, feed_type'></Item>", feed.FeedType, feed.FeedId));
			XmlDocument innResData = Aras.Server.Core.XML.CreateNewXMLDocument();
			CallContext.GetItem.GetItemInternal(feedRequestDoc, innResData);
			if (!Aras.Server.Core.XML.HasAnyFault(innResData))
			{
				XmlElement resultItem = CallContext.XML.GetNotNullResponseItem(innResData);
				string feedType = CallContext.XML.GetItemProperty(resultItem, "feed_type");
				if (string.Equals(feedType, "Board"))
				{
					string evemtIdString = CallContext.XML.GetItemProperty(resultItem, "history_events");
					if (!string.IsNullOrEmpty(evemtIdString))
					{
						return evemtIdString.Split(Convert.ToChar("|"));
					}
				}
			}
			return null;
		}
		
		/// <summary>
		/// Builds an ItemForMessages for each item. An item whose construction throws is skipped,
		/// and so is one whose aggregation data lists no feed.
		/// </summary>
		private List<ItemForMessages> GetItemsForMessagesList(XmlNodeList items)
		{
			List<ItemForMessages> allItems = new List<ItemForMessages>();

			foreach (XmlElement item in items)
			{
				try
				{
					ItemForMessages itemForMessage = new ItemForMessages(CallContext, item);
					if (itemForMessage.AggregationData.FeedList.Count > 0)
					{
						allItems.Add(itemForMessage);
					}
				}
				catch (Exception)
				{
					//Item without permissions. Current design logic is to ignore it in aggregation
				}
			}
			return allItems;
		}

		/// <summary>
		/// Collects forums visible to the user. These are MyBookmarks forums owned by any of the
		/// user's identities, plus Regular forums shared with one of those identities that must be
		/// viewed by one of them or are wanted by the user's alias identity. Failing queries add
		/// nothing, and if no forum is found at all a NoItemsFound error is raised. Forums are
		/// de-duplicated by id, keeping the first, and returned in a new envelope.
		/// </summary>
		internal XmlDocument GetForumsForUser(string userId)
		{
			List<string> userIdentities = this.GetUserIdentities(userId);
			List<XmlNode> forums = new List<XmlNode>();

			string request;
			//Retrieving all "My bookmarks" forums for the User.
			request = "<Item type=\"Forum\" action=\"get\" levels=\"1\"><forum_type>MyBookmarks</forum_type>" + "<owned_by_id condition=\"in\">" + GetStringForRequest(userIdentities) + "</owned_by_id>" + "<state>Active</state></Item>";
			forums.AddRange(this.GetItemNodesByRequest(request));

			//If user has identities we can get Regular forums.
			if (userIdentities.Count >= 1)
			{
				string userIdentitiesJoined = string.Join(",", userIdentities);
				//Retrieveing each forum + relationship, which are connected to identity or user id or user is alias identity id.
				request = "<Item type=\"Forum\" action=\"get\" levels=\"1\">" + "<forum_type>Regular</forum_type>" + "<state>Active</state>" + "<Relationships><Item type=\"ForumSharedWith\" action=\"get\">" + "<shared_with_id condition=\"in\">" + userIdentitiesJoined + "</shared_with_id></Item>" +"<Item type=\"ForumMustViewBy\" action=\"get\">" + "<must_view_id condition=\"in\">" + userIdentitiesJoined + "</must_view_id></Item>" + "<Item type=\"ForumWantViewBy\" action=\"get\" /><Item type=\"ForumItem\" action=\"get\" /><Item type=\"ForumSearch\" action=\"get\" />" + "<Item type=\"ForumMessageGroup\" action=\"get\" /></Relationships></Item>";
				
				forums.AddRange(this.GetItemNodesByRequest(request));

				// Second Regular query: forums shared with an identity and wanted by the user's
				// alias identity; this call throws if the alias lookup faults.
				request = "<Item type=\"Forum\" action=\"get\" levels=\"1\">" + "<forum_type>Regular</forum_type>" + "<state>Active</state>" + "<Relationships><Item type=\"ForumSharedWith\" action=\"get\">" + "<shared_with_id condition=\"in\">" + userIdentitiesJoined + "</shared_with_id></Item>" + "<Item type=\"ForumMustViewBy\" action=\"get\" />" + "<Item type=\"ForumWantViewBy\" action=\"get\"><want_view_id condition=\"eq\">" + GetUserIsAliasIdentityId(userId) + "</want_view_id></Item><Item type=\"ForumItem\" action=\"get\" />" + "<Item type=\"ForumSearch\" action=\"get\" /><Item type=\"ForumMessageGroup\" action=\"get\" /></Relationships></Item>";

				forums.AddRange(this.GetItemNodesByRequest(request));
			}

			if (forums.Count == 0)
			{
				throw new Aras.Server.Core.InnovatorServerException(Aras.Server.Core.FaultCodes.GetItem_NoItemsFound, string.Format(CultureInfo.InvariantCulture, this.CallContext.ErrorLookup.Lookup("SSVC_FailedGetForumsNoForumsFound"), userId));
			}

			//Remove duplicate forums
			var filteredForums = forums.GroupBy(forumNode => forumNode.Attributes.GetNamedItem("id").Value).Select(group => group.First()).ToList();

			var returnDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			Aras.Server.Core.CCProxy.MakeBordersInternal(returnDoc);
			var returnDocResultNode = returnDoc.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");
			
			foreach (XmlElement forum in filteredForums)
			{
				Aras.Server.Core.XML.ImportNode(forum, returnDoc, returnDocResultNode);
			}
			
			return returnDoc;
		}

		/// <summary>
		/// Runs the server method VC_GetAllUserIdentities on the user and splits the Result text on
		/// '|'; a fault gives an empty list.
		/// </summary>
		private List<string> GetUserIdentities(string userId)
		{
			XmlDocument tmpDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			tmpDoc.LoadXml(string.Format(CultureInfo.InvariantCulture,"<Item type='User' id='{0}' action='VC_GetAllUserIdentities'/>", userId));
			XmlDocument result = Aras.Server.Core.XML.CreateNewXMLDocument();
			CallContext.ApplyItem.ApplyItemInternal(tmpDoc, result);

			if (!Aras.Server.Core.XML.HasAnyFault(result))
			{
				return result.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result").InnerText.Split(Convert.ToChar("|")).ToList();
			}

			return (new List<string>());
		}
		
		/// <summary>
		/// Runs VC_GetUserIsAliasIdentity and returns the id attribute of the response item; a
		/// fault is thrown as an InnovatorServerException.
		/// </summary>
		private string GetUserIsAliasIdentityId(string userId)
		{
			XmlDocument tmpDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			tmpDoc.LoadXml("<Item type=\"User\" action=\"VC_GetUserIsAliasIdentity\" id=\"" + userId + "\" />");
			XmlDocument resultDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			CallContext.ApplyItem.ApplyItemInternal(tmpDoc, resultDoc);
		   
			if (Aras.Server.Core.XML.HasAnyFault(resultDoc))
			{
				throw new InnovatorServerException(resultDoc);
			}
			XmlElement result = CallContext.XML.GetNotNullResponseItem(resultDoc);

			return result.Attributes["id"].Value;
		}
		
		/// <summary>
		/// Applies one AML request and returns its Result/Item nodes. A faulted response yields an
		/// empty list, so callers cannot tell failure from no match.
		/// </summary>
		private IEnumerable<XmlNode> GetItemNodesByRequest (string request)
		{
			List<XmlNode> result = new List<XmlNode>(); 
			XmlDocument requestDom = Aras.Server.Core.XML.CreateNewXMLDocument();
			requestDom.LoadXml(request);
			XmlDocument tempResult = Aras.Server.Core.XML.CreateNewXMLDocument();
			CallContext.ApplyItem.ApplyItemInternal(requestDom, tempResult);
			if (!Aras.Server.Core.XML.HasAnyFault (tempResult))
			{
				XmlNodeList rFolders = tempResult.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
				foreach (XmlNode rFolder in rFolders)
				{
				  result.Add(rFolder);
				}
			}
			
			return result;
		}
		
		/// <summary>
		/// Erases a message by stamping disabled_by_id and disabled_on rather than deleting it;
		/// readers recognise erased messages by a non-empty disabled_by_id. A message whose
		/// messageItem already carries disabled_by_id is rejected with the id of whoever erased it.
		/// The timestamp is the current UTC time formatted by GetDateTime, and the update response
		/// is returned unchanged.
		/// </summary>
		internal XmlDocument DisableSecureMessage(XmlElement userItem, XmlElement messageItem)
		{
			string disabledById = CallContext.XML.GetItemProperty(messageItem, "disabled_by_id");
			string itemId = CallContext.XML.GetItemProperty(messageItem, "id");
			if (!string.IsNullOrEmpty(disabledById))
			{
				throw new InnovatorServerException(string.Format(CultureInfo.InvariantCulture, CallContext.ErrorLookup.Lookup("SSVC_SMAlreadyErased"), disabledById));
			}
			string utcTime = this.GetDateTime(DateTime.UtcNow);
			var userId = userItem.GetAttribute("id");
			string disabledDate = utcTime.ToString(CultureInfo.InvariantCulture);

			XmlDocument resultDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			XmlDocument tempDom = Aras.Server.Core.XML.CreateNewXMLDocument();

			tempDom.LoadXml(string.Format(CultureInfo.InvariantCulture, "<Item type='{0}' id='{1}' action='update'><disabled_by_id>{2}</disabled_by_id><disabled_on>{3}</disabled_on></Item>", "SecureMessage", itemId, userId, disabledDate));
			CallContext.ApplyItem.ApplyItemInternal(tempDom, resultDoc);
			return resultDoc;
		}
		
		/// <summary>
		/// Adds or removes the user's SecureMessageFlaggedBy relationship on a message. Existing
		/// flags are read from the Relationships in the passed messageItem, not re-queried, so that
		/// XML must already list them. Flagging twice, or unflagging without a flag, throws.
		/// messageItem is updated in memory and returned alone inside a fresh envelope.
		/// </summary>
		internal XmlDocument UpdateFlaggedByIds(XmlElement userItem, XmlElement messageItem, bool flag)
		{
			string itemId = CallContext.XML.GetItemProperty(messageItem, "id");
			XmlNodeList flaggesBy = messageItem.SelectNodes("Relationships/Item[@type='SecureMessageFlaggedBy']");
			string useId = CallContext.XML.GetItemProperty(userItem, "id");
			// The type's id becomes source_type of the new flag relationship.
			ItemTypeInfo messageTypeInfo = CallContext.Cache.GetItemTypeFromCache(CriteriaType.Name, messageItem.GetAttribute("type"));

			XmlDocument resultDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
			Identity identity = null;
			bool isIdGranted = false;
			List<string> flaggesByIds = new List<string>();
			if (flaggesBy.Count > 0)
			{
				foreach (XmlNode voteItem in flaggesBy)
				{
					flaggesByIds.Add(CallContext.XML.GetItemProperty(voteItem, "flagged_by_id"));
				}
			}
			
			try
			{
				// Both the add and the delete run with SecureMessageReaderWriter granted, revoked
				// in finally only when granted here.
				identity = Identity.GetByName("SecureMessageReaderWriter");
				isIdGranted = Aras.Server.Security.Permissions.GrantIdentity(identity);
				XmlDocument tempDom = Aras.Server.Core.XML.CreateNewXMLDocument();
				if (flag)
				{
					if (flaggesByIds.Contains(useId) == false)
					{
						flaggesByIds.Add(useId);
						tempDom.LoadXml(string.Format(CultureInfo.InvariantCulture, "<Item type='{0}' action='add'><source_type>{1}</source_type><source_id>{2}</source_id><flagged_by_id>{3}</flagged_by_id></Item>", "SecureMessageFlaggedBy", messageTypeInfo.Id, itemId, useId));
						CallContext.ApplyItem.AddItemInternal(tempDom, resultDoc);
						XmlElement voteNode = CallContext.XML.GetNotNullResponseItem(resultDoc);
						// Attaches the created relationship node to messageItem so the returned
						// message shows the new flag.
						Aras.Server.Core.XML.AddRelationship(voteNode, messageItem);
					}
					else
					{
						throw new InnovatorServerException(string.Format(CultureInfo.InvariantCulture, CallContext.ErrorLookup.Lookup("SSVC_UserAlreadyVoted")));
					}
				}
				else
				{
					if (flaggesByIds.Contains(useId))
					{
						flaggesByIds.Remove(useId);
						XmlNode correctItemNode = null;
						// Finds this user's relationship node; its id is the one deleted below.
						foreach (XmlNode vote in flaggesBy)
						{
							if (CallContext.XML.GetItemProperty(vote, "flagged_by_id").CompareTo(useId) == 0)
							{
								correctItemNode = vote;
								break;
							}
						}
						Aras.Server.Core.XML.RemoveRelationship(correctItemNode, messageItem);
						tempDom.LoadXml(string.Format(CultureInfo.InvariantCulture, "<Item type='{0}' action='delete' id='{1}'/>", "SecureMessageFlaggedBy", correctItemNode.Attributes["id"].Value));
						CallContext.DeleteItem.DeleteItemInternal(tempDom, resultDoc);
					}
					else
					{
						throw new InnovatorServerException(string.Format(CultureInfo.InvariantCulture, CallContext.ErrorLookup.Lookup("SSVC_UserDidntVote")));
					}
				}
			}
			finally
			{
				if (isIdGranted)
				{
					Aras.Server.Security.Permissions.RevokeIdentity(identity);
				}
			}

			// Discards the add or delete response; the caller gets the updated messageItem
			// instead.
			resultDoc.RemoveAll();
			var resultDocResultNode = Aras.Server.Core.CCProxy.MakeBordersInternal(resultDoc);
			Aras.Server.Core.XML.ImportNode(messageItem, resultDoc, resultDocResultNode);
			return resultDoc;
		}
		
		/// <summary>
		/// Formats dt as yyyy-MM-ddTHH:mm:ss with zero padding and no fractional seconds, using the
		/// components as given. When the session has a time zone, the string passes through
		/// ConvertUtcDateTimeToNeutral, so dt is expected to be UTC.
		/// </summary>
		private String GetDateTime(DateTime dt)
		{
			Innovator innovator = new Innovator(new Aras.Server.Core.IOMConnection(CallContext));
			String serverDatetimeString = string.Format(CultureInfo.InvariantCulture, "{0:D4}-{1:D2}-{2:D2}T{3:D2}:{4:D2}:{5:D2}", dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second);
			if (Aras.Server.Core.I18nSessionContext.Current.GetTimeZone(CallContext) != null)
			{
				serverDatetimeString = innovator.getI18NSessionContext().ConvertUtcDateTimeToNeutral(serverDatetimeString, "yyyy-MM-ddTHH:mm:ss");
			}
			return serverDatetimeString.ToString(CultureInfo.InvariantCulture);
		}

        /// <summary>
        /// Turns aggregated item nodes into the list of files to view. Each node's aggregation_data
        /// is deserialized, and its FileSelector and FileSelectorTemplate ids are mapped to the
        /// items using them. All selectors are fetched in one AML call. Each item's files are then
        /// resolved through the selector's reference and optional file_type filter. Files are keyed
        /// by file id, and each kept file node is annotated with its holder item and returned under
        /// Result.
        /// </summary>
        internal XmlDocument GetFilesForViewing(XmlNodeList items)
        {

            XmlDocument returnDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
            XmlDocument queryResults = Aras.Server.Core.XML.CreateNewXMLDocument();
            XmlDocument structureDoc = Aras.Server.Core.XML.CreateNewXMLDocument();
            Aras.Server.Core.CCProxy.MakeBordersInternal(returnDoc);
            Aras.Server.Core.CCProxy.MakeBordersInternal(queryResults);
            List<string> fileSelectorsList = new List<string>();
            List<string> fileSelectorTemplatesList = new List<string>();
            Dictionary<string, MarkupHolder> allFileSelectors = new Dictionary<string, MarkupHolder>();
            string request = string.Empty;
            string holderId = null;
            string holderType = null;
            string itemConfigId = null;
            string itemVersion = null;
            string tooltipTempl = null;
            // Maps a file selector or template id to every aggregated item node that uses it.
            var consolidationOnSamessedItems = new Dictionary<string, List<XmlNode>>();

            const string fsQueryTempl =
                "<Item type='{0}' action='get'><id condition='in'>{1}</id></Item>";

            //split xml data from all request to MarkupHolders and MarkupHolderTemplates grops.
            //each group of folderdata can be requested at a time. 
            foreach (XmlNode infoNode in items)
            {
                // Holds the aggregation_data JSON; the node must carry this attribute as set by
                // GetItemsForAggregation.
                itemConfigId = infoNode.Attributes["aggregation_data"].Value;
                AggregationData data = (AggregationData)SSVCManager.DeserializeDataStringToObject(data: itemConfigId, type: typeof(AggregationData));
                // Points the deserialized data back at this node, which ProcessItemsWithFS records
                // for each selector.
                data.ItemNode = infoNode;
                SSVCManager.ProcessItemsWithFS(data, "FileSelector", consolidationOnSamessedItems, fileSelectorsList);
                SSVCManager.ProcessItemsWithFS(data, "FileSelectorTemplate", consolidationOnSamessedItems, fileSelectorTemplatesList);
            }

            //if there is no Markup Holders to upload, then just skip this part and return empty result
            if (fileSelectorsList.Any())
            {
                // fileSelectorsList entries may already be comma-joined groups; joining again
                // yields one flat id list for the in condition.
                request += string.Format(CultureInfo.InvariantCulture, fsQueryTempl, "FileSelector", string.Join(",", fileSelectorsList));
            }

            if (fileSelectorTemplatesList.Any())
            {
                request += string.Format(CultureInfo.InvariantCulture, fsQueryTempl, "FileSelectorTemplate", string.Join(",", fileSelectorTemplatesList));
            }

            
            // With no selectors of either kind, no query runs and the empty envelope is returned.
            if (!string.IsNullOrEmpty(request))
            {
                structureDoc.LoadXml("<AML>" + request + "</AML>");
                // Both selector queries run in one AML call, and their results are read together
                // below.
                this.CallContext.Utilities.ApplyAML(structureDoc, returnDoc);
                XmlNodeList itemsWithMHId =
                    returnDoc.SelectNodes(
                        "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");

                //Process Markup Holders and MarkupHolder Templates 
                foreach (XmlNode markupCollectionItem in itemsWithMHId)
                {

                    
                    // The selector's typeId, written onto each file as file_selector_type_id.
                    holderType = markupCollectionItem.Attributes["typeId"].Value;
                    holderId = markupCollectionItem.Attributes["id"].Value;

                    // Every returned selector id was requested from this map's keys, so its item
                    // list is found here.
                    var sameSroucedFolders = consolidationOnSamessedItems[holderId];

                    foreach (XmlNode sameSourcedItem in sameSroucedFolders)
                    {
                        if(sameSourcedItem != null)
                        {
                            string itemId = CallContext.XML.GetItemProperty(sameSourcedItem, "id");


                            // itemVersion holds the item's type attribute, used to resolve the
                            // reference and recorded as the holder's item type name.
                            itemVersion = sameSourcedItem.Attributes["type"].Value;
                            string itemRef = CallContext.XML.GetItemProperty(markupCollectionItem, "reference");

                            //collecting valid markup holders
                            XmlNodeList markupItems = GetItemsByReference(this.CallContext, itemRef, itemVersion, itemId, false);

                            //filter could be empty or not defined at all
                            string filter = CallContext.XML.GetItemProperty(markupCollectionItem, "filter");
                            // The filter is a '|'-separated list of file_type values with empty
                            // pieces dropped; an empty or missing filter lets every file through.
                            var filterExtentions = new string[0];
                            if (!string.IsNullOrEmpty(filter))
                            {
                                filterExtentions = filter.Split(new[] { "|" }, StringSplitOptions.RemoveEmptyEntries);
                            }

                            if (markupItems != null)
                            {
                                foreach (XmlElement markupItem in markupItems)
                                {
                                    string type = CallContext.XML.GetItemProperty(markupItem, "file_type");
                                    // file_type is matched exactly against the filter entries.
                                    if ((filterExtentions.Count() != 0) && (!filterExtentions.Contains(type)))
                                        continue;

                                    //defining markupholders configurations
                                    var itemHolder = new MarkupHolder();
                                    string id = markupItem.GetAttribute("id");
                                    // Tooltip placeholders named File, Item and ItemType read the
                                    // file id, the item id and the item's typeId; a placeholder
                                    // naming the item's type falls back to the Item entry.
                                    tooltipTempl = CallContext.XML.GetItemProperty(markupCollectionItem, "tooltip_template");
                                    if (!string.IsNullOrEmpty(tooltipTempl))
                                    {
                                        tooltipTempl = GetTooltipFromTooltipTemplate(tooltipTempl, new Dictionary<string, string> {{"File", id},
                                        { "Item", itemId},{ "ItemType", sameSourcedItem.Attributes["typeId"].Value } }, itemVersion);
                                        Aras.Server.Core.XML.SetItemProperty(markupItem, "tooltip", tooltipTempl);
                                    }
                                    // These attributes tie the file node back to the selector that
                                    // produced it.
                                    markupItem.SetAttribute("file_selector_type_id", holderType);
                                    markupItem.SetAttribute("file_selector_id", holderId);
                                    // MarkupHolderId is the item id, not the file id.
                                    itemHolder.MarkupHolderId = itemId;
                                    itemHolder.Reference = itemRef;
                                    itemHolder.MarkupHolderKeyedName = CallContext.XML.GetItemProperty(sameSourcedItem, "keyed_name");
                                    itemHolder.MarkupHolderConfigId = CallContext.XML.GetItemProperty(sameSourcedItem, "config_id");
                                    itemHolder.MarkupHolderVersion = CallContext.XML.GetItemProperty(sameSourcedItem, "generation");
                                    itemHolder.FileNode = markupItem;
                                    itemHolder.MarkupHolderItemTypeName = itemVersion;
                                    // "consolidation on same items" and comparision action cannot be performed by one SQL request. 
                                    // we decided to use additional Dictionary
                                    if (allFileSelectors.ContainsKey(id))
                                    {
                                        // The same file reached through items of different configs
                                        // is an error naming both holders and their references;
                                        // reached through the same config, the higher generation
                                        // decides.
                                        if (!string.Equals(allFileSelectors[id].MarkupHolderConfigId, itemHolder.MarkupHolderConfigId))
                                        {
                                            throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, CallContext.ErrorLookup.Lookup("SSVC_FileSelectedMoreThanOnce"), CallContext.XML.GetItemProperty(markupItem, "keyed_name"), allFileSelectors[id].MarkupHolderKeyedName, allFileSelectors[id].Reference, itemHolder.MarkupHolderKeyedName, itemHolder.Reference));
                                        }
                                        // Generations are compared as numbers, so the highest
                                        // generation is kept.
                                        int.TryParse(allFileSelectors[id].MarkupHolderVersion, NumberStyles.Integer, CultureInfo.InvariantCulture, out int keptGeneration);
                                        // Unparsable generations count as 0. Example: kept '3'
                                        // against new '10' compares 3 < 10, so the generation-10
                                        // holder replaces it, whereas a text comparison would have
                                        // kept '3'.
                                        int.TryParse(itemHolder.MarkupHolderVersion, NumberStyles.Integer, CultureInfo.InvariantCulture, out int newGeneration);
                                        if (keptGeneration < newGeneration)
                                        {
                                            allFileSelectors[id] = itemHolder;
                                        }
                                    }
                                    else
                                    {
                                        allFileSelectors.Add(id, itemHolder);
                                    }
                                }
                            }
                        }
                    }
                }
                //return some aggregated node                
                foreach (KeyValuePair<string, MarkupHolder> keyValue in allFileSelectors)
                {
                    // The file node comes from GetItemsByReference; it is annotated in place and
                    // then deep-copied into the result.
                    XmlElement node = (XmlElement)keyValue.Value.FileNode;
                    node.SetAttribute("markup_holder_id", keyValue.Value.MarkupHolderId);
                    node.SetAttribute("markup_holder_config_id", keyValue.Value.MarkupHolderConfigId);
                    node.SetAttribute("markup_holder_keyed_name", keyValue.Value.MarkupHolderKeyedName);
                    node.SetAttribute("markup_holder_itemtype_name", keyValue.Value.MarkupHolderItemTypeName);
                    queryResults.DocumentElement.SelectSingleNode(
                        "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result").AppendChild(
                            queryResults.ImportNode(keyValue.Value.FileNode, true));
                }
            }
            return queryResults;
        }

        // this function adds items with same file selectors to one list and collects the file selector ids.
        private static void ProcessItemsWithFS(AggregationData aggrDataItem, string fsType, Dictionary<string, List<XmlNode>> itemsDict, List<string> fileSelectorsIds)
        {
            var fileSelectorIdsList = new List<string>();
            // Distinct ids of selectors whose type matches fsType exactly, taken from this item's
            // aggregation data.
            fileSelectorIdsList.AddRange(aggrDataItem.FileSelectors.Where(fs => string.Compare(fs.FileSelectorType, fsType) == 0).Select(fs => fs.FileSelectorId).Distinct());
            foreach (string fileSelectorId in fileSelectorIdsList)
            {
                if (itemsDict.ContainsKey(fileSelectorId)) 
                {
                    var listOfFileSelectors = itemsDict[fileSelectorId];
                    listOfFileSelectors.Add(aggrDataItem.ItemNode);
                } else {
                    var listOfFileSelectors = new List<XmlNode>();
                    listOfFileSelectors.Add(aggrDataItem.ItemNode);
                    itemsDict.Add(fileSelectorId, listOfFileSelectors );
                }
            }
            // All of this item's ids go into fileSelectorsIds as one comma-joined entry, so that
            // list can repeat an id across items.
            if (fileSelectorIdsList.Any()) {
                fileSelectorsIds.Add(string.Join(",",fileSelectorIdsList));
            }
        }
		/// <summary>
		/// Returns true when the item's config has its own DiscussionDefinition. Failing that, or
		/// with no configId, it returns true when the item type has any DiscussionTemplate, and
		/// false only when neither exists.
		/// </summary>
		internal bool IsSSVCEnabled(string typeName, string configId)
		{
			if (string.IsNullOrEmpty(configId) || !DoesItemHaveDiscussionDefinition(typeName, configId))
			{
				if (!DoesItemTypeHaveDiscussionTemplate(typeName))
				{
					return false;
				}
			}
			else
			{
				return true;
			}

			return true;
		}

		/// <summary>
		/// Direct SQL on DiscussionDefinition with both values escaped as literals; true if any row
		/// matches the config and type name.
		/// </summary>
		private bool DoesItemHaveDiscussionDefinition(string type, string configId)
		{
			string itemDiscussionTicketSql = "SELECT id\n" + "FROM innovator.DiscussionDefinition\n" + "WHERE item_config_id = '" + EscapeSqlLiteral(configId) + "' AND item_type_name = '" + EscapeSqlLiteral(type) + "'";
			InnovatorDataSet itemDiscussion = this.CallContext.DB.InnDatabase.ExecuteSelectCommand(itemDiscussionTicketSql);
			return itemDiscussion.HasRows;
		}
       
		/// <summary>
		/// True if any DiscussionTemplate has, as its source, the ItemType named type, via a join
		/// on source_id.
		/// </summary>
		private bool DoesItemTypeHaveDiscussionTemplate(string type)
		{
			string itemDiscussionTicketSql = "SELECT dt.id\n" + "FROM innovator.DiscussionTemplate dt INNER JOIN innovator.Itemtype it ON dt.source_id = it.id\n" + "WHERE it.name = '" + EscapeSqlLiteral(type) + "'";
			InnovatorDataSet itemDiscussion = this.CallContext.DB.InnDatabase.ExecuteSelectCommand(itemDiscussionTicketSql);
			return itemDiscussion.HasRows;
		}

		/// <summary>
		/// Kinds of selector reference string recognised by DefineReferenceType.
		/// </summary>
		private enum ReferenceType
		{
			ThisReference = 0,
			PropertyReferene = 1,
			RelationshipsReference = 2
		}

		/// <summary>
		/// Resolves a selector reference, starting from the item of itemTypeName and id, into items
		/// or files, and returns them; null when the reference resolves to nothing. With
		/// forFeedOnly the requests select only identity fields; otherwise full items are fetched
		/// and file requests include file_type viewer data. Any exception, including a fault thrown
		/// by PerformPropertyRequest, becomes an ArgumentException whose text depends on
		/// forFeedOnly.
		/// </summary>
		internal static XmlNodeList GetItemsByReference(CallContext cContext, string reference, string itemTypeName, string id, bool forFeedOnly = true)
        {
            XmlDocument tempResult = Aras.Server.Core.XML.CreateNewXMLDocument();
            Aras.Server.Core.CCProxy.MakeBordersInternal(tempResult);
            XmlDocument tmpDom = Aras.Server.Core.XML.CreateNewXMLDocument();
            string xPath = "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item";
            // Slots: {0} type, {1} id, {2} extra attributes such as select, {3} inner content.
            string mainItemTemplate = "<Item type='{0}' id='{1}' {2} action='get' >{3}</Item>";

            //Takes all markup Holders
            ReferenceType refType = DefineReferenceType(reference);
            string selectStatement = "classification, config_id, generation, keyed_name";

            try
            {
                switch (refType)
                {
                    case ReferenceType.ThisReference:
                        // A this reference fetches the item itself, with a select only in feed
                        // mode.
                        selectStatement = forFeedOnly ? "select='" + selectStatement + "'" : "";
                        mainItemTemplate = string.Format(CultureInfo.InvariantCulture, mainItemTemplate, itemTypeName, id, selectStatement, string.Empty);
                        break;

                    case ReferenceType.PropertyReferene:
                        // Fetches the item reading the referenced property, lower-cased, then
                        // builds a request for the item that property points to.
                        selectStatement = forFeedOnly ? "select='" + selectStatement + ", " + reference.ToLowerInvariant() + "'" : "";
                        mainItemTemplate = PerformPropertyRequest(cContext, tmpDom, tempResult, xPath, string.Format(CultureInfo.InvariantCulture, mainItemTemplate, itemTypeName, id, selectStatement, string.Empty), mainItemTemplate, reference.ToLowerInvariant(), forFeedOnly);
                        break;

                    case ReferenceType.RelationshipsReference:
                        string request = "";
                        // Example: reference A/B(related_id) gives prop related_id and the chain
                        // A, B.
                        string prop = Regex.Match(reference, @"\(.*\)").Value;
                        reference = reference.Replace(prop, "");
                        prop = Regex.Replace(prop, @"[\(\)]", "").ToLowerInvariant();

                        // Each relationship type is nested as the source of the next. For A, B the
                        // request is a B whose source_id is an A, whose source_id is the starting
                        // item; prop is then read from each B.
                        var itemTypes = reference.Split(Convert.ToChar("/"));
                        for (int i = 0; i <= itemTypes.Count() - 1; i++)
                        {
                            if (string.IsNullOrEmpty(request))
                            {
                                request = string.Format(CultureInfo.InvariantCulture, "<Item type='{0}' action='get'><source_id>{1}</source_id></Item>", itemTypes[i], string.Format(CultureInfo.InvariantCulture, mainItemTemplate, itemTypeName, id, string.Empty, string.Empty));
                            }
                            else
                            {
                                request = string.Format(CultureInfo.InvariantCulture, "<Item type='{0}' action='get'><source_id>{1}</source_id></Item>", itemTypes[i], request);
                            }
                        }

                        mainItemTemplate = PerformPropertyRequest(cContext, tmpDom, tempResult, xPath, request, mainItemTemplate, prop, forFeedOnly);
                        break;
                }
                
                //to avoid fail of  xml formatting in the returned request
                if (!string.IsNullOrEmpty(mainItemTemplate))
                {
                    // PerformPropertyRequest may return several Item elements joined together, so
                    // they are wrapped in one AML root.
                    tmpDom.LoadXml("<AML>" + mainItemTemplate + "</AML>");
                    cContext.Utilities.ApplyAML(tmpDom, tempResult);
                    return tempResult.SelectNodes(xPath);
                }
            }
            catch
            {
                throw new System.ArgumentException(InnovatorServerContext.Current.CCO.ErrorLookup.Lookup(!forFeedOnly ? "SSVC_NotAllFilesCollected" : "SSVC_NotAllItemsAggregated"));
            }

            // Reached when a property or relationship chain yields no target items.
            return null;
        }

        /// <summary>
        /// Runs itemForReq and reads the prop element of each returned item as a reference. The
        /// type comes from its type attribute and the id from its text, or both from a nested Item
        /// when the property came back expanded. The result is one get request per reference, built
        /// with mainItemTemplate and concatenated. In feed mode each request selects the target's
        /// item-typed properties plus classification, generation and keyed_name; otherwise it asks
        /// for file_type with the SSVC viewer relationship.
        /// </summary>
        private static string PerformPropertyRequest(CallContext cContext, XmlDocument request, XmlDocument tempDom, string xPath, string itemForReq, string mainItemTemplate, string prop, bool forFeedOnly = true)
        {

            request.LoadXml(itemForReq);
            cContext.GetItem.GetItemInternal(request, tempDom);
            string removedNodes = string.Empty;
            // A zero fault means nothing was found and yields an empty string; any other fault
            // throws.
            if (!Aras.Server.Core.XML.HasZeroFault(tempDom))
            {
                if (Aras.Server.Core.XML.HasAnyFault(tempDom))
                {
                    throw new Exception(Aras.Server.Core.XML.GetFaultStringInternal(tempDom));
                }

                XmlNodeList items = tempDom.SelectNodes(xPath);

                XmlElement propItem;

                foreach (XmlNode item in items)
                {
                    propItem = (XmlElement)item.SelectSingleNode(prop);
                    // Empty or missing properties are skipped rather than producing a request.
                    if ((propItem != null) && (!propItem.IsEmpty))
                    {
                        string type = propItem.Attributes["type"].Value;
                        string itemId = propItem.InnerText;
                        var node = propItem.SelectSingleNode("Item");
                        if (node != null)
                        {
                            type = node.Attributes["type"].Value;
                            itemId = node.Attributes["id"].Value;
                        }
                        string undefinedProps = string.Empty;

                        if (forFeedOnly)
                        {
                            // Item-typed properties come from the cached type definition; when
                            // there are none, the request has no select attribute.
                            var itemTypeInfo = (cContext.Cache.GetItemTypeFromCache(CriteriaType.Name, type));
                            var propsList = itemTypeInfo.GetProperties(cContext.Cache);

                            for (var i = 0; i < propsList.Count; i++)
                            {
                                if (propsList[i].Data_type == InnovatorDataType.item_)
                                {
                                    if (string.IsNullOrEmpty(undefinedProps))
                                        undefinedProps = propsList[i].Name;
                                    else
                                        undefinedProps = undefinedProps + ", " + propsList[i].Name;
                                }
                            }
                            if (!string.IsNullOrEmpty(undefinedProps))
                                undefinedProps = "select='" + undefinedProps + ", classification, generation, keyed_name'";
                            removedNodes = removedNodes + string.Format(CultureInfo.InvariantCulture, mainItemTemplate, type, itemId, undefinedProps, string.Empty);
                        }
                        else
                        {
                            const string reqFileType =
                                "\t\t<file_type>"+
                                "\t\t\t<Item type=\"FileType\" action=\"get\" select=\"id\">"+
                                "\t\t\t\t<Relationships>"+
                                "\t\t\t\t\t<Item type=\"View With\" action=\"get\" select=\"related_id(viewer_url)\" where=\"application='SSVC'\" />"+
                                "\t\t\t\t</Relationships>"+
                                "\t\t\t</Item>"+
                                "\t\t</file_type>";
                            removedNodes = removedNodes + string.Format(CultureInfo.InvariantCulture, mainItemTemplate, type, itemId, undefinedProps, reqFileType);
                        }
                    }
                }
            }
            return removedNodes;
        }

		/// <summary>
		/// The string this, whole and ignoring case, selects the item itself. Anything containing a
		/// parenthesised part is a relationship chain, and everything else names a property.
		/// Example: This gives ThisReference, A/B(related_id) gives RelationshipsReference,
		/// owned_by_id gives PropertyReferene.
		/// </summary>
		private static ReferenceType DefineReferenceType(string reference) 
		{
			Regex regex = new Regex(@"^(?i)this(?-i)$");
			if (regex.IsMatch(reference))
			{
				return ReferenceType.ThisReference;
			}
			regex = new Regex(@"\(.*\)");
			if (regex.IsMatch(reference))
			{
				return ReferenceType.RelationshipsReference;
			}
			return ReferenceType.PropertyReferene;
		}
		
		/// <summary>
		/// Rewrites an incoming SecureMessage get before it runs. Any id or idlist becomes an id
		/// in-condition, and a second id in-condition adds a SQL subquery. It keeps messages whose
		/// target item, joined to SSVCItems by type and id, passes GetDiscoverPermissions for
		/// can_get with the query's bound parameters. It then adds disabled_by_id to a select
		/// asking for comments, keeps only SecureMessageFlaggedBy relationship requests, and adds
		/// relationship requests for the message's classification.
		/// </summary>
		internal void SecureMessageOnBeforeGet(XmlDocument inDom)
		{
			SecureMessageOnBeforeGetHelper(inDom, "(SELECT sm_withpermissions.ID FROM innovator.[SECUREMESSAGE] sm_withpermissions INNER JOIN innovator.SSVCItems ssvcitems ON ssvcitems.itemtype = sm_withpermissions.ITEM_TYPE_ID AND ssvcitems.ID = sm_withpermissions.ITEM_ID where [SecureMessage].ID = sm_withpermissions.ID AND sm_withpermissions.ITEM_CONFIG_ID in (SELECT TOP 1 items.config_id FROM innovator.SSVCItems items WHERE items.config_id = sm_withpermissions.ITEM_CONFIG_ID and (SELECT p FROM innovator.[GetDiscoverPermissions]('can_get', items.permission_id, items.created_by_id, items.managed_by_id, items.owned_by_id, items.team_id, @$t_iden_list_2, @$t_ip_addr_3, @$t_cur_user_id_4,@$Crtr, @$Mngr, @$Ownr) as gdp WHERE gdp.p > 1) >= 1))");
			XmlElement itemElement = CallContext.XML.GetNotNullRequestItem(inDom);
			var selectAttribute = itemElement.GetAttribute("select");
			// Whenever comments are read, disabled_by_id comes along, so erased messages can be
			// recognised.
			if (string.IsNullOrEmpty(selectAttribute) == false && selectAttribute.Contains("comments") && !selectAttribute.Contains("disabled_by_id"))
			{
				itemElement.SetAttribute("select", selectAttribute + ", disabled_by_id");
			}

			bool needFlaggedBy = true;

			// Relationships under the request's Item; when absent, a new element is created and
			// appended below.
			XmlElement relationships = (XmlElement)inDom.SelectSingleNode("Item/Relationships");
				
			if (relationships == null)
			{
				relationships = inDom.CreateElement("Relationships");
			}
			else
			{
				//We should select items with "SecureMessageFlaggedBy" relationship only
				XmlNodeList itemsNodeList = relationships.SelectNodes("Item");
				foreach(XmlNode itemNode in itemsNodeList)
				{
					// Every other requested relationship type is removed; a FlaggedBy request
					// already present is kept and prevents the default one being added.
					if (((XmlElement)itemNode).GetAttribute("type") != "SecureMessageFlaggedBy")
					{
						relationships.RemoveChild(itemNode);
					}	
					else
					{
						needFlaggedBy = false;
					}
				}
			}	
			
			string classification = this.CallContext.XML.GetItemProperty(inDom, "classification");
			// Markup, Audio and Video relationship requests are added only for an unclassified
			// request or the matching classification; Audio and Video select just source_id and
			// media_file.
			CreateAndAppendNode(inDom, new Dictionary<string, string> { { "type", "SecureMessageMarkup" }, { "action", "get" } }, (string.IsNullOrEmpty(classification) || classification == "Markup"), relationships);
			CreateAndAppendNode(inDom, new Dictionary<string, string> { {"type", "SecureMessageAudio"}, {"action", "get"}, {"select", "source_id,media_file"}}, (string.IsNullOrEmpty(classification) || classification == "Audio"), relationships);
			CreateAndAppendNode(inDom, new Dictionary<string, string> { {"type", "SecureMessageVideo" }, {"action", "get" }, {"select", "source_id,media_file"}}, (string.IsNullOrEmpty(classification) || classification == "Video"), relationships);
			CreateAndAppendNode(inDom, new Dictionary<string, string> { { "type", "SecureMessageFlaggedBy" }, { "action", "get" }, { "select", "flagged_by_id" } }, needFlaggedBy, relationships);

			// Appends a deep copy of the relationships element to the request item.
			inDom.DocumentElement.AppendChild(inDom.ImportNode(relationships, true));
		}

		/// <summary>
		/// Same id rewrite as SecureMessageOnBeforeGet, but the subquery checks the markup holder
		/// item of SecureMessageMarkup rows, and no relationships are changed.
		/// </summary>
		internal static void SecureMessageMarkupOnBeforeGet(XmlDocument inDom)
		{
			SecureMessageOnBeforeGetHelper(inDom, "(SELECT smm_withpermissions.ID FROM innovator.[SECUREMESSAGEMARKUP] smm_withpermissions INNER JOIN innovator.SSVCItems ssvcitems ON ssvcitems.itemtype = smm_withpermissions.MARKUP_HOLDER_TYPE_ID AND ssvcitems.ID = smm_withpermissions.MARKUP_HOLDER_ID where [SECUREMESSAGEMARKUP].ID = smm_withpermissions.ID AND smm_withpermissions.MARKUP_HOLDER_CONFIG_ID in (Select top 1 items.config_id from innovator.SSVCItems items where items.config_id = smm_withpermissions.MARKUP_HOLDER_CONFIG_ID and (SELECT p FROM innovator.[GetDiscoverPermissions]('can_get', items.permission_id, items.created_by_id, items.managed_by_id, items.owned_by_id, items.team_id, @$t_iden_list_2, @$t_ip_addr_3, @$t_cur_user_id_4,@$Crtr, @$Mngr, @$Ownr) as gdp WHERE gdp.p > 1) >= 1))");
		}

		/// <summary>
		/// Moves a caller's id or idlist into an id element with condition in, idlist taking
		/// precedence when both are set. It then adds a second id element holding sqlSelect, and
		/// both elements are appended to the document element.
		/// </summary>
		private static void SecureMessageOnBeforeGetHelper(XmlDocument inDom, string sqlSelect)
		{
			string idFromItem = string.Empty;
			ClearItem(inDom, "id", ref idFromItem);
			ClearItem(inDom, "idlist", ref idFromItem);

			if (!string.IsNullOrEmpty(idFromItem))
			{
				CreateAndAppendNode(inDom, new Dictionary<string, string> { { "condition", "in" } }, idFromItem);
			}

			CreateAndAppendNode(inDom, new Dictionary<string, string> { { "condition", "in" } }, sqlSelect);
		}

		/// <summary>
		/// Creates an id element with the given attributes and value, and appends it to the request
		/// item.
		/// </summary>
		private static void CreateAndAppendNode(XmlDocument inDom, Dictionary<string, string> attributes, string value)
		{
			XmlElement node = CreateNewNode(inDom, "id", attributes);
			node.InnerText = value;
			inDom.DocumentElement.AppendChild(inDom.ImportNode(node, true));
		}

		/// <summary>
		/// Appends an Item element with the given attributes to destNode only when isRequired is
		/// true.
		/// </summary>
		private static void CreateAndAppendNode(XmlDocument inDom, Dictionary<string, string> attributes, bool isRequired, XmlElement destNode)
		{
			if (isRequired)
			{
				XmlElement node = CreateNewNode(inDom, "Item", attributes);
				destNode.AppendChild(node);
			}
		}

		private static XmlElement CreateNewNode(XmlDocument inDom, string name, Dictionary<string, string> attributes)
		{
			XmlElement node = inDom.CreateElement(name);
			foreach (var attribute in attributes)
			{
				node.SetAttribute(attribute.Key, attribute.Value);
			}
			return node;
		}

		/// <summary>
		/// Always removes the attribute. When it had a value, the value is kept in idFromItem and
		/// any id property element is removed, so the id is carried only by the in-condition added
		/// afterwards.
		/// </summary>
		private static void ClearItem(XmlDocument inDom, string attribute, ref string idFromItem)
		{
			if (!string.IsNullOrEmpty(inDom.DocumentElement.GetAttribute(attribute)))
			{
				idFromItem = inDom.DocumentElement.GetAttribute(attribute);
				Aras.Server.Core.XML.RemoveItemProperty(inDom.DocumentElement, "id");
			}
			inDom.DocumentElement.RemoveAttribute(attribute);
		}

		/// <summary>
		/// One placeholder parsed from a tooltip template. It holds the full text, the subject
		/// before the colon, the property, an optional XPath from parentheses, and the item the
		/// value is read from.
		/// </summary>
		private class Criteria
		{
			public string OriginalCriteria 
			{
				get;
				set;
			}
			public string Subject
			{
				get;
				set;
			}
			public string Property 
			{
				get;
				set;
			}
			public string XPath 
			{
				get;
				set;
			}
			public RequiredItem RequiredItem
			{
				get;
				set;
			}
			/// <summary>
			/// True when the property was written with @, meaning an XML attribute of the item
			/// rather than a property element.
			/// </summary>
			public bool IsAttribute;
			/// <summary>
			/// Set when no item, no fetched node or no id is available; the placeholder is then
			/// replaced by the SSVC_Unavailable text.
			/// </summary>
			public bool IsUnavailable;
		}

		/// <summary>
		/// A named id source for tooltip placeholders; Item caches the fetched node, so each source
		/// is queried at most once per template.
		/// </summary>
		private class RequiredItem
		{
			public string Name 
			{
				get;
				set;
			}
			public string Id 
			{
				get;
				set;
			}
			public XmlNode Item;
		}
		
		public string GetTooltipFromTooltipTemplate(string tooltipTemplate, Dictionary<string, string> requiredItemsIds, string itemTypeName)
		{
			Identity identity = null;
			bool isIdGranted = false;
			try
			{
				identity = Identity.GetByName("Super User");
				isIdGranted = Aras.Server.Security.Permissions.GrantIdentity(identity);

				Regex regex = new Regex(@"\${[\w|\w\s|\s\w|\w\s\w]+:@?[\w_]+(\(.*?\))?}", RegexOptions.None);

				if (regex.IsMatch(tooltipTemplate))
				{
					//We have a list of items, which we want to request from the database.
					List<Criteria> criteriaList = new List<Criteria>();
					// An id given as the text null, in any case, counts as missing, which makes
					// its placeholders unavailable.
					List<RequiredItem> requiredItems = requiredItemsIds.Select(item => new RequiredItem { Name = item.Key, Id = string.Compare(item.Value, "null", StringComparison.OrdinalIgnoreCase) != 0 ? item.Value : null }).ToList();

					foreach (object criteria in regex.Matches(tooltipTemplate))
					{
						Criteria criteriaListItem = new Criteria { OriginalCriteria = criteria.ToString() };
						// Example: ${File:filename} gives subject File and property filename;
						// ${Item:@id} gives property id marked as an attribute.
						string[] items = Regex.Replace(criteriaListItem.OriginalCriteria, @"[\{\}\$]","").Split(Convert.ToChar(":"));
						criteriaListItem.Subject = items[0];
						
						if (items[1].Contains("@"))
						{
							items[1] = items[1].Replace("@", "");
							criteriaListItem.IsAttribute = true;
						}

						regex = new Regex(@"\(.*\)");
						string _xPathAttr = "";
						string _propAttr = items[1];
						if (regex.IsMatch(items[1]))
						{
							_xPathAttr = regex.Match(items[1]).Value;
							_propAttr = _propAttr.Replace(_xPathAttr, "");
							// Strips the parentheses: a trailing (//b) becomes the XPath //b and
							// is removed from the property name.
							_xPathAttr = _xPathAttr.Substring(1, _xPathAttr.Length - 2);
						}
						criteriaListItem.XPath = _xPathAttr;
						criteriaListItem.Property = _propAttr;
						//Which id we want to request?
						RequiredItem item = requiredItems.FirstOrDefault(requiredItem => string.Compare(requiredItem.Name, criteriaListItem.Subject, StringComparison.OrdinalIgnoreCase) == 0);
						// A subject equal to the item's type name, ignoring case, falls back to
						// the Item entry; with itemTypeName Part, ${Part:name} reads the Item id.
						if (item == null && string.Compare(itemTypeName, criteriaListItem.Subject, StringComparison.OrdinalIgnoreCase) == 0)
						{
							item = requiredItems.FirstOrDefault(requiredItem => string.Compare(requiredItem.Name, "Item", StringComparison.OrdinalIgnoreCase) == 0);
						}
						if (item != null && item.Item == null)
						{
							// Fetched once per required item, then reused by later placeholders
							// with the same subject.
							item.Item = this.GetItemHelper(itemTypeName, item.Name, item.Id);
						}
						criteriaListItem.IsUnavailable = (item == null || item.Item == null) || string.IsNullOrEmpty(item.Id);
						criteriaListItem.RequiredItem = item;
						criteriaList.Add(criteriaListItem);
					}
				
					//If the item defined in the criteria exists and online (permissions) we will return the property defined in the criteria;
					foreach (Criteria criteria in criteriaList)
					{
						string _result;
						if (criteria.IsUnavailable)
						{
							_result = InnovatorServerContext.Current.CCO.ErrorLookup.Lookup("SSVC_Unavailable");
						}
						else
						{
							_result = !criteria.IsAttribute ? CallContext.XML.GetItemProperty(criteria.RequiredItem.Item, criteria.Property) : ((XmlElement)criteria.RequiredItem.Item).GetAttribute(criteria.Property);
							// filename values lose their extension, e.g. report.pdf becomes
							// report.
							if (string.Compare(criteria.Property, "filename", StringComparison.OrdinalIgnoreCase) == 0)
							{
								_result = Path.GetFileNameWithoutExtension(_result);
							}
								
							if (!string.IsNullOrEmpty(criteria.XPath))
							{
								XmlDocument _innResult = Aras.Server.Core.XML.CreateNewXMLDocument();
								// The value is parsed as XML inside a root element and the XPath's
								// inner text is used, or an empty string when nothing matches; a
								// value that is not well-formed XML throws.
								_innResult.LoadXml(string.Format(CultureInfo.InvariantCulture, "<root>{0}</root>", _result));
								XmlNode node = _innResult.SelectSingleNode(criteria.XPath);
								_result = node == null ? "" : node.InnerText;
							}
						}
						// string.Replace swaps every occurrence of this placeholder text, so
						// repeated placeholders resolve the same way.
						tooltipTemplate = tooltipTemplate.Replace(criteria.OriginalCriteria, _result);
					}
				}

				return tooltipTemplate;
			}
			finally
			{
				if (isIdGranted)
				{
					Aras.Server.Security.Permissions.RevokeIdentity(identity);
				}
			}
		}

		/// <summary>
		/// Fetches one item by id for a tooltip placeholder. The type is the placeholder name
		/// itself, except the name Item, which means the item's own type name. A missing type or
		/// id, a fault, or an InnovatorServerException gives null, so the placeholder shows as
		/// unavailable.
		/// </summary>
		private XmlNode GetItemHelper(string itemTypeName, string requiredItemName, string id)
		{
			//If the special property is defined as an '.Item' we should use the ItemType property value.
			//if the special property is defined, we should request the specified item property. We'll request the item's type and use it later.

			var resultItemType = string.Compare(requiredItemName, "Item", StringComparison.OrdinalIgnoreCase) != 0 ? requiredItemName : itemTypeName;

			//We should request the specified item in the criteria as long as the in criteria the 'Item' property is defined.
			if (!string.IsNullOrEmpty(resultItemType) && !string.IsNullOrEmpty(id))
			{
				string checkLockQuery;

				XmlDocument requestDom = Aras.Server.Core.XML.CreateNewXMLDocument();
				XmlDocument tempResult = Aras.Server.Core.XML.CreateNewXMLDocument();
				checkLockQuery = string.Format(CultureInfo.InvariantCulture, "<Item type='{0}' id='{1}' action='get' />", resultItemType, id);
				requestDom.LoadXml(checkLockQuery);
				try
				{
					this.CallContext.GetItem.GetItemInternal(requestDom, tempResult);
					if (!Aras.Server.Core.XML.HasAnyFault(tempResult))
					{
						return tempResult.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
					}
				}
				catch (InnovatorServerException)
				{
					return null;
				}
			}
			return null;
		}

    }
}
