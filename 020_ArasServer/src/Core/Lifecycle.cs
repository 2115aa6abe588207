/*
 * Changes the lifecycle state of items: it lists the transitions the current user may take from an
 * item's state, promotes items to a named state, and resets or assigns a default lifecycle.
 * Promotion reads each item's state and ownership columns, groups items by current state, and
 * matches each item to the first transition whose role admits the user. Pre-methods run for that
 * transition, then SetItemState, which both promotion and reset use. Post-methods and notification
 * emails are queued on the call's transaction. SetItemState writes the state columns in one
 * UPDATE, clears cached items, updates relationship behavior, and can start a workflow.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Text;
using System.Xml;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	/// <summary>
	/// Class that has all stuff related to work with life cycles.
	/// </summary>
	public class Lifecycle : CCProxy
	{
		/// <summary>
		/// Class containing data needed to make the promotion.
		/// </summary>
		private class TransitionInfo
		{
			/// <summary>
			/// Kept so AllowPromote can reach the team cache and the current user id.
			/// </summary>
			private readonly CallContext _cco;
			
			/// <summary>
			/// Primary key of the transition row; PromoteItem passes it to SetItemState and to the
			/// queued email.
			/// </summary>
			internal readonly string Id;
			/// <summary>
			/// Null when the transition row has no role, and then AllowPromote refuses every item.
			/// </summary>
			internal readonly IdentityInfo RoleInfo;
			/// <summary>
			/// Holds the to_state column, which is a state id, not a state name.
			/// </summary>
			internal readonly string ToState;
			/// <summary>
			/// Null when the transition has no pre_action.
			/// </summary>
			internal readonly CacheMethodInfo PreMethod;
			/// <summary>
			/// Null when the transition has no post_action.
			/// </summary>
			internal readonly CacheMethodInfo PostMethod;
			/// <summary>
			/// Filled by PromoteItem. A new TransitionInfo is built for each state group, so the
			/// list only ever holds ids from one group, and each id is added to at most one
			/// transition.
			/// </summary>
			internal readonly List<string> IdlistToPromoteByThisTransition = new List<string>();

			/// <summary>
			/// Taken once when the object is built, so identity changes later in the same call are
			/// not seen by AllowPromote.
			/// </summary>
			private readonly string[] _identityList;
			/// <summary>
			/// Ids of the built-in Creator, Manager and Owner identities. A role equal to one of
			/// them is resolved against the item's own created_by, managed_by or owned_by value.
			/// </summary>
			private readonly string _creatorId;
			private readonly string _managerId;
			private readonly string _ownerId;

			/// <summary>
			/// Initializes a new instance of the <see cref="TransitionInfo"/> class.
			/// </summary>
			/// <param name="callContext">The call context.</param>
			/// <param name="id">The id.</param>
			/// <param name="role">The role.</param>
			/// <param name="toState">To state.</param>
			/// <param name="preAction">The pre action.</param>
			/// <param name="postAction">The post action.</param>
			internal TransitionInfo(CallContext callContext, string id, string role, string toState, string preAction, string postAction)
			{
				// No input is checked here; callers pass row values that are empty strings when
				// the column was null.
				_cco = callContext;
				Id = id;
				ToState = toState;
				// Role and method lookups are skipped for empty values, which leaves the matching
				// fields null.
				if (!string.IsNullOrEmpty(role))
				{
					RoleInfo = callContext.Cache.GetIdentityInfoFromCache(CriteriaType.Id, role);
				}
				if (!string.IsNullOrEmpty(preAction))
				{
					PreMethod = callContext.Cache.GetMethodInfoFromCache(preAction);
				}
				if (!string.IsNullOrEmpty(postAction))
				{
					PostMethod = callContext.Cache.GetMethodInfoFromCache(postAction);
				}

				_creatorId = SysIdentities.Creator;
				_managerId = SysIdentities.Manager;
				_ownerId = SysIdentities.Owner;
				// Copied to an array so Array.IndexOf can test membership.
				_identityList = Security.Permissions.Current.CurrentUserIdentitiesList.ToArray();
			}

			/// <summary>
			/// Determines whether [is user in item role]
			/// Supports Team identities and Built-in identities.
			/// </summary>
			/// <param name="itemInfoToPromote">The item info to promote.</param>
			/// <returns></returns>
			internal bool AllowPromote(PromoteItemInfo itemInfoToPromote)
			{
				// A transition without a role can never be taken by anyone.
				if (RoleInfo == null) return false;

				string test_id = RoleInfo.Id;
				// Team roles are resolved through the item's team rather than through the user's
				// own identity list.
				if (RoleInfo.IsTeam)
				{
					// A role named exactly "Team" admits any team member, whatever that member's
					// team role is.
					bool is_team_role = string.Equals(RoleInfo.Name, "Team", StringComparison.Ordinal);
					// if item has no team
					if (string.IsNullOrEmpty(itemInfoToPromote.TeamId)) return false;
					// An item with no team, or a team with no members, is refused by the checks
					// around this call.
					var teamIdentities = _cco.Cache.GetTeamIdentitiesFromCache(itemInfoToPromote.TeamId);
					// if team of the item is empty
					if (teamIdentities.Count == 0) return false;

					// Each team member entry passes only if its identity is one the user holds and
					// its team role equals the transition's role (or the role is "Team"). For
					// example, a user holding identity X passes when the team lists X with this
					// role id.
					for (int hint_j = 0; hint_j <= teamIdentities.Count - 1; hint_j++)
					{
						var teamIdentity = teamIdentities[hint_j];
						if (Array.IndexOf(_identityList, teamIdentity.Related_id) != -1)
						{
							if ((string.Equals(teamIdentity.Team_role, test_id, StringComparison.Ordinal)) || 
								is_team_role)
							{
								return true;
							}
						}

					}
				}
				else
				{
					// The plain case: the user holds the role identity directly.
					if (Array.IndexOf(_identityList, test_id) != -1) return true;
					// Creator is compared against the user id itself, not against the user's
					// identities.
					if (string.Equals(test_id, _creatorId, StringComparison.Ordinal) && string.Equals(itemInfoToPromote.CreatedById, _cco.Variables.GetUserID(), StringComparison.Ordinal)) return true;
					// Manager and Owner pass when the item's managed_by or owned_by identity is
					// one the user holds.
					if (string.Equals(test_id, _managerId, StringComparison.Ordinal) && (Array.IndexOf(_identityList, itemInfoToPromote.ManagedById) != -1)) return true;
					if (string.Equals(test_id, _ownerId, StringComparison.Ordinal) && (Array.IndexOf(_identityList, itemInfoToPromote.OwnedById) != -1)) return true;
				}
				// Team members that did not match, and non-team roles with no match, end here.
				return false;
			}
		}

		/// <summary>
		/// Class containing parameters that are necessary to promote the item.
		/// </summary>
		private class PromoteItemInfo
		{
			/// <summary>
			/// Raw column values of the item, read by GetItemsToPromoteInfo and checked by
			/// TransitionInfo.AllowPromote.
			/// </summary>
			internal readonly string CreatedById;
			internal readonly string ManagedById;
			internal readonly string OwnedById;
			/// <summary>
			/// Always a non-empty state id, because GetItemsToPromoteInfo throws before building an
			/// info without one.
			/// </summary>
			internal readonly string CurrentStateId;
			internal readonly string TeamId;

			/// <summary>
			/// Initializes a new instance of the <see cref="PromoteItemInfo"/> class.
			/// </summary>
			/// <param name="created_by_id">The item created_by_id.</param>
			/// <param name="managed_by_id">The item managed_by_id.</param>
			/// <param name="owned_by_id">The item owned_by_id.</param>
			/// <param name="team_id">The item team_id.</param>
			/// <param name="current_state_id">The item current_state_id.</param>
			internal PromoteItemInfo(string created_by_id, string managed_by_id, string owned_by_id, string team_id, string current_state_id)
			{
				// Plain copy of the columns; no validation happens here.
				CurrentStateId = current_state_id;
				CreatedById = created_by_id;
				ManagedById = managed_by_id;
				OwnedById = owned_by_id;
				TeamId = team_id;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="Lifecycle"/> class.
		/// </summary>
		/// <param name="callContext">The call context.</param>
		internal Lifecycle(CallContext callContext)
			: base(callContext)
		{
		}

		/// <summary>
		/// Sends back a result &lsquo;AML&rsquo; containing all possible life cycle transition that the current item for the current user.
		/// </summary>
		/// <param name="inDom">In document.</param>
		/// <param name="outDom">Out document.</param>
		public void GetItemNextStates(XmlDocument inDom, XmlDocument outDom)
		{
			// doesn't expect that inDom and outDom is null
			// because it is proxy method that has always called from another place

			var xml = CCO.XML;
			// The request must carry an item node and a non-empty id, or these helpers fail.
			XmlElement queryNode = xml.GetNotNullRequestItem(inDom);

			ItemTypeInfo itemTypeDef = this.CCO.Cache.GetItemTypeFromCache(queryNode);
			string itemId = xml.GetNotEmptyId(queryNode);

			// outDom is prepared before any early return, so every return path below leaves it in
			// that prepared form.
			MakeBordersInternal(outDom);

			PromoteItemInfo itemInfo;
			Lifecycle.PromoteItemInfo _tmp_itm_info2;
			// A locked item and an item without a current state both end the call with no
			// transitions listed, instead of an error.
			try
			{
				_tmp_itm_info2 = GetItemsToPromoteInfo(itemTypeDef, itemId);
			}
			catch (CurrentStateIsNullException)
			{
				//if Item has no life cycle then there's nothing to do
				return;
			}
			catch (ItemIsLockedException)
			{
				return;
			}
			itemInfo = _tmp_itm_info2;

			// Passing a null target name returns every transition leaving the item's current
			// state.
			TransitionInfo[] transitionsInfo = GetTransitionsFromTo(CCO.Cache.GetLCSFromCache_New(itemInfo.CurrentStateId), null);

			// Only transitions whose role admits the current user for this item are kept.
			var transIds = new List<string>(transitionsInfo.Length);
			for (int i = 0; i <= transitionsInfo.Length - 1; i++)
			{
				TransitionInfo transInfo = transitionsInfo[i];
				if (transInfo.AllowPromote(itemInfo))
				{
					transIds.Add(transInfo.Id);
				}
			}

			// With nothing allowed, outDom stays as prepared above.
			if (transIds.Count == 0)
			{
				return;
			}

			var _item = CCO.GetItem;
			var _cache = CCO.Cache;
			// The allowed transitions are loaded as Life Cycle Transition items with their comment
			// flag and target state into outDom.
			var itt = _cache.GetItemTypeFromCache(CriteriaType.Name, "Life Cycle Transition");

			_item.FillItem(itt, transIds, "id,get_comment,to_state(id,name,label,keyed_name)", null, null, null, null, outDom);
		}

		/// <summary>
		/// Single-id form: builds an id criteria, runs the batch query, and returns the value of
		/// the first dictionary entry.
		/// </summary>
		private PromoteItemInfo GetItemsToPromoteInfo(ItemTypeInfo itemType, string id)
		{
			var _tmp = GetItemsToPromoteInfo(itemType, new ItemCriteria(CCO.ErrorLookup, "[ID]", new string[] { id }));
			IEnumerator<KeyValuePair<string, PromoteItemInfo>> _tmp_emr = _tmp.GetEnumerator();
			_tmp_emr.MoveNext();
			return _tmp_emr.Current.Value;
		}
		/// <summary>
		/// Reads the columns that promotion needs for every item matched by the criteria and
		/// returns them keyed by item id. One locked item, or one without a current state, throws
		/// and aborts the whole batch.
		/// </summary>
		private Dictionary<string, PromoteItemInfo> GetItemsToPromoteInfo(ItemTypeInfo itemType, ItemCriteria criteria)
		{
			InnovatorDataSet ids = DB.GetItemInfoFromDatabase
				(
				InnDatabase,
				CCO.ErrorLookup,
				itemType, 
				new string[] {"id", "current_state", "locked_by_id", "managed_by_id", "created_by_id", "owned_by_id", "team_id" },
				criteria
				);
			var itemTypeName = itemType.Name;
			// Sized from the row count; a repeated id would overwrite its earlier entry.
			Dictionary<string, PromoteItemInfo> result = new Dictionary<string, PromoteItemInfo>(ids.RowsNumber);
			while (!ids.Eof)
			{
				string itm_id = Conversions.ToString(ids["id"]);
				// Any lock blocks promotion, whoever holds it.
				if (!ids.IsNull("locked_by_id"))
				{
					throw ItemIsLockedException.Create(CCO.ErrorLookup, new FailedItemDetails(itemTypeName, CriteriaType.Id, itm_id));
				}
				// An empty current_state means the item has no lifecycle, and the
				// CurrentStateIsNullException is raised through the factory.
				string current_state_id = Conversions.ToString(ids["current_state", null]);
				if (string.IsNullOrEmpty(current_state_id))
				{
					throw ServerExceptionFactory.Create
						(
						CCO.ErrorLookup,
						typeof(CurrentStateIsNullException),
						new FailedItemDetails(itemTypeName, criteria),
						CCO.GetItem
						);
				}
				result[itm_id] = new PromoteItemInfo
					(
					Conversions.ToString(ids["created_by_id", null]),
					Conversions.ToString(ids["managed_by_id", null]),
					Conversions.ToString(ids["owned_by_id", null]),
					Conversions.ToString(ids["team_id", null]),
					current_state_id
					);
				// The data set is advanced by hand; leaving out this call would loop forever on
				// the first row.
				ids.MoveNext();
			}
			return result;
		}

		/// <summary>
		/// Promotes the item to state.
		/// </summary>
		/// <param name="type">Item type that should be promoted.</param>
		/// <param name="id">Id of the item that should be promoted.</param>
		/// <param name="toState">To state.</param>
		/// <param name="comments">The comments.</param>
		internal void PromoteItem(string type, string id, string toState, string comments)
		{
			// Wraps a single id in an array and uses the id-list overload.
			this.PromoteItem(type, new string[] { id }, toState, comments);
		}
		/// <summary>
		/// Promotes the item to state.
		/// </summary>
		/// <param name="type">Item type that should be promoted.</param>
		/// <param name="idlist">Id list of the items that should be promoted.</param>
		/// <param name="toState">To state.</param>
		/// <param name="comments">The comments.</param>
		internal void PromoteItem(string type, string[] idlist, string toState, string comments)
		{
			// Resolves the item type by name and builds an id criteria, then runs the shared
			// promotion logic.
			PromoteItem(CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, type), new ItemCriteria(CCO.ErrorLookup, "[ID]", idlist), toState, comments);
		}
		/// <summary>
		/// The internal function containing main logic of the method.
		/// </summary>
		/// <param name="itemType">Initial type of the item that should be promoted.</param>
		/// <param name="itemCriteria">Criteria to filter items that should be promoted.</param>
		/// <param name="toState">To state.</param>
		/// <param name="comments">The comments.</param>
		private void PromoteItem(ItemTypeInfo itemType, ItemCriteria itemCriteria, string toState, string comments)
		{
			#region Check input params
			// The target state name is required, because transitions are matched by the name of
			// their to-state.
			if (string.IsNullOrEmpty(toState))
			{
				throw new ArgumentNullException("toState", CCO.ErrorLookup.Lookup("PromoteItem_TargetStateNameNotFound"));
			}

			// Empty comments fall back to the target state name for the history entry.
			if (string.IsNullOrEmpty(comments))
			{
				comments = toState;
			}
			#endregion

			string itemTypeName = itemType.Name;

			// Used only to carry the error when some item has no usable transition.
			XmlDocument promotionFaultsInfo = XML.CreateNewXMLDocument();

			//get all idlist what which will be promoted
			Dictionary<string, PromoteItemInfo> idlist2ItemInfo = GetItemsToPromoteInfo(itemType, itemCriteria);

			//this dictionary will be contained list idlists grouped by current state
			Dictionary<string, List<string>> currState2IdlistDict = new Dictionary<string, List<string>>();
			// Items are grouped by current state so transitions are queried once per state. For
			// example, three items where two are in state A and one in state B give two groups and
			// two transition queries.
			foreach (var pair in idlist2ItemInfo)
			{
				string itemCurStateId = pair.Value.CurrentStateId;
				//in dictionary curr state in the key
				Utilities.AddValueToListDictionary(currState2IdlistDict, itemCurStateId, pair.Key);
			}

			// Every item found is recorded in history before any state change, including items a
			// later group may fail on.
			string[] promotedIds = System.Linq.Enumerable.ToArray(idlist2ItemInfo.Keys);
			CCO.History.BeforeAction(HistorableActions.Promote, itemType, promotedIds);

			//go thru current lifecycle states
			//for any of them go thru idlists from currState2IdlistDict
			foreach (var _currState2idlist in currState2IdlistDict)
			{
				string currStateId = _currState2idlist.Key;
				// The state's SourceID is its lifecycle map, which GetTransitionsFromTo uses to
				// limit transitions to that map.
				LCSInfo currentStateInfo = CCO.Cache.GetLCSFromCache_New(currStateId);

				//create dict promotion param name - TransitionInfo
				//for each combination of lifecycle state and promotion param
				TransitionInfo[] transitionsInfo = GetTransitionsFromTo(currentStateInfo, toState);

				//go thru idlist that dont yet have transition it will be promoted by
				for (int ind_id = 0; ind_id <= _currState2idlist.Value.Count - 1; ind_id++)
				{
					// Each item takes the first transition, in query row order, whose role admits
					// the user for that item.
					string curr_id = _currState2idlist.Value[ind_id]; string transition_id = null;
					//check for ALL transitions found for given state&params if it is possible to promote this id
					for (int i = 0; i <= transitionsInfo.Length - 1; i++)
					{
						TransitionInfo transition_info = transitionsInfo[i];
						if (transition_info.AllowPromote(idlist2ItemInfo[curr_id]))
						{
							transition_id = transition_info.Id;
							transition_info.IdlistToPromoteByThisTransition.Add(curr_id);
							break;
						}
					}
					// One item without an allowed transition stops the whole promotion. Groups
					// handled in earlier passes of the outer loop have already been through
					// SetItemState by then.
					if (transition_id == null)
					{

						XML.SetErrorMessage
							(
								promotionFaultsInfo,
								FaultCodes.Aras_GeneralServerFault,
								CCO.ErrorLookup.Lookup("PromoteItem_InternalErrorTransitionNotFound", itemTypeName, currentStateInfo.Keyed_Name, toState),
								"LifeCycle: PromoteItem: Transition to promote " + itemTypeName + " from " + currentStateInfo.Keyed_Name +
								" to " + toState + " not found"
							);
						throw new InnovatorServerException(promotionFaultsInfo);
					}
				}
				#region Pre/Post actions
				//new_promote section
				for (int i = 0; i <= transitionsInfo.Length - 1; i++)
				{
					TransitionInfo transition_info = transitionsInfo[i];
					List<string> trans_idlist = transition_info.IdlistToPromoteByThisTransition;
					if (trans_idlist.Count > 0)
					{
						string transitionId = transition_info.Id;
						string newStateId = transition_info.ToState;

						// The template dereferences RoleInfo, which is non-null here: AllowPromote
						// refuses every item when RoleInfo is null, so a transition with items
						// always has a role.
						if (transition_info.PreMethod != null || transition_info.PostMethod != null)
						{
							// The XML gives the methods the transition id, the from-state keyed
							// name and id, the requested target name with the target state id, and
							// the role keyed name and id.
							string transitionTemplate = string.Format
								(
								System.Globalization.CultureInfo.InvariantCulture,
								"<transition>" +
									"\t<Item type='Life Cycle Transition' id='{0}'>" +
										"\t\t<from_state keyed_name='{1}' type='Life Cycle State'>{2}</from_state>" +
										"\t\t<to_state keyed_name='{3}' type='Life Cycle State'>{4}</to_state>" +
										"\t\t<role keyed_name='{5}' type='Identity'>{6}</role>" +
									"\t</Item>" +
								"</transition>"
								, transitionId,
								currentStateInfo.Keyed_Name, currStateId, toState, transition_info.ToState, transition_info.RoleInfo.KeyedName, transition_info.RoleInfo.Id);

							// Pre-methods run before the state write, so a failing pre-method
							// throws and leaves these items unpromoted. Post-methods are only
							// queued after the write.
							PromoteItem_PreAndPostMethods(itemType, transition_info.PreMethod, true, trans_idlist, transitionTemplate, transitionId, newStateId);
							//Now doing real job - promotion itself
							SetItemState(itemType, trans_idlist, transitionId, newStateId, new SetItemStateInstructions());
							PromoteItem_PreAndPostMethods(itemType, transition_info.PostMethod, false, trans_idlist, transitionTemplate, transitionId, newStateId);
						}
						else
						{
							//Now doing real job - promotion itself
							SetItemState(itemType, trans_idlist, transitionId, newStateId, new SetItemStateInstructions());
						}
						// A promote email entry is queued per transition, listing that
						// transition's ids.
						CCO.Transaction.TransactionAddPromoteEmailInternal(newStateId, transitionId, "<Item type='" + itemTypeName + "' idlist='" + string.Join(",", trans_idlist.ToArray()) + "' />");
					}
				}
				#endregion
			}

			// History is closed once for all items, with the comments given to the promotion.
			CCO.History.AfterAction(HistorableActions.Promote, itemType, promotedIds, new History.PromoteParams(comments));
		}

		/// <summary>
		/// This method promotes a single item in all places where outDom is considered, using this logic:
		/// - In the case of multiple errors, you get the first one, no more than one is returned
		/// - MaxRecessionLevel is disregarded
		/// - Return is only as deep as the original element
		/// </summary>
		/// <param name="inDom">Document containing an Item element</param>
		/// <param name="outDom">XML item being returned containing new state</param>
		public void PromoteItem(XmlDocument inDom, XmlDocument outDom)
		{
			#region Check input params
			// This public entry point checks its documents, unlike GetItemNextStates.
			if (inDom == null)
			{
				throw new ArgumentNullException("inDom");
			}
			if (outDom == null)
			{
				throw new ArgumentNullException("outDom");
			}
			#endregion
			// Cleared first, so outDom holds only the error or the final response.
			outDom.RemoveAll();

			XmlElement itemNode = CCO.XML.GetNotNullRequestItem(inDom);
			ItemTypeInfo itemTypeDef = this.CCO.Cache.GetItemTypeFromCache(itemNode);
			// The criteria is built from the request item node, which lets one request promote the
			// items it selects.
			var criteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", itemNode);
			string toState = XML.GetNodeElement(itemNode, "state");

			// A missing state is reported as a fault in outDom rather than thrown, unlike the
			// internal overload.
			if (string.IsNullOrEmpty(toState))
			{
				XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("PromoteItem_TargetStateNameNotFound"), "LifeCycle: PromoteItem: GetItemProperty of state returned an empty String.");

				return;
			}

			string comments = XML.GetNodeElement(itemNode, "comments");

			// Only a missing comments element falls back here; an empty one is replaced by the
			// inner PromoteItem.
			if (comments == null)
			{
				comments = toState;
			}

			// Errors from the promotion itself are thrown, not written into outDom.
			this.PromoteItem(itemTypeDef, criteria, toState, comments);

			CCO.XML.MakeResponseMessage(outDom, "Ok.");
		}

		/// <summary>
		/// Call method that passed as parameter.
		/// </summary>
		/// <param name="itemType">Initial item type.</param>
		/// <param name="methodInfo">Method to call.</param>
		/// <param name="isPreMethod">Is pre or post method?</param>
		/// <param name="idlist">List of the ids of items that should be checked.</param>
		/// <param name="transitionTemplate">The transition template.</param>
		/// <param name="transitionId">The transition id.</param>
		/// <param name="toStateId">To state id.</param>
		private void PromoteItem_PreAndPostMethods(ItemTypeInfo itemType, CacheMethodInfo methodInfo, bool isPreMethod, IList<string> idlist, string transitionTemplate, string transitionId, string toStateId)
		{
			// A transition without this kind of method needs no item fetch at all.
			if (methodInfo == null)
			{
				return;
			}

			// The items are fetched in full so each method gets its whole item XML.
			XmlDocument getItemDoc = CCO.GetItem.GetItem(itemType, idlist, null, null, null, null);
			if (XML.HasAnyFault(getItemDoc))
			{
				throw new InnovatorServerException(getItemDoc);
			}

			// Maps each id to its item node; an id the fetch did not return makes the dictionary
			// indexer below throw.
			Dictionary<string, XmlNode> id2Item = Utilities.OrderResult(itemType, idlist, getItemDoc);
			// The same request and result documents are reused for each item; the request is
			// emptied before each use.
			XmlDocument applyMethodRequest = CreateXMLDocument();
			XmlDocument applyMethodResult = CreateXMLDocument();

			for (int i = 0; i <= idlist.Count - 1; i++)
			{
				XmlElement singleItemDoc = (XmlElement)id2Item[idlist[i]];

				System.Xml.XPath.XPathNavigator singleItemNav = singleItemDoc.CreateNavigator();
				// The transition XML is added as a child of the fetched item, so the method can
				// read which transition is running.
				singleItemNav.AppendChild(transitionTemplate);

				// Pre-methods run now, one item at a time, and the first fault aborts the
				// promotion by throwing.
				if (isPreMethod)
				{
					// The action attribute names the method that ApplyMethodInternal runs on the
					// copied item.
					singleItemDoc.SetAttribute("action", methodInfo.Name);
					applyMethodRequest.RemoveAll();
					applyMethodRequest.AppendChild(applyMethodRequest.ImportNode(singleItemDoc, true));
					CCO.ApplyItem.ApplyMethodInternal(applyMethodRequest, applyMethodResult);
					if (XML.HasAnyFault(applyMethodResult))
					{
						throw new InnovatorServerException(applyMethodResult);
					}
				}
				else
				{
					// Post-methods are only queued with the target state and transition id on the
					// transaction, to run later.
					CCO.Transaction.TransactionAddPostMethod(singleItemDoc, methodInfo.Name, toStateId, transitionId);
				}
			}
		}


		/// <summary>
		/// Lookup transition list between two states.
		/// </summary>
		/// <param name="currentStateInfo">State for which transitions will be returned.</param>
		/// <param name="toStateName">Destination state name.</param>
		/// <returns>
		/// Array containing transition info
		/// </returns>
		private TransitionInfo[] GetTransitionsFromTo(LCSInfo currentStateInfo, string toStateName)
		{
			// Transitions are looked up within the lifecycle map that owns the current state.
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@lc_map_id", InnovatorDataType.item_, currentStateInfo.SourceID);
			parameters.Add("@current_state_id", InnovatorDataType.item_, currentStateInfo.Id);

			string selectCommandSQL =
@"SELECT [ID], 
       [PRE_ACTION], 
       [POST_ACTION], 
       [TO_STATE], 
       [ROLE] 
FROM   " + InnDatabase.GetTableName("Life_Cycle_Transition") + @"
WHERE  [SOURCE_ID] = @lc_map_id 
       AND [FROM_STATE] = @current_state_id ";
			
			// With a target name, a subquery turns the name into the state id within the same map,
			// so a state with that name in another map cannot match.
			if (!string.IsNullOrEmpty(toStateName))
			{
				selectCommandSQL += @"
       AND [TO_STATE] = (SELECT [ID] 
                         FROM   " + InnDatabase.GetTableName("Life_Cycle_State") + @"
                         WHERE  [NAME] = @to_state_name 
                                AND [SOURCE_ID] = @lc_map_id) 
";
				parameters.Add("@to_state_name", InnovatorDataType.string_, toStateName);
			}

			InnovatorDataSet transitions = InnDatabase.ExecuteSelectCommand(selectCommandSQL, parameters);

			// One TransitionInfo per row, in the order the database returns them, which decides
			// which transition PromoteItem tries first.
			TransitionInfo[] resultInfo = new TransitionInfo[transitions.RowsNumber];
			for (int i = 0; i <= transitions.RowsNumber - 1; i++)
			{
				// Null columns become empty strings, which TransitionInfo treats as "no role" or
				// "no method".
				resultInfo[i] = new TransitionInfo(CCO,
					Conversions.ToString(transitions["id"]),
					Conversions.ToString(transitions["role", ""]),
					Conversions.ToString(transitions["to_state", ""]),
					Conversions.ToString(transitions["pre_action", ""]),
					Conversions.ToString(transitions["post_action", ""]));
				transitions.MoveNext();
			}

			return resultInfo;
		}

		/// <summary>
		/// This method will turn any db id items to NULL. If life cycle or life cycle state do not exist, will be turned to release.  This method follows same 
		/// logic as ResetLifeCycle except that user does not need to have root or admin id.
		/// </summary>
		/// <param name="inDom">Document containing an Item element</param>
		/// <param name="outDom">XML item being returned containing new state</param>
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId="0#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId="1#")]
		public void ResetLifecycle(ref XmlDocument inDom, ref XmlDocument outDom)
		{
			// Forwards to the reset path; the ref parameters are only read.
			this.ResetLifecycleInternal(inDom, outDom);
		}

		/// <summary>
		/// Sets a default lifecycle for an item that lacks one.  The lifecycle is chosen as a LifeCycleName or if specified, and item_number
		/// </summary>
		/// <param name="inDom">In document.</param>
		/// <param name="outDom">Out document.</param>
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId="1#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId="0#")]
		public void SetDefaultLifecycle(ref XmlDocument inDom, ref XmlDocument outDom)
		{
			// Forwards to the default-lifecycle path; the ref parameters are only read.
			this.SetDefaultLifecycleInternal(inDom, outDom);
		}

		/// <summary>
		/// Reset: moves each item to the start state of its current map, checks admin rights,
		/// writes history and returns the fetched items.
		/// </summary>
		internal void ResetLifecycleInternal(XmlDocument inDom, XmlDocument outDom)
		{
			SetDefaultLifecycle(inDom, outDom, true, false, true);
		}
		/// <summary>
		/// Default: moves each item to the start state of the item type's default map for its
		/// classification, with the same checks, history and fetch.
		/// </summary>
		internal void SetDefaultLifecycleInternal(XmlDocument inDom, XmlDocument outDom)
		{
			SetDefaultLifecycle(inDom, outDom, false, false, true);
		}
		/// <summary>
		/// Temporary form: skips the admin check and history, and returns only the idlist request
		/// instead of fetching the items.
		/// </summary>
		internal void SetDefaultLifecycle(ref XmlDocument inDom, ref XmlDocument outDom, bool temporaryFlag)
		{
			SetDefaultLifecycle(inDom, outDom, false, temporaryFlag, false);
		}

		/// <summary>
		/// doReset picks reset versus default map; temporaryFlag skips the permission check and
		/// history; doGetItem fetches the items into outDom.
		/// </summary>
		private void SetDefaultLifecycle(XmlDocument inDom, XmlDocument outDom, bool doReset, bool temporaryFlag, bool doGetItem)
		{
			// Check authorization
			if (!temporaryFlag &&
				!Aras.Server.Security.Permissions.UserHasRootOrAdminIdentityInternal())
			{
				throw InsufficientPermissionsException.Create(CCO.ErrorLookup, null);
			}

			XmlElement itemNode = CCO.XML.GetNotNullRequestItem(inDom);
			ItemTypeInfo itemTypeDef = this.CCO.Cache.GetItemTypeFromCache(itemNode);
			// The column name is qualified with the alias i because the query below joins several
			// tables.
			ItemCriteria itemCriteria = new ItemCriteria(this.CCO.ErrorLookup, "[i].[ID]", itemNode);

			// outDom is reset to an empty AML root before being prepared; the final block replaces
			// or fills it.
			outDom.LoadXml("<AML/>");

			InnovatorDatabase database = InnDatabase;
			LCMapInfo lcMapInfo = null;
			MakeBordersInternal(outDom);

			var setDefaultLifecycleIdList = new List<string>();

			// Left joins keep items whose current state or map is missing, so they still produce a
			// row with empty state and map columns.
			StringBuilder sqlBld = new StringBuilder();

			sqlBld.AppendFormat("SELECT i.id             id, {0}", "\r\n");
			
			sqlBld.AppendFormat("       i.current_state  current_state, {0}",  "\r\n");
			sqlBld.AppendFormat("       i.classification classification, {0}",  "\r\n");
			sqlBld.AppendFormat("       m.start_state    start_state, {0}", "\r\n");
			sqlBld.AppendFormat("       m.id             lcm_id {0}",  "\r\n");
			sqlBld.AppendFormat("FROM   {0} i {1}",  itemTypeDef.TableName(InnDatabase), "\r\n");
			sqlBld.AppendFormat("       LEFT OUTER JOIN {0} s {1}" , InnDatabase.GetTableName("Life_Cycle_State"), "\r\n");
			sqlBld.AppendFormat("         ON i.current_state = s.id {0}" , "\r\n");
			sqlBld.AppendFormat("       LEFT OUTER JOIN {0} m {1}" , InnDatabase.GetTableName("Life_Cycle_Map") , "\r\n");
			sqlBld.Append("         ON s.source_id = m.id ");
			sqlBld.Append("WHERE ");
			sqlBld.Append(itemCriteria.SqlClause);

			Dictionary<string, List<string>> idList2LifeCycleStateId = new Dictionary<string, List<string>>();
			Dictionary<string, ResetDefaultLifecycleInfo> idList2Info = new Dictionary<string, ResetDefaultLifecycleInfo>();

			InnovatorDBCommandParameterCollection sqlParams = new InnovatorDBCommandParameterCollection(itemCriteria);
			InnovatorDataSet sp = database.ExecuteSelectCommand(sqlBld.ToString(), sqlParams);

			// Each row decides one item's new state, records old and new ids for history, and
			// groups the item by new state.
			while (!sp.Eof)
			{
				var newLcStateCachedData = (LCSInfo)null;

				string id = Conversions.ToString(sp["id"]);
				setDefaultLifecycleIdList.Add(id);

                ResetDefaultLifecycleInfo info = new ResetDefaultLifecycleInfo();
                info.OldLifeCycleStateId = Conversions.ToString(sp["current_state", ""]);
                info.OldLifeCycleId = Conversions.ToString(sp["lcm_id", ""]);

                // Defaults keep the old state and map; the branches below change them.
                info.NewLifeCycleStateId = info.OldLifeCycleStateId;
                info.NewLifeCycleId = info.OldLifeCycleId;

				// Reset goes to the start state of the item's current map; an item with no map
				// gets an empty state.
				if (doReset)
				{
					var start_state = (string)null;
					start_state = Conversions.ToString(sp["start_state", ""]);
					if (start_state != "")
					{
						newLcStateCachedData = CCO.Cache.GetLCSFromCache_New(start_state);
					}
				}
				else
				{
					// The default map is chosen by the item's classification; with no map found
					// the new state is empty and the map id stays the old one.
					lcMapInfo = itemTypeDef.GetDefaultLcMap(CCO.Cache, Conversions.ToString(sp["classification", ""]));
					if (lcMapInfo != null)
					{
						newLcStateCachedData = CCO.Cache.GetLCSFromCache_New(lcMapInfo.StartStateID);
						info.NewLifeCycleId = lcMapInfo.Id;
					}
				}
				// An empty new state makes SetItemState clear the state columns for that group.
				if (newLcStateCachedData == null)
				{
					info.NewLifeCycleStateId = "";
				}
				else
				{
					info.NewLifeCycleStateId = newLcStateCachedData.Id;
				}
				// Items are grouped by new state so SetItemState runs once per target state.
				Utilities.AddValueToListDictionary(idList2LifeCycleStateId, info.NewLifeCycleStateId, id);

				// Dictionary.Add throws if the same id comes back twice from the query.
				idList2Info.Add(id, info);

				sp.MoveNext();
			}

			if (!temporaryFlag)
			{
				CCO.History.BeforeAction
					(
					doReset ? HistorableActions.ResetLifeCycleState : HistorableActions.SetDefaultLifecycle,
					itemTypeDef,
					setDefaultLifecycleIdList
					);
			}


			// Each group is written with no transition, which makes SetItemState make up a
			// transition id and queue the promote email itself.
			foreach (string newLifeCycleState in idList2LifeCycleStateId.Keys)
			{
				List<string> idList = idList2LifeCycleStateId[newLifeCycleState];

				SetItemState(itemTypeDef, idList, null, newLifeCycleState, new SetItemStateInstructions());
				// This inner loop runs over the items of this state group only, so each item
				// gets one history entry.
				foreach (string id in idList)
				{
					ResetDefaultLifecycleInfo info = idList2Info[id];

					//these jobs for History
					if (!temporaryFlag)
					{
						// The params are null when nothing changed, so AfterAction gets no
						// old-to-new detail for that item.
						History.ActionCommentParams actionParams = GetActionParams4History
								(
								doReset ? HistorableActions.ResetLifeCycleState : HistorableActions.SetDefaultLifecycle,
								info.OldLifeCycleStateId,
								info.NewLifeCycleStateId,
								info.OldLifeCycleId,
								info.NewLifeCycleId
								);

						CCO.History.AfterAction(doReset ? HistorableActions.ResetLifeCycleState : HistorableActions.SetDefaultLifecycle ,itemTypeDef, id, actionParams);
					}
				}
			}

			// An Item request carrying the idlist of every processed item is built for the result.
			XmlDocument getItemDoc = CreateXMLDocument();
			getItemDoc.LoadXml("<Item type='" + itemTypeDef.Name + "' id='' />");
			getItemDoc.DocumentElement.SetAttribute("idlist", string.Join(",", setDefaultLifecycleIdList.ToArray()));
			// Either the full items are fetched into outDom, or the bare request itself is
			// returned.
			if (doGetItem)
			{
				CCO.GetItem.GetItemInternal(getItemDoc, outDom);
			}
			else
			{
				outDom.RemoveAll();
				outDom.AppendChild(outDom.ImportNode(getItemDoc.DocumentElement, true));
			}
		}

		/// <summary>
		/// Returns null when the compared ids are equal. Otherwise the ids become names for the
		/// history comment, and an empty id stays empty. For example, an old state of "" and a new
		/// state id S give ResetLifeCycleStateParams("", name of S).
		/// </summary>
		internal History.ActionCommentParams GetActionParams4History(HistorableActions act, string oldStateId, string newStateId, string oldLcMapId , string newLcMapId)
		{
			History.ActionCommentParams actionParams = null;
			// Reset compares state ids; the default-lifecycle action compares map ids.
			if (act == HistorableActions.ResetLifeCycleState)
			{
				if (!string.Equals(oldStateId, newStateId, StringComparison.Ordinal))
				{
					if (!string.IsNullOrEmpty(oldStateId))
					{
						oldStateId = CCO.Cache.GetLCSFromCache_New(oldStateId).Name;
					}
					if (!string.IsNullOrEmpty(newStateId))
					{
						newStateId = CCO.Cache.GetLCSFromCache_New(newStateId).Name;
					}
					actionParams = new History.ResetLifeCycleStateParams(oldStateId, newStateId);
				}
			}
			else
			{
				if (!string.Equals(oldLcMapId, newLcMapId, StringComparison.Ordinal))
				{
					if (!string.IsNullOrEmpty(oldLcMapId))
					{
						oldLcMapId = CCO.Cache.GetLcMapFromCache(oldLcMapId).Name;
					}
					if (!string.IsNullOrEmpty(newLcMapId))
					{
						newLcMapId = CCO.Cache.GetLcMapFromCache(newLcMapId).Name;
					}
					actionParams = new History.SetDefaultLifecycle(oldLcMapId, newLcMapId);
				}
			}
			return actionParams;
		}

		/// <summary>
		/// Per-instance counter used to make up transition ids for state changes that have no real
		/// transition.
		/// </summary>
		private int _arasUnexistingTransitionCounter;
		/// <summary>
		/// Writes the new state of all listed items in one UPDATE, then updates permissions,
		/// version properties, the cache, relationships, emails and the workflow that follow from
		/// the state.
		/// </summary>
		internal void SetItemState(ItemTypeInfo itemTypeDef, IList<string> idlist, string transitionId, string newStateId, SetItemStateInstructions instructions)
		{
			string itemTypeName = itemTypeDef.Name;
			bool emptyTransition = string.IsNullOrEmpty(transitionId);
			if (emptyTransition)
			{
				// With the counter at 0, the id becomes "Aras_0" followed by 32 underscores, and
				// the counter moves to 1 for the next call.
				transitionId = "Aras_" + Conversions.ToString(_arasUnexistingTransitionCounter);
				_arasUnexistingTransitionCounter++;
				transitionId = transitionId + new string(Conversions.ToChar("_"), 32);
			}

			LCSInfo lifeCycleState = null;


			// An empty state id writes a null current_state, and the empty LCSInfo supplies the
			// name and flags.
			if (string.IsNullOrEmpty(newStateId))
			{
				newStateId = null;
				lifeCycleState = LCSInfo.CreateEmpty();
			}
			else
			{
				lifeCycleState = CCO.Cache.GetLCSFromCache_New(newStateId);
				// A state id that cannot be resolved aborts before any database write.
				if (lifeCycleState == null)
				{
					throw ItemNotFoundException.Create(CCO.ErrorLookup, new FailedItemDetails("Life Cycle State", CriteriaType.Id, newStateId));
				}
			}

			// Dates are checked first, so an invalid effective date throws before anything is
			// updated.
			SetItemState_ValidateDates(itemTypeDef, idlist, lifeCycleState);
			ItemCriteria criteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", idlist);

			// The SET list grows below, and the WHERE clause is appended last.
			string updateCommandSql =
				"UPDATE " + itemTypeDef.TableName(InnDatabase) + @"
SET    current_state = @current_state, 
       state = @state, 
       is_released = @is_released, 
       not_lockable = @not_lockable, 
       modified_by_id = @modified_by_id, 
       modified_on = " + InnDatabase.sqlNow();
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection(criteria);
			parameters.Add("@current_state", InnovatorDataType.item_, newStateId);
			parameters.Add("@state", InnovatorDataType.string_, lifeCycleState.Name);
			// Boolean flags are passed as "1" or "0".
			parameters.Add("@is_released", InnovatorDataType.boolean_, Conversions.ToString(lifeCycleState.Set_is_released ? "1" : "0"));
			parameters.Add("@not_lockable", InnovatorDataType.boolean_, Conversions.ToString(lifeCycleState.Set_not_lockable ? "1" : "0"));
			parameters.Add("@modified_by_id", InnovatorDataType.item_, CCO.Variables.GetUserID());
			string statePermissionId = lifeCycleState.State_permission_id;
			// A state with a permission replaces the items' permission_id and, through
			// UpdateRelationshipsPerms, the permissions of their relationships.
			if (!string.IsNullOrEmpty(statePermissionId))
			{
				//Unconditionally overriding permissions for Related_to relationships with the permissions they load from Lifecycle.
				updateCommandSql = updateCommandSql + ", permission_id=@permission_id";
				parameters.Add("@permission_id", InnovatorDataType.item_, statePermissionId);
				CCO.Permissions.UpdateRelationshipsPerms(CCO.Cache, CCO.ErrorLookup, InnDatabase, itemTypeDef.Id, System.Linq.Enumerable.ToArray(idlist), statePermissionId, true, new Dictionary<string, string>());
			}
			// The item type may add version property assignments, which it also registers in the
			// same parameters.
			string versionUpdates = itemTypeDef.GetSqlToSetVersionPropertiesOnPromote(lifeCycleState, instructions, InnDatabase, parameters);
			if (!string.IsNullOrEmpty(versionUpdates))
			{
				updateCommandSql = updateCommandSql + ", " + versionUpdates;
			}

			updateCommandSql = updateCommandSql + " WHERE " + criteria.SqlClause;
			InnDatabase.ExecuteSQL(updateCommandSql, parameters);
			// Cached copies are cleared after the write so later reads in the call see the new
			// state.
			CCO.Cache.ClearCachedItem(itemTypeName, System.Linq.Enumerable.ToArray(idlist));
			SetItemState_UpdateRelationshipsBehaviorAndRelatedId(itemTypeDef, idlist, lifeCycleState);

			// Emails are queued here only for calls with no real transition; PromoteItem queues
			// its own. A failed queue call throws.
			if (newStateId != null && emptyTransition)
			{
				if (!this.CCO.Transaction.TransactionAddPromoteEmailInternal(newStateId, "", "<Item type='" + itemTypeName + "' idlist='" + string.Join(",", System.Linq.Enumerable.ToArray(idlist)) + "'/>"))
				{
					XmlDocument outDom = XML.CreateNewXMLDocument();
					string errorMessageDetail = CCO.ErrorLookup.Lookup("SetItemState_FailedGetItemTypeDetail", itemTypeName);
					XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorMessageDetail);
					throw new InnovatorServerException(outDom);
				}
			}

			// A state with a workflow starts it for all the listed items.
			if (!string.IsNullOrEmpty(lifeCycleState.Workflow))
			{
				CCO.Workflow.StartWorkflow(itemTypeDef, idlist, lifeCycleState.Workflow);
			}
		}

		/// <summary>
		/// Checks that items about to be released do not have an effective date earlier than their
		/// release date, or than today when no release date is set.
		/// </summary>
		internal void SetItemState_ValidateDates(ItemTypeInfo itemTypeDef, IList<string> idlist, LCSInfo lifeCycleState)
		{
			// Only versionable item types entering a released state are checked.
			if (!itemTypeDef.Is_versionable || !lifeCycleState.Set_is_released)
			{
				return;
			}

			ItemCriteria criteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", idlist);
			// Only items that have an effective date and are not released yet are read; a null
			// IS_RELEASED counts as not released.
			string selectCommand = @"SELECT [ID], 
       [RELEASE_DATE], 
       [EFFECTIVE_DATE] 
FROM   " + itemTypeDef.TableName(InnDatabase) + @"
WHERE  [EFFECTIVE_DATE] IS NOT NULL 
       AND " + InnDatabase.sqlNull() + "([IS_RELEASED], '0') = @is_released \r\n" + "       AND " + criteria.SqlClause;
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection(criteria);
			parameters.Add("@is_released", InnovatorDataType.boolean_, "0");
			InnovatorDataSet versionData = InnDatabase.ExecuteSelectCommand(selectCommand, parameters);
			while (!versionData.Eof)
			{
				string id = Conversions.ToString(versionData["id"]);
				DateTime effective_date = Conversions.ToDate(versionData["effective_date"]);
				// Milliseconds are cut off both dates so a sub-second difference cannot fail the
				// check.
				effective_date = effective_date.AddMilliseconds(-effective_date.Millisecond);
				bool not_null_releaseDate = !versionData.IsNull("release_date");
				DateTime releaseDate = new DateTime();
				if (not_null_releaseDate)
				{
					releaseDate = Conversions.ToDate(versionData["release_date"]);
					releaseDate = releaseDate.AddMilliseconds(-releaseDate.Millisecond);
				}
				else
				{
					// Without a release date, midnight of the current UTC day is the lower bound,
					// so an effective date of yesterday fails.
					DateTime _tmp_var = System.DateTime.UtcNow;
					releaseDate = _tmp_var.Date;
				}
				// The first failing item throws, and the reason tells whether the release date or
				// today was the bound.
				if (effective_date < releaseDate)
				{
					InvalidEffectiveDateValueException.FailureReason failureReason = InvalidEffectiveDateValueException.FailureReason.LessThanReleaseDate;
					if (not_null_releaseDate)
					{
						failureReason = InvalidEffectiveDateValueException.FailureReason.LessThanReleaseDate;
					}
					else
					{
						failureReason = InvalidEffectiveDateValueException.FailureReason.LessThanToday;
					}
					var _tmp_exception = InvalidEffectiveDateValueException.Create
											(
											CCO.ErrorLookup,
											CCO.Cache,
											failureReason,
											effective_date,
											new FailedItemDetails(itemTypeDef.Name, CriteriaType.Id, id)
											);
					throw _tmp_exception;
				}
				versionData.MoveNext();
			}
		}
		/// <summary>
		/// When the new state sets an item behavior, writes it into every relationship of the
		/// changed items, except rows fixed as hard_fixed or hard_float, then floats their related
		/// items if the state asks for it.
		/// </summary>
		private void SetItemState_UpdateRelationshipsBehaviorAndRelatedId(ItemTypeInfo itemType, IList<string> sourceIds, LCSInfo lifeCycleState)
		{
			if (string.IsNullOrEmpty(lifeCycleState.Item_behavior))
			{
				return;
			}
			//Now let's go to update behavior in relationships of a changed item.
			//Also let us check related ids and re-float them if need.
			RelTypesList relTypesList = CCO.Cache.GetRelTypesListFromCache(itemType.Id, true);
			List<string> selectStatementList = new List<string>(relTypesList.Count);

			for (int i = 0; i <= relTypesList.Count - 1; i++)
			{
				RelationshipTypeInfo typeInfo = relTypesList[i];
				// The index literal lets each union row be mapped back to its relationship type.
				selectStatementList.Add(@"SELECT [ID], 
              [SOURCE_ID], 
              [RELATED_ID], 
              '" + Conversions.ToString(i) + @"' as relship_idx 
       FROM   " + InnDatabase.GetTableName(typeInfo) + @"
       WHERE  [BEHAVIOR] <> @behavior1 
              AND [BEHAVIOR] <> @behavior2 
");
			}
			// An item type with no relationship types has nothing to update.
			if (selectStatementList.Count == 0)
			{
				return;
			}
			string selectCommand = @"SELECT A.id, 
       A.related_id, 
       A.relship_idx 
FROM   (" + string.Join(" UNION ALL ", selectStatementList.ToArray()) + ") AS A ";
			// No column is given, so the clause is either a joinable id list or a single value
			// compared to SOURCE_ID.
			ItemCriteria sourceCriteria = new ItemCriteria(CCO.ErrorLookup, null, sourceIds);
			if (sourceCriteria.CriteriaType == ItemCriteriaType.Idlist)
			{
				selectCommand = selectCommand + @"       INNER JOIN " + sourceCriteria.SqlClause + @" AS B
         ON A.[SOURCE_ID] = B.[ID]";
			}
			else
			{
				selectCommand = selectCommand + " WHERE A.[SOURCE_ID] = " + sourceCriteria.SqlClause;
			}
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection(sourceCriteria);
			parameters.Add("@behavior1", InnovatorDataType.string_, "hard_fixed");
			parameters.Add("@behavior2", InnovatorDataType.string_, "hard_float");

			// No matching relationships means no update and no float.
			InnovatorDataSet result = InnDatabase.ExecuteSelectCommand(selectCommand, parameters);
			if (result.Eof)
			{
				return;
			}

			//store into dictionary structure: 
			// relationship type - relationship instance
			Dictionary<RelationshipTypeInfo, List<RelationshipInstance>> typedRelationshipTable = new Dictionary<RelationshipTypeInfo, List<RelationshipInstance>>();

			List<RelationshipInstance> instanceList = null;

			//fill dictionary structure
			while (!result.Eof)
			{
				// The index string from the query turns back into the relationship type it came
				// from.
				int relTypeIndex = Conversions.ToInteger(result["relship_idx"]);
				RelationshipTypeInfo typeInfo = relTypesList[relTypeIndex];
				if (!typedRelationshipTable.TryGetValue(typeInfo, out instanceList))
				{
					instanceList = new List<RelationshipInstance>(result.RowsNumber - 1);
					typedRelationshipTable[typeInfo] = instanceList;
				}
				// Rows are grouped per relationship type, so each type's table is updated in one
				// statement.
				instanceList.Add(new RelationshipInstance(result));
				result.MoveNext();
			}

			//now we have instance lists grouped by type
			//begin update behavior and perform float if need
			foreach (KeyValuePair<RelationshipTypeInfo, List<RelationshipInstance>> pair in typedRelationshipTable)
			{
				var relTypeInfo = pair.Key;
				var instancesList = pair.Value;
				string[] relshipIds = new string[instancesList.Count];
				List<string> relatedIds = new List<string>();

				//fill ids into optimized structure
				for (int i = 0; i <= instancesList.Count - 1; i++)
				{
					RelationshipInstance instance = instancesList[i];
					relshipIds[i] = instance.Id;
					// Relationships without a related item are updated but not floated.
					if (!string.IsNullOrEmpty(instance.RelatedId))
					{
						relatedIds.Add(instance.RelatedId);
					}
				}
				// Behavior is written for every row of the type before any float.
				UpdateBehavior(relTypeInfo, lifeCycleState, relshipIds);
				//Re-float if need
				if (relatedIds.Count > 0)
				{
					FloatRelationships(pair.Key, lifeCycleState, relshipIds, relatedIds);
				}
			}
		}

		/// <summary>
		/// Floats the related_id of the given relationships to the latest version, only when the
		/// state asks for it and the related item type is versionable.
		/// </summary>
		private void FloatRelationships(RelationshipTypeInfo relTypeInfo, LCSInfo lifeCycleState, IList<string> relshipIds, IList<string> relatedIds)
		{
			if (lifeCycleState.DoFloatToTheLatestVersion)
			{
				string relTypeRelatedItemTypeId = relTypeInfo.Related_id;
				// A relationship type without a related item type has nothing to float.
				if (string.IsNullOrEmpty(relTypeRelatedItemTypeId))
				{
					return;
				}
				ItemTypeInfo relTypeRelatedItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relTypeRelatedItemTypeId);
				if (!relTypeRelatedItemType.Is_versionable)
				{
					return;
				}
				// The relationship's own item type is found by the relationship type's name.
				ItemTypeInfo relTypeitem = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, relTypeInfo.Name);
				CCO.VersionItem.FloatItems(relTypeRelatedItemType, relTypeitem, new string[] { "related_id" }, relatedIds, relshipIds);
			}
		}

		/// <summary>
		/// Writes the state's item behavior into the BEHAVIOR column of the given relationship rows
		/// in one UPDATE.
		/// </summary>
		private void UpdateBehavior(RelationshipTypeInfo relTypeInfo, LCSInfo lifeCycleState, IList<string> relshipIds)
		{
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			ItemCriteria relshipCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", relshipIds);
			string relTableName = InnDatabase.GetTableName(relTypeInfo);
			string updateCommand = @"
UPDATE " + relTableName + @"
SET    [BEHAVIOR] = @behavior 
WHERE  " + relshipCriteria.SqlClause;
			parameters.Add(relshipCriteria);
			parameters.Add("@behavior", InnovatorDataType.list_, lifeCycleState.Item_behavior);
			InnDatabase.ExecuteSQL(updateCommand, parameters);
		}
		/// <summary>
		/// Holds each item's old and new map and state ids between the read loop and the history
		/// entries in SetDefaultLifecycle.
		/// </summary>
		private class ResetDefaultLifecycleInfo{
			public ResetDefaultLifecycleInfo()
			{
			}
			string _oldLifeCycleId;
			internal string OldLifeCycleId
			{
				get { return _oldLifeCycleId; }
				set { _oldLifeCycleId = value; }
			}
			string _newLifeCycleId;
			internal string NewLifeCycleId
			{
				get { return _newLifeCycleId; }
				set { _newLifeCycleId = value; }
			}
			string _oldLifeCycleStateId;
			internal string OldLifeCycleStateId
			{
				get { return _oldLifeCycleStateId; }
				set { _oldLifeCycleStateId = value; }
			}
			string _newLifeCycleStateId;
			internal string NewLifeCycleStateId
			{
				get { return _newLifeCycleStateId; }
				set { _newLifeCycleStateId = value; }
			}
		}
	}
}
